' Exposes polygon densifying as a geoprocessing tool with four parameters in a fixed order: a
' polygon feature layer, an output feature class, a tolerance and an optional stand-alone flag.
' ParameterInfo builds the parameter definitions. Validate caches those definitions and walks them
' by index beside the user's values, rejecting negative tolerances and deriving the output's
' fields from the input. Execute unpacks the same four values in the same order, handles an output
' that already exists, and passes one space-separated command string to LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geoprocessing tool that checks four parameters, derives the output schema while the dialog is
''' open, and passes the densify work to LORBEVAN_RunFunction as one argument string.
''' </summary>
Public Class LORBEVANDensifyPolygons
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Working value shared by Validate and Execute; each step overwrites it, so it only holds the
    ''' most recently unpacked parameter.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing; Execute replaces it with the
    ''' runtime values, and later Validate calls walk whatever array it then holds.
    ''' </summary>
    Dim pArray As IArray

    Dim pGPUtilities As IGPUtilities = New GPUtilitiesClass()

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter ignores assignments, so the background setting always comes from
            ' ET_AllowBackground.
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(value As Boolean)
            'NOOP
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = "Densify Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            IGPFunction_FullName = CType(CreateFunctionNames(146), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            IGPFunction_HelpContext = 2011
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved next to the running assembly, not from the working
            ' directory.
            IGPFunction_HelpFile = My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = "LORBEVANDensifyPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            IGPFunction_Name = "LORBEVANDensifyPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        IGPFunction_GetRenderer = Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        IGPFunction_IsLicensed = True
    End Function

    ''' <summary>
    ''' The order of the four Add calls defines the indexes 0 to 3 that Validate and Execute read by
    ''' position, so reordering parameters means updating both methods.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pArray As IArray = New ArrayClass
                Dim pGPFeatureClassDomain As IGPFeatureClassDomain
                Dim pGPParam As IGPParameterEdit = New GPParameterClass

                pGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Restricting the domain to polygons makes the framework's own validation reject
                ' point and line layers for the input.
                pGPFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)

                With pGPParam
                    .DataType = New GPFeatureLayerTypeClass
                    .Domain = pGPFeatureClassDomain
                    .Value = New GPFeatureLayerClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With

                pArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                With pGPParam
                    .DataType = New DEFeatureClassTypeClass
                    .Value = New DEFeatureClassClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput

                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With

                pArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                With pGPParam
                    .DataType = New GPDoubleTypeClass
                    .Value = New GPDoubleClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Densify tolerance"
                    .Name = "densify_tolerance"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With

                pArray.Add(pGPParam)

                pGPParam = New GPParameterClass
                With pGPParam
                    .DataType = New GPBooleanTypeClass
                    .Value = New GPBooleanClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "The input has stand alone polygons only"
                    .Enabled = True
                    .Name = "Stand_Alone"
                    ' Optional, so an unset box leaves the Boolean at its default and Execute
                    ' still reads a value at index 3.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With

                pArray.Add(pGPParam)

                IGPFunction_ParameterInfo = pArray
            Catch
                ' Any failure while building the definitions returns Nothing, which leaves
                ' Validate with no array to walk.
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages _
        Implements IGPFunction.Validate
        Dim loopIndex As Integer
        Dim pGPDataType As IGPDataType
        Dim pGPDomain As IGPDomain
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages
        Dim pFeatureClass As IFeatureClass = Nothing
        pGPMessages = New GPMessagesClass
        Dim pGPParam As IGPParameter
        Dim pOutGPParam As IGPParameter
        Try
            Dim dsTypeString As String
            Dim dsNameString As String
            Dim valueAsText As String
            Dim longVar As Long
            Dim pClone As IClone
            Dim pDETable As IDETable
            Dim pFieldEdit As IFieldEdit
            Dim pFieldsEdit As IFieldsEdit
            Dim pFieldsEditClone As IFieldsEdit
            Dim pOutFlds As IFields
            Dim pOutDEFC As IDEFeatureClass
            Dim pDEFC As IDEFeatureClass
            Dim pGPVal As IGPValue
            Dim pOutGPVal As IGPValue
            Dim pInGPParam As IGPParameter
            Dim pDSNameExists As Boolean
            Dim i As Integer
            Dim fldsOrig As IFields
            Dim dictAliases As Dictionary(Of String, String)

            ' Caching avoids rebuilding the definitions on every validation pass, which the dialog
            ' triggers repeatedly.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' The framework's standard checks run first; the loop below only replaces or adds
            ' messages on top of what it produced.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For loopIndex = 0 To pArray.Count - 1
                pGPParam = pArray.Element(loopIndex)
                pGPDataType = pGPParam.DataType
                pGPDomain = pGPParam.Domain

                ' Index i in the user's values must match index i in the definitions, so the
                ' output parameter can be updated in place when its schema is rebuilt.
                pOutGPParam = paramvalues.Element(loopIndex)
                pGPValue = pGPUtilities.UnpackGPValue(pOutGPParam)

                pGPMessage = pGPMessages.GetMessage(loopIndex)

                ' Empty parameters are skipped, which also protects the CDbl conversion of the
                ' tolerance from an empty string.
                If Not pGPValue.IsEmpty Then
                    If loopIndex = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            valueAsText = pGPValue.GetAsText()
                            ' Text containing "%" is passed through ET_DecodeVars before it is
                            ' used.
                            If valueAsText.Contains("%") Then
                                valueAsText = ET_DecodeVars(valueAsText)
                            End If
                        End If
                    ElseIf loopIndex = 1 Then
                        dsNameString = pGPValue.GetAsText
                        If dsNameString.Contains("%") Then dsNameString = ET_DecodeVars(dsNameString)

                        ' An empty type string means the output location was not recognized, and
                        ' then the output schema is left untouched.
                        dsTypeString = ET_DatasourceTypeDetail(dsNameString)

                        If Not dsTypeString = String.Empty Then
                            pInGPParam = paramvalues.Element(0)
                            pGPVal = pGPUtilities.UnpackGPValue(pInGPParam)

                            pDETable = pGPUtilities.DecodeDETable(pGPVal)

                            'Return if no table
                            If pDETable Is Nothing Then GoTo returnError

                            ' The input table is reused as a feature class description so its
                            ' shape type can be copied to the output below.
                            pDEFC = pDETable

                            pFieldsEdit = pDETable.Fields
                            pClone = pFieldsEdit
                            ' Working on a clone keeps the input's own field description unchanged
                            ' while fields are converted or added.
                            pFieldsEditClone = pClone.Clone

                            pOutFlds = Nothing
                            Select Case dsTypeString
                                Case "Shapefile"
                                    fldsOrig = pFieldsEditClone
                                    dictAliases = Nothing
                                    pOutFlds = ET_ConvertToDbfFields2(fldsOrig, dictAliases)
                                Case "PGDB", "FGDB"
                                    ' The flag starts True, so only a call that leaves it False
                                    ' reports the name as unusable and stops validation.
                                    pDSNameExists = True
                                    If ET_DoesPGDBFeatureClassExist(dsNameString, pDSNameExists) Then
                                        If pDSNameExists = False Then
                                            pGPMessages.ReplaceError(loopIndex, 2,
                                                                     pGPParam.DisplayName &
                                                                     " Cannot use the name specified. Please set a different name for the output.")
                                            GoTo returnError
                                        End If
                                    End If

                                    fldsOrig = pFieldsEditClone
                                    pOutFlds = ET_ConvertToPGDBFields2(fldsOrig)
                                ' Any other workspace type is an error, so only shapefile, PGDB
                                ' and FGDB outputs get a derived schema.
                                Case Else
                                    pGPMessages.ReplaceError(loopIndex, 2,
                                                             pGPParam.DisplayName & " Unsupported output workspace")
                                    GoTo returnError
                            End Select

                            ' If a conversion returned Nothing, the unconverted clone is kept as
                            ' the field list.
                            If Not pOutFlds Is Nothing Then pFieldsEditClone = pOutFlds

                            ' FindField returns -1 when the field is absent; for example an input
                            ' with fields OBJECTID and Shape gets an integer ET_ID appended, while
                            ' an input that already has ET_ID is left as is.
                            longVar = pFieldsEditClone.FindField("ET_ID")
                            If longVar = -1 Then
                                pFieldEdit = New FieldClass
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsEditClone.AddField(pFieldEdit)
                            End If

                            ' The user's output value is cloned so its path stays, and only the
                            ' shape type and fields are replaced on the copy.
                            pClone = pGPValue
                            pOutGPVal = pClone.Clone

                            pOutDEFC = pOutGPVal
                            pOutDEFC.ShapeType = pDEFC.ShapeType

                            pDETable = pOutDEFC
                            pDETable.Fields = pFieldsEditClone

                            pOutGPVal = pDETable
                            ' Packing the rebuilt description back into the output parameter is
                            ' what lets the dialog show the derived schema before the tool runs.
                            pGPUtilities.PackGPValue(pOutGPVal, pOutGPParam)
                        End If
                    ElseIf loopIndex = 2 Then
                        ' Zero passes and only values below zero fail; for example -0.5 replaces
                        ' the message for this parameter with an error.
                        If CDbl(pGPValue.GetAsText) < 0.0# Then
                            pGPMessages.ReplaceError(loopIndex, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next

' The early exits jump here so any error set so far is returned without checking the remaining
' parameters.
returnError:
            IGPFunction_Validate = pGPMessages
        Catch ex As Exception
            ' A runtime failure is appended as an error, keeping the messages gathered before it.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pGPMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager,
                                    message As IGPMessages) _
        Implements IGPFunction.Execute
        Dim tolDouble As Double
        Dim pFeatureClass As IFeatureClass = Nothing

        Try
            Dim value As String
            Dim firstDone As Boolean
            Dim pGPParam As IGPParameter
            Dim pGPBoolean As IGPBoolean
            Dim paraGP As Boolean
            Dim pSetEnv As IGeoProcessorSettings

            Dim sToolNamePath As String
            Dim sInputPath As String
            Dim msg As String
            Dim sOutputPath As String
            Dim sArguments As String

            Dim pQueryFilter As IQueryFilter

            ' From here on the shared array holds the runtime values rather than the parameter
            ' definitions.
            pArray = paramvalues

            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Model variables wrap the real value, so each parameter is unpacked before it is
            ' read.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            ' DecodeFeatureLayer fills the feature class through its arguments, and that class
            ' supplies the input path used below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            value = pGPValue.GetAsText

            ' The environment manager is read as geoprocessor settings to get the user's overwrite
            ' choice.
            pSetEnv = CType(envMgr, IGeoProcessorSettings)

            ' With overwrite on, the existing output is deleted before the densify step runs; with
            ' it off the tool stops without running.
            If pGPUtilities.Exists(pGPValue) Then
                If pSetEnv.OverwriteOutput = True Then
                    message.AddWarning(value & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2,
                                     value &
                                     " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The value was checked non-negative in Validate, so it is converted without a further
            ' range check here.
            tolDouble = CDbl(pGPValue.GetAsText)

            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The parameter value is read through IGPBoolean, which works when it holds the
            ' Boolean set up in ParameterInfo.
            pGPBoolean = pGPValue
            paraGP = pGPBoolean.Value

            msg = "Check log file for details."
            sToolNamePath = "DensifyPolygons"
            ' Paths are wrapped in double quotes so spaces inside them do not split the argument
            ' string.
            sInputPath = """" & ET_GetDatasetPath(pFeatureClass) & """"
            sOutputPath = """" & value & """"
            ' For example an input at C:\data\parcels.shp, output C:\out\dense.shp, tolerance 0.5
            ' and the flag set give: DensifyPolygons "C:\data\parcels.shp" "C:\out\dense.shp" 0.5
            ' True.
            sArguments = sToolNamePath & " " & sInputPath & " " & sOutputPath & " " & tolDouble & " " & paraGP
            firstDone = LORBEVAN_RunFunction(sArguments)

            ' A False result from LORBEVAN_RunFunction is only reported as an error message here,
            ' pointing the user to the log file.
            If Not firstDone Then
                message.AddError(2, "Error occured in " & sToolNamePath & msg)
            End If
        Catch
            ' Any exception while unpacking or running is turned into an error message instead of
            ' being rethrown.
            message.AddError(2, "Generalize error: " & Err.Description)
        End Try
    End Sub
End Class
