' Wraps an external SnapPolygons command as an ArcGIS geoprocessing tool. ParameterInfo declares
' seven parameters in a fixed order, and Validate and Execute read them back purely by that index,
' so adding or reordering a parameter means changing all three together. Validate checks that the
' input and reference layers share a geographic coordinate system, rejects negative tolerances and
' builds the output schema from the input's fields. Execute decodes each value, handles an
' existing output according to the overwrite setting, then joins everything into one command
' string for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, whose Boolean result decides success.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANSnapPolygons
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Class Constructor"
    ''' <summary>
    ''' This utilities object is the only one the class uses; Validate and Execute cast it to
    ''' IGPUtilities2 or IGPUtilities3 for unpacking, decoding, existence checks and deletion.
    ''' </summary>
    Sub New()
        pGPUtilities = New GPUtilitiesClass
    End Sub
#End Region

    ''' <summary>
    ''' Scratch holder reused by Validate and Execute; each parameter read overwrites it, so its
    ''' value only means something right after the line that set it.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list shared by both entry points: Validate fills it lazily from ParameterInfo,
    ''' while Execute replaces it with the runtime values it receives.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities

#Region "ESRI Background"
    ''' <summary>
    ''' Assignments are discarded, so the value reported is whatever ETCommon.ET_AllowBackground
    ''' returns at the moment it is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region
    
    Private ReadOnly Property DisplayName_IGPFunction() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Snap Polygons"
        End Get
    End Property

    Private ReadOnly Property FullName_IGPFunction() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(134)
        End Get
    End Property

    Private ReadOnly Property HelpContext_IGPFunction() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1118
        End Get
    End Property

    Private ReadOnly Property HelpFile_IGPFunction() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The compiled help file is expected in the same folder as the running assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile_IGPFunction() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSnapPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property Name_IGPFunction() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSnapPolygons"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID_IGPFunction() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool on the framework's standard parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer_IGPFunction(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function IsLicensed_IGPFunction() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally, with no extension check.
        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh array on every read; the element order here (0 input, 1 reference, 2 output,
    ''' 3 tolerance, 4 snap what, 5 snap to what, 6 Z) is the contract Validate and Execute index
    ''' by. Any exception while building yields Nothing instead of a partial list.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArray As IArray = New ArrayClass
                Dim pGPPFCDomain As IGPFeatureClassDomain

                '0 input_dataset
                Dim pGPParameter As IGPParameterEdit = New GPParameterClass
                ' Only the input layer is restricted to polygon geometry; the reference parameter
                ' below has no domain, so any feature layer is accepted there.
                pGPPFCDomain = New GPFeatureClassDomainClass
                pGPPFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pGPParameter.DataType = New GPFeatureLayerTypeClass
                pGPParameter.Domain = pGPPFCDomain
                pGPParameter.Value = New GPFeatureLayerClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Input Dataset"
                pGPParameter.Name = "input_dataset"
                pGPParameter.Enabled = True
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParameter)

                '1 reference_dataset
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPFeatureLayerTypeClass
                pGPParameter.Value = New GPFeatureLayerClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Reference dataset"
                pGPParameter.Enabled = True
                pGPParameter.Name = "reference_dataset"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParameter)

                ' 2 out_feature_class
                pGPParameter = New GPParameterClass
                ' The output is a new dataset element rather than a layer; Validate later fills in
                ' its shape type and fields so downstream tools can see the schema before the tool
                ' runs.
                pGPParameter.DataType = New DEFeatureClassTypeClass
                pGPParameter.Value = New DEFeatureClassClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParameter.DisplayName = "Output Feature Class"
                pGPParameter.Name = "out_feature_class"
                pGPParameter.Enabled = True
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParameter)

                '3 snap_tolerance 
                pGPParameter = New GPParameterClass
                ' Zero is accepted; only negative tolerances are rejected, and that happens in
                ' Validate.
                pGPParameter.DataType = New GPDoubleTypeClass
                pGPParameter.Value = New GPDoubleClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Snap Tolerance"
                pGPParameter.Enabled = True
                pGPParameter.Name = "snap_tolerance"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pGPParameter)

                '4 snap_what 
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPStringTypeClass
                pGPParameter.Value = New GPStringClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Snap what"
                pGPParameter.Enabled = True
                pGPParameter.Name = "snap_what"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded-value domain limits the value to these three strings, which Execute
                ' places unquoted in the command, so codes must stay free of spaces.
                Dim pCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomainClass
                pCodedValueDomain.AddStringCode("Vertex", "Vertex")
                pCodedValueDomain.AddStringCode("Edge", "Edge")
                pCodedValueDomain.AddStringCode("All", "All")
                pGPParameter.Domain = pCodedValueDomain
                pParamArray.Add(pGPParameter)

                '5 snap_to_what 
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPStringTypeClass
                pGPParameter.Value = New GPStringClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Snap To What"
                pGPParameter.Enabled = True
                pGPParameter.Name = "snap_to_what"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Unlike the previous parameter, Edge is not offered as a snapping target.
                Dim pCodedValueDomain2 As IGPCodedValueDomain = New GPCodedValueDomainClass
                pCodedValueDomain2.AddStringCode("Vertex", "Vertex")
                pCodedValueDomain2.AddStringCode("All", "All")
                pGPParameter.Domain = pCodedValueDomain2
                pParamArray.Add(pGPParameter)

                ' 6 snap_to_Z
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPBooleanTypeClass
                pGPParameter.Value = New GPBooleanClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Snap to Z"
                pGPParameter.Enabled = True
                pGPParameter.Name = "snap_to_Z"
                ' The only optional parameter; every other one is required.
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pGPParameter)

                ParameterInfo = pParamArray
            Catch
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then layers tool-specific errors on top by
    ''' replacing the message at the matching parameter index. Because parameters are visited in
    ''' order, the input feature class decoded at index 0 is already available when index 1 compares
    ''' coordinate systems.
    ''' </summary>
    Private Function Validate_IGPFunction(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing
        Dim pGPMessages As IGPMessages = New GPMessagesClass
        Try
            ' The declared parameters are built once and cached, giving the loop its count and the
            ' display names used in messages.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If

            ' InternalValidate yields one message per parameter, so GetMessage(i) and
            ' ReplaceError(i, ...) below line up with the loop index.
            pGPMessages = CType(pGPUtilities, IGPUtilities3).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim i As Integer
            For i = 0 To pArray.Count - 1
                Dim pGPParameter As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim pGPParam As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPParam)
                Dim pGPMessage As IGPMessage = pGPMessages.GetMessage(i)

                ' Empty values skip the custom checks entirely, leaving any missing-value error to
                ' InternalValidate.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0
                            ' The layer is decoded only if the data exists; otherwise
                            ' pInputFeatureClass stays Nothing and the coordinate-system
                            ' comparison at index 1 is skipped.
                            If CType(pGPUtilities, IGPUtilities2).Exists(pGPValue) Then
                                Dim pInputDatasets As String = pGPValue.GetAsText
                                If pInputDatasets.Contains("%") Then pInputDatasets = ET_Utils.ET_DecodeVars(pInputDatasets)

                                CType(pGPUtilities, IGPUtilities2).DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)
                            End If
                        Case 1
                            If CType(pGPUtilities, IGPUtilities2).Exists(pGPValue) Then
                                Dim pInputDatasets As String = pGPValue.GetAsText
                                If pInputDatasets.Contains("%") Then pInputDatasets = ET_Utils.ET_DecodeVars(pInputDatasets)

                                CType(pGPUtilities, IGPUtilities2).DecodeFeatureLayer(pGPValue, pRefFeatureClass, Nothing)
                                ' The comparison needs both classes, so it runs only when index 0
                                ' produced an input class; an empty or missing input leaves the
                                ' reference unchecked.
                                If Not pInputFeatureClass Is Nothing Then
                                    Dim pInputGeoDS As IGeoDataset = pInputFeatureClass
                                    Dim pInSR As ISpatialReference = pInputGeoDS.SpatialReference
                                    Dim pSelGeoDS As IGeoDataset = pRefFeatureClass
                                    Dim pSelSR As ISpatialReference = pSelGeoDS.SpatialReference

                                    If Not ETCommon.ET_CompareGCS(pInSR, pSelSR) Then
                                        ' Replacing the message at this index marks the reference
                                        ' parameter itself as the one in error.
                                        pGPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case 2
                            Dim outDEFeatureClass As IDEFeatureClass

                            Dim TableName As String = pGPValue.GetAsText
                            If TableName.Contains("%") Then TableName = ET_Utils.ET_DecodeVars(TableName)

                            ' An empty result means the output's workspace kind was not
                            ' recognised, in which case no schema is built and no error is raised
                            ' here.
                            Dim pOutputDataType As String = UsedInGP.ET_DatasourceTypeDetail(TableName)

                            If pOutputDataType <> String.Empty Then

                                Dim pInputDatasets As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                                Dim pGPInVal As IGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pInputDatasets)
                                ' The schema comes from the input dataset; if it cannot be
                                ' decoded, Exit For ends the whole loop, so parameters 3 to 6 get
                                ' no custom checks in this pass.
                                Dim pInFeatClass As IDETable = CType(pGPUtilities, IGPUtilities2).DecodeDETable(pGPInVal)

                                If pInFeatClass Is Nothing Then Exit For
                                Dim pInputFeatClass As IDEFeatureClass = CType(pInFeatClass, IDEFeatureClass)

                                Dim pFields As IFieldsEdit = pInFeatClass.Fields
                                Dim pClone As IClone = pFields
                                ' Fields are cloned so converting them for the output never alters
                                ' the input's own field collection.
                                Dim pOutputFields As IFieldsEdit = pClone.Clone

                                Dim PC_Fields As IFields = Nothing

                                If pOutputDataType = "Shapefile" Then
                                    PC_Fields = UsedInGP.ET_ConvertToDbfFields2(pOutputFields, Nothing)
                                ElseIf pOutputDataType = "PGDB" Or pOutputDataType = "FGDB" Then
                                    ' The flag starts True and is handed to the existence check;
                                    ' only when that check reports a match and the flag comes back
                                    ' False is the name rejected, and the loop ends there as well.
                                    Dim IsShapeFile As Boolean : IsShapeFile = True

                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(TableName, IsShapeFile) Then
                                        If Not IsShapeFile Then
                                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    PC_Fields = UsedInGP.ET_ConvertToPGDBFields2(pOutputFields)
                                Else
                                    ' Index 2 is hard-coded here, which equals i in this branch;
                                    ' PC_Fields stays Nothing, so the unconverted clone carries on
                                    ' below.
                                    pGPMessages.ReplaceError(2, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                End If

                                ' When conversion returns nothing, the cloned input fields are
                                ' used as they are.
                                If Not PC_Fields Is Nothing Then
                                    pOutputFields = PC_Fields
                                End If

                                Dim pIndex As Long
                                ' Guarantees the output schema carries an integer ET_ID field; if
                                ' the converted fields already have one, none is added, so the
                                ' name is never duplicated.
                                pIndex = pOutputFields.FindField("ET_ID")
                                If pIndex = -1 Then
                                    Dim pField As IFieldEdit = New FieldClass
                                    pField.Name = "ET_ID"
                                    pField.Type = esriFieldType.esriFieldTypeInteger
                                    pOutputFields.AddField(pField)
                                End If

                                pClone = pGPValue
                                ' The parameter's own value is cloned so shape type and fields are
                                ' set on a copy, which is then packed back into the parameter;
                                ' this is what lets later tools see the output's geometry type and
                                ' fields before execution.
                                Dim pOutputFeatureClass As IGPValue = CType(pClone.Clone, IGPValue)

                                outDEFeatureClass = pOutputFeatureClass
                                ' The output takes its geometry type from the input, which the
                                ' input parameter's domain limits to polygons.
                                outDEFeatureClass.ShapeType = pInputFeatClass.ShapeType
                                pInFeatClass = outDEFeatureClass
                                pInFeatClass.Fields = pOutputFields
                                pOutputFeatureClass = pInFeatClass

                                CType(pGPUtilities, IGPUtilities2).PackGPValue(pOutputFeatureClass, pGPParam)
                            End If

                        ' CDbl parses with the current culture; text that cannot be parsed throws,
                        ' and the Catch below reports it as a general validation error.
                        Case 3
                            'Ako e so negativna vrednost, vrakja gre!
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                            End If

                        ' Snap choices are covered by their coded-value domains and the Z flag
                        ' needs no extra rule, so these cases do nothing.
                        Case 4
                        Case 5
                        Case 6
                    End Select
                End If
            Next
            Return pGPMessages
        Catch
            ' Any failure adds one general error to whatever messages were gathered so far,
            ' instead of raising.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads parameters by the same indices as ParameterInfo, unpacking each model variable into
    ''' its value before decoding. No snapping happens in this class; the work is delegated to a
    ''' single command string, and failures surface only as messages because the whole body sits
    ''' inside one Try.
    ''' </summary>
    Private Sub Execute_IGPFunction(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            pArray = paramvalues
            Dim pGPParameter As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParameter.Value
            Dim pInFC As IFeatureClass = Nothing
            Dim pSelFC As IFeatureClass = Nothing
            ' In a model a parameter can hold a variable instead of a value; unpacking gives the
            ' actual layer before decoding.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            CType(pGPUtilities, IGPUtilities2).DecodeFeatureLayer(pGPValue, pInFC, Nothing)

            pGPParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            CType(pGPUtilities, IGPUtilities2).DecodeFeatureLayer(pGPValue, pSelFC, Nothing)

            pGPParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            Dim outFeatureClass As String = pGPValue.GetAsText

            Dim pGPEnvironmentManager As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the overwrite setting allows it; otherwise
            ' the tool stops before running anything, leaving the existing data untouched.
            If CType(pGPUtilities, IGPUtilities2).Exists(pGPValue) Then
                If pGPEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(outFeatureClass & " exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities2).Delete(pGPValue)
                Else
                    message.AddError(2, outFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            pGPParameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            ' Validate only rejects negatives; parsing here also follows the current culture.
            Dim SnapTolerance As Double = CDbl(pGPValue.GetAsText)

            pGPParameter = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            Dim SnapWhat As String = pGPValue.GetAsText

            pGPParameter = CType(pArray.Element(5), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            Dim SnapToWhat As String = pGPValue.GetAsText

            pGPParameter = CType(pArray.Element(6), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities, IGPUtilities3).UnpackGPValue(pGPValue)
            ' The cast assumes the unpacked value is a Boolean.
            Dim SnapToZ As Boolean = CType(pGPValue, IGPBoolean).Value

            Dim StrError As String = "Check log file for details."
            Dim StrCommand As String

            Dim tool As String = ("SnapPolygons")
            ' Dataset paths are wrapped in double quotes so paths containing spaces stay single
            ' arguments; the tolerance, choices and Z flag are not quoted.
            Dim inFC As String = """" & UsedInGP.ET_GetDatasetPath(pInFC) & """"
            Dim selFC As String = """" & UsedInGP.ET_GetDatasetPath(pSelFC) & """"
            Dim outFC As String = """" & outFeatureClass & """"

            ' Example: tolerance 0.5, Vertex, All and Z off give SnapPolygons "in" "ref" "out" 0.5
            ' Vertex All False, where CStr of a Boolean yields True or False and the tolerance's
            ' decimal separator follows the current culture.
            StrCommand = tool + " " + inFC + " " + selFC + " " + outFC + " " + CStr(SnapTolerance) + _
                            " " + SnapWhat + " " + SnapToWhat + " " + CStr(SnapToZ)

            ' The call returns only success or failure, so the error message can only point to the
            ' log rather than give a cause.
            Dim bResult As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(StrCommand)

            If Not bResult Then
                message.AddError(2, "Error occured in " & tool & StrError)
                Exit Sub
            End If

        Catch
            ' Any exception during decoding, deletion or the call is turned into a single error
            ' message rather than propagated.
            message.AddError(2, "Point Distance error: " & Err.Description)
        End Try
    End Sub

End Class
