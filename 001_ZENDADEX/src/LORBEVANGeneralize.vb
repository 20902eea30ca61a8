Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Geoprocessing tool that simplifies polylines within a tolerance by calling the shared CYVOVO
''' processing routine.
''' </summary>
Public Class LORBEVANGeneralize
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' pGPValue is shared by Execute and Validate as a working value, and pArray keeps the last
    ''' parameter array either of them set.
    ''' </summary>
    Private pGPValue As IGPValue
    Private pArray As IArray

    Private pGPUtilities As IGPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter ignores the value given, so ETCommon.ET_AllowBackground alone decides
            ' background runs.
            CanRunInBackground = ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#Region "IGPFunction Implementations"
    Private ReadOnly Property IGPFunction2_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            IGPFunction2_DisplayName = "Generalize Polylines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName() As IName Implements IGPFunction.FullName
        Get
            IGPFunction2_FullName = LORBEVANUtils.CreateFunctionNames(11)
        End Get
    End Property


    Private ReadOnly Property IGPFunction2_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            IGPFunction2_HelpContext = 1063
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            IGPFunction2_HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            IGPFunction2_MetadataFile = "LORBEVANGeneralize.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String Implements IGPFunction.Name
        Get
            IGPFunction2_Name = "LORBEVANGeneralize"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing means the standard geoprocessing dialog is used.
            IGPFunction2_DialogCLSID = Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                ' ParamArray is a keyword in Visual Basic, so the name is bracketed.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim parameter As IGPParameterEdit = New GPParameterClass

                ' Input Features
                Dim featureClassDomain As IGPFeatureClassDomain

                featureClassDomain = New GPFeatureClassDomainClass
                ' Only polyline layers are accepted as input.
                featureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                parameter.datatype = New GPFeatureLayerType
                parameter.Domain = featureClassDomain
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                '2nd parameter - Output whatever it is

                parameter = New GPParameterClass
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)


                'Generalization tolerance
                parameter = New GPParameterClass
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Generalize tolerance"
                parameter.Name = "generalize_tolerance"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                IGPFunction2_ParameterInfo = [paramArray]
            Catch
                ' Any failure while building the list returns Nothing, not a partial list.
                IGPFunction2_ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction2_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction2_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Reads the input layer, output path and tolerance, handles existing output, and passes one
    ''' command string to the shared routine.
    ''' </summary>
    Private Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pIN_fc As IFeatureClass = Nothing

        Try
            Dim pIN_queryFilter As IQueryFilter
            '-------------------------------

            pArray = paramvalues 'added 
            Dim pGPparam As IGPParameter
            pGPparam = pArray.Element(0)

            pGPValue = pGPparam.Value

            ' A value that comes in as a variable is unpacked so the real layer, path or number is
            ' read instead.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            ' The feature class and query filter are returned through the ByRef arguments.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pIN_fc, pIN_queryFilter)

            '--------Paramater Input Class Name---------------

            pGPparam = pArray.Element(1)
            pGPValue = pGPparam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The output text is used as the full output path in the command below.
            Dim pOut_ClassName As String = pGPValue.GetAsText
            '--------------------------------------------------

            '--------Overwrite Setting--------------------------
            Dim pGeoprocessorSetting As IGeoProcessorSettings = envMgr

            ' enableOverwrite  8/28
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoprocessorSetting.OverwriteOutput = True Then
                    message.AddWarning(pOut_ClassName & " exists. It will be overwritten")
                    ' The existing output is deleted before the run so the routine can create it
                    ' again under the same name.
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOut_ClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            '---------------------------------------------------

            '-------------Generalize tolerance-----------
            pGPparam = pArray.Element(2)
            pGPValue = pGPparam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' CDbl throws on text that is not a number; the Catch below reports it as a Generalize
            ' error.
            Dim pGeneralize_tolerance As System.Double = CDbl(pGPValue.GetAsText)

            Dim errMessage As String = "Check log file for details."
            Dim strFuncName As String = "GeneralizePolylines"
            ' Quotes keep each path as one argument in the command string even when it contains
            ' spaces.
            Dim strIN_fc As String = """" + UsedInGP.ET_GetDatasetPath(pIN_fc) + """"
            Dim strOut_fcPath As String = """" + pOut_ClassName + """"

            'Actually run the function
            Dim bRet As Boolean
            ' The command line reads like: GeneralizePolylines "in path" "out path" 2.5.
            bRet = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strFuncName & " " & strIN_fc & " " & strOut_fcPath & " " & pGeneralize_tolerance)
            If Not bRet Then message.AddError(2, "Error occured in " & strFuncName & errMessage)

        Catch ex As Exception
            message.AddError(2, "Generalize error: " & Err.Description)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs the standard validation first, then adds the output schema with ET_ID and rejects
    ''' negative tolerances.
    ''' </summary>
    Private Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pIN_fs As IFeatureClass = Nothing
        Dim SIdx As Integer
        Dim GPParam As IGPParameter
        Dim pDataType As IGPDataType
        Dim pMyDomain As IGPDomain
        Dim message As IGPMessage
        Dim inParamValue As IGPParameter
        Dim messages As IGPMessages = New GPMessagesClass

        Try
            '-------Default initial validation----------
            'If the internal array is nothing, initialize it and pass the parameterinfo to validate
            If pArray Is Nothing Then
                ' Execute stores its paramvalues in pArray, so after a run this keeps those
                ' values; before any run it starts from ParameterInfo.
                pArray = IGPFunction2_ParameterInfo
            End If

            'Get parameters info from GP dialog
            'First call Standard validate to update the parameters based on user input. Then, perform custom validation
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            ' Indices 0, 1 and 2 must stay in the order ParameterInfo adds them: input, output,
            ' tolerance.
            For SIdx = 0 To pArray.Count - 1
                'Obtain the IGPParameter, IGPDataType and IGPDomain for the corresponding index
                GPParam = pArray.Element(SIdx)

                pDataType = GPParam.DataType
                pMyDomain = GPParam.Domain

                'Create a parameter variable and unpack the values
                inParamValue = paramvalues.Element(SIdx)
                pGPValue = pGPUtilities.UnpackGPValue(inParamValue)
                '------------------------------------------------

                'Set handle/error message for the parameter, if the message is not generated by the default validate
                message = messages.GetMessage(SIdx)

                ' ------ check if empty
                If Not pGPValue.IsEmpty Then
                    ' The input is read only when it exists; its expanded name is not used further
                    ' here.
                    If SIdx = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pIN_Class As String
                            pIN_Class = pGPValue.GetAsText
                            If pIN_Class.Contains("%") Then pIN_Class = ET_Utils.ET_DecodeVars(pIN_Class)
                        End If
                    ElseIf SIdx = 1 Then

                        'Check the output datset
                        Dim pOUT_Class As String = pGPValue.GetAsText
                        ' Path variables marked with % are expanded first, because the workspace
                        ' type is detected from the path text.
                        If pOUT_Class.Contains("%") Then pOUT_Class = ET_Utils.ET_DecodeVars(pOUT_Class)

                        Dim tableWorkspaceType As String = UsedInGP.ET_DatasourceTypeDetail(pOUT_Class)
                        ' An empty type means the output kind is unknown; no schema is built and
                        ' no error is raised for it.
                        If tableWorkspaceType <> String.Empty Then
                            Dim inParamType As IGPParameter = paramvalues.Element(0)
                            Dim ipGPVal As IGPValue = pGPUtilities.UnpackGPValue(inParamType)
                            Dim pDEinFeatureClass As IDEFeatureClass
                            Dim pDEOutFeatureClass As IDEFeatureClass
                            Dim pDE_OUTTable As IDETable
                            Dim pDE_INTable As IDETable
                            pDE_INTable = pGPUtilities.DecodeDETable(ipGPVal) 'Try to read the parameter value as a table (includes fc)
                            ' Leaving the loop here also skips the tolerance check, so a negative
                            ' tolerance is not reported until the input decodes.
                            If pDE_INTable Is Nothing Then Exit For ' bomb out if the table invalid.  We checked for empty before, so the invalid table may not have been caught before.
                            'Try to get the shape type, assumes the table is a feature class, will error if the table is a non-spatial
                            pDEinFeatureClass = DirectCast(pDE_INTable, IDEFeatureClass)  'Set this fc

                            '---- Adding field for ET GeoWizards ID, so the records can be related to objectID
                            Dim pInFields As IFieldsEdit = pDE_INTable.Fields 'IDEFeatureClass
                            ' The fields are cloned so the repairs and the ET_ID field below
                            ' change only the output schema, never the input's field set.
                            Dim pF_InputPre = DirectCast(pInFields, IClone)
                            Dim pInFieldsPre As IFieldsEdit = pF_InputPre.Clone
                            Dim myRepairedFields As IFields = Nothing  'For repaired fields, in case they need fixing

                            ' Shapefile outputs get fields converted for DBF storage; personal and
                            ' file geodatabase outputs get a name check and geodatabase field
                            ' conversion.
                            If tableWorkspaceType = "Shapefile" Then
                                ' Do Shapefile stuff here
                                myRepairedFields = UsedInGP.ET_ConvertToDbfFields2(pInFieldsPre, Nothing)
                            ElseIf tableWorkspaceType = "PGDB" Or tableWorkspaceType = "FGDB" Then
                                ' Do PGDB stuff here

                                'Check if the output feature class already exists
                                Dim bOverwriteAllowed As Boolean = True
                                ' bOverwriteAllowed starts as True, so only an existing class that
                                ' leaves it False rejects the name.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pOUT_Class, bOverwriteAllowed) Then
                                    If Not bOverwriteAllowed Then
                                        ' The error replaces the message of the output parameter
                                        ' so it shows next to that field, and Exit For skips the
                                        ' tolerance check.
                                        messages.ReplaceError(SIdx, 2, GPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                myRepairedFields = UsedInGP.ET_ConvertToPGDBFields2(pInFieldsPre)

                            Else
                                messages.ReplaceError(SIdx, 2, GPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            'Create the new field set
                            If Not myRepairedFields Is Nothing Then
                                ' The converted field set is used only when a conversion returned
                                ' one; otherwise the plain clone is kept.
                                pInFieldsPre = DirectCast(myRepairedFields, IFieldsEdit)
                            End If

                            'Add an ET GeoWizards ID if it doesn't exist
                            Dim lID_Idx As Long
                            ' FindField returns -1 when the name is absent, so ET_ID is added at
                            ' most once, even when the input already has it.
                            lID_Idx = pInFieldsPre.FindField("ET_ID")
                            If (lID_Idx = -1) Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name_2 = "ET_ID"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pInFieldsPre.AddField(pField)
                            End If
                            'Done with adding ET_ID field ------

                            pF_InputPre = DirectCast(pGPValue, IClone)  'Get ClsObj of FC

                            ' The output value is cloned so its name and path are kept while its
                            ' shape type and fields are taken from the input.
                            Dim outputTable As IGPValue = pF_InputPre.Clone
                            pDEOutFeatureClass = DirectCast(outputTable, IDEFeatureClass)  'Set this GPValue as a IDEFeatureClass 
                            pDEOutFeatureClass.ShapeType = pDEinFeatureClass.ShapeType 'Set the shape type
                            pDE_OUTTable = DirectCast(pDEOutFeatureClass, IDETable) 'Set the table to the DEFeatureClass
                            pDE_OUTTable.Fields = pInFieldsPre 'Set the fields
                            outputTable = pDE_OUTTable 'Set the new output back to the var

                            ' This writes into inParamValue, which is paramvalues(1), so the
                            ' output parameter carries the new schema into later tools.
                            pGPUtilities.PackGPValue(outputTable, inParamValue) 'Pack the new GPValue (outputTable) in paramvalues(1)
                        End If  'Checking output dataset type and renaming fields

                        'Since the name validation is ok, we are ready for moving forward with this tool
                        '----------------------------------------------------------------------

                    ElseIf SIdx = 2 Then

                        'Check for illegal tolerance here:
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            ' Zero passes; only values below zero are rejected.
                            messages.ReplaceError(SIdx, 2, GPParam.DisplayName & ":  Negative values are not allowed!")
                        End If

                    End If
                End If
            Next
            IGPFunction2_Validate = messages
        Catch
            ' The messages from InternalValidate are kept and this error is added to them.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction2_Validate = messages
        End Try
    End Function
End Class
