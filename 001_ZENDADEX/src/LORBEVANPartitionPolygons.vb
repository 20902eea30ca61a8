' Defines a geoprocessing tool that takes a polygon layer, a polyline layer and an output
' feature-class path, checks them, and passes the partitioning work to an external runner as one
' argument string. ParameterInfo defines the three parameters. Validate runs the framework's own
' validation over them, adds a coordinate-system check between the two inputs, and shapes the
' output's schema from the input's fields. Execute unpacks the same parameters by position,
' handles an existing output according to the overwrite setting, and calls LORBEVAN_RunFunction.
' Validate and Execute share the class-level fields, and all three members rely on the same
' parameter order: 0 input, 1 polylines, 2 output.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geometry
Imports ZENDADEX.LORBEVAN_RunVELVONO


Public Class LORBEVANPartitionPolygons

    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground  ' this interface for the tool to run in background mode

    ''' <summary>
    ''' Holds whichever parameter value was unpacked last; each loop pass in Validate and each
    ''' parameter step in Execute overwrites it, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing, and Execute replaces it
    ''' with the runtime values, so a later Validate reads whatever Execute stored last.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
    '
    ' the new code segment runs the tool in foreground or background based on ETGeoWizards ETGeoSettings
    Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Asked again on every read, so the background decision follows the current ETCommon
            ' setting; the empty setter means assignments from the host have no effect.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Sub New()
        ' One utilities instance is created per tool object and used by Validate and Execute for
        ' unpacking, existence checks, decoding and deletion.
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
    End Sub

