' Defines a geoprocessing tool that takes a polyline feature layer, an output feature class path
' and a station distance, and passes the real work to an external runner. ParameterInfo fixes the
' order of the three parameters, and both Validate and Execute read paramvalues by those
' positions. Validate runs the framework's own checks first. For the output parameter it then
' builds a point feature class description: the input's fields are converted for the target data
' source and ET_ID, ET_X, ET_Y and ET_Station are added. Execute decodes the values, handles an
' existing output according to the overwrite setting, and sends one argument string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANStationPoints
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground


    ''' <summary>
    ''' Holds the value last unpacked by Validate or Execute; both overwrite it for each parameter,
    ''' so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions. Validate fills this lazily from ParameterInfo, and Execute replaces
    ''' it with the runtime paramvalues, so a later Validate call compares against whatever was
    ''' stored last.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
    Public Sub New()
        ' One GPUtilities instance serves every unpack, decode, exists, delete and pack call made
        ' by this tool.
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    End Sub

    ''' <summary>
    ''' Reports the shared ETCommon.ET_AllowBackground flag; the setter discards the value assigned,
    ''' so the framework cannot change it.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Private ReadOnly Property _
        IGPFunction_DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Station Points"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim typeID As Integer
            typeID = 57
            Dim pName As IName
            ' The function name object comes from the shared LORBEVANUtils.CreateFunctionNames
            ' helper, keyed by this tool's type ID.
            pName = LORBEVANUtils.CreateFunctionNames(typeID)
            Return pName
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1129
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Dim appPath As String
            appPath = My.Application.Info.DirectoryPath
            ' The help file is looked up in the directory of the running application assembly, not
            ' in the working directory.
            Return appPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANStationPoints.xml"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANStationPoints"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_DialogCLSID As UID _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function _
        IGPFunction_GetRenderer(ByVal pParam As _
                                ESRI.ArcGIS.Geoprocessing.IGPParameter) _
        As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function _
        IGPFunction_IsLicensed() As Boolean _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports licensed, so the framework never blocks the tool on licensing.
        Return True
    End Function

    Private ReadOnly Property _
        IGPFunction_ParameterInfo As IArray _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' The order of the Add calls below sets the indices 0 (input), 1 (output) and 2
            ' (distance) that Validate and Execute hard-code. Any failure while building the
            ' definitions returns Nothing instead of a partial array.
            Try
                Dim parameterInfo As IArray
                parameterInfo = New ESRI.ArcGIS.esriSystem.Array
                Dim fcDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain
                Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                fcDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' The domain only accepts polyline feature classes, so point or polygon layers are
                ' rejected by the framework's validation before this tool's own checks run.
                fcDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                parameter.Domain = fcDomain
                parameter.Value = _
                    New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                parameterInfo.Add(parameter)

                'out_feature_class
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The output starts as an empty feature class description; Validate later fills in
                ' its point shape type and fields.
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                parameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                parameter.Direction = _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                parameterInfo.Add(parameter)

                'Station distance
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Station distance is a plain double with no range domain, so zero or negative
                ' values are not rejected here.
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble()
                parameter.Direction = _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Station distance"
                parameter.Enabled = True
                parameter.Name = "station_distance"
                parameter.ParameterType = _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                parameterInfo.Add(parameter)


                Return parameterInfo
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    'this function will perform basic validation on the parameters for the Geoprocessing tool. You can use the paramvalues parameters to do specific parameter interdependency checking. 
    'If not geoprocessor associated with this function calls it (for instance the parameters dialog calls this method) the updateValues parameter will be true. As so you can use this parameter to 
    'conditionally update the parameter array. 
    Private Function _
        IGPFunction_Validate(ByVal paramvalues As IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As _
                             ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
        As ESRI.ArcGIS.Geodatabase.IGPMessages _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim InputFeatureClass As IFeatureClass = Nothing
        Dim pIGPMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = _
            New ESRI.ArcGIS.Geodatabase.GPMessages
        Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim pDEFeatureClass As IDEFeatureClass = Nothing
        Try
            ' Builds the definitions only on the first call and reuses them afterwards;
            ' InternalValidate needs them to match paramvalues position by position.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            ' InternalValidate returns one message per parameter index, which is why the loop can
            ' read pMessages.GetMessage(i) and replace entries at index i.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, _
                                                      updateValues, True, _
                                                      envMgr)
            For i As Integer = 0 To pArray.Count - 1 Step 1
                pGPParam = CType(pArray.Element(i), _
                                 ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pGPParameter = CType(paramvalues.Element(i), _
                                     ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)
                'Check for errors
                pIGPMessage = pMessages.GetMessage(i)
                ' Empty values are skipped entirely, so reporting missing required parameters is
                ' left to InternalValidate.
                If pGPValue.IsEmpty = False Then
                    If i = 0 Then
                        ' The input is decoded only when it exists. DecodeFeatureLayer fills
                        ' InputFeatureClass by reference and leaves it Nothing otherwise.
                        If pGPUtilities.Exists(pGPValue) = True Then
                            Dim sFName As String
                            sFName = pGPValue.GetAsText
                            'CHECK OUT IF ITS A VARIABLE
                            If (sFName.Contains("%")) Then
                                sFName = ET_Utils.ET_DecodeVars(sFName)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, Nothing)
                        End If
                    ElseIf i = 1 Then
                        Dim sDETableName As String
                        sDETableName = pGPValue.GetAsText
                        'CHECK OUT IF ITS A VARIABLE
                        If (sDETableName.Contains("%")) Then
                            sDETableName = ET_Utils.ET_DecodeVars(sDETableName)
                        End If

                        Dim sDatasourceType As String = _
                                UsedInGP.ET_DatasourceTypeDetail( _
                                    sDETableName)
                        ' An empty result from ET_DatasourceTypeDetail skips building the output
                        ' schema, leaving the output parameter as the user entered it.
                        If sDatasourceType <> String.Empty Then
                            Dim pInputFClassParam As _
                                ESRI.ArcGIS.Geoprocessing. _
                                IGPParameter
                            Dim pInputFClassGPValue As IGPValue
                            pInputFClassParam = _
                                CType(paramvalues.Element(0),  _
                                      ESRI.ArcGIS.Geoprocessing.IGPParameter)
                            pInputFClassGPValue = _
                                pGPUtilities.UnpackGPValue(pInputFClassParam)
                            Dim pDETable As IDETable
                            ' The schema is taken from the input parameter at index 0, not from
                            ' the output. If the input cannot be decoded as a table, the loop ends
                            ' and the messages gathered so far are returned.
                            pDETable = pGPUtilities.DecodeDETable(pInputFClassGPValue)
                            If (pDETable Is Nothing) Then
                                Exit For
                            End If
                            pDEFeatureClass = CType(pDETable, IDEFeatureClass)
                            Dim pFieldsEdit As IFieldsEdit
                            pFieldsEdit = CType(pDETable.Fields, IFieldsEdit)
                            Dim pClone As IClone
                            pClone = pFieldsEdit
                            ' Works on a clone of the input's fields, so adding the ET_ fields and
                            ' converting types does not change the input's own description.
                            Dim pFieldsEditClone As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)
                            Dim pOutputFields As IFields = Nothing
                            ' The field list is converted for the target format: Shapefile uses
                            ' the DBF conversion, while personal and file geodatabases use the
                            ' geodatabase conversion. Any other type keeps the cloned fields
                            ' unchanged.
                            If sDatasourceType = "Shapefile" Then
                                pOutputFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsEditClone, Nothing)
                            ElseIf sDatasourceType = "PGDB" Or sDatasourceType = "FGDB" Then
                                Dim bDatasetExist As Boolean = True
                                ' When the helper returns True but sets bDatasetExist to False,
                                ' the output name is rejected. An error with code 2 replaces the
                                ' output's message, and validation stops there.
                                If (UsedInGP.ET_DoesPGDBFeatureClassExist(sDETableName, bDatasetExist)) = True Then
                                    If bDatasetExist = False Then
                                        pMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name" & _
                                                               " specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                pOutputFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsEditClone)
                            End If
                            ' The clone is replaced only when a conversion actually returned
                            ' fields; otherwise the unconverted clone is carried forward.
                            If pOutputFields Is Nothing = False Then
                                pFieldsEditClone = CType(pOutputFields, IFieldsEdit)
                            End If

                            Dim intIndex As Long
                            ' Each ET_ field is added only when FindField returns -1. This keeps
                            ' repeated Validate calls, or an input that already has these fields,
                            ' from adding duplicates. For example, an input with ET_ID gains only
                            ' ET_X, ET_Y and ET_Station.
                            intIndex = pFieldsEditClone.FindField("ET_ID")
                            If intIndex = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New Field
                                pFieldEdit.Name = "ET_ID"
                                ' ET_ID is an integer, while the X, Y and station fields below are
                                ' doubles.
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFieldsEditClone.AddField(pFieldEdit)
                            End If
                            intIndex = pFieldsEditClone.FindField("ET_X")
                            If intIndex = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New Field
                                pFieldEdit.Name = "ET_X"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEditClone.AddField(pFieldEdit)
                            End If
                            intIndex = pFieldsEditClone.FindField("ET_Y")
                            If intIndex = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New Field
                                pFieldEdit.Name = "ET_Y"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEditClone.AddField(pFieldEdit)
                            End If
                            intIndex = pFieldsEditClone.FindField("ET_Station")
                            If intIndex = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New Field
                                pFieldEdit.Name = "ET_Station"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEditClone.AddField(pFieldEdit)
                            End If


                            ' Clones the user's output value so that only the copy's shape type
                            ' and fields are changed.
                            pClone = pGPValue
                            Dim pDETableGPValue As IGPValue = CType(pClone.Clone, IGPValue)
                            Dim pDEFeatureClasss As IDEFeatureClass = CType(pDETableGPValue, IDEFeatureClass)
                            ' The output is forced to point geometry, whatever the input's
                            ' polyline type, because the tool writes one point per station.
                            pDEFeatureClasss.ShapeType = esriGeometryType.esriGeometryPoint
                            pDETable = pDEFeatureClasss
                            pDETable.Fields = pFieldsEditClone
                            pDETableGPValue = CType(pDETable, IGPValue)
                            ' Writes the updated description back into the paramvalues entry for
                            ' the output, so the output parameter now carries the point schema and
                            ' the derived fields.
                            pGPUtilities.PackGPValue(pDETableGPValue, pGPParameter)
                        End If
                    ElseIf i = 3 Then
                        If TypeOf pGPValue Is IGPVariable Then
                            pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                        End If
                        Dim pSpatialReference As ESRI.ArcGIS.Geoprocessing.IGPSpatialReference
                        pSpatialReference = CType(pGPValue, ESRI.ArcGIS.Geoprocessing.IGPSpatialReference)
                        Dim pSpRef As ISpatialReference
                        pSpRef = pSpatialReference.SpatialReference
                        If Not InputFeatureClass Is Nothing Then
                            Dim pGeoDataset As IGeoDataset
                            pGeoDataset = CType(InputFeatureClass, IGeoDataset)
                            Dim pSpRefInputFromedit As ISpatialReference
                            pSpRefInputFromedit = pGeoDataset.SpatialReference
                            If ETCommon.ET_CompareGCS(pSpRefInputFromedit, pSpRef) = False Then
                                pMessages.ReplaceWarning(i, _
                                                         "The Calculate Spatial reference should have the same Geographic Coordinate System as the input datasets. This value will be ignored")
                            End If
                        End If
                    End If
                End If

            Next i
            Return pMessages
        Catch ex As Exception
            ' Any exception adds a single error with code 2 containing Err.Description. Messages
            ' already produced by InternalValidate are kept and returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    'the execute function is invoked by the geoprocessor when this function is used in a tool. Use this function to perform the operations for the 
    'geoprocessing function. To return values from a tool attach them to the paramvalues parameter, the geoprocessor checks for the type of parameter then 
    'attempts to retrieve the value from the IGPValue to send back to the geoprocessing framework. 
    Private Sub IGPFunction_Execute( _
                                     ByVal paramvalues As IArray,  _
                                     ByVal trackcancel As ITrackCancel,  _
                                     ByVal envMgr As  _
                                     ESRI.ArcGIS.Geoprocessing. _
                                         IGPEnvironmentManager,  _
                                     ByVal message As IGPMessages)  _
                                     Implements ESRI.ArcGIS.Geoprocessing. _
                                         IGPFunction.Execute
        Dim InputFeatureClass As IFeatureClass = Nothing
        Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pSpRef As ISpatialReference = Nothing
        Try
            ' Execute works on the runtime values. Storing them in pArray also changes what a
            ' later Validate call will compare against.
            pArray = paramvalues
            pGPParam = CType(pArray.Element(0),  _
                             ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pGPParam.Value
            ' A value held in a model variable is unpacked to its actual value before it is
            ' decoded; the same step is repeated for each parameter.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills InputFeatureClass by reference, and that object is later
            ' used to resolve the input's dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, InputFeatureClass, Nothing)
            'GET OUTPUT FEATURE CLASS NAME
            pGPParam = CType(pArray.Element(1),  _
                             ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The output's text form is used both in messages and, quoted, as the output argument
            ' for the runner.
            Dim sOutDistributeLinesPoints As String = pGPValue.GetAsText
            Dim pEnvironmentManager As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            pEnvironmentManager = CType(envMgr, ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings)
            ' An existing output is deleted with a warning when the geoprocessing overwrite
            ' setting is on. Otherwise error 1 is added and the method returns before the runner
            ' is called.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(sOutDistributeLinesPoints & _
                                       " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(1, sOutDistributeLinesPoints & _
                                     " exists. If you want to overwrite" & _
                                     " output, please change the setting" & _
                                     " in Geoprocessing Options")
                    Return
                End If
            End If
            'GET STATION DISTANCE
            pGPParam = CType(pArray.Element(2),  _
                             ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The distance is converted from its text form, so text that is not numeric throws and
            ' ends up in the catch below as a Point Distance error.
            Dim StationDistance As Double = _
                CType(pGPValue.GetAsText, Double)
            Dim sCheckLogFile As String = "Check log file for details."
            Dim sET_Code As String = "StationPoints"
            ' ChrW(34) is a double quote. Wrapping each path in quotes keeps a path that contains
            ' spaces as a single argument.
            Dim sInputFC As String = String.Concat( _
                                                   ChrW(34), _
                                                   UsedInGP. _
                                                       ET_GetDatasetPath(InputFeatureClass), _
                                                   ChrW(34))
            Dim sOutputFC As String = String.Concat( _
                                                    ChrW(34), _
                                                    sOutDistributeLinesPoints, _
                                                    ChrW(34))


            ' Builds the runner's command, for example: StationPoints "C:\data\roads.shp"
            ' "C:\out\stations.shp" 100. The distance is turned into text by implicit
            ' Double-to-String conversion.
            Dim sArguments As String = sET_Code & " " & _
                                       sInputFC & " " & _
                                       sOutputFC & " " & _
                                       StationDistance

            'Send arguments to run the rest of the tool
            Dim pFRet As Boolean = _
                LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sArguments)

            ' The runner signals failure only through its Boolean result. That result becomes
            ' error 2, which directs the user to the log file because no further detail is
            ' available here.
            If pFRet = False Then
                message.AddError(2, "Error occured in " & _
                                 sET_Code & _
                                 sCheckLogFile)
            End If
        Catch ex As Exception
            ' Exceptions from decoding, deleting, conversion or the runner call all end here as
            ' one error with code 2, and no exception is rethrown to the geoprocessor.
            message.AddError(2, "Point Distance error: " & Err.Description)
        End Try
    End Sub
End Class
