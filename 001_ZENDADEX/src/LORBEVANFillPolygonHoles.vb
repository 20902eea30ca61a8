' Registers a geoprocessing tool that fills holes in polygon features, with an optional area
' limit. The tool framework reads ParameterInfo for the parameter definitions. It then calls
' Validate while the user edits values. Validate checks the maximum area and builds the output
' feature class schema from the input's fields. Execute reads the three values by position,
' handles an existing output, and packs everything into one argument string for
' LORBEVAN_RunFunction. Validate and Execute share pArray and pGPValue, so the two methods must
' agree on the parameter order 0, 1, 2.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ZENDADEX.UsedInGP

''' <summary>
''' Geoprocessing tool with three parameters in a fixed order: input polygon layer, output
''' feature class and optional maximum hole area. Validate builds the output schema, and Execute
''' passes all three values to LORBEVAN_RunFunction as one argument string.
''' </summary>
Public Class LORBEVANFillPolygonHoles
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch value reused by Validate and Execute; each step overwrites it before reading, so no
    ''' value carries over between parameters.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on first use, and Execute replaces it with the run's
    ''' values, so on a later Validate call on the same instance the loop iterates over those values
    ''' instead of the definitions.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Fill Polygon Holes"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            FullName = LORBEVANUtils.CreateFunctionNames(104)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = 1059
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up beside the running application's executable, not in the
            ' current working directory.
            HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANFillPolygonHoles.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "LORBEVANFillPolygonHoles"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Assigned values are discarded, so the result of each read comes only from
    ''' ET_AllowBackground.
    ''' </summary>
    Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' A new array is built on every read, and any exception yields Nothing instead of a partial
    ''' list; the order added here is the order Validate and Execute index into.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim array As IArray
            Try
                Dim parameterArray As IArray
                parameterArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pGPFeatureDomain As IGPFeatureClassDomain
                Dim parameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

                'input poly fc
                parameter2 = New GPParameterClass
                pGPFeatureDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomainClass
                With pGPFeatureDomain
                    ' Only polygon layers pass this domain, which is why Validate copies the
                    ' input's shape type to the output unchanged.
                    .AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                End With
                With parameter2
                    .DataType = New GPFeatureLayerTypeClass
                    .Domain = pGPFeatureDomain
                    .Value = New GPFeatureLayerClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameterArray.Add(parameter2)

                'output poly fc
                parameter2 = New GPParameterClass
                With parameter2
                    ' A DE feature class value can carry a shape type and fields, which Validate
                    ' sets so downstream tools see the output schema before the tool runs.
                    .DataType = New DEFeatureClassTypeClass
                    .Value = New DEFeatureClassClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameterArray.Add(parameter2)

                'max area
                parameter2 = New GPParameterClass
                With parameter2
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Max Area of holes to be filled."
                    .Enabled = True
                    .Name = "max_area"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                parameterArray.Add(parameter2)


                array = parameterArray
            Catch
                array = Nothing
            End Try
            Return array
        End Get
    End Property

    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim iResult As Integer
        Dim parameter As IGPParameter
        Dim gpParameter As IGPParameter
        Dim msg As IGPMessage
        Dim gpMessages As IGPMessages = New GPMessagesClass

        Try
            If pArray Is Nothing Then pArray = ParameterInfo
            ' InternalValidate returns one message per parameter in the same order, which is why
            ' GetMessage and ReplaceError use the loop index.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For iResult = 0 To pArray.Count - 1
                parameter = pArray.Element(iResult)
                gpParameter = paramvalues.Element(iResult)
                pGPValue = pGPUtilities.UnpackGPValue(gpParameter)
                msg = gpMessages.GetMessage(iResult)
                ' Empty values are skipped, so the optional max area is checked only when the user
                ' enters one, and no schema is built until an output path exists.
                If Not pGPValue.IsEmpty Then
                    '****************************************** Input Poly FC
                    If iResult = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pInputFC As String = pGPValue.GetAsText
                            If pInputFC.Contains("%") Then
                                pInputFC = ET_DecodeVars(pInputFC)
                            End If
                        End If
                        '****************************************** Output Poly FC
                    ElseIf iResult = 1 Then
                        Dim pOutFC As String = pGPValue.GetAsText
                        If pOutFC.Contains("%") Then
                            pOutFC = ET_DecodeVars(pOutFC)
                        End If
                        ' Only the results "Shapefile", "PGDB" and "FGDB" lead to a schema; an
                        ' empty result skips schema building, and any other result reports an
                        ' unsupported workspace.
                        Dim pDs_TypeDetail_Out = ET_DatasourceTypeDetail(pOutFC)
                        If Not pDs_TypeDetail_Out = String.Empty Then
                            Dim dEInputTable As IDETable
                            Dim pParampolyFC_In As IGPParameter = paramvalues.Element(0)
                            Dim gpValueInFC As IGPValue = pGPUtilities.UnpackGPValue(pParampolyFC_In)
                            dEInputTable = pGPUtilities.DecodeDETable(gpValueInFC)
                            ' Without a decodable input there are no fields to copy, so the loop
                            ' ends and the max area parameter is not checked in this pass.
                            If dEInputTable Is Nothing Then
                                Exit For
                            End If
                            Dim pInputDEFC As IDEFeatureClass = dEInputTable

                            'create the output fields
                            Dim inFields As IFieldsEdit
                            Dim outFields As IFieldsEdit
                            inFields = dEInputTable.Fields

                            Dim clone As ESRI.ArcGIS.esriSystem.IClone
                            clone = inFields
                            ' Working on a copy keeps the conversions and the added ET_ID field
                            ' off the input's own field collection.
                            outFields = clone.Clone

                            Dim newFields As IFields = Nothing
                            If pDs_TypeDetail_Out = "Shapefile" Then
                                newFields = ET_ConvertToDbfFields2(outFields, Nothing)
                            ElseIf pDs_TypeDetail_Out = "PGDB" Or pDs_TypeDetail_Out = "FGDB" Then

                                Dim pExists As Boolean = True
                                ' An error is reported only when the call returns True and leaves
                                ' pExists False; when it returns False, the field conversion
                                ' continues.
                                If ET_DoesPGDBFeatureClassExist(pOutFC, pExists) Then
                                    If pExists = False Then
                                        gpMessages.ReplaceError(iResult, 2, parameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                newFields = ET_ConvertToPGDBFields2(outFields)
                            Else
                                gpMessages.ReplaceError(iResult, 2, parameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            If Not newFields Is Nothing Then
                                outFields = newFields
                            End If
                            ' ET_ID is added only when missing, so an input that already has it is
                            ' not given a duplicate field.
                            Dim fldIndex As Long = outFields.FindField("ET_ID")
                            If fldIndex = -1 Then
                                Dim addField As IFieldEdit = New Field
                                addField.Name = "ET_ID"
                                addField.Type = esriFieldType.esriFieldTypeInteger
                                outFields.AddField(addField)
                            End If

                            ' The user's output value is cloned, then retyped and given fields,
                            ' and finally packed back into the same parameter. This updates the
                            ' schema the framework shows without replacing the chosen path.
                            Dim pOutDE As IClone = pGPValue
                            Dim pOutFCGPValue As IGPValue = pOutDE.Clone

                            Dim pOutDEFC As IDEFeatureClass = pOutFCGPValue
                            pOutDEFC.ShapeType = pInputDEFC.ShapeType
                            dEInputTable = pOutDEFC
                            dEInputTable.Fields = outFields
                            pOutFCGPValue = dEInputTable
                            pGPUtilities.PackGPValue(pOutFCGPValue, gpParameter)
                        End If
                    ElseIf iResult = 2 Then
                        ' Text that CDbl cannot convert raises an exception, which the Catch below
                        ' turns into an "EH" error for the whole validation.
                        If (CDbl(pGPValue.GetAsText) < 0) Then
                            gpMessages.ReplaceError(iResult, 2, parameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next
            Validate = gpMessages
        Catch
            ' Any exception in the loop leaves earlier replacements in place and appends one
            ' general error instead of a per-parameter one.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = gpMessages
        End Try
    End Function

    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Try
            Dim gpParameter As IGPParameter
            ' From here the run's values replace the stored definitions in pArray, which later
            ' Validate calls will then read.
            pArray = paramvalues
            Dim sOutFile As String
            gpParameter = pArray.Element(0)
            pGPValue = gpParameter.Value
            ' A value bound to a model variable has to be unpacked before it can be decoded; the
            ' same step is repeated for each parameter.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The input feature class is returned through the pInputFC argument, and the path
            ' passed to LORBEVAN_RunFunction is built from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)

            gpParameter = pArray.Element(1)
            pGPValue = gpParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sOutFile = pGPValue.GetAsText

            Dim pGPprocessor As IGeoProcessorSettings
            ' The environment manager is cast to read the user's overwrite setting.
            pGPprocessor = envMgr

            ' With overwriting on, the existing output is deleted before the run. With it off, the
            ' tool stops here and LORBEVAN_RunFunction is never called.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPprocessor.OverwriteOutput Then
                    message.AddWarning(sOutFile & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutFile & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            gpParameter = pArray.Element(2)
            pGPValue = gpParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim dMaxArea As Double
            ' The value is clamped to zero or more. For example, "12.5" gives 12.5, "-3" gives 0,
            ' and text that isn't numeric gives 0.
            If IsNumeric(pGPValue.GetAsText) Then
                dMaxArea = CDbl(pGPValue.GetAsText)
                If dMaxArea < 0 Then
                    dMaxArea = 0
                End If
            Else
                dMaxArea = 0
            End If

            'USE ARGS
            Dim sErrMsg As String = "Check log file for details."
            Dim sArgStr As String
            Dim sFuncName As String = "FillPolygonHoles"
            ' Both paths are wrapped in double quotes, so paths containing spaces stay single
            ' arguments in the space-separated string.
            Dim sInFC As String = """" & ET_GetDatasetPath(pInputFC) & """"
            Dim sOutFC As String = """" & sOutFile & """"
            ' For input in.shp, output out.shp and a max area of 25, the string becomes
            ' FillPolygonHoles "in.shp" "out.shp" 25. The number is converted to text with the
            ' current culture's format.
            sArgStr = sFuncName & " " & sInFC & " " & sOutFC & " " & dMaxArea
            Dim bResult As Boolean = LORBEVAN_RunFunction(sArgStr)
            ' A False result adds only a generic error; sErrMsg is appended directly to the
            ' function name without a separator.
            If bResult = False Then
                message.AddError(2, "Error occured in " & sFuncName & sErrMsg)
            End If

        Catch
            ' Exceptions from decoding, deleting or running are reported as a single error, and
            ' Execute itself does not rethrow.
            message.AddError(2, "Fill Holes error: " & Err.Description)
        End Try
    End Sub
End Class
