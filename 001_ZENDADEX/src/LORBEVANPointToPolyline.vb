' Turns point features into polylines through the geoprocessing framework: it declares the tool's
' parameters, shapes the output schema while the dialog validates, and at run time builds a text
' command that a separate runner executes. ParameterInfo fixes the parameter order (input, output,
' polyline ID, order, Z, M, link), and Validate and Execute both read parameters by those index
' positions, so the three must change together. Validate derives the output as a polyline feature
' class whose fields come from the input, converted for the target workspace and given an ET_ID
' field, with Z and M flags set from the chosen fields. Execute reads every value as text, deals
' with an existing output, and passes one space-separated command to LORBEVAN_RunFunction.
' pGPValue and pArray are shared between the two methods and are overwritten as they run.
Imports System.IO

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Implements IGPFunction so the geoprocessor can list, validate and run the tool, and
''' IGPToolBackground so the host can ask whether it may run in the background.
''' </summary>
Public Class LORBEVANPointToPolyline
    Implements IGPFunction, IGPToolBackground
#Region "Class constructor"
    ''' <summary>
    ''' Scratch slot for the parameter value currently being unpacked; Validate and Execute both
    ''' overwrite it at every step, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, while Execute replaces it
    ''' with the run-time parameter values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As IGPUtilities
    ''' <summary>
    ''' The GPUtilities instance made here does all the unpacking, packing, existence checks,
    ''' deletion and internal validation for both Validate and Execute.
    ''' </summary>
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
#End Region
#Region "IGPFunction Members"
#Region "Properties Region"
    ''' <summary>
    ''' The getter defers to ETCommon.ET_AllowBackground, and the setter discards its value, so the
    ''' host cannot switch background running on or off through this property.
    ''' </summary>
    Public Shadows Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property


    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Points To Polylines"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from a shared factory, selected by the integer passed
            ' to it.
            Return LORBEVANUtils.CreateFunctionNames(3)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic number looked up inside the help file returned by HelpFile.
            Return 1032
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved relative to the folder the application runs from, so it
            ' must be installed beside the assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointToPolyline.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointToPolyline"
        End Get
    End Property
    ' this is where you tie the dialog to the UID for the function. This is not a required property
    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessor to build its default dialog from
            ' ParameterInfo.
            Return Nothing
        End Get
    End Property
    ' a custom toolbox icon can be defined here. This is not a required property
    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Nothing here means the framework's default rendering is used for every parameter.
        Return Nothing
    End Function
    ' this function strictly controls whether the Geoprocessing function will be available for use or not, based on availability of certain extensions.
    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always True, so the tool is offered without any extension or license check.
        Return True
    End Function
    ''This property returns the pararmeter information to the Geoprocessor. The Geoprocessor uses this to define the interface to the function. 
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A single UID is created and assigned as ControlCLSID to all five field parameters
            ' below, so they share the same selection control.
            Dim uid As New UIDClass
            ' If anything fails while building the definitions, the Catch below returns Nothing
            ' rather than a partly filled array.
            Try
                uid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                ' The order of the Add calls fixes indices 0 to 6, which Validate and Execute read
                ' by number; inserting or reordering a parameter shifts every later index in both
                ' methods.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim parameter As IGPParameterEdit
                Dim featureClassDomain As IGPFeatureClassDomain
                Dim fieldDomain As IGPFieldDomain
                'Input Feature dataset
                parameter = New GPParameter
                featureClassDomain = New GPFeatureClassDomain
                ' Only point geometry is allowed in the domain, so the input picker accepts point
                ' layers only.
                featureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = featureClassDomain
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                ' output feature class
                parameter = New GPParameter
                ' The output is declared as an empty DEFeatureClass; its shape type, Z/M flags and
                ' fields are filled in later by Validate.
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(parameter)

                'polylineID_field
                parameter = New GPParameter
                ' The polyline ID field is the only required field parameter and accepts numeric
                ' or string fields, so points can be grouped by a name as well as a number.
                parameter.DataType = New FieldType
                fieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                parameter.Domain = fieldDomain
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Polyline ID field"
                parameter.Enabled = True
                ' The dependency on input_dataset makes the field list come from the chosen input
                ' layer, and it refreshes when the input changes.
                parameter.AddDependency("input_dataset")
                parameter.Name = "polylineID_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameter.ControlCLSID = uid
                [paramArray].Add(parameter)

                ' order field
                parameter = New GPParameter
                ' Unlike the ID field, the optional order field accepts numeric types only,
                ' without strings.
                parameter.DataType = New FieldType
                fieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                parameter.Domain = fieldDomain
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Order field"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "order_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = uid
                [paramArray].Add(parameter)

                ' Z value field
                parameter = New GPParameter
                parameter.DataType = New FieldType
                fieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                ' The geometry type is allowed so the Shape field can be picked; Execute turns
                ' that choice into the token "Features" so the points' own Z values are used.
                fieldDomain.AddType(esriFieldType.esriFieldTypeGeometry)
                parameter.Domain = fieldDomain
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Z value field  (to use features Z values, select the Shape field)"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "Z_value_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = uid
                [paramArray].Add(parameter)

                '  M value field
                parameter = New GPParameter
                parameter.DataType = New FieldType
                fieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                ' Same rule as the Z field: selecting the Shape field means the M values come from
                ' the features themselves.
                fieldDomain.AddType(esriFieldType.esriFieldTypeGeometry)
                parameter.Domain = fieldDomain
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "M value field  (to use features M values, select the Shape field)"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "M_value_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = uid
                [paramArray].Add(parameter)

                ' link field
                parameter = New GPParameter
                ' The optional link field, like the ID field, accepts numeric or string fields.
                parameter.DataType = New FieldType
                fieldDomain = New GPFieldDomain
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                parameter.Domain = fieldDomain
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Link field"
                parameter.Enabled = True
                parameter.AddDependency("input_dataset")
                parameter.Name = "link_field"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameter.ControlCLSID = uid
                [paramArray].Add(parameter)


                Return [paramArray]
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's internal validation first, then walks the parameters and, for the
    ''' output only, derives a schema from the input so later tools in a model can see the output
    ''' fields before Execute runs.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim gpMessages As IGPMessages = New GPMessages
        Dim currentGPParameter As IGPParameter
        Dim currentValueParameter As IGPParameter
        Dim outDEFeatureClass As IDEFeatureClass
        Dim parameterOutDETable As IDETable
        Dim outputFields As IFieldsEdit
        Dim explodeFields As IFieldsEdit
        Dim inZValueFieldIndex As Integer
        Dim inMValueFieldIndex As Integer
        Dim Order_Field As Long
        Dim pClone As IClone
        Dim newFieldEdit As IFieldEdit
        Dim outGPVal As IGPValue
        Dim outFeatureClass As IDEFeatureClass
        Dim pGPmessage As IGPMessage
        Try
            Dim i As Integer
            Dim d As String = String.Empty
            Dim z As String = String.Empty
            Dim m As String = String.Empty
            Dim newFields As IFields
            Dim hasM As Boolean
            Dim hasZ As Boolean

            ' The definitions are built only once and then reused, because ParameterInfo creates
            ' new objects on every call.
            If IsNothing(pArray) Then
                pArray = Me.ParameterInfo
            End If

            'Call the method to validate the geoprocesing parameters.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' The Z and M field names are read by fixed index before the loop, because the output
            ' branch (i = 1) needs them before the loop reaches indices 4 and 5.
            Dim zFieldParam As IGPParameter = paramvalues.Element(4)
            Dim zFieldGPValue As IGPValue = pGPUtilities.UnpackGPValue(zFieldParam)
            z = zFieldGPValue.GetAsText
            Dim mFieldParam As IGPParameter = paramvalues.Element(5)
            Dim mFieldGPValue As IGPValue = pGPUtilities.UnpackGPValue(mFieldParam)
            m = mFieldGPValue.GetAsText
            ' The loop runs over the definition count, seven parameters, pairing each definition
            ' with its value at the same index.
            For i = 0 To pArray.Count - 1
                currentGPParameter = pArray.Element(i)
                currentValueParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(currentValueParameter)
                'Get the message produced by the internal validation for the parameter.
                pGPmessage = gpMessages.GetMessage(i)
                ' Empty values are skipped, so only the framework's own message stands for them.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        'Perform the validations for the input featureclass
                        If pGPUtilities.Exists(pGPValue) Then
                            ' Dataset paths can hold %-delimited variables, which ET_DecodeVars
                            ' expands before the text is used.
                            d = pGPValue.GetAsText()
                            If d.Contains("%") Then
                                d = ET_Utils.ET_DecodeVars(d)
                            End If
                        End If

                    ElseIf i = 1 Then
                        'Perform the validations for the output
                        Dim DatasetNm As String
                        DatasetNm = pGPValue.GetAsText
                        If DatasetNm.Contains("%") Then
                            DatasetNm = ET_Utils.ET_DecodeVars(DatasetNm)
                        End If
                        ' Classifies the output location by its path; an empty result leaves the
                        ' output parameter untouched, while a non-empty value that is neither a
                        ' shapefile nor a geodatabase is rejected below.
                        Dim pathDstName As String = UsedInGP.ET_DatasourceTypeDetail(DatasetNm)

                        If pathDstName <> String.Empty Then
                            Dim inGPParameter As IGPParameter = paramvalues.Element(0)
                            Dim inGPValue As IGPValue = pGPUtilities.UnpackGPValue(inGPParameter)

                            ' The output schema is taken from the input dataset at index 0, not
                            ' from the output; if that cannot be decoded the loop stops and the
                            ' messages so far are returned.
                            parameterOutDETable = pGPUtilities.DecodeDETable(inGPValue)
                            If (parameterOutDETable Is Nothing) Then
                                Exit For
                            End If
                            outDEFeatureClass = parameterOutDETable

                            outputFields = parameterOutDETable.Fields

                            'Make a copy of the output fields
                            pClone = outputFields
                            ' Working on a clone keeps the field conversion and the ET_ID addition
                            ' from touching the input's own field collection.
                            explodeFields = pClone.Clone

                            'Get the Z and M field indexes
                            inZValueFieldIndex = explodeFields.FindField(z)
                            inMValueFieldIndex = explodeFields.FindField(m)

                            newFields = Nothing

                            Select Case pathDstName

                                ' Shapefile output needs the fields rewritten into
                                ' dBASE-compatible form.
                                Case "Shapefile" ' If shapefile then tranform schema fields
                                    Dim pFields As IFields
                                    pFields = explodeFields
                                    newFields = UsedInGP.ET_ConvertToDbfFields2(pFields, Nothing)

                                Case "PGDB", "FGDB"
                                    'Check if the output feature class Name exist or not
                                    ' and that extension isn't used (replace it with geodatabase table extension instead)
                                    Dim reworkFcName As Boolean = True
                                    ' The flag goes in as True and is read again after the call;
                                    ' an existing name that returns False puts an error on the
                                    ' output parameter and stops validation.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(DatasetNm, reworkFcName) Then
                                        If Not reworkFcName Then
                                            gpMessages.ReplaceError(i, 2, currentGPParameter.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If


                                    ' Then transfrom schema fields
                                    Dim pFields As IFields
                                    pFields = explodeFields
                                    ' Geodatabase output gets its own conversion of the same
                                    ' cloned fields.
                                    newFields = UsedInGP.ET_ConvertToPGDBFields2(pFields)


                                Case Else ' Unsupported datasource type
                                    ' Any other workspace kind is reported on the output
                                    ' parameter, and the schema is not packed.
                                    gpMessages.ReplaceError(i, 2, currentGPParameter.DisplayName + " Unsupported output workspace")
                                    Exit For
                            End Select

                            'Set the outfields as the explode fields
                            If Not (newFields Is Nothing) Then
                                explodeFields = newFields
                            End If

                            'Add the ET_ID field if not present
                            Order_Field = explodeFields.FindField("ET_ID")
                            If Order_Field = -1 Then
                                newFieldEdit = New Field
                                newFieldEdit.Name = "ET_ID"
                                newFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                explodeFields.AddField(newFieldEdit)
                            End If

                            'Set the properties of output
                            pClone = pGPValue
                            outGPVal = pClone.Clone
                            outFeatureClass = outGPVal
                            ' The output is always declared as polylines, whatever the geometry of
                            ' the input.
                            outFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline


                            ' Both flags start True and are cleared only when the matching field
                            ' name was not found in the fields.
                            hasZ = True
                            hasM = True

                            If inZValueFieldIndex = -1 Then
                                hasZ = False
                            End If

                            If inMValueFieldIndex = -1 Then
                                hasM = False
                            End If

                            outFeatureClass.HasZ = hasZ
                            outFeatureClass.HasM = hasM

                            parameterOutDETable = outFeatureClass
                            ' Fields are set through the IDETable view of the same object whose
                            ' shape type and Z/M flags were just set.
                            parameterOutDETable.Fields = explodeFields

                            outGPVal = parameterOutDETable

                            ' Packing writes the derived schema back into the output parameter
                            ' value, which the framework then sees as the validated output.
                            pGPUtilities.PackGPValue(outGPVal, currentValueParameter)

                        End If

                    ElseIf i = 2 Then

                    ElseIf i = 3 Then

                    ElseIf i = 4 Then

                    ElseIf i = 5 Then

                    ElseIf i = 6 Then

                    End If
                End If
            Next i
            'Return the message produced by the validations.
            Return gpMessages
        Catch ex As Exception
            ' Any exception becomes one error message made from Err.Description, and the messages
            ' gathered so far are still returned.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gpMessages
        End Try
    End Function


    ' Executes the Geoprocessing function 
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Collects every parameter as text, checks the overwrite setting, then delegates the real
        ' work to an external command runner; it reports failures through message instead of
        ' throwing.
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim parameter As IGPParameter
        Dim polylineIDField As String = String.Empty
        Dim orderField As String
        Dim zFieldIndex As Integer
        Dim mFieldIndex As Integer
        Try
            ' store the parameters values
            pArray = paramvalues
            'Gettting The input featureclass value 
            parameter = pArray.Element(0)
            ' Each value may arrive as a model variable, so it is unpacked first; this same
            ' pattern repeats for every parameter below.
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim queryFilter As IQueryFilter = Nothing
            ' The input layer is decoded into its feature class, which is later used for field
            ' lookups and for the input path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, queryFilter)
            'Getting the Polyline shape output value 
            parameter = pArray.Element(1)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOutputFeatureClass As String = pGPValue.GetAsText()
            ' Delete the ouput Feature class if it already exists
            Dim gpSettings As IGeoProcessorSettings
            ' The overwrite choice comes from the environment manager's geoprocessor settings.
            gpSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning only when overwriting is allowed;
            ' otherwise an error is added and Execute returns before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput Then
                    message.AddWarning(sOutputFeatureClass + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutputFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            'Getting the Polyline ID Field Value
            parameter = pArray.Element(2)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The polyline ID field name is read as plain text and later placed in the command
            ' without added quotes.
            polylineIDField = pGPValue.GetAsText()
            'Getting The Order Field Value
            parameter = pArray.Element(3)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            orderField = pGPValue.GetAsText()
            'Getting the Z Value Field
            parameter = pArray.Element(4)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim zField As String = pGPValue.GetAsText()

            ' If the chosen Z field is the geometry field, its name is replaced by the token
            ' "Features"; any other name, or one not found, is passed on unchanged.
            zFieldIndex = inputFeatureClass.FindField(zField)
            If zFieldIndex <> -1 Then
                Dim pFld As IField
                pFld = inputFeatureClass.Fields.Field(zFieldIndex)
                If pFld.Type = esriFieldType.esriFieldTypeGeometry Then
                    zField = "Features"
                End If
            End If

            'Getting the M Value Field
            parameter = pArray.Element(5)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim mField As String = pGPValue.GetAsText()

            ' Same substitution for M: choosing Shape sends "Features", so the runner takes M
            ' values from the point geometry.
            mFieldIndex = inputFeatureClass.FindField(mField)
            If mFieldIndex <> -1 Then
                Dim pFld As IField
                pFld = inputFeatureClass.Fields.Field(mFieldIndex)
                If pFld.Type = esriFieldType.esriFieldTypeGeometry Then
                    mField = "Features"
                End If
            End If

            'Getting the link Field Value
            parameter = pArray.Element(6)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim linkField As String = pGPValue.GetAsText()

            Dim sErrCheckLogfile As String = "Check log file for details."

            Dim sToolName As String = "PointsToPolylines"
            ' Paths and optional field names are wrapped in double quotes so each stays a single
            ' token in the space-separated command, even when empty or containing spaces.
            Dim sInFeatureClass As String = """" & UsedInGP.ET_GetDatasetPath(inputFeatureClass) & """"
            Dim sOutFeatureClass As String = """" & sOutputFeatureClass & """"
            orderField = """" & orderField & """"
            zField = """" & zField & """"
            mField = """" & mField & """"
            linkField = """" & linkField & """"

            ' Argument order is tool name, input, output, ID, order, Z, M, link. For example,
            ' input P, output Q, ID ROUTE, order SEQ, Z set to Shape, M MVAL and link LNK give:
            ' PointsToPolylines "P" "Q" ROUTE "SEQ" "Features" "MVAL" "LNK".
            Dim sCommand As String = sToolName & " " & sInFeatureClass & " " & sOutFeatureClass & " " & polylineIDField & " " & orderField & " " & zField & " " & mField & " " & linkField
            'Execute The Points To polyline tool using the command string here. 
            Dim sucess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCommand)

            ' The runner reports only success or failure, so details must come from its log file,
            ' which the error text points the user to.
            If Not sucess Then
                message.AddError(2, "Error occured in " & sToolName & sErrCheckLogfile)
            End If
        Catch ex As Exception
            ' Exceptions anywhere in Execute, including a missing input feature class, are turned
            ' into one error message rather than being thrown to the geoprocessor.
            message.AddError(2, "Point To Polyline  error: " + Err.Description)
        End Try

    End Sub

#End Region
#End Region
End Class
