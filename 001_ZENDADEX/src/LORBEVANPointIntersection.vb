' Defines a geoprocessing tool that takes a polyline layer, a polyline-or-polygon layer, an output
' feature class and an optional attribute-transfer flag. ParameterInfo describes these four
' parameters, and both Validate and Execute read them by position 0 to 3. Validate runs the
' library's standard checks first, then adds its own: a coordinate-system check between the two
' inputs, and a point output schema built from the input's fields. Execute resolves the same four
' values again, applies the overwrite setting, and builds a quoted command line for an external
' runner. The fields pArray and pGPValue are shared working state between the two methods.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Geoprocessing tool that finds where input polylines cross the lines or polygon boundaries of a
''' second dataset. Validate derives a point output schema, and Execute hands the work to
''' LORBEVAN_RunFunction as one command string.
''' </summary>
Public Class LORBEVANPointIntersection
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the unpacked value of whichever parameter is being handled; both Validate
    ''' and Execute overwrite it on every step.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions that Validate passes to InternalValidate; Execute replaces them with
    ''' the runtime values.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The setter discards any assigned value, so whether the tool can run in the background is
    ''' decided only by ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Point Intersection"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(55)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1102
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Resolved against the application's own folder, so the help file must be installed
            ' next to the assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointIntersection.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointIntersection"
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
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' Order matters: Validate and Execute address these parameters by index, 0 input, 1 second, 2
    ''' output, 3 transfer flag.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim array As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim gpParam As IGPParameterEdit = New GPParameterClass
                Dim gPFeatureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Only polyline layers are accepted as the main input; the second dataset below
                ' also allows polygons, whose boundaries are used.
                gPFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                gpParam.DataType = New GPFeatureLayerType
                gpParam.Domain = gPFeatureClassDomain
                gpParam.Value = New GPFeatureLayer
                gpParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                gpParam.DisplayName = "Input Dataset"
                gpParam.Name = "input_dataset"
                gpParam.Enabled = True
                gpParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                array.Add(gpParam)

                gpParam = New GPParameterClass
                gPFeatureClassDomain = New GPFeatureClassDomainClass
                gPFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                gPFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                gpParam.DataType = New GPFeatureLayerType
                gpParam.Domain = gPFeatureClassDomain
                gpParam.Value = New GPFeatureLayer
                gpParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                gpParam.DisplayName = "Second Dataset"
                gpParam.Name = "second_dataset"
                gpParam.Enabled = True
                gpParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                array.Add(gpParam)

                gpParam = New GPParameterClass
                gpParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                gpParam.Value = New DEFeatureClass
                gpParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                gpParam.DisplayName = "Output Feature Class"
                gpParam.Name = "out_feature_class"
                gpParam.Enabled = True
                gpParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                array.Add(gpParam)

                gpParam = New GPParameterClass
                gpParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType
                gpParam.Value = New ESRI.ArcGIS.Geoprocessing.GPBoolean
                gpParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                gpParam.DisplayName = "Transfer Attributes"
                gpParam.Enabled = True
                gpParam.Name = "Transfer_Attributes"
                ' The only optional parameter; Execute still reads it as an IGPBoolean, relying on
                ' the GPBoolean value created here.
                gpParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                array.Add(gpParam)

                Return array
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFLayer As IFeatureClass = Nothing
        Dim gpMessage As IGPMessage

        Dim gPMessages As IGPMessages = New GPMessagesClass
        Dim pGPParameter As IGPParameter
        Dim pParamvalue As IGPParameter
        Dim pSecondFLayer As IFeatureClass = Nothing
        Try
            Dim pQueryFilter As IQueryFilter
            ' Built lazily on first validation and then reused, so later validations compare
            ' against the same definition objects.
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            ' Update the parameters using the updateParameters method on the utilitites object.
            gPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Relies on index 0 being handled before index 1 in the same pass, because case 1
            ' compares against the pFLayer set by case 0.
            For i As Integer = 0 To pArray.Count - 1

                pGPParameter = pArray.Element(i)
                pParamvalue = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParamvalue)
                ' InternalValidate returns one message per parameter in the same order, so
                ' ReplaceError(i, ...) overrides the message for the current parameter.
                gpMessage = gPMessages.GetMessage(i)

                ' Empty values are skipped; if the input is empty, pFLayer stays Nothing and case
                ' 1 skips the coordinate-system check.
                If Not pGPValue.IsEmpty Then

                    Select Case i
                        Case 0
                            'Check the data type in the geoprocesing command line and define the FeatureLayer variables
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim inputDesc As String = pGPValue.GetAsText
                                If inputDesc.Contains("%") Then
                                    inputDesc = ET_Utils.ET_DecodeVars(inputDesc)
                                End If

                                pQueryFilter = Nothing
                                ' DecodeFeatureLayer fills pFLayer through its argument; the
                                ' returned query filter is not used afterward.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFLayer, pQueryFilter)
                            End If
                        Case 1
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim inputDesc As String = pGPValue.GetAsText
                                If inputDesc.Contains("%") Then
                                    inputDesc = ET_Utils.ET_DecodeVars(inputDesc)
                                End If

                                pQueryFilter = Nothing
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pSecondFLayer, pQueryFilter)
                                ' The comparison runs only when both layers were decoded in this
                                ' pass.
                                If Not pFLayer Is Nothing Then
                                    ' IFeatureClass is cast to IGeoDataset only to read its
                                    ' spatial reference.
                                    Dim pDataset As IGeoDataset = pFLayer
                                    Dim spatRefIn As ISpatialReference = pDataset.SpatialReference

                                    pDataset = pSecondFLayer
                                    Dim spatRefCl As ISpatialReference = pDataset.SpatialReference

                                    ' ET_CompareGCS decides the match. A mismatch turns the second
                                    ' parameter's message into an error with code 2.
                                    If Not (ET_CompareGCS(spatRefIn, spatRefCl)) Then
                                        gPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")

                                    End If
                                End If
                            End If
                        Case 2
                            Dim outputFC As String = pGPValue.GetAsText
                            If outputFC.Contains("%") Then
                                outputFC = ET_Utils.ET_DecodeVars(outputFC)
                            End If
                            ' Classifies the output path as "Shapefile", "PGDB", "FGDB" or another
                            ' value. An empty result leaves the output schema untouched.
                            Dim datatype As String = ET_DatasourceTypeDetail(outputFC)
                            If datatype <> String.Empty Then
                                ' The output schema is taken from the first input only. The second
                                ' dataset's fields are never copied.
                                Dim inputVal As IGPParameter = paramvalues.Element(0) 'input dataset
                                Dim inputGPValue As IGPValue = pGPUtilities.UnpackGPValue(inputVal)
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(inputGPValue)
                                If pDETable Is Nothing Then
                                    ' Leaves the loop without building a schema when the input
                                    ' cannot be read as a table.
                                    Exit For
                                End If
                                Dim pClone As ESRI.ArcGIS.esriSystem.IClone
                                Dim pDEFeatureClass As IDEFeatureClass = pDETable
                                Dim pFieldsEdit As IFieldsEdit = pDETable.Fields
                                pClone = pFieldsEdit
                                ' Works on a clone so the field conversions below cannot change
                                ' the input's own field set.
                                Dim clFieldsEdit As IFieldsEdit = pClone.Clone
                                Dim pTemFields As IFields = Nothing
                                If datatype = "Shapefile" Then
                                    ' Shapefile output needs its fields converted to
                                    ' DBF-compatible definitions.
                                    pTemFields = ET_ConvertToDbfFields2(clFieldsEdit, Nothing)
                                ElseIf datatype = "PGDB" Or datatype = "FGDB" Then
                                    Dim Isvalidatetable As Boolean = True
                                    ' An existing feature class whose returned flag is False is
                                    ' rejected by name, and the rest of the schema is not built.
                                    If ET_DoesPGDBFeatureClassExist(outputFC, Isvalidatetable) Then
                                        If Not Isvalidatetable Then
                                            gPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For

                                        End If
                                    End If
                                    pTemFields = ET_ConvertToPGDBFields2(clFieldsEdit)
                                Else
                                    ' Any workspace kind other than shapefile or geodatabase is
                                    ' reported as unsupported, and the schema is skipped.
                                    gPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                    Exit For

                                End If
                                ' When a conversion returns Nothing, the unconverted cloned fields
                                ' are used as they are.
                                If Not pTemFields Is Nothing Then
                                    clFieldsEdit = pTemFields
                                End If
                                ' Clones the output value, forces Point geometry, attaches the
                                ' fields and packs the result back into paramvalues. Tools chained
                                ' after this one then see a point class with the input's
                                ' attributes, whatever the transfer flag says.
                                pClone = pGPValue
                                Dim outputGPDataset As IGPValue = pClone.Clone
                                pDEFeatureClass = outputGPDataset
                                pDEFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                                pDETable = pDEFeatureClass
                                pDETable.Fields = clFieldsEdit
                                outputGPDataset = pDETable
                                pGPUtilities.PackGPValue(outputGPDataset, pParamvalue)
                            End If
                    End Select

                End If
            Next

            Return gPMessages
        Catch
            gPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gPMessages
        End Try

    End Function
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFLayer As IFeatureClass = Nothing
        Dim pSecondFLayer As IFeatureClass = Nothing
        Try

            ' From here pArray holds the runtime values rather than the definitions, and
            ' Element(i).Value is read directly.
            pArray = paramvalues
            Dim pGPParameter As IGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            Dim pQueryFilter As IQueryFilter
            ' Model or script variables wrap the real value, so they are unpacked before decoding.
            If TypeOf pGPValue Is IGPVariable Then 'Resolve the value if enclosed in a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFLayer, pQueryFilter)

            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then 'Resolve the value if enclosed in a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pSecondFLayer, pQueryFilter)

            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                'Resolve the value if enclosed in a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outputFC As String = pGPValue.GetAsText
            Dim pEnv As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the environment allows overwriting.
            ' Otherwise the tool stops before running anything, with a code 2 error.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnv.OverwriteOutput Then
                    message.AddWarning(outputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then 'Resolve the value if enclosed in a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The cast assumes the flag's value is a GPBoolean. If it is not, the exception is
            ' caught below and reported as a Point Intersection error.
            Dim transfer As IGPBoolean = pGPValue
            Dim blnTransfer As Boolean = transfer.Value

            Dim logMes As String = "Check log file for details."
            Dim pName As String = "PointIntersection"
            ' Each path is wrapped in double quotes so a path containing spaces stays one token in
            ' the command line.
            Dim inputPath As String = """" & ET_GetDatasetPath(pFLayer) & """"
            Dim secondPath As String = """" & ET_GetDatasetPath(pSecondFLayer) & """"
            Dim outputPath As String = """" & outputFC & """"
            ' With input roads.shp, second dataset parcels.shp, output pts.shp and transfer set,
            ' this becomes PointIntersection "roads.shp" "parcels.shp" "pts.shp" True. VB turns
            ' the Boolean into True or False when it is concatenated.
            Dim pCmd As String = pName & " " & inputPath & " " & secondPath & " " & outputPath & " " & blnTransfer
            ' A False return is reported as an error naming the function. The detailed cause is
            ' expected in the runner's log file, not in these messages.
            Dim retVal As Boolean = LORBEVAN_RunFunction(pCmd)
            If retVal = False Then
                message.AddError(2, "Error occured in " & pName & logMes)
            End If

        Catch
            ' Exceptions raised anywhere above, including while decoding layers or deleting
            ' output, end up here as one error with code 2.
            message.AddError(2, "Point Intersection error: " & Err.Description)

        End Try
    End Sub
End Class
