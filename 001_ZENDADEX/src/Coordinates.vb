' Defines two geoprocessing tools that each take an input feature layer of polylines, polygons or
' multipoints and build a polygon feature class by sending one engine command, which differs per
' tool. ParameterInfo fixes the parameter order: the input is at index 0 and the output at index
' 1, and Validate and Execute both read parameters by those positions. While the user edits the
' tool, Validate works out the output schema: it clones the input's fields, converts them for the
' output workspace type, adds one extra field and packs a polygon DE feature class back into the
' output parameter. Execute resolves the input dataset path and the output name, applies the
' overwrite setting, then passes a quoted command line to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction
' and reports a False result as an error. Each instance keeps a GPUtilities object, the last
' unpacked value and a parameter array in fields that both methods reuse.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports Microsoft.Win32
Imports System.Windows.Forms


''' <summary>
''' Geoprocessing function whose engine command is FeaturesToCircles; its Validate adds a double
''' ET_Radius field to the output schema.
''' </summary>
Public Class LORBEVANFeaturesToCircles : Implements IGPFunction, IGPToolBackground

#Region "Initialize GP Tool"
    ''' <summary>
    ''' Helper for unpacking, packing, existence checks and deletion of GP values, created once per
    ''' tool instance and used by both Validate and Execute.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' Working value; each method assigns it before reading it, so no value from an earlier call is
    ''' used.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array. Validate fills it from ParameterInfo only while it is Nothing, and Execute
    ''' replaces it with the run's parameter values, so a Validate after Execute walks those values
    ''' instead of a freshly built definition.
    ''' </summary>
    Dim pArray As IArray
    '============================================================================================
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made, so the tool reports itself available in every case.
        Return True
    End Function
    ''' <summary>
    ''' The framework calls this as parameters change. The framework's own checks run first through
    ''' InternalValidate, and their message array is what comes back; this method only replaces the
    ''' entry for the output parameter and rewrites that parameter's value. Exceptions are turned
    ''' into an added error instead of being thrown to the caller.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
                                       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim msg As IGPMessage
        Dim msgs As IGPMessages = New GPMessages
        Dim param As IGPParameter
        Dim paramvar As IGPParameter
        Dim dt As String, dt1 As String, dtype As String
        Dim i As Integer
        Dim inFC As IFeatureClass = Nothing

        Try
            ' ParameterInfo builds a new array on every read, so the array is cached here instead
            ' of being rebuilt on each validation pass.
            If (pArray Is Nothing) Then pArray = Me.ParameterInfo
            ' InternalValidate returns one message per parameter, in the same order as pArray,
            ' which lets ReplaceError below address the output's message by index i.
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1
                param = pArray.Element(i)
                paramvar = paramvalues.Element(i)
                ' Unpacking turns a model variable into the value it holds, so the checks below
                ' see the actual dataset or path text.
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                msg = msgs.GetMessage(i)

                ' Empty parameters keep whatever message InternalValidate already produced.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            'test if contains % then special treatment
                            dt1 = pGPValue.GetAsText
                            'Expand the Environment variable if a string contains % char 
                            If dt1.Contains("%") Then
                                dt1 = ET_Utils.ET_DecodeVars(dt1)
                            End If
                        End If
                    ElseIf i = 1 Then
                        ' The output value's text is its path, and %-delimited tokens are expanded
                        ' before the workspace type is worked out from it.
                        dt = pGPValue.GetAsText
                        'Expand the Environment variable if a string contains % char 
                        If dt.Contains("%") Then
                            dt = ET_Utils.ET_DecodeVars(dt)
                        End If

                        ' An empty type string means the workspace type could not be determined,
                        ' and the schema step is then skipped, leaving the output parameter as the
                        ' user set it.
                        dtype = UsedInGP.ET_DatasourceTypeDetail(dt)
                        If dtype <> String.Empty Then
                            'now the last check if the datatype required by ArcGIS Framework is same as the one returned by ET_DatasourceType()
                            '1st need to retrieve previous set on output feature class; 2nd clone it
                            'get parameter 1 value,here assume 1st value is the one input fc. can actually get other type of data access
                            Dim paramvar1 As IGPParameter = paramvalues.Element(0)
                            Dim pval1 As IGPValue = pGPUtilities.UnpackGPValue(paramvar1)
                            Dim detbl As IDETable = pGPUtilities.DecodeDETable(pval1)
                            ' If the input cannot be read as a DE table, the loop ends here and
                            ' the internal messages stay unchanged; because i is already 1, no
                            ' later parameter is skipped.
                            If detbl Is Nothing Then Exit For 'Not DE data

                            'get output feature class's table
                            Dim devfcout As IDEFeatureClass = detbl
                            Dim pFields As IFieldsEdit
                            pFields = detbl.Fields
                            Dim pCloneFields As IClone
                            pCloneFields = pFields
                            Dim pFieldsToCheck As IFieldsEdit
                            ' The edits below work on a clone, so the input's own field set is
                            ' never changed.
                            pFieldsToCheck = pCloneFields.Clone
                            Dim pNewFields As IFields = Nothing

                            'OK, here we have cloned copy of fields
                            If dtype = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsToCheck, Nothing)
                            ElseIf (dtype = "PGDB") Or (dtype = "FGDB") Then
                                ' CBool(1) evaluates to True, so bServer starts as True before the
                                ' existence check.
                                Dim bServer As Boolean = CBool(1) 'localy assume we know it is local connection
                                ' When the target feature class already exists, the name is
                                ' refused only if bServer is False after this call.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(dt, bServer) Then
                                    If Not bServer Then
                                        ' ReplaceError overwrites the output's message from
                                        ' InternalValidate, so the user sees this text in its
                                        ' place.
                                        msgs.ReplaceError(i, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsToCheck)
                            Else
                                msgs.ReplaceError(i, 2, param.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' If a conversion returns Nothing, the cloned fields are kept as they
                            ' are.
                            If Not pNewFields Is Nothing Then pFieldsToCheck = pNewFields

                            ' FindField returns -1 when the name is absent. Adding the field only
                            ' in that case means an input that already has an ET_Radius field does
                            ' not get a second one.
                            Dim idx As Long = pFieldsToCheck.FindField("ET_Radius")
                            If idx = -1 Then ' Field "ET_Radius" doesn't exist, add it
                                Dim newId As IFieldEdit = New Field
                                newId.Name_2 = "ET_Radius"
                                newId.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsToCheck.AddField(newId)
                            End If

                            'Then create output FC and pack it to parameter
                            Dim pc As IClone
                            ' The output value is cloned because it still carries the path the
                            ' user entered; the clone keeps that path while its shape type and
                            ' fields are replaced.
                            pc = pGPValue
                            Dim pCopyOfInputValue As IGPValue
                            pCopyOfInputValue = pc.Clone
                            Dim pFcout As IDEFeatureClass = pCopyOfInputValue
                            ' The output is declared as polygon whatever the input geometry type;
                            ' the shape type is fixed here and not read from the input.
                            pFcout.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim pDEDataset As IDETable
                            pDEDataset = pFcout
                            pDEDataset.Fields = pFieldsToCheck
                            pCopyOfInputValue = pDEDataset

                            ' Packing writes the new schema back into the output parameter
                            ' variable, so anything that reads this parameter after validation
                            ' sees the polygon type and the adjusted fields.
                            pGPUtilities.PackGPValue(pCopyOfInputValue, paramvar)
                        End If
                    End If
                End If
            Next
            Validate = msgs
        Catch ex As Exception
            ' Err.Description holds the caught exception's text. The error is appended to
            ' whichever messages exist at that point, which can be the InternalValidate result.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Validate = msgs
        End Try

    End Function
    ''' <summary>
    ''' The getter asks ETCommon.ET_AllowBackground on every read, and values written through the
    ''' setter are discarded.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        ' Allow in-process or background tools
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Features To Bounding Circles"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name object is built by a shared helper from this tool's GP_NameEnum entry; the
            ' convex polygon tool passes its own entry.
            Return LORBEVANUtils.CreateFunctionNames(GP_NameEnum.LORBEVANFeaturesToBoundingCircles)
        End Get
    End Property
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' This is the topic id used within the help file that HelpFile returns.
            Return 1055
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file path is the application directory joined to a fixed file name.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANFeaturesToBoundingCircles.xml"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANFeaturesToCircles"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to build its default parameter dialog.
            Return Nothing
        End Get
    End Property
    '============================================================================================
    Public Overloads Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function
    '============================================================================================
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' The order of the Add calls below makes index 0 the input and index 1 the output, and
            ' Validate and Execute index these positions directly. On any exception this returns
            ' Nothing, and Validate then reports the resulting failure through its own catch.
            Try
#Region "Constructing Parameters"
                '=========================================================================
                'This is an input feature class (feature layer)
                Dim pFeatureLayerDomain As IGPFeatureClassDomain
                Dim pFeatureLayerParam As IGPParameterEdit
                Dim pParameterArray As IArray
                '-----------------------------------------------------------
                pParameterArray = New ESRI.ArcGIS.esriSystem.Array
                '-----------------------------------------------------------
                'Retrieve Input Feature class
                pFeatureLayerParam = New GPParameterClass
                pFeatureLayerDomain = New GPFeatureClassDomainClass
                ' The domain limits input to line, polygon and multipoint layers, so point layers
                ' are not offered.
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryMultipoint)
                '-----------------------------------------------------------
                pFeatureLayerParam.DataType = New GPFeatureLayerType
                pFeatureLayerParam.Domain = pFeatureLayerDomain
                pFeatureLayerParam.Value = New GPFeatureLayer
                pFeatureLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pFeatureLayerParam.DisplayName = "Input Dataset"
                pFeatureLayerParam.Name = "input_dataset"
                pFeatureLayerParam.Enabled = True
                pFeatureLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pFeatureLayerParam)
                '-----------------------------------------------------------
                'Specify output feature
                pFeatureLayerParam = New GPParameterClass
                '--------------------------------------------------------
                pFeatureLayerParam.DataType = New DEFeatureClassType
                ' A DE feature class value lets Validate later set the output's shape type and
                ' fields on a clone of it.
                pFeatureLayerParam.Value = New DEFeatureClass
                pFeatureLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pFeatureLayerParam.DisplayName = "Output Feature Class"
                pFeatureLayerParam.Name = "out_feature_class"
                pFeatureLayerParam.Enabled = True
                pFeatureLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pFeatureLayerParam)
                '=========================================================================
#End Region
                ParameterInfo = pParameterArray
            Catch ex As Exception
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
#End Region
    '============================================================================================
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' DecodeFeatureLayer fills this below, and the dataset path sent to the engine is read
        ' from it.
        Dim inFC As IFeatureClass = Nothing
        Try
            'Initialize
            pArray = paramvalues

            ' Index 0 is the input layer, following the layout in ParameterInfo.
            Dim param As IGPParameter = pArray.Element(0)
            pGPValue = param.Value

            ' Model variables are unpacked so DecodeFeatureLayer receives the layer or dataset
            ' value itself.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            pGPUtilities.DecodeFeatureLayer(pGPValue, inFC, Nothing)

            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The output path text is used as given; unlike in Validate, no %-token expansion is
            ' applied before it goes into the command.
            Dim outFC As String = pGPValue.GetAsText
            ' The environment manager is read as geoprocessor settings to reach the user's
            ' overwrite option.
            Dim pSetting As IGeoProcessorSettings = envMgr
            ' An existing output is deleted with a warning when overwriting is allowed; otherwise
            ' the tool stops with an error before anything is sent to the engine.
            If pGPUtilities.Exists(pGPValue) Then
                If pSetting.OverwriteOutput Then
                    message.AddWarning(outFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            Dim bSuccess As Boolean
            Dim msgOnErr As String = "Check log file for details."
            Dim cmd As String
            Dim cmdFirst As String = "FeaturesToCircles"
            ' Both paths are wrapped in double quotes so a path with spaces stays one argument.
            ' For example, input C:\data\my roads.shp and output C:\out\c.shp give:
            ' FeaturesToCircles "C:\data\my roads.shp" "C:\out\c.shp".
            Dim cmdSecond As String = """" & UsedInGP.ET_GetDatasetPath(inFC) & """"
            Dim cmdThird As String = """" & outFC & """"
            cmd = cmdFirst & " " & cmdSecond & " " & cmdThird
            ' The engine call returns only success or failure, and its details stay in the
            ' engine's log, which is why the error text points there.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmd)
            If Not bSuccess Then message.AddError(2, "Error occured in " & cmdFirst & msgOnErr)
        Catch ex As Exception
            ' Exceptions from decoding, deletion or the engine call become one error message
            ' instead of ending the tool with an unhandled failure.
            message.AddError(2, "Features To Bounding Circles error: " & Err.Description)
        End Try
    End Sub
End Class


''' <summary>
''' Same flow as LORBEVANFeaturesToCircles, except that the output gets an integer Id field and the
''' engine command is FeaturesToConvexPolygons.
''' </summary>
Public Class LORBEVANFeaturesToConvexPolygons : Implements IGPFunction, IGPToolBackground

#Region "Initialize GP Tool"
    ''' <summary>
    ''' This helper is not shared with the circles tool; each instance creates its own.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' The parameter array follows the same rule: it is filled lazily by Validate and replaced by
    ''' Execute.
    ''' </summary>
    Dim pArray As IArray
    '============================================================================================
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' This returns the InternalValidate messages, with only the output parameter's entry replaced
    ''' on failure and its value rewritten on success.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
                                       Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim msg As IGPMessage
        Dim msgs As IGPMessages = New GPMessages
        Dim param As IGPParameter
        Dim paramvar As IGPParameter
        Dim dt As String, dt1 As String, dtype As String
        Dim i As Integer
        Dim inFC As IFeatureClass = Nothing

        Try
            ' The array is cached because ParameterInfo builds a new one on every read.
            If (pArray Is Nothing) Then pArray = Me.ParameterInfo
            ' Messages come back one per parameter in pArray order, which the ReplaceError calls
            ' below rely on.
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1
                param = pArray.Element(i)
                paramvar = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                msg = msgs.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            'test if contains % then special treatment
                            dt1 = pGPValue.GetAsText
                            'Expand the Environment variable if a string contains % char 
                            If dt1.Contains("%") Then
                                dt1 = ET_Utils.ET_DecodeVars(dt1)
                            End If
                        End If
                    ElseIf i = 1 Then
                        dt = pGPValue.GetAsText
                        'Expand the Environment variable if a string contains % char 
                        If dt.Contains("%") Then
                            dt = ET_Utils.ET_DecodeVars(dt)
                        End If

                        ' An empty type string skips the schema step, leaving the output parameter
                        ' unchanged.
                        dtype = UsedInGP.ET_DatasourceTypeDetail(dt)
                        If dtype <> String.Empty Then
                            'now the last check if the datatype required by ArcGIS Framework is same as the one returned by ET_DatasourceType()
                            '1st need to retrieve previous set on output feature class; 2nd clone it
                            'get parameter 1 value,here assume 1st value is the one input fc. can actually get other type of data access
                            Dim paramvar1 As IGPParameter = paramvalues.Element(0)
                            Dim pval1 As IGPValue = pGPUtilities.UnpackGPValue(paramvar1)
                            Dim detbl As IDETable = pGPUtilities.DecodeDETable(pval1)
                            ' This stops the loop with the messages untouched when the input is
                            ' not DE data; at i = 1 no parameter is left unchecked.
                            If detbl Is Nothing Then Exit For 'Not DE data

                            'get output feature class's table
                            Dim devfcout As IDEFeatureClass = detbl
                            Dim pFields As IFieldsEdit
                            pFields = detbl.Fields
                            Dim pCloneFields As IClone
                            pCloneFields = pFields
                            Dim pFieldsToCheck As IFieldsEdit
                            ' Cloning keeps the input's field set unchanged by the conversion and
                            ' the Id addition.
                            pFieldsToCheck = pCloneFields.Clone
                            Dim pNewFields As IFields = Nothing

                            'OK, here we have cloned copy of fields
                            If dtype = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsToCheck, Nothing)
                            ElseIf (dtype = "PGDB") Or (dtype = "FGDB") Then
                                ' CBool(1) is True, so bServer starts True before the existence
                                ' check below.
                                Dim bServer As Boolean = CBool(1) 'localy assume we know it is local connection
                                ' An existing target name is refused only if bServer is False
                                ' after this call.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(dt, bServer) Then
                                    If Not bServer Then
                                        msgs.ReplaceError(i, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsToCheck)
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB replaces
                                ' the output's message with this error.
                                msgs.ReplaceError(i, 2, param.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            If Not pNewFields Is Nothing Then pFieldsToCheck = pNewFields

                            ' FindField returns -1 for a missing name, so Id is added only when
                            ' the converted fields lack it. For example, a shapefile input that
                            ' already has an Id column keeps that single column.
                            Dim idx As Long = pFieldsToCheck.FindField("Id")
                            If idx = -1 Then ' Field "Id" doesn't exists, add it
                                Dim newId As IFieldEdit = New Field
                                newId.Name_2 = "Id"
                                ' The added Id field is an integer field, unlike the double radius
                                ' field of the circles tool.
                                newId.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFieldsToCheck.AddField(newId)
                            End If
                            'Then create output FC and pack it to parameter
                            Dim pc As IClone
                            pc = pGPValue
                            Dim pCopyOfInputValue As IGPValue
                            ' The clone keeps the output path the user entered while the shape
                            ' type and fields below are replaced.
                            pCopyOfInputValue = pc.Clone
                            Dim pFcout As IDEFeatureClass = pCopyOfInputValue
                            ' The output is always declared as polygon, whatever the input
                            ' geometry type.
                            pFcout.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim pDEDataset As IDETable
                            pDEDataset = pFcout
                            pDEDataset.Fields = pFieldsToCheck
                            pCopyOfInputValue = pDEDataset

                            ' The adjusted polygon schema is written back into the output
                            ' parameter variable.
                            pGPUtilities.PackGPValue(pCopyOfInputValue, paramvar)
                        End If
                    End If
                End If
            Next
            Validate = msgs
        Catch ex As Exception
            ' The exception text from Err.Description is appended to the messages gathered so far.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Validate = msgs
        End Try

    End Function
    ''' <summary>
    ''' The getter defers to ETCommon.ET_AllowBackground, and assignments through the setter have no
    ''' effect.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        ' Allow in-process or background tools
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Features To Convex Polygons"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(GP_NameEnum.LORBEVANFeaturesToConvexPolygons)
        End Get
    End Property
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' This is the topic id within the help file that HelpFile returns.
            Return 1056
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANFeaturesToConvexPolygons.xml"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANFeaturesToConvexPolygons"
        End Get
    End Property
    ''' <summary>
    ''' Nothing lets the framework use its default dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    '============================================================================================
    Public Overloads Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function
    '============================================================================================
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array is built per read, with the input at index 0 and the output at index 1.
            ' Any exception yields Nothing.
            Try
#Region "Constructing Parameters"
                '=========================================================================
                'This is an input feature class (feature layer)
                Dim pFeatureLayerDomain As IGPFeatureClassDomain
                Dim pFeatureLayerParam As IGPParameterEdit
                Dim pParameterArray As IArray
                '-----------------------------------------------------------
                pParameterArray = New ESRI.ArcGIS.esriSystem.Array
                '-----------------------------------------------------------
                'Retrieve Input Feature class
                pFeatureLayerParam = New GPParameterClass
                pFeatureLayerDomain = New GPFeatureClassDomainClass
                ' Only line, polygon and multipoint inputs are accepted; point layers are
                ' excluded.
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryMultipoint)
                '-----------------------------------------------------------
                pFeatureLayerParam.DataType = New GPFeatureLayerType
                pFeatureLayerParam.Domain = pFeatureLayerDomain
                pFeatureLayerParam.Value = New GPFeatureLayer
                pFeatureLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pFeatureLayerParam.DisplayName = "Input Dataset"
                pFeatureLayerParam.Name = "input_dataset"
                pFeatureLayerParam.Enabled = True
                pFeatureLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pFeatureLayerParam)
                '-----------------------------------------------------------
                'Specify output feature
                pFeatureLayerParam = New GPParameterClass
                '--------------------------------------------------------
                pFeatureLayerParam.DataType = New DEFeatureClassType
                ' The DE feature class value is what Validate clones to give the output its
                ' polygon type and fields.
                pFeatureLayerParam.Value = New DEFeatureClass
                pFeatureLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pFeatureLayerParam.DisplayName = "Output Feature Class"
                pFeatureLayerParam.Name = "out_feature_class"
                pFeatureLayerParam.Enabled = True
                pFeatureLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pFeatureLayerParam)
                '=========================================================================
#End Region
                ParameterInfo = pParameterArray
            Catch ex As Exception
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
#End Region

    '============================================================================================
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' DecodeFeatureLayer fills this, and its dataset path becomes the second command argument.
        Dim inFC As IFeatureClass = Nothing
        Try
            'Initialize
            pArray = paramvalues

            Dim param As IGPParameter = pArray.Element(0)
            pGPValue = param.Value

            ' Model variables are unpacked before decoding so the actual layer value is used.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            pGPUtilities.DecodeFeatureLayer(pGPValue, inFC, Nothing)

            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim outFC As String = pGPValue.GetAsText
            Dim pSetting As IGeoProcessorSettings = envMgr
            ' When the output exists, it is deleted if overwrite is enabled; otherwise the tool
            ' returns with an error and the engine is never called.
            If pGPUtilities.Exists(pGPValue) Then
                If pSetting.OverwriteOutput Then
                    message.AddWarning(outFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            Dim bSuccess As Boolean
            Dim msgOnErr As String = "Check log file for details."
            Dim cmd As String
            Dim cmdFirst As String = "FeaturesToConvexPolygons"
            ' Quoting keeps paths with spaces as single arguments. For example, C:\data\a b.shp
            ' and C:\out\h.shp give: FeaturesToConvexPolygons "C:\data\a b.shp" "C:\out\h.shp".
            Dim cmdSecond As String = """" & UsedInGP.ET_GetDatasetPath(inFC) & """"
            Dim cmdThird As String = """" & outFC & """"
            cmd = cmdFirst & " " & cmdSecond & " " & cmdThird
            ' The runner reports only a Boolean result, and a False result becomes one error that
            ' points to the log.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(cmd)
            If Not bSuccess Then message.AddError(2, "Error occured in " & cmdFirst & msgOnErr)
        Catch ex As Exception
            ' Any exception during decoding, deletion or the run is reported as a single error
            ' message.
            message.AddError(2, "Features To Convex Polygons error: " & Err.Description)
        End Try
    End Sub
End Class
