' Registers a geoprocessing tool that computes the length of polygon or polyline features and
' writes it into a numeric field of the input feature class. ParameterInfo defines five positional
' parameters: input layer, optional calculation spatial reference, optional output units, optional
' length field, and a derived output feature class. Validate runs the framework's internal
' validation first, then replaces messages and adds the length field to a cloned schema for the
' derived output. Execute reads the same positions, fills in defaults for blank units and field,
' and hands the work to LORBEVANFunctions.ET_CalcLength. Both methods share the pArray, pGPValue
' and pGPUtilities fields, and they index parameters by position, so the order built in
' ParameterInfo must not change.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Implements IGPFunction for the tool contract and IGPToolBackground so the framework can ask
''' whether the tool may run in the background.
''' </summary>
Public Class LORBEVANCalculateLength
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, IGPToolBackground


#Region "IGPToolBackground"
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter below discards any assigned value, so ETCommon.ET_AllowBackground alone
            ' decides background execution.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#End Region


    ' Object to contain the parameters received from the dialog
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Holds parameter definitions, built lazily by Validate, but Execute overwrites it with the
    ''' runtime values array; Validate assumes its Count matches paramvalues element by element.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' One GPUtilities instance serves every unpack, decode, pack and existence check in Validate
    ''' and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass()


    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        'Name as shown in the dialog title bar.
        Get
            Return "Calculate Length"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        'Full Name (CLSID) - Tool name recorded in the Results.
        Get
            ' Delegates to LORBEVANUtils.CreateFunctionNames; the returned object must implement
            ' IName or this cast throws.
            Return CType(LORBEVANUtils.CreateFunctionNames(38), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        'Get the help context id’s for each parameter (for F1 help). 
        Get
            Return 1139
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        'Get the help file to provide help for this tool (for F1 help). 
        Get
            ' Builds the help path from the running application's directory, so the help file must
            ' sit beside the executable; the value is returned through the property name rather
            ' than Return.
            HelpFile = My.Application.Info.DirectoryPath + "\" + "VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        'Location and Name of the metadata file.
        Get
            Return "LORBEVANCalculateLength.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        'Programatic name of the tool - qualifies as the name of the toolset in the model.
        Get
            Return "LORBEVANCalculateLength"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed unconditionally; no license check is made here.
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        'Selecting columns
        'Define the output parameters.
        'For input of type field - redefine the dependency to the appropriate parameter (i.e.. not the default to this tool but to the one that defines the outpt of the layers. 
        Get
            ' This UID is later assigned as the ControlCLSID of the length-field parameter,
            ' choosing which control edits it.
            Dim colUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
            Try
                colUID.Value() = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                Dim pOutParams As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                'Need to define dependency. Otherwise will provide error on not specifine the tables dependency. Which parameter drives the field
                'Input Dataset Param
                Dim pInParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Restricts the input layer to polygon and polyline geometry, the two types whose
                ' length the tool computes.
                Dim pDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                pDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                pDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)

                ' Parameter index 0: the required input feature layer that every later parameter
                ' depends on.
                pInParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pInParam.Domain = pDomain
                pInParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pInParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pInParam.DisplayName = "Input Dataset"
                pInParam.Name = "input_dataset"
                pInParam.Enabled = True
                pInParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pOutParams.Add(pInParam)

                ' Parameter index 1: optional spatial reference; when left empty, Execute falls
                ' back to the input dataset's own reference.
                pInParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pInParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPSpatialReferenceType
                pInParam.Value = New ESRI.ArcGIS.Geoprocessing.GPSpatialReference
                pInParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pInParam.DisplayName = "Calculations spatial reference"
                pInParam.Enabled = True
                pInParam.Name = "calc_spatial_reference"
                pInParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pOutParams.Add(pInParam)

                ' Parameter index 2: optional unit name, limited to the coded values below.
                pInParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pInParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType
                pInParam.Value = New ESRI.ArcGIS.Geoprocessing.GPString
                pInParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pInParam.DisplayName = "Output units"
                pInParam.Enabled = True
                pInParam.Name = "output_units"
                pInParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                ' Depending on input_dataset makes the framework revalidate this parameter
                ' whenever the input layer changes.
                pInParam.AddDependency("input_dataset")

                Dim pCodedValDom As ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomain
                pCodedValDom.AddStringCode("Meters", "Meters")
                pCodedValDom.AddStringCode("Kilometers", "Kilometers")
                pCodedValDom.AddStringCode("Feet", "Feet")
                pCodedValDom.AddStringCode("Miles", "Miles")
                pCodedValDom.AddStringCode("Yards", "Yards")
                pCodedValDom.AddStringCode("Inches", "Inches")
                pCodedValDom.AddStringCode("Centimeters", "Centimeters")
                pCodedValDom.AddStringCode("Millimeters", "Millimeters")
                ' The empty code lets the user leave units blank; Execute then substitutes
                ' "Meters".
                pCodedValDom.AddStringCode("", "")
                pInParam.Domain = pCodedValDom

                pOutParams.Add(pInParam)

                pInParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Parameter index 3: the field that receives the length, restricted by the domain
                ' below to small integer, integer, single and double fields.
                pInParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldType
                Dim pFldDomain As ESRI.ArcGIS.Geoprocessing.IGPFieldDomain = New GPFieldDomainClass
                pFldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pFldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pFldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pInParam.Domain = pFldDomain
                pInParam.Value = New ESRI.ArcGIS.Geodatabase.Field
                pInParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pInParam.DisplayName = "Length field"
                pInParam.Enabled = True
                ' The dependency makes the field list come from the input dataset's schema rather
                ' than from this tool.
                pInParam.AddDependency("input_dataset")
                pInParam.Name = "length_field"
                pInParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pInParam.ControlCLSID = colUID
                pOutParams.Add(pInParam)

                'Output Dataset Param
                pInParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Parameter index 4: derived output; Validate packs a clone of the input carrying
                ' the length field into it so the field is visible to model steps that follow.
                pInParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pInParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass()
                pInParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pInParam.DisplayName = "Output Feature Class"
                pInParam.Enabled = True
                pInParam.Name = "out_feature_class"
                pInParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived
                pOutParams.Add(pInParam)

                ParameterInfo = pOutParams
            Catch ex As Exception
                ' Any exception while building the definitions makes the property return Nothing
                ' instead of a partial array.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Validates parameters, adjusting messages by parameter index and updating the derived output
    ''' schema; it returns messages instead of throwing.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pInputFClass As IFeatureClass = Nothing
        Dim i As Integer
        Dim pMsg As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages()

        Dim pParam As IGPParameter
        Dim pValue As IGPValue
        Dim sMessage As String = String.Empty


        Try
            ' Definitions are built once and cached in pArray for later calls.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' Produces one message per parameter; the custom checks below replace entries at the
            ' same index, so message and parameter positions must align.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Iterates in ascending order, so index 0 always runs before index 1 and has already
            ' set pInputFClass when the spatial reference is checked.
            For i = 0 To (pArray.Count - 1)
                pParam = CType(pArray.Element(i), IGPParameter)
                Dim pParamValues As IGPParameter
                pParamValues = CType(paramvalues.Element(i), IGPParameter)
                ' Stores the unpacked value in the shared pGPValue field, overwritten on each
                ' iteration.
                pGPValue = pGPUtilities.UnpackGPValue(pParamValues)
                pMsg = pMessages.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    Select Case i

                        Case 0
                            'Define Input Feature Class
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim varValue As String = pGPValue.GetAsText
                                If varValue.Contains("%") Then
                                    varValue = ET_Utils.ET_DecodeVars(varValue)
                                End If
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFClass, Nothing)
                            End If
                            ' Cloning the value keeps field additions on a copy, so the schema
                            ' seen by the input parameter is not changed.
                            Dim pInputDS As IClone = CType(pGPValue, IClone)
                            Dim pInValue As IGPValue = CType(pInputDS.Clone, IGPValue)
                            Dim pInPointTable As IDETable = pGPUtilities.DecodeDETable(pInValue)

                            If Not pInPointTable Is Nothing Then
                                ' update output field
                                Dim pPFields As IFieldsEdit = CType(pInPointTable.Fields, IFieldsEdit)
                                ' Reads the length-field parameter directly by index 3 while
                                ' processing index 0.
                                Dim pOutFieldParam As IGPParameter = CType(paramvalues.Element(3), IGPParameter)
                                Dim pOutFieldName As IGPValue = pGPUtilities.UnpackGPValue(pOutFieldParam)
                                Dim pFieldIndex As Integer
                                ' With no field chosen, the default "ET_Length" Double field is
                                ' added to the cloned schema if missing, matching the default
                                ' Execute applies.
                                If pOutFieldName.IsEmpty Then
                                    'Default value
                                    pFieldIndex = pPFields.FindField("ET_Length")
                                    If pFieldIndex = -1 Then
                                        'If the Default in->out not exists in the table then ADD it
                                        Dim pField As IFieldEdit = New Field
                                        pField.Name = "ET_Length"
                                        pField.Type = esriFieldType.esriFieldTypeDouble
                                        pPFields.AddField(pField)
                                    End If
                                Else
                                    Dim sOutFieldName As String = pOutFieldName.GetAsText
                                    pFieldIndex = pInPointTable.Fields.FindField(sOutFieldName)
                                    If pFieldIndex = -1 Then
                                        'If the in->out not exists in the table then ADD it
                                        pMessages.ReplaceWarning(3, "Field not found. New field will be created.")
                                        Dim pField As IFieldEdit = New Field
                                        pField.Name = sOutFieldName
                                        pField.Type = esriFieldType.esriFieldTypeDouble
                                        pPFields.AddField(pField)
                                    Else
                                        Dim pField As IField = pInPointTable.Fields.Field(pFieldIndex)
                                        ' Any existing field that is not Double gets a warning;
                                        ' the field domain still allows integer and single types,
                                        ' so the check is only a warning.
                                        If pField.Type <> esriFieldType.esriFieldTypeDouble Then
                                            pMessages.ReplaceWarning(3, "The selected field is not of Double type. The value will be rounded.")
                                        End If
                                    End If
                                End If

                                ' update output field values
                                pInPointTable.Fields = CType(pPFields, IFields)

                                Dim pLengthFieldParam As IGPParameter = CType(paramvalues.Element(4), IGPParameter)
                                ' Packs the cloned table into the derived output parameter at
                                ' index 4.
                                pGPUtilities.PackGPValue(pInValue, pLengthFieldParam)
                            End If

                        Case 1
                            'Define Coordinate System
                            'First chech for FGDBVariable then for SpatialReferense
                            If TypeOf pGPValue Is IGPVariable Then
                                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                            End If

                            Dim pGPSpRef As IGPSpatialReference = CType(pGPValue, IGPSpatialReference)
                            Dim pInputSpaRef As ISpatialReference = pGPSpRef.SpatialReference
                            If Not pInputFClass Is Nothing Then
                                Dim pInGDSV As IGeoDataset = CType(pInputFClass, IGeoDataset)
                                Dim pInGDSVSpaRef As ISpatialReference = pInGDSV.SpatialReference
                                ' A spatial reference whose geographic coordinate system differs
                                ' from the input's is reported as an error on this parameter.
                                If Not ETCommon.ET_CompareGCS(pInGDSVSpaRef, pInputSpaRef) Then
                                    pMessages.ReplaceError(i, 2, "The Calculate Spatial reference should have the same Geographic Coordinate System as the input datasets.")
                                Else
                                    'Geographic and UNKNOWN types need to warn the user for Piped CS and PROJECTED for Geographic CS 
                                    If TypeOf pInputSpaRef Is IGeographicCoordinateSystem Then
                                        pMessages.ReplaceWarning(i, "The selected Coordinate System is Geographic, the results for the Length will be in decimal degrees!!!")
                                    ElseIf TypeOf pInputSpaRef Is IUnknownCoordinateSystem Then
                                        pMessages.ReplaceWarning(i, "UNKNOWN Coordinate System, the results for the Length will be in the units of the dataset.")
                                    End If
                                End If
                            End If

                        ' Indexes 2 to 4 have no custom checks; InternalValidate's messages stand
                        ' for them.
                        Case 2
                        Case 3
                        Case 4
                    End Select

                Else
                    'Empty Calculation Coordinate System
                    If i = 1 Then
                        If Not pInputFClass Is Nothing Then
                            Dim pInGDSV As IGeoDataset = CType(pInputFClass, IGeoDataset)
                            Dim pInGDSVSpaRef As ISpatialReference = pInGDSV.SpatialReference
                            If TypeOf pInGDSVSpaRef Is IGeographicCoordinateSystem Then
                                pMessages.ReplaceWarning(i, "Unless a PROJECTED Coordinate System is selected, the results for the Length will be in decimal degrees!!!")
                            End If
                        End If
                    End If

                End If
            Next


            Validate = pMessages

        Catch ex As Exception
            ' Exceptions are not rethrown; the error text is appended to the messages returned to
            ' the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pMessages
        End Try

    End Function


    ''' <summary>
    ''' Reads parameters by position, resolves spatial reference, units and field name with
    ''' defaults, then runs the calculation; failures are reported through message.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' This procedure is executed by the GP on the click
        Dim pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Dim bRes As Boolean
        Dim pInputFClass As IFeatureClass = Nothing

        Try

            ' From here pArray holds runtime values, so a later Validate call uses them instead of
            ' rebuilding ParameterInfo.
            pArray = paramvalues

            Dim pGPParam As IGPParameter
            Dim pInputDataset As String
            Dim pNewCS As String

            pGPParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParam.Value
            ' Model variables at any position are unpacked before use, the same pattern repeated
            ' for each parameter below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            'Define Input Feature Class
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFClass, Nothing)

            pGPParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' A chosen reference with a different geographic system is not fatal here as in
            ' Validate: a warning is issued and the dataset's reference is used instead.
            If Not pGPValue.IsEmpty Then
                Dim pGPSpRef As IGPSpatialReference = CType(pGPValue, IGPSpatialReference)
                pSpaRef = pGPSpRef.SpatialReference

                Dim pInGDSV As IGeoDataset = CType(pInputFClass, IGeoDataset)
                Dim pInGDSVSpaRef As ISpatialReference = pInGDSV.SpatialReference
                If Not ETCommon.ET_CompareGCS(pInGDSVSpaRef, pSpaRef) Then
                    message.AddWarning("The Calculate Spatial reference has different Geographic Coordinate System from the input datasets.  The value will be ignored")
                    pSpaRef = pInGDSVSpaRef
                End If
            Else
                ' returns the spatial reference object of the input dataset
                Dim pInputGDS As IGeoDataset = CType(pInputFClass, IGeoDataset)
                ' Without a chosen reference, lengths are computed in the input dataset's own
                ' spatial reference.
                pSpaRef = pInputGDS.SpatialReference
            End If

            pGPParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pNewCS = pGPValue.GetAsText
            ' A blank units value, including the empty coded value, becomes "Meters".
            If Len(pNewCS) = 0 Then
                pNewCS = "Meters"
            End If

            pGPParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pInputDataset = pGPValue.GetAsText
            ' A blank field name becomes "ET_Length", the same default Validate adds to the output
            ' schema.
            If Len(pInputDataset) = 0 Then
                pInputDataset = "ET_Length"
            End If

            Dim sError As String = String.Empty
            ' ET_CalcLength reports success as a Boolean and returns its error text through
            ' sError.
            bRes = LORBEVANFunctions.ET_CalcLength(pInputFClass, pSpaRef, pNewCS, pInputDataset, sError)

            ' A False result is turned into an error message and ends the tool without throwing.
            If Not bRes Then
                message.AddError(2, "Error occured in Calculate Length function " & sError)
                Exit Sub
            End If

        Catch ex As Exception
            ' Unexpected exceptions become error messages carrying Err.Description rather than
            ' propagating to the framework.
            message.AddError(2, "Calculate Length error: " & Err.Description)
        End Try

    End Sub

End Class
