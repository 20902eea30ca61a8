' Registers a geoprocessing tool that turns polyline features into station lines by handing the
' real work to an external runner. ParameterInfo defines six parameters. Validate and Execute both
' address them by position 0 to 5. Validate checks the user's values and builds the output schema
' from the input's fields. Execute reads the values and packs them into one command string for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared between
' these calls: Validate fills pArray with parameter definitions only while it is Nothing, and
' Execute replaces it with the runtime values.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANStationLines
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch value reused by every step of Validate and Execute; each step overwrites it before
    ''' reading it, so it carries nothing between steps.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list used by the Validate loop; Validate builds it only when it is Nothing, and
    ''' Execute sets it to the runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single utilities instance serves every call made on this tool object.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' The getter defers to ET_AllowBackground and the setter discards the assigned value, so the
    ''' host cannot change this setting.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#Region "IGPFunction Members"


    ''' <summary>
    ''' Caption shown to users; the internal tool name is the separate Name property below.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Station Lines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim i As Integer = 97
            ' The function-name object comes from a shared helper keyed by this index.
            Return LORBEVANUtils.CreateFunctionNames(i)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1128
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory of the running application, so it must
            ' be deployed beside it.
            Return My.Application.Info.DirectoryPath & "\" & "VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANStationLines.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANStationLines"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the host build its default parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made, so the tool is reported as licensed in every case.
        Return True
    End Function

#Region "Parameters and Validate"
    ''' <summary>
    ''' Parameter positions are a contract: Validate's Select Case and Execute read values by index,
    ''' so reordering or inserting here must be mirrored in both. Any exception returns Nothing
    ''' instead of a partial list.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamArray As IArray = New ArrayClass
                Dim pParam As IGPParameterEdit
                Dim pFeatClassTypes As IGPFeatureClassDomain
                '0 input dataset
                pParam = New GPParameter
                ' The domain limits the input to polyline feature layers.
                pFeatClassTypes = New GPFeatureClassDomain
                pFeatClassTypes.AddType(esriGeometryType.esriGeometryPolyline)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatClassTypes
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                '1 output feature class
                pParam = New GPParameter
                ' The output's shape type and fields are filled in by Validate, case 1.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                '2 station distance
                pParam = New GPParameter
                ' Validate rejects negative distances. Zero passes.
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Station distance"
                pParam.Enabled = True
                pParam.Name = "station_distance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                '3 side to place station lines (to left, to right, ot both)
                pParam = New GPParameter
                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Station lines side"
                pParam.Enabled = True
                pParam.Name = "side"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domain limits the side to Both, Left or Right. Execute passes the
                ' chosen text unchanged into the command string.
                Dim pDomain As IGPCodedValueDomain = New GPCodedValueDomain
                pDomain.AddStringCode("Both", "Both")
                pDomain.AddStringCode("Left", "Left")
                pDomain.AddStringCode("Right", "Right")
                pParam.Domain = pDomain
                pParamArray.Add(pParam)

                '4 get length from M or Z values
                pParam = New GPParameter
                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Get length from"
                pParam.Enabled = True
                pParam.Name = "length_from"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pDomain = New GPCodedValueDomain
                pDomain = New GPCodedValueDomain
                ' Only the first letter of these codes is used later, as C, Z or M, so new codes
                ' must keep distinct first letters.
                pDomain.AddStringCode("Constant", "Constant")
                pDomain.AddStringCode("ZValues", "ZValues")
                pDomain.AddStringCode("MValues", "MValues")
                pParam.Domain = pDomain
                pParamArray.Add(pParam)

                '5 station lines length
                pParam = New GPParameter
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Station lines length"
                pParam.Enabled = True
                pParam.Name = "lines_length"
                ' Optional in the schema, but Validate demands it when length_from starts with
                ' "C".
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArray.Add(pParam)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim FCSource As IFeatureClass = Nothing
        Dim gpMessages As IGPMessages = New GPMessages
        Try
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo()
            ' InternalValidate returns one message per parameter. The loop below reads them by the
            ' same index and may replace them with severity-2 errors.
            gpMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pOriginalParam As IGPParameter
            Dim pGPParamNew As IGPParameter
            Dim pOutValue As IGPValue
            Dim pGPMessage As IGPMessage
            Dim sPath As String
            Dim sDataSourceType As String
            Dim lIndex As Long
            Dim pClone As IClone
            Dim pFieldsEdit As IFieldsEdit
            Dim pFieldsClone As IFieldsEdit
            Dim pField As IFieldEdit
            Dim pDEFeatureClass As IDEFeatureClass
            Dim pDEFeatureClass2 As IDEFeatureClass
            Dim pFields As IFields = Nothing
            Dim sSourceNumericDigits As String = String.Empty
            Dim pGPParam As IGPParameter
            Dim pRESInputValue As IGPValue
            Dim pInputDETable As IDETable
            Dim bIsPGDB As Boolean
            ' Order matters here: FCSource set in case 0 is used by case 4, and
            ' sSourceNumericDigits set in case 4 decides the empty-value check for index 5.
            For i As Integer = 0 To pArray.Count - 1
                pOriginalParam = pArray.Element(i)
                pGPParamNew = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParamNew)
                pGPMessage = gpMessages.GetMessage(i)
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0 'Input dataset
                            ' The input is decoded only if it exists. Otherwise FCSource stays
                            ' Nothing and case 4 skips its Z/M checks.
                            If pGPUtilities.Exists(pGPValue) Then
                                sPath = pGPValue.GetAsText
                                ' Decode any variables
                                If sPath.Contains("%") Then sPath = ET_DecodeVars(sPath)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, FCSource, Nothing)
                            End If
                        Case 1 'Output Feature Class
                            sPath = pGPValue.GetAsText
                            ' Decode any variables
                            If sPath.Contains("%") Then sPath = ET_DecodeVars(sPath)

                            '  first need to get the datasource type of current parameter using it's value or environment if set and available
                            sDataSourceType = UsedInGP.ET_DatasourceTypeDetail(sPath)
                            If sDataSourceType = String.Empty Then Exit Select

                            'input feature class                
                            pGPParam = paramvalues.Element(0)
                            pRESInputValue = pGPUtilities.UnpackGPValue(pGPParam)
                            pInputDETable = pGPUtilities.DecodeDETable(pRESInputValue)
                            ' If the input cannot be decoded as a table, the loop ends here, and
                            ' parameters 2 to 5 get no custom checks.
                            If pInputDETable Is Nothing Then Exit For

                            pDEFeatureClass = pInputDETable
                            pFieldsEdit = pInputDETable.Fields

                            pClone = pFieldsEdit

                            ' Working on a clone keeps the field edits below from changing the
                            ' input's own schema.
                            pFieldsClone = pClone.Clone
                            pFields = Nothing
                            '   then we will convert the fields if necessary
                            If sDataSourceType = "Shapefile" Then
                                pFields = ET_ConvertToDbfFields2(pFieldsClone, Nothing)
                            ElseIf sDataSourceType = "PGDB" Or sDataSourceType = "FGDB" Then
                                ' The flag is set to True and handed to the existence check. If
                                ' the check reports an existing feature class and the flag is
                                ' False after the call, the name is refused.
                                bIsPGDB = True
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sPath, bIsPGDB) Then
                                    If bIsPGDB = False Then
                                        gpMessages.ReplaceError(i, 2, pOriginalParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFields = ET_ConvertToPGDBFields2(pFieldsClone)
                            Else
                                gpMessages.ReplaceError(i, 2, pOriginalParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' When conversion yields Nothing, the unconverted clone is used as it
                            ' is.
                            If Not pFields Is Nothing Then
                                pFieldsClone = pFields
                            End If

                            ' The four ET_ fields are added only if absent, so repeated validation
                            ' never duplicates them. ET_ID is an integer; ET_Angle, ET_Station and
                            ' ET_Length are doubles.
                            lIndex = pFieldsClone.FindField("ET_ID")
                            If lIndex = -1 Then
                                pField = New Field
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsClone.AddField(pField)
                            End If
                            lIndex = pFieldsClone.FindField("ET_Angle")
                            If lIndex = -1 Then
                                pField = New Field
                                pField.Name = "ET_Angle"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFieldsClone.AddField(pField)
                            End If
                            lIndex = pFieldsClone.FindField("ET_Station")
                            If lIndex = -1 Then
                                pField = New Field
                                pField.Name = "ET_Station"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFieldsClone.AddField(pField)
                            End If
                            lIndex = pFieldsClone.FindField("ET_Length")
                            If lIndex = -1 Then
                                pField = New Field
                                pField.Name = "ET_Length"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFieldsClone.AddField(pField)
                            End If

                            ' The output value is cloned, set to polyline with the built fields,
                            ' and packed back. This way the host sees the expected output schema
                            ' before Execute runs.
                            pClone = pGPValue
                            pOutValue = pClone.Clone

                            pDEFeatureClass2 = pOutValue
                            pDEFeatureClass2.ShapeType = esriGeometryType.esriGeometryPolyline
                            pInputDETable = pDEFeatureClass2
                            pInputDETable.Fields = pFieldsClone

                            pOutValue = pInputDETable
                            pGPUtilities.PackGPValue(pOutValue, pGPParamNew)

                        Case 2 '"station_distance"
                            ' Non-numeric text makes CDbl throw. That lands in the Catch below and
                            ' reports one "EH" error instead of a per-parameter message.
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                gpMessages.ReplaceError(i, 2, pOriginalParam.DisplayName & ":  Negative values are not allowed!")
                            End If

                        ' The coded-value domain already constrains the side, so no further check
                        ' is made.
                        Case 3 '"side"

                        Case 4 '"length_from"
                            ' The first letter tells the modes apart: "C" for Constant, "Z" for
                            ' ZValues, "M" for MValues.
                            sSourceNumericDigits = Left(pGPValue.GetAsText, 1) ' get this to distinguish the associated edit box
                            ' Without a decoded input there is nothing to test, so Z or M is
                            ' accepted unchecked.
                            If Not FCSource Is Nothing Then
                                If sSourceNumericDigits = "Z" Then
                                    If Not ET_FCHasZ(FCSource) Then gpMessages.ReplaceError(i, 2, "The input dataset does not have Z values.")
                                ElseIf sSourceNumericDigits = "M" Then
                                    If Not ET_FCHasM(FCSource) Then gpMessages.ReplaceError(i, 2, "The input dataset does not have M values.")
                                End If
                            End If

                        Case 5 ' "lines_length"
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                gpMessages.ReplaceError(i, 2, pOriginalParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                    End Select
                Else
                    ' Only an empty lines_length is checked. For example, length_from "Constant"
                    ' with no length gives an error, while "ZValues" with no length passes,
                    ' because the length is then read from the data.
                    If i = 5 Then
                        If sSourceNumericDigits = "C" Then gpMessages.ReplaceError(i, 2, "A numeric value is required for the length of the station lines.")
                    End If
                End If
            Next i

            Return gpMessages

        Catch ex As Exception
            ' Err.Description holds the caught exception's message. Every unexpected failure
            ' becomes this single severity-2 error.
            gpMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return gpMessages
        End Try

    End Function

#End Region

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim FCSource As IFeatureClass = Nothing
        Try

            ' From here on, pArray holds the runtime values, not the parameter definitions.
            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value

            ' A value may arrive wrapped in a variable. Each parameter is unwrapped the same way
            ' before it is read.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' FCSource is filled from the input layer and used later only to get the dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, FCSource, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sOutPath As String = pGPValue.GetAsText

            'Deal with overwrite setting
            Dim gpSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted before the run when overwriting is enabled. Otherwise
            ' the tool stops with an error and nothing is started.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput Then
                    message.AddWarning(sOutPath & " " & "exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutPath & " " & "exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' This is the station distance from parameter 2. CDbl throws on non-numeric text,
            ' which ends in the Catch at the bottom.
            Dim dblProfileScale As Double = CDbl(pGPValue.GetAsText)

            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sStationSide As String = pGPValue.GetAsText

            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Only the mode letter (C, Z or M) is sent to the runner.
            Dim sGetLengthFrom As String = Left(pGPValue.GetAsText, 1)

            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty or non-numeric length becomes 0, so the command string always ends with a
            ' number.
            Dim dLineLength As Double
            If Not pGPValue.IsEmpty Then
                If IsNumeric(pGPValue.GetAsText) Then
                    dLineLength = CDbl(pGPValue.GetAsText)
                Else
                    dLineLength = 0
                End If
            Else
                dLineLength = 0
            End If

            Dim smessage As String = "Check log file for details."
            Dim RunFunctionStr As String
            Dim LORBEVANName As String
            Dim psource As String
            Dim poutput As String
            Dim bProcessStarted As Boolean

            LORBEVANName = "CreateStationLines"
            ' Both paths are wrapped in double quotes, so paths containing spaces stay single
            ' arguments.
            psource = """" & UsedInGP.ET_GetDatasetPath(FCSource) & """"
            poutput = """" & sOutPath & """"

            ' Arguments are space-separated in a fixed order. For example, input C:\d\roads.shp,
            ' output C:\o\st.shp, distance 100, Both, Constant and length 25 give:
            ' CreateStationLines "C:\d\roads.shp" "C:\o\st.shp" 100 Both C 25. The doubles are
            ' turned into text with the current culture's number format.
            RunFunctionStr = LORBEVANName & " " & _
                                psource & " " & poutput & " " & dblProfileScale & " " & _
                                sStationSide & " " & sGetLengthFrom & " " & dLineLength
            ' Only the Boolean result is examined; the tool reports an error solely when it is
            ' False.
            bProcessStarted = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(RunFunctionStr)

            If Not bProcessStarted Then
                message.AddError(2, "Error occured in " & LORBEVANName & smessage)
            End If

        Catch ex As Exception
            ' Any exception, including failed CDbl conversions above, is reported as one error
            ' with the exception's message.
            message.AddError(2, "Station Lines error: " & Err.Description)
        End Try

    End Sub
#End Region

End Class
