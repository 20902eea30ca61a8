' Defines a geoprocessing tool that clips an input feature layer with a polygon layer and writes
' the result to a new feature class. ParameterInfo declares three parameters in a fixed order:
' input, clip, output. Validate and Execute both read them by index 0, 1 and 2, so that order must
' not change. Validate checks that the two inputs share a geographic coordinate system and gives
' the output parameter a schema derived from the input's fields. Execute resolves the three
' values, handles an existing output, and builds the quoted command string. The fields pArray and
' pGPValue are shared and rewritten by both Validate and Execute.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Clips the features of the input dataset to the polygons of the clip dataset. The clip itself
''' runs through LORBEVAN_RunFunction as a text command, and this class only validates the parameters
''' and builds that command.
''' </summary>
Public Class LORBEVANClip
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch value reassigned for every parameter in Validate and Execute; it only holds meaning
    ''' within the current call.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily with the parameter definitions, while Execute replaces it with
    ''' the parameter values it receives.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter discards the assigned value, so this property always reports what
            ' ET_AllowBackground returns.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#Region "IGPFunction Interface"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Clip"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim aNum As Integer = 132
            Return LORBEVANUtils.CreateFunctionNames(aNum)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1017
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application, so the .chm
            ' must be installed there.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANClip.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANClip"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the dialog to the geoprocessing framework instead of a
            ' custom form.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while building the parameters yields Nothing rather than an exception.
            Try
                Dim pParamArray As IArray = New ArrayClass 'Holds the parameters for this tool
                Dim pParameter As IGPParameterEdit
                Dim pDomain As IGPFeatureClassDomain

                ' Input dataset
                pParameter = New GPParameter
                ' There is no domain here, so the input layer may have any geometry type.
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParameter)

                ' Clip dataset: only polygons
                pParameter = New GPParameter
                pDomain = New GPFeatureClassDomain
                ' Limiting the domain to polygons makes the framework reject point or line layers
                ' as the clip dataset.
                pDomain.AddType(esriGeometryType.esriGeometryPolygon)

                pParameter.DataType = New GPFeatureLayerType
                pParameter.Domain = pDomain
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Clip dataset"
                pParameter.Enabled = True
                pParameter.Name = "clip_dataset"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParameter)

                ' Output feature class
                pParameter = New GPParameter
                ' The output starts as an empty DE feature class; Validate later gives it fields
                ' and a shape type.
                pParameter.DataType = New DEFeatureClassType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Name = "out_feature_class"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParameter)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPParam As IGPParameter
        Dim pParam As IGPParameter
        Dim pMessages As IGPMessages = New GPMessages
        Dim pMessage As IGPMessage
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing

        Try
            Dim pQueryFilter As IQueryFilter
            ' The definitions are built once and cached for later Validate calls.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate yields one message per parameter, and the loop below edits those
            ' messages by the same index through ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Generate field info from the input dataset
            Dim aPath As String
            Dim aRef As String
            ' The loop runs in ascending order, so the input class from index 0 is already decoded
            ' when index 1 compares coordinate systems.
            For aInd As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(aInd)
                pGPParam = paramvalues.Element(aInd)

                pGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                pMessage = pMessages.GetMessage(aInd)

                ' Empty parameters are skipped, so no coordinate system check or output schema
                ' happens until a value is entered.
                If Not pGPValue.IsEmpty Then
                    If aInd = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            aPath = pGPValue.GetAsText
                            'Try decoding Workspace path
                            If aPath.Contains("%") Then aPath = ET_Utils.ET_DecodeVars(aPath)

                            pQueryFilter = Nothing
                            ' DecodeFeatureLayer opens the layer's feature class into
                            ' pFeatureClass by reference; the query filter it returns is not used.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

                        End If
                    ElseIf aInd = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            aRef = pGPValue.GetAsText
                            'Try decoding Workspace path
                            If aRef.Contains("%") Then aRef = ET_Utils.ET_DecodeVars(aRef)

                            pQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFeatureClass, pQueryFilter)

                            ' The comparison runs only when the input dataset was opened earlier
                            ' in this loop.
                            If Not pFeatureClass Is Nothing Then
                                Dim pGeoDs As IGeoDataset = pFeatureClass
                                Dim pSpatRefInput1 As ISpatialReference 'spatial reference
                                Dim pSpatRefInput2 As ISpatialReference
                                pSpatRefInput1 = pGeoDs.SpatialReference
                                pGeoDs = pRefFeatureClass
                                pSpatRefInput2 = pGeoDs.SpatialReference
                                ' Only the geographic coordinate systems are compared, through
                                ' ET_CompareGCS; a mismatch replaces the clip parameter's message
                                ' with error code 2.
                                If Not ETCommon.ET_CompareGCS(pSpatRefInput1, pSpatRefInput2) Then pMessages.ReplaceError(aInd, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                            End If
                        End If
                    ElseIf aInd = 2 Then
                        Dim outputName As String
                        Dim outputDSType As String
                        Dim pDEFields As ESRI.ArcGIS.Geodatabase.IFields

                        outputName = pGPValue.GetAsText
                        If outputName.Contains("%") Then outputName = ET_Utils.ET_DecodeVars(outputName)
                        ' An empty type means the output path was not recognized, and the output
                        ' value is then left as it is, with no message.
                        outputDSType = UsedInGP.ET_DatasourceTypeDetail(outputName)
                        If outputDSType <> String.Empty Then
                            Dim pOutGPParam As IGPParameter
                            Dim pOutGPValue As IGPValue
                            Dim pDEFeatureClass As IDEFeatureClass
                            Dim pEsriOutgoingFields As IFields
                            Dim pOutputField As ESRI.ArcGIS.Geodatabase.IField
                            Dim pOutputFieldEdit As IFieldEdit
                            Dim pTable As IDETable
                            Dim pClone As IClone
                            Dim pOutputFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

                            ' The schema is taken from parameter 0, the input dataset, not from
                            ' the output value.
                            pOutGPParam = paramvalues.Element(0)
                            pOutGPValue = pGPUtilities.UnpackGPValue(pOutGPParam)

                            pTable = pGPUtilities.DecodeDETable(pOutGPValue)
                            ' Exit For ends the whole loop, which has no side effect here because
                            ' the output is the last parameter.
                            If pTable Is Nothing Then Exit For
                            pDEFeatureClass = CType(pTable, IDEFeatureClass)
                            pEsriOutgoingFields = pTable.Fields
                            pClone = CType(pEsriOutgoingFields, ESRI.ArcGIS.esriSystem.IClone)
                            ' The input's fields are cloned so that conversion and adding Id do
                            ' not change the input's DE table.
                            pOutputFieldsEdit = CType(pClone.Clone, ESRI.ArcGIS.Geodatabase.IFieldsEdit)

                            pDEFields = Nothing
                            If outputDSType = "Shapefile" Then
                                ' Shapefile output converts the fields to dBASE-compatible
                                ' definitions.
                                pDEFields = UsedInGP.ET_ConvertToDbfFields2(CType(pOutputFieldsEdit, IFields), Nothing)
                            ElseIf outputDSType = "PGDB" Or outputDSType = "FGDB" Then
                                Dim cmpResult As Boolean = True
                                ' When the feature class already exists and the helper sets
                                ' cmpResult to False, the name is rejected and the schema is not
                                ' built.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outputName, cmpResult) Then
                                    If cmpResult = False Then
                                        pMessages.ReplaceError(aInd, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pDEFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pOutputFieldsEdit, IFields))
                            Else
                                ' Any recognized type other than Shapefile, PGDB or FGDB is
                                ' reported as an unsupported workspace.
                                pMessages.ReplaceError(aInd, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the converter returns Nothing, the unconverted clone is kept as
                            ' the schema.
                            If Not pDEFields Is Nothing Then pOutputFieldsEdit = pDEFields

                            ' FindField returns -1 when the field is absent, and only then is Id
                            ' added, so it never appears twice. For example, input fields
                            ' OBJECTID, Shape, Name give an output with an extra integer Id.
                            Dim pFldIndex As Long = pOutputFieldsEdit.FindField("Id")

                            'Add new ID field
                            If pFldIndex = -1 Then
                                pOutputField = New ESRI.ArcGIS.Geodatabase.Field
                                pOutputFieldEdit = CType(pOutputField, IFieldEdit)

                                pOutputFieldEdit.Name = "Id"
                                pOutputFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                                pOutputFieldsEdit.AddField(pOutputField)
                            End If

                            'Create new output value (including shape type)
                            pClone = CType(pGPValue, IClone)
                            ' The output value is cloned and gets the input's shape type, so a
                            ' polyline input produces a polyline output schema.
                            Dim pNewGPValue As IGPValue = CType(pClone.Clone, IGPValue)

                            Dim pNewDEFeatureClass As IDEFeatureClass = CType(pNewGPValue, IDEFeatureClass)
                            pNewDEFeatureClass.ShapeType = pDEFeatureClass.ShapeType

                            pTable = CType(pNewDEFeatureClass, IDETable)
                            'Set updated fields
                            pTable.Fields = pOutputFieldsEdit

                            ' Packing writes the new schema back into the output parameter, so its
                            ' fields are known before Execute runs.
                            pNewGPValue = pTable

                            'Update outgoing GPValue
                            pGPUtilities.PackGPValue(pNewGPValue, pGPParam)

                        End If
                    End If
                End If
            Next

            ' These are the per-parameter messages, including any replaced errors.
            Return pMessages

        Catch ex As Exception
            'There was an error while checking for errors
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            ' An exception adds one extra error instead of replacing a parameter's message, so the
            ' earlier validation messages are still returned.
            Return pMessages
        End Try


    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pGPParam As IGPParameter
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing

        Dim outputValue As String
        Dim errValue As String

        Try
            Dim pQueryFilter As IQueryFilter
            ' Parameters are read here in the order set by ParameterInfo: input, clip, output.
            pArray = paramvalues 'Needed to store the parameterinfo
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value

            ' A parameter may hold a variable instead of a value; it is unpacked so that
            ' DecodeFeatureLayer and GetAsText work on the real dataset.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            'Open input dataset
            pQueryFilter = Nothing
            ' Opens the input feature class by reference; its dataset path is used in the command
            ' below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

            'Open clip dataset
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFeatureClass, pQueryFilter)

            'Open output file
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The output's text is used both in the overwrite messages and as the command's output
            ' argument.
            outputValue = pGPValue.GetAsText
            With CType(envMgr, IGeoProcessorSettings)
                'Check existence
                If pGPUtilities.Exists(pGPValue) Then
                    ' With overwrite on, the existing output is deleted after a warning. With it
                    ' off, an error is added and the sub returns before any command runs.
                    If .OverwriteOutput Then
                        message.AddWarning(outputValue & " exists. It will be overwritten")
                        pGPUtilities.Delete(pGPValue)
                    Else
                        message.AddError(2, outputValue & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                        Exit Sub
                    End If
                End If
            End With

            ' Suffix appended to the failure message when the command reports failure.
            errValue = "Check log file for details."

            ' Clip - Select elements of one feature dataset that overlay another feature dataset
            Dim pFuncName As String = "ClipSingle"
            ' Each path is wrapped in double quotes so that a path containing spaces stays a
            ' single argument, as with "C:\Data\My Roads.shp".
            Dim pFldInInput As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim pInputClipFC As String = """" & UsedInGP.ET_GetDatasetPath(pRefFeatureClass) & """"
            Dim pFldOutputFC As String = """" & outputValue & """"
            ' The command has the form: function name, input path, clip path, output path,
            ' separated by spaces, for example ClipSingle "C:\in.shp" "C:\clip.shp" "C:\out.shp".
            Dim pParamStr As String = pFuncName & " " & pFldInInput & " " & pInputClipFC & " " & pFldOutputFC
            ' Only the Boolean result is checked; False becomes an error message, and details are
            ' left to the log file.
            Dim lRes As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pParamStr)

            If Not lRes Then
                message.AddError(2, "Error occured in " & pFuncName & errValue)
            End If

        Catch
            ' Any exception raised during execution is turned into an error message instead of
            ' propagating to the framework.
            message.AddError(2, "Erase error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
