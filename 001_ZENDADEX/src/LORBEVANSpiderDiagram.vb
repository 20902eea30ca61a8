' Defines a geoprocessing tool that takes a point centers dataset and a destination dataset and
' produces a polyline feature class. The output carries Center_ID, Dest_ID and ET_Dist fields.
' ParameterInfo fixes five parameters, and their order is the index scheme that both Validate and
' Execute use. Validate checks the inputs and derives the output schema at design time. Execute
' reads the same values, deals with an existing output, and passes all processing to
' LORBEVAN_RunFunction as one command string. Validate and Execute share the class fields: the
' parameter array, one GPUtilities instance, and a scratch GP value.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANSpiderDiagram
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Class level variables"
    ''' <summary>
    ''' Scratch holder reused for whichever parameter is being read; each step overwrites it, so
    ''' after a loop or method it holds only the last parameter read.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' In Validate this holds the parameter definitions, loaded from ParameterInfo only while it is
    ''' Nothing; Execute replaces it with the runtime values, and after that Validate no longer
    ''' reloads it.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Single utility instance used for unpacking values, decoding layers and tables, existence
    ''' checks, deletion and packing the derived output value.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#End Region
#Region "Custom Methods"
#End Region
#Region "IGPFunction Implementations"

    ''' <summary>
    ''' Runs the framework's standard validation first, then walks the parameters by position and
    ''' replaces messages for the ones failing custom checks; for the output it builds a derived
    ''' schema from the first input's fields. Any exception becomes a single error message.
    ''' </summary>
    Private Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        ' Positions match the order in which ParameterInfo adds parameters: 0 is the centers
        ' dataset, 1 the destination dataset, 2 the output, 3 the cutoff, 4 the flag.
        Const route_events As Integer = 0
        Const route_features As Integer = 1
        Const out_table As Integer = 2
        Const cutoff_distance As Integer = 3
        Const spatial_ref_from_source As Integer = 4
        Dim pInputFC As IFeatureClass = Nothing
        Dim pCenterFC As IFeatureClass = Nothing
        Dim outMessages As IGPMessages = New GPMessagesClass()
        Try


            Dim pOutputGPParam As IGPParameter
            Dim pInputGPParam As IGPParameter

            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' InternalValidate returns one message per parameter, so message index i and
            ' ReplaceError(i, ...) both refer to the same parameter as paramvalues.Element(i).
            outMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                pOutputGPParam = pArray.Element(i)
                pInputGPParam = paramvalues.Element(i)


                'Get the IGPValue for the specified parameter.
                pGPValue = pGPUtilities.UnpackGPValue(pInputGPParam)

                ' Get the geoprocessing message
                Dim outMessage As IGPMessage = outMessages.GetMessage(i)
                ' Empty values skip every custom check, so a blank optional cutoff or flag raises
                ' nothing here.
                If Not pGPValue.IsEmpty Then
                    If i = route_events Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputName As String = pGPValue.GetAsText()
                            If (inputName.Contains("%")) Then inputName = ET_Utils.ET_DecodeVars(inputName)
                            ' Fills pInputFC, which the index-1 branch needs; the ascending loop
                            ' guarantees index 0 is decoded before index 1 is checked.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)
                        End If
                    ElseIf i = route_features Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputName As String = pGPValue.GetAsText()
                            If (inputName.Contains("%")) Then inputName = ET_Utils.ET_DecodeVars(inputName)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pCenterFC, Nothing)

                            ' The coordinate system comparison runs only when both datasets
                            ' decoded; if the index-0 dataset did not decode, no error is raised
                            ' for this pair.
                            If Not pInputFC Is Nothing Then
                                Dim pSpRef1 As ISpatialReference
                                Dim pGeoDS As IGeoDataset = pInputFC
                                pSpRef1 = pGeoDS.SpatialReference
                                pGeoDS = pCenterFC
                                Dim pSpRef2 As ISpatialReference
                                pSpRef2 = pGeoDS.SpatialReference
                                If Not ETCommon.ET_CompareGCS(pSpRef1, pSpRef2) Then
                                    outMessages.ReplaceError(i, 2, "The input and destination datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If

                    ElseIf i = out_table Then
                        Dim _Out_FC_Path As String = pGPValue.GetAsText()
                        If (_Out_FC_Path.Contains("%")) Then _Out_FC_Path = ET_Utils.ET_DecodeVars(_Out_FC_Path)

                        ' The detected workspace type selects the field conversion below; an empty
                        ' result means the type was not recognised, and the schema step is skipped
                        ' without an error.
                        Dim _DatasourceType As String = UsedInGP.ET_DatasourceTypeDetail(_Out_FC_Path)
                        If Not _DatasourceType = String.Empty Then
                            'Get the IGPValue for the specified parameter.
                            Dim pValueTable As IGPValue
                            ' The derived schema starts from the fields of parameter 0, the
                            ' centers dataset, not from the output value.
                            Dim pGPParam As IGPParameter = paramvalues.Element(0)
                            pValueTable = pGPUtilities.UnpackGPValue(pGPParam)

                            ' Decode the input as a table
                            Dim pTable As IDETable
                            pTable = pGPUtilities.DecodeDETable(pValueTable)

                            ' Check for a null table object
                            If pTable Is Nothing Then
                                ' Exit For ends the whole loop, so the cutoff and flag parameters
                                ' are not checked when this happens.
                                Exit For
                            Else

                                Dim pFC As IDEFeatureClass = pTable

                                Dim pFlds As IFieldsEdit = pTable.Fields
                                Dim pClone As IClone = pFlds
                                ' Works on a clone so that adding fields does not change the field
                                ' collection of the input's data element.
                                Dim pFldsClone As IFieldsEdit = pClone.Clone

                                Dim pOutFlds As IFields = Nothing
                                If _DatasourceType = "Shapefile" Then
                                    pOutFlds = UsedInGP.ET_ConvertToDbfFields2(pFldsClone, Nothing)
                                ElseIf _DatasourceType = "PGDB" Or _DatasourceType = "FGDB" Then
                                    Dim _exist As Boolean = True

                                    ' The helper reports through both its return value and the
                                    ' _exist argument; the name is rejected only when the call
                                    ' returns True and sets _exist to False.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(_Out_FC_Path, _exist) Then
                                        If Not _exist Then

                                            outMessages.ReplaceError(i, 2, pOutputGPParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")

                                            Exit For
                                        End If
                                    End If
                                    pOutFlds = UsedInGP.ET_ConvertToPGDBFields2(pFldsClone)
                                Else
                                    outMessages.ReplaceError(i, 2, pOutputGPParam.DisplayName + " Unsupported output workspace")
                                    Exit For
                                End If
                                ' If a conversion returns Nothing, the unconverted clone is kept.
                                If Not pOutFlds Is Nothing Then
                                    pFldsClone = pOutFlds
                                End If

                                ' Each of the three result fields is added only when FindField
                                ' returns -1; a field already present under that name is kept as
                                ' it is, whatever its type.
                                Dim fldPos As Long = pFldsClone.FindField("Center_ID")
                                If fldPos = -1 Then
                                    Dim pFieldEd As IFieldEdit
                                    pFieldEd = New Field
                                    pFieldEd.Name = "Center_ID"
                                    pFieldEd.Type = esriFieldType.esriFieldTypeInteger
                                    pFldsClone.AddField(pFieldEd)
                                End If
                                fldPos = pFldsClone.FindField("Dest_ID")
                                If fldPos = -1 Then
                                    Dim pFieldEd As IFieldEdit
                                    pFieldEd = New Field
                                    pFieldEd.Name = "Dest_ID"
                                    pFieldEd.Type = esriFieldType.esriFieldTypeInteger
                                    pFldsClone.AddField(pFieldEd)
                                End If
                                fldPos = pFldsClone.FindField("ET_Dist")
                                If fldPos = -1 Then
                                    Dim pFieldEd As IFieldEdit
                                    pFieldEd = New Field
                                    pFieldEd.Name = "ET_Dist"
                                    pFieldEd.Type = esriFieldType.esriFieldTypeDouble
                                    pFldsClone.AddField(pFieldEd)
                                End If

                                ' The output's own value is cloned, given the polyline shape type
                                ' and the new fields, then packed back into the same parameter so
                                ' that downstream tools see the derived schema.
                                pClone = pGPValue
                                Dim _gpOutValue As IGPValue = pClone.Clone
                                pFC = _gpOutValue
                                pFC.ShapeType = esriGeometryType.esriGeometryPolyline
                                pTable = pFC
                                pTable.Fields = pFldsClone
                                _gpOutValue = pTable
                                pGPUtilities.PackGPValue(_gpOutValue, pInputGPParam)
                            End If
                        End If
                    ElseIf i = cutoff_distance Then

                        ' Only numeric text below zero is rejected: "-5" gives an error, while
                        ' "0", "250" and non-numeric text pass this check.
                        If IsNumeric(pGPValue.GetAsText()) Then
                            If CDbl(pGPValue.GetAsText()) < 0 Then
                                outMessages.ReplaceError(i, 2, pOutputGPParam.DisplayName + ":  Negative values are not allowed!")

                            End If
                        End If

                    ElseIf i = spatial_ref_from_source Then
                    End If

                End If
            Next


            Return outMessages
        Catch ex As Exception
            ' Err.Description gives the text of the caught exception, and it is returned as one
            ' error message.
            outMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return outMessages

        End Try
    End Function
    ''' <summary>
    ''' Execute reads the five parameters by index, deletes an existing output when overwrite is on,
    ''' and hands all work to LORBEVAN_RunFunction through one command string.
    ''' </summary>
    Private Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager,
        message As IGPMessages) Implements IGPFunction.Execute

        ' Same positions as in Validate, taken from the order set by ParameterInfo.
        Const route_events As Integer = 0
        Const route_features As Integer = 1
        Const out_dataset As Integer = 2
        Const cutoff_distance As Integer = 3
        Const spatial_ref_from_source As Integer = 4

        Dim pInputFC As IFeatureClass = Nothing
        Dim pCenterFC As IFeatureClass = Nothing

        Dim pSpRef1 As ISpatialReference = Nothing

        Dim settings As IGeoProcessorSettings

        Dim cutOff As Double

        Dim useInputCRS As IGPBoolean
        Dim bUseInputCRS As Boolean

        Try

            pArray = paramvalues

            Dim pInputGPParam As IGPParameter

            pInputGPParam = pArray.Element(route_events)
            pGPValue = pInputGPParam.Value

            ' In a model or script a parameter can carry a variable instead of a value; unpacking
            ' yields the underlying value that the decode calls need.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            ' The decoded feature class is needed only for its dataset path, which is placed in
            ' the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)

            pInputGPParam = pArray.Element(route_features)
            pGPValue = pInputGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            pGPUtilities.DecodeFeatureLayer(pGPValue, pCenterFC, Nothing)

            pInputGPParam = pArray.Element(out_dataset)
            pGPValue = pInputGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim _Out_FC_Path As String = pGPValue.GetAsText()

            settings = envMgr


            ' An existing output is deleted before processing only when the environment allows
            ' overwriting; otherwise the run stops with an error and nothing is started.
            If pGPUtilities.Exists(pGPValue) Then
                If settings.OverwriteOutput Then
                    message.AddWarning(_Out_FC_Path + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, _Out_FC_Path + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            pInputGPParam = pArray.Element(cutoff_distance)
            pGPValue = pInputGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' A blank or non-numeric cutoff becomes 0, and "250" becomes 250.0.
            If Not IsNumeric(pGPValue.GetAsText()) Then
                cutOff = 0
            Else
                cutOff = CDbl(pGPValue.GetAsText())
            End If

            pInputGPParam = pArray.Element(spatial_ref_from_source)
            pGPValue = pInputGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            ' The last parameter is a GPBoolean by its definition, so this cast gives its Value
            ' directly.
            useInputCRS = pGPValue
            bUseInputCRS = useInputCRS.Value

            Dim message1 As String = "Check log file for details."

            Dim _Out_FC_Path1 As String

            Dim ptClassname As String = "SpiderDiagram"
            ' Each path is wrapped in double quotes so that a path containing spaces stays one
            ' token in the command string.
            Dim routePath As String = """" + UsedInGP.ET_GetDatasetPath(pInputFC) + """"
            Dim centerPath As String = """" + UsedInGP.ET_GetDatasetPath(pCenterFC) + """"
            Dim outPath As String = """" + _Out_FC_Path + """"
            ' Produces SpiderDiagram "<centers>" "<destinations>" "<output>" <cutoff> <flag>, for
            ' example a cutoff of 250 and a set flag give ... 250 True; CStr formats both values
            ' using the current culture.
            _Out_FC_Path1 = ptClassname + " " + routePath + " " + centerPath + " " + outPath + " " + CStr(cutOff) + " " + CStr(bUseInputCRS)


            ' All processing happens behind this call; it signals failure only through its Boolean
            ' result, and failure details go to its log.
            Dim ptOk As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(_Out_FC_Path1)

            If Not ptOk Then
                message.AddError(2, "Error occured in " + ptClassname + message1)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception ends the run with a single error carrying Err.Description.
            message.AddError(2, "Spider Diagram error: " + Err.Description)
        End Try
    End Sub
    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Spider Diagram"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim nm As Integer = 41
            ' The name object comes from LORBEVANUtils.CreateFunctionNames, called with the fixed
            ' value 41.
            Return CType(LORBEVANUtils.CreateFunctionNames(nm), IName)
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved relative to the application's installation directory, not
            ' the working directory.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANSpiderDiagram.xml"
        End Get
    End Property


    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANSpiderDiagram"
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' Topic identifier inside the help file named by HelpFile.
            Return 1121
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied, so the tool uses the framework's standard
            ' parameter dialog.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A new array is built on every call; the order of the Add calls defines the indices used by
    ''' Validate and Execute. Any exception while building returns Nothing.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                'CENTERS DATASET

                'Create a new Domain object and query interface
                Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                'Define the domain values.

                pFCDomain.AddType(esriGeometryType.esriGeometryPoint)

                Dim paramEdit As IGPParameterEdit = New GPParameterClass


                paramEdit.DataType = New GPFeatureLayerType
                paramEdit.Domain = pFCDomain

                paramEdit.Value = New GPFeatureLayer
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Centers Dataset"
                paramEdit.Name = "Centers_dataset"
                paramEdit.Enabled = True
                paramEdit.parameterType = esriGPParameterType.esriGPParameterTypeRequired

                pArray.Add(paramEdit)

                paramEdit = New GPParameterClass


                paramEdit.DataType = New GPFeatureLayerType


                paramEdit.Value = New GPFeatureLayer
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Destination dataset"
                paramEdit.Enabled = True
                paramEdit.Name = "Destination_dataset"
                paramEdit.parameterType = esriGPParameterType.esriGPParameterTypeRequired

                pArray.Add(paramEdit)

                'OUTPUT FEATURE CLASS
                paramEdit = New GPParameterClass

                ' The output is a data element whose schema Validate fills in, including the
                ' polyline shape type and the three result fields.
                paramEdit.DataType = New DEFeatureClassType

                paramEdit.Value = New DEFeatureClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramEdit.DisplayName = "Output Feature Class"
                paramEdit.Enabled = True
                paramEdit.Name = "out_feature_class"
                paramEdit.parameterType = esriGPParameterType.esriGPParameterTypeRequired

                pArray.Add(paramEdit)

                'MAX DISTANCE
                paramEdit = New GPParameterClass

                paramEdit.DataType = New GPDoubleType()
                paramEdit.Value = New GPDouble()
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Cutoff distance"
                paramEdit.Enabled = True
                paramEdit.Name = "cutoff_distance"

                ' Optional, so it may be left empty; Execute then uses a cutoff of 0.
                paramEdit.parameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(paramEdit)

                'spatial_ref_from_source
                paramEdit = New GPParameterClass

                paramEdit.DataType = New GPBooleanType()
                paramEdit.Value = New GPBoolean()
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Spatial Ref From Source"
                paramEdit.Enabled = True
                paramEdit.Name = "spatial_ref_from_source"

                ' Optional; Execute reads its Value whether or not it was set.
                paramEdit.parameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(paramEdit)

                Return pArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

#End Region
#Region "IGPToolBackground Implementations"
    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided by
            ' ETCommon.ET_AllowBackground; the setter discards any value assigned.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private Function GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Returning Nothing leaves parameter rendering to the framework defaults.
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made, so the tool is always reported as available.
        Return True
    End Function

#End Region

End Class
