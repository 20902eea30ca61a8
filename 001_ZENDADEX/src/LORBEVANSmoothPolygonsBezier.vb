' Declares a polygon smoothing geoprocessing tool. ParameterInfo defines five parameters. Validate
' runs the framework's own checks, adds its own rules, and writes a derived output schema back
' into the output parameter. Execute reads the same parameters, deletes or refuses an existing
' output, and sends one quoted command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The
' fields pArray and pGPValue are shared between Validate and Execute. Execute replaces pArray with
' its runtime values, so a later Validate on the same instance loops over those values instead of
' freshly built definitions.
Option Explicit On
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Geoprocessing tool that checks the inputs, builds the output schema and passes the job as one
''' command line to LORBEVAN_RunVELVONO. Parameters are read by index everywhere (0 input, 1 output, 2
''' smoothness, 3 densify, 4 generalize), so reordering ParameterInfo breaks both Validate and
''' Execute.
''' </summary>
Public Class LORBEVANSmoothPolygonsBezier
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch holder that is overwritten for each parameter in Validate's loop and in Execute. It
    ''' carries no meaning between calls.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Parameter definitions that Validate loads lazily from ParameterInfo. Execute overwrites this
    ''' field with the runtime parameter values.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Created once in the constructor and reused for unpacking, packing, existence checks,
    ''' decoding and deletion.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
   
    Public Sub New()
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    End Sub

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' This local shadows the pArray field, so each read of ParameterInfo builds a new
                ' array. Only Validate caches it in the field.
                Dim pArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim pFClassDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain

                'input_dataset
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pFClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' Limits the input parameter to polygon feature layers, so InternalValidate
                ' rejects point or line layers before the custom checks run.
                pFClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                pGPParam.Domain = pFClassDomain
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
                pGPParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)

                'out_feature_class
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The output is a DEFeatureClass with no schema yet. Validate fills in its fields
                ' and shape type once the output path resolves to a known workspace type.
                pGPParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pGPParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pGPParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Name = "out_feature_class"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pGPParam)
                '**********
                'smoothness
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPLong

                pGPParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Smoothness ( 2..20 )"
                pGPParam.Enabled = True
                pGPParam.Name = "smoothness"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' Both ends of the range are inclusive, so values from 2 to 20 pass. For example,
                ' 1 or 21 is rejected by InternalValidate.
                Dim pNumericDomain As ESRI.ArcGIS.Geoprocessing.IGPNumericDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
                pNumericDomain.AllowEmpty = False
                pNumericDomain.LowLimit = 2
                pNumericDomain.LowLimitInclusive = True
                pNumericDomain.SetHighLimit(True, 20)
                pGPParam.Domain = pNumericDomain
                pArray.Add(pGPParam)
                '**********
                'densify_tolerance
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' This parameter has no numeric domain. Negative values are caught by Validate's
                ' branch for index 3, and an empty value becomes 0 in Execute.
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                pGPParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                pGPParam.Enabled = True
                pGPParam.Name = "densify_tolerance"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pGPParam)

                ' Generalize tolerance at index 4. It has no domain either, so Validate's branch
                ' for index 4 rejects negative values.
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pGPParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                pGPParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                pGPParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                pGPParam.Enabled = True
                pGPParam.Name = "generalize_tolerance"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pGPParam)

                ParameterInfo = pArray

                '**********
            Catch
                ' If building the array throws, callers receive Nothing. Validate would then fail
                ' on pArray.Count and return only its generic error message.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Smooth Polygons Bezier"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim [eNum] As Integer = 148
            ' The integer is passed to LORBEVANUtils.CreateFunctionNames unchanged, and that call
            ' builds the function name object.
            FullName = LORBEVANUtils.CreateFunctionNames([eNum])
        End Get
    End Property
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The setter discards its value, so only ETCommon.ET_AllowBackground decides whether
            ' the tool can run in the background.
            CanRunInBackground = ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = 1116
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application, not in the
            ' tool's own folder.
            HelpFile = My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANSmoothPolygonsBezier.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "LORBEVANSmoothPolygonsBezier"
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the choice of dialog to the geoprocessing framework.
            DialogCLSID = Nothing
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed in every case, with no license check.
        IsLicensed = True
    End Function

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pEmmessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
        Try
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pOutGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pGPMsg As ESRI.ArcGIS.Geodatabase.IGPMessage

            ' Loads the definitions only on the first call. After Execute has run, this holds the
            ' runtime values and is not reloaded.
            If pArray Is Nothing Then pArray = ParameterInfo

            ' InternalValidate checks types, domains and required values. The loop then reads the
            ' message at index i and may replace it with its own error, severity 2.
            pEmmessages = CType(pGPUtilities, ESRI.ArcGIS.Geoprocessing.IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pInput_dataset As String
            Dim pOut_feature_class As String
            Dim pOut_feature_class_type As String


            ' Definition i and value i are paired by position. An empty value skips every check
            ' for that index, so blank optional tolerances are never checked.
            For i As Integer = 0 To pArray.Count - 1
                pGPParam = CType(pArray.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pOutGPParam = CType(paramvalues.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(CObj(pOutGPParam))
                pGPMsg = pEmmessages.GetMessage(i)
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        ' The input text is read only if the dataset exists. Any "%" tokens in it
                        ' are expanded by ET_Utils.ET_DecodeVars.
                        If pGPUtilities.Exists(pGPValue) Then
                            pInput_dataset = pGPValue.GetAsText
                            If pInput_dataset.Contains("%") Then
                                pInput_dataset = ET_Utils.ET_DecodeVars(pInput_dataset)
                            End If
                        End If
                    ElseIf i = 1 Then
                        pOut_feature_class = pGPValue.GetAsText
                        If pOut_feature_class.Contains("%") Then pOut_feature_class = ET_Utils.ET_DecodeVars(pOut_feature_class)

                        ' The returned type text selects the schema path: "Shapefile", "PGDB" or
                        ' "FGDB", or an unsupported error. An empty result skips schema building
                        ' with no message.
                        pOut_feature_class_type = UsedInGP.ET_DatasourceTypeDetail(pOut_feature_class)
                        If pOut_feature_class_type <> String.Empty Then

                            Dim pInputGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                            pInputGPParam = CType(paramvalues.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                            Dim pUnpackedGPValueOut As ESRI.ArcGIS.Geodatabase.IGPValue
                            pUnpackedGPValueOut = pGPUtilities.UnpackGPValue(CObj(pInputGPParam))
                            Dim pDEInputTable As ESRI.ArcGIS.Geodatabase.IDETable
                            pDEInputTable = CType(pGPUtilities.DecodeDETable(pUnpackedGPValueOut), ESRI.ArcGIS.Geodatabase.IDETable)
                            ' If the input cannot be decoded as a table, Exit For ends the whole
                            ' loop, so the smoothness and tolerance values are not checked on this
                            ' pass.
                            If pDEInputTable Is Nothing Then Exit For
                            Dim pDEInputFC As ESRI.ArcGIS.Geodatabase.IDEFeatureClass
                            pDEInputFC = CType(pDEInputTable, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)

                            Dim pInIFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
                            Dim pIClone As ESRI.ArcGIS.esriSystem.IClone
                            pInIFieldsEdit = CType(pDEInputTable.Fields, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                            pIClone = CType(pInIFieldsEdit, ESRI.ArcGIS.esriSystem.IClone)
                            'Create a copy to handle all changes to the table fields
                            Dim pOutIFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
                            ' The cloned field set takes all later edits, so the input dataset's
                            ' own field collection is left unchanged.
                            pOutIFieldsEdit = CType(pIClone.Clone, ESRI.ArcGIS.Geodatabase.IFieldsEdit)

                            Dim pCleanOutFields As ESRI.ArcGIS.Geodatabase.IFields
                            pCleanOutFields = Nothing
                            If pOut_feature_class_type = "Shapefile" Then
                                ' Shapefile output gets the input fields converted to dBASE field
                                ' rules before the ET_ID check.
                                pCleanOutFields = UsedInGP.ET_ConvertToDbfFields2(CType(pOutIFieldsEdit, ESRI.ArcGIS.Geodatabase.IFields), Nothing)
                            ElseIf pOut_feature_class_type = "PGDB" Or pOut_feature_class_type = "FGDB" Then
                                Dim pFound As Boolean = True
                                ' pFound starts as True. An error is raised only when the call
                                ' reports that the class exists and pFound is then False. Exit For
                                ' skips checks on the remaining parameters.
                                Dim pDoesFeatureclassExist As Boolean = UsedInGP.ET_DoesPGDBFeatureClassExist(pOut_feature_class, pFound)
                                If pDoesFeatureclassExist Then
                                    If pFound = False Then
                                        pEmmessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pCleanOutFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pOutIFieldsEdit, ESRI.ArcGIS.Geodatabase.IFields))
                            Else
                                ' Any other workspace type ends validation here, so the later
                                ' parameter checks do not run.
                                pEmmessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the conversion returns Nothing, the cloned fields are kept
                            ' without conversion.
                            If Not pCleanOutFields Is Nothing Then
                                pOutIFieldsEdit = CType(pCleanOutFields, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
                            End If

                            'Add Join/Relate field
                            Dim pJoinField As Long
                            ' ET_ID is added as an Integer field only when it is missing, so an
                            ' input that already has ET_ID keeps its own definition.
                            pJoinField = pOutIFieldsEdit.FindField("ET_ID")
                            If pJoinField = -1 Then
                                'Implicit Join/Relate Usage
                                Dim pField As ESRI.ArcGIS.Geodatabase.IFieldEdit
                                pField = New ESRI.ArcGIS.Geodatabase.Field
                                pField.Name = "ET_ID"
                                pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                pOutIFieldsEdit.AddField(CType(pField, ESRI.ArcGIS.Geodatabase.IField))
                            End If

                            'Build the output to be an IGPValue and populate the new fields
                            pIClone = CType(pGPValue, ESRI.ArcGIS.esriSystem.IClone)
                            Dim pUnpackedGPValueOutput As ESRI.ArcGIS.Geodatabase.IGPValue
                            ' A clone of the output value is edited and packed back into the
                            ' output parameter. This way the derived schema reaches later tools in
                            ' a model without touching the original value object.
                            pUnpackedGPValueOutput = CType(pIClone.Clone, ESRI.ArcGIS.Geodatabase.IGPValue)
                            Dim pDEFeatureClassOut As ESRI.ArcGIS.Geodatabase.IDEFeatureClass
                            pDEFeatureClassOut = CType(pUnpackedGPValueOutput, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
                            ' The output is always declared as polygon, which matches the
                            ' polygon-only domain on the input.
                            pDEFeatureClassOut.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                            pDEInputTable = CType(pDEFeatureClassOut, ESRI.ArcGIS.Geodatabase.IDETable)
                            pDEInputTable.Fields = CType(pOutIFieldsEdit, ESRI.ArcGIS.Geodatabase.IFields)
                            pUnpackedGPValueOutput = CType(pDEInputTable, ESRI.ArcGIS.Geodatabase.IGPValue)
                            'Repackage the output and send it on
                            pGPUtilities.PackGPValue(pUnpackedGPValueOutput, CObj(pOutGPParam))
                        End If
                    ElseIf i = 2 Then
                        'Smoothness
                    ElseIf i = 3 Then
                        ' CDbl parses the text. Text that cannot be parsed throws, and the catch
                        ' block turns it into a single generic error for the whole validation.
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pEmmessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 4 Then
                        If CDbl(pGPValue.GetAsText) < 0 Then
                            pEmmessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next i
            Validate = pEmmessages
        Catch ex As Exception
            ' Err.Description holds the message of the caught exception. Returning the messages
            ' still lets the framework show the failure instead of crashing.
            pEmmessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pEmmessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Try
            ' Replaces the cached definitions with the runtime values, which affects any later
            ' Validate call on this instance.
            pArray = paramvalues 'array passed into execute
            Dim pOutputFeatureClassName As String
            Dim pDensifyTol As Double
            Dim pGenTol As Double
            Dim pSmoothness As Short

            Dim pParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value
            ' Values that come through model variables are unpacked first, so GetAsText and Exists
            ' work on the underlying value. The same pattern repeats for every parameter below.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' DecodeFeatureLayer fills pInputFeatureClass through its argument, and the command
            ' line later builds the input path from it.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)

            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pOutputFeatureClassName = pGPValue.GetAsText

            Dim pGPEnv As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            pGPEnv = CType(envMgr, ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings)

            ' An existing output is deleted only when the Overwrite Output setting is on.
            ' Otherwise an error is logged and Execute returns without running the command.
            If CBool(pGPUtilities.Exists(pGPValue)) Then
                If pGPEnv.OverwriteOutput = True Then
                    message.AddWarning(pOutputFeatureClassName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutputFeatureClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is converted implicitly to Short. The 2..20 domain keeps the value well
            ' inside that range.
            pSmoothness = pGPValue.GetAsText

            pParameter = pArray.Element(3)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty optional tolerance becomes 0, which the parameter text describes as
            ' skipping that step. The same rule applies to the generalize tolerance below.
            If pGPValue.IsEmpty() Then
                pDensifyTol = 0
            Else
                pDensifyTol = pGPValue.GetAsText()
            End If
            pParameter = pArray.Element(4)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            If pGPValue.IsEmpty Then
                pGenTol = 0
            Else
                pGenTol = CDbl(pGPValue.GetAsText)
            End If

            'parameters are ready to use
            Dim outputMsg As String = "Check log file for details."
            Dim pToolName As String = "SmoothPolygonsBezier"
            ' Both paths are wrapped in double quotes so that spaces in them survive when the
            ' command line is split into arguments.
            Dim pInput_Dataset As String = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"
            Dim pOutput_Feature_Class As String = """" & pOutputFeatureClassName & """"
            ' The arguments are separated by spaces in a fixed order: tool name, input, output,
            ' smoothness, densify, generalize. For example, smoothness 5, no densify and
            ' generalize 2.5 give SmoothPolygonsBezier "<input>" "<output>" 5 0 2.5.
            Dim pCommand As String = pToolName & " " & pInput_Dataset & " " & pOutput_Feature_Class & " " & pSmoothness & " " & pDensifyTol & " " & pGenTol

            ' The runner reports success as a Boolean. Details of a failure are only referred to
            ' in the message, which points the user to the log.
            Dim pOK As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pCommand)
            If pOK = False Then
                'an error occured
                message.AddError(2, "Error occured in " & pToolName & outputMsg)
            End If

        Catch ex As Exception
            ' Any exception from decoding, conversion, deletion or the runner ends up here as a
            ' single error, and the tool then stops.
            message.AddError(2, "Smooth B-Spline error: " & Err.Description)
        End Try
    End Sub

    
End Class
