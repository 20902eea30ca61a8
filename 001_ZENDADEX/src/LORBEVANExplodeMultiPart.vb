' Geoprocessing tool that splits multi-part shapes. It declares one input feature layer and one
' output feature class, checks the output name and predicts the output schema, then at run time
' hands both dataset paths to an external runner as a single argument string. The framework calls
' ParameterInfo to describe the parameters, calls Validate repeatedly while values are edited, and
' calls Execute once to run. Validate and Execute share pArray and pGPValue as instance fields.
' Validate fills pArray from ParameterInfo only while it is still Nothing, and Execute replaces it
' with the runtime values.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANExplodeMultiPart
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Holds the last unpacked parameter value. It is overwritten for each parameter in Validate
    ''' and reused for input and then output in Execute, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    Private pArray As IArray
    Private pGPUtilities As IGPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' The setter discards its value. Reads always come from the shared ET_AllowBackground setting.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Explode Multi-part Shapes"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(105), IName)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1053
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANExplodeMultiPart.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANExplodeMultiPart"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pUID As IUID = New UIDClass
            Try
                pUID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}" 'Explode Multipart
                ' Validate and Execute address parameters by index, so the input layer must stay
                ' at position 0 and the output feature class at position 1.
                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit

                pParam = New GPParameterClass
                pParam.DataType = New GPFeatureLayerTypeClass
                pParam.Value = New GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                pParam = New GPParameterClass
                pParam.DataType = New DEFeatureClassTypeClass
                pParam.Value = New DEFeatureClassClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                ' A new array is built on every read, which is why Validate keeps one copy in
                ' pArray.
                Return pParamArray

            Catch Ex As Exception
                ' Any failure while building returns Nothing rather than a partial array.
                Return Nothing
            End Try
        End Get
    End Property
    Private Function IGPFunction_Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim aGPMessages As IGPMessages = New GPMessagesClass
        Try
            Dim sGDSName As String, iPos As Integer
            ' Once pArray is set it is reused by later calls. After Execute has run, pArray holds
            ' the values Execute was given.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate does the standard type and required-value checks and yields one
            ' message per parameter, so later code can address a message with the same index iPos.
            aGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Check for issues with the parameters themselves
            For iPos = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = CType(pArray.Element(iPos), IGPParameter)
                Dim pParamvar As IGPParameter = CType(paramvalues.Element(iPos), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pParamvar)
                Dim msg As IGPMessage = aGPMessages.GetMessage(iPos)

                ' Empty parameters keep the standard messages from InternalValidate.
                If Not pGPValue.IsEmpty Then

                    If iPos = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            sGDSName = pGPValue.GetAsText
                            If sGDSName.Contains("%") Then sGDSName = ET_Utils.ET_DecodeVars(sGDSName)
                        End If
                    ElseIf iPos = 1 Then
                        sGDSName = pGPValue.GetAsText
                        ' Names containing % are passed through ET_DecodeVars before the workspace
                        ' type is detected.
                        If sGDSName.Contains("%") Then sGDSName = ET_Utils.ET_DecodeVars(sGDSName)
                        ' An empty detail string skips the whole schema step and leaves the output
                        ' parameter unchanged.
                        Dim sDatasourceDetail As String = UsedInGP.ET_DatasourceTypeDetail(sGDSName)
                        If sDatasourceDetail <> String.Empty Then
                            Dim pParamPrev As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim aTGPValuePrev As IGPValue = pGPUtilities.UnpackGPValue(pParamPrev)
                            Dim pTable As IDETable = pGPUtilities.DecodeDETable(aTGPValuePrev)
                            ' Without a decodable input table no output schema can be derived, so
                            ' validation ends with the messages gathered so far.
                            If pTable Is Nothing Then Return aGPMessages
                            Dim pDEFeatureClass As IDEFeatureClass = CType(pTable, IDEFeatureClass)
                            Dim pFieldsEdit As IFieldsEdit = CType(pTable.Fields, IFieldsEdit)
                            Dim pClone As IClone = CType(pFieldsEdit, IClone)
                            ' Fields are edited on a clone, so the input dataset's own field
                            ' collection is not touched.
                            Dim pDeleteFieldsEdit As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                            Dim pFields As IFields = Nothing
                            ' Fields are converted to what the target accepts: dBASE-style fields
                            ' for shapefiles and geodatabase fields for personal and file
                            ' geodatabases.
                            If sDatasourceDetail = "Shapefile" Then
                                pFields = UsedInGP.ET_ConvertToDbfFields2(CType(pDeleteFieldsEdit, IFields), Nothing)
                            ElseIf sDatasourceDetail = "PGDB" Or sDatasourceDetail = "FGDB" Then
                                Dim bCanCreate As Boolean = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sGDSName, bCanCreate) Then
                                    ' If the named feature class exists and the helper reports it
                                    ' cannot be created, the output parameter's message becomes an
                                    ' error with code 2 and validation stops.
                                    If bCanCreate = False Then aGPMessages.ReplaceError(iPos, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.") : Return aGPMessages
                                End If
                                pFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pDeleteFieldsEdit, IFields))
                            Else
                                ' Any other workspace kind is rejected on the output parameter.
                                aGPMessages.ReplaceError(iPos, 2, pParam.DisplayName & " Unsupported output workspace")
                                Return aGPMessages
                            End If
                            If Not pFields Is Nothing Then
                                pDeleteFieldsEdit = CType(pFields, IFieldsEdit)
                            End If
                            ' The predicted schema gains an integer ET_ID field unless the
                            ' converted fields already have one. For example, attribute fields
                            ' NAME and AREA become NAME, AREA and ET_ID.
                            Dim iField As Integer = pDeleteFieldsEdit.FindField("ET_ID")
                            If iField = -1 Then
                                Dim pField As IFieldEdit = New FieldClass
                                pField.Name_2 = "ET_ID"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pDeleteFieldsEdit.AddField(pField)
                            End If

                            pClone = CType(pGPValue, IClone)
                            ' The output value is cloned, given the input's shape type and the
                            ' predicted fields, then packed back into the output parameter. This
                            ' lets later tools in a model see the output schema before this tool
                            ' runs.
                            Dim pNewGPValue As IGPValue = CType(pClone.Clone, IGPValue)
                            Dim pNewDEFC As IDEFeatureClass = CType(pNewGPValue, IDEFeatureClass)
                            pNewDEFC.ShapeType = pDEFeatureClass.ShapeType
                            pTable = CType(pNewDEFC, IDETable)
                            pTable.Fields = CType(pDeleteFieldsEdit, IFields)
                            pNewGPValue = CType(pTable, IGPValue)
                            pGPUtilities.PackGPValue(pNewGPValue, pParamvar)
                        End If
                    End If

                End If
            Next iPos

            Return aGPMessages
        Catch Ex As Exception
            ' Unexpected failures become a single error with code 2 instead of propagating to the
            ' framework.
            aGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return aGPMessages
        End Try
    End Function
    Private Sub IGPFunction_Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction.Execute
        Dim pFClass As IFeatureClass = Nothing
        Try
            pArray = paramvalues

            'Get input #1
            Dim pParam As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value
            ' A value may arrive wrapped in a model variable, so it is unpacked before decoding.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Fills pFClass with the feature class behind the input layer. Nothing is passed for
            ' the query filter.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, Nothing)

            'Get input / output #2
            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim OutFC As String = pGPValue.GetAsText

            ' Get environment settings.
            Dim pGPSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the overwrite setting is on. Otherwise the
            ' tool reports an error and returns without running.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(OutFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            Dim success As Boolean

            Dim VBProg As String = "Check log file for details."
            Dim VBFun As String = "ExplodeMultipart"
            ' Both paths are wrapped in double quotes so each stays one quoted token even if it
            ' contains spaces. For example, input C:\data\roads.shp and output C:\out\parts.shp
            ' give ExplodeMultipart "C:\data\roads.shp" "C:\out\parts.shp".
            Dim clsPath As String = """" & UsedInGP.ET_GetDatasetPath(pFClass) & """"
            Dim param2 As String = """" & OutFC & """"
            Dim args As String = VBFun & " " & clsPath & " " & param2
            ' The splitting itself happens in the runner. This method sees only the Boolean result
            ' and reports a generic error that points to the log.
            success = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(args)
            If success = False Then
                message.AddError(2, "Error occured in " & VBFun & VBProg)
            End If

        Catch Ex As Exception
            ' Exceptions from decoding, deleting or running are reported as tool errors rather
            ' than raised to the framework.
            message.AddError(2, "Explode Multi-part Shapes error: " & Err.Description)
        End Try
    End Sub

End Class
