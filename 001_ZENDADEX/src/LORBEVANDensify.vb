' Defines an ArcGIS geoprocessing tool that densifies polyline features by building a
' "DensifyPolylines" command line and running it externally. ParameterInfo declares three
' parameters in a fixed order: input polyline layer, output feature class and maximum segment
' length. Validate and Execute both read the parameters by those positions 0, 1 and 2, so the
' order must stay in step across all three members. Validate checks the values and writes a
' prepared schema into the output parameter. Execute resolves the same values, handles an existing
' output according to the overwrite setting, and reports failure through the message list.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANDensify
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch slot shared by Validate and Execute, reassigned to whichever parameter value is
    ''' currently being read.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions after Validate's first call, but Execute overwrites it with
    ''' the runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The setter discards its value, so background capability always comes from
    ''' ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property
#Region "IGPFunction Interface Implementation"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Densify"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return DirectCast(LORBEVANUtils.CreateFunctionNames(12), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1042
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Resolved relative to the folder of the running assembly, so the help file must sit
            ' beside the deployed binary.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANDensify.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANDensify"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get

    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        Return Nothing

    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any exception while building the definitions makes this return Nothing, leaving the
            ' tool with no parameters.
            Try
                Dim [paramArray] As IArray = New ArrayClass()

                Dim parameter As IGPParameterEdit = New GPParameterClass()

                ' The domain limits the input layer to polyline feature classes, which matches the
                ' polyline shape Validate assigns to the output.
                Dim dataTypeFC As IGPFeatureClassDomain = New GPFeatureClassDomainClass()
                dataTypeFC.AddType(esriGeometryType.esriGeometryPolyline)


                parameter.DataType = New GPFeatureLayerTypeClass()
                parameter.Domain = dataTypeFC
                parameter.Value = New GPFeatureLayerClass()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                [paramArray].Add(parameter)


                ' Output parameter; Validate later replaces its value with a clone carrying
                ' converted fields and the polyline shape type.
                parameter = New GPParameterClass()
                parameter.DataType = New DEFeatureClassTypeClass
                parameter.Value = New DEFeatureClassClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                ' Maximum segment length; Validate rejects negative values, while zero passes.
                parameter = New GPParameterClass()
                parameter.DataType = New GPDoubleTypeClass()
                parameter.Value = New GPDoubleClass()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Max segment length"
                parameter.Enabled = True
                parameter.Name = "max_segment_length"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                Return [paramArray]
            Catch
                Return Nothing
            End Try

        End Get

    End Property
    ''' <summary>
    ''' Runs the standard internal validation first, then adds per-parameter checks, replacing the
    ''' message at the parameter's own index so errors appear against the right field.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim iMsg As Integer
        Dim mGPMessage As IGPMessage
        Dim gpMessages As IGPMessages = New GPMessagesClass
        Try
            ' Definitions are built lazily on first use and reused by later calls.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            gpMessages = pGPUtilities.InternalValidate(pArray, _
                                                       paramvalues, _
                                                       updateValues, _
                                                       True, _
                                                       envMgr)

            ' Pairs each definition with the runtime value at the same index; this relies on
            ' paramvalues having the same count and order as pArray.
            For iMsg = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(iMsg)
                Dim autoUpdateParam As IGPParameter = paramvalues.Element(iMsg)


                pGPValue = pGPUtilities.UnpackGPValue(autoUpdateParam)
                mGPMessage = gpMessages.GetMessage(iMsg)

                If Not pGPValue.IsEmpty Then
                    If iMsg = 0 Then

                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pName As String = pGPValue.GetAsText()

                            If pName.Contains("%") Then
                                pName = ET_DecodeVars(pName)
                            End If

                        End If
                    ElseIf iMsg = 1 Then

                        ' Environment-style % variables are expanded before the path's workspace
                        ' type is inspected.
                        Dim pName As String = pGPValue.GetAsText()
                        If pName.Contains("%") Then
                            pName = ET_DecodeVars(pName)
                        End If

                        ' An empty result means the type was not recognised, and the output schema
                        ' is then left untouched.
                        Dim pType = ET_DatasourceTypeDetail(pName)
                        If pType <> String.Empty Then
                            Dim pParam = paramvalues.Element(0)
                            Dim pValue = pGPUtilities.UnpackGPValue(pParam)
                            ' The output schema is derived from the input parameter; if that
                            ' cannot be decoded, Exit Try leaves the whole loop and skips the
                            ' remaining checks, including the segment-length check.
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pValue)
                            If pDETable Is Nothing Then
                                Exit Try
                            End If

                            Dim pDEFC As IDEFeatureClass = pDETable
                            Dim pGPFields As IFieldsEdit = pDETable.Fields
                            ' The fields are cloned so that converting them and adding ET_ID never
                            ' alters the input dataset's definition.
                            Dim pClone As IClone = pGPFields
                            Dim pCloneFields As IFieldsEdit = pClone.Clone()

                            Dim pFields As IFields = Nothing

                            ' Fields are converted to suit the target workspace: one conversion
                            ' for "Shapefile", another for "PGDB" or "FGDB", and an error for
                            ' anything else.
                            If pType = "Shapefile" Then
                                pFields = ET_ConvertToDbfFields2(pCloneFields, Nothing)
                            ElseIf pType = "PGDB" Or pType = "FGDB" Then
                                Dim pFlag As Boolean = True
                                ' ET_DoesPGDBFeatureClassExist sets pFlag by reference; when it
                                ' reports a match and pFlag returns False, the name is rejected
                                ' and validation stops.
                                If ET_DoesPGDBFeatureClassExist(pName, pFlag) Then
                                    If pFlag = False Then
                                        gpMessages.ReplaceError(iMsg, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If
                                pFields = ET_ConvertToPGDBFields2(pCloneFields)
                            Else
                                ' Any other recognised type is refused, and Exit Try skips the
                                ' rest of the parameters.
                                gpMessages.ReplaceError(iMsg, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit Try
                            End If

                            ' If a conversion returns Nothing, the unconverted clone is kept.
                            If Not pFields Is Nothing Then
                                pCloneFields = pFields
                            End If

                            ' An integer ET_ID field is added only when it is absent, so running
                            ' validation repeatedly does not duplicate it.
                            Dim ET_IDFldIndx As Long = pCloneFields.FindField("ET_ID")

                            If ET_IDFldIndx = -1 Then
                                Dim pFieldEdit As IFieldEdit = New Field

                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pCloneFields.AddField(pFieldEdit)
                            End If

                            ' The output value is cloned, given the polyline shape type and the
                            ' prepared fields, and packed back into the parameter, so the output's
                            ' schema is known before the tool runs.
                            pClone = pGPValue
                            Dim pNewGPvalue As IGPValue = pClone.Clone()
                            Dim pFeatureClass As IDEFeatureClass = pNewGPvalue
                            pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline

                            Dim pNewDETable As IDETable = pFeatureClass
                            pNewDETable.Fields = pCloneFields

                            pNewGPvalue = pNewDETable
                            pGPUtilities.PackGPValue(pNewGPvalue, autoUpdateParam)
                        End If
                    ElseIf iMsg = 2 Then
                        ' The text is coerced to a number for the comparison; for example "-5"
                        ' raises the error and "0" passes, while non-numeric text throws and is
                        ' reported by the Catch below.
                        If pGPValue.GetAsText() < 0 Then
                            gpMessages.ReplaceError(iMsg, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next
        Catch
            ' Validation never throws; any exception becomes one general error carrying the
            ' exception description.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return gpMessages
    End Function


    ''' <summary>
    ''' Reads the parameters in definition order, deletes or refuses an existing output, then runs
    ''' the external densify command and turns a False result into an error.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pFClass As IFeatureClass = Nothing

        Try
            pArray = paramvalues

            Dim param As IGPParameter = pArray.Element(0)
            pGPValue = param.Value

            ' Values bound to model variables are unwrapped so the underlying dataset or number is
            ' read.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pFClass (and a query filter) by reference from the input layer; the feature
            ' class supplies the source path for the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQueryFilter)

            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pOutFC As String = pGPValue.GetAsText()


            Dim pGPenvMgr As IGeoProcessorSettings
            pGPenvMgr = envMgr

            ' An existing output is deleted only when the geoprocessing overwrite option is set;
            ' otherwise the tool stops before running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPenvMgr.OverwriteOutput Then
                    message.AddWarning(pOutFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            param = pArray.Element(2)
            pGPValue = param.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The parameter text is implicitly converted to Double, and a value that cannot be
            ' converted throws into the Catch below.
            Dim densifyDistance As Double = pGPValue.GetAsText()

            Dim CmdLineText As String
            Dim sTool As String = "Check log file for details."

            Dim pTool = "DensifyPolylines"
            ' Source and target paths are wrapped in double quotes so that paths containing spaces
            ' stay single arguments.
            Dim sSource = """" & ET_GetDatasetPath(pFClass) & """"
            Dim sTarget = """" & pOutFC & """"

            ' With a source "a", a target "b" and a distance of 10, the line becomes
            ' DensifyPolylines "a" "b" 10.
            CmdLineText = pTool & " " & sSource & " " & sTarget & " " & CStr(densifyDistance)

            ' Success is judged only by the Boolean that LORBEVAN_RunFunction returns; a False
            ' result adds an error pointing to the log.
            Dim cmdOK As Boolean = LORBEVAN_RunFunction(CmdLineText)

            If Not cmdOK Then
                message.AddError(2, "Error occured in " & pTool & sTool)
            End If

        Catch
            ' Any exception during execution is reported as a single error carrying the exception
            ' description and is not rethrown.
            message.AddError(2, "Random Points On Polygons error: " & Err.Description)
        End Try

    End Sub

#End Region

End Class
