' Wraps an external AggregatePolygons command as an ArcGIS geoprocessing tool with four
' parameters: a polygon input layer, an output feature class, an aggregate tolerance and an
' optional area tolerance. ParameterInfo defines those parameters. Validate runs the framework's
' standard validation, then adds its own checks per index and rewrites the output parameter's
' schema from the input's fields. Execute unpacks the same indexes, handles an output that already
' exists, and passes one command line to LORBEVAN_RunFunction. Validate and Execute share the
' pArray and pGPValue fields, so both depend on the same parameter order, 0 to 3.
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Geoprocessing tool that checks its four parameters and hands the merge to an external
''' AggregatePolygons command run through LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANAggregatePolygons
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder that Validate and Execute reassign for each parameter they read; nothing in
    ''' it is needed between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this once from ParameterInfo when it is Nothing. Execute replaces it with the
    ''' runtime values, so after Execute it holds those values rather than freshly built
    ''' definitions.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#Region "IGPToolBackground Members"

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' ET_AllowBackground decides background support; the setter below ignores any
            ' assignment.
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

#End Region

#Region "IGPFunction Members"

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Aggregate Polygons"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The name object comes from LORBEVANUtils.CreateFunctionNames, keyed by this integer.
            Dim iType As Integer = 79
            Return LORBEVANUtils.CreateFunctionNames(iType)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1001
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved against the running application's directory, so it must be
            ' installed beside it.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANAggregatePolygons.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANAggregatePolygons"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always reports the tool as licensed; no license check is made.
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                ' The order in which parameters are added fixes the indexes that Validate and
                ' Execute read: 0 input, 1 output, 2 aggregate tolerance, 3 area tolerance.
                Dim pArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                '0
                Dim pFCDef As IGPFeatureClassDomain
                Dim pParamEdit As IGPParameterEdit = New GPParameter
                pFCDef = New GPFeatureClassDomain
                ' The domain limits the input to layers with polygon geometry.
                pFCDef.AddType(esriGeometryType.esriGeometryPolygon)

                pParamEdit.DataType = New GPFeatureLayerType
                pParamEdit.Domain = pFCDef
                pParamEdit.Value = New GPFeatureLayer
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Input Dataset"
                pParamEdit.Name = "input_dataset"
                pParamEdit.Enabled = True
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pParamEdit)

                '1
                pParamEdit = New GPParameter
                pParamEdit.DataType = New DEFeatureClassType

                ' Starts as an empty feature class value; Validate later replaces it with a copy
                ' that carries the converted fields.
                pParamEdit.Value = New DEFeatureClass
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamEdit.DisplayName = "Output Feature Class"
                pParamEdit.Name = "out_feature_class"
                pParamEdit.Enabled = True
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pParamEdit)

                '2
                pParamEdit = New GPParameter
                pParamEdit.DataType = New GPDoubleType

                pParamEdit.Value = New GPDouble
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Aggregate tolerance"
                pParamEdit.Enabled = True
                pParamEdit.Name = "Aggregate_tolerance"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pParamEdit)

                '3
                pParamEdit = New GPParameter
                pParamEdit.DataType = New GPDoubleType

                pParamEdit.Value = New GPDouble
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Area tolerance. The holes with area smaller than this tolerance will be removed. If 0 or missing - all holes will be removed."
                pParamEdit.Enabled = True
                pParamEdit.Name = "area_tolerance"
                ' Optional; Execute substitutes 0 when this is left empty.
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArr.Add(pParamEdit)

                Return pArr
            Catch
                ' Any failure while building yields Nothing, and Validate would then cache that in
                ' pArray.
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessages
        Try

            ' The definitions are built lazily and kept for later Validate calls on the same
            ' instance.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If

            ' The standard validation returns messages indexed like the parameters, so
            ' GetMessage(i) and ReplaceError(i, ...) below refer to parameter i.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                Dim pGPParameter As IGPParameter = pArray.Element(i)
                Dim pParam As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParam)
                Dim pMessage As IGPMessage = pMessages.GetMessage(i)

                ' Empty values skip every custom check, so an empty optional area tolerance raises
                ' no error here.
                If Not pGPValue.IsEmpty() Then
                    If i = 0 Then 'load fields from input fc or table
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sValue As String = pGPValue.GetAsText
                            If sValue.Contains("%") Then sValue = ET_Utils.ET_DecodeVars(sValue)

                        End If
                    ElseIf i = 1 Then 'check output class name
                        Dim sValue As String = pGPValue.GetAsText
                        If sValue.Contains("%") Then sValue = ET_Utils.ET_DecodeVars(sValue)

                        ' A non-empty type triggers the schema work. Only "Shapefile", "PGDB" and
                        ' "FGDB" are accepted; any other non-empty type becomes an "Unsupported
                        ' output workspace" error.
                        Dim sType As String = ET_DatasourceTypeDetail(sValue)
                        If sType <> String.Empty Then
                            Dim pParam0 As IGPParameter = paramvalues.Element(0) 'input
                            Dim pGPValue1 As IGPValue = pGPUtilities.UnpackGPValue(pParam0)
                            Dim pInDETable As IDETable = pGPUtilities.DecodeDETable(pGPValue1)
                            ' Exit For ends the whole loop, so the tolerance checks for indexes 2
                            ' and 3 are also skipped on this path.
                            If pInDETable Is Nothing Then Exit For
                            Dim pInFC As IDEFeatureClass = CType(pInDETable, IDEFeatureClass)

                            Dim pInFields As IFieldsEdit = pInDETable.Fields
                            Dim pIClone As IClone = pInFields
                            ' The input's fields are cloned so that the conversions below work on
                            ' a copy and leave the input's field set unchanged.
                            Dim pOutFields As IFieldsEdit = pIClone.Clone

                            Dim pTestOutFields As IFields = Nothing

                            If sType = "Shapefile" Then
                                ' Shapefile output: the cloned fields are converted by
                                ' ET_ConvertToDbfFields2.
                                pTestOutFields = ET_ConvertToDbfFields2(pOutFields, Nothing)

                            ElseIf sType = "PGDB" Or sType = "FGDB" Then
                                Dim bOverwritePGDB As Boolean = True
                                ' If an existing class is reported and bOverwritePGDB comes back
                                ' False, the name is rejected and the loop stops.
                                Dim bPGDB As Boolean = ET_DoesPGDBFeatureClassExist(sValue, bOverwritePGDB)
                                If bPGDB = True Then
                                    If bOverwritePGDB = False Then
                                        pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pTestOutFields = ET_ConvertToPGDBFields2(pOutFields)
                            Else
                                pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' When a conversion returns Nothing, the cloned input fields are used
                            ' as they are.
                            If Not pTestOutFields Is Nothing Then pOutFields = pTestOutFields
                            pIClone = CType(pGPValue, IClone)

                            ' The output value is cloned, set to polygon and given the converted
                            ' fields, then packed back into the output parameter so it carries the
                            ' expected schema.
                            Dim pNewFilteredFCGPVal As IGPValue = CType(pIClone.Clone, IGPValue)
                            Dim pDEFC As IDEFeatureClass = CType(pNewFilteredFCGPVal, IDEFeatureClass)

                            pDEFC.ShapeType = esriGeometryType.esriGeometryPolygon

                            pInDETable = CType(pDEFC, IDETable)
                            pInDETable.Fields = pOutFields

                            pNewFilteredFCGPVal = CType(pInDETable, IGPValue)
                            pGPUtilities.PackGPValue(pNewFilteredFCGPVal, pParam)
                        End If

                    ElseIf i = 2 Then 'Aggregate tolerance
                        ' The text is converted with CDbl: "-1" gives an error, while "0" and
                        ' "2.5" pass. Text that cannot be converted throws, and the Catch below
                        ' turns that into an "EH" error message.
                        If CDbl(pGPValue.GetAsText) < 0 Then pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                    ElseIf i = 3 Then 'Area tolerance
                        If CDbl(pGPValue.GetAsText) < 0 Then pMessages.ReplaceError(i, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                    End If
                End If

            Next
            Return pMessages
        Catch
            ' Any exception inside the loop ends validation with one general error appended to the
            ' messages gathered so far.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        ' DecodeFeatureLayer fills this with the input layer's feature class; ET_GetDatasetPath
        ' later turns it into the command's input path.
        Dim _deFC As IFeatureClass = Nothing

        Dim dblAggregate As Double
        Dim dblSnap As Double

        Try
            pArray = paramvalues
            '0 Input
            Dim pParam As IGPParameter
            pParam = pArray.Element(0)
            pGPValue = pParam.Value

            ' A value can arrive wrapped as a variable, so it is unpacked before use; the same
            ' step is repeated for each parameter.
            If TypeOf pGPValue Is IGPVariable Then

                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, _deFC, pQueryFilter)

            '1 output
            Dim sFC As String
            pParam = pArray.Element(1)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            sFC = pGPValue.GetAsText

            Dim pEnvMGR As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted with a warning when the overwrite setting is on.
            ' Otherwise the tool reports an error and returns before any command is run.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnvMGR.OverwriteOutput Then
                    message.AddWarning(sFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' Aggregate tolerance
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Required parameter; unlike index 3, no empty check is made before the CDbl
            ' conversion.
            dblAggregate = CDbl(pGPValue.GetAsText)

            'Area tolerance
            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty area tolerance becomes 0, which the parameter's description says removes
            ' all holes.
            If pGPValue.IsEmpty Then
                dblSnap = 0
            Else
                dblSnap = CDbl(pGPValue.GetAsText)
            End If

            Dim sError As String = "Check log file for details."

            Dim pTool As String = "AggregatePolygons"
            ' Both paths are quoted so that spaces survive. Example: input C:\data\parcels.shp,
            ' output C:\out\agg.shp, tolerances 10 and 0 give AggregatePolygons
            ' "C:\data\parcels.shp" "C:\out\agg.shp" 10 0.
            Dim pInput As String = """" & ET_GetDatasetPath(_deFC) & """"
            Dim pOut As String = """" & sFC & """"
            ' CStr formats the tolerances using the current culture's number format.
            Dim sCMD As String = pTool & " " & pInput & " " & pOut & " " & CStr(dblAggregate) & " " & CStr(dblSnap)

            Dim pLORBEVAN_RunCYVOVO As Boolean = LORBEVAN_RunFunction(sCMD)
            ' Only a False return is reported; the details are expected in the log, not in these
            ' messages.
            If pLORBEVAN_RunCYVOVO = False Then
                message.AddError(2, "Error occured in " & pTool & sError)
            End If

        Catch
            ' Any exception, including conversion failures, becomes a single error message and is
            ' not rethrown.
            message.AddError(2, "Aggregate polygons error: " & Err.Description)
        End Try
    End Sub

#End Region
End Class
