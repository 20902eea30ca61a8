' Exposes a geoprocessing tool that takes a polygon feature layer and an output feature class
' path, and hands the actual work to an external runner as one command string. ParameterInfo
' builds the two-parameter schema. Validate caches that schema in pArray on first use and walks it
' in step with the supplied values, so index 0 is the input and index 1 the output. Once the
' output path resolves to a recognised workspace type, Validate derives the output schema from the
' input fields plus ET_X, ET_Y and ET_Radius doubles with polygon geometry, and packs it back into
' the output parameter. Execute re-reads both values, applies the overwrite setting, then builds
' the quoted command and reports a failed run through the message list.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports System.IO.File
Imports ZENDADEX.ETCommon
Imports ZENDADEX.LORBEVANUtils
Imports ZENDADEX.ET_Utils
''' <summary>
''' Implements IGPFunction for the tool contract and IGPToolBackground so the framework can ask
''' whether the tool may run in background processing.
''' </summary>
Public Class LORBEVANPolygonToMaxInscribedCircles
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

#Region "Internal Properties"
    ''' <summary>
    ''' Scratch value shared by Validate and Execute; each of them overwrites it with the parameter
    ''' value it has just unpacked.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list; Validate fills it lazily from ParameterInfo, and Execute replaces it with
    ''' the runtime values, so a later Validate on this instance walks those values instead.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ET_AllowBackground; the setter below discards any assigned
            ' value.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region


