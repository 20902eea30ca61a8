' Defines a geoprocessing tool that turns a point layer into a point feature class with Z and M
' values, taken from two optional numeric fields of the input. ParameterInfo fixes four parameters
' in order: input points, output feature class, Z field and M field. Validate and Execute read
' them by those positions. Validate builds the output's schema by cloning the input fields,
' converting them for the target workspace and setting HasZ or HasM for each chosen field it
' finds. Execute resolves the input and the output path and handles overwriting, then hands a
' quoted "PointsToPointsZM" command line to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does
' the conversion.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The parameter positions 0 to 3 in ParameterInfo are the contract Validate and Execute index by,
''' so reordering or inserting a parameter means changing both methods.
''' </summary>
Public Class LORBEVANPointToPointZM
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch value that Validate and Execute both overwrite as they go. In Validate it holds the
    ''' output value by the time the output schema is built, because only the i = 1 branch reaches
    ''' that code.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions for Validate, filled lazily from ParameterInfo. Execute
    ''' replaces it with the runtime values, so a later Validate on the same instance uses those
    ''' values as its parameter list.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance is shared for every unpack, pack, decode, exists, delete and
    ''' internal-validation call in this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass()

    ' Runs the Point to Point command

    Public Property CanRunInBackground() As System.Boolean Implements IGPToolBackground.CanRunInBackground
        ' Allow in background
        Get
            ' The getter defers to ET_AllowBackground. The setter discards what it is given, so
            ' callers cannot change the answer.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public ReadOnly Property DisplayName() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        ' Display Name 

        Get
            Return "Point To PointZM"
        End Get
    End Property


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        ' Full Name 

        Get
            ' The tool's name object comes from the shared factory in LORBEVANUtils, looked up by
            ' a fixed index.
            Return CType(LORBEVANUtils.CreateFunctionNames(24), IName)
        End Get
    End Property
    Public ReadOnly Property HelpContext() As System.Int32 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1033
        End Get
    End Property
    Public ReadOnly Property HelpFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is expected beside the running assembly, in the application's
            ' directory.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        ' Describes the metadata associated with the result of executing this function.

        Get
            Return "LORBEVANPointToPointZM.xml"
        End Get
    End Property
    Public ReadOnly Property Name() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        ' Operator Key name ("progID")
        ' Name for this function that can be used when the "name" of the function is specifically asked for.
        ' This will NOT be the same as the CATID 
        Get
            Return "LORBEVANPointToPointZM"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        'Returns the CLSID of the Custom Tool Dialog class.This is usually used to define a dialog 
        'for the tool dialog factory to return (if this dialog is registered with the system 
        Get
            Return Nothing
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As System.Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Implements the renderer that is to be associated with this parameter.
        ' Note that the class must support IClone to copy renderer for each map layer.
        Return Nothing
    End Function
    Public Function IsLicensed() As System.Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' States whether the current process license (SDE connection, extension, engine instance, etc.) is available for this function to use at geoprocessing runtime.
        ' This function is not intended to check out or configure the licensing for the client's SDE connection at design time.
        ' You may visit the design-time license initialization code of this function's dialog class in order to check out the right licenses for your purpose.
        Return True
    End Function

    ''' <summary>
    ''' A new array and new parameter objects are built on every read, so callers that change the
    ''' result do not affect later reads.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pControlUID As UID = New UIDClass()
            Dim pGPFeatureClassDomain As IGPFeatureClassDomain
            Dim pGPFieldDomain As IGPFieldDomain

            Dim parameters As IArray                ' Ordered collection of input parameters. 
            Dim paramValue As IGPParameterEdit

            Try
                ' Both field parameters below share this control UID, so the Z and M pickers use
                ' the same dropdown control.
                pControlUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                '("ID_CURRENTFIELDS_GPCOMBOBOX_CONTROL")

                ' Create an array to store the input and output params in.
                parameters = New ESRI.ArcGIS.esriSystem.Array
                ' Define the Input Table parameter.
                paramValue = New ESRI.ArcGIS.Geoprocessing.GPParameter

                ' The domain accepts only point geometry, so line or polygon layers fail the
                ' framework's own validation of parameter 0.
                pGPFeatureClassDomain = New GPFeatureClassDomain
                pGPFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)

                paramValue.DataType = New GPFeatureLayerTypeClass()
                paramValue.Domain = pGPFeatureClassDomain
                paramValue.Value = New GPFeatureLayerClass()
                paramValue.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramValue.DisplayName = "Input Dataset"
                paramValue.Name = "input_dataset"
                paramValue.Enabled = True
                paramValue.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(paramValue)
                '
                ' Define the output.
                paramValue = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The output starts as an empty DE feature class. Validate later replaces its
                ' schema with the converted input fields and the Z/M flags.
                paramValue.DataType = New DEFeatureClassTypeClass()
                paramValue.Value = New DEFeatureClass()
                paramValue.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramValue.DisplayName = "Output Feature Class"
                paramValue.Enabled = True
                paramValue.Name = "out_feature_class"
                paramValue.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(paramValue)

                ' Define the Z value field.
                paramValue = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Only small integer, integer, single and double fields are allowed, which keeps
                ' text or date fields out of the Z list.
                paramValue.DataType = New FieldType()
                pGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomain
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)

                paramValue.Domain = pGPFieldDomain
                paramValue.Value = New Field()
                paramValue.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramValue.DisplayName = "Z value field"
                paramValue.Enabled = True
                ' The dependency on input_dataset makes the framework list this field's choices
                ' from the input layer's fields.
                paramValue.AddDependency("input_dataset")
                paramValue.Name = "Z_value_field"
                ' Optional, so the value may be empty. Validate and Execute then get a name that
                ' FindField does not match, and HasZ is set False.
                paramValue.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramValue.ControlCLSID = pControlUID
                parameters.Add(paramValue)

                ' Define the M value field.
                paramValue = New ESRI.ArcGIS.Geoprocessing.GPParameter
                paramValue.DataType = New FieldType()
                pGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomain
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)

                paramValue.Domain = pGPFieldDomain
                paramValue.Value = New Field()
                paramValue.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramValue.DisplayName = "M value field"
                paramValue.Enabled = True
                paramValue.AddDependency("input_dataset")
                paramValue.Name = "M_value_field"
                paramValue.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramValue.ControlCLSID = pControlUID
                parameters.Add(paramValue)

                ' Assigning to the property name sets the return value. The fully built array is
                ' only returned if no step before this throws.
                ParameterInfo = parameters

            Catch
                ' On any failure the result is Nothing. Validate would then store Nothing in
                ' pArray, throw on pArray.Count and report the error through its own Catch.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Starts from the framework's internal validation messages. Only for the output parameter does
    ''' it do more: it derives the output schema and packs it back, or replaces that parameter's
    ''' message with an error.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As System.Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFClassIn As IFeatureClass = Nothing

        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessagesClass()
        Dim parameter As IGPParameter
        Dim pInputParam As IGPParameter
        Dim paramZ As IGPParameter
        Dim paramM As IGPParameter
        Dim pInputVal As IGPValue
        Dim pFieldValue As IGPValue
        Dim pFieldMName As String = String.Empty
        Dim pFieldZName As String
        Try
            Dim pNewFieldsEdit As IFieldsEdit
            Dim pFieldsEdit As IFieldsEdit
            Dim pClone As IClone
            Dim outputWSType As String
            Dim outputWS As String

            ' ParameterInfo is built once and reused on later calls, unless Execute has already
            ' replaced pArray.
            If pArray Is Nothing Then pArray = CType(ParameterInfo, IArray)
            ' InternalValidate checks the given values against the definitions, and the messages
            ' it returns are read and replaced by parameter position i below.
            pGPMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                parameter = CType(pArray.Element(i), IGPParameter)
                pInputParam = CType(paramvalues.Element(i), IGPParameter)
                'Get Value of the parameter.
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pInputParam)


                pGPMessage = CType(pGPMessages.GetMessage(i), IGPMessage)
                ' Empty parameters get no extra checks and keep whatever InternalValidate
                ' reported.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            outputWS = pGPValue.GetAsText
                            If outputWS.Contains("%") Then outputWS = ET_DecodeVars(outputWS)

                        End If
                    ElseIf i = 1 Then
                        ' Environment-style %name% tokens in the output path are expanded by
                        ' ET_DecodeVars before the workspace type is worked out.
                        outputWS = pGPValue.GetAsText
                        If outputWS.Contains("%") Then outputWS = ET_DecodeVars(outputWS)

                        ' The detected workspace type decides the field conversion. An empty
                        ' result skips the schema work and leaves the output value unchanged.
                        outputWSType = ET_DatasourceTypeDetail(outputWS)
                        If outputWSType <> String.Empty Then
                            Dim pInputParamY As IGPParameter
                            Dim pInputValY As IGPValue
                            Dim pDEDatasetY As IDETable
                            Dim pInputClass As IDEFeatureClass
                            pInputParamY = CType(paramvalues.Element(0), IGPParameter)
                            pInputValY = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pInputParamY)

                            ' If the input cannot be decoded as a DE table, the loop ends and only
                            ' the internal validation messages are returned.
                            pDEDatasetY = CType(pGPUtilities, IGPUtilities).DecodeDETable(pInputValY)
                            If pDEDatasetY Is Nothing Then
                                Exit For
                            End If
                            pInputClass = CType(pDEDatasetY, IDEFeatureClass)
                            ' Works on a clone of the input's field set, so converting names and
                            ' types for the output does not alter the input's description.
                            pFieldsEdit = CType(pDEDatasetY.Fields, IFieldsEdit)
                            pClone = pFieldsEdit
                            pNewFieldsEdit = CType(pClone.Clone(), IFieldsEdit)
                            Dim pFields As IFields = Nothing
                            Dim oldFieldNames As System.Collections.Generic.Dictionary(Of String, String) = Nothing
                            ' For shapefile output the cloned fields go through the DBF
                            ' conversion. oldFieldNames is passed as Nothing and is not used
                            ' afterwards.
                            If outputWSType = "Shapefile" Then
                                pFields = CType(pNewFieldsEdit, IFields)
                                pFields = ET_ConvertToDbfFields2(pFields, oldFieldNames)
                            ElseIf outputWSType = "PGDB" Or outputWSType = "FGDB" Then 'If gdb table make sure it doesn't already exist
                                ' bExists starts True, so the error is raised only when
                                ' ET_DoesPGDBFeatureClassExist returns True and has set bExists to
                                ' False. If the call returns False, validation goes on.
                                Dim bExists As Boolean = True
                                ' Exit If we cannot use this path
                                If ET_DoesPGDBFeatureClassExist(outputWS, bExists) Then
                                    If Not bExists Then
                                        pGPMessages.ReplaceError(i, 2, parameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")

                                        Exit For
                                    End If
                                End If

                                pFields = CType(pNewFieldsEdit, IFields)
                                pFields = ET_ConvertToPGDBFields2(pFields)
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB is
                                ' reported as an error on the output parameter, and validation
                                ' stops.
                                pGPMessages.ReplaceError(i, 2, parameter.DisplayName & " Unsupported output workspace")

                                Exit For
                            End If
                            ' If a conversion returns Nothing, the unconverted clone is kept as
                            ' the output field set.
                            If Not pFields Is Nothing Then pNewFieldsEdit = CType(pFields, IFieldsEdit)



                            ' The Z and M names are read from paramvalues, the values passed
                            ' in for validation. The Z name read here decides HasZ, and
                            ' the M name at 274 decides HasM.
                            paramZ = CType(paramvalues.Element(2), IGPParameter)
                            pFieldValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(paramZ)
                            pFieldMName = pFieldValue.GetAsText

                            ' The lookup runs on the converted field set, not the input's. If the
                            ' conversion renamed the chosen field, this returns -1 and HasZ
                            ' becomes False.
                            Dim indexZ As Integer = pNewFieldsEdit.FindField(pFieldMName)


                            paramM = CType(paramvalues.Element(3), IGPParameter)
                            pInputVal = CType(pGPUtilities, IGPUtilities).UnpackGPValue(paramM)
                            pFieldZName = pInputVal.GetAsText
                            Dim indexM As Integer = pNewFieldsEdit.FindField(pFieldZName)


                            ' Clones the output value so the flags and fields are set on a copy,
                            ' which is then packed back into the parameter.
                            pClone = pGPValue

                            Dim pOutValue As IGPValue = CType(pClone.Clone(), IGPValue)
                            Dim pDEFC As IDEFeatureClass = CType(pOutValue, IDEFeatureClass)
                            ' Traced example: the Z field is found at index 3 and the M field is
                            ' empty, so index M is -1. The output is described as a point class
                            ' with HasZ True and HasM False.
                            pDEFC.ShapeType = esriGeometryType.esriGeometryPoint

                            If (indexZ <> -1) Then
                                pDEFC.HasZ = True
                            Else
                                pDEFC.HasZ = False
                            End If

                            If (indexM <> -1) Then
                                pDEFC.HasM = True
                            Else
                                pDEFC.HasM = False
                            End If

                            Dim pOutDEtable As IDETable = CType(pDEFC, IDETable)

                            pOutDEtable.Fields = CType(pNewFieldsEdit, IFields)
                            pOutValue = CType(pOutDEtable, IGPValue)


                            ' Packing the edited copy into the output parameter lets the tool
                            ' dialog and later model steps see the predicted schema before the
                            ' tool runs.
                            CType(pGPUtilities, IGPUtilities).PackGPValue(pOutValue, pInputParam)

                        End If

                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    End If
                End If
            Next
            ' Errors put in by ReplaceError above travel back in this same messages object.
            Validate = pGPMessages
        Catch
            ' Any exception is turned into an error message, so Validate itself never throws to
            ' the framework.
            pGPMessages.AddError(2, "EH " & Err.Description & " " & "Validate")
            Validate = pGPMessages
        End Try
    End Function
    ''' <summary>
    ''' Resolves the four parameters in order, checks the output against the overwrite setting, then
    ''' runs the external command. Failures are reported through message, never thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFClassIn As IFeatureClass = Nothing
        Try

            ' From here on pArray holds the runtime values, not the parameter definitions.
            pArray = paramvalues
            Dim parameter As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = parameter.Value
            ' Get the Input FeatureClass
            If TypeOf pGPValue Is IGPVariable Then
                ' Get the value from the variable
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills pFClassIn by reference. If it stays Nothing, the FindField
            ' call below throws and the Catch reports it.
            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pFClassIn, Nothing)


            parameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                ' Get the value from the variable
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim outputName As String = pGPValue.GetAsText
            Dim envirnmt As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted only when the geoprocessor's OverwriteOutput setting
            ' is on. Otherwise the run stops with an error before the field names are read.
            If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                If envirnmt.OverwriteOutput Then
                    message.AddWarning(outputName & " exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, outputName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            parameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                ' Get the value from the variable
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim zFieldName As String = pGPValue.GetAsText

            Dim zField As IField
            ' FindField returns -1 for a name not in the input, and the name is then passed on
            ' unchanged.
            Dim indexLat As Integer = pFClassIn.FindField(zFieldName)
            If Not indexLat = (-1) Then 'Protect against GP passing in a field that no longer exists
                zField = pFClassIn.Fields.Field(indexLat)
                ' If the chosen field is the geometry field, the literal "Features" is sent in
                ' place of its name.
                If zField.Type = esriFieldType.esriFieldTypeGeometry Then
                    zFieldName = "Features"
                End If
            End If

            parameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                ' Get the value from the variable
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim mFieldName As String = pGPValue.GetAsText

            Dim mField As IField
            Dim indexLon As Integer = pFClassIn.FindField(mFieldName)
            If Not indexLon = (-1) Then 'Protect against GP passing in a field that no longer exists
                mField = pFClassIn.Fields.Field(indexLon)
                ' Same substitution as for Z: a geometry-type field is sent as "Features".
                If mField.Type = esriFieldType.esriFieldTypeGeometry Then
                    mFieldName = "Features"
                End If
            End If

            Dim suffix As String = "Check log file for details."

            Dim command As String = "PointsToPointsZM"
            ' Each argument is wrapped in double quotes so that paths or field names with spaces
            ' stay one argument.
            Dim InputFC As String = """" & UsedInGP.ET_GetDatasetPath(pFClassIn) & """"
            Dim OutputFC As String = """" & outputName & """"
            zFieldName = """" & zFieldName & """"
            mFieldName = """" & mFieldName & """"
            ' Example: input path P, output O, Z field ELEV and M field MEAS give the line
            ' PointsToPointsZM "P" "O" "ELEV" "MEAS".
            Dim python As String = command & " " & InputFC & " " & OutputFC & " " & zFieldName & " " & mFieldName
            ' A False return is reported as an error that points to the log file. Nothing is
            ' thrown.
            If Not LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(python) Then
                message.AddError(2, "Error occured in " & command & suffix)
            End If

        Catch
            ' Exceptions from any step, such as an undecoded input or a failed delete, end up as
            ' this single error message.
            message.AddError(2, "Point To PointZM error: " & Err.Description)
        End Try
    End Sub

End Class
