' Runs a five-parameter tool that takes a point layer, a polyline reference layer, an output
' feature class, a search tolerance and an optional spatial-reference flag. ParameterInfo fixes
' the parameter order, and Validate and Execute read values by the positions 0 to 4, so reordering
' the definitions breaks both. Validate rejects reference layers whose geographic coordinate
' system differs from the input's. It also rejects negative tolerances and turns the output
' parameter into a polyline schema made of the input fields plus six ET_ fields. Execute resolves
' both layers to dataset paths and applies the overwrite setting to an existing output. It then
' passes a single space-separated command line to LORBEVAN_RunFunction, whose Boolean result
' decides whether an error is reported.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ETClasses
''' <summary>
''' Geoprocessing tool that draws perpendicular lines from point features to reference polylines.
''' Validate builds the output schema. Execute packs the parameters into one command string and
''' passes it to LORBEVAN_RunVELVONO.
''' </summary>
Public Class LORBEVANPerpendicularsToPolylines
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch value that is reassigned at every step of Validate and Execute, so nothing read
    ''' earlier survives into a later step.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions when Validate builds it, and the caller's runtime values
    ''' after Execute assigns paramvalues to it.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' Shared helper used to unpack, decode, test for existence of and delete geoprocessing values.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilities

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background execution is decided by ETCommon.ET_AllowBackground, and the setter
            ' ignores any value assigned.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            'no code
        End Set
    End Property

    Private ReadOnly Property _
        IGPFunction_DisplayName() As String _
        Implements IGPFunction.DisplayName

        Get
            Return "Perpendiculars from Points To Polylines"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_FullName() As IName _
        Implements IGPFunction.FullName

        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(90), IName)
        End Get

    End Property

    Private ReadOnly Property _
        IGPFunction_HelpContext() As Integer _
        Implements IGPFunction.HelpContext

        Get
            ' Topic number looked up in the compiled help file returned by HelpFile.
            Return 1093
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_HelpFile() As String _
        Implements IGPFunction.HelpFile

        Get
            ' The help file is expected in the running application's directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_MetadataFile() As String _
        Implements IGPFunction.MetadataFile

        Get
            Return "LORBEVANPerpendicularsToPolylines.xml"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_Name() As String _
        Implements IGPFunction.Name

        Get
            Return "LORBEVANPerpendicularsToPolylines"
        End Get
    End Property

    Private ReadOnly Property _
        IGPFunction_DialogCLSID() As UID _
        Implements IGPFunction.DialogCLSID

        Get
            ' Returning Nothing leaves the tool with the standard geoprocessing dialog.
            Return Nothing
        End Get
    End Property

    Private Function _
        IGPFunction_GetRenderer(ByVal pParam As IGPParameter) _
        As Object _
        Implements IGPFunction.GetRenderer

        ' No parameter gets a custom renderer.
        Return Nothing
    End Function

    Private Function _
        IGPFunction_IsLicensed() As Boolean _
        Implements IGPFunction.IsLicensed

        ' No license check is made, so the tool always reports itself as licensed.
        Return True
    End Function

    Private ReadOnly Property _
        IGPFunction_ParameterInfo() As IArray _
        Implements IGPFunction.ParameterInfo

        Get

            ' Builds a new array on every call, and the order of the Add calls sets indexes 0 to
            ' 4. Any exception makes the property return Nothing.
            Try

                'Setup the Array and GPUtilities class 
                Dim pParamArray As IArray = New Array

                '========================================================================
                'Input feature class
                Dim pPARAM1 As IGPParameterEdit = New GPParameter
                ' Restricts the first layer to point geometry.
                Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                pFCDomain.AddType(esriGeometryType.esriGeometryPoint)

                pPARAM1.DataType = New GPFeatureLayerType
                pPARAM1.Domain = pFCDomain
                pPARAM1.Value = New GPFeatureLayer
                pPARAM1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pPARAM1.DisplayName = "Input Dataset"
                pPARAM1.Name = "input_dataset"
                pPARAM1.Enabled = True
                pPARAM1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pPARAM1)

                'Input feature class
                pPARAM1 = New GPParameter
                ' A fresh domain is needed here because adding polyline to the previous object
                ' would let the point parameter accept lines too.
                pFCDomain = New GPFeatureClassDomain
                pFCDomain.AddType(esriGeometryType.esriGeometryPolyline)

                pPARAM1.DataType = New GPFeatureLayerType
                pPARAM1.Domain = pFCDomain
                pPARAM1.Value = New GPFeatureLayer
                pPARAM1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pPARAM1.DisplayName = "Reference dataset"
                pPARAM1.Name = "reference_dataset"
                pPARAM1.Enabled = True
                pPARAM1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pPARAM1)

                '========================================================================
                'Create Parameter objects
                Dim pPARAM2 As IGPParameterEdit = New GPParameter
                ' The output starts as an empty DEFeatureClass, and Validate later replaces its
                ' value with a value that carries the full field list.
                pPARAM2.DataType = New DEFeatureClassType
                pPARAM2.Value = New DEFeatureClass
                pPARAM2.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pPARAM2.DisplayName = "Output Feature Class"
                pPARAM2.Enabled = True
                pPARAM2.Name = "out_feature_class"
                pPARAM2.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(CType(pPARAM2, IGPParameter))

                '========================================================================
                'Input distance
                Dim pPARAM3 As IGPParameterEdit = New GPParameter
                ' Index 3. Validate only checks that the value is not below zero.
                pPARAM3.DataType = New GPDoubleType
                pPARAM3.Value = New GPDouble
                pPARAM3.Direction = esriGPParameterDirection.esriGPParameterDirectionInput

                pPARAM3.DisplayName = "Search Tolerance"
                pPARAM3.Enabled = True
                pPARAM3.Name = "search_tolerance"
                pPARAM3.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pPARAM3)

                '========================================================================
                'Output Spatial Reference
                Dim pPARAM4 As IGPParameterEdit = New GPParameter
                ' Index 4 is the only optional parameter, and Execute reads it through
                ' IGPBoolean.Value.
                pPARAM4.DataType = New GPBooleanType
                pPARAM4.Value = New GPBoolean()
                pPARAM4.Direction = esriGPParameterDirection.esriGPParameterDirectionInput

                pPARAM4.DisplayName = "Spatial Ref From Source"
                pPARAM4.Enabled = True
                pPARAM4.Name = "spatial_ref_from_source"
                pPARAM4.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pPARAM4)

                '========================================================================
                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Private Function _
       IGPFunction_Validate(ByVal paramvalues As IArray, _
                            ByVal updateValues As Boolean, _
                            ByVal envMgr As IGPEnvironmentManager) _
                            As IGPMessages _
       Implements IGPFunction.Validate

        ' Set while handling index 0 and read while handling index 1, so the GCS check depends on
        ' the loop visiting the input before the reference.
        Dim pInputFC As IFeatureClass = Nothing
        Dim pMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages
        Dim pParam As IGPParameter
        Dim pGPParam As IGPParameter
        Dim pReferenceFC As IFeatureClass = Nothing
        Try


            ' Definitions are built once and then reused from the field on later validations.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

            'Call the base result 
            pMessages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            ' Definition i, value i and message i belong to the same parameter, which keeps
            ' ReplaceError(i, ...) aimed at the right one.
            For i As Integer = 0 To pArray.Count - 1
                pParam = CType(pArray.Element(i), IGPParameter)
                pGPParam = CType(paramvalues.Element(i), IGPParameter)

                pGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                pMessage = pMessages.GetMessage(i)
                ' Empty parameters get none of the checks below.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            Dim strDS As String = pGPValue.GetAsText
                            If strDS.Contains("%") Then
                                strDS = ET_Utils.ET_DecodeVars(strDS)
                            End If
                            ' DecodeFeatureLayer fills pInputFC through its argument, and only
                            ' does so for an existing dataset.
                            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pInputFC, Nothing)
                        End If
                    ElseIf i = 1 Then
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            Dim strDS As String = pGPValue.GetAsText
                            If strDS.Contains("%") Then
                                strDS = ET_Utils.ET_DecodeVars(strDS)
                            End If

                            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pReferenceFC, Nothing)

                            ' When the input is empty or missing, no coordinate-system comparison
                            ' is made.
                            If Not pInputFC Is Nothing Then


                                Dim pGeoDS As IGeoDataset = pInputFC
                                Dim pSpaRef1 As ISpatialReference = pGeoDS.SpatialReference

                                pGeoDS = pReferenceFC
                                Dim pSpaRef2 As ISpatialReference = pGeoDS.SpatialReference

                                ' ET_CompareGCS decides the match. A mismatch replaces the
                                ' reference parameter's message with an error.
                                If Not ETCommon.ET_CompareGCS(pSpaRef1, pSpaRef2) Then
                                    pMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If

                            End If
                        End If
                    ElseIf i = 2 Then
                        Dim strPath As String = pGPValue.GetAsText
                        If strPath.Contains("%") Then
                            strPath = ET_Utils.ET_DecodeVars(strPath)
                        End If

                        ' The helper classifies the output path, and when it returns an empty
                        ' string the output schema is left as it was.
                        Dim strGPDataType As String = UsedInGP.ET_DatasourceTypeDetail(strPath)
                        If strGPDataType <> String.Empty Then

                            ' The schema comes from the raw value of parameter 0, not from
                            ' pInputFC, so it is built even when the input was not decoded above.
                            Dim pInValue As IGPValue = pGPUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter))
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pInValue)
                            ' Exit For ends the whole loop, so in that pass the tolerance at index
                            ' 3 is not checked.
                            If pDETable Is Nothing Then Exit For

                            Dim pDEFeatureClass As IDEFeatureClass = pDETable
                            Dim pInFields As IFieldsEdit = pDETable.Fields
                            Dim pFields As IClone = pInFields
                            ' Works on a clone so that adding ET_ fields does not change the input
                            ' dataset's own field list.
                            Dim pOutFields As IFieldsEdit = pFields.Clone

                            Dim pConvFld As IFields = Nothing

                            'check fields depending on output datatype
                            If strGPDataType = "Shapefile" Then
                                ' Shapefile outputs get fields converted by
                                ' ET_ConvertToDbfFields2.
                                pConvFld = UsedInGP.ET_ConvertToDbfFields2(CType(pOutFields, IFields), Nothing)

                            ElseIf strGPDataType = "PGDB" Or strGPDataType = "FGDB" Then
                                ' Starts as True and is read again after the existence check,
                                ' where a False value for an existing class blocks that name.
                                Dim bOverwrite As Boolean = True

                                If UsedInGP.ET_DoesPGDBFeatureClassExist(strPath, bOverwrite) Then
                                    If Not bOverwrite Then
                                        pMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                pConvFld = UsedInGP.ET_ConvertToPGDBFields2(CType(pOutFields, IFields))
                            Else
                                ' Any type other than Shapefile, PGDB or FGDB becomes an error and
                                ' stops the loop.
                                pMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the conversion returns Nothing, the unconverted clone is kept.
                            If Not pConvFld Is Nothing Then pOutFields = pConvFld

                            ' Each ET_ field is added only when its name is missing, so an input
                            ' that already has one keeps its own definition. The six fields are
                            ' ET_ID and ET_Closest as integers and ET_Angle, ET_Pos, ET_Station
                            ' and ET_Dist as doubles.
                            Dim lFieldIndex As Long = pOutFields.FindField("ET_ID")
                            If lFieldIndex = -1 Then
                                'add id field
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_ID"
                                pNewField.Type = esriFieldType.esriFieldTypeInteger
                                pOutFields.AddField(pNewField)
                            End If

                            lFieldIndex = pOutFields.FindField("ET_Closest")
                            If lFieldIndex = -1 Then
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_Closest"
                                pNewField.Type = esriFieldType.esriFieldTypeInteger
                                pOutFields.AddField(pNewField)
                            End If

                            lFieldIndex = pOutFields.FindField("ET_Angle")
                            If lFieldIndex = -1 Then
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_Angle"
                                pNewField.Type = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(pNewField)
                            End If

                            lFieldIndex = pOutFields.FindField("ET_Pos")
                            If lFieldIndex = -1 Then
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_Pos"
                                pNewField.Type = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(pNewField)
                            End If

                            lFieldIndex = pOutFields.FindField("ET_Station")
                            If lFieldIndex = -1 Then
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_Station"
                                pNewField.Type = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(pNewField)
                            End If

                            lFieldIndex = pOutFields.FindField("ET_Dist")
                            If lFieldIndex = -1 Then
                                Dim pNewField As IFieldEdit = New Field
                                pNewField.Name = "ET_Dist"
                                pNewField.Type = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(pNewField)
                            End If

                            Dim lpVal As IClone = pGPValue
                            'Setup the output fields
                            Dim pOutDEFeatureClass As IDEFeatureClass = lpVal.Clone
                            ' Forced to polyline because the output holds lines even though the
                            ' input holds points.
                            pOutDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline

                            Dim pOutDETable As IDETable = pOutDEFeatureClass
                            pOutDETable.Fields = pOutFields

                            Dim pOutValue As IGPValue = pOutDETable
                            ' Packing the edited value back into the parameter is what makes the
                            ' new schema visible to the caller.
                            pGPUtilities.PackGPValue(pOutValue, pGPParam)

                        End If
                    ElseIf i = 3 Then
                        ' CDbl throws on text that is not numeric, which sends control to the
                        ' Catch. For example, -5 gets this error, while 0 is accepted.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pMessages.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next

            'Return any messages
            Return pMessages

        Catch

            'Return the error messages if the tool fails
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            ' Messages added before the exception are returned together with the EH error.
            Return pMessages

        End Try
    End Function

    Private Sub _
        IGPFunction_Execute(ByVal paramvalues As IArray, _
                            ByVal trackcancel As ITrackCancel, _
                            ByVal envMgr As IGPEnvironmentManager, _
                            ByVal message As IGPMessages) _
                             Implements IGPFunction.Execute

        Dim dSearchTolerance As Double
        Dim pFCInput As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim pRefFC As IFeatureClass = Nothing

        Try
            ' From here on, pArray holds the runtime values rather than the definitions.
            pArray = paramvalues

            'Set the input feature class and value
            pParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value

            ' Values that arrive as variables, for example from a model, are unwrapped before
            ' decoding, and the same step is repeated for every parameter.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCInput, Nothing)

            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFC, Nothing)

            'Set output feature class value
            pParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' This text is the output path used both in messages and in the command line.
            Dim strOut As String = pGPValue.GetAsText()

            ' The environment manager is cast to IGeoProcessorSettings so that the OverwriteOutput
            ' option can be read.
            Dim pGPEnvMgr As IGeoProcessorSettings = envMgr
            ' When overwriting is enabled, the existing output is deleted before the run with a
            ' warning. When it is disabled, an error message is added and the tool stops.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvMgr.OverwriteOutput Then
                    message.AddWarning(strOut & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOut & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'Set input tolerance value
            pParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CDbl parses using the current culture's number format.
            dSearchTolerance = CDbl(pGPValue.GetAsText)

            pParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pGPBool As IGPBoolean = pGPValue
            Dim bSpatialRefFromSource As Boolean = pGPBool.Value

            Dim strLogFile As String = "Check log file for details."
            Dim strToolName As String = "PerpendicularsToPolylines"
            Dim strInFC As String = ""
            Dim strRefFC As String = ""
            Dim strOutFC As String = ""
            Dim strParameters As String = ""

            ' Paths are wrapped in double quotes so that spaces in them do not split arguments in
            ' the command string.
            strInFC = """" & UsedInGP.ET_GetDatasetPath(pFCInput) & """"
            strRefFC = """" & UsedInGP.ET_GetDatasetPath(pRefFC) & """"
            strOutFC = """" & strOut & """"
            ' The tolerance and flag are turned into text by concatenation, so a tolerance of 2.5
            ' with the flag on produces PerpendicularsToPolylines "in" "ref" "out" 2.5 True, with
            ' the decimal separator taken from the current culture.
            strParameters = strToolName & " " & strInFC & " " & strRefFC & " " & strOutFC & " " & dSearchTolerance & " " & bSpatialRefFromSource

            ' The actual geometry work is done by LORBEVAN_RunFunction, and its Boolean result is
            ' the only outcome Execute inspects.
            Dim bSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strParameters)
            If Not bSuccess Then
                ' A False result only adds an error that points the user to the log file, and
                ' nothing raises an exception.
                message.AddError(2, "Error occured in " & strToolName & strLogFile)
            End If
            Exit Sub

        Catch

            ' Any exception, including failed casts or tolerance parsing, is reported as a single
            ' error carrying its description.
            message.AddError(2, "Perpendiculars Points To Polylines error: " & Err.Description)

        End Try
    End Sub
End Class
