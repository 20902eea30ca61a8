' Defines a geoprocessing tool that snaps the polylines of an input layer to the features of a
' reference layer and writes the result to a new feature class; an external routine does the
' snapping itself. ParameterInfo declares eight parameters in a fixed order, and both Validate and
' Execute find them only by that index. Validate compares the coordinate systems of the two
' layers, rejects a negative tolerance and builds the output schema shown to the user. Execute
' unpacks the values, deletes or keeps an existing output, and sends one command line to
' LORBEVAN_RunFunction. The fields pArray and pGPValue are shared state: Execute assigns the
' run-time values to pArray, and Validate rebuilds pArray only when it is Nothing.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem


Public Class LORBEVANSnapPolylines
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Holds the parameter value currently being inspected. Validate and Execute both overwrite it
    ''' at every step, so it carries no meaning from one call to the next.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate uses this list as its set of parameter definitions and fills it from ParameterInfo
    ''' when it is empty. Execute assigns the run-time values to it.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' Shared helper for unpacking, decoding, packing, checking the existence of and deleting
    ''' geoprocessing values.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' ET_AllowBackground decides background execution each time this property is read. The setter
    ''' discards whatever is assigned, so the host cannot change the answer.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            'ignore
        End Set
    End Property
    
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return ("Snap Polylines")
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(59)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return (1119)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the running application's folder rather than at a
            ' fixed path.
            Return (My.Application.Info.DirectoryPath & "\ETGeoWizards.chm")
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return ("LORBEVANSnapPolylines.xml")
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return ("LORBEVANSnapPolylines")
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer

        Return Nothing

    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed

        Return True

    End Function
    ''' <summary>
    ''' Builds a new array of eight parameter descriptions on every call. Their order is a contract:
    ''' 0 input, 1 reference, 2 output, 3 tolerance, 4 snap what, 5 snap to what, 6 snap to Z and 7
    ''' spatial reference from source. Validate and Execute read values by these positions.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArray As IArray = New ArrayClass

                Dim pInput_Layer As IGPParameterEdit = New GPParameterClass ' IGPParameter
                Dim pInput_Layer_domain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' This domain limits the input dataset to polyline feature classes. The reference
                ' dataset below has no domain, so it accepts any geometry type.
                pInput_Layer_domain.AddType(esriGeometryType.esriGeometryPolyline)
                With pInput_Layer
                    .DataType = New GPFeatureLayerType
                    .Domain = pInput_Layer_domain
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArray.Add(pInput_Layer)

                pInput_Layer = New GPParameterClass
                With pInput_Layer
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Reference dataset"
                    .Enabled = True
                    .Name = "reference_dataset"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArray.Add(pInput_Layer)

                '-------------------------------------------------------------------------
                Dim pFeatureClass As IGPParameterEdit3 = New GPParameterClass
                ' Output parameter. Validate later replaces its value with a clone that carries
                ' the input's shape type and fields.
                With pFeatureClass
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArray.Add(pFeatureClass)

                Dim pResampleVal As IGPParameterEdit = New GPParameterClass
                With pResampleVal
                    ' The tolerance is a Double. Validate rejects negative values, so only zero or
                    ' positive values pass validation.
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Snap Tolerance"
                    .Enabled = True
                    .Name = "snap_tolerance"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamArray.Add(pResampleVal)

                Dim pResampleMeth As IGPParameterEdit = New GPParameterClass
                With pResampleMeth
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Snap what"
                    .Enabled = True
                    .Name = "snap_what"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    ' The coded domain restricts the choice to four strings, which Execute passes
                    ' on unchanged as one token of the command line.
                    Dim pResampleCodedDom As IGPCodedValueDomain = New GPCodedValueDomain
                    pResampleCodedDom.AddStringCode("Node", "Node")
                    pResampleCodedDom.AddStringCode("Vertex", "Vertex")
                    pResampleCodedDom.AddStringCode("Edge", "Edge")
                    pResampleCodedDom.AddStringCode("All", "All")
                    .Domain = pResampleCodedDom
                End With

                pParamArray.Add(pResampleMeth)
                '------------------------------------------------------------------
                Dim pResampleType As IGPParameterEdit = New GPParameterClass
                With pResampleType
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Snap To What"
                    .Enabled = True
                    .Name = "snap_to_what"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    ' Only two choices are offered here: Vertex or All.
                    Dim pResampleCodedDom As IGPCodedValueDomain = New GPCodedValueDomain
                    pResampleCodedDom.AddStringCode("Vertex", "Vertex")
                    pResampleCodedDom.AddStringCode("All", "All")

                    .Domain = pResampleCodedDom
                End With

                pParamArray.Add(pResampleType)
                '------------------------------------------------------------------

                Dim p_snap_to_Z_Value As IGPParameterEdit = New GPParameterClass
                With p_snap_to_Z_Value
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Snap to Z"
                    .Enabled = True
                    .Name = "snap_to_Z"
                    ' Both Boolean flags are optional, and Execute reads them through
                    ' IGPBoolean.Value.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                pParamArray.Add(p_snap_to_Z_Value)

                Dim pSpatialRef_Value As IGPParameterEdit = New GPParameterClass
                With pSpatialRef_Value
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Spatial Ref From Source"
                    .Enabled = True
                    .Name = "spatial_ref_from_source"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                pParamArray.Add(pSpatialRef_Value)

                IGPFunction_ParameterInfo = pParamArray
            Catch
                ' Any failure while building the list makes the property return Nothing instead of
                ' a partial array.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks first, then adds tool-specific checks for each parameter. When
    ''' asked, it also rewrites the output value so the dialog shows the expected schema. Problems
    ''' go into the message set rather than being thrown.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim pInPolygonFeatureClass As IFeatureClass = Nothing
        Dim pOutErrPtFL As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessagesClass
        Try
            ' The definitions are built once and then cached. After Execute has run, pArray holds
            ' the run-time values and is used as it is.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If
            ' InternalValidate gives one message per parameter, so GetMessage(i) and
            ' ReplaceError(i, ...) below refer to the same parameter as index i.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                Dim parameter As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim paramvar As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                pGPMessage = pGPMessages.GetMessage(i)
                Dim InputValue As String

                ' Parameters without a value are skipped, so unfilled or optional inputs raise no
                ' tool-specific errors here.
                If Not pGPValue.IsEmpty Then
                    'Source Dataset
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            InputValue = pGPValue.GetAsText
                            If InputValue.Contains("%") Then
                                InputValue = ET_DecodeVars(InputValue)
                            End If
                            ' The decoded input class is kept in pInPolygonFeatureClass for the
                            ' coordinate system check at index 1. This works because the loop
                            ' visits index 0 before index 1.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInPolygonFeatureClass, Nothing)
                        End If
                        'Reference Dataset
                    ElseIf i = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            InputValue = pGPValue.GetAsText
                            If InputValue.Contains("%") Then
                                InputValue = ET_DecodeVars(InputValue)
                            End If
                            ' pOutErrPtFL receives the decoded reference class, which is compared
                            ' with the input below.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pOutErrPtFL, Nothing)

                            ' The comparison only runs when the input dataset resolved to a class.
                            ' Otherwise the reference passes without this check.
                            If Not pInPolygonFeatureClass Is Nothing Then
                                Dim pin_pline_ds As IGeoDataset = CType(pInPolygonFeatureClass, IGeoDataset)
                                Dim pin_pline_SR As ISpatialReference = pin_pline_ds.SpatialReference
                                pin_pline_ds = CType(pOutErrPtFL, IGeoDataset)
                                Dim pin_pline2_SR As ISpatialReference = pin_pline_ds.SpatialReference

                                ' When the two coordinate systems differ, the reference
                                ' parameter's message is replaced with an error.
                                If Not ET_CompareGCS(pin_pline_SR, pin_pline2_SR) Then
                                    pGPMessages.ReplaceError(i, 2, ("The input and reference datasets should have the same Geographic Coordinate System."))
                                End If

                            End If
                        End If

                    ElseIf i = 2 Then 'output feature class
                        ' Variables marked with % in the output path are expanded before the data
                        ' source type is worked out.
                        Dim OutfcName As String = pGPValue.GetAsText
                        If OutfcName.Contains("%") Then
                            OutfcName = ET_DecodeVars(OutfcName)
                        End If
                        Dim OutDatasourcetype As String = ET_DatasourceTypeDetail(OutfcName)
                        ' An empty type means the output location was not recognised, and the
                        ' schema update is skipped.
                        If OutDatasourcetype <> String.Empty Then
                            'check for 'feature type' conversion for shapefile and PGDB
                            Dim inParameter As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim pGPipointFCorTableValue As IGPValue = pGPUtilities.UnpackGPValue(inParameter)
                            Dim pDETable As IDETable
                            ' The output schema is taken from the input dataset's value at index
                            ' 0, decoded as a data element table. If that decode gives Nothing,
                            ' Exit For ends the whole loop, so the tolerance at index 3 is not
                            ' checked in that pass.
                            pDETable = pGPUtilities.DecodeDETable(pGPipointFCorTableValue)

                            If pDETable Is Nothing Then
                                Exit For
                            End If
                            Dim pIDEFeatureClass As IDEFeatureClass = CType(pDETable, IDEFeatureClass)

                            'create output fields using source feature class fields as template
                            Dim inFields As IFieldsEdit = CType(pDETable.Fields, IFieldsEdit)
                            Dim pFieldsClone As IClone = inFields
                            ' The field set is cloned so that the conversions and additions below
                            ' do not change the input's own field collection.
                            Dim outGPFields As IFieldsEdit = CType(pFieldsClone.Clone, IFieldsEdit)

                            'validate output field name
                            Dim pOutFields As IFields = Nothing
                            ' Shapefile, PGDB and FGDB are the recognised types, and each converts
                            ' the cloned fields with its own helper. Any other type puts an
                            ' unsupported-workspace error on the output parameter.
                            If OutDatasourcetype = "Shapefile" Then
                                pOutFields = ET_ConvertToDbfFields2(CType(outGPFields, IFields), Nothing)
                            ElseIf OutDatasourcetype = "PGDB" Or OutDatasourcetype = "FGDB" Then
                                Dim validObjectName As Boolean = True
                                ' For geodatabases the name is checked first. If the class exists
                                ' and its name is reported invalid, the loop stops with an error
                                ' on the output parameter.
                                If ET_DoesPGDBFeatureClassExist(OutfcName, validObjectName) Then
                                    If Not validObjectName Then
                                        pGPMessages.ReplaceError(i, 2, parameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pOutFields = ET_ConvertToPGDBFields2(CType(outGPFields, IFields))
                            Else
                                pGPMessages.ReplaceError(2, 2, parameter.DisplayName & " Unsupported output workspace")
                            End If
                            ' If a conversion returns Nothing, the unconverted clone stays in
                            ' place.
                            If Not pOutFields Is Nothing Then outGPFields = CType(pOutFields, IFieldsEdit)

                            Dim fldIndex As Long
                            ' FindField returns -1 when a name is absent, so ET_ID and ET_Status
                            ' are each added at most once. For example, an input that already has
                            ' ET_ID but no ET_Status gains only the string field.
                            fldIndex = outGPFields.FindField("ET_ID")
                            If fldIndex = -1 Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                outGPFields.AddField(CType(pField, IField))
                            End If
                            fldIndex = outGPFields.FindField("ET_Status")
                            If fldIndex = -1 Then
                                Dim pField As IFieldEdit = New Field
                                pField.Name = "ET_Status"
                                pField.Type = esriFieldType.esriFieldTypeString
                                outGPFields.AddField(CType(pField, IField))
                            End If

                            Dim pClone As IClone = pGPValue
                            ' The output value is cloned, given the input's shape type and the
                            ' prepared fields, then packed back into the parameter so the host
                            ' sees the schema the tool will produce.
                            Dim pNewGPValue As IGPValue = CType(pClone.Clone, IGPValue)
                            Dim pIDEFeatureClass2 As IDEFeatureClass = CType(pNewGPValue, IDEFeatureClass)
                            pIDEFeatureClass2.ShapeType = pIDEFeatureClass.ShapeType

                            pDETable = CType(pIDEFeatureClass2, IDETable)
                            pDETable.Fields = CType(outGPFields, IFields)
                            pNewGPValue = pDETable
                            pGPUtilities.PackGPValue(pNewGPValue, paramvar)
                        End If

                    ElseIf i = 3 Then
                        ' The text from GetAsText is converted implicitly to Double. Text that is
                        ' not a number throws and is reported by the Catch block. Zero passes,
                        ' while -1 gets an error.
                        Dim m_Distance As Double = pGPValue.GetAsText
                        If m_Distance < 0 Then
                            pGPMessages.ReplaceError(i, 2, (parameter.DisplayName & ":  Negative values are not allowed!"))
                        End If

                    End If
                End If
            Next i
            IGPFunction_Validate = pGPMessages
        Catch ex As Exception
            ' Any exception becomes a single general error added to the messages, and the messages
            ' are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pGPMessages
        End Try
    End Function
     

    ''' <summary>
    ''' Reads the eight parameters by position and guards an existing output. It then packs
    ''' everything into one space-separated command for LORBEVAN_RunFunction, which does the actual
    ''' snapping. Failures are reported through message rather than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Dim pInputSnap As IFeatureClass = Nothing
        Try
            Dim inParam As IGPParameter
            ' From here on, pArray holds the run-time values, replacing the cached definitions
            ' that Validate used.
            pArray = paramvalues

            inParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = inParam.Value
            ' Values supplied through model variables are unpacked to their concrete value before
            ' decoding.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)

            inParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputSnap, Nothing)

            inParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim p_out_error_point_compare As String = pGPValue.GetAsText

            Dim pGPEnvManager = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when the environment allows overwriting.
            ' Otherwise the tool stops with an error before any work starts.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvManager.OverwriteOutput Then
                    message.AddWarning(p_out_error_point_compare & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, p_out_error_point_compare & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            inParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Element 3 is the snap tolerance. As in Validate, its text is converted implicitly to
            ' Double.
            Dim m_Distance As Double = pGPValue.GetAsText

            inParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Element 4 holds the "Snap what" choice (Node, Vertex, Edge or All) in
            ' m_SnapTolerance. Element 5 below holds the "Snap to what" choice in m_SnapWHAT.
            Dim m_SnapTolerance As String = pGPValue.GetAsText

            inParam = CType(pArray.Element(5), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim m_SnapWHAT As String = pGPValue.GetAsText

            inParam = CType(pArray.Element(6), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The optional flags are cast to IGPBoolean, and their Value is read directly.
            Dim m_Snap_to_Z As IGPBoolean = CType(pGPValue, IGPBoolean)
            Dim pSnapZ As Boolean = m_Snap_to_Z.Value

            inParam = CType(pArray.Element(7), IGPParameter)
            pGPValue = inParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim m_spatial_ref_from_source As IGPBoolean = CType(pGPValue, IGPBoolean)
            Dim pSpatial_ref_from_source As Boolean = m_spatial_ref_from_source.Value

            Dim pSTRErrorMessage As String = "Check log file for details."
            Dim pSTRToolName As String = "SnapPolylines"

            ' Paths are wrapped in double quotes so that a path containing spaces stays one token.
            ' The tolerance, the choices and the flags are appended without quotes.
            Dim pSTRInput As String = """" & ET_GetDatasetPath(pInputFeatureClass) & """"
            Dim pSTRInput_reference As String = """" & ET_GetDatasetPath(pInputSnap) & """"
            Dim pSTRoutput_feature_class As String = """" & p_out_error_point_compare & """"
            ' The tokens follow the parameter order. For example, tolerance 2.5, Node, Vertex,
            ' snap to Z off and source reference on give SnapPolylines "in" "ref" "out" 2.5 Node
            ' Vertex False True. The Double is written in the current culture's number format and
            ' the Booleans as True or False.
            Dim pSTRCMD As String = pSTRToolName & " " & pSTRInput & " " & pSTRInput_reference & " " & pSTRoutput_feature_class & " " & m_Distance & " " & m_SnapTolerance & " " & m_SnapWHAT & " " & pSnapZ & " " & pSpatial_ref_from_source
            Dim pSuccess As Boolean = LORBEVAN_RunFunction(pSTRCMD)

            ' A False result only adds an error pointing to the log. Nothing already written is
            ' removed.
            If pSuccess = False Then
                message.AddError(2, "Error occured in " & pSTRToolName & pSTRErrorMessage)
            End If

        Catch ex As Exception
            ' Exceptions from unpacking, deleting or running are reported as one error containing
            ' the exception text.
            message.AddError(2, "Point Distance error: " & Err.Description)
        End Try
    End Sub
End Class
