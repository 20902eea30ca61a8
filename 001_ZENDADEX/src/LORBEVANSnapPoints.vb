' Defines an ArcGIS geoprocessing tool that moves points from an input point layer onto features
' of a reference layer and writes the result to a new feature class. ParameterInfo fixes seven
' parameters in a set order, and both Validate and Execute read them by that position. Validate
' checks that the input and reference layers share a geographic coordinate system. It also builds
' the output schema from the input's fields, adding ET_ID and ET_Status. Execute does no geometry
' work itself: it reads the parameter values, handles an existing output, and passes one command
' string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared,
' and Execute replaces pArray with the values it is given.
Imports System.IO
Imports System.Resources

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geoprocessing function that snaps points to a reference dataset
''' </summary>
Public Class LORBEVANSnapPoints
Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' One utilities object serves the whole instance for unpacking, decoding, existence checks,
    ''' deletion and packing of parameter values.
    ''' </summary>
    Private pGPUtilities As IGPUtilities = New GPUtilities
    ''' <summary>
    ''' Scratch holder for the value being examined; Validate and Execute overwrite it on each
    ''' parameter, so it keeps no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Left empty until Validate fills it lazily from ParameterInfo; Execute later assigns it the
    ''' runtime value array.
    ''' </summary>
    Private pArray As IArray = Nothing

#Region "IGPToolBackground"

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The getter defers to the shared ETCommon setting, and the setter discards whatever
            ' value it is given.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property

#End Region

