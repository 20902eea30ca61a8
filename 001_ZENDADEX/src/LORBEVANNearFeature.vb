' Defines a geoprocessing tool that takes an input feature layer, a near feature layer, an output
' feature class path, an optional search tolerance and an optional boolean, and passes them to an
' external routine as one command string. ParameterInfo fixes the five parameters by position, and
' Validate and Execute both read them by those same indices, so all three must stay in the same
' order. Validate checks that the two inputs share a geographic coordinate system, rejects a
' negative tolerance and predicts the output schema by merging the input and near fields. Execute
' unpacks the values, deals with an existing output according to the overwrite setting, and builds
' the argument line. The class-level pArray and pGPValue fields are shared scratch state between
' Validate and Execute.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANNearFeature
    Implements IGPFunction
    Implements IGPToolBackground

#Region "IGPToolBackground"
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes entirely from ETCommon.ET_AllowBackground, and the setter below
            ' discards any value assigned, so the host cannot switch background execution on or
            ' off through this property.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region

#Region "Local Variable"
    ''' <summary>
    ''' Holds whichever parameter value was unpacked most recently; Validate and Execute both
    ''' overwrite it on every step, so it carries no meaning between calls.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily with the parameter definitions from ParameterInfo, but Execute
    ''' replaces it with the runtime values. After Execute has run, a later Validate on the same
    ''' instance therefore skips the rebuild and uses those values as its template.
    ''' </summary>
    Dim pArray As IArray
    Dim pGPUtilities As GPUtilities = New GPUtilities
#End Region

