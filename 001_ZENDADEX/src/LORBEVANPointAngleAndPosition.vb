' Defines a geoprocessing tool that takes a point layer, a polyline reference layer, an output
' feature class path and a numeric search tolerance, and hands the work to an external routine.
' ParameterInfo declares the four parameters in a fixed order. Validate and Execute both read the
' parameters by position 0 to 3, so the three must stay in step. Validate checks that both layers
' share a geographic coordinate system and builds the output schema, which is the input's fields
' plus ET_ result fields. Execute resolves the values, deletes or refuses an existing output
' according to the overwrite setting, and passes one space-separated command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The geoprocessing engine calls ParameterInfo, Validate and Execute on this class. The class
''' keeps no state between those calls except the shared fields below.
''' </summary>
Public Class LORBEVANPointAngleAndPosition
    Implements IGPFunction 'add new GP function 
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch slot that Validate and Execute overwrite with each parameter value they unpack, so
    ''' it holds nothing meaningful between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily with the definitions from ParameterInfo, and Execute replaces it
    ''' with the runtime values. Whichever ran last decides what a later Validate iterates over.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance serves every validate, unpack, decode, pack, exists and delete call
    ''' in this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ' the unmanaged GP engine will call this property to verify the tool should run in background or not.
    ' it is suggested to return true.
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter below discards any assigned value, so this answer can only come from
            ' ET_AllowBackground.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ' the unmanaged GP engine will call this function to show the parameters in dialog
    ' the public name of the tool
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Point Angle And Position"
        End Get
    End Property

    ' the unmanaged GP engine will call this function the create the toolset and located tool.
    ' the internal name of the tool
    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(35), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1094
        End Get
    End Property

    ' the unmanaged GP engine will call this function to get the location of the help file
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is located next to the running application rather than by a fixed
            ' path, so the .chm must be deployed in that folder.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointAngleAndPosition.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPointAngleAndPosition"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied, so the parameters declared in ParameterInfo are
            ' all the dialog has to work from.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No parameter gets a custom renderer.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Reports the tool as licensed unconditionally; no license check is made here.
        Return True
    End Function

    ' The unmanaged GP engine will call this function to
    ' verify the internal name and parameter definitions of the tool.
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' If building any parameter throws, the whole property returns Nothing. Validate then
            ' fails on pArray.Count and ends up in its own Catch.
            Try
                ' The order of the Add calls fixes the indices 0 to 3 that Validate and Execute
                ' rely on.
                Dim parameters As IArray = New ArrayClass

                ' dimension dataType, domain and parameter array object
                ' Intialize your domain and your datatype
                Dim domain As IGPFeatureClassDomain
                ' One variable is reused, but each parameter after the first gets its own New
                ' GPParameterClass before being filled, so every array slot holds a distinct
                ' object.
                Dim parameter As IGPParameterEdit = New GPParameterClass

                ' add a new parameter
                domain = New GPFeatureClassDomainClass
                ' The domain limits the first layer to point geometry.
                domain.AddType(esriGeometryType.esriGeometryPoint)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = domain
                ' Starts as an empty layer value so Validate's IsEmpty check skips it until the
                ' user picks one.
                parameter.Value = New GPFeatureLayerClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                parameter = New GPParameterClass
                domain = New GPFeatureClassDomainClass
                ' The reference layer is limited to polyline geometry.
                domain.AddType(esriGeometryType.esriGeometryPolyline)
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = domain
                parameter.Value = New GPFeatureLayerClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Reference dataset"
                parameter.Name = "reference_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                '3
                parameter = New GPParameterClass
                ' The output is a DE feature class whose field list Validate fills in once an
                ' output path is set.
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                '4
                parameter = New GPParameterClass
                ' The tolerance is declared as a double. Execute later reads it back as text and
                ' converts it with CDbl.
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Search Tolerance"
                parameter.Enabled = True
                parameter.Name = "search_tolerance"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameters.Add(parameter)

                Return parameters
            Catch
                Return Nothing
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Runs the engine's built-in checks first, then the per-parameter checks below, and returns
    ''' messages indexed by parameter position. When an output path is present, it also packs a
    ''' finished output schema back into paramvalues.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pInpFeatureClass As IFeatureClass = Nothing

        Dim pEditGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages = New GPMessagesClass

        Try
            Dim pEditGPParameter As IGPParameter, pGPParameter As IGPParameter
            Dim inTable As String
            Dim inReferenceFeatureClass As String
            Dim pInpRefFeatureClass As IFeatureClass = Nothing
            Dim pGeoDataset As IGeoDataset
            Dim pSpRef As ISpatialReference
            Dim pRefSpRef As ISpatialReference
            Dim outputWorkspace As String
            Dim workspaceType As String
            Dim resultID As Long
            Dim pClone As IClone
            Dim pDETable As IDETable
            Dim pEditFld As IFieldEdit
            Dim pEditFlds As IFieldsEdit
            Dim pEditOutFlds As IFieldsEdit
            Dim outFields As IFields
            Dim pDEFeatureClass As IDEFeatureClass
            Dim pNewDEFeatureClass As IDEFeatureClass
            Dim pInGPValue As IGPValue
            Dim pOutGPvalue As IGPValue
            Dim pInGPParam As IGPParameter
            Dim bUseShapefileFormat As Boolean
            Dim i As Integer
            Dim pQueryFilter As IQueryFilter
            Dim outFlds As IFields
            Dim CozName As Dictionary(Of String, String)


            ' On the first call with no prior Execute, the definitions are built on demand.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

            ' InternalValidate yields one message per parameter. The ReplaceError calls below
            ' overwrite the message at the same index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' The loop order matters: index 0 decodes pInpFeatureClass before index 1 compares
            ' coordinate systems. If the input is empty or missing, pInpFeatureClass stays Nothing
            ' and the comparison is skipped.
            For i = 0 To pArray.Count - 1
                pEditGPParameter = CType(pArray.Element(i), IGPParameter)
                pGPParameter = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)
                pEditGPMessage = pGPMessages.GetMessage(i)

                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        ' Check input Dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            inTable = pGPValue.GetAsText
                            If inTable.Contains("%") Then inTable = ET_DecodeVars(inTable)
                            ' DecodeFeatureLayer fills pInpFeatureClass through its argument; the
                            ' query filter it may return is not used here.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInpFeatureClass, pQueryFilter)

                        End If
                    ElseIf i = 1 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            ' check references
                            inReferenceFeatureClass = pGPValue.GetAsText
                            If inReferenceFeatureClass.Contains("%") Then inReferenceFeatureClass = ET_DecodeVars(inReferenceFeatureClass)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pInpRefFeatureClass, pQueryFilter)
                            If pInpFeatureClass IsNot Nothing Then
                                ' Verify the same GCS
                                pGeoDataset = CType(pInpFeatureClass, IGeoDataset)
                                pSpRef = pGeoDataset.SpatialReference
                                pGeoDataset = CType(pInpRefFeatureClass, IGeoDataset)
                                pRefSpRef = pGeoDataset.SpatialReference

                                ' A mismatch replaces the reference parameter's message with an
                                ' error, which blocks the tool from running.
                                If Not ET_CompareGCS(pSpRef, pRefSpRef) Then
                                    pGPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If
                            End If
                        End If
                    ElseIf i = 2 Then
                        ' Get the "Output Table" parameter.  Check if the datasource workspace is shapefile
                        outputWorkspace = pGPValue.GetAsText
                        ' Output paths containing % go through ET_DecodeVars before the workspace
                        ' type is worked out.
                        If outputWorkspace.Contains("%") Then outputWorkspace = ET_DecodeVars(outputWorkspace)
                        ' The returned label picks the branch: "Shapefile", "PGDB" or "FGDB" build
                        ' a schema, any other non-empty label is an error, and an empty label
                        ' skips schema building entirely.
                        workspaceType = ET_DatasourceTypeDetail(outputWorkspace)
                        If workspaceType <> String.Empty Then

                            ' The schema source is re-read from parameter 0 in paramvalues,
                            ' independent of what happened to pInpFeatureClass above.
                            pInGPParam = CType(paramvalues.Element(0), IGPParameter)
                            pInGPValue = pGPUtilities.UnpackGPValue(pInGPParam)

                            pDETable = pGPUtilities.DecodeDETable(pInGPValue)
                            ' If the input cannot be decoded as a DE table, Exit For leaves the
                            ' loop and the messages gathered so far are returned.
                            If pDETable Is Nothing Then
                                Exit For
                            End If

                            pDEFeatureClass = CType(pDETable, IDEFeatureClass)


                            pEditFlds = CType(pDETable.Fields, IFieldsEdit)
                            ' Cloning keeps the edits below off the input's own field collection.
                            pClone = CType(pEditFlds, IClone)
                            pEditOutFlds = CType(pClone.Clone, IFieldsEdit)

                            outFields = Nothing

                            If workspaceType = "Shapefile" Then
                                outFlds = pEditOutFlds
                                CozName = Nothing
                                ' For shapefile output, the fields pass through
                                ' ET_ConvertToDbfFields2 with a Nothing name map.
                                outFields = ET_ConvertToDbfFields2(outFlds, CozName)
                            ElseIf workspaceType = "PGDB" Or workspaceType = "FGDB" Then
                                ' The flag is set True before the existence check and read after
                                ' it. If the feature class exists and the flag comes back False,
                                ' the name is rejected.
                                bUseShapefileFormat = True
                                If ET_DoesPGDBFeatureClassExist(outputWorkspace, bUseShapefileFormat) Then
                                    If Not bUseShapefileFormat Then
                                        pGPMessages.ReplaceError(i, 2, pEditGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                outFlds = pEditOutFlds
                                outFields = ET_ConvertToPGDBFields2(outFlds)
                            Else
                                ' Any other non-empty workspace label gets this error, and the
                                ' remaining parameter is not examined.
                                pGPMessages.ReplaceError(i, 2, pEditGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' A Nothing conversion result leaves the cloned input fields as the
                            ' output schema unchanged.
                            If Not outFields Is Nothing Then pEditOutFlds = CType(outFields, IFieldsEdit)

                            ' Each ET_ field is added only when FindField returns -1. If the input
                            ' already has ET_Angle, for example, it is kept with its existing type
                            ' and not duplicated.
                            resultID = pEditOutFlds.FindField("ET_ID")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_ID"
                                pEditFld.Type = esriFieldType.esriFieldTypeInteger
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Closest")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Closest"
                                pEditFld.Type = esriFieldType.esriFieldTypeInteger
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Angle")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Angle"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Pos")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Pos"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Station")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Station"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If


                            resultID = pEditOutFlds.FindField("ET_Side")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Side"
                                ' ET_Side is the only text field among the result fields, and no
                                ' length is set on it here.
                                pEditFld.Type = esriFieldType.esriFieldTypeString
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Dist")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Dist"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_Z")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_Z"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            resultID = pEditOutFlds.FindField("ET_M")
                            If resultID = -1 Then
                                pEditFld = New ESRI.ArcGIS.Geodatabase.Field
                                pEditFld.Name = "ET_M"
                                pEditFld.Type = esriFieldType.esriFieldTypeDouble
                                pEditOutFlds.AddField(pEditFld)
                            End If

                            ' The output parameter's value is cloned, so the packed value is a new
                            ' object carrying the user's path together with the built schema.
                            pClone = CType(pGPValue, IClone)
                            pOutGPvalue = CType(pClone.Clone, IGPValue)

                            pNewDEFeatureClass = CType(pOutGPvalue, IDEFeatureClass)
                            ' The shape type is copied from the input, so the output declares the
                            ' same point geometry as the input layer.
                            pNewDEFeatureClass.ShapeType = pDEFeatureClass.ShapeType
                            pDETable = CType(pNewDEFeatureClass, IDETable)
                            pDETable.Fields = pEditOutFlds

                            pOutGPvalue = CType(pDETable, IGPValue)

                            ' Packing writes the schema back into parameter 2 of paramvalues,
                            ' where the engine can see it after validation.
                            pGPUtilities.PackGPValue(pOutGPvalue, pGPParameter)

                        End If
                    End If
                End If
            Next i
            Return pGPMessages
        Catch
            ' Any exception in the checks becomes one error prefixed "EH", appended to whatever
            ' InternalValidate already produced.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try

    End Function

    ''' <summary>
    ''' Performs no geometry work itself. It resolves the four parameters, deals with an existing
    ''' output, and builds the command that the external runner executes.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim searchTolerance As Double
        Dim spatialReference As ISpatialReference = Nothing
        Dim inputDataset As IFeatureClass = Nothing
        Dim pGPParameter As IGPParameter
        Dim referenceDataset As IFeatureClass = Nothing

        Try
            ' From here pArray holds the runtime values, which Validate will reuse on its next
            ' call.
            pArray = paramvalues

            ' Get the input dataset
            pGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParameter.Value
            Dim outputFC As String
            Dim bResult As Boolean
            Dim OverWrite As IGPBoolean
            Dim gpoverwrite As Boolean
            Dim funName As String, inputPath As String, strExcuteError As String, outputPath As String, commandString As String, referencePath As String
            Dim pQueryFilter As IQueryFilter

            ' Model variables are unpacked to their underlying value before being decoded; plain
            ' values are used as they are.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputDataset, pQueryFilter)

            ' Get the reference dataset
            pGPParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, referenceDataset, pQueryFilter)

            ' Get the Output Feature Class
            pGPParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            outputFC = pGPValue.GetAsText
            With CType(envMgr, IGeoProcessorSettings)
                ' An existing output is either deleted with a warning when overwrite is on, or
                ' reported as an error with an early return before any command is built.
                If pGPUtilities.Exists(pGPValue) Then ' check the value of Overwrite output
                    If .OverwriteOutput Then
                        message.AddWarning(outputFC & " exists. It will be overwritten")
                        'delete the output feature class
                        pGPUtilities.Delete(pGPValue)
                    Else
                        message.AddError(2, outputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                        Exit Sub
                    End If
                End If
            End With
            ' Get Search Tolerance
            pGPParameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CDbl parses the text using the current culture. Empty or non-numeric text throws and
            ' is reported by the Catch at the end.
            searchTolerance = CDbl(pGPValue.GetAsText)

            ' Get Overwrite value from the Geoprocessing Options setting
            gpoverwrite = CType(envMgr, IGeoProcessorSettings).OverwriteOutput


            strExcuteError = "Check log file for details."
            funName = "PointsAngleAndPosition"

            ' Each path is wrapped in double quotes so that a path containing spaces stays one
            ' quoted item in the space-separated command.
            inputPath = """" & ET_GetDatasetPath(inputDataset) & """"
            referencePath = """" & ET_GetDatasetPath(referenceDataset) & """"
            outputPath = """" & outputFC & """"

            ' Arguments are in a fixed order: function name, input, reference, output, tolerance,
            ' then the overwrite flag as True or False text. For example, tolerance 5 with
            ' overwrite on gives PointsAngleAndPosition "pts.shp" "lines.shp" "out.shp" 5 True.
            commandString = funName & " " & inputPath & " " & referencePath & " " & outputPath & " " & searchTolerance & " " & gpoverwrite

            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(commandString)
            ' A False result produces only this generic error; the message points to the log file
            ' for details.
            If Not bResult Then message.AddError(2, "Error occured in " & funName & strExcuteError)

        Catch
            ' Exceptions are turned into an error message rather than rethrown, so the engine sees
            ' a failed run with this text.
            message.AddError(2, "Point Angle And Position error: " & Err.Description)
        End Try
    End Sub
End Class
