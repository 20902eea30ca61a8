' Defines a geoprocessing tool that takes a polygon feature layer, an output feature class and an
' ID field, and passes them as a command line to an external runner. ParameterInfo fixes the
' parameter order: 0 is the input, 1 the output and 2 the ID field. Validate and Execute both read
' parameters by that position. Validate caches the parameter definitions in pArray on its first
' call and builds the output schema in advance. Execute replaces pArray with the runtime values,
' handles existing outputs, then calls LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. pGPValue is
' reused as scratch space by both methods.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANPolygonAdjacency
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Holds whichever parameter value was unpacked last, in either Validate or Execute; it carries
    ''' no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on its first call and reuses it after that; Execute
    ''' overwrites it with the runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once in the constructor and used for validation, unpacking and packing values,
    ''' existence checks and deletion.
    ''' </summary>
    Private pGPUtilities As GPUtilities
    Public Sub New()
        pGPUtilities = New GPUtilitiesClass
    End Sub

    ''' <summary>
    ''' The getter defers to ET_AllowBackground; the setter discards any assigned value.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Polygon Adjacency"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(106), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1067
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonAdjacency.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPolygonAdjacency"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing supplies no custom dialog for the tool.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself licensed with no condition.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on every read, in the order that Validate and Execute index by position;
    ''' if anything throws, the getter returns Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pederErr As IArray

            Dim pUId As New UID
            Try
                Dim pParamArray As IArray
                Dim pParam As IGPParameterEdit

                ' This UID becomes the ControlCLSID of the ID field parameter further down.
                pUId.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                pParamArray = New ESRI.ArcGIS.esriSystem.Array
                'Input Dataset
                pParam = New GPParameter
                Dim pFCDomain As IGPFeatureClassDomain
                pFCDomain = New GPFeatureClassDomain
                ' The domain accepts only polygon layers as input.
                pFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFCDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)
                'Output Feature Class
                pParam = New GPParameter
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)


                ' ID field parameter: only small integer, integer, string and OID fields can be
                ' picked from the layer chosen as input_dataset.
                pParam = New GPParameterClass
                pParam.DataType = New FieldTypeClass
                pParam.Value = New FieldClass
                Dim pFieldDomain As IGPFieldDomain
                pFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeOID)
                pParam.Domain = pFieldDomain
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "ID field"
                pParam.Enabled = True
                ' The dependency matches the Name of the first parameter, so renaming
                ' "input_dataset" requires changing this string too.
                pParam.AddDependency("input_dataset")
                pParam.Name = "ID_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParam.ControlCLSID = pUId
                pParamArray.Add(pParam)


                Return pParamArray
            Catch ex As Exception
                pederErr = Nothing
            End Try
            Return pederErr
        End Get
    End Property

    Private Function IGPFunction_Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Try
            ' The definitions are built only once, so every later Validate call reuses the same
            ' parameter objects.
            Dim getOutput As Boolean = pArray Is Nothing
            If getOutput Then pArray = IGPFunction_ParameterInfo
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim i As Integer
            For i = 0 To pArray.Count - 1

                Dim pGPParam As IGPParameter = CType(pArray.Element(i), IGPParameter)
                ' paramvalues is indexed in parallel with pArray, so the two must have the same
                ' order and count.
                Dim pEditPram As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pEditPram)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(i)

                ' Empty values are skipped, so no output schema is built until the output
                ' parameter holds text.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then 'Input Dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputFile As String = pGPValue.GetAsText
                            ' A "%" marks variables embedded in the path, which ET_DecodeVars
                            ' expands before the path is used.
                            If inputFile.Contains("%") Then
                                inputFile = ET_Utils.ET_DecodeVars(inputFile)
                            End If
                        End If
                    ElseIf i = 1 Then 'Output Dataset
                        Dim outputFile As String = pGPValue.GetAsText
                        If outputFile.Contains("%") Then
                            outputFile = ET_Utils.ET_DecodeVars(outputFile)
                        End If
                        ' An empty type string means the workspace kind is unknown, and the schema
                        ' step is skipped; "Shapefile", "PGDB" and "FGDB" are handled, and any
                        ' other value is reported as unsupported.
                        Dim outputType = ET_DatasourceTypeDetail(outputFile)

                        If outputType <> String.Empty Then
                            Dim pParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter) 'input
                            Dim pValue As IGPValue = pGPUtilities.UnpackGPValue(pParam)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pValue)
                            ' If the input cannot be decoded as a table, for example before it is
                            ' set, the loop ends and no later parameter is post-processed.
                            If pDETable Is Nothing Then Exit For
                            Dim pDEFClassIn As IDEFeatureClass = CType(pDETable, IDEFeatureClass)
                            Dim pFields As IFieldsEdit = pDETable.Fields 'input
                            ' Cloning keeps the renames and the added ET_Adj field from touching
                            ' the input's own field set.
                            Dim pClone As IClone = pFields
                            Dim pFieldsEdit As IFieldsEdit = pClone.Clone

                            'Check for dbf name restrictions
                            Dim pErrFields As IFields = Nothing
                            If outputType = "Shapefile" Then
                                ' The converter returns adjusted fields or Nothing; Nothing leaves
                                ' the cloned fields as they are.
                                pErrFields = ET_ConvertToDbfFields2(pFieldsEdit, Nothing)
                            ElseIf outputType = "PGDB" Or outputType = "FGDB" Then
                                Dim canOverwrite As Boolean = True
                                'Check if Feature Class already exists
                                If ET_DoesPGDBFeatureClassExist(outputFile, canOverwrite) Then
                                    If Not canOverwrite Then
                                        ' Severity 2 replaces the output parameter's message with
                                        ' an error, and the loop stops.
                                        pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                'Check for Fieldnames with special character
                                pErrFields = ET_ConvertToPGDBFields2(pFieldsEdit)
                            Else
                                pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            If Not pErrFields Is Nothing Then
                                pFieldsEdit = pErrFields 'use converted fields
                            End If

                            'add fields
                            Dim index As Long = pFieldsEdit.FindField("ET_Adj")
                            If index = -1 Then
                                Dim pField As IFieldEdit
                                pField = New Field
                                pField.Name = "ET_Adj"
                                pField.Type = esriFieldType.esriFieldTypeString
                                pFieldsEdit.AddField(pField)
                            End If

                            ' The output value is cloned and given the input's shape type and the
                            ' prepared fields, then packed back into paramvalues so that later
                            ' tools see the expected schema.
                            pClone = pGPValue
                            Dim pOutDEGPValue As IGPValue = pClone.Clone
                            Dim pOutDEFC As IDEFeatureClass = pOutDEGPValue
                            pOutDEFC.ShapeType = pDEFClassIn.ShapeType
                            pDETable = CType(pOutDEFC, IDETable)
                            pDETable.Fields = pFieldsEdit
                            pOutDEGPValue = pDETable
                            pGPUtilities.PackGPValue(pOutDEGPValue, pEditPram)
                        End If
                    ElseIf i = 2 Then 'Id Field
                    End If
                End If
            Next

            Return pGPMessages
        Catch ex As Exception
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the three parameters by position, resolves the input layer to a feature class, applies
    ''' the overwrite setting, then runs the command and reports failures as errors.
    ''' </summary>
    Private Sub IGPFunction_Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction.Execute
        Dim pFClass As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim OutputFC As String
        Dim id_field As String = String.Empty
        Try

            pArray = paramvalues
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then 'for Models-to-scripts compatibility
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills pFClass, whose dataset path is quoted into the command
            ' below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, Nothing)
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then 'for Models-to-scripts compatibility
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            OutputFC = pGPValue.GetAsText
            Dim envir As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            'Check Overwrite Output from Geoprocessing Options
            If pGPUtilities.Exists(pGPValue) Then
                If envir.OverwriteOutput Then
                    message.AddWarning(OutputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then 'for Models-to-scripts compatibility
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty ID field leaves id_field as String.Empty, so the command ends with a
            ' trailing space and no field name.
            If Not pGPValue.IsEmpty Then
                id_field = pGPValue.GetAsText
            End If

            '"gpClass.tool_name param1 param2 .. paramN"

            Dim detailed_log As String = "Check log file for details."
            Dim tool_name As String = "PolygonAdjacency"
            ' Both paths are quoted so that spaces survive, while the field name is not quoted.
            ' For example, input C:\data\parcels.shp, output C:\out\adj.shp and field FID give:
            ' PolygonAdjacency "C:\data\parcels.shp" "C:\out\adj.shp" FID.
            Dim in_layer As String = """" & ET_GetDatasetPath(pFClass) & """"
            Dim out_fc As String = """" & OutputFC & """"
            Dim command As String = tool_name & " " & in_layer & " " & out_fc & " " & id_field
            ' The runner reports only True or False, so a failure is turned into a generic
            ' severity 2 error that points to the log.
            Dim Result As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(command)
            If Not Result Then
                message.AddError(2, "Error occured in " & tool_name & detailed_log)
            End If

        Catch ex As Exception
            ' Any exception during execution is recorded as a severity 2 error using
            ' Err.Description.
            message.AddError(2, "Thin Points error: " & Err.Description)
        End Try
    End Sub
End Class