#Region "IGPFunction Implementation"
    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Near Feature"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object is built by a shared helper from a numeric key, so this
            ' tool's identity depends on that key staying unique among the tools the helper
            ' serves.
            Return LORBEVANUtils.CreateFunctionNames(114)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1088
        End Get

    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running assembly, so it must be deployed in
            ' the same folder as the DLL.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"

        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANNearFeature.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANNearFeature"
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
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            '
            ' Create the array to hold the input and output parameters.
            '
            Try
                ' Parameters are added in a fixed order: input 0, near 1, output 2, tolerance 3,
                ' boolean 4. Validate and Execute both index by these positions, so inserting or
                ' reordering a parameter here breaks both.
                Dim [paramArray] As IArray = New ArrayClass
                '
                ' Define the input feature Parameter
                '
                Dim inputDatasetParam As IGPParameterEdit = New GPParameter
                With inputDatasetParam
                    ' Define its data type as feature layer type 
                    .DataType = New GPFeatureLayerType
                    ' Define its value, using the layer we received. 
                    .Value = New GPFeatureLayer
                    ' We choose its Direction to be input 
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    ' Define its properties. 
                    .DisplayName = "Input Dataset"
                    ' The input and near layers are both required feature layers; Validate later
                    ' decodes each of them into a feature class to compare their spatial
                    ' references.
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(inputDatasetParam)
                'Define the near layer
                inputDatasetParam = New GPParameter
                With inputDatasetParam
                    ' Define its data type as feature layer type 
                    .DataType = New GPFeatureLayerType
                    ' Define its value, using the layer we received. 
                    .Value = New GPFeatureLayer
                    ' We choose its Direction to be input 
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    ' Define its properties. 
                    .DisplayName = "Near dataset"
                    .Enabled = True
                    .Name = "near_dataset"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(inputDatasetParam)

                '
                ' Define the output feature class parameter
                '
                Dim outputFeatureClassParam As IGPParameterEdit = New GPParameter
                With outputFeatureClassParam
                    ' Define its data type as Feature class type. 
                    .DataType = New DEFeatureClassType
                    ' Define its value, to be defined at runtime. 
                    .Value = New DEFeatureClass
                    ' We choose its Direction to be output 
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    ' Define its properties. 
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(outputFeatureClassParam)
                'Define max distance parameter
                Dim searchToleranceParam As IGPParameterEdit = New GPParameter
                With searchToleranceParam
                    ' A plain double with no range domain, so the rule against negative values is
                    ' enforced only in Validate at index 3.
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Search tolerance"
                    .Enabled = True
                    .Name = "search_tolerance"
                    ' Because this parameter is optional, Execute must cope with an empty value,
                    ' which it treats as a tolerance of 0.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With

                [paramArray].Add(searchToleranceParam)
                'Define geodesic boolean parameter 
                Dim geodesicParam As IGPParameterEdit = New GPParameter
                With geodesicParam
                    ' This is the boolean that Execute reads into isGeodesic and appends as the
                    ' last token of the command string.
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Spatial Ref From Source"
                    .Enabled = True
                    .Name = "spatial_ref_from_source"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                [paramArray].Add(geodesicParam)
                ' Return the complete array. 
                Return [paramArray]
            Catch ex As Exception
                ' Any failure while building the definitions yields Nothing, and Validate would
                ' then fail on pArray.Count and report through its own catch block.
                Return Nothing
            End Try
        End Get
    End Property

    ' Type 2- Tools
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFGPParameter, pTGPParameter As IGPParameter
        Dim pFDataset As IGeoDataset
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pRefFeatureClass As IFeatureClass = Nothing
        Dim i As Integer
        Dim pDEFc As IDEFeatureClass
        Dim pGPMsg As IGPMessage
        Dim returnMessages As IGPMessages = New GPMessages
        Try
            ' Code to validate each parameter
            ' Return
            If pArray Is Nothing Then
                ' The definitions are built once and cached, so repeated validation calls during
                ' dialog editing do not recreate the GPParameter objects.
                pArray = ParameterInfo()
            End If
            ' do the base validation
            'Get the base validation
            returnMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' The loop runs in index order, and that order matters. pFeatureClass is set while
            ' handling index 0 and is read while handling index 1, so the coordinate system check
            ' can only happen once the input has been decoded first.
            For i = 0 To pArray.Count - 1
                'Get each parameter
                pFGPParameter = pArray.Element(i)
                pTGPParameter = paramvalues.Element(i)
                '******************************************************
                ' Periform any detailed validation on specific parameters 
                ' You can check get messages associated with each parameter
                ' Determine if current parameter has a message associated with it
                '*******************************************************
                'Get the value
                pGPValue = pGPUtilities.UnpackGPValue(pTGPParameter)
                pGPMsg = returnMessages.GetMessage(i)
                ' if the parameter is with value,then get the detail information
                If Not pGPValue.IsEmpty Then
                    'Get the input dataset
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim InputPath As String = pGPValue.GetAsText()
                            If InputPath.Contains("%") Then
                                InputPath = ET_Utils.ET_DecodeVars(InputPath)
                            End If
                            ' Decoding fills pFeatureClass only when the input exists; if it does
                            ' not, the field stays Nothing and the coordinate system check at
                            ' index 1 is skipped.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                        End If

                        ' Go on processing the dataset
                    ElseIf i = 1 Then
                        If (pGPUtilities.Exists(pGPValue)) Then
                            Dim ReferenceDatasetPath As String = pGPValue.GetAsText()
                            If ReferenceDatasetPath.Contains("%") Then
                                ReferenceDatasetPath = ET_Utils.ET_DecodeVars(ReferenceDatasetPath)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFeatureClass, Nothing)
                            ' The comparison runs only when both layers decoded. An error replaces
                            ' the near-dataset message, so it appears against that parameter in
                            ' the dialog.
                            If Not (pFeatureClass Is Nothing) Then
                                'Check if input and Reference datasets hae the same geographic coordinate systems
                                Dim pSRef1 As ISpatialReference
                                pFDataset = pFeatureClass
                                pSRef1 = pFDataset.SpatialReference
                                Dim pSRef2 As ISpatialReference
                                pFDataset = pRefFeatureClass
                                pSRef2 = pFDataset.SpatialReference
                                If Not ETCommon.ET_CompareGCS(pSRef1, pSRef2) Then
                                    returnMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If
                    ElseIf i = 2 Then
                        Dim sOutputPath As String
                        sOutputPath = pGPValue.GetAsText()
                        If (sOutputPath.Contains("%")) Then
                            sOutputPath = ET_Utils.ET_DecodeVars(sOutputPath)
                        End If
                        ' An empty workspace type means the output path was not recognised, and
                        ' then no output schema is predicted at all.
                        Dim workspaceType As String = UsedInGP.ET_DatasourceTypeDetail(sOutputPath)
                        If (workspaceType <> String.Empty) Then
                            Dim inputSourceParam As IGPParameter = paramvalues.Element(0)
                            Dim inputSourceValue As IGPValue = pGPUtilities.UnpackGPValue(inputSourceParam)
                            Dim searchRefParam As IGPParameter = paramvalues.Element(1)
                            Dim searchRefValue As IGPValue = pGPUtilities.UnpackGPValue(searchRefParam)
                            'Create output feature class
                            Dim InTable, RefTable As IDETable
                            InTable = pGPUtilities.DecodeDETable(inputSourceValue)

                            ' Returning here stops validation of the remaining parameters, so the
                            ' tolerance check at index 3 is not run in the same pass when the
                            ' input cannot be decoded.
                            If InTable Is Nothing Then
                                Return returnMessages
                            End If
                            ' The input table is also kept as a feature class so that its shape
                            ' type can be copied to the output further down.
                            pDEFc = InTable

                            RefTable = pGPUtilities.DecodeDETable(searchRefValue)
                            If RefTable Is Nothing Then
                                Return returnMessages
                            End If
                            Dim pFields As IFields
                            pFields = RefTable.Fields

                            Dim pNewFields As IFieldsEdit
                            pNewFields = InTable.Fields
                            Dim field As IField
                            Dim fieldClone As ESRI.ArcGIS.esriSystem.IClone

                            Dim gpOutput As IGPValue
                            fieldClone = CType(pNewFields, ESRI.ArcGIS.esriSystem.IClone)
                            ' The input's field collection is cloned so that converting and
                            ' appending fields below never modifies the schema of the real input
                            ' dataset.
                            Dim newFields As IFieldsEdit = fieldClone.Clone()
                            Dim newOutFields As IFields = Nothing
                            ' Field definitions are converted to suit the target format. The clone
                            ' is converted for shapefile, personal or file geodatabase outputs,
                            ' and any other workspace type gets an error on the output parameter
                            ' while the merge still runs with unconverted fields.
                            If workspaceType = "Shapefile" Then
                                newOutFields = UsedInGP.ET_ConvertToDbfFields2(newFields, Nothing)
                            ElseIf workspaceType = "PGDB" Or workspaceType = "FGDB" Then

                                'check if existing the outputFeatureClass
                                Dim nameExists As Boolean = True
                                Dim exists As Boolean = UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputPath, nameExists)
                                ' The name is rejected only when the helper reports a match and
                                ' clears nameExists; in that case validation stops immediately
                                ' with the error on the output parameter.
                                If exists Then
                                    If Not nameExists Then
                                        returnMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pFGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return returnMessages
                                    End If
                                End If
                                newOutFields = UsedInGP.ET_ConvertToPGDBFields2(newFields)
                            Else
                                returnMessages.ReplaceError(2, esriGPMessageType.esriGPMessageTypeError, pFGPParameter.DisplayName & " Unsupported output workspace")
                            End If
                            ' A conversion helper may return Nothing, in which case the
                            ' unconverted clone is kept.
                            If Not newOutFields Is Nothing Then
                                newFields = newOutFields
                            End If

                            If workspaceType = "Shapefile" Then
                                ' The near dataset's fields go through the same conversion so that
                                ' names compare correctly against the already converted input
                                ' fields.
                                newOutFields = UsedInGP.ET_ConvertToDbfFields2(pFields, Nothing)
                            ElseIf workspaceType = "PGDB" Or workspaceType = "FGDB" Then
                                newOutFields = UsedInGP.ET_ConvertToPGDBFields2(pFields)
                            Else
                            End If

                            If Not newOutFields Is Nothing Then
                                pFields = newOutFields
                            End If

                            ' Near fields are appended unless they are geometry, object ID or
                            ' already present by name, so the input's version wins on a clash. For
                            ' example, input fields OID, Shape and NAME merged with near fields
                            ' OID, Shape, NAME and DIST add only DIST to the output.
                            For j As Integer = 0 To pFields.FieldCount - 1
                                field = pFields.Field(j)
                                If field.Type <> esriFieldType.esriFieldTypeGeometry Then
                                    If field.Type <> esriFieldType.esriFieldTypeOID Then
                                        ' FindField returns -1 when no field has that name, so
                                        ' only names missing from the input are cloned and added.
                                        If newFields.FindField(field.Name) = -1 Then
                                            fieldClone = CType(field, ESRI.ArcGIS.esriSystem.IClone)
                                            newFields.AddField(fieldClone.Clone())
                                        End If
                                    End If
                                End If
                            Next


                            fieldClone = CType(pGPValue, ESRI.ArcGIS.esriSystem.IClone)
                            ' The output value is cloned rather than edited in place, and the
                            ' edited copy is then packed back into the parameter below.
                            gpOutput = CType(fieldClone.Clone(), IGPValue)


                            Dim gpPolyline As IDEFeatureClass = CType(gpOutput, IDEFeatureClass)
                            ' The output takes the input's shape type, whatever that is, so the
                            ' predicted output geometry always matches the input layer.
                            gpPolyline.ShapeType = pDEFc.ShapeType
                            InTable = gpPolyline
                            InTable.Fields = newFields
                            gpOutput = InTable
                            ' Packing the edited value back into the runtime parameter lets the
                            ' dialog and model builder see the predicted output schema before
                            ' execution.
                            pGPUtilities.PackGPValue(gpOutput, pTGPParameter)
                        End If
                    ElseIf i = 3 Then 'Check if the max distance is negative'

                        ' The text is converted with CDbl, so text that is not a number throws.
                        ' The catch block then reports it instead of this negative-value message.
                        If CDbl(pGPValue.GetAsText()) < 0 Then
                            returnMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pFGPParameter.DisplayName & ":  Negative values are not allowed!")
                        End If

                    End If
                End If
            Next i
            Return returnMessages
        Catch ex As Exception

            ' Every exception in Validate ends up as a single error at index 2, whichever
            ' parameter actually failed.
            returnMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return returnMessages
        End Try

    End Function

    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim InputDS As IFeatureClass = Nothing, RefDS As IFeatureClass = Nothing
        Dim sOutputPath As String
        Dim searchTolerance As Double
        Dim isGeodesic As Boolean

        Dim pGPPara As IGPParameter
        Dim bResult As Boolean

        Try
            'Get the input table
            pArray = paramvalues
            ' Each parameter is read the same way. A value that is a model variable is unpacked to
            ' its underlying value before it is decoded.
            pGPPara = pArray.Element(0)
            pGPValue = pGPPara.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, InputDS, Nothing)

            'Get the reference table
            pGPPara = pArray.Element(1)
            pGPValue = pGPPara.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, RefDS, Nothing)
            'Get the output feature class
            pGPPara = pArray.Element(2)
            pGPValue = pGPPara.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sOutputPath = pGPValue.GetAsText()
            ' The environment manager is cast to read the OverwriteOutput setting, which decides
            ' below whether an existing output is deleted or the run is aborted.
            Dim pGPSettings As IGeoProcessorSettings = envMgr
            If (pGPUtilities.Exists(pGPValue)) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(sOutputPath & " exists. It will be overwritten")
                    ' The existing output is deleted before the external routine runs, because
                    ' that routine creates the output itself and would otherwise find the name
                    ' already taken.
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutputPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    ' With overwrite disabled the tool stops before reading the remaining
                    ' parameters, and nothing is passed to the external routine.
                    Return
                End If
            End If

            pGPPara = pArray.Element(3)
            pGPValue = pGPPara.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' A blank optional tolerance fails IsNumeric and becomes 0, so the external routine
            ' always receives a number in that position.
            If IsNumeric(pGPValue.GetAsText()) Then
                searchTolerance = CDbl(pGPValue.GetAsText())
            Else
                'not specified by user
                searchTolerance = 0
            End If

            pGPPara = pArray.Element(4)
            pGPValue = pGPPara.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The boolean value is read through IGPBoolean, so this position must stay a GPBoolean
            ' parameter in ParameterInfo.
            Dim pGPBoolean As IGPBoolean = pGPValue
            isGeodesic = pGPBoolean.Value

            ' Create any output
            ' Do not create feature class, the tool will do it

            Dim error_message As String = "Check log file for details."
            Dim functionName As String = "NearFeature"
            ' Dataset paths are wrapped in double quotes so that paths containing spaces stay
            ' single tokens in the space-separated argument line.
            Dim sInputDataset2 As String = """" + UsedInGP.ET_GetDatasetPath(InputDS) + """"
            Dim sReferenceDatasetPath2 As String = """" + UsedInGP.ET_GetDatasetPath(RefDS) + """"
            Dim sOutputPath2 As String = """" + sOutputPath + """"
            ' Tokens are joined with single spaces in a fixed order. For example, input in.shp,
            ' near near.shp, output out.shp, an empty tolerance and False give: NearFeature
            ' "in.shp" "near.shp" "out.shp" 0 False. CStr formats the tolerance with the current
            ' culture, as in 12.5 for twelve and a half.
            Dim argument As String = functionName + " " + sInputDataset2 + " " + sReferenceDatasetPath2 + " " + sOutputPath2 + " " + CStr(searchTolerance) + " " + CStr(isGeodesic)
            'Run tool
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(argument)
            ' A False result from the external routine only adds an error message; it does not
            ' throw, so the catch block below is not reached.
            If Not bResult Then
                message.AddError(2, "Error occured in " & functionName & error_message)
            End If

        Catch ex As Exception
            ' Any exception thrown while reading parameters, deleting the old output or calling
            ' the routine is reported here as a single error carrying the exception text.
            message.AddError(2, "Spatial Join error: " & Err.Description)
        End Try
    End Sub
#End Region

End Class
