' Defines a geoprocessing tool that takes a polygon feature layer and an output feature class
' name, then hands the work to an external runner as one command string. ParameterInfo builds the
' two parameters in a fixed order, input at index 0 and output at index 1, and Validate and
' Execute both read them by those indexes. Validate derives the output schema from the input's
' fields, converts it for the target workspace type, adds ET_X, ET_Y and ET_Depth double fields,
' and stores the result on the output parameter as a point feature class description. Execute
' resolves both paths, applies the overwrite setting and calls
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, while the pArray and pGPValue fields carry working
' state between these methods.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANPolygonsToDeepestPoints
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Scratch value that Validate and Execute both overwrite. It holds whichever parameter value
    ''' was unpacked most recently.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is still Nothing. Execute assigns the
    ''' incoming parameter values to it, so the two methods share whatever was stored last.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities
    Public Sub New()
        ' One GPUtilities instance serves every unpack, pack, validate, existence and delete call
        ' in this class.
        pGPUtilities = New GPUtilities
    End Sub
#Region "Implementation of IGPFunction"
    ''' <summary>
    ''' The setter discards the assigned value, so the flag always comes from
    ''' ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            CanRunInBackground = ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygons To Deepest Points"
        End Get
    End Property
    '''<summary>Name object. Provides a name and metadata for the GPTool. Required.</summary>
    '''
    '''<remarks>Classes implementing this interface can be used to access tool metadata such as category, 
    '''toolbox alias, and more. This interface is also used when accessing <see cref="IGPTool">IGPTools</see> 
    '''(in-process or local), in addition to GPFunctions.
    ''' </remarks>
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pName As IName
            pName = LORBEVANUtils.CreateFunctionNames(153)
            Return CType(pName, IName)
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 2003
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved against the running application's directory, not against
            ' the toolbox location.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonsToDeepestPoints.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonsToDeepestPoints"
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
        ' No license check is made, so the tool reports itself as licensed in every case.
        Return True
    End Function
    ''' <summary>ParameterInfo - array of Parameters</summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim pArray As IArray
                pArray = New ESRI.ArcGIS.esriSystem.Array
                'Input Dataset
                Dim pParameter As IGPParameterEdit
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pGpFeatureLayerDomain As IGPFeatureClassDomain
                pGpFeatureLayerDomain = New GPFeatureClassDomain
                ' Restricting the domain to polygon geometry keeps point and line layers out of
                ' the input parameter.
                pGpFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParameter.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pParameter.Domain = CType(pGpFeatureLayerDomain, IGPDomain)
                pParameter.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input Dataset"
                pParameter.Name = "input_dataset"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParameter)

                'Output Dataset
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Only the data element type is set here. The real fields and point shape type are
                ' filled in by Validate once an input and an output path are known.
                pParameter.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pParameter.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Feature Class"
                pParameter.Name = "out_feature_class"
                pParameter.Enabled = True
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParameter)

                IGPFunction_ParameterInfo = pArray
            Catch
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim msg As IGPMessage
        Dim GPMsgs As IGPMessages = New GPMessages
        Dim pFC As IFeatureClass = Nothing

        Try
            ' The parameter definitions are built once and then reused on later validations.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate produces one message per parameter, and the loop below may replace
            ' the message at index i.
            GPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i As Integer = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(i)
                Dim pParamvar As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParamvar)
                msg = GPMsgs.GetMessage(i)
                ' Empty parameters are skipped, so the output schema is only built after the user
                ' has supplied a path.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim InputDS As String = pGPValue.GetAsText
                            ' Paths containing "%" are passed through ET_Utils.ET_DecodeVars
                            ' before they are used.
                            If InputDS.Contains("%") Then InputDS = ET_Utils.ET_DecodeVars(InputDS)
                        End If
                    ElseIf i = 1 Then
                        Dim OutDSPT As String = pGPValue.GetAsText
                        If OutDSPT.Contains("%") Then OutDSPT = ET_Utils.ET_DecodeVars(OutDSPT)
                        ' An empty type detail means the output location was not recognised, and
                        ' then no schema is produced at all.
                        Dim sDSTypeDetail As String = UsedInGP.ET_DatasourceTypeDetail(OutDSPT)
                        If Not sDSTypeDetail = "" Then
                            ' The field template comes from the input parameter at index 0, not
                            ' from the output. If the input cannot be decoded as a table,
                            ' validation stops here.
                            Dim OutputFC As IDETable = pGPUtilities.DecodeDETable(pGPUtilities.UnpackGPValue(paramvalues.Element(0)))
                            If OutputFC Is Nothing Then GoTo NextStep
                            Dim pDEFC As IDEFeatureClass = OutputFC
                            Dim pFields As IFieldsEdit = OutputFC.Fields
                            Dim pClone As IClone
                            pClone = pFields
                            ' The fields are cloned so that the conversions and additions below
                            ' work on a copy rather than on the input's own field set.
                            Dim pFieldsEdit As IFieldsEdit = pClone.Clone
                            Dim pFieldEdit As IFieldEdit
                            Dim outFields As IFields = Nothing
                            If sDSTypeDetail = "Shapefile" Then
                                ' For a shapefile target the fields are converted to DBF form. If
                                ' the converter returns Nothing, the unconverted clone is kept by
                                ' the check below.
                                outFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFieldsEdit, IFields), Nothing)
                            ElseIf sDSTypeDetail = "PGDB" Or sDSTypeDetail = "FGDB" Then
                                Dim bIsUnique As Boolean = True
                                ' For geodatabase targets, an existing feature class reported as
                                ' not unique turns the output message into an error and ends
                                ' validation.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(OutDSPT, bIsUnique) Then
                                    If Not bIsUnique Then
                                        GPMsgs.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo NextStep
                                    End If
                                End If
                                outFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFieldsEdit, IFields))
                            Else
                                ' Any other workspace type becomes an error on the output
                                ' parameter.
                                GPMsgs.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                GoTo NextStep
                            End If
                            If Not outFields Is Nothing Then
                                pFieldsEdit = outFields
                            End If

                            ' Each of the three coordinate and depth fields is added only when
                            ' missing. This means a second validation pass does not create
                            ' duplicate fields.
                            Dim idx As Integer = pFieldsEdit.FindField("ET_X")
                            If idx = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_X"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            idx = pFieldsEdit.FindField("ET_Y")
                            If idx = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_Y"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            idx = pFieldsEdit.FindField("ET_Depth")
                            If idx = -1 Then
                                pFieldEdit = New Field
                                pFieldEdit.Name_2 = "ET_Depth"
                                pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pFieldEdit)
                            End If

                            ' The output value is cloned, switched to point geometry, given the
                            ' prepared fields and then packed back into the output parameter. This
                            ' way the output carries the point schema.
                            pClone = pGPValue
                            Dim outFC As IGPValue = pClone.Clone
                            pDEFC = outFC
                            pDEFC.ShapeType = esriGeometryType.esriGeometryPoint
                            OutputFC = pDEFC
                            OutputFC.Fields = pFieldsEdit
                            outFC = OutputFC
                            pGPUtilities.PackGPValue(outFC, pParamvar)
                        End If
                    End If
                End If
            Next
