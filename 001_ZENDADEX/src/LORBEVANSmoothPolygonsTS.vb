' Smooths polygon features with a T-spline by passing a command string to an external runner
' rather than editing geometry here. ParameterInfo defines six parameters in a fixed order: input
' polygon layer, output feature class, smoothness, tension, densify tolerance and generalize
' tolerance. Validate and Execute both read parameters by those positions, so the three must stay
' in step. Validate checks the tolerances and prepares the output schema from the input's fields
' plus an ET_ID integer field. Execute unpacks each value, handles an existing output, then joins
' paths and settings into one space-separated string for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
' Execute overwrites pArray with the runtime values, and Validate rebuilds it only when it is
' Nothing.
Imports System
Imports System.IO
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing


#Region "Smooth Polygons"

Public Class LORBEVANSmoothPolygonsTS
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch slot that holds whichever parameter value was unpacked most recently; both Validate
    ''' and Execute reuse it, so its contents only mean something inside the step that just set it.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' In Validate this holds the parameter definitions from ParameterInfo, but Execute replaces it
    ''' with the runtime values, so it holds whichever was assigned last.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance serves every unpack, pack, exists, delete and decode call in this
    ''' class.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background execution is decided by the shared ETCommon setting, and the setter below
            ' ignores any assigned value.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#Region "IGPFunction Members"
    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Smooth Polygons T-Spline"

        End Get
    End Property
    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name object comes from the shared LORBEVANUtils factory rather than being built
            ' here.
            Return CType(LORBEVANUtils.CreateFunctionNames(147), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1116
        End Get
    End Property
    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up beside the running application, so it must be deployed in
            ' the same folder.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSmoothPolygonsTS.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSmoothPolygonsTS"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made, so the tool is always reported as available.
        Return True

    End Function

    ''' <summary>
    ''' A fresh array is built on every read; positions 0 to 5 are the indexes Validate and Execute
    ''' depend on.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit = New GPParameter
                Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' The domain admits only polygon feature classes or layers as input.
                pFCDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = CType(pFCDomain, IGPDomain)
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParam)

                pParam = New GPParameter
                ' The output starts as an empty feature class description; Validate fills in its
                ' shape type and fields once an input is chosen.
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParam)

                Dim pLongParam As IGPParameterEdit = New GPParameter
                pLongParam.DataType = New GPLongType
                pLongParam.Value = New GPLong
                pLongParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pLongParam.DisplayName = "Smoothness ( 2..20 )"
                pLongParam.Enabled = True
                pLongParam.Name = "smoothness"
                pLongParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' Smoothness is limited to 2 through 20, both ends inclusive, and cannot be left
                ' empty, so InternalValidate rejects values such as 1 or 21 before Execute runs.
                Dim pNumDomain As IGPNumericDomain = New GPNumericDomain
                pNumDomain.AllowEmpty = False
                pNumDomain.LowLimit = 2
                pNumDomain.LowLimitInclusive = True
                pNumDomain.SetHighLimit(True, 20)
                pLongParam.Domain = CType(pNumDomain, IGPDomain)
                pParamArr.Add(pLongParam)

                pLongParam = New GPParameter
                pLongParam.DataType = New GPLongType
                pLongParam.Value = New GPLong
                pLongParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pLongParam.DisplayName = "Tension ( 1..100 )"
                pLongParam.Enabled = True
                pLongParam.Name = "Tension"
                pLongParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' Tension uses the same scheme with an inclusive range of 1 through 100.
                Dim pNumDomain2 As IGPNumericDomain = New GPNumericDomain
                pNumDomain2.AllowEmpty = False
                pNumDomain2.LowLimit = 1
                pNumDomain2.LowLimitInclusive = True
                pNumDomain2.SetHighLimit(True, 100)
                pLongParam.Domain = CType(pNumDomain2, IGPDomain)
                pParamArr.Add(pLongParam)

                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                pParam.Enabled = True
                pParam.Name = "densify_tolerance"
                ' Optional, so the value may be empty; Execute treats empty as 0, meaning no
                ' densification.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArr.Add(pParam)

                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                pParam.Enabled = True
                pParam.Name = "generalize_tolerance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArr.Add(pParam)

                ParameterInfo = pParamArr
            Catch
                ' If building any parameter throws, the caller receives Nothing; Validate would
                ' then fail on pArray.Count and report the general error.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The framework calls this repeatedly while the user edits parameters; it returns one message
    ''' per parameter, with some replaced by tool-specific errors.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessages
        Try
            'Internal Validation
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' InternalValidate applies the domains and required flags and yields messages indexed
            ' like the parameters, which the loop below overrides with ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            Dim pOutDT As IDETable
            Dim pOutputName1 As String = ""
            ' Definitions and values are walked in parallel by index, so paramvalues must have the
            ' same count and order as the definitions.
            For idx = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = CType(pArray.Element(idx), IGPParameter)
                Dim paramvar As IGPParameter = CType(paramvalues.Element(idx), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                Dim pMessage As IGPMessage = pMessages.GetMessage(idx)

                If Not pGPValue.IsEmpty Then
                    If idx = 0 Then 'input feature class or layer file
                        If pGPUtilities.Exists(pGPValue) Then
                            pOutputName1 = pGPValue.GetAsText
                            ' Paths containing % are passed through ET_DecodeVars so variables are
                            ' expanded before the path is used.
                            If pOutputName1.Contains("%") Then pOutputName1 = ET_Utils.ET_DecodeVars(pOutputName1)
                        End If
                    ElseIf idx = 1 Then 'output feature class
                        pOutputName1 = pGPValue.GetAsText
                        If pOutputName1.Contains("%") Then pOutputName1 = ET_Utils.ET_DecodeVars(pOutputName1)

                        Dim pInputValue As IGPValue
                        Dim pInputParam As IGPParameter
                        Dim pDatasourceType As String
                        ' The output path is classified by workspace type; an empty result skips
                        ' schema preparation, while "Shapefile", "PGDB" or "FGDB" pick a field
                        ' conversion and any other non-empty type is reported as unsupported.
                        pDatasourceType = UsedInGP.ET_DatasourceTypeDetail(pOutputName1)
                        If pDatasourceType <> String.Empty Then
                            pInputParam = CType(paramvalues.Element(0), IGPParameter)
                            pInputValue = pGPUtilities.UnpackGPValue(pInputParam)
                            ' The output schema is taken from the input value at index 0, not from
                            ' the output; if it cannot be decoded the loop ends and the tolerance
                            ' checks for indexes 4 and 5 are not reached.
                            pOutDT = pGPUtilities.DecodeDETable(pInputValue)
                            If pOutDT Is Nothing Then Exit For

                            Dim pOutFCbase As IDEFeatureClass = CType(pOutDT, IDEFeatureClass)

                            Dim pfieldsEdit1 As IFieldsEdit = pOutDT.Fields
                            ' The fields are cloned so the conversions and the added ET_ID field
                            ' alter only the copy, never the input's field set.
                            Dim pClone1 As IClone = pfieldsEdit1
                            Dim pFields As IFieldsEdit = CType(pClone1.Clone, IFieldsEdit)
                            Dim pNewFields As IFields = Nothing

                            If pDatasourceType = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFields, IFields), Nothing)
                            ElseIf pDatasourceType = "PGDB" Or pDatasourceType = "FGDB" Then
                                Dim pFieldsExists As Boolean = True
                                ' When the helper reports that the class exists and clears
                                ' pFieldsExists, the name is rejected and validation stops for the
                                ' remaining parameters.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pOutputName1, pFieldsExists) = True Then
                                    If pFieldsExists = False Then
                                        pMessages.ReplaceError(idx, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFields, IFields))
                            Else
                                pMessages.ReplaceError(idx, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If the conversion returns Nothing, the cloned fields are used
                            ' unconverted.
                            If Not pNewFields Is Nothing Then
                                pFields = CType(pNewFields, IFieldsEdit)
                            End If

                            ' FindField returns -1 when the name is absent, so ET_ID is added only
                            ' once even if the input already carries it.
                            Dim fldindx1 As Long = pFields.FindField("ET_ID")
                            If fldindx1 = -1 Then
                                Dim pfield As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                pfield.Name = "ET_ID"
                                pfield.Type_2 = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(pfield)
                            End If

                            ' The output value is cloned and only written back through PackGPValue
                            ' below, so the parameter sees the new shape type and fields in one
                            ' step.
                            Dim pClone As IClone = pGPValue
                            Dim pOutputValue As IGPValue = CType((pClone.Clone), IGPValue)
                            Dim pFC As IDEFeatureClass = CType(pOutputValue, IDEFeatureClass)
                            pFC.ShapeType = esriGeometryType.esriGeometryPolygon
                            pOutDT = CType(pFC, IDETable)
                            pOutDT.Fields = CType(pFields, IFields)
                            pOutputValue = CType(pOutDT, IGPValue)
                            ' Packing back into paramvar is what makes the prepared polygon schema
                            ' visible to the dialog and to downstream model tools.
                            pGPUtilities.PackGPValue(pOutputValue, paramvar)
                        End If


                    ElseIf idx = 2 Then
                    ElseIf idx = 3 Then
                    ElseIf idx = 4 Then
                        ' Only negative values are rejected; 0 passes and means the step is
                        ' skipped, so -0.5 gives an error and 0 does not. Text that does not
                        ' convert to Double throws and is reported by the Catch block.
                        If CType(pGPValue.GetAsText(), Double) < 0 Then
                            pMessages.ReplaceError(idx, 2, pParam.DisplayName + ":  Negative values are not allowed!")
                        End If
                    ElseIf idx = 5 Then
                        If CType(pGPValue.GetAsText(), Double) < 0 Then
                            pMessages.ReplaceError(idx, 2, pParam.DisplayName + ":  Negative values are not allowed!")
                        End If
                    End If
                End If

            Next
        Catch
            ' Any exception in validation becomes one general error message instead of propagating
            ' to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try
        Return pMessages
    End Function
    ''' <summary>
    ''' Runs the tool: each parameter is read by its fixed index, and failures are reported through
    ''' message rather than thrown.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim smoothness As Short
        Dim tension As Short
        Dim import_feature_class As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim densify_tolerance As Double
        Dim gentol As Double
        Try
            ' From here pArray holds the runtime values, not the definitions built by
            ' ParameterInfo.
            pArray = paramvalues
            Dim pParam As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value


            ' Values that come from model variables arrive wrapped and must be unpacked before
            ' use; the same check repeats for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer fills import_feature_class from the layer or feature class value;
            ' its path is later quoted into the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, import_feature_class, pQueryFilter)

            pParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outputfc As String = pGPValue.GetAsText

            Dim pEnv As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted with a warning only when the overwrite option is on;
            ' otherwise an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnv.OverwriteOutput = True Then
                    message.AddWarning(outputfc + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputfc + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The conversion to Short is within range because the domain keeps smoothness between
            ' 2 and 20 and tension between 1 and 100.
            smoothness = CType(pGPValue.GetAsText, Short)
            pParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            tension = CType(pGPValue.GetAsText, Short)

            pParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty optional tolerance becomes 0 so the command string always carries six
            ' arguments after the function name.
            If pGPValue.IsEmpty Then
                densify_tolerance = 0
            Else
                densify_tolerance = CType(pGPValue.GetAsText, Double)
            End If
            pParam = CType(pArray.Element(5), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If pGPValue.IsEmpty Then
                gentol = 0
            Else
                gentol = CType(pGPValue.GetAsText, Double)
            End If

            Dim ErrMsg1s As String = "Check log file for details."
            Dim sFunctionName As String = "SmoothPolygonsTSpline"
            ' Both paths are wrapped in double quotes so a path with spaces stays one argument
            ' when the runner splits the string.
            Dim par1s As String = (Chr(34) + UsedInGP.ET_GetDatasetPath(import_feature_class) + Chr(34))
            Dim par2s As String = (Chr(34) + outputfc + Chr(34))
            ' The result looks like SmoothPolygonsTSpline "in.shp" "out.shp" 5 50 0 0. The numbers
            ' are converted with VB string concatenation, which follows the current culture, so a
            ' tolerance of 2.5 may be written with a comma in some locales.
            Dim sPars As String = sFunctionName & " " & par1s & " " & par2s & " " & smoothness & " " & tension & " " _
                & densify_tolerance & " " & gentol
            ' The external runner does the smoothing itself; only its Boolean success flag comes
            ' back, and details are left to its log.
            Dim bSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sPars)
            If bSuccess = False Then message.AddError(2, "Error occured in " & sFunctionName & ErrMsg1s)
        Catch
            ' Any exception during parameter reading or the run is reported as an error message
            ' and the sub returns without rethrowing.
            message.AddError(2, "Smooth B-Spline error: " + Err.Description)
        End Try
    End Sub

#End Region

End Class

#End Region
