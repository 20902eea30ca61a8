' Defines a geoprocessing tool that generalizes polygons. It declares four positional parameters:
' a polygon input layer, an output feature class, a non-negative tolerance and an optional
' stand-alone flag. Validate gives the output parameter a schema made from the input's fields,
' converted for a shapefile or geodatabase target, with an ET_ID integer field added. Execute
' reads the same positions, deletes or refuses an existing output according to the overwrite
' setting, and hands a quoted command string to LORBEVAN_RunFunction. pArray and pGPValue are
' instance state shared by both methods, and Execute replaces pArray with its runtime values.
Option Strict Off
Option Explicit On

Imports System
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports VB = Microsoft.VisualBasic

Public Class LORBEVANGeneralizePolygons
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch slot reused for each parameter value read in Validate and Execute, so it only ever
    ''' holds the value read most recently.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Starts as the parameter definitions that Validate fills in lazily; Execute overwrites it
    ''' with the runtime values, so a later Validate walks those values instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once in the constructor; every unpack, pack, exists, delete and decode call in this
    ''' class goes through it.
    ''' </summary>
    Private pGPUtilities As IGPUtilities

    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub

    ''' <summary>
    ''' The setter discards what is assigned, so the getter re-reads ET_AllowBackground on each
    ''' access.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Generalize Polygons"
        End Get
    End Property

    ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The result is cast to IName, so anything else returned by the factory throws here.
            Return CType(LORBEVANUtils.CreateFunctionNames(77), IName)
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1064
        End Get
    End Property

    ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the running assembly's folder, so the .chm must be
            ' deployed next to it.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANGeneralizePolygons.xml"
        End Get
    End Property

    ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANGeneralizePolygons"
        End Get
    End Property

    ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing tells the framework to use its default dialog for this tool.
            Return Nothing
        End Get
    End Property

    Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' The array is built anew on each read, and its order is a contract: Validate and
            ' Execute address the parameters only by index 0 to 3. If building fails, Nothing is
            ' returned, and Validate then fails on pArray.Count and reports through its catch.
            Dim pParaArr As IArray = Nothing
            Try
                pParaArr = New ESRI.ArcGIS.esriSystem.Array
                Dim pFeatureClassDomain As IGPFeatureClassDomain
                Dim pParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                'input dataset
                pFeatureClassDomain = New GPFeatureClassDomain
                ' Restricting the domain to polygon geometry keeps line and point layers out of
                ' the input slot.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParaArr.Add(pParam)

                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParaArr.Add(pParam)

                'generalize_tolerance
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Generalize tolerance"
                pParam.Name = "generalize_tolerance"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParaArr.Add(pParam)

                'Stand_Alone
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New GPBooleanType
                pParam.Value = New GPBoolean
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "The input has stand alone polygons only"
                pParam.Enabled = True
                pParam.Name = "Stand_Alone"
                ' This is the only optional parameter; when it is left unset, Execute reads
                ' whatever the fresh GPBoolean holds.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParaArr.Add(pParam)

                Return pParaArr
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate

        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pGPParameter As IGPParameter
        Dim pGPDataType As IGPDataType
        Dim pGPDomain As IGPDomain
        Dim pGpMessage As IGPMessage
        Dim i As Integer
        Dim pOutputParameter As IGPParameter
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim inputDataSourceType, outputDataSourceType As String

        Try
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            ' InternalValidate runs the standard checks and yields one message per parameter; the
            ' loop below indexes those messages by the same i and overrides them with
            ' ReplaceError.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                pGPDataType = pGPParameter.DataType
                pGPDomain = pGPParameter.Domain
                ' Runtime values line up with the definitions by index, so element i here belongs
                ' to pArray element i.
                pOutputParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pOutputParameter)
                pGpMessage = pGPMessages.GetMessage(i)
                'check value
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        'check input dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inputDataSourcePath = pGPValue.GetAsText
                            ' A "%" marks embedded variables that ET_DecodeVars expands; the
                            ' decoded path stays local to this branch.
                            If inputDataSourcePath.Contains("%") Then
                                inputDataSourcePath = ET_Utils.ET_DecodeVars(inputDataSourcePath)
                            End If
                        End If
                    ElseIf i = 1 Then   'output feature class
                        outputDataSourceType = pGPValue.GetAsText
                        If outputDataSourceType.Contains("%") Then outputDataSourceType = ET_Utils.ET_DecodeVars(outputDataSourceType)
                        ' An empty result from ET_DatasourceTypeDetail means the target type was
                        ' not recognized, so no schema is built and no error is added here.
                        Dim datatype As String = UsedInGP.ET_DatasourceTypeDetail(outputDataSourceType)
                        If datatype <> String.Empty Then
                            Dim pInputPara As IGPParameter = paramvalues.Element(0)
                            Dim pInputDatasetValue As IGPValue = pGPUtilities.UnpackGPValue(pInputPara)

                            Dim pInputDETable As iDETable = pGPUtilities.DecodeDETable(pInputDatasetValue)
                            ' Exit For ends the whole loop, so the tolerance check at index 2 is
                            ' skipped on this pass.
                            If pInputDETable Is Nothing Then Exit For
                            Dim pInputDEFClass As IDEFeatureClass

                            pInputDEFClass = pInputDETable
                            Dim pInputFields As IFieldsEdit = pInputDETable.Fields
                            Dim pClone As IClone
                            ' The input fields are cloned so that the conversions and the ET_ID
                            ' addition below change only the output schema.
                            pClone = CType(pInputFields, IClone)
                            Dim pOutputFields As IFieldsEdit = CType(pClone.Clone, IFields)

                            Dim oFields As IFields = Nothing
                            Select Case datatype
                                Case "Shapefile"
                                    oFields = UsedInGP.ET_ConvertToDbfFields2(pOutputFields, Nothing)

                                Case "PGDB", "FGDB"
                                    Dim pExist As Boolean = True
                                    ' An error is raised only when the call returns True and
                                    ' reports pExist as False; the loop then stops without
                                    ' building fields.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(outputDataSourceType, pExist) = True Then
                                        If pExist = False Then
                                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    oFields = UsedInGP.ET_ConvertToPGDBFields2(pOutputFields)

                                Case Else
                                    pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                    Exit For

                            End Select
                            ' A conversion that returns Nothing leaves the cloned input fields as
                            ' the schema.
                            If Not oFields Is Nothing Then
                                pOutputFields = oFields
                            End If

                            ' FindField returns -1 when the field is absent, so ET_ID is added
                            ' only once; an input that already carries ET_ID keeps its own
                            ' definition.
                            Dim iLenFlag As Long = pOutputFields.FindField("ET_ID")
                            If iLenFlag = -1 Then
                                Dim pFieldEdit As IFieldEdit
                                pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldEdit.Name = "ET_ID"
                                pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pFieldEdit)
                            End If

                            ' The output value is cloned, given the input's shape type and the new
                            ' fields, and packed back into the parameter so that later tools see
                            ' the expected schema.
                            Dim pClone1 As IClone = pGPValue
                            Dim pDEValue As IGPValue = pClone1.Clone
                            Dim pDEFTable As IDEFeatureClass = CType(pDEValue, IDEFeatureClass)
                            pDEFTable.ShapeType = pInputDEFClass.ShapeType
                            pInputDETable = pDEFTable
                            pInputDETable.Fields = pOutputFields
                            pDEValue = pInputDETable
                            pGPUtilities.PackGPValue(pDEValue, pOutputParameter)
                        End If
                    ElseIf i = 2 Then  'generalize_tolerance
                        ' Text that is not numeric throws here and surfaces as the "EH" error
                        ' below; zero passes, and for example -0.5 is flagged.
                        If CType(pGPValue.GetAsText, Double) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next i

            Return pGPMessages
        Catch ex As Exception
            ' The text comes from the legacy VB.Err object and not from ex, and all earlier
            ' messages are kept.
            pGPMessages.AddError(2, "EH " & VB.Err.Description & " Validate")
            Return pGPMessages
        End Try

    End Function

    ''' <summary>
    ''' Parameters are read by the same positions that ParameterInfo declares, and any value that is
    ''' a model variable is unpacked first.
    ''' </summary>
    Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pGPParameter As IGPParameter
        Dim outputFC As String
        Dim generalize_tolerance As Double
        Dim Stand_Alone As Boolean
        Dim pGPSetting As IGeoProcessorSettings
        Dim pQueryFilter As IQueryFilter = Nothing

        Try

            pArray = paramvalues
            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            'Check Parameter is a variable
            If TypeOf pGPValue Is IGPVariable Then
                'Unpack Value
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            'Getting input feature class
            'If catalog or other tools call this tool ,input value is the complete path name,not GPlayer
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)
            'Get output feature class name
            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                'Unpack Value
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            outputFC = pGPValue.GetAsText
            pGPSetting = envMgr
            ' An existing output is deleted first when OverwriteOutput is set; otherwise an error
            ' is added and the method returns without running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSetting.OverwriteOutput Then
                    message.AddWarning(outputFC & " exists. It will be overwritten")
                    'Delete the same name feature class
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                'Unpack Value
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Under Option Strict Off the text is converted to Double implicitly, and non-numeric
            ' text throws into the catch.
            generalize_tolerance = pGPValue.GetAsText

            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                'Unpack Value
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The cast to IGPBoolean throws if the value is of any other kind, and that exception
            ' is caught below.
            Dim isString As IGPBoolean = pGPValue
            Stand_Alone = isString.Value

            Dim errFlag As String = "Check log file for details."
            Dim sFunName As String = "GeneralizePolygons"
            ' Both paths are wrapped in double quotes so spaces in them do not split the
            ' arguments. The tolerance and flag are appended bare, giving for example
            ' GeneralizePolygons "in path" "out path" 2.5 True.
            Dim sGPSource As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim sFC As String = """" & outputFC & """"
            Dim sExecute As String = sFunName & " " & sGPSource & " " & sFC & " " & generalize_tolerance & " " & Stand_Alone

            ' The outcome depends only on the Boolean returned; details are expected to be in the
            ' log mentioned in the error.
            Dim boolExecute As Boolean = LORBEVAN_RunFunction(sExecute)
            If boolExecute = False Then
                message.AddError(2, "Error occured in " & sFunName & errFlag)
            End If
        Catch ex As Exception
            ' Any exception in the steps above becomes this single error, and the tool does not
            ' rethrow it.
            message.AddError(2, "Generalize error: " & VB.Err.Description)
        End Try


    End Sub


End Class