#Region "IGPFunction Members"


    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Partition Polygons with Polylines"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The object returned by CreateFunctionNames must support IName, otherwise the cast
            ' throws when the host reads this property.
            Return CType(LORBEVANUtils.CreateFunctionNames(80), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1092
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Resolved against the running application's directory, so the help file must sit
            ' beside the executing assembly.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPartitionPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPartitionPolygons"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Returns True unconditionally, so the host never blocks the tool on licensing.
        Return True

    End Function

    ''' <summary>
    ''' Builds a new array on every read; the order of the Add calls fixes the indices that Validate
    ''' and Execute use: 0 polygon layer, 1 polyline layer, 2 output feature class.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Try
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

                'input_feature_class
                Dim parameter As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                ' The domain accepts only polygon feature classes, so the tool dialog rejects
                ' layers of any other geometry.
                Dim inputFeatureClassFilter As IGPFeatureClassDomain = New GPFeatureClassDomain()
                inputFeatureClassFilter.AddType(esriGeometryType.esriGeometryPolygon)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = CType(inputFeatureClassFilter, IGPDomain)
                ' An empty typed layer value lets UnpackGPValue return an object whose IsEmpty is
                ' True until the user picks a layer.
                parameter.Value = New GPFeatureLayer()

                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                parameterArray.Add(parameter)

                'reference_feature_class
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                Dim referenceFeatureClassFilter As IGPFeatureClassDomain = New GPFeatureClassDomain()
                ' Restricts the splitting layer to polylines in the same way that the first
                ' parameter is restricted to polygons.
                referenceFeatureClassFilter.AddType(esriGeometryType.esriGeometryPolyline)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = CType(referenceFeatureClassFilter, IGPDomain)
                parameter.Value = New GPFeatureLayer()

                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Split polylines"
                parameter.Enabled = True
                parameter.Name = "split_polylines"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired


                parameterArray.Add(parameter)

                'out_feature_class 
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                ' Validate later clones this value and sets its shape type and fields, so the
                ' output's schema is available before Execute runs.
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass()

                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired


                parameterArray.Add(parameter)

                Return parameterArray
            Catch ex As Exception
                ' Any failure yields Nothing; Validate then fails on pArray.Count and reports it
                ' through its Catch block.
                Return Nothing
            End Try

        End Get

    End Property

    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim referenceFeatureClass As IFeatureClass = Nothing

        Dim unkMessage As IGPMessage

        Dim gpMessages As IGPMessages = New GPMessagesClass()
        Try
            If pArray Is Nothing Then

                pArray = Me.ParameterInfo
            End If

            ' InternalValidate returns one message per parameter, in the same order as the
            ' parameters, which is what makes GetMessage(i) and ReplaceError(i, ...) refer to
            ' parameter i.
            gpMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1 Step 1
                Dim gpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(pArray.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                Dim gpParameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameter = CType(paramvalues.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)

                ' Unpacking resolves model variables to their underlying values before any
                ' emptiness or existence test.
                pGPValue = pGPUtilities.UnpackGPValue(gpParameter2)

                unkMessage = gpMessages.GetMessage(i)


                ' Empty parameters are skipped, so an empty input at index 0 leaves
                ' inputFeatureClass as Nothing and turns off the check at index 1.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then

                            Dim inputDataset As String = pGPValue.GetAsText()
                            If inputDataset.Contains("%") Then
                                inputDataset = ET_Utils.ET_DecodeVars(inputDataset)
                            End If

                            ' Fills inputFeatureClass by reference; index 1 reads it later, which
                            ' works only because the loop runs in ascending order.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, Nothing)
                        End If

                    ElseIf i = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim referenceDataset As String = pGPValue.GetAsText()
                            If referenceDataset.Contains("%") Then
                                referenceDataset = ET_Utils.ET_DecodeVars(referenceDataset)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, referenceFeatureClass, Nothing)

                            If Not inputFeatureClass Is Nothing Then
                                Dim inputGeodataset As IGeoDataset = CType(inputFeatureClass, IGeoDataset)
                                Dim pSpRefInput As ISpatialReference = inputGeodataset.SpatialReference

                                ' The same variable is reused to read the spatial reference of the
                                ' polyline class.
                                inputGeodataset = CType(referenceFeatureClass, IGeoDataset)
                                Dim pSpRefReference As ISpatialReference = inputGeodataset.SpatialReference

                                ' When ET_CompareGCS returns False, the message for the polyline
                                ' parameter is replaced with an error of severity 2.
                                If Not (ETCommon.ET_CompareGCS(pSpRefInput, pSpRefReference)) Then
                                    gpMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If

                        End If
                    ElseIf i = 2 Then
                        Dim outputDatasetFullPath As String = pGPValue.GetAsText()
                        If outputDatasetFullPath.Contains("%") Then
                            outputDatasetFullPath = ET_Utils.ET_DecodeVars(outputDatasetFullPath)
                        End If
                        ' The type string chooses the schema conversion: "Shapefile" takes the dbf
                        ' path, "PGDB" or "FGDB" take the geodatabase path, any other non-empty
                        ' value is an error, and an empty string skips output shaping.
                        Dim outputDatasetType As String = UsedInGP.ET_DatasourceTypeDetail(outputDatasetFullPath)
                        If outputDatasetType <> String.Empty Then
                            'Check if the output valid name
                            Dim gpParam1 As IGPParameter
                            Dim pInputOID As IGPValue

                            ' The input is read again from paramvalues as a DE table because only
                            ' its schema is needed here, not an open feature class.
                            gpParam1 = CType(paramvalues.Element(0), IGPParameter)
                            pInputOID = CType(pGPUtilities.UnpackGPValue(gpParam1), IGPValue)
                            Dim pInputTable As IDETable = pGPUtilities.DecodeDETable(pInputOID)
                            If pInputTable Is Nothing Then
                                ' Exit For ends the whole loop, but the output is the last
                                ' parameter, so no other parameter goes unchecked.
                                Exit For
                            End If

                            Dim pInputFC As IDEFeatureClass = CType(pInputTable, IDEFeatureClass)

                            Dim pExInFields As IFieldsEdit = CType(pInputTable.Fields, IFieldsEdit)
                            Dim cloneInFields As IClone = pExInFields
                            ' The fields are cloned so that the edits below never change the
                            ' input's schema object.
                            Dim exNewFields As IFieldsEdit = CType(cloneInFields.Clone(), IFieldsEdit)
                            Dim newfields As IFields = Nothing
                            If outputDatasetType = "Shapefile" Then
                                newfields = UsedInGP.ET_ConvertToDbfFields2(exNewFields, Nothing)
                            ElseIf outputDatasetType = "PGDB" Or outputDatasetType = "FGDB" Then
                                Dim bCanCreateFC As Boolean = True
                                ' Fails only when the class exists and the call has set
                                ' bCanCreateFC to False; an existing class that can be replaced
                                ' passes.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outputDatasetFullPath, bCanCreateFC) Then
                                    If bCanCreateFC = False Then
                                        gpMessages.ReplaceError(i, 2, gpParameter.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                newfields = UsedInGP.ET_ConvertToPGDBFields2(exNewFields)
                            Else
                                gpMessages.ReplaceError(i, 2, gpParameter.DisplayName + " Unsupported output workspace")
                                Exit For
                            End If

                            ' When the conversion returns Nothing, the unconverted clone of the
                            ' input fields is used instead.
                            If Not newfields Is Nothing Then
                                exNewFields = CType(newfields, IFieldsEdit)
                            End If

                            ' The output value is cloned and a new object is packed, rather than
                            ' editing the parameter's current value in place.
                            Dim cloneInOutID As IClone = pGPValue
                            Dim pOutput As IGPValue = CType(cloneInOutID.Clone(), IGPValue)

                            Dim pOutputFC As IDEFeatureClass = CType(pOutput, IDEFeatureClass)
                            ' The output takes the input's polygon shape type and the converted
                            ' fields, so tools downstream see the expected schema.
                            pOutputFC.ShapeType = pInputFC.ShapeType
                            pInputTable = CType(pOutputFC, IDETable)
                            pInputTable.Fields = exNewFields

                            pOutput = CType(pInputTable, IGPValue)
                            ' Writes the shaped value back into paramvalues, which is how the host
                            ' learns the output schema during validation.
                            pGPUtilities.PackGPValue(pOutput, gpParameter2)

                        End If

                    End If
                End If

            Next

            Return gpMessages
        Catch ex As Exception
            ' Any exception becomes a single error of severity 2 holding Err.Description, so the
            ' host still receives a message set.
            gpMessages.AddError(2, ("EH " + Err.Description + " Validate"))
            Return gpMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the three parameters by fixed index, decodes both layers into feature classes,
    ''' prepares the output, and then hands their paths to the external runner.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim referenceFeatureClass As IFeatureClass = Nothing

        Dim gpParameter As IGPParameter

        Try
            pArray = paramvalues
            gpParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = gpParameter.Value
            ' Values bound to model variables have to be unpacked before DecodeFeatureLayer can
            ' read them.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, Nothing)

            gpParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = gpParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pGPUtilities.DecodeFeatureLayer(pGPValue, referenceFeatureClass, Nothing)

            gpParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = gpParameter.Value
            If TypeOf (pGPValue) Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outputFCName As String = pGPValue.GetAsText()

            Dim gpSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when overwrite is enabled; otherwise the tool
            ' reports an error and returns before anything is run.
            If pGPUtilities.Exists(pGPValue) Then
                If (gpSettings.OverwriteOutput = True) Then
                    message.AddWarning(outputFCName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFCName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub

                End If
            End If

            Dim resultString As String = "Check log file for details."

            Dim functionName As String = "PartitionPolygonsWithPolylines"

            ' Each path is wrapped in double quotes so that spaces inside paths do not split the
            ' argument string.
            Dim inputfcString As String = """" & UsedInGP.ET_GetDatasetPath(inputFeatureClass) & """"
            Dim referencefcString As String = """" & UsedInGP.ET_GetDatasetPath(referenceFeatureClass) & """"
            Dim outputfcString As String = """" & outputFCName & """"

            ' The result has the form PartitionPolygonsWithPolylines "input" "polylines" "output",
            ' with the three quoted paths in parameter order, separated by single spaces.
            Dim arguments As String = functionName + " " + _
                inputfcString + " " + _
                referencefcString + " " + outputfcString
            ' Only a Boolean comes back; the text in resultString points the user to the log file
            ' for details.
            Dim success As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(arguments)
            If success = False Then
                message.AddError(2, ("Error occured in " & functionName) + resultString)
            End If

        Catch ex As Exception
            ' Any exception is reported as a severity 2 error carrying Err.Description, and no
            ' output cleanup is done.
            message.AddError(2, ("Point Distance error: " + Err.Description))
        End Try

    End Sub

#End Region
End Class