#Region "IGPFunction Members"

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Snap Points"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(58)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1117
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked for beside the running assembly, so it is found only if it
            ' is installed in that same directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSnapPoints.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSnapPoints"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made, so the tool always reports that it is available.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' A fresh array is built on every call, and its order matters: Validate and
                ' Execute address parameters by index 0 to 6. If any step throws, the getter
                ' returns Nothing instead of a partial list.
                Dim pParameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParameterEdit As IGPParameterEdit
                Dim pFeatureClassDomain As IGPFeatureClassDomain

                ' 0 - Input Dataset
                pParameterEdit = New GPParameter
                pFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' Only point feature classes are accepted as input. The reference parameter gets
                ' no domain, so it accepts any geometry type.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParameterEdit.DataType = New GPFeatureLayerType
                pParameterEdit.Domain = pFeatureClassDomain
                pParameterEdit.Value = New GPFeatureLayer
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Input Dataset"
                pParameterEdit.Name = "input_dataset"
                pParameterEdit.Enabled = True
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameterEdit)

                ' 1 - Reference Dataset
                pParameterEdit = New GPParameter
                pParameterEdit.DataType = New GPFeatureLayerType
                pParameterEdit.Value = New GPFeatureLayer
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Reference dataset"
                pParameterEdit.Name = "reference_dataset"
                pParameterEdit.Enabled = True
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameterEdit)

                ' 2 - Output Feature Class
                pParameterEdit = New GPParameter
                ' The output is declared as a DEFeatureClass so Validate can later attach a shape
                ' type and field list to it.
                pParameterEdit.DataType = New DEFeatureClassType
                pParameterEdit.Value = New DEFeatureClass
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameterEdit.DisplayName = "Output Feature Class"
                pParameterEdit.Name = "out_feature_class"
                pParameterEdit.Enabled = True
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameterEdit)

                ' 3 - Snap Tolerance
                pParameterEdit = New GPParameter
                ' Execute turns this double into a number again by parsing its text with CDbl.
                pParameterEdit.DataType = New GPDoubleType
                pParameterEdit.Value = New GPDouble
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Snap Tolerance"
                pParameterEdit.Enabled = True
                pParameterEdit.Name = "snap_tolerance"
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameterEdit)

                ' 4 - Snap Type
                pParameterEdit = New GPParameter
                pParameterEdit.DataType = New GPStringType
                pParameterEdit.Value = New GPString
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Snap To What"
                pParameterEdit.Enabled = True
                pParameterEdit.Name = "snap_to_what"
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pCodedValueSnap As ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain
                pCodedValueSnap = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomain
                ' Execute forwards the chosen code text, either "Vertex" or "Nearest", to the
                ' runner unchanged.
                pCodedValueSnap.AddStringCode("Vertex", "Vertex")
                pCodedValueSnap.AddStringCode("Nearest", "Nearest")
                pParameterEdit.Domain = pCodedValueSnap
                pParameterArray.Add(pParameterEdit)

                ' 5 - Snap To Z
                pParameterEdit = New GPParameter
                pParameterEdit.DataType = New GPBooleanType
                pParameterEdit.Value = New GPBoolean
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Snap to Z"
                pParameterEdit.Enabled = True
                pParameterEdit.Name = "snap_to_Z"
                ' The two boolean options are optional, yet Execute casts them to IGPBoolean and
                ' reads .Value, passing False or True on to the runner.
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameterEdit)

                ' 6 - Use Spatial Reference
                pParameterEdit = New GPParameter
                pParameterEdit.DataType = New GPBooleanType
                pParameterEdit.Value = New GPBoolean
                pParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterEdit.DisplayName = "Spatial Ref From Source"
                pParameterEdit.Enabled = True
                pParameterEdit.Name = "spatial_ref_from_source"
                pParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameterEdit)

                Return pParameterArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim pGPParameter, pGPParameterValue As IGPParameter
        Dim pQueryFilter As IQueryFilter = Nothing

        Try
            ' Parameter info is built only once per instance and then reused. If Execute has
            ' already run on this instance, this array is the one Execute assigned.
            If (pArray Is Nothing) Then pArray = IGPFunction_ParameterInfo
            ' Standard framework validation runs first, and the loop below reads message i for
            ' parameter i so it can replace it with a custom error.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                ' The value array is indexed with the same i as the definitions, so the two arrays
                ' must stay the same length and order.
                pGPParameterValue = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameterValue)
                pGPMessage = pGPMessages.GetMessage(i)

                ' Empty parameters get no custom checks; they keep whatever message
                ' InternalValidate produced.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0 'Input Dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sInputDataset As String
                                sInputDataset = pGPValue.GetAsText
                                If sInputDataset.Contains("%") Then
                                    sInputDataset = ET_Utils.ET_DecodeVars(sInputDataset)
                                End If
                                pQueryFilter = Nothing
                                ' DecodeFeatureLayer fills pInputFeatureClass by reference, and
                                ' case 1 relies on that variable being filled in this same pass.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, pQueryFilter)
                            End If
                        Case 1 'Reference dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sRefDataset As String
                                sRefDataset = pGPValue.GetAsText
                                If sRefDataset.Contains("%") Then
                                    sRefDataset = ET_Utils.ET_DecodeVars(sRefDataset)
                                End If
                                pQueryFilter = Nothing
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFeatureClass, pQueryFilter)
                                ' The coordinate system check runs only when the input decoded
                                ' earlier in the loop. If the input is empty or missing, the
                                ' reference parameter passes unchecked.
                                If Not (pInputFeatureClass Is Nothing) Then
                                    ' Same Geographic Coordinate System should be used for Input and Reference datasets
                                    Dim pGeoDataset As IGeoDataset
                                    pGeoDataset = CType(pInputFeatureClass, IGeoDataset)
                                    Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = pGeoDataset.SpatialReference
                                    pGeoDataset = CType(pRefFeatureClass, IGeoDataset)
                                    Dim pSpatialRef2 As ESRI.ArcGIS.Geometry.ISpatialReference = pGeoDataset.SpatialReference
                                    If Not (ETCommon.ET_CompareGCS(pSpatialRef, pSpatialRef2)) Then
                                        ' The error replaces the reference parameter's message, so
                                        ' it appears next to that parameter in the dialog.
                                        pGPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case 2 'Output Feature Class
                            Dim sOutput_Dataset As String
                            sOutput_Dataset = pGPValue.GetAsText
                            If sOutput_Dataset.Contains("%") Then
                                ' Percent-delimited variables are expanded before the path is
                                ' classified, so the workspace type is judged from the real path.
                                sOutput_Dataset = ET_Utils.ET_DecodeVars(sOutput_Dataset)
                            End If
                            ' An empty result means the output location is not recognised, and no
                            ' schema is built. "Shapefile", "PGDB" and "FGDB" are the values
                            ' handled below.
                            Dim OutHandle As String = UsedInGP.ET_DatasourceTypeDetail(sOutput_Dataset)
                            If OutHandle <> String.Empty Then
                                Dim pTableParam As IGPParameter = paramvalues.Element(0)
                                Dim pInputTableValue As IGPValue = pGPUtilities.UnpackGPValue(pTableParam)
                                ' The output schema is taken from the input parameter at index 0.
                                ' If that cannot be decoded as a table, Exit Try leaves the whole
                                ' loop, so no later parameter gets custom checks.
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pInputTableValue)
                                If pDETable Is Nothing Then Exit Try
                                Dim pIDEFeatureClass As IDEFeatureClass = CType(pDETable, IDEFeatureClass)
                                Dim pInputFields As IFieldsEdit
                                pInputFields = CType(pDETable.Fields, IFieldsEdit)
                                Dim pFieldsClone As IClone
                                pFieldsClone = CType(pInputFields, IClone)
                                Dim pFieldsEdit As IFieldsEdit
                                ' The fields are cloned so the added fields and conversions below
                                ' do not alter the input's field collection.
                                pFieldsEdit = CType(pFieldsClone.Clone(), IFieldsEdit)
                                Dim pFEFields As IFields
                                pFEFields = Nothing
                                If OutHandle = "Shapefile" Then
                                    ' For shapefile output, the field list is converted to
                                    ' dBASE-compatible definitions.
                                    pFEFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFieldsEdit, IFields), Nothing)
                                ElseIf OutHandle = "PGDB" Or OutHandle = "FGDB" Then
                                    Dim FlagPGDB As Boolean = True
                                    ' An error is raised only when the call returns True and
                                    ' FlagPGDB, which starts as True, is False afterwards; in that
                                    ' case the name is rejected and the loop ends.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutput_Dataset, FlagPGDB) Then
                                        If FlagPGDB = False Then
                                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit Try
                                        End If
                                    End If
                                    pFEFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFieldsEdit, IFields))
                                Else
                                    ' For any other workspace type the error is recorded, but
                                    ' pFEFields stays Nothing, so the unconverted clone still gets
                                    ' the extra fields and is packed below.
                                    pGPMessages.ReplaceError(2, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                End If
                                ' A conversion that returns Nothing leaves the cloned fields in
                                ' use.
                                If Not (pFEFields Is Nothing) Then pFieldsEdit = pFEFields

                                ' FindField returns -1 when the name is absent, so ET_ID is added
                                ' only once even if the input already carries it.
                                Dim pIndexToAdd1 As Long = pFieldsEdit.FindField("ET_ID")
                                If pIndexToAdd1 = -1 Then
                                    Dim pFieldEdit1 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                    pFieldEdit1.Name_2 = "ET_ID"
                                    pFieldEdit1.Type_2 = esriFieldType.esriFieldTypeInteger
                                    pFieldsEdit.AddField(pFieldEdit1)
                                End If

                                ' ET_Status is added under the same rule, as a string field.
                                Dim pIndexToAdd2 As Long = pFieldsEdit.FindField("ET_Status")
                                If pIndexToAdd2 = -1 Then
                                    Dim pFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                    pFieldEdit2.Name_2 = "ET_Status"
                                    pFieldEdit2.Type_2 = esriFieldType.esriFieldTypeString
                                    pFieldsEdit.AddField(pFieldEdit2)
                                End If

                                Dim pOutGPValue As IGPValue
                                Dim pOutIDEFeatureClass As IDEFeatureClass
                                Dim pValueClone As IClone
                                pValueClone = CType(pGPValue, IClone)
                                ' The output value is cloned before its shape type and fields are
                                ' set, and the clone is what gets packed back.
                                pOutGPValue = CType(pValueClone.Clone(), IGPValue)
                                pOutIDEFeatureClass = pOutGPValue
                                ' The output takes the input's shape type, so a point input
                                ' declares a point output.
                                pOutIDEFeatureClass.ShapeType = pIDEFeatureClass.ShapeType
                                pDETable = pOutIDEFeatureClass
                                pDETable.Fields = pFieldsEdit
                                pOutGPValue = pDETable
                                ' Packing writes the described schema back into the output
                                ' parameter's value, which makes the new fields visible in the
                                ' dialog and to later model steps.
                                pGPUtilities.PackGPValue(pOutGPValue, pGPParameterValue)
                            End If
                    End Select
                End If
            Next
        Catch
            ' Any exception adds one general error to the messages already collected, instead of
            ' throwing out of Validate.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return pGPMessages
    End Function


    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing
        Dim pFeatureLayerName As IGPParameter
        Dim pQueryFilter As IQueryFilter = Nothing

        Dim pInputValue As IGPValue
        Dim SnapType As Double
        Dim bSnapToZ, bUseSpatialRef As Boolean
        Dim pSTString As String
        Dim pBoolean As IGPBoolean

        Try
            ' From here on the runtime values replace the cached definitions in pArray, and every
            ' index below refers to the same order that ParameterInfo builds.
            pArray = paramvalues

            ' Get the name value of the input dataset
            pFeatureLayerName = pArray.Element(0)
            pGPValue = pFeatureLayerName.Value
            ' Values from a model variable are unpacked to the real value before they are decoded;
            ' a direct value is used as it is.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            ' The query filter is reset before each decode, and nothing afterwards uses it; only
            ' the feature class is kept.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, pQueryFilter)

            ' Reference dataset
            pFeatureLayerName = pArray.Element(1)
            pGPValue = pFeatureLayerName.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFeatureClass, pQueryFilter)

            ' Get Output_FeatureClass name
            pFeatureLayerName = pArray.Element(2)
            pInputValue = pFeatureLayerName.Value
            If TypeOf pInputValue Is IGPVariable Then
                pInputValue = pGPUtilities.UnpackGPValue(pInputValue)
            End If
            ' The output path text is taken before the existence check, so it can appear in the
            ' warning or error message.
            Dim pOutputFC As String = pInputValue.GetAsText

            ' Delete output feature classes if they exist
            Dim pGPEnvironmentManager As IGeoProcessorSettings
            pGPEnvironmentManager = CType(envMgr, IGeoProcessorSettings)
            ' If the output already exists and overwriting is allowed, it is deleted before the
            ' runner starts. Otherwise an error is added and Execute returns without running
            ' anything.
            If pGPUtilities.Exists(pInputValue) Then
                If pGPEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(pOutputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pInputValue)
                Else
                    message.AddError(2, pOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pFeatureLayerName = pArray.Element(3)
            pInputValue = pFeatureLayerName.Value
            If TypeOf pInputValue Is IGPVariable Then
                pInputValue = pGPUtilities.UnpackGPValue(pInputValue)
            End If
            ' CDbl parses with the current culture. Text that is not a number throws, and the
            ' outer Catch reports it as a Global Snap error.
            SnapType = CDbl(pInputValue.GetAsText)

            pFeatureLayerName = pArray.Element(4)
            pInputValue = pFeatureLayerName.Value
            If TypeOf pInputValue Is IGPVariable Then
                pInputValue = pGPUtilities.UnpackGPValue(pInputValue)
            End If
            pSTString = pInputValue.GetAsText

            pFeatureLayerName = pArray.Element(5)
            pInputValue = pFeatureLayerName.Value
            If TypeOf pInputValue Is IGPVariable Then
                pInputValue = pGPUtilities.UnpackGPValue(pInputValue)
            End If
            ' The cast to IGPBoolean assumes the value really is a boolean; any other type throws
            ' into the outer Catch.
            pBoolean = CType(pInputValue, IGPBoolean)
            bSnapToZ = pBoolean.Value

            pFeatureLayerName = pArray.Element(6)
            pInputValue = pFeatureLayerName.Value
            If TypeOf pInputValue Is IGPVariable Then
                pInputValue = pGPUtilities.UnpackGPValue(pInputValue)
            End If
            pBoolean = CType(pInputValue, IGPBoolean)
            bUseSpatialRef = pBoolean.Value
            Dim sTail As String = "Check log file for details."

            Dim sToolName As String = "SnapPoints"
            Dim sSNParams As String
            ' Each path is wrapped in double quotes so paths with spaces stay single tokens in the
            ' command string.
            Dim sInputFC As String = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"
            Dim sRefFC As String = """" & UsedInGP.ET_GetDatasetPath(pRefFeatureClass) & """"
            Dim sOutputFC As String = """" & pOutputFC & """"
            ' Builds one space-separated command string for the runner. VB formats the Double
            ' and Booleans with the current culture. For example, tolerance 2.5 with "Vertex", Z
            ' on and spatial ref off gives: SnapPoints "in" "ref" "out" 2.5 Vertex True False.
            sSNParams = sToolName & " " & sInputFC & " " & sRefFC & " " & sOutputFC & " " & SnapType & " " & pSTString & " " & bSnapToZ & " " & bUseSpatialRef
            ' The runner reports only success or failure. A False result becomes one error message
            ' that points the user to the log file.
            Dim pIsCompleted As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sSNParams)
            If pIsCompleted = False Then
                message.AddError(2, "Error occured in " & sToolName & sTail)
            End If

        Catch
            ' Every exception from unpacking, casting, parsing, deleting or running ends here as a
            ' single error, and Execute returns normally.
            message.AddError(2, "Global Snap error: " & Err.Description)
        End Try
    End Sub

#End Region


End Class
