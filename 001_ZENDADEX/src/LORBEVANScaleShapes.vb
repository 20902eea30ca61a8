' Defines a geoprocessing tool that scales the shapes of an input feature layer by separate X and
' Y factors about an origin and writes the result to a new feature class. ParameterInfo builds
' seven parameters in a fixed order: input layer, output feature class, scale X, scale Y, an
' optional origin point layer, and optional origin X and Y. Validate and Execute both read these
' back by index, so the order must match in all three. Validate gives the output parameter a
' schema derived from the input while the user edits. Execute unpacks the values, checks the
' output and origin, and passes the work to LORBEVAN_RunFunction as one command line.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing


Public Class LORBEVANScaleShapes
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder reused for every parameter value that Validate and Execute unpack; it keeps
    ''' only the last value read.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions on first use, but Execute replaces it
    ''' with the runtime parameter values, so what it holds depends on which ran last.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance serves all unpacking, packing, existence checks, decoding and
    ''' deletion in this class.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilitiesClass


    ' Whether the tool may run in background
    Public Property CanRunInBackground As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The setter discards assigned values, so the helper's answer is the only one the
            ' framework sees.
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)
        End Set
    End Property


    ' The name of the tool
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Scale Shapes"
        End Get
    End Property

    ' The name of the tool in the Toolbox - unique name in the box
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must stay unique within the toolbox; MetadataFile uses the same base name.
            Name = "LORBEVANScaleShapes"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(130)
        End Get
    End Property

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic number looked up inside the help file that HelpFile returns.
            HelpContext = 1114
        End Get
    End Property

    ''' <summary>
    ''' The help file is expected in the running application's folder, so it has to be deployed
    ''' beside it.
    ''' </summary>
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Add your HelpFile name
            HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANScaleShapes.xml"
        End Get
    End Property

    ' Helper property to document the different parameters
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the standard geoprocessing dialog instead of
            ' a custom one.
            DialogCLSID = Nothing
        End Get
    End Property

    ' Returns layer specific renderer used to pick pixel value from the actual raster for each parameter.
    ' This method is used to determine the pixel type of the value being picked from the raster.
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No parameter gets a renderer.
        Return Nothing
    End Function

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool reports itself as licensed.
        IsLicensed = True
    End Function

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Every call builds new parameter objects. If any step throws, the property returns
            ' Nothing instead of a partly built array.
            Try
                ' Input dataset
                ' Export dataset
                ' scale X
                ' scale Y
                ' origin dataset
                ' origin X
                ' origin Y
                ParameterInfo = New ArrayClass

                '1.Input dataset
                Dim inputDataset As IGPParameterEdit3 = New GPParameterClass
                ' A feature layer type with an empty layer value lets the user pick any feature
                ' layer here.
                Dim inputType As IGPDataType = New GPFeatureLayerType
                Dim inputVal As IGPValue = New GPFeatureLayer
                With inputDataset
                    .DataType = inputType
                    .Value = inputVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                ParameterInfo.Add(inputDataset)

                '2.Output Feature Class
                Dim outputFeatureClass As IGPParameterEdit3 = New GPParameterClass
                ' The output starts as an empty DEFeatureClass. Validate later replaces it with a
                ' clone that carries the input's shape type and converted fields, so the schema is
                ' known before Execute runs.
                Dim outName As IDEFeatureClass = New DEFeatureClass
                Dim outDType As IGPDataType = New DEFeatureClassType
                With outputFeatureClass
                    ' create default output based on input dataset
                    .DataType = outDType
                    .Value = outName
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                ParameterInfo.Add(outputFeatureClass)

                'X Scale
                Dim scaleX As IGPParameterEdit3 = New GPParameterClass
                ' Each numeric parameter gets its own GPDoubleType and GPDouble, so no two
                ' parameters share a value object.
                Dim doubleType As IGPDataType = New GPDoubleType
                Dim scaleXVal As IGPDouble = New GPDouble
                With scaleX
                    .DataType = doubleType
                    .Value = scaleXVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Scale X"
                    .Enabled = True
                    .Name = "scale_X"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                ParameterInfo.Add(scaleX)

                'Y Scale
                Dim scaleY As IGPParameterEdit3 = New GPParameterClass
                Dim doubleType1 As IGPDataType = New GPDoubleType
                Dim scaleYVal As IGPDouble = New GPDouble
                With scaleY
                    .DataType = doubleType1
                    .Value = scaleYVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Scale Y"
                    .Enabled = True
                    .Name = "scale_Y"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                ParameterInfo.Add(scaleY)


                'origin dataset
                Dim originDataSet As IGPParameterEdit3 = New GPParameterClass
                Dim originType As IGPDataType = New GPFeatureLayerType
                Dim originVal As IGPValue = New GPFeatureLayer
                ' The domain restricts the origin layer to point feature classes. Execute uses
                ' that layer only to pass its dataset path on.
                Dim originFeatureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                originFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)

                With originDataSet
                    .DataType = originType
                    .Domain = originFeatureClassDomain
                    .Value = originVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin Point Dataset (first point used as origin)"
                    .Name = "origin_point_dataset"
                    .Enabled = True
                    ' Optional because Execute accepts either this layer or both origin
                    ' coordinates; the layer wins when both are given.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                ParameterInfo.Add(originDataSet)

                'origin X
                Dim originX As IGPParameterEdit3 = New GPParameterClass
                Dim originXType As IGPDataType = New GPDoubleType
                Dim originXVal As IGPDouble = New GPDouble
                With originX
                    .DataType = originXType
                    .Value = originXVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin X"
                    .Enabled = True
                    .Name = "Origin_X"
                    ' Execute treats text that IsNumeric rejects, including empty text, as an
                    ' origin X that was not supplied.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                ParameterInfo.Add(originX)

                'Origin Y
                Dim originY As IGPParameterEdit3 = New GPParameterClass
                Dim originYType As IGPDataType = New GPDoubleType
                Dim originYVal As IGPDouble = New GPDouble
                With originY
                    .DataType = originYType
                    .Value = originYVal
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin Y"
                    .Enabled = True
                    .Name = "Origin_Y"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                ParameterInfo.Add(originY)

            Catch ex As Exception
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
             Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' The empty message set is replaced by InternalValidate's result, whose messages line up
        ' with parameter indices for GetMessage(i).
        Validate = New GPMessagesClass
        Dim pGPParam As IGPParameter3
        Dim sInputDataset As String
        Dim pGPMessage As IGPMessage
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim outputFeatureClass As IFeatureClass = Nothing

        Try
            If pArray Is Nothing Then pArray = ParameterInfo
            ' InternalValidate runs the standard checks and returns one message per parameter; the
            ' loop below adds checks on top of those.
            Validate = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Definitions and values are paired by index, so paramvalues must hold the same count
            ' in the same order as ParameterInfo.
            For i As Integer = 0 To pArray.Count - 1
                pGPParam = pArray.Element(i)
                Dim pGPParameterE As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameterE)

                pGPMessage = Validate.GetMessage(i)

                ' Empty values skip the extra checks, so a blank output gets no derived schema.
                If Not pGPValue.IsEmpty Then
                    ' I - Input Dataset 
                    If i = 0 Then
                        ' Get input dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            sInputDataset = pGPValue.GetAsText
                            If sInputDataset.Contains("%") Then sInputDataset = ET_DecodeVars(sInputDataset)
                            ' To validate - input and output checks for these shape types only
                            Call pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, Nothing)
                        End If

                        ' Output Shapefile
                    ElseIf i = 1 Then
                        ' get output shapefile
                        Dim outputFeatureclass1 As String = pGPValue.GetAsText
                        ' Variables marked with % are expanded before the workspace kind is
                        ' detected, so detection sees the real path.
                        If outputFeatureclass1.Contains("%") Then outputFeatureclass1 = ET_DecodeVars(outputFeatureclass1)
                        Dim sOutWorkspaceType As String = ET_DatasourceTypeDetail(outputFeatureclass1)
                        ' An empty workspace kind leaves the output value untouched.
                        If Not sOutWorkspaceType = String.Empty Then
                            Dim paramIFeatureClass As IGPParameter
                            Dim IFeatureClassgpValue As IGPValue
                            ' Reads the input again from paramvalues as a data element table, to
                            ' get its fields and shape type for the output schema.
                            paramIFeatureClass = paramvalues.Element(0)
                            IFeatureClassgpValue = pGPUtilities.UnpackGPValue(paramIFeatureClass)
                            Dim featureClass As IDETable = pGPUtilities.DecodeDETable(IFeatureClassgpValue)
                            ' Without an input description the function returns the messages
                            ' gathered so far and skips the remaining parameters.
                            If featureClass Is Nothing Then Exit Function
                            Dim inputDEFeatureClass As IDEFeatureClass = featureClass
                            Dim outDEFields As IFieldsEdit = featureClass.Fields
                            ' The fields are cloned so that conversion and the added ET_ID field
                            ' change only the output's schema, not the input's description.
                            Dim outFields As IFieldsEdit = CType(outDEFields, IClone).Clone
                            Dim convertedFields As IFields = Nothing

                            ' Shapefiles get dBASE-style field conversion and personal or file
                            ' geodatabases get geodatabase conversion. Any other kind gets an
                            ' error, but the unconverted fields are still applied.
                            If sOutWorkspaceType = "Shapefile" Then
                                convertedFields = ET_ConvertToDbfFields2(CType(outFields, IFields), Nothing)
                            ElseIf sOutWorkspaceType = "PGDB" Or sOutWorkspaceType = "FGDB" Then
                                Dim overwriteAllowed As Boolean = True
                                ' When the named class exists and overwriteAllowed comes back
                                ' False, the output parameter gets an error and validation stops
                                ' there.
                                If ET_DoesPGDBFeatureClassExist(outputFeatureclass1, overwriteAllowed) Then
                                    If Not overwriteAllowed Then
                                        Validate.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Function
                                    End If
                                End If
                                convertedFields = ET_ConvertToPGDBFields2(CType(outFields, IFields))
                            Else
                                Validate.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                            End If
                            ' A conversion that returns Nothing keeps the cloned field set.
                            If convertedFields IsNot Nothing Then outFields = convertedFields

                            ' ET_ID is added as an integer only when FindField returns -1, so an
                            ' input that already has ET_ID keeps its own definition.
                            Dim newIdIndex As Long = outFields.FindField("ET_ID")
                            If newIdIndex = -1 Then
                                Dim NewIDField As IFieldEdit = New Field
                                NewIDField.Name = "ET_ID"
                                NewIDField.Type = esriFieldType.esriFieldTypeInteger
                                outFields.AddField(NewIDField)
                            End If

                            ' The user's output value is cloned, typed with the input's shape type
                            ' and given the new fields, so the output's geometry type matches the
                            ' input.
                            Dim inputVariant As IGPValue = CType(pGPValue, IClone).Clone
                            Dim outputGPValue As IGPValue = inputVariant
                            Dim outputDEFeatureClass As IDEFeatureClass = outputGPValue
                            outputDEFeatureClass.ShapeType = inputDEFeatureClass.ShapeType
                            featureClass = outputDEFeatureClass
                            featureClass.Fields = outFields
                            outputGPValue = featureClass
                            ' Writes the typed schema back into the output parameter, which is
                            ' what later tools in a model see.
                            pGPUtilities.PackGPValue(outputGPValue, pGPParameterE)
                        End If
                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                    ElseIf i = 5 Then
                    ElseIf i = 6 Then
                    End If
                End If
            Next
        Catch
            ' Any exception in the loop becomes one error carrying Err.Description, tagged so it
            ' can be traced to Validate.
            Validate.AddError(2, "EH " & Err.Description & " Validate")
        End Try
    End Function

    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
         ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
         Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim functionName As String
        Dim inputLayer As IFeatureClass = Nothing
        Dim pGPParam As IGPParameter
        Dim outputFeatureClass As String
        Dim outputfc As Boolean
        Dim scaleX As Double
        Dim scaleY As Double
        Dim originPointLayer As IFeatureClass = Nothing
        Dim originX As Double
        Dim originY As Double
        Dim origXvalid As Boolean
        Dim origYvalid As Boolean

        Try
            ' Execute reads parameters 0 to 6 by position from the runtime values.
            pArray = paramvalues
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Values that arrive as variables, for example from a model, are unpacked to their
            ' underlying value before use.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, inputLayer, Nothing)
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            outputFeatureClass = pGPValue.GetAsText
            Dim gp As IGeoProcessorSettings = envMgr
            ' When the output already exists, it is deleted with a warning if the overwrite
            ' setting is on. Otherwise an error ends the run before any work is done.
            If pGPUtilities.Exists(pGPValue) Then
                If gp.OverwriteOutput Then
                    message.AddWarning(outputFeatureClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is converted to Double with the current culture. Text that cannot convert
            ' throws and is reported by the catch at the end.
            scaleX = CType(pGPValue.GetAsText, Double)
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            scaleY = CType(pGPValue.GetAsText, Double)
            originPointLayer = Nothing
            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty origin layer leaves originPointLayer as Nothing, which selects the
            ' coordinate path below.
            If Not pGPValue.IsEmpty Then
                Call pGPUtilities.DecodeFeatureLayer(pGPValue, originPointLayer, Nothing)
            End If
            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            origXvalid = False
            ' IsNumeric stops an empty optional coordinate from being converted; the flag records
            ' whether the value was supplied. Otherwise originX keeps its default of 0.
            If IsNumeric(pGPValue.GetAsText) Then
                originX = CType(pGPValue.GetAsText, Double)
                origXvalid = True
            End If
            pGPParam = pArray.Element(6)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            origYvalid = False
            If IsNumeric(pGPValue.GetAsText) Then
                originY = CType(pGPValue.GetAsText, Double)
                origYvalid = True
            End If

            Dim typeoforigin As String
            typeoforigin = ""
            ' With no origin layer, both coordinates are required. For example, X = 100 with Y
            ' left blank gives origXvalid True and origYvalid False, so an error is added and
            ' nothing runs.
            If originPointLayer Is Nothing Then
                If origXvalid And origYvalid Then
                    typeoforigin = "XY"
                Else
                    message.AddError(2, outputFeatureClass & "Origin point not defined")
                    Exit Sub
                End If
            Else
                typeoforigin = "OP"
            End If

            Dim sMsg As String

            sMsg = "Check log file for details."
            functionName = "ScaleShapes"
            Dim argpath1 As String = ET_GetDatasetPath(inputLayer)
            ' Paths are wrapped in double quotes so that paths containing spaces stay single
            ' arguments on the command line.
            Dim argpath3 As String = """" & outputFeatureClass & """"
            Dim originFC As String = ""

            ' In coordinate mode originFC stays empty, so its slot on the command line is blank.
            If typeoforigin = "OP" Then
                originFC = """" & ET_GetDatasetPath(originPointLayer) & """"
            End If

            ' The origin X and Y are appended in both modes. For example, input in.shp, output
            ' out.shp, scales 2 and 0.5 and origin 10, 20 give: ScaleShapes "in.shp" "out.shp" 2
            ' 0.5  10 20, with two spaces where originFC is empty.
            Dim LORBEVAN_CmdLine As String = functionName & " """ & argpath1 & """ " & argpath3 & " " & scaleX & " " & scaleY & " " & originFC & " " & originX & " " & originY
            ' Only a True or False result comes back; the work happens inside
            ' LORBEVAN_RunFunction.
            outputfc = LORBEVAN_RunFunction(LORBEVAN_CmdLine)

            ' LORBEVAN_RunFunction returns False on failure. Details are written to the log, not to
            ' these messages.
            If Not outputfc Then message.AddError(2, "Error occured in " & functionName & sMsg)
        Catch
            ' Any exception in Execute, including a failed scale conversion, becomes one error
            ' carrying Err.Description.
            message.AddError(2, "Scale Shapes error: " & Err.Description)
        End Try
    End Sub
End Class
