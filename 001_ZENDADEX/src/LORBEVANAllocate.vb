' Defines a geoprocessing tool that describes ten parameters, checks the values a user supplies,
' and then runs an allocation by passing one command line to LORBEVAN_RunFunction. The parameters
' are two point layers (facilities and customers), two output feature classes (links and selected
' centers), a count, three optional field choices, an optional cutoff distance and a Boolean flag.
' ParameterInfo builds the parameter list. Validate pairs each supplied value with that list by
' index, adds checks specific to this tool, and writes a fixed field schema onto both outputs.
' Execute reads the same ten values by position and joins them, in that order, into the command.
' Because all three members rely on the index of each parameter, adding or reordering one means
' changing ParameterInfo, the Select Case in Validate and every Element(n) read in Execute
' together.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
''' <summary>
''' A geoprocessing tool that checks ten parameters and then runs the allocation by handing a single
''' command line to LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANAllocate
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the most recently read or unpacked parameter value. Validate and Execute
    ''' both overwrite it, so it only means something within the current step.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Starts as Nothing. The first Validate call fills it from ParameterInfo and keeps it for
    ''' later calls. Execute replaces it with the runtime values, so any Validate call after Execute
    ''' uses those values as its definitions.
    ''' </summary>
    Private pArray As esriSystem.IArray
    ''' <summary>
    ''' One GPUtilities instance per tool object. It is shared by validation and execution for
    ''' unpacking values, checking existence, decoding layers and deleting outputs.
    ''' </summary>
    Private pGPUtilities As Geoprocessing.GPUtilities = New Geoprocessing.GPUtilitiesClass

    ''' <summary>
    ''' The value reported to the host comes from ET_AllowBackground each time it is read. The
    ''' setter discards assignments, so the host cannot change it.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Allocate"
        End Get
    End Property

    ''' <summary>
    ''' The name object comes from CreateFunctionNames, called with the fixed id 110.
    ''' </summary>
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pID As Integer = 110
            Return CreateFunctionNames(pID)
        End Get
    End Property

    ''' <summary>
    ''' Topic id looked up inside the help file that HelpFile locates.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1002
        End Get
    End Property

    ''' <summary>
    ''' The path is built from the running application's directory, so the .chm must be deployed in
    ''' that same folder.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANAllocate.xml"
        End Get
    End Property

    ''' <summary>
    ''' Internal tool name, which is separate from the DisplayName "Allocate" shown to users.
    ''' </summary>
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANAllocate"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing makes the framework use its default parameter dialog instead of a custom
    ''' one.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter, including the two outputs.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As System.Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' There is no licence check, so the tool reports itself as licensed in every case.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' A new array is built on every read. The order of the Add calls fixes the indices 0 to 9 that
    ''' Validate and Execute depend on. If any step throws, the caller receives Nothing instead of a
    ''' partial list.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' One UID object is assigned as the ControlCLSID of all three field parameters, so all
            ' three share the same control setting.
            Dim pUID As esriSystem.IUID = New esriSystem.UID
            Try
                'create a new array of parameters
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                ' This local pArray hides the class field of the same name. Building the list here
                ' leaves the cached field alone, and only Validate stores the result.
                Dim pArray As esriSystem.IArray
                pArray = New esriSystem.Array
                'facilities layer
                Dim pParam As Geoprocessing.IGPParameterEdit = New Geoprocessing.GPParameterClass
                ' The domain accepts only point geometry, so the picker offers point layers only.
                ' Parameter 1 repeats this rule for customers.
                Dim pFacilitiesFeatureClassDom As Geoprocessing.IGPFeatureClassDomain = New Geoprocessing.GPFeatureClassDomainClass
                pFacilitiesFeatureClassDom.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New Geoprocessing.GPFeatureLayerTypeClass
                pParam.Domain = pFacilitiesFeatureClassDom
                ' An empty layer value is a placeholder for the user to fill in. Validate skips it
                ' while IsEmpty is True.
                pParam.Value = New Geoprocessing.GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Facilities Dataset"
                pParam.Enabled = True
                pParam.Name = "facilities_dataset"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)
                'customers layer
                pParam = New Geoprocessing.GPParameterClass
                Dim pCustomersFeatureClassDom As Geoprocessing.IGPFeatureClassDomain = New Geoprocessing.GPFeatureClassDomainClass
                pCustomersFeatureClassDom.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New Geoprocessing.GPFeatureLayerTypeClass
                pParam.Domain = pCustomersFeatureClassDom
                pParam.Value = New Geoprocessing.GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Customers dataset"
                pParam.Enabled = True
                pParam.Name = "customers_dataset"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)
                'output links feature class
                pParam = New Geoprocessing.GPParameterClass
                ' Output 2 starts as an empty DE feature class. Validate later gives it a polyline
                ' shape type and its fields.
                pParam.DataType = New Geodatabase.DEFeatureClassTypeClass
                pParam.Value = New Geodatabase.DEFeatureClassClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Links Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_links_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)
                'output centers feature class
                pParam = New Geoprocessing.GPParameterClass
                ' Output 3 follows the same pattern as output 2, but Validate gives it a point
                ' shape type and a different field list.
                pParam.DataType = New Geodatabase.DEFeatureClassTypeClass
                pParam.Value = New Geodatabase.DEFeatureClassClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Selected Centers Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_centers_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)
                'number facilities to select
                pParam = New Geoprocessing.GPParameterClass
                ' Required long value at index 4. Validate rejects zero and anything below, and
                ' Execute passes it to the command as iNum.
                pParam.DataType = New Geoprocessing.GPLongTypeClass
                pParam.Value = New Geoprocessing.GPLongClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number facilities to select"
                pParam.Enabled = True
                pParam.Name = "number_facilities"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)
                'Facility name field
                pParam = New Geoprocessing.GPParameterClass
                pParam.DataType = New Geodatabase.FieldTypeClass
                ' The domain allows integer, single, small-integer and string fields. Double
                ' fields and every other field type are left out of the picker.
                Dim fieldDomain As IGPFieldDomain = New GPFieldDomainClass
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pParam.Domain = fieldDomain
                pParam.Value = New Geodatabase.FieldClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Facility name field"
                pParam.Enabled = True
                ' The dependency fills the field list from whichever facilities layer is chosen in
                ' parameter 0.
                pParam.AddDependency("facilities_dataset")
                pParam.Name = "facility_name_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pArray.Add(pParam)
                'Facility type field
                pParam = New Geoprocessing.GPParameterClass
                pParam.DataType = New Geodatabase.FieldTypeClass
                ' The facility type field reuses the same domain object as the facility name
                ' field, so any change to that object affects both parameters.
                pParam.Domain = fieldDomain
                pParam.Value = New Geodatabase.FieldClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Facility type field"
                pParam.Enabled = True
                pParam.AddDependency("facilities_dataset")
                pParam.Name = "facility_type_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pArray.Add(pParam)
                'Customer name field
                pParam = New Geoprocessing.GPParameterClass
                pParam.DataType = New Geodatabase.FieldTypeClass
                ' A new domain object with the same four field types is created for the customer
                ' field, so it does not share the object used by the two facility fields.
                fieldDomain = New GPFieldDomainClass
                fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                fieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pParam.Domain = fieldDomain
                pParam.Value = New Geodatabase.FieldClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Customer name field"
                pParam.Enabled = True
                ' This field list comes from the customers layer in parameter 1, not from the
                ' facilities layer.
                pParam.AddDependency("customers_dataset")
                pParam.Name = "customer_name_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pArray.Add(pParam)
                'cutoff distance (double)
                pParam = New Geoprocessing.GPParameterClass
                ' Optional double at index 8. Validate flags only values below zero. Execute
                ' substitutes 1000000000.0 when the value is empty or not numeric.
                pParam.DataType = New Geoprocessing.GPDoubleTypeClass
                pParam.Value = New Geoprocessing.GPDoubleClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Cutoff distance"
                pParam.Enabled = True
                pParam.Name = "cutoff_distance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pParam)
                ' Optional Boolean at index 9. Execute reads it as an IGPBoolean and appends its
                ' value as the last token of the command.
                pParam = New Geoprocessing.GPParameterClass
                pParam.DataType = New Geoprocessing.GPBooleanTypeClass
                pParam.Value = New Geoprocessing.GPBooleanClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Spatial Ref From Source"
                pParam.Enabled = True
                pParam.Name = "spatial_ref_from_source"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pParam)
                'return the array of parameters
                Return pArray
            Catch ex As Exception
                ' Any failure while building the list returns Nothing rather than a partial array.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' InternalValidate first runs the framework's standard checks and returns one message per
    ''' parameter, at the same index. The loop then adds checks specific to this tool, but only for
    ''' parameters with a non-empty value, and overwrites the message at that index with an error
    ''' where a check fails. The two outputs also receive their fixed schemas here, before Execute
    ''' runs.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pout_pointFeatureClass As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages
        pGPMessages = New GPMessages
        Dim pMsg As String = String.Empty
        Try
            ' The definitions are built once, on the first call, and kept in the class field for
            ' later calls.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                Dim pParameter As IGPParameter = pArray.Element(i)
                ' The definition and the supplied value are taken at the same index, which assumes
                ' both arrays use the order set in ParameterInfo.
                Dim pGPParameter As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)
                pGPMessage = pGPMessages.GetMessage(i)
                ' Empty values are skipped, so optional parameters left blank never trigger the
                ' checks below.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case Is = 0
                            ' The existence check means a name for a dataset that is not on disk
                            ' is not decoded. In that case pout_pointFeatureClass stays Nothing.
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim pDsName As String = pGPValue.GetAsText
                                If pDsName.Contains("%") Then pDsName = ET_DecodeVars(pDsName)
                                ' The facilities feature class is kept in a local variable that
                                ' the index 1 branch reads later in the same loop. This only works
                                ' because index 0 is visited before index 1.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pout_pointFeatureClass, Nothing)
                            End If
                        Case Is = 1
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim pDsName As String = pGPValue.GetAsText
                                If pDsName.Contains("%") Then pDsName = ET_DecodeVars(pDsName)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                                ' Coordinate systems are compared only when the facilities layer
                                ' was decoded in this same call. An empty or missing facilities
                                ' value skips the comparison.
                                If Not pout_pointFeatureClass Is Nothing Then
                                    Dim pDataset As IGeoDataset = pout_pointFeatureClass
                                    Dim spatRef1 As ISpatialReference = pDataset.SpatialReference
                                    pDataset = pFeatureClass
                                    Dim spatRef2 As ISpatialReference = pDataset.SpatialReference
                                    ' When ET_CompareGCS returns False, the customers message is
                                    ' replaced with a severity 2 error, so the mismatch is
                                    ' reported against parameter 1.
                                    If (ET_CompareGCS(spatRef1, spatRef2) = False) Then
                                        pGPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case Is = 2
                            ' The output name has % variables expanded before it is classified. An
                            ' empty result from ET_DatasourceTypeDetail skips the schema step
                            ' entirely.
                            Dim pDsName As String = pGPValue.GetAsText
                            If pDsName.Contains("%") Then pDsName = ET_DecodeVars(pDsName)
                            Dim pType As String = ET_DatasourceTypeDetail(pDsName)
                            If Not pType = String.Empty Then
                                'check for ONLY required fields required for the out datasource and DO NOT dynamically build the output ds
                                Dim pFields As IFieldsEdit = New Geodatabase.Fields
                                Dim lngidx As Long = pFields.FindField("Shape")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Shape"
                                    fldEdit.Type = esriFieldType.esriFieldTypeGeometry
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("FacilityID")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "FacilityID"
                                    fldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("CustomerID")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "CustomerID"
                                    fldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Facility")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Facility"
                                    fldEdit.Type = esriFieldType.esriFieldTypeString
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Customer")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Customer"
                                    fldEdit.Type = esriFieldType.esriFieldTypeString
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("ET_Dist")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "ET_Dist"
                                    fldEdit.Type = esriFieldType.esriFieldTypeDouble
                                    pFields.AddField(fldEdit)
                                End If
                                ' The schema is applied to a clone, not to the supplied value
                                ' object. PackGPValue then writes the clone back into the
                                ' parameter, so the parameter carries this polyline schema before
                                ' Execute runs.
                                Dim outclone As IClone = pGPValue
                                Dim pTempValue As IGPValue = outclone.Clone
                                Dim pTmpFC As IDEFeatureClass = pTempValue
                                pTmpFC.ShapeType = esriGeometryType.esriGeometryPolyline
                                Dim pTempDE As IDETable = pTmpFC
                                pTempDE.Fields = pFields
                                pTempValue = pTempDE
                                pGPUtilities.PackGPValue(pTempValue, pGPParameter)
                            End If
                        Case Is = 3
                            Dim pDsName As String = pGPValue.GetAsText
                            If pDsName.Contains("%") Then pDsName = ET_DecodeVars(pDsName)
                            Dim pType As String = ET_DatasourceTypeDetail(pDsName)
                            If Not pType = String.Empty Then
                                'check for ONLY required fields required for the out datasource and DO NOT dynamically build the output ds
                                Dim pFields As IFieldsEdit = New Geodatabase.Fields
                                Dim lngidx As Long = pFields.FindField("Shape")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Shape"
                                    fldEdit.Type = esriFieldType.esriFieldTypeGeometry
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("FacilityID")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "FacilityID"
                                    fldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Facility")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Facility"
                                    fldEdit.Type = esriFieldType.esriFieldTypeString
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Type")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Type"
                                    fldEdit.Type = esriFieldType.esriFieldTypeString
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Num_Alloc")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Num_Alloc"
                                    fldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Max_Dist")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Max_Dist"
                                    fldEdit.Type = esriFieldType.esriFieldTypeDouble
                                    pFields.AddField(fldEdit)
                                End If
                                lngidx = pFields.FindField("Total_Dist")
                                If lngidx = -1 Then
                                    Dim fldEdit As IFieldEdit = New Field
                                    fldEdit.Name = "Total_Dist"
                                    fldEdit.Type = esriFieldType.esriFieldTypeDouble
                                    pFields.AddField(fldEdit)
                                End If
                                Dim outclone As IClone = pGPValue
                                Dim pTempValue As IGPValue = outclone.Clone
                                Dim pTmpFC As IDEFeatureClass = pTempValue
                                ' Centers are points, unlike the polyline links set at index 2.
                                ' The same clone-and-pack step follows.
                                pTmpFC.ShapeType = esriGeometryType.esriGeometryPoint
                                Dim pTempDE As IDETable = pTmpFC
                                pTempDE.Fields = pFields
                                pTempValue = pTempDE
                                pGPUtilities.PackGPValue(pTempValue, pGPParameter)
                            End If
                        Case Is = 4
                            ' The text is converted to a number for the comparison. For example,
                            ' "5" passes, while "0" and "-2" both get an error. Text that is not
                            ' numeric throws and ends up in the Catch below.
                            If pGPValue.GetAsText() <= 0 Then
                                pGPMessages.ReplaceError(i, 2, pParameter.DisplayName + ":  Negative values are not allowed!")
                            End If
                        ' The three field parameters get no checks beyond those from
                        ' InternalValidate.
                        Case Is = 5
                        Case Is = 6
                        Case Is = 7
                        Case Is = 8
                            ' Only values strictly below zero are flagged here. A cutoff of 0
                            ' passes, and "-1" gets an error.
                            If pGPValue.GetAsText() < 0 Then
                                pGPMessages.ReplaceError(i, 2, pParameter.DisplayName + ":  Negative values are not allowed!")
                            End If
                    End Select
                End If
            Next
            Return pGPMessages
        Catch
            ' Any exception in the loop adds one error that carries Err.Description. The messages
            ' gathered up to that point are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the ten runtime values by index and deletes or refuses existing outputs according to
    ''' the overwrite setting. It then quotes the text arguments and sends one space-separated
    ''' command to LORBEVAN_RunFunction. The result is reported only through the messages object.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim dCutoff As Double
        Dim pRefLayer As IFeatureClass
        Dim pSrcLayer As IFeatureClass = Nothing
        pRefLayer = Nothing
        Dim pGPParameterTemp As IGPParameter
        Dim arg1 As String
        Dim pGPProcessSettings As Geoprocessing.IGeoProcessorSettings
        Dim arg6 As String = ""
        arg1 = ""
        ' The environment manager is cast to the settings interface so the OverwriteOutput flag
        ' can be read for both outputs.
        pGPProcessSettings = envMgr
        Dim pOutName As String
        Dim session As Boolean
        Dim bSRFS As IGPBoolean
        Dim lngSRFS As Boolean
        Dim iNum As Integer
        Try
            'store the parameter array for use in "internalValidate"
            pArray = paramvalues
            'input facilities file
            pGPParameterTemp = pArray.Element(0)
            ' Every parameter below is read the same way: take Value, unpack it if it is a model
            ' variable, then use it.
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Decoding gives the facilities feature class. Its dataset path later becomes the
            ' second token of the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pSrcLayer, Nothing)
            'input customers file
            pGPParameterTemp = pArray.Element(1)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefLayer, Nothing)
            'output polyline feature class
            pGPParameterTemp = pArray.Element(2)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The output name is kept as text. It is used both in the messages and, quoted, in the
            ' command.
            pOutName = pGPValue.GetAsText
            ' If the output already exists, OverwriteOutput decides what happens. When it is True,
            ' the output is deleted with a warning. When it is False, the method stops with an
            ' error before anything runs.
            If (pGPUtilities.Exists(pGPValue)) Then
                Dim pOW As Boolean = pGPProcessSettings.OverwriteOutput
                If pOW = True Then
                    message.AddWarning(pOutName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            'output selected center points feature class
            pGPParameterTemp = pArray.Element(3)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pOutCentersName As String = pGPValue.GetAsText
            ' The centers output follows the same overwrite rule. It is checked only after the
            ' links output has passed its own check.
            If (pGPUtilities.Exists(pGPValue)) Then
                Dim pOW As Boolean = pGPProcessSettings.OverwriteOutput
                If pOW = True Then
                    message.AddWarning(pOutCentersName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutCentersName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            'number of facilities to be selected (value)
            pGPParameterTemp = pArray.Element(4)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The IsNumeric test guards CInt, which rounds to the nearest even number on a tie.
            ' For example, "2.5" becomes 2 and "3.5" becomes 4.
            If IsNumeric(pGPValue.GetAsText()) = True Then
                iNum = CInt(pGPValue.GetAsText())
            Else
                message.AddError(2, "Integer value required")
            End If
            'Facility name field
            pGPParameterTemp = pArray.Element(5)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            arg6 = pGPValue.GetAsText()
            ' Each field name is wrapped in double quotes so that an empty choice still takes up
            ' one token (""), which keeps the following tokens in their fixed positions.
            arg6 = """" & arg6 & """"
            'Facility type field
            pGPParameterTemp = pArray.Element(6)
            pGPValue = pGPParameterTemp.Value
            Dim faclayer As String = ""
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            faclayer = pGPValue.GetAsText()
            ' Same quoting as the facility name field. An unset type field becomes "" in the
            ' command.
            faclayer = """" & faclayer & """"
            'Customer name field
            pGPParameterTemp = pArray.Element(7)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            arg1 = pGPValue.GetAsText()
            ' Customer name field, quoted in the same way. It is the eighth token after the
            ' function name.
            arg1 = """" & arg1 & """"
            'cutoff distance
            pGPParameterTemp = pArray.Element(8)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Empty or non-numeric text falls back to 1000000000.0. Concatenating that value gives
            ' the token 1000000000.
            If IsNumeric(pGPValue.GetAsText()) = True Then
                dCutoff = CDbl(pGPValue.GetAsText())
            Else
                dCutoff = 1000000000.0
            End If
            'spatial ref from source
            pGPParameterTemp = pArray.Element(9)
            pGPValue = pGPParameterTemp.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The value is cast to IGPBoolean, and its Boolean becomes the text True or False at
            ' the end of the command.
            bSRFS = pGPValue
            lngSRFS = bSRFS.Value
            Dim pExeName As String = "Check log file for details."
            Dim pFunName As String = "Allocate"
            ' Dataset paths are quoted so that paths containing spaces stay a single token.
            Dim pSrcPath As String = """" & ET_GetDatasetPath(pSrcLayer) & """"
            Dim pRefPath As String = """" & ET_GetDatasetPath(pRefLayer) & """"
            Dim pNm1 As String = """" & pOutName & """"
            Dim pNm2 As String = """" & pOutCentersName & """"
            ' Token order: function name, facilities path, customers path, links output, centers
            ' output, count, facility name field, facility type field, customer name field,
            ' cutoff, flag. For example, with 3 facilities, no fields, no cutoff and the flag off,
            ' the tail is: 3 "" "" "" 1000000000 False.
            Dim cmd As String = pFunName & " " & pSrcPath & " " & pRefPath & " " & pNm1 & " " & pNm2 & " " & iNum & " " & arg6 & " " & faclayer & " " & arg1 & " " & dCutoff & " " & lngSRFS
            ' LORBEVAN_RunFunction reports success as True. Details of a failure are left to its
            ' log, as the message says.
            session = LORBEVAN_RunFunction(cmd)
            ' A False result becomes one severity 2 error that points the user to the log.
            If session = False Then
                message.AddError(2, "Error occured in " & pFunName & pExeName)
            End If
        Catch
            ' Any exception during reading, deleting or running is reported as a single error that
            ' carries Err.Description.
            message.AddError(2, "Allocate error: " & Err.Description)
        End Try
    End Sub
End Class