' Every GoTo jumps here, which ends the loop. The messages gathered so far, including any replaced
' error, are returned.
NextStep:
            IGPFunction_Validate = GPMsgs
        Catch
            ' Unexpected exceptions are reported as one error carrying the "EH" prefix, instead of
            ' propagating out of Validate.
            GPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = GPMsgs
        End Try
    End Function
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim m_GPFeatureLayer As IFeatureClass = Nothing
        Try
            pArray = paramvalues
            Dim pParam1 As IGPParameter = pArray.Element(0)
            pGPValue = pParam1.Value
            ' Values may arrive wrapped in a geoprocessing variable, for example from a model, so
            ' they are unpacked before they are decoded.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer yields the underlying feature class, and only that class's
            ' dataset path is used further down.
            pGPUtilities.DecodeFeatureLayer(pGPValue, m_GPFeatureLayer, pQueryFilter)

            Dim pParam2 As IGPParameter = pArray.Element(1)
            pGPValue = pParam2.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim OutPath As String = pGPValue.GetAsText

            Dim pEnvMGR As IGeoProcessorSettings = envMgr
            ' When the output already exists, the geoprocessor's OverwriteOutput setting decides
            ' the outcome. If it is on, the existing data is deleted after a warning. If it is
            ' off, an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnvMGR.OverwriteOutput Then
                    message.AddWarning(OutPath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Dim errMsg As String = "Check log file for details."
            Dim toolName As String = "PolygonsToDeepestPoints"
            ' Each path is wrapped in double quotes, so a path containing spaces still stays one
            ' delimited argument.
            Dim InputFCPath As String = """" & UsedInGP.ET_GetDatasetPath(m_GPFeatureLayer) & """"
            Dim OutputPath As String = """" & OutPath & """"

            ' For an input C:\data\lakes.shp and an output C:\out\pts.shp, this gives:
            ' PolygonsToDeepestPoints "C:\data\lakes.shp" "C:\out\pts.shp".
            Dim strContent As String = toolName & " " & InputFCPath & " " & OutputPath

            ' The external runner's Boolean result is the only failure signal. A False result adds
            ' an error pointing to the log file.
            If Not LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strContent) Then
                message.AddError(2, "Error occured in " & toolName & errMsg)
            End If

        Catch
            ' Exceptions from decoding, deleting or running are turned into an error message, so
            ' Execute does not throw.
            message.AddError(2, "Features To Bounding Circles error: " & Err.Description)
        End Try
    End Sub
#End Region
End Class
