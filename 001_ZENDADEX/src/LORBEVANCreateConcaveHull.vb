' A geoprocessing tool that checks an input feature layer, an output feature class path and a
' non-negative distance, then passes them on the command line of an external function named
' CreateConcaveHull. ParameterInfo fixes the parameter order: 0 is the input, 1 the output and 2
' the distance. Validate and Execute both read values by those positions. Validate also rewrites
' the output parameter's schema as polygons that carry the input's fields plus ET_ID. Execute
' applies the overwrite setting to an existing output, builds the command string and reports
' failure through the message list.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANCreateConcaveHull
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch slot that Validate and Execute both reuse for the parameter value just unpacked; it
    ''' carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, and Execute overwrites it
    ''' with the runtime values, so a Validate call made after Execute loops over whatever Execute
    ''' stored here.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance serves every unpack, pack, decode, exists and delete call in this
    ''' class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' The setter does nothing, so assignments are ignored and the getter asks
    ''' ETCommon.ET_AllowBackground each time it is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Concave Hull"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim fnNumber As Integer = 108
            Return DirectCast(LORBEVANUtils.CreateFunctionNames(fnNumber), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1021
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved against the application's own directory, so it has to be
            ' deployed next to the assembly.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCreateConcaveHull.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANCreateConcaveHull"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the framework use its default tool dialog.
            Return Nothing
        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new parameter array is built on every read, and any exception returns Nothing;
            ' Validate would then throw on pArray and report the problem through its Catch.
            Try
                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                'Geodatabase domain
                Dim pGPFClassDomain As IGPFeatureClassDomain
                'Generic variable for the parameter objects
                Dim pParamMap As IGPParameterEdit = New GPParameterClass

                ' The domain limits the input layer to these four geometry types, and the
                ' framework's validation rejects any other type.
                pGPFClassDomain = New GPFeatureClassDomainClass
                pGPFClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pGPFClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pGPFClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pGPFClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)

                'Create input feature dataset
                pParamMap.DataType = New GPFeatureLayerTypeClass
                pParamMap.Domain = CType(pGPFClassDomain, IGPDomain)
                pParamMap.Value = New GPFeatureLayerClass
                pParamMap.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamMap.DisplayName = "Input Dataset"
                pParamMap.Name = "input_dataset"
                pParamMap.Enabled = True
                pParamMap.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Adding the input first makes it index 0, the position Validate and Execute read
                ' it from.
                pParamArray.Add(pParamMap)

                'Create output feature class
                pParamMap = New GPParameterClass
                ' The output starts as an empty feature class description; Validate later replaces
                ' its shape type and fields.
                pParamMap.DataType = New DEFeatureClassTypeClass()
                pParamMap.Value = New DEFeatureClassClass
                pParamMap.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamMap.DisplayName = "Output Feature Class"
                pParamMap.Enabled = True
                pParamMap.Name = "out_feature_class"
                pParamMap.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The output becomes index 1.
                pParamArray.Add(pParamMap)

                'Create distance threshold
                pParamMap = New GPParameterClass
                ' No domain is set on the distance, so the check for negative values lives in
                ' Validate.
                pParamMap.DataType = New GPDoubleTypeClass
                pParamMap.Value = New GPDoubleClass
                pParamMap.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamMap.DisplayName = "Distance Threshold"
                pParamMap.Enabled = True
                pParamMap.Name = "distance_threshold"
                pParamMap.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The distance becomes index 2.
                pParamArray.Add(pParamMap)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Try
            If pArray Is Nothing Then pArray = ParameterInfo
            ' The framework's standard checks run first and leave one message per parameter, and
            ' the loop below overrides individual messages with ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pGPParam As IGPParameter
            Dim pParamValue As IGPParameter
            Dim intBandCounter As Integer, pMessage As IGPMessage
            For intBandCounter = 0 To pArray.Count - 1
                pGPParam = pArray.Element(intBandCounter)
                ' Indexes paramvalues in step with pArray, so the two arrays must list the
                ' parameters in the same order.
                pParamValue = paramvalues.Element(intBandCounter)
                pGPValue = pGPUtilities.UnpackGPValue(pParamValue)
                pMessage = pMessages.GetMessage(intBandCounter)
                ' An empty value is skipped and keeps whatever message InternalValidate produced.
                If pGPValue.IsEmpty = False Then
                    If intBandCounter = 0 Then
                        'Check for variables
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim strInputFeatureClass As String = pGPValue.GetAsText()
                            If strInputFeatureClass.Contains("%") Then
                                strInputFeatureClass = ET_Utils.ET_DecodeVars(strInputFeatureClass)
                            End If
                        End If
                    ElseIf intBandCounter = 1 Then
                        ' Variables marked with % are expanded before the path is classified, so
                        ' the workspace type is judged on the real location.
                        Dim strOutputFeatureClass As String = pGPValue.GetAsText()
                        If strOutputFeatureClass.Contains("%") Then
                            strOutputFeatureClass = ET_Utils.ET_DecodeVars(strOutputFeatureClass)
                        End If

                        ' The output schema is only derived when the path resolves to a non-empty
                        ' workspace type.
                        Dim strOutputType As String = UsedInGP.ET_DatasourceTypeDetail(strOutputFeatureClass)
                        If strOutputType <> String.Empty Then
                            Dim pInputParam As IGPParameter
                            Dim pGeneratedValue As IGPValue
                            pInputParam = paramvalues.Element(0)
                            pGeneratedValue = pGPUtilities.UnpackGPValue(pInputParam)
                            Dim pDEInputTable As IDETable = pGPUtilities.DecodeDETable(pGeneratedValue)
                            ' Exit Try leaves the whole loop, so when the input cannot be decoded
                            ' as a table the distance parameter is not checked in this pass
                            ' either.
                            If pDEInputTable Is Nothing Then Exit Try
                            Dim pInputFeatClass As IDEFeatureClass = DirectCast(pDEInputTable, IDEFeatureClass)

                            Dim pInputFields As IFieldsEdit = pDEInputTable.Fields
                            Dim pCloneObj As IClone = CType(pInputFields, IClone)
                            ' Working on a clone keeps the edits below, such as adding ET_ID, from
                            ' changing the input layer's own field set.
                            Dim pFieldsEdit As IFieldsEdit = CType(pCloneObj.Clone, IFieldsEdit)

                            Dim pNewFields As IFields = Nothing
                            ' Shapefile outputs get dbf-compatible fields; personal and file
                            ' geodatabase outputs first have their name checked through the ByRef
                            ' flag.
                            If strOutputType = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFieldsEdit, IFields), Nothing)
                            ElseIf strOutputType = "PGDB" Or strOutputType = "FGDB" Then
                                Dim bDEExist As Boolean = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(strOutputFeatureClass, bDEExist) Then
                                    ' An error is raised only when the existence call returns True
                                    ' and sets bDEExist to False; the name is then rejected and
                                    ' the loop stops.
                                    If bDEExist = False Then
                                        pMessages.ReplaceError(intBandCounter, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFieldsEdit, IFields))
                            Else
                                ' Any other recognised type gets an error, and the loop stops
                                ' without touching the output schema.
                                pMessages.ReplaceError(intBandCounter, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit Try
                            End If
                            ' When conversion returns Nothing, the cloned input fields are used
                            ' unchanged.
                            If Not pNewFields Is Nothing Then
                                pFieldsEdit = DirectCast(pNewFields, IFieldsEdit)
                            End If
                            'Check for ET_ID field
                            Dim intIdx As Long = pFieldsEdit.FindField("ET_ID")
                            ' FindField returns -1 when the name is absent, so ET_ID is added as
                            ' an integer field only once.
                            If intIdx = -1 Then
                                Dim pField As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pField)
                            End If


                            ' The output's own value is cloned and its shape type forced to
                            ' polygon whatever the input geometry was. For example, a point layer
                            ' input produces an output described as polygons with the point
                            ' layer's fields plus ET_ID. The result is packed back into the
                            ' parameter so later tools in a model see that schema.
                            pCloneObj = CType(pGPValue, IClone)
                            Dim pEnumValue As IGPValue = CType(pCloneObj.Clone, IGPValue)
                            pInputFeatClass = DirectCast(pEnumValue, IDEFeatureClass)
                            pInputFeatClass.ShapeType = esriGeometryType.esriGeometryPolygon
                            pDEInputTable = DirectCast(pInputFeatClass, IDETable)
                            pDEInputTable.Fields = pFieldsEdit
                            pEnumValue = DirectCast(pDEInputTable, IGPValue)

                            pGPUtilities.PackGPValue(pEnumValue, pParamValue)
                        End If

                    ElseIf intBandCounter = 2 Then
                        ' CDbl parses the text, and zero passes. Text that is not a number throws,
                        ' which ends the loop in the Catch below.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(intBandCounter, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next
        Catch
            ' Any exception stops the remaining checks and is added as one error tagged with
            ' Validate.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return pMessages
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Try
            ' From here on pArray holds the runtime values, not the definitions from
            ' ParameterInfo.
            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            Dim pQueryFilter As IQueryFilter
            ' Model variables are unpacked before decoding so DecodeFeatureLayer receives the
            ' underlying layer value.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pQueryFilter = Nothing
            ' DecodeFeatureLayer fills pInputFeatureClass through its ByRef argument;
            ' ET_GetDatasetPath later reads the dataset path from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, pQueryFilter)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strOutputFC As String = pGPValue.GetAsText

            Dim pGPEnvMgr As IGeoProcessorSettings = DirectCast(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning only when overwrite is enabled;
            ' otherwise an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvMgr.OverwriteOutput = True Then
                    message.AddWarning(strOutputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Try
                End If
            End If

            'check 3rd parameter
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pDistance As Double = CDbl(pGPValue.GetAsText)

            'get function parameter
            Dim strDetails As String = "Check log file for details."
            Dim strFNName As String = "CreateConcaveHull"
            ' Quoting both paths keeps paths with spaces as single arguments. With a distance of
            ' 25, the command is the function name, the quoted input path, the quoted output path
            ' and 25, separated by single spaces.
            Dim strInputFeatureClass As String = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"
            Dim strOutputFeatureclass As String = """" & strOutputFC & """"
            Dim strPythonCode As String = strFNName & " " & strInputFeatureClass & " " & strOutputFeatureclass & " " & CStr(pDistance)

            ' A False result from LORBEVAN_RunFunction is reported as a failure.
            Dim bIsError As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strPythonCode)
            If Not bIsError Then
                message.AddError(2, "Error occured in " & strFNName & strDetails)
            End If
        Catch
            ' Exceptions are reported as a tool error instead of escaping Execute.
            message.AddError(2, "Create Concave Hull error: " & Err.Description)
        End Try
    End Sub

End Class
