' Turns a polygon feature layer into a new polygon feature class by building one command line and
' handing it to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, using a square side length and rotation
' angle that come from constants or from fields. ParameterInfo defines eight parameters in a fixed
' order, and Validate and Execute read them back by that same index, so reordering one means
' reordering all three. Validate runs the framework's standard checks first. It then works only on
' the output parameter, giving it a schema copied from the input fields plus an integer ET_ID
' field. Execute reads every value, applies the overwrite setting to an existing output, and
' reports failure when the external run returns False. The fields pArray and pGPValue are scratch
' state that both Validate and Execute overwrite.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Public Class LORBEVANSquareGridsInPolygons
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for whichever parameter value is being read at the moment. It is reassigned
    ''' for each parameter in Validate and Execute, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list used by the index loops. Validate fills it from ParameterInfo when empty, and
    ''' Execute replaces it with the runtime values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background support is decided by the shared ET_AllowBackground helper. The setter
            ' discards whatever value is assigned.
            Return ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Square Grids In Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The name object comes from the shared factory, called with a fixed argument.
            Return CType(LORBEVANUtils.CreateFunctionNames(120), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1127
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' Resolved against the application's install directory, so the help file must sit
            ' beside the running assembly.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANSquareGridsInPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANSquareGridsInPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' One control identifier object, assigned to both field-picking parameters (4 and 6)
            ' further down.
            Dim uid As UID = New UIDClass
            Try
                '**************************************************************************************
                'Input Dataset   
                'Output Feature Class
                'Angle From 
                'Side Length 
                'Side Length Field
                'Rotation Angle
                'Angle Field
                '**************************************************************************************

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_0 = "input_dataset"
                Const c_ParameterDisplayname_0 = "Input Dataset"
                ' Both field parameters depend on the input dataset, so their field lists come
                ' from the chosen layer.
                Const c_ParameterDependency_0 = "input_dataset"

                ' Eight slots, indexes 0 to 7. Validate and Execute address each parameter by this
                ' position.
                Dim pParam(7) As IGPParameterEdit
                uid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim [paramarray] As IArray = New ArrayClass
                Dim pFeaDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Only polygon feature classes are accepted as input.
                pFeaDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                pParam(0) = New GPParameter
                pParam(0).DataType = New GPFeatureLayerType
                pParam(0).Domain = CType(pFeaDomain, IGPDomain)
                pParam(0).Value = New GPFeatureLayer
                pParam(0).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(0).DisplayName = c_ParameterDisplayname_0
                pParam(0).Name = c_ParameterName_0
                pParam(0).Enabled = True
                pParam(0).ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramarray].Add(pParam(0))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_1 = "out_feature_class"
                Const c_ParameterDisplayname_1 = "Output Feature Class"

                pParam(1) = New GPParameter
                pParam(1).DataType = New DEFeatureClassType
                ' An empty feature class description. Validate later fills in its shape type and
                ' fields.
                pParam(1).Value = New DEFeatureClass
                pParam(1).Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam(1).DisplayName = c_ParameterDisplayname_1
                pParam(1).Enabled = True
                pParam(1).Name = c_ParameterName_1
                pParam(1).ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramarray].Add(pParam(1))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_2 = "Angle From"
                Const c_ParameterDisplayname_2 = "Angle From"

                pParam(2) = New GPParameter
                pParam(2).DataType = New GPStringType
                pParam(2).Value = New GPString
                pParam(2).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(2).DisplayName = c_ParameterDisplayname_2
                pParam(2).Enabled = True
                pParam(2).Name = c_ParameterName_2
                pParam(2).ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Create and assign the domain to the parameter
                Dim pAngleFromDomain As IGPCodedValueDomain
                pAngleFromDomain = New GPCodedValueDomainClass
                ' The chosen code is passed as plain text into the command line by Execute.
                ' Nothing in this class checks it beyond this domain.
                pAngleFromDomain.AddStringCode("Constant", "Constant")
                pAngleFromDomain.AddStringCode("FromField", "FromField")
                pAngleFromDomain.AddStringCode("LongestAxis", "LongestAxis")
                pAngleFromDomain.AddStringCode("LongestSide", "LongestSide")
                pParam(2).Domain = CType(pAngleFromDomain, IGPDomain)
                [paramarray].Add(pParam(2))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_3 = "side_length"
                Const c_ParameterDisplayname_3 = "Square side length"


                pParam(3) = New GPParameter
                pParam(3).DataType = New GPDoubleType
                pParam(3).Value = New GPDouble
                pParam(3).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(3).DisplayName = c_ParameterDisplayname_3
                pParam(3).Name = c_ParameterName_3
                pParam(3).Enabled = True
                ' Optional here, but Execute stops with an error when neither this value nor the
                ' side length field (parameter 4) gives a length.
                pParam(3).ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramarray].Add(pParam(3))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_4 = "side_length_field"
                Const c_ParameterDisplayname_4 = "Side length field"


                pParam(4) = New GPParameter
                pParam(4).DataType = New FieldType
                Dim pFieldDomain_Length As IGPFieldDomain
                pFieldDomain_Length = New GPFieldDomainClass
                ' Only numeric field types may be picked as the side length source.
                pFieldDomain_Length.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain_Length.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain_Length.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDomain_Length.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam(4).Domain = CType(pFieldDomain_Length, IGPDomain)
                pParam(4).Value = New Field
                pParam(4).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(4).DisplayName = c_ParameterDisplayname_4
                pParam(4).Enabled = True
                ' Ties this field list to the input layer chosen in parameter 0.
                pParam(4).AddDependency(c_ParameterDependency_0)
                pParam(4).Name = c_ParameterName_4
                pParam(4).ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam(4).ControlCLSID = uid
                [paramarray].Add(pParam(4))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_5 = "rotation_angle"
                Const c_ParameterDisplayname_5 = "Rotation angle"

                pParam(5) = New GPParameter
                pParam(5).DataType = New GPDoubleType
                pParam(5).Value = New GPDouble
                pParam(5).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(5).DisplayName = c_ParameterDisplayname_5
                pParam(5).Name = c_ParameterName_5
                pParam(5).Enabled = True
                ' Optional. A non-numeric or missing value becomes 0 in Execute, and a valid angle
                ' field overrides it.
                pParam(5).ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramarray].Add(pParam(5))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_6 = "angle_field"
                Const c_ParameterDisplayname_6 = "Angle field"


                pParam(6) = New GPParameter
                pParam(6).DataType = New FieldType
                Dim pFieldDomain_Angle As IGPFieldDomain
                pFieldDomain_Angle = New GPFieldDomainClass
                pFieldDomain_Angle.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldDomain_Angle.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldDomain_Angle.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldDomain_Angle.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pParam(6).Domain = CType(pFieldDomain_Angle, IGPDomain)
                pParam(6).Value = New Field
                pParam(6).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(6).DisplayName = c_ParameterDisplayname_6
                pParam(6).Enabled = True
                ' Ties this field list to the input layer, like parameter 4.
                pParam(6).AddDependency(c_ParameterDependency_0)
                pParam(6).Name = c_ParameterName_6
                pParam(6).ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam(6).ControlCLSID = uid
                [paramarray].Add(pParam(6))

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                Const c_ParameterName_7 = "Inside_Only"
                Const c_ParameterDisplayname_7 = "Squares entirely inside polygons only."

                pParam(7) = New GPParameter
                pParam(7).DataType = New GPBooleanType
                pParam(7).Value = New GPBoolean
                pParam(7).Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam(7).DisplayName = c_ParameterDisplayname_7
                pParam(7).Enabled = True
                pParam(7).Name = c_ParameterName_7
                ' Optional boolean. Execute casts its value to IGPBoolean and passes the resulting
                ' True or False text into the command.
                pParam(7).ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramarray].Add(pParam(7))


                Return [paramarray]
            Catch ex As Exception
                ' Any failure while building the list yields Nothing instead of a partial list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validation first delegates to InternalValidate for the standard checks. It then walks the
    ''' parameters in parallel with paramvalues, which must have the same count and order as pArray.
    ''' Only index 1, the output, gets extra work: its schema is derived so the output is described
    ''' before the tool runs.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim ipMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages
        Dim pGPParam As IGPParameter
        Dim pEditedGPParam As IGPParameter
        Dim pStrEnv As String = String.Empty
        Dim n As Integer

        Try
            Dim pGPOutFC As String
            Dim pGPTestFunction As String
            Dim lngSubIndex As Long
            Dim pClone As IClone
            Dim docWks As IDETable
            Dim pField As IFieldEdit
            Dim pFields, pNewFields As IFieldsEdit
            Dim pOutFields As IFields
            Dim pOutDEFeatureClass, pOutDEBufferClass As IDEFeatureClass
            Dim pOutGPOutFC, pOutBufferFC As IGPValue
            Dim pGPFInPut As IGPParameter
            Dim bChanged As Boolean = False
            Dim iangPos As Integer

            Dim xFields As IFields

            ' Validate can be called before Execute has ever set pArray, so the definitions are
            ' built on demand.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' The messages returned here are the base result. Later steps only replace entries or
            ' add errors to it.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For n = 0 To pArray.Count - 1
                pGPParam = CType(pArray.Element(n), IGPParameter)
                pEditedGPParam = CType(paramvalues.Element(n), IGPParameter)
                ' Unpacking resolves variables and model references, so the checks below see the
                ' real value.
                pGPValue = pGPUtilities.UnpackGPValue(pEditedGPParam)

                ipMessage = pMessages.GetMessage(n)

                ' Empty parameters are skipped entirely; required ones are already flagged by
                ' InternalValidate.
                If Not pGPValue.IsEmpty Then
                    If n = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            pGPTestFunction = pGPValue.GetAsText
                            'To deal with %scratchworkspace% value
                            If pGPTestFunction.Contains("%") Then
                                pGPTestFunction = ET_Utils.ET_DecodeVars(pGPTestFunction)
                            End If
                        End If

                    ElseIf n = 1 Then
                        pGPOutFC = pGPValue.GetAsText
                        ' Text containing "%" (for example a %scratchworkspace% path) is expanded
                        ' before the workspace type is detected.
                        If pGPOutFC.Contains("%") Then pGPOutFC = ET_Utils.ET_DecodeVars(pGPOutFC)
                        Dim strWorkspaceType As String
                        ' An empty result means the type could not be found. In that case the
                        ' output parameter is left untouched.
                        strWorkspaceType = UsedInGP.ET_DatasourceTypeDetail(pGPOutFC)

                        If strWorkspaceType <> String.Empty Then
                            Dim docInputValue As IGPValue
                            Dim docDETable As IDETable
                            Dim pINGPParam As IGPParameter

                            pINGPParam = CType(paramvalues.Element(0), IGPParameter)
                            docInputValue = pGPUtilities.UnpackGPValue(pINGPParam)
                            ' The input layer is decoded into a data element so its field list can
                            ' be read without opening data.
                            docDETable = pGPUtilities.DecodeDETable(docInputValue)

                            ' No input description yet (for example, input not chosen), so the
                            ' rest of this iteration is skipped.
                            If docDETable Is Nothing Then GoTo EndLoop
                            pOutDEBufferClass = CType(docDETable, IDEFeatureClass)

                            pFields = CType(docDETable.Fields, IFieldsEdit)
                            pClone = CType(pFields, IClone)
                            ' The input fields are cloned, so the following edits never touch the
                            ' input's own schema.
                            pNewFields = CType(pClone.Clone, IFieldsEdit)
                            Dim pOutBufferFields As IFields = Nothing

                            If strWorkspaceType = "Shapefile" Then
                                xFields = pNewFields

                                Dim dictFieldMap As Dictionary(Of String, String) = Nothing
                                ' Shapefile output needs fields converted to dBASE-compatible
                                ' definitions. The name map is not used afterwards.
                                pOutBufferFields = UsedInGP.ET_ConvertToDbfFields2(xFields, dictFieldMap)

                            ElseIf strWorkspaceType = "PGDB" Or strWorkspaceType = "FGDB" Then
                                Dim bCreateFCSuccess As Boolean = True

                                ' For geodatabase output, an existing class whose name cannot be
                                ' reused stops the whole loop with an error on this parameter.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pGPOutFC, bCreateFCSuccess) Then
                                    If Not bCreateFCSuccess Then
                                        pMessages.ReplaceError(n, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                xFields = pNewFields
                                pOutBufferFields = UsedInGP.ET_ConvertToPGDBFields2(xFields)

                            Else
                                ' Only shapefile, personal and file geodatabase outputs are
                                ' handled. Any other type gets an error and the schema step is
                                ' skipped.
                                pMessages.ReplaceError(n, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                GoTo EndLoop
                            End If

                            ' If a conversion returned nothing, the unconverted clone of the input
                            ' fields is kept.
                            If Not pOutBufferFields Is Nothing Then
                                pNewFields = CType(pOutBufferFields, IFieldsEdit)
                            End If

                            ' FindField returns -1 when the field is absent. The field is added
                            ' only then, so the schema never holds two ET_ID fields.
                            lngSubIndex = pNewFields.FindField("ET_ID")

                            If lngSubIndex = -1 Then
                                pField = New Field
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pNewFields.AddField(pField)
                            End If

                            ' The current output value is cloned, and the clone is what gets
                            ' edited and packed back.
                            pClone = CType(pGPValue, IClone)
                            pOutBufferFC = CType(pClone.Clone, IGPValue)
                            pOutDEFeatureClass = CType(pOutBufferFC, IDEFeatureClass)
                            ' The output is always described as polygons, whatever the rest of the
                            ' input schema holds.
                            pOutDEFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                            docDETable = pOutDEFeatureClass
                            docDETable.Fields = pNewFields
                            pOutBufferFC = CType(docDETable, IGPValue)
                            ' The edited description is written back into the caller's parameter,
                            ' so later tools in a model can see the output schema.
                            pGPUtilities.PackGPValue(pOutBufferFC, pEditedGPParam)
                        End If

                    ElseIf n = 2 Then
                        '....., do nothing

                    ElseIf n = 3 Then
                        '....., do nothing

                    ElseIf n = 4 Then
                        '....., do nothing

                    ElseIf n = 5 Then
                        '....., do nothing

                    ElseIf n = 6 Then
                        '....., do nothing

                    End If
                End If


' Target of the GoTo jumps above; it moves straight on to the next parameter.
EndLoop:
            Next

            Return pMessages
        Catch
            ' Any unexpected failure is reported as one error alongside the messages gathered so
            ' far, instead of being thrown.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Parameters are read in index order, and each value is unpacked if it is a variable. The
    ''' values are then joined into a single space-separated command, and the whole job is delegated
    ''' to LORBEVAN_RunFunction. Errors go to the message list, never to the caller.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim pGPOutFC, pFromOption, pFromField As String
        Dim sglLength, sglAngle As Double
        Dim pQF As IQueryFilter = Nothing
        Dim pGPBoolean As IGPBoolean
        Dim pInsideOnly As Boolean
        Dim pGPEnvironmentManager As IGeoProcessorSettings

        Try
            ' From here on the index loops read the runtime values instead of the definitions.
            pArray = paramvalues

            ' Get input dataset..............................................
            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Gives both the input feature class and any layer query filter. Only the feature
            ' class is used below.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatureClass, pQF)

            ' Get output feature class variable.............................
            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPOutFC = pGPValue.GetAsText

            'Check overwrite output setting
            pGPEnvironmentManager = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted when overwriting is allowed. Otherwise the tool stops
            ' before doing any other work.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvironmentManager.OverwriteOutput Then
                    message.AddWarning(pGPOutFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pGPOutFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            ' Get Angle From................................................
            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pFromOption = pGPValue.GetAsText
            ' Get square length......................................
            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Non-numeric text, including an empty optional value, gives a length of 0. Zero is
            ' then treated as "not given".
            If IsNumeric(pGPValue.GetAsText) Then
                sglLength = CDbl(pGPValue.GetAsText)
            Else
                sglLength = 0.0
            End If

            ' Get From Field...................................................
            pGPParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pFromField = pGPValue.GetAsText
            ' A blank or unknown field name gives -1, so only a field that really exists in the
            ' input survives as the length source.
            If pInFeatureClass.FindField(pFromField) = -1 Then pFromField = ""
            ' For example, an empty side length (0.0) with no valid field stops here. A length of
            ' 10 with no field goes on, and so does 0 with a valid field.
            If sglLength = 0.0 And pFromField = "" Then
                message.AddError(2, "At least one of the parameters Side Length or Side Length Field must be specified!!!")
                Return
            End If
            ' Get rotation angle
            pGPParam = CType(pArray.Element(5), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Same rule as the side length: anything non-numeric becomes 0.
            If IsNumeric(pGPValue.GetAsText) Then
                sglAngle = CDbl(pGPValue.GetAsText)
            Else
                sglAngle = 0.0
            End If

            ' Get angle field...................................................
            pGPParam = CType(pArray.Element(6), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pGPRotateField As String = pGPValue.GetAsText
            ' A valid angle field takes priority: the constant angle is reset to 0 and the field
            ' name is kept. An invalid or blank name is cleared instead, leaving the constant in
            ' force.
            If Not pInFeatureClass.FindField(pGPRotateField) = -1 Then
                sglAngle = 0.0
            Else
                pGPRotateField = ""
            End If

            ' Squares entirely inside polygons only option..................
            pGPParam = CType(pArray.Element(7), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Assumes the value unpacks to a boolean. A failed cast lands in the Catch below.
            pGPBoolean = CType(pGPValue, IGPBoolean)
            pInsideOnly = pGPBoolean.Value
            Dim strErrorMessages As String
            strErrorMessages = "Check log file for details."

            'Run function, GW12

            Dim sFunctionName As String = "PointGridsInPolygons"
            ' Paths and field names are wrapped in double quotes, so a path with spaces stays one
            ' token and an empty field still takes up its position as "".
            Dim PolygonFCName = """" & UsedInGP.ET_GetDatasetPath(pInFeatureClass) & """"
            Dim OutputFCName = """" & pGPOutFC & """"
            pFromField = """" & pFromField & """"
            pGPRotateField = """" & pGPRotateField & """"
            ' Numbers and the boolean go in as VB's default text conversion. For example:
            ' PointGridsInPolygons "C:\in\p.shp" "C:\out\g.shp" Constant 10 "" 0 "" False.
            Dim pstrFullFunction As String = sFunctionName & " " & PolygonFCName & " " & OutputFCName & " " _
            & pFromOption & " " & sglLength & " " & pFromField & " " & sglAngle & " " & pGPRotateField & " " & pInsideOnly

            Dim bRunSuccess As Boolean
            ' All the geometry work happens in this external call. It signals only success or
            ' failure, with details left to its log.
            bRunSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pstrFullFunction)

            ' A failed run adds an error that points the user to the log.
            If Not bRunSuccess Then
                message.AddError(2, "Error occured in " & sFunctionName & strErrorMessages)
            End If

        Catch
            'Handle the error here
            message.AddError(2, "Square grids in Polygons error: " & Err.Description)
        End Try
    End Sub
End Class