#Region "ESRII GPFunction Implementation"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Polygons To Maximum Inscribed Circles"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The identifier is handed to CreateFunctionNames, and the resulting object is cast to
            ' IName for the framework.
            Dim ID As Integer = 143
            Return CType(CreateFunctionNames(ID), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1510
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved against the assembly's directory, and HelpContext selects
            ' the topic within it.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonToMaxInscribedCircles.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPolygonToMaxInscribedCircles"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing makes the framework use its default parameter dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pParamList As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' Input Feature Class 
                Dim pFeatDom As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain
                Dim pParam As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pFeatDom = New GPFeatureClassDomain
                ' The domain restricts the input layer to polygon feature classes, so other
                ' geometry types fail InternalValidate.
                pFeatDom.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pParam.Domain = CType(pFeatDom, ESRI.ArcGIS.Geodatabase.IGPDomain)
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamList.Add(pParam)

                ' Output element starts empty; Validate later fills in its shape type and fields.
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pParam.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamList.Add(pParam)

                Return pParamList
            Catch
                ' Any failure while building the list yields Nothing rather than a partial
                ' parameter list.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pFeatCls As IFeatureClass = Nothing
        Dim pMessages As IGPMessages = New GPMessages

        Try

            ' Get the arguments
            If pArray Is Nothing Then
                ' Built once and reused, so the parameter objects are not recreated on every
                ' validation pass.
                pArray = IGPFunction_ParameterInfo
            End If
            ' InternalValidate returns one message per parameter, which is why the loop can
            ' address messages by the same index i through GetMessage and ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pParam2 As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParam2)
                Dim pGPMessage As IGPMessage = pMessages.GetMessage(i)
                ' Empty values are skipped, so the output schema is derived only after the user
                ' has entered an output path.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim inPath As String = pGPValue.GetAsText
                            If inPath.Contains("%") Then
                                inPath = ET_DecodeVars(inPath)
                            End If
                        End If
                    ElseIf i = 1 Then
                        Dim outFeaturePath As String = pGPValue.GetAsText
                        If outFeaturePath.Contains("%") Then
                            outFeaturePath = ET_DecodeVars(outFeaturePath)
                        End If

                        ' An empty result means the path is not recognised yet, and no schema is
                        ' derived for it.
                        Dim outDSType As String = UsedInGP.ET_DatasourceTypeDetail(outFeaturePath)
                        If outDSType <> String.Empty Then
                            ' Get the input table
                            Dim pInGPValue As IGPValue
                            Dim pGPParam As IGPParameter = paramvalues.Element(0)
                            pInGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                            Dim pInDETable As IDETable = pGPUtilities.DecodeDETable(pInGPValue)
                            ' If the input cannot be decoded into a table element, Exit For ends
                            ' validation with only the InternalValidate messages.
                            If pInDETable Is Nothing Then
                                Exit For
                            End If
                            ' Cast to the input featureclass and get a DEFields collection from it
                            Dim pDEFClass As IDEFeatureClass = pInDETable
                            Dim pDEFields As IFieldsEdit = pInDETable.Fields

                            ' Clone the DEFields to a new object to be used as the output fields
                            Dim pClone As IClone = pDEFields
                            ' The fields are cloned so that adding output columns leaves the input
                            ' element's field collection untouched.
                            Dim pOutFields As IFieldsEdit = pClone.Clone
                            Dim pFields As IFields = Nothing

                            ' Shapefile output goes through the dbf field conversion, personal and
                            ' file geodatabases through the geodatabase conversion, and any other
                            ' type gets an error on the output parameter.
                            If outDSType = "Shapefile" Then
                                pFields = UsedInGP.ET_ConvertToDbfFields2(CType(pOutFields, ESRI.ArcGIS.Geodatabase.IFields), Nothing)
                            ElseIf (outDSType = "PGDB" Or outDSType = "FGDB") Then
                                Dim existing As Boolean = True
                                ' The helper reports through its ByRef flag; when it returns True
                                ' and the flag comes back False, the name is rejected and the loop
                                ' stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(outFeaturePath, existing) Then
                                    If Not existing Then
                                        pMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pOutFields, ESRI.ArcGIS.Geodatabase.IFields))
                            Else
                                pMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' When the conversion returns Nothing, the unconverted clone is kept
                            ' as the output schema.
                            If Not pFields Is Nothing Then
                                pOutFields = pFields
                            End If

                            ' Add the X
                            Dim oField As IFieldEdit
                            Dim fieldIndex As Long
                            fieldIndex = pOutFields.FindField("ET_X")
                            ' FindField returns -1 when the name is absent, so each result column
                            ' is added once; for example, an input that already has ET_X gains
                            ' only ET_Y and ET_Radius.
                            If fieldIndex = -1 Then
                                oField = New ESRI.ArcGIS.Geodatabase.Field
                                oField.Name_2 = "ET_X"
                                oField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(oField)
                            End If

                            ' Add the Y
                            fieldIndex = pOutFields.FindField("ET_Y")
                            If fieldIndex = -1 Then
                                oField = New ESRI.ArcGIS.Geodatabase.Field
                                oField.Name_2 = "ET_Y"
                                oField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(oField)
                            End If


                            ' Add the Radius
                            fieldIndex = pOutFields.FindField("ET_Radius")
                            If fieldIndex = -1 Then
                                oField = New ESRI.ArcGIS.Geodatabase.Field
                                oField.Name_2 = "ET_Radius"
                                oField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutFields.AddField(oField)
                            End If

                            ' Set the geometry to Polygon
                            Dim pClone2 As IClone = pGPValue
                            Dim pOutFeatCls As IGPValue = pClone2.Clone
                            Dim pOutDETable1 As IDEFeatureClass = pOutFeatCls

                            pOutDETable1.ShapeType = esriGeometryType.esriGeometryPolygon


                            Dim pOutDETable As IDETable = pOutDETable1
                            pOutDETable.Fields = pOutFields

                            pOutFeatCls = pOutDETable

                            ' Writes the derived schema back into the output parameter, which
                            ' downstream tools in a model can then see.
                            pGPUtilities.PackGPValue(pOutFeatCls, pParam2)
                        End If
                    End If
                End If
            Next

            Return pMessages
        Catch ex As Exception
            ' Any exception becomes a severity-2 error built from Err.Description instead of
            ' propagating to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInFeatCls As IFeatureClass = Nothing
        Dim pQueryFilter As IQueryFilter

        Try
            ' From here on pArray holds the runtime values, not the definitions from
            ' ParameterInfo.
            pArray = paramvalues

            'Get the input Dataset layer
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Model variables wrap the real value, so they are unpacked before use; a plain value
            ' is used as it is.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pQueryFilter = Nothing
            ' DecodeFeatureLayer fills pInFeatCls and pQueryFilter by reference.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFeatCls, pQueryFilter)

            'Get the output featureclass path
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim outputFClassName As String = pGPValue.GetAsText


            Dim pGPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
            pGPSettings = envMgr
            ' An existing output is deleted with a warning when OverwriteOutput is on; otherwise
            ' the tool logs an error and returns before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                Dim pOverwrite As Boolean = pGPSettings.OverwriteOutput
                If pOverwrite Then
                    message.AddWarning(outputFClassName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, (outputFClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options"))
                    Exit Sub
                End If
            End If

            Dim UseLog As String = "Check log file for details."
            Dim FunctionName As String = "PolygonsToMaxInscribedCircles"
            ' Each path is wrapped in double quotes so spaces stay inside one argument; input "in
            ' data.shp" and output "out.shp" give PolygonsToMaxInscribedCircles "in data.shp"
            ' "out.shp".
            Dim FirstPart As String = """" + UsedInGP.ET_GetDatasetPath(pInFeatCls) + """"
            Dim SecPart As String = """" + outputFClassName + """"
            Dim ToolString As String = FunctionName + " " + FirstPart + " " + SecPart


            Dim Go As Boolean
            ' The runner returns a Boolean; False is turned into a tool error that points the user
            ' at the log file.
            Go = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(ToolString)

            If Go = False Then
                message.AddError(2, "Error occured in " & FunctionName & UseLog)
                Exit Sub
            End If

        Catch ex As Exception
            ' Exceptions are reported as a severity-2 error carrying Err.Description.
            message.AddError(2, "Features To Bounding Circles error: " & Err.Description)
        End Try
    End Sub
#End Region


End Class
