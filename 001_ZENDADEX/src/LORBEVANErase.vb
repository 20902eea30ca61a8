' Exposes a geoprocessing tool, shown as Erase, that takes an input feature layer and a polygon
' layer and produces a new output feature class. ParameterInfo fixes three parameters in order
' (input, erase layer, output), and Validate and Execute both address them by those positions.
' Validate checks that the two inputs share a geographic coordinate system and derives the output
' schema from the input's fields for the target workspace type. Execute resolves the three values
' to dataset paths, handles an existing output according to the overwrite setting, and passes a
' quoted command line to an external runner that performs the work.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Public Class LORBEVANErase
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is being unpacked; it
    ''' holds no state meaningful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing, whereas Execute overwrites
    ''' it with the run-time parameter values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities()


    ''' <summary>
    ''' Background support is decided entirely by ETCommon.ET_AllowBackground; the setter body is
    ''' empty, so assignments have no effect.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean _
        Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Erase"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim typeOfTool As Integer = 13
            Return LORBEVANUtils.CreateFunctionNames(typeOfTool)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1046
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The compiled help file is expected beside the running assembly, so the path is built
            ' from the application directory.
            Dim directory As String = My.Application.Info.DirectoryPath
            Return directory & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANErase.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANErase"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(pParam As IGPParameter) As [Object] Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' Parameter order here is a contract: Validate and Execute read the input at index 0, the
    ''' erase layer at index 1 and the output at index 2.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo


        Get
            Try
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array()
                Dim pFeatureLayerDomain As IGPFeatureClassDomain
                Dim paramvar As IGPParameterEdit = New GPParameter()
                paramvar.DataType = New GPFeatureLayerType()
                paramvar.Value = New GPFeatureLayer()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "Input Dataset"
                paramvar.Name = "input_dataset"
                paramvar.Enabled = True
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(paramvar)


                ' The erase layer gets a feature class domain with only the polygon geometry type
                ' added, so non-polygon layers fail the parameter's domain check.
                paramvar = New GPParameter()
                pFeatureLayerDomain = New GPFeatureClassDomain()
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)

                paramvar.DataType = New GPFeatureLayerType()
                paramvar.Domain = pFeatureLayerDomain
                paramvar.Value = New GPFeatureLayer()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramvar.DisplayName = "Erase dataset"
                paramvar.Enabled = True
                paramvar.Name = "erase_dataset"
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(paramvar)

                paramvar = New GPParameter()
                ' Output Feature Class
                paramvar.DataType = New DEFeatureClassType()
                paramvar.Value = New DEFeatureClass()
                paramvar.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramvar.DisplayName = "Output Feature Class"
                paramvar.Name = "out_feature_class"
                paramvar.Enabled = True
                paramvar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(paramvar)

                Return pArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function Validate(paramvalues As IArray, updateValues As Boolean, _
        envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim inputfc As IFeatureClass = Nothing
        Dim erasefc As IFeatureClass = Nothing
        Dim msg As IGPMessage
        Dim msgs As IGPMessages = New GPMessages()
        Try
            ' Definitions are built once and cached in pArray, so later Validate calls reuse the
            ' same array.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' Call the parent validate that checks all the required
            ' and other parameter contraints
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim index As Integer = 0
            ' Parameters are visited in ascending order, which matters because index 1 compares
            ' against the feature class decoded at index 0 in the same pass.
            While index <= pArray.Count - 1
                Dim param As IGPParameter = TryCast(pArray.Element(index), IGPParameter)
                Dim paramvar As IGPParameter = TryCast(paramvalues.Element(index), IGPParameter)

                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                msg = msgs.GetMessage(index)
                ' Empty values are skipped entirely, leaving only whatever InternalValidate
                ' already reported for them.
                If Not pGPValue.IsEmpty() Then
                    If index = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sEn As String = pGPValue.GetAsText()
                            If sEn.Contains("%") Then
                                sEn = ET_Utils.ET_DecodeVars(sEn)
                            End If
                            ' Decoding fills inputfc by reference; if the input does not exist,
                            ' inputfc stays Nothing and the coordinate-system check at index 1 is
                            ' skipped.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, inputfc, Nothing)
                        End If

                    ElseIf index = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sEn As String = pGPValue.GetAsText()

                            If sEn.Contains("%") Then
                                sEn = ET_Utils.ET_DecodeVars(sEn)

                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, erasefc, Nothing)
                            If Not inputfc Is Nothing Then
                                Dim pGeoDataset As IGeoDataset = inputfc
                                Dim pSpatRef As ISpatialReference = pGeoDataset.SpatialReference
                                pGeoDataset = erasefc
                                Dim pSpatRef2 As ISpatialReference = pGeoDataset.SpatialReference
                                ' Only the geographic coordinate systems are compared through
                                ' ETCommon.ET_CompareGCS; on mismatch the erase parameter's
                                ' message becomes an error with code 2.
                                If Not ETCommon.ET_CompareGCS(pSpatRef, pSpatRef2) Then
                                    msgs.ReplaceError(index, 2, "The input and reference datasets should have the same Geographic Coordinate System.")

                                End If
                            End If
                        End If


                    ElseIf index = 2 Then
                        Dim strOutFolder As String = pGPValue.GetAsText()
                        If strOutFolder.Contains("%") Then
                            strOutFolder = ET_Utils.ET_DecodeVars(strOutFolder)
                        End If
                        Dim sWsType As String = ""


                        ' The workspace type is derived from the output path text; only a
                        ' non-empty result leads to deriving an output schema.
                        sWsType = UsedInGP.ET_DatasourceTypeDetail(strOutFolder)
                        If sWsType <> String.Empty Then
                            Dim inparamvar As IGPParameter = TryCast(paramvalues.Element(0), IGPParameter)

                            Dim intab As IGPValue = pGPUtilities.UnpackGPValue(inparamvar)
                            Dim detab As IDETable = pGPUtilities.DecodeDETable(intab)
                            Dim deInClass As IDEFeatureClass
                            ' Without a decodable input table there is no schema to copy, so
                            ' validation jumps straight to returning the messages.
                            If detab Is Nothing Then
                                GoTo CheckLicense
                            Else
                                deInClass = TryCast(detab, IDEFeatureClass)
                                Dim ipFieldsEdit As IFieldsEdit = detab.Fields
                                ' The input's fields are cloned so the conversions and the added
                                ' Id field below never alter the input dataset's own field
                                ' collection.
                                Dim ipField As IFieldsEdit = DirectCast(DirectCast(ipFieldsEdit, IClone).Clone(), IFieldsEdit)
                                Dim idfields As IFields = Nothing
                                ' Shapefile outputs get DBF-compatible fields, personal and file
                                ' geodatabases get geodatabase-compatible fields, and any other
                                ' workspace type is reported as unsupported.
                                If sWsType = "Shapefile" Then
                                    idfields = UsedInGP.ET_ConvertToDbfFields2(CType(ipField, IFields), Nothing)
                                ElseIf (sWsType = "PGDB" Or sWsType = "FGDB") Then
                                    Dim blsFcNameValid As Boolean = True
                                    ' When the helper reports that the named feature class exists,
                                    ' it also sets blsFcNameValid by reference; a false value
                                    ' turns into an error on the output parameter and ends
                                    ' validation.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(strOutFolder, blsFcNameValid) Then
                                        If Not blsFcNameValid Then
                                            msgs.ReplaceError(index, 2, param.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                            GoTo CheckLicense

                                        End If
                                    End If
                                    idfields = UsedInGP.ET_ConvertToPGDBFields2(CType(ipField, IFields))

                                Else
                                    msgs.ReplaceError(index, 2, param.DisplayName + " Unsupported output workspace")
                                    GoTo CheckLicense
                                End If

                                ' A conversion that returns Nothing leaves the cloned input fields
                                ' in place as the output schema.
                                If Not idfields Is Nothing Then
                                    ipField = idfields
                                End If
                                ' FindField returns -1 when the field is absent, so an integer Id
                                ' field is appended only if the converted schema lacks one.
                                Dim idBufferIndex As Long = ipField.FindField("Id")
                                If idBufferIndex = -1 Then
                                    Dim fieldId As IFieldEdit = New Field()

                                    fieldId.Name = "Id"
                                    fieldId.Type = esriFieldType.esriFieldTypeInteger
                                    ipField.AddField(fieldId)
                                End If
                                ' The output value is cloned before being modified and then packed
                                ' back into the output parameter, so the derived schema travels
                                ' with the parameter value.
                                Dim outclone As IClone = DirectCast(pGPValue, IClone)
                                Dim outValue As IGPValue = DirectCast(outclone.Clone(), IGPValue)

                                ' set the remaining properties of derived output geodatabase feature class
                                Dim outfc As IDEFeatureClass = TryCast(outValue, IDEFeatureClass)

                                ' The output keeps the input's geometry type, read from the input
                                ' as a DE feature class.
                                outfc.ShapeType = deInClass.ShapeType

                                ' name field schema properties are all already set by GP
                                detab = TryCast(outfc, IDETable)
                                detab.Fields = ipField

                                ' cast to IGPValue
                                outValue = detab
                                ' set outValue to Output field
                                pGPUtilities.PackGPValue(outValue, paramvar)
                            End If
                        End If

                    End If
                End If

                index += 1
            End While
' Early exits from the loop jump here to return the messages gathered so far.
CheckLicense:
            Return msgs
        Catch
            ' Any exception is reported as an error with code 2 instead of propagating out of
            ' validation.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Return msgs
        Finally
        End Try
    End Function

    Private Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, _
        envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction.Execute
        Dim inputfc As IFeatureClass = Nothing
        Dim erasefc As IFeatureClass = Nothing
        Try
            ' Execute uses the array it is given for the run, replacing whatever Validate cached
            ' in pArray.
            pArray = paramvalues
            Dim param As IGPParameter = TryCast(pArray.Element(0), IGPParameter)
            pGPValue = param.Value
            ' Values supplied through model variables are unpacked first so that
            ' DecodeFeatureLayer receives the underlying layer or dataset value.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputfc, Nothing)


            param = TryCast(pArray.Element(1), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pGPUtilities.DecodeFeatureLayer(pGPValue, erasefc, Nothing)

            param = TryCast(pArray.Element(2), IGPParameter)

            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim outFCname As String = pGPValue.GetAsText
            Dim gpSetting As IGeoProcessorSettings = envMgr
            ' An existing output is deleted with a warning when the geoprocessor's OverwriteOutput
            ' setting is on; otherwise an error is added and Execute returns without running the
            ' command.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSetting.OverwriteOutput Then
                    message.AddWarning(outFCname & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFCname & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Dim ooCmdMessage As String = "Check log file for details."

            Dim method As String = "EraseSingle"
            ' Each path is wrapped in double quotes so paths containing spaces stay single
            ' arguments; for example an input at C:\work\my roads.shp becomes "C:\work\my
            ' roads.shp".
            Dim inFC As String = """" & UsedInGP.ET_GetDatasetPath(inputfc) & """"
            Dim eraseFCPath As String = """" & UsedInGP.ET_GetDatasetPath(erasefc) & """"
            Dim outFC As String = """" & outFCname & """"


            ' The command is the method name followed by the quoted input, erase and output paths,
            ' separated by single spaces, e.g. EraseSingle "in.shp" "erase.shp" "out.shp".
            Dim CmdLine As String = method + " " + inFC + " " + eraseFCPath + " " + outFC

            ' The external runner reports success only as a Boolean, so on failure the message
            ' points the user to its log file for details.
            Dim bCmdOK As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(CmdLine)
            If Not bCmdOK Then
                message.AddError(2, "Error occured in " + method + ooCmdMessage)
            End If


        Catch ex As Exception
            ' Any exception during Execute becomes an error with code 2 carrying the current Err
            ' description.
            message.AddError(2, "Erase error: " & Err.Description)

        Finally
        End Try
    End Sub

End Class
