' Registers an ArcGIS geoprocessing tool that takes a polyline feature layer, an output feature
' class, a decimal precision and a fractal-dimension switch, then hands the work to an external
' command runner. ParameterInfo fixes the four parameters in index order, and both Validate and
' Execute read them by those indices. Validate predicts the output schema: it clones the input
' fields, converts them for the target workspace, appends the ET_ result fields and packs that
' description back into the output parameter. Execute unpacks each value, handles an existing
' output according to the overwrite setting, and builds one command line for LORBEVAN_RunFunction.
' The class fields pArray, pGPValue and pGPUtilities are shared by these methods.
#If ESRI_1031 = 0 Then
#If ESRI_931 = 0 Then
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
#Else
Imports ESRI.ArcGIS.GeoProcessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
#End If

#Else
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
#End If

Imports ZENDADEX.ETCommon
Imports ZENDADEX.LORBEVAN_RunVELVONO

Public Class LORBEVANPolylineCharacteristics
#If ESRI_1031 = 0 Then
#If ESRI_931 = 0 Then
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground
#Else
    Implements ESRI.ArcGIS.GeoProcessing.IGPFunction, ESRI.ArcGIS.GeoProcessing.IGPToolBackground
#End If
#Else
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground
#End If
    ''' <summary>
    ''' Scratch holder reused by Validate and Execute for whichever parameter value is being read,
    ''' so its contents depend on the last call.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions once Validate has built them; Execute replaces it with the
    ''' values passed to the run, and a later Validate then loops over that array.
    ''' </summary>
    Dim pArray As IArray
    Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    ''' <summary>
    ''' The getter asks ET_AllowBackground on every read, and the setter discards whatever is
    ''' assigned, so callers cannot switch background running on or off here.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property


    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polyline Characteristics"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(142), IName)
        End Get
    End Property


    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1540
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Resolved against the directory of the running application, so the help file has to
            ' be deployed beside it.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolylineCharacteristics.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolylineCharacteristics"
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



    ''' <summary>
    ''' Reports the tool as available in every case without checking any license.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function


    ''' <summary>
    ''' The order of the array is the contract with Validate and Execute, which fetch input, output,
    ''' precision and fractal flag as elements 0 to 3; any exception while building it yields
    ''' Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                'array of parameters
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim parameter As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pFCDomain As IGPFeatureClassDomain

                '0 - input
                pFCDomain = New GPFeatureClassDomainClass
                ' Restricting the domain to polylines makes the framework reject point or polygon
                ' layers before Execute runs.
                pFCDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)

                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                parameter.Domain = pFCDomain
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                '1 - output
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassTypeClass
                parameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClassClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                '2 Precision
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongTypeClass
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPLongClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Precision (0..8) - places after the decimal point"
                parameter.Enabled = True
                parameter.Name = "precision"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                ' Limits precision to the whole numbers 0 through 8, both ends inclusive, and does
                ' not accept an empty domain value; the parameter itself stays optional, and
                ' Execute substitutes 2 when it arrives blank.
                Dim pRangeDomain As ESRI.ArcGIS.Geoprocessing.IGPNumericDomain = New GPNumericDomainClass()
                pRangeDomain.AllowEmpty = False
                pRangeDomain.LowLimit = 0
                pRangeDomain.LowLimitInclusive = True
                pRangeDomain.SetHighLimit(True, 8)
                parameter.Domain = pRangeDomain
                parameterArray.Add(parameter)

                '3 calculate fractal
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' Optional flag; Execute casts its value to IGPBoolean and passes the resulting
                ' True or False straight into the command line.
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass()
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPBooleanClass()
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Calculate fractal dimention"
                parameter.Enabled = True
                parameter.Name = "fractal_dimention"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)

                Return parameterArray
            Catch
                Return Nothing
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then, for a non-empty output path in a known
    ''' workspace, builds the output's expected field list so downstream tools see the new columns
    ''' before the tool runs.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pClassOut As IFeatureClass = Nothing
        Dim gpMessage As IGPMessage
        Dim msgs As IGPMessages = New GPMessagesClass

        Dim pOutputClass As IFeatureClass = Nothing

        Try
            ' Built only on the first call, so repeated validations reuse the same definition
            ' array.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate produces one message per parameter, which lets the later
            ' ReplaceError calls address a parameter by the same index i.
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pParameter2 As IGPParameter
            ' Index i walks the definitions and the supplied values in step, so both arrays must
            ' list parameters in the same order.
            For i As Integer = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pParameter2 = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParameter2)

                gpMessage = msgs.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sInput As String = pGPValue.GetAsText()
                            If sInput.Contains("%") Then sInput = ET_DecodeVars(sInput)
                        End If

                    ElseIf i = 1 Then  'output dataset and parameter precision
                        Dim sOutput = pGPValue.GetAsText()
                        If sOutput.Contains("%") Then sOutput = ET_DecodeVars(sOutput)

                        Dim workspaceType As String
                        ' Classifies the output path; an empty result means the path is not a
                        ' recognised data source yet, and the schema step is skipped without any
                        ' error.
                        workspaceType = ET_DatasourceTypeDetail(sOutput)

                        If workspaceType <> String.Empty Then
                            Dim pInPutParam As IGPParameter = paramvalues.Element(0)
                            Dim pInputGpValue As IGPValue = pGPUtilities.UnpackGPValue(pInPutParam)
                            Dim inputTable As IDETable = pGPUtilities.DecodeDETable(pInputGpValue)
                            If inputTable Is Nothing Then Exit For
                            Dim pInputLayerDef As IDEFeatureClass = CType(inputTable, IDEFeatureClass)

                            Dim pInputFieldsEdit As IFieldsEdit = inputTable.Fields
                            ' The input field collection is cloned so that conversion and the
                            ' added ET_ fields change only the copy and never the input table's
                            ' own fields.
                            Dim pClone As IClone = CType(pInputFieldsEdit, IClone)
                            Dim pOutputFieldsEdit As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                            Dim pConvFields As IFields = Nothing
                            ' Shapefile targets get DBF-compatible fields; personal and file
                            ' geodatabases get geodatabase fields; any other non-empty type is
                            ' reported as unsupported on the output parameter.
                            If workspaceType = "Shapefile" Then
                                pConvFields = ET_ConvertToDbfFields2(CType(pOutputFieldsEdit, IFields), Nothing)
                            ElseIf workspaceType = "PGDB" Or workspaceType = "FGDB" Then
                                ' Add 2.10.2010
                                Dim bValidName As Boolean = True
                                ' When the target geodatabase class already exists, the helper
                                ' also reports through bValidName whether that name can be used,
                                ' and an unusable name becomes an error on the output parameter
                                ' that stops further checks.
                                If ET_DoesPGDBFeatureClassExist(sOutput, bValidName) Then
                                    If Not bValidName Then
                                        msgs.ReplaceError(i, 2, pParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                ' End add 2.10.2010
                                pConvFields = ET_ConvertToPGDBFields2(CType(pOutputFieldsEdit, IFields))
                            Else
                                msgs.ReplaceError(i, 2, pParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' The converted collection replaces the clone only when conversion
                            ' returned something; otherwise the unconverted clone goes on into the
                            ' output schema.
                            If Not pConvFields Is Nothing Then pOutputFieldsEdit = CType(pConvFields, IFieldsEdit)

                            Dim iFoundField As Long

                            ' Each result field is added only when the input does not already have
                            ' a field of that name, so an input that carries ET_Length keeps its
                            ' own column rather than getting a second one; the check looks at the
                            ' input fields, not the converted copy.
                            iFoundField = pInputFieldsEdit.FindField("ET_Length")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Length"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeDouble
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            iFoundField = pInputFieldsEdit.FindField("ET_Sinous")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Sinous"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeDouble
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            iFoundField = pInputFieldsEdit.FindField("ET_Vert")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Vert"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeInteger
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            iFoundField = pInputFieldsEdit.FindField("ET_Seg")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Seg"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeInteger
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            iFoundField = pInputFieldsEdit.FindField("ET_Dir")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Dir"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeDouble
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If
                            'ET GeoWizards 12

                            iFoundField = pInputFieldsEdit.FindField("ET_Parts")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Parts"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeInteger
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            iFoundField = pInputFieldsEdit.FindField("ET_Fract")
                            If iFoundField = -1 Then
                                Dim addFieldEdit2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
                                addFieldEdit2.Name = "ET_Fract"
                                addFieldEdit2.Type = esriFieldType.esriFieldTypeDouble
                                pOutputFieldsEdit.AddField(addFieldEdit2)
                            End If

                            'end ET GeoWizards 12

                            'SetupOutputLayerDef
                            Dim pClone2 As IClone = CType(pGPValue, IClone)
                            ' Works on a clone of the output value so the shape type and fields
                            ' can be set without altering the original object held by the
                            ' parameter.
                            Dim pOutputValue As IGPValue = CType(pClone2.Clone, IGPValue)

                            Dim pOutputLayerDef As IDEFeatureClass = CType(pOutputValue, IDEFeatureClass)
                            ' The output takes the input's geometry type, which the input domain
                            ' limits to polyline.
                            pOutputLayerDef.ShapeType = pInputLayerDef.ShapeType

                            Dim pOutputTable As IDETable = CType(pOutputLayerDef, IDETable)
                            pOutputTable.Fields = pOutputFieldsEdit

                            pOutputValue = CType(pOutputTable, IGPValue)
                            ' Writes the predicted feature class description back into the
                            ' caller's output parameter, which is how the new fields become
                            ' visible before execution.
                            pGPUtilities.PackGPValue(pOutputValue, pParameter2)
                        End If

                    ElseIf i = 2 Then 'precision
                    End If
                End If

            Next

            'Return the message object 
            Return msgs
        Catch ex As Exception
            ' Any failure during validation is reported as a single error that carries the
            ' exception text, and the messages gathered so far are still returned.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Return msgs
        End Try

    End Function


    ''' <summary>
    ''' Reads the four parameters by index, unwrapping variables into concrete values, then builds a
    ''' single command line and passes it to LORBEVAN_RunFunction; failures are reported through the
    ''' message object rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                    ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                    ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pClassOut As IFeatureClass = Nothing
        Try
            ' Stores the run's values in the shared field so every index lookup below reads this
            ' run's parameters.
            pArray = paramvalues
            Dim pParameter As IGPParameter

            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value
            ' Model variables wrap the real value, so they are unpacked before the value is
            ' decoded or read as text.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pClassOut with the input layer's feature class; the query filter is also
            ' returned but is not passed on, and the command line carries only the dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pClassOut, pQueryFilter)

            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim sOutput As String = pGPValue.GetAsText

            Dim pGeoProcessorSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            ' The environment manager is read through its settings interface to learn the user's
            ' overwrite preference.
            pGeoProcessorSettings = envMgr
            ' An existing output is deleted before the run when overwriting is allowed; otherwise
            ' the method records an error and returns without starting the command.
            If pGPUtilities.Exists(pGPValue) Then   'file exists
                If pGeoProcessorSettings.OverwriteOutput Then
                    message.AddWarning(sOutput & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim iPrecision As Integer
            ' A blank precision falls back to 2; a value such as "5" converts to 5, and the
            ' parameter domain keeps it within 0 to 8.
            If Len(pGPValue.GetAsText) = 0 Then
                iPrecision = 2
            Else
                iPrecision = CType(pGPValue.GetAsText, Integer)
            End If

            pParameter = pArray.Element(3)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The fractal parameter is assumed to hold a GPBoolean; when the user leaves it
            ' untouched, its default value is used.
            Dim pGPbool As IGPBoolean = CType(pGPValue, IGPBoolean)
            Dim bCalculateFractal As Boolean = pGPbool.Value

            Dim useLogStr As String = "Check log file for details."
            Dim sCmdFunctionName As String = "PolylineCharacteristics"
            Dim sCmdInput, sCmdOutput As String
            ' Both paths are wrapped in double quotes so that paths containing spaces stay single
            ' arguments on the command line.
            sCmdInput = """" & ET_GetDatasetPath(pClassOut) & """"
            sCmdOutput = """" & sOutput & """"

            ' Arguments are space separated in a fixed order, for example PolylineCharacteristics
            ' "<input>" "<output>" 3 True, with the Boolean written as True or False.
            Dim sCMD As String = sCmdFunctionName & " " & sCmdInput & " " & sCmdOutput & " " & iPrecision & " " & bCalculateFractal

            Dim bResult As Boolean

            ' Only the Boolean result comes back; any detail about a failure is left to the
            ' runner's log, which the error text points the user to.
            bResult = LORBEVAN_RunFunction(sCMD)

            If Not bResult Then message.AddError(2, "Error occured in " & sCmdFunctionName & useLogStr)
        Catch ex As Exception
            ' Any exception while reading parameters or starting the run becomes a tool error
            ' carrying the exception text, so the method itself never throws to the framework.
            message.AddError(2, "Polyline Characteristics error: " & Err.Description)
        End Try
    End Sub
End Class
