' Defines a geoprocessing tool that turns polyline, polygon or multipoint features into bounding
' rectangles, but the tool does not build the rectangles itself: Execute passes a command string
' to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. ParameterInfo defines three parameters in a fixed
' order (input layer, output feature class, optional alignment), and both Validate and Execute
' read them by those positions. Validate runs the standard internal checks and then works out the
' output schema. That schema is a polygon feature class whose fields are a converted copy of the
' input's fields plus ET_Length and ET_Width. The pArray, pGPValue and pGPUtilities fields are
' shared by Validate and Execute, and both methods overwrite pArray and pGPValue.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANFeaturesToRectangles
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder that Validate and Execute reuse for each parameter in turn, so it only keeps
    ''' the last value that was unpacked.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions from ParameterInfo the first time it is
    ''' empty, but Execute replaces it with the runtime values, so a later Validate on the same
    ''' instance loops over that array instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities object shared by every member for unpacking, packing, decoding, existence
    ''' checks and deletion.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
#Region "ToolBackgroundSettings"
    ''' <summary>
    ''' The setter discards the value, so whether the tool can run in the background depends only on
    ''' ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

#End Region

    Public ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Features To Bounding Rectangles"
        End Get
    End Property
    Public ReadOnly Property FullName As IName Implements IGPFunction.FullName
        Get
            Dim id As Integer = 76
            Return CType(LORBEVANUtils.CreateFunctionNames(id), IName)
        End Get
    End Property
    Public ReadOnly Property HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1058
        End Get
    End Property
    Public ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory the application runs from.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANFeaturesToBoundingRectangles.xml"
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANFeaturesToRectangles"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' The order of the parameters matters: Validate and Execute address them as element 0 (input),
    ''' 1 (output) and 2 (alignment). Any exception while building them makes the property return
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pInfoarray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim pFeatureClassDomain As IGPFeatureClassDomain
                Dim parameter As IGPParameterEdit = New GPParameterClass

                'First parameter
                pFeatureClassDomain = New GPFeatureClassDomainClass()
                ' Only these three geometry types are accepted, so point layers are rejected at
                ' input.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)

                parameter.DataType = New GPFeatureLayerTypeClass
                parameter.Domain = pFeatureClassDomain
                parameter.Value = New GPFeatureLayerClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pInfoarray.Add(parameter)

                'Second parameter
                parameter = New GPParameterClass
                parameter.DataType = New DEFeatureClassTypeClass
                parameter.Value = New DEFeatureClassClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pInfoarray.Add(parameter)
                '3rd parameter
                parameter = New GPParameterClass
                parameter.DataType = New GPStringTypeClass
                parameter.Value = New GPStringClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Rectangles Alignment"
                parameter.Enabled = True
                parameter.Name = "Alignment"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' The coded-value domain limits alignment to three strings. Execute passes the
                ' chosen text on unchanged and uses LongestSegment when nothing is chosen.
                Dim pDVDomain As IGPCodedValueDomain = New GPCodedValueDomainClass()
                pDVDomain.AddStringCode("LongestSegment", "LongestSegment")
                pDVDomain.AddStringCode("LongestAxis", "LongestAxis")
                pDVDomain.AddStringCode("MinArea", "MinArea")
                parameter.Domain = pDVDomain
                pInfoarray.Add(parameter)

                Return pInfoarray
            Catch

                Return Nothing
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim IdxParam As Integer
        Dim gpmessage As IGPMessage
        Dim gpmessages As IGPMessages = New GPMessagesClass
        Dim ipOutputFC As IFeatureClass = Nothing

        Try
            If pArray Is Nothing Then pArray = ParameterInfo
            ' InternalValidate returns one message per parameter at the same index, which is why
            ' the loop can read a message with GetMessage(IdxParam) and replace it with
            ' ReplaceError(IdxParam, ...).
            gpmessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pParam As IGPParameter
            Dim pParam1 As IGPParameter


            ' This assumes paramvalues has the same count and order as the definitions in pArray.
            For IdxParam = 0 To pArray.Count - 1
                pParam = CType(pArray.Element(IdxParam), IGPParameter)
                pParam1 = CType(paramvalues.Element(IdxParam), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pParam1)

                gpmessage = gpmessages.GetMessage(IdxParam)

                ' Empty values are skipped, so no output schema is derived until the output
                ' parameter has been set.
                If Not pGPValue.IsEmpty Then
                    If IdxParam = 0 Then
                        'value set in dropdown
                        If pGPUtilities.Exists(pGPValue) Then
                            'If the paramvalue is using vars, we don't want to validate the workspace because that breaks the dataset
                            'so do some special decoding.
                            Dim vinput As String = pGPValue.GetAsText
                            If vinput.Contains("%") Then vinput = ET_Utils.ET_DecodeVars(vinput)

                        End If
                    ElseIf IdxParam = 1 Then
                        ' Path variables marked with % are decoded before the workspace type is
                        ' detected, so the type is worked out from the real location and not from
                        ' the unexpanded text.
                        Dim arg As String = pGPValue.GetAsText
                        If arg.Contains("%") Then arg = ET_Utils.ET_DecodeVars(arg)
                        Dim DSType As String = UsedInGP.ET_DatasourceTypeDetail(arg)
                        ' An empty type means no schema work, and the message from internal
                        ' validation stands.
                        If Not DSType = String.Empty Then
                            Dim tmpParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim pv As IGPValue = pGPUtilities.UnpackGPValue(tmpParam)
                            Dim pDEtable As ESRI.ArcGIS.Geodatabase.IDETable = pGPUtilities.DecodeDETable(pv)
                            ' If the input cannot be decoded as a table, for example because it is
                            ' not set yet, Exit For ends the whole loop, which is harmless because
                            ' the alignment parameter has no checks.
                            If pDEtable Is Nothing Then Exit For
                            Dim plyDeFeatClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass = CType(pDEtable, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
                            Dim pFieldsEdit As IFieldsEdit = pDEtable.Fields
                            Dim pClone As IClone = CType(pFieldsEdit, IClone)
                            ' The fields are deep-copied so that converting them and adding fields
                            ' does not change the input dataset's own field collection.
                            Dim pDeepCopy As IFieldsEdit = CType(pClone.Clone, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                            Dim pFldChecker As IFields = Nothing

                            ' The field copy is converted to fit the target: dbf-compatible fields
                            ' for a shapefile, geodatabase fields for a personal or file
                            ' geodatabase.
                            If DSType = "Shapefile" Then
                                pFldChecker = UsedInGP.ET_ConvertToDbfFields2(pDeepCopy, Nothing)
                            ElseIf DSType = "PGDB" Or DSType = "FGDB" Then
                                Dim gdbTable As Boolean = True
                                ' The helper reports through gdbTable, passed by reference; if a
                                ' dataset with that name exists and the flag comes back False, the
                                ' name is rejected and validation stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(arg, gdbTable) Then
                                    If Not gdbTable = True Then
                                        gpmessages.ReplaceError(IdxParam, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFldChecker = UsedInGP.ET_ConvertToPGDBFields2(pDeepCopy)
                            Else
                                ' Any other workspace type is reported as unsupported, and the
                                ' loop ends.
                                gpmessages.ReplaceError(IdxParam, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' The converted fields replace the copy only when the converter
                            ' returned something, otherwise the unconverted copy is used.
                            If Not pFldChecker Is Nothing Then pDeepCopy = CType(pFldChecker, IFieldsEdit)
                            ' ET_Length and ET_Width are added as doubles only when absent, so an
                            ' input that already has these fields does not end up with duplicates.
                            Dim intLength As Long = pDeepCopy.FindField("ET_Length")
                            If intLength = -1 Then
                                Dim pFieldEdit As IFieldEdit = New FieldClass()
                                pFieldEdit.Name = "ET_Length"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                pDeepCopy.AddField(pFieldEdit)
                            End If
                            Dim intWidth As Long = pDeepCopy.FindField("ET_Width")
                            If intWidth = -1 Then
                                Dim pFieldEdit As IFieldEdit = New FieldClass()
                                pFieldEdit.Name = "ET_Width"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                pDeepCopy.AddField(pFieldEdit)
                            End If

                            ' A clone of the output value is edited so the packed value is a new
                            ' object. Its shape type is forced to polygon whatever the input
                            ' geometry, and packing it back into paramvalues lets the framework
                            ' see the derived output schema.
                            Dim tmpClone As IClone = CType(pGPValue, IClone)
                            Dim pgpvalueDEdtset As IGPValue = CType(tmpClone.Clone, IGPValue)
                            Dim deFC As IDEFeatureClass = CType(pgpvalueDEdtset, IDEFeatureClass)
                            deFC.ShapeType = esriGeometryType.esriGeometryPolygon
                            pDEtable = CType(deFC, IDETable)
                            pDEtable.Fields = CType(pDeepCopy, IFields)
                            pgpvalueDEdtset = CType(pDEtable, IGPValue)
                            pGPUtilities.PackGPValue(pgpvalueDEdtset, pParam1)
                        End If
                    ElseIf IdxParam = 2 Then
                        'the option value
                    End If
                End If
            Next

            Return gpmessages
        Catch
            ' An exception is turned into an error message that carries its description, and the
            ' messages are returned; nothing is thrown.
            gpmessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gpmessages
        End Try
    End Function
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim ipInputFC As IFeatureClass = Nothing
        Dim strOutputFC As String
        Dim strAlignment As String
        Dim parameter As IGPParameter


        Try
            ' From here pArray holds runtime values, not definitions, which affects any later
            ' Validate on this instance.
            pArray = paramvalues
            parameter = CType(pArray.Element(0), IGPParameter)

            pGPValue = parameter.Value

            ' Values supplied through variables are unpacked to their underlying value before they
            ' are decoded.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills ipInputFC by reference, and the input's dataset path is
            ' later read from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, ipInputFC, Nothing)


            parameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = parameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            strOutputFC = pGPValue.GetAsText
            Dim tmpEnv As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)

            ' The overwrite choice comes from the environment manager read as
            ' IGeoProcessorSettings: with overwrite on, the existing output is deleted after a
            ' warning; otherwise an error is added and the tool stops without running.
            If pGPUtilities.Exists(pGPValue) Then
                If tmpEnv.OverwriteOutput = True Then
                    message.AddWarning(strOutputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub

                End If
            End If

            parameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = parameter.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty optional alignment falls back to LongestSegment, the first coded value in
            ' the domain.
            If pGPValue.IsEmpty Then
                strAlignment = "LongestSegment"
            Else
                strAlignment = pGPValue.GetAsText
            End If

            Dim errstring As String = "Check log file for details."
            Dim toolname As String = "FeaturesToRectangles"
            ' The input and output paths are wrapped in double quotes so paths with spaces stay
            ' single arguments. Alignment is left bare because none of the domain values contain
            ' spaces, giving for example: FeaturesToRectangles "<input path>" "<output path>"
            ' MinArea.
            Dim arg1 As String = """" & UsedInGP.ET_GetDatasetPath(ipInputFC) & """"
            Dim arg2 As String = """" & strOutputFC & """"
            Dim arg3 As String = strAlignment
            Dim arg As String = toolname & " " & arg1 & " " & arg2 & " " & arg3
            ' The runner only reports success or failure as a Boolean; on False, an error pointing
            ' to the log file is added.
            Dim result As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(arg)
            If result = False Then
                message.AddError(2, "Error occured in " & toolname & errstring)

                Exit Sub
            End If

        Catch
            ' Any exception during Execute is reported as a tool error with its description, not
            ' rethrown.
            message.AddError(2, "Features To Bounding Rectangles error: " & Err.Description)

        End Try

    End Sub


End Class
