' Implements an ArcGIS geoprocessing tool that takes a point dataset of centers, a destination
' dataset, a link field from each, an optional cutoff distance and a spatial-reference flag, and
' hands them to an external function runner that writes a polyline output feature class. ArcGIS
' reads ParameterInfo for the seven-parameter layout, calls Validate repeatedly while values are
' edited, and finally calls Execute with the chosen values. Validate and Execute both address
' parameters by position, so their indexes must stay in step with the order in ParameterInfo.
' During validation the output parameter receives a polyline schema built from the centers' fields
' plus four added fields. The class fields pGPValue and pArray are shared scratch state between
' these calls.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Windows.Forms

''' <summary>
''' Each instance is created by the geoprocessing framework; the interfaces it implements are the
''' only entry points, which is why the members are mostly private interface implementations.
''' </summary>
Public Class LORBEVANSpiderLink
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the value currently being unpacked; Validate and Execute both overwrite
    ''' it for every parameter they read, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list that Validate walks; it is filled from ParameterInfo on first use, while
    ''' Execute replaces it with the parameter values it receives.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Single helper instance used for unpacking, decoding, packing, existence checks and deletion
    ''' of geoprocessing values.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    'Functions for the Geoprocesing function wizard
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The setter ignores its value, so background support is decided only by
            ' ET_AllowBackground.
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Spider Diagram Attribute Link"
        End Get
    End Property
    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' 102 selects this tool's entry from LORBEVANUtils.CreateFunctionNames.
            Dim intFunctionIndex As Integer = 102
            FullName = CType(LORBEVANUtils.CreateFunctionNames(intFunctionIndex), IName)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = 1122
        End Get
    End Property
    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up beside the running assembly, so it must be deployed in
            ' the same folder.
            HelpFile = My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANSpiderLink.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "LORBEVANSpiderLink"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property
    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        IsLicensed = True
    End Function

    ''' <summary>
    ''' Builds a new array on every read, so each call returns fresh parameter objects. Order
    ''' matters: 0 centers, 1 destination, 2 output, 3 and 4 link fields, 5 cutoff, 6
    ''' spatial-reference flag.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pUID As UID = New UIDClass
            Try
                ' This class id is attached as ControlCLSID to both link-field parameters, giving
                ' them the same field-picker control.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim args As IArray = New ArrayClass
                Dim parameter As IGPParameterEdit = New GPParameterClass
                Dim pFeatClassDom As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Restricting the domain to point geometry makes the dialog reject non-point
                ' layers for the centers input; the destination parameter has no such restriction.
                pFeatClassDom.AddType(esriGeometryType.esriGeometryPoint)
                ' Input feature class
                parameter.DataType = New GPFeatureLayerTypeClass
                parameter.Domain = pFeatClassDom
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Centers Dataset"
                parameter.Enabled = True
                parameter.Name = "centers_dataset"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                args.Add(parameter)

                parameter = New GPParameterClass
                parameter.DataType = New GPFeatureLayerTypeClass
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Destination dataset"
                parameter.Enabled = True
                parameter.Name = "destination_dataset"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                args.Add(parameter)

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType()
                parameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                args.Add(parameter)

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.FieldType()
                Dim fieldDom As IGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomain()
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                parameter.Domain = fieldDom
                parameter.Value = New ESRI.ArcGIS.Geodatabase.Field()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Centers Link Field"
                parameter.Enabled = True
                ' The dependency makes the field list come from the chosen centers dataset; the
                ' allowed field types are numeric or string.
                parameter.AddDependency("centers_dataset")
                parameter.Name = "centers_link_field"
                parameter.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                parameter.ControlCLSID = pUID
                args.Add(parameter)

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                parameter.DataType = New ESRI.ArcGIS.Geodatabase.FieldType()
                fieldDom = New ESRI.ArcGIS.Geoprocessing.GPFieldDomain()
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
                fieldDom.AddType(ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                parameter.Domain = fieldDom
                parameter.Value = New ESRI.ArcGIS.Geodatabase.Field()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Destination Link Field"
                parameter.Enabled = True
                parameter.AddDependency("destination_dataset")
                parameter.Name = "destination_link_field"
                parameter.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                parameter.ControlCLSID = pUID
                args.Add(parameter)

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                ' Cutoff is optional; when left empty Execute ends up passing zero.
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType()
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Cutoff distance"
                parameter.Enabled = True
                parameter.Name = "cutoff_distance"
                parameter.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                args.Add(parameter)

                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                parameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType()
                parameter.Value = New ESRI.ArcGIS.Geoprocessing.GPBoolean()
                parameter.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Spatial Ref From Source"
                parameter.Enabled = True
                parameter.Name = "spatial_ref_from_source"
                parameter.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                args.Add(parameter)

                ParameterInfo = args
            Catch
                ' Any failure while building parameters yields Nothing rather than a partial list.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs the framework's own checks first, then adds tool-specific checks per parameter index
    ''' and rewrites the output parameter's schema; any exception is turned into an error message
    ''' instead of propagating.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'Check for basic errors
        Dim i As Integer
        Dim pInputFClass As IFeatureClass = Nothing
        Dim pMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim pParameter As IGPParameter
        Dim pDepParameter As IGPParameter
        Dim pRefFClass As IFeatureClass = Nothing
        Dim strDataset As String = String.Empty
        Try
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            'use GPUtilities internal validation
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Index i addresses both the definition in pArray and the value in paramvalues, so
            ' both arrays must share the ParameterInfo order; empty values are skipped entirely.
            For i = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pDepParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pDepParameter)
                pMessage = pMessages.GetMessage(i)
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        ' Decoding the centers feature class here is what later enables the
                        ' coordinate-system comparison in case 1, which relies on index 0 being
                        ' handled first in the same loop.
                        Case 0
                            'Check if centers data is not a join
                            If pGPUtilities.Exists(pGPValue) = True Then
                                Dim strCentersFC As String = pGPValue.GetAsText
                                If strCentersFC.Contains("%") Then strCentersFC = ET_Utils.ET_DecodeVars(strCentersFC)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFClass, Nothing)
                            End If
                        Case 1
                            If pGPUtilities.Exists(pGPValue) = True Then
                                Dim strRefDataset As String = pGPValue.GetAsText
                                If strRefDataset.Contains("%") Then strRefDataset = ET_Utils.ET_DecodeVars(strRefDataset)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFClass, Nothing)
                                ' Without a decoded centers class, for example when it is empty or
                                ' does not exist, the comparison is skipped and no error is
                                ' raised.
                                If Not pInputFClass Is Nothing Then
                                    Dim pInputDataset As IGeoDataset = CType(pInputFClass, IGeoDataset)
                                    Dim pInputSpRef As ISpatialReference = pInputDataset.SpatialReference
                                    pInputDataset = CType(pRefFClass, IGeoDataset)
                                    Dim pRefSpRef As ISpatialReference = pInputDataset.SpatialReference
                                    ' A mismatch turns message 1 into an error with code 2, which
                                    ' blocks the tool from running.
                                    If ETCommon.ET_CompareGCS(pInputSpRef, pRefSpRef) = False Then
                                        pMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case 2
                            Dim strOutputDEFC As String = pGPValue.GetAsText
                            If strOutputDEFC.Contains("%") Then strOutputDEFC = ET_Utils.ET_DecodeVars(strOutputDEFC)
                            ' The output path text decides the field conversion; an empty
                            ' workspace type skips all schema work for the output.
                            Dim strWorkspaceType As String = UsedInGP.ET_DatasourceTypeDetail(strOutputDEFC)
                            If Not strWorkspaceType = String.Empty Then

                                'Check for ET_ID, Center_ID, Dest_ID, ET_Dist fields and add them if not present
                                Dim pParam As IGPParameter = paramvalues.Element(0)
                                Dim pInputGPValue As IGPValue = pGPUtilities.UnpackGPValue(pParam)
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pInputGPValue)
                                ' If the centers value cannot be decoded as a table, the loop
                                ' stops here, leaving any later parameters without tool-specific
                                ' checks.
                                If pDETable Is Nothing Then Exit For
                                Dim pInputFC As IDEFeatureClass = pDETable
                                Dim pFieldsEdit As IFieldsEdit = pDETable.Fields
                                Dim pCloneFields As IClone = pFieldsEdit
                                ' Working on a clone keeps the added fields off the centers
                                ' dataset's own field collection.
                                Dim pInputFields As IFieldsEdit = pCloneFields.Clone
                                Dim pOutFields As IFields = Nothing
                                ' Shapefile and geodatabase outputs get their field lists adapted
                                ' by different converters; any other workspace type is reported as
                                ' unsupported and stops the loop.
                                If strWorkspaceType = "Shapefile" Then
                                    pOutFields = ET_ConvertToDbfFields2(pInputFields, Nothing)
                                ElseIf strWorkspaceType = "PGDB" Or strWorkspaceType = "FGDB" Then
                                    Dim bolNameOK As Boolean = True
                                    ' An existing feature class whose name is flagged as unusable
                                    ' causes an error on the output parameter; an existing usable
                                    ' name falls through to normal conversion.
                                    If ET_DoesPGDBFeatureClassExist(strOutputDEFC, bolNameOK) Then
                                        If bolNameOK = False Then
                                            pMessages.ReplaceError(i, 2, pParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    pOutFields = ET_ConvertToPGDBFields2(pInputFields)
                                Else
                                    pMessages.ReplaceError(i, 2, pParameter.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If
                                ' If a converter returns Nothing, the cloned fields are used
                                ' unchanged.
                                If Not pOutFields Is Nothing Then
                                    pInputFields = pOutFields
                                End If
                                ' FindField returns -1 when a name is absent, so each of the four
                                ' fields is added only once; for example, if ET_ID already exists,
                                ' only Center_ID, Dest_ID and ET_Dist are appended.
                                Dim lngIndex As Long = pInputFields.FindField("ET_ID")
                                Dim pFieldEdit As IFieldEdit
                                If lngIndex = -1 Then
                                    'Add ET_ID field (INTEGER)
                                    pFieldEdit = New Field
                                    pFieldEdit.Name = "ET_ID"
                                    pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pInputFields.AddField(pFieldEdit)
                                End If
                                lngIndex = pInputFields.FindField("Center_ID")
                                If lngIndex = -1 Then
                                    'Add Center_ID field (INTEGER)
                                    pFieldEdit = New Field
                                    pFieldEdit.Name = "Center_ID"
                                    pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pInputFields.AddField(pFieldEdit)
                                End If
                                lngIndex = pInputFields.FindField("Dest_ID")
                                If lngIndex = -1 Then
                                    'Add Dest_ID field (INTEGER)
                                    pFieldEdit = New Field
                                    pFieldEdit.Name = "Dest_ID"
                                    pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                    pInputFields.AddField(pFieldEdit)
                                End If

                                lngIndex = pInputFields.FindField("ET_Dist")
                                If lngIndex = -1 Then
                                    'Add ET_DIST field (NUMERIC)
                                    pFieldEdit = New Field
                                    pFieldEdit.Name = "ET_Dist"
                                    pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
                                    pInputFields.AddField(pFieldEdit)
                                End If
                                'Define new GPdataset with selected output workspace and store in pParam.Value
                                Dim pCopy As IClone = pGPValue
                                ' The output value is cloned before its shape type and fields are
                                ' changed, then the clone is packed back into the output parameter
                                ' so the dialog and later model steps see a polyline schema.
                                Dim pNewGPValue As IGPValue = pCopy.Clone
                                Dim tmpDEFc As IDEFeatureClass = pNewGPValue
                                tmpDEFc.ShapeType = esriGeometryType.esriGeometryPolyline
                                pDETable = tmpDEFc
                                pDETable.Fields = pInputFields
                                pNewGPValue = pDETable
                                pGPUtilities.PackGPValue(pNewGPValue, pDepParameter)
                            End If
                        Case 3
                        Case 4
                        Case 5
                            ' The cutoff text is compared numerically with zero; a value such as
                            ' -5 replaces message 5 with an error.
                            If pGPValue.GetAsText < 0 Then
                                pMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                            End If
                    End Select
                End If
            Next

            Validate = pMessages

        Catch
            ' Exceptions are appended as a general error rather than tied to a specific parameter
            ' message.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads each parameter by position, handles an existing output according to the overwrite
    ''' setting, then builds one command string and passes it to the external runner; any failure is
    ''' reported through the message object.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFClass As IFeatureClass = Nothing
        Dim pRefFClass As IFeatureClass = Nothing
        Try
            ' From here on pArray holds values, not definitions.
            pArray = paramvalues
            Dim pParameter As IGPParameter
            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value
            ' Values arriving as model variables are unpacked first so the decoding and text reads
            ' below see the underlying value.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFClass, Nothing)
            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFClass, Nothing)
            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strOutputFeatureClass As String = pGPValue.GetAsText
            Dim pGPSettings As IGeoProcessorSettings = envMgr
            ' With overwrite enabled the existing output is deleted after a warning; otherwise the
            ' method stops before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(strOutputFeatureClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutputFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            pParameter = pArray.Element(3)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strLinkField1 As String = pGPValue.GetAsText
            pParameter = pArray.Element(4)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strLinkField2 As String = pGPValue.GetAsText
            pParameter = pArray.Element(5)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim CutoffDist As Double
            ' A non-numeric or empty cutoff leaves CutoffDist at zero, since assigning Nothing to
            ' a Double gives 0.
            If IsNumeric(pGPValue.GetAsText) Then
                CutoffDist = pGPValue.GetAsText
            Else
                CutoffDist = Nothing
            End If
            pParameter = pArray.Element(6)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The flag parameter is read through the boolean interface, so it must hold a
            ' GPBoolean.
            Dim pGPBoolean As IGPBoolean = pGPValue
            Dim mKeepRefSR As Boolean = pGPBoolean.Value
            Dim strMsg As String = "Check log file for details."
            Dim strFunction As String
            strFunction = "SpiderDiagramAttributeLink"

            Dim strParams As String
            ' Dataset paths are wrapped in double quotes so paths containing spaces stay single
            ' tokens; strOut holds the destination path, which is placed second.
            Dim strPar1 As String = """" & UsedInGP.ET_GetDatasetPath(pInputFClass) & """"
            Dim strOut As String = """" & UsedInGP.ET_GetDatasetPath(pRefFClass) & """"
            Dim strPar2 As String = """" & strOutputFeatureClass & """"
            ' Tokens are joined with single spaces in a fixed order, e.g.
            ' SpiderDiagramAttributeLink "C:\a\centers.shp" "C:\a\dest.shp" "C:\a\out.shp" ID DEST
            ' 0 False; link fields, cutoff and flag are not quoted.
            strParams = strFunction & " " & strPar1 & " " & strOut & " " & strPar2 & " " & strLinkField1 & " " & strLinkField2 & " " & CutoffDist & " " & mKeepRefSR
            Dim bolValue As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strParams)
            ' Only a False result from the runner is reported; details are expected to be in the
            ' runner's log.
            If bolValue = False Then
                message.AddError(2, "Error occured in " & strFunction & strMsg)
            End If
        Catch
            ' Exceptions from reading parameters, deleting output or running the function are all
            ' reported through this single error.
            message.AddError(2, "Spider Link error: " & Err.Description)
        End Try
    End Sub
End Class
