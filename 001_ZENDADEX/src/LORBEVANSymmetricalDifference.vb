' Sets up a geoprocessing tool that takes two polygon feature layers and writes their symmetrical
' difference to a new feature class. ParameterInfo defines three parameters in a fixed order:
' first input, second input, output. Validate and Execute read the parameters by those positions
' 0, 1 and 2. Validate checks that both inputs share a geographic coordinate system and builds the
' output's field schema from the first input. Execute resolves the dataset paths, applies the
' overwrite setting, and passes a quoted command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the actual work.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' Implements IGPToolBackground as well as IGPFunction, so the host also asks it whether it may run
''' in the background.
''' </summary>
Public Class LORBEVANSymmetricalDifference
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch value shared by Validate and Execute; it is overwritten for each parameter as it is
    ''' read, so it only ever holds the value read last.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions once Validate builds them, but Execute replaces it with the
    ''' run's parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One shared utility object does all unpacking, decoding, existence checks and deletes for
    ''' both Validate and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ' Enable the tool to run in the background
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' ETCommon decides whether background running is allowed; the setter ignores any value
            ' assigned to it.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#Region "IGPFunction Member"

    Private ReadOnly Property _
    IGPFunction_DisplayName() As String _
    Implements IGPFunction.DisplayName
        Get
            Return "Symmetrical Difference"
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_FullName() As IName _
    Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(71), IName)
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_HelpContext() As Integer _
    Implements IGPFunction.HelpContext
        Get
            Return 1130
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_HelpFile() As String _
    Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the application's own directory, so it has to sit
            ' beside the running assembly.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_MetadataFile() As String _
    Implements IGPFunction.MetadataFile
        Get
            Return ("LORBEVANSymmetricalDifference.xml")
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_Name() As String _
    Implements IGPFunction.Name
        Get
            Return "LORBEVANSymmetricalDifference"
        End Get
    End Property

    Private ReadOnly Property _
    IGPFunction_DialogCLSID() As UID _
    Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the host falls back to its standard parameter
            ' dialog.
            Return Nothing
        End Get
    End Property

    Private Function _
    IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object _
    Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function _
    IGPFunction_IsLicensed() As Boolean _
    Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself licensed.
        Return True
    End Function

    Private ReadOnly Property _
    IGPFunction_ParameterInfo() As IArray _
    Implements IGPFunction.ParameterInfo
        Get
            Try
                ' The order of the Add calls below sets the indices that Validate and Execute rely
                ' on, so reordering them breaks both methods.
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParameter As IGPParameterEdit = New GPParameter
                Dim pFeatureClassDomain As IGPFeatureClassDomain

                ' First Dataset
                pFeatureClassDomain = New GPFeatureClassDomain
                ' The domain accepts only polygon feature classes, so a line or point layer is
                ' rejected before Validate's own checks run.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Domain = pFeatureClassDomain
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "First Dataset"
                pParameter.Enabled = True
                pParameter.Name = "first_dataset"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParameter)

                ' Second dataset
                pParameter = New GPParameter
                ' A new domain object is made for the second input, so the two parameters do not
                ' share one domain instance.
                pFeatureClassDomain = New GPFeatureClassDomain
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Domain = pFeatureClassDomain
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Second dataset"
                pParameter.Enabled = True
                pParameter.Name = "second_dataset"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParameter)

                ' The output has no domain; Validate later fills in its shape type and fields.
                pParameter = New GPParameter
                pParameter.DataType = New DEFeatureClassType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Enabled = True
                pParameter.Name = "out_feature_class"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParameter)
                Return pParamArr

            Catch
                ' On failure Nothing is returned, and Validate then throws on pArray.Count and
                ' reports the problem through its own Catch block.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function _
    IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                         ByVal envMgr As IGPEnvironmentManager) As IGPMessages _
    Implements IGPFunction.Validate

        Dim pInputFC As IFeatureClass = Nothing
        Dim pInputFC1 As IFeatureClass = Nothing
        Dim i As Int32

        Dim pMessage As IGPMessage
        Dim pReturnMessages As IGPMessages = New GPMessages

        Try
            ' The definitions are built once and cached in the field for later calls.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo

            ' The standard checks run first and give one message per parameter; the checks below
            ' replace the message at the same index i.
            pReturnMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                Dim pGPParameter As IGPParameter = pArray.Element(i)
                Dim pParameter As IGPParameter = paramvalues.Element(i)
                ' Unpacking resolves variable-backed values to the value actually in use.
                pGPValue = pGPUtilities.UnpackGPValue(pParameter)
                pMessage = pReturnMessages.GetMessage(i)

                ' Empty parameters keep only the standard messages from InternalValidate.
                If pGPValue.IsEmpty = False Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sTemp As String = pGPValue.GetAsText()
                            If sTemp.Contains("%") Then sTemp = ET_Utils.ET_DecodeVars(sTemp)
                            ' Decoding fills pInputFC, which the i = 1 branch reads, so the first
                            ' input must be handled before the second in this loop.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)
                        End If
                    ElseIf i = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sTemp As String = pGPValue.GetAsText()
                            If sTemp.Contains("%") Then sTemp = ET_Utils.ET_DecodeVars(sTemp)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC1, Nothing)

                            ' The coordinate system comparison runs only when the first input
                            ' decoded; a mismatch turns the second parameter's message into an
                            ' error.
                            If Not pInputFC Is Nothing Then
                                If Not ETCommon.ET_CompareGCS(CType(pInputFC, IGeoDataset).SpatialReference, _
                                                     CType(pInputFC1, IGeoDataset).SpatialReference) Then
                                    pReturnMessages.ReplaceError(i, 2, "The first and second datasets should " & _
                                                                       "have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If
                    ElseIf i = 2 Then
                        ' The output path, with any % variables expanded, decides the workspace
                        ' type and so the field conversion used.
                        Dim sFolder As String = pGPValue.GetAsText()
                        If sFolder.Contains("%") Then sFolder = ET_Utils.ET_DecodeVars(sFolder)
                        Dim sWorkspaceType As String = UsedInGP.ET_DatasourceTypeDetail(sFolder)
                        ' An empty type means the workspace was not recognised, so the output
                        ' schema is left as it is.
                        If sWorkspaceType <> "" Then
                            Dim pFirstParameter As IGPParameter
                            Dim pFirstValue As IGPValue
                            Dim pDETable As IDETable
                            Dim pDEFeatureClass As IDEFeatureClass
                            Dim pDEFeatureClass_Temp As IDEFeatureClass
                            pFirstParameter = paramvalues.Element(0)
                            pFirstValue = pGPUtilities.UnpackGPValue(pFirstParameter)
                            ' The output schema is copied from the first input; if that input
                            ' cannot be decoded, the loop ends and no schema is set.
                            pDETable = pGPUtilities.DecodeDETable(pFirstValue)
                            If pDETable Is Nothing Then Exit For
                            pDEFeatureClass = pDETable
                            Dim pFields As IFieldsEdit = pDETable.Fields
                            Dim pClone As IClone
                            ' The fields are cloned so the edits below do not change the first
                            ' input's own field set.
                            pClone = pFields
                            Dim pFieldsEdit As IFieldsEdit = pClone.Clone

                            Dim pFields_New As IFields = Nothing
                            ' Shapefile output gets dBASE-style fields, PGDB and FGDB share one
                            ' conversion, and any other workspace type becomes an error.
                            If sWorkspaceType = "Shapefile" Then
                                pFields_New = UsedInGP.ET_ConvertToDbfFields2(pFieldsEdit, Nothing)

                            ElseIf sWorkspaceType = "PGDB" Or _
                                   sWorkspaceType = "FGDB" Then
                                Dim bTemp As Boolean = True
                                ' If the call reports the feature class exists but sets bTemp to
                                ' False, the chosen name is rejected and validation stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sFolder, bTemp) Then
                                    If bTemp = False Then
                                        pReturnMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. " & _
                                                                           "Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFields_New = UsedInGP.ET_ConvertToPGDBFields2(pFieldsEdit)

                            Else
                                pReturnMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' If the conversion returns Nothing, the cloned fields are used
                            ' unconverted.
                            If Not pFields_New Is Nothing Then pFieldsEdit = pFields_New

                            ' FindField returns -1 when the field is absent, so an integer Id
                            ' field is added only then. For example, fields Shape and Name gain
                            ' Id, while an input that already has Id keeps its own.
                            Dim id As Long = pFieldsEdit.FindField("Id")
                            If (id = -1) Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name = "Id"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pField)
                            End If

                            ' The output value is cloned and edited instead of the user's value.
                            ' Its shape type is copied from the first input, which the domain
                            ' limits to polygons.
                            Dim theClone As IClone = CType(pGPValue, IClone)
                            Dim pGpValue_New As IGPValue = theClone.Clone
                            'Set the data element shape type to be the same with first input feature class
                            pDEFeatureClass_Temp = pGpValue_New
                            pDEFeatureClass_Temp.ShapeType = pDEFeatureClass.ShapeType
                            pDETable = pDEFeatureClass_Temp
                            pDETable.Fields = pFieldsEdit
                            pGpValue_New = pDETable
                            ' Packing the edited value back into the parameter lets the host see
                            ' the output's shape type and fields before the tool runs.
                            pGPUtilities.PackGPValue(pGpValue_New, pParameter)
                        End If
                    End If
                End If
            Next

            Return pReturnMessages
        Catch
            pReturnMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pReturnMessages
        End Try
    End Function

    Private Sub _
    IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                        ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _
    Implements IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Dim pInputFC1 As IFeatureClass = Nothing
        Dim sFeatureClass As String
        Dim pParameter As IGPParameter
        Dim param As String
        Dim bQuiet As Boolean
        Dim pOutFC_Path As String

        Try
            ' From here on the cached field holds this run's values, not the definitions.
            pArray = paramvalues
            'get input features
            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value
            ' Each parameter is unpacked only when it holds a variable; otherwise its value is
            ' used directly.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)

            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC1, Nothing)

            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pOutFC_Path = pGPValue.GetAsText()

            Dim pGPEnv As IGeoProcessorSettings = envMgr
            ' If the output exists, it is deleted with a warning when OverwriteOutput is set.
            ' Otherwise the run stops with an error before any work starts.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnv.OverwriteOutput Then
                    message.AddWarning(pOutFC_Path & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutFC_Path & " exists. If you want to overwrite output, " & _
                                        "please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'define additional error message
            Dim sErrMsg As String = ("Check log file for details.")

            'Define function name
            Dim sFunctionName As String = ("SymmetricalDifference")

            ' Paths are wrapped in double quotes so that paths with spaces stay single arguments
            ' in the command string.
            sFeatureClass = """" & UsedInGP.ET_GetDatasetPath(pInputFC) & """"
            Dim sFeatureClass1 As String = """" & UsedInGP.ET_GetDatasetPath(pInputFC1) & """"

            Dim pOutFC As String = """" & pOutFC_Path & """"
            ' For inputs a.shp and b.shp and output out.shp, this gives: SymmetricalDifference
            ' "a.shp" "b.shp" "out.shp".
            param = sFunctionName & " " & sFeatureClass & " " & sFeatureClass1 & " " & pOutFC
            ' A False result is reported as an error; a True result adds no message.
            bQuiet = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(param)
            If Not bQuiet Then
                message.AddError(2, "Error occured in " & sFunctionName & sErrMsg)
            End If
        Catch
            ' Any exception while reading parameters or running the function is reported as an
            ' error, not rethrown.
            message.AddError(2, "Symmetrical Difference error: " & Err.Description)

        End Try

    End Sub

#End Region

End Class
