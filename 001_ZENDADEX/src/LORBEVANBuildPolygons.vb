' Prepares and validates an ArcGIS geoprocessing tool that turns a polyline input into a polygon
' output feature class, with an optional fuzzy tolerance and an optional point dataset of label
' points. ParameterInfo defines four parameters in a fixed order, and both Validate and Execute
' read them by position 0 to 3, so that order must not change. Validate seeds the tolerance from
' the input dataset, gives the output a polygon schema built from the input fields, checks the
' tolerance against the computed default and compares coordinate systems with the label points.
' Execute gathers the values, handles overwriting, and passes a "BuildPolygons" command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, which does the actual work.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Xml
Imports System
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Conversion
Imports ESRI.ArcGIS.DataManagementTools

''' <summary>
''' Class  for LORBEVANBuildPolygons geoprocessing function.
''' </summary>
Public Class LORBEVANBuildPolygons
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch value reused for each unpacked parameter in Validate and Execute, so it holds only
    ''' the most recently read parameter.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions, built on first use in Validate, and is replaced by the
    ''' runtime values in Execute; both methods index it by the same four positions.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities
#Region "IGPToolBackground Members"

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided entirely by ETCommon.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#End Region

#Region "IGPFunction Members"

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Build Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(8), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1008
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The compiled help file is looked up in the directory of the running application, not
            ' the tool's own folder.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANBuildPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANBuildPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Parameters are added in the order input, output, tolerance, label points; Validate
            ' and Execute depend on these exact indices.
            Try
                Dim pParameterArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pFeatureClassDomain As IGPFeatureClassDomain
                Dim pParam As IGPParameterEdit
                'input dataset parameters
                pParam = New GPParameter
                ' Restricting the domain to polylines means only line layers can be picked as
                ' input.
                pFeatureClassDomain = New GPFeatureClassDomain
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArr.Add(pParam)

                'output feature class
                pParam = New GPParameter
                ' The output starts as a bare feature class; Validate later sets its shape type to
                ' polygon and fills in its fields.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArr.Add(pParam)

                'fuzzy tolerance
                pParam = New GPParameter
                ' Optional double; when left unaltered, Validate fills it with a tolerance
                ' computed from the input.
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Fuzzy Tolerance"
                pParam.Enabled = True
                pParam.Name = "fuzzy_tolerance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArr.Add(pParam)

                'label points feature class
                pParam = New GPParameter
                ' Label points are limited to point geometry.
                pFeatureClassDomain = New GPFeatureClassDomain
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Label Points Dataset"
                pParam.Name = "label_points_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArr.Add(pParam)

                IGPFunction_ParameterInfo = pParameterArr
            Catch ex As Exception
                ' If building the definitions throws, the caller gets Nothing instead of a partial
                ' array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim inputFields As IFieldsEdit
        Dim strPath As String
        Dim outTable As IDETable
        Dim outputFields As IFieldsEdit
        Dim dbfFields As IFields
        Dim outputFC As IDEFeatureClass
        Dim outputGPValue As IGPValue
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim inputSR As ISpatialReference
        Dim outputSR As ISpatialReference
        Dim inputGeoDS As IGeoDataset
        Dim fsName As String
        Dim defaultTolerance As Double
        Dim cloneOP As IClone
        Dim inputFC As IFeatureClass = Nothing

        Dim gpMessages As IGPMessages = New GPMessages
        Try
            'validate on parameter level
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' Framework-level validation runs first and yields one message per parameter, so
            ' GetMessage(i) below lines up with parameter i.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pGPParam As IGPParameter
            Dim pEditPar As IGPParameter
            Dim gpMessage As IGPMessage
            'loop through the parameters
            For i As Integer = 0 To pArray.Count - 1
                pGPParam = pArray.Element(i)
                pEditPar = paramvalues.Element(i)

                ' Unpacking turns model variables into their concrete values before inspection.
                pGPValue = CType(pGPUtilities.UnpackGPValue(pEditPar), IGPValue)
                gpMessage = gpMessages.GetMessage(i)

                ' Empty parameters get no custom checks, so an unset optional parameter passes
                ' silently.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        'first input parameter treatment
                        If pGPUtilities.Exists(pGPValue) Then
                            strPath = pGPValue.GetAsText
                            If strPath.Contains("%") Then strPath = ET_Utils.ET_DecodeVars(strPath)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, Nothing)

                            'calculate default tolerance (that is used when the tolerance is 0)
                            defaultTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(inputFeatureClass)


                            'set the default tolerance as the fuzzy tolerance if the user has not changed it
                            Dim pTmpParam As IGPParameter
                            ' Index 2 is the fuzzy tolerance; Altered is false until the user
                            ' edits it, so a user's value is never overwritten.
                            pTmpParam = paramvalues.Element(2)
                            If Not pTmpParam.Altered Then
                                Dim toleranceGPValue As IGPValue
                                toleranceGPValue = CType(pGPUtilities.UnpackGPValue(pTmpParam), IGPValue)
                                ' The default is written with ten decimals, e.g. 0.0012345 becomes
                                ' "0.0012345000".
                                toleranceGPValue.SetAsText(defaultTolerance.ToString("F10"))
                                pGPUtilities.PackGPValue(toleranceGPValue, pTmpParam)
                                ' Validation is rerun so the message array reflects the newly
                                ' written tolerance instead of the previous empty value.
                                gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                            End If
                        End If
                    ElseIf i = 1 Then

                        strPath = pGPValue.GetAsText
                        If strPath.Contains("%") Then strPath = ET_Utils.ET_DecodeVars(strPath)
                        ' Classifies the output destination; an empty result skips all output
                        ' schema work for this parameter.
                        fsName = UsedInGP.ET_DatasourceTypeDetail(strPath)
                        If fsName <> String.Empty Then
                            Dim tempParam1 As IGPParameter
                            tempParam1 = paramvalues.Element(0)
                            Dim inputGP As IGPValue

                            inputGP = CType(pGPUtilities.UnpackGPValue(tempParam1), IGPValue)
                            Dim myTable As IDETable
                            myTable = pGPUtilities.DecodeDETable(inputGP)
                            ' Leaving the Try stops the loop and returns the messages collected so
                            ' far.
                            If myTable Is Nothing Then Exit Try
                            Dim inFeatClass As IDEFeatureClass
                            inFeatClass = CType(myTable, IDEFeatureClass)
                            inputFields = CType(myTable.Fields, IFieldsEdit)

                            ' The input field set is cloned so the edits for the output schema
                            ' leave the input's own field collection untouched.
                            cloneOP = CType(inputFields, IClone)
                            outputFields = CType(cloneOP.Clone, IFieldsEdit)

                            dbfFields = Nothing
                            ' Shapefile outputs get fields converted for the dBASE table;
                            ' geodatabase outputs are converted separately; any other workspace is
                            ' rejected.
                            If fsName = "Shapefile" Then
                                dbfFields = UsedInGP.ET_ConvertToDbfFields2(CType(outputFields, IFields), Nothing)
                            ElseIf fsName = "PGDB" Or fsName = "FGDB" Then
                                Dim doesExist As Boolean = True
                                ' The name is rejected only when the check itself succeeds and
                                ' reports doesExist as False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(strPath, doesExist) Then
                                    If Not (doesExist) Then
                                        gpMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit Try
                                    End If
                                End If
                                dbfFields = UsedInGP.ET_ConvertToPGDBFields2(CType(outputFields, IFields))
                            Else : gpMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                Exit Try
                            End If
                            ' If the conversion yields Nothing, the cloned input fields are used
                            ' unchanged.
                            If Not dbfFields Is Nothing Then
                                outputFields = CType(dbfFields, IFieldsEdit)
                            End If

                            ' The output value is cloned, marked as polygon and given the
                            ' converted fields, then packed back so the dialog and later tools see
                            ' the output schema before the tool runs.
                            cloneOP = CType(pGPValue, IClone)
                            outputGPValue = CType(cloneOP.Clone, IGPValue)

                            outputFC = CType(outputGPValue, IDEFeatureClass)
                            outputFC.ShapeType = esriGeometryType.esriGeometryPolygon
                            outTable = CType(outputFC, IDETable)
                            outTable.Fields = CType(outputFields, IFields)
                            outputGPValue = CType(outTable, IGPValue)
                            pGPUtilities.PackGPValue(outputGPValue, pEditPar)
                        End If

                    ElseIf i = 2 Then

                        'Fuzzy tolerance parameter treatment
                        If CType(pGPValue.GetAsText, Double) < 0 Then
                            gpMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        ElseIf CType(pGPValue.GetAsText, Double) = 0 Then
                            'if the tolerance is 0 then the default tolerance will be used
                            gpMessages.ReplaceWarning(i, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
                        ElseIf CType(pGPValue.GetAsText, Double) > defaultTolerance * 100000 And defaultTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
                        ElseIf CType(pGPValue.GetAsText, Double) < defaultTolerance / 100 And defaultTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is too small. Some of the problems might not be solved!")
                        ElseIf CType(pGPValue.GetAsText, Double) > defaultTolerance * 1000 And defaultTolerance <> 0 Then
                            gpMessages.ReplaceWarning(i, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
                        End If


                    ElseIf i = 3 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            strPath = pGPValue.GetAsText

                            If strPath.Contains("%") Then strPath = ET_Utils.ET_DecodeVars(strPath)
                            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFC, Nothing)

                            ' inputFeatureClass is filled only during the index 0 pass; if the
                            ' input was empty or missing, the coordinate system comparison is
                            ' skipped.
                            If Not inputFeatureClass Is Nothing Then

                                inputGeoDS = CType(inputFeatureClass, IGeoDataset)
                                inputSR = inputGeoDS.SpatialReference
                                inputGeoDS = CType(inputFC, IGeoDataset)
                                outputSR = inputGeoDS.SpatialReference
                                ' The input's spatial reference is compared with the label points'
                                ' spatial reference, and a mismatch becomes an error on parameter
                                ' 3.
                                If ETCommon.ET_CompareGCS(inputSR, outputSR) = False Then
                                    gpMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                End If

                            End If

                        End If

                    End If

                End If
            Next i

        Catch ex As Exception
            ' Err.Description reflects the exception just caught, so the message carries its text.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gpMessages
        End Try
        Return gpMessages
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim inputFeatureClass As IFeatureClass = Nothing
        Dim tempParam As IGPParameter
        Dim outputGPString As String
        Dim fuzzyTolerance As Double
        Dim labelPointsFeatureClass As IFeatureClass = Nothing

        Try

            'input feature class
            pArray = paramvalues
            ' Indices match ParameterInfo: 0 input, 1 output, 2 tolerance, 3 label points.
            tempParam = pArray.Element(0)
            pGPValue = tempParam.Value
            ' Values from model variables are unpacked so DecodeFeatureLayer receives a concrete
            ' layer value.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities.UnpackGPValue(pGPValue), IGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFeatureClass, Nothing)

            'output feature class
            tempParam = pArray.Element(1)
            pGPValue = tempParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities.UnpackGPValue(pGPValue), IGPValue)
            outputGPString = pGPValue.GetAsText
            Dim gpSettings As IGeoProcessorSettings = envMgr

            ' An existing output is deleted only when the environment allows overwriting;
            ' otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput = True Then
                    message.AddWarning(outputGPString & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputGPString & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'fuzzy tolerance
            tempParam = pArray.Element(2)
            pGPValue = tempParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities.UnpackGPValue(pGPValue), IGPValue)

            ' Non-numeric text, such as an empty value, falls back to the tolerance computed from
            ' the input; a numeric 0 is passed through as 0.
            If IsNumeric(pGPValue.GetAsText) = True Then
                fuzzyTolerance = CType(pGPValue.GetAsText, Double)
            Else
                fuzzyTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(inputFeatureClass)
            End If


            'input label points feature class
            tempParam = pArray.Element(3)
            ' An empty optional label points parameter leaves the class as Nothing, which later
            ' drops it from the command.
            If tempParam.Value.IsEmpty Then
                labelPointsFeatureClass = Nothing
            Else

                pGPValue = tempParam.Value
                If TypeOf pGPValue Is IGPVariable Then pGPValue = CType(pGPUtilities.UnpackGPValue(pGPValue), IGPValue)

                pGPUtilities.DecodeFeatureLayer(pGPValue, labelPointsFeatureClass, Nothing)
            End If

            Dim errString As String = "Check log file for details."
            Dim toolName As String = "BuildPolygons"
            ' Paths are quoted so spaces survive. With input P, output O, tolerance 0.5 and no
            ' label points, the command becomes BuildPolygons "P" "O" 0.5 followed by a trailing
            ' space.
            Dim parameterString As String = """" & UsedInGP.ET_GetDatasetPath(inputFeatureClass) & """" & " " & """" & outputGPString & """" & " "
            Dim lpfcString As String

            lpfcString = ""

            If Not labelPointsFeatureClass Is Nothing Then
                lpfcString = """" & UsedInGP.ET_GetDatasetPath(labelPointsFeatureClass) & """"
            End If


            ' The Double is turned into text by VB string concatenation, which uses the current
            ' culture's number format.
            Dim commandString As String = toolName & " " & parameterString & fuzzyTolerance & " " & lpfcString
            ' A False result from the runner becomes a tool error message; the tool itself does
            ' not throw.
            If LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(commandString) = False Then
                message.AddError(2, "Error occured in " & toolName & errString)
            End If

        Catch ex As Exception
            ' Any exception in Execute ends up here as a single error message instead of reaching
            ' the geoprocessing framework.
            message.AddError(2, "Build Polygon error: " & Err.Description)
        End Try

    End Sub

#End Region
End Class
