' A geoprocessing tool that declares four parameters, checks them, and at run time hands the work
' off as a single command string. The parameters are a point layer, an output feature class, a
' cluster distance and a polygon type. Validate gives the output parameter a schema derived from
' the input: cloned fields adapted to the output workspace type, an ET_ID integer field, and
' polygon shape type. Execute reads the four values by index, handles an existing output under the
' overwrite setting, and builds a quoted command line. It passes that line to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, whose Boolean result decides whether an error is
' reported. The fields pGPValue and pArray are shared by Validate and Execute, and each method
' overwrites them.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO

Public Class LORBEVANPointsToClusterPolygonsC
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the unpacked value of whichever parameter was read last; every read in
    ''' Validate and Execute overwrites it, so it carries no meaning from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, while Execute assigns the
    ''' runtime values array to it, so a Validate call made after Execute iterates that array
    ''' instead.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' The setter discards the assigned value, so the getter's result always comes from
    ''' ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Cluster Polygons C"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

            ' The tool number is turned into the IName by LORBEVANUtils.CreateFunctionNames; it is
            ' the same number noted beside the metadata file name below.
            Dim toolID As Integer = 149
            Return LORBEVANUtils.CreateFunctionNames(toolID)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Topic number looked up inside the compiled help file returned by HelpFile.
            Dim toolID As Integer = 2005
            Return toolID
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

            ' The help file is expected beside the running application, in the folder reported by
            ' My.Application.Info.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'toolID=149,boxID = N/A, palletID  = N/A
            Return "LORBEVANCreateClusterPolygonsC.xml"
        End Get
    End Property
    ''' <summary>
    ''' The name of the function which will be used when executing in the command line or in a model.
    ''' </summary>
    ''' <value></value>
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointsToClusterPolygonsC" 'NO SPACES OR PUNCTUATION
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool on the standard geoprocessing dialog instead of a
            ' custom one.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made, so the tool is always reported as available.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Try

                ' The order of the Add calls fixes indexes 0 to 3, which Validate (Select Case i)
                ' and Execute (Element(0) to Element(3)) depend on; reordering parameters breaks
                ' both.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim paramEdit As IGPParameterEdit

                Dim pFeatureLayerDomain As IGPFeatureClassDomain
                pFeatureLayerDomain = New GPFeatureClassDomain
                ' Only point geometry is added to the domain, so the input parameter accepts point
                ' layers alone.
                pFeatureLayerDomain.AddType(esriGeometryType.esriGeometryPoint)

                'Source Points
                paramEdit = New GPParameter
                paramEdit.DataType = New GPFeatureLayerType
                paramEdit.Domain = pFeatureLayerDomain
                paramEdit.Value = New GPFeatureLayer
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Input Dataset"
                paramEdit.Name = "input_dataset"
                paramEdit.Enabled = True
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)

                'output-derived
                paramEdit = New GPParameter
                ' The output starts as an empty DEFeatureClass; Validate later replaces it with a
                ' clone that carries polygon shape type and the derived fields.
                paramEdit.DataType = New DEFeatureClassType
                paramEdit.Value = New DEFeatureClass
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramEdit.DisplayName = "Output Feature Class"
                paramEdit.Enabled = True
                paramEdit.Name = "out_feature_class"
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)

                'Cluster Distance
                paramEdit = New GPParameter
                ' Validate rejects negative values; zero is accepted.
                paramEdit.DataType = New GPDoubleType
                paramEdit.Value = New GPDouble
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Cluster Distance"
                paramEdit.Enabled = True
                paramEdit.Name = "cluster_distance"
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(paramEdit)

                'Polygon Type
                paramEdit = New GPParameter
                paramEdit.DataType = New GPStringType
                paramEdit.Value = New GPString
                paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramEdit.DisplayName = "Polygon Type"
                paramEdit.Enabled = True
                paramEdit.Name = "Polygon_Type"
                paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domain limits the choice to three strings, and Execute passes the
                ' chosen text unchanged as the last token of the command.
                Dim pDomain As IGPCodedValueDomain
                pDomain = New GPCodedValueDomain
                pDomain.AddStringCode("Convex", "Convex")
                pDomain.AddStringCode("ConcaveC", "ConcaveC")
                pDomain.AddStringCode("ConcaveA", "ConcaveA")
                paramEdit.Domain = pDomain
                [paramArray].Add(paramEdit)

                Return [paramArray]

            Catch ex As Exception
                ' Any failure while building the definitions yields Nothing, which makes
                ' Validate's loop throw and report through its own Catch.
                Return Nothing
            End Try

        End Get

    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessage As IGPMessage
        Dim messages As IGPMessages = New GPMessages
        Try

            If (pArray Is Nothing) Then
                pArray = CType(IGPFunction_ParameterInfo, IArray)
            End If
            ' The per-parameter checks below read and replace messages by the same index i that
            ' they use for the parameter arrays.
            messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                'Validate empty values

                Dim param As IGPParameter = CType(pArray.Element(i), IGPParameter)
                Dim paramvar As IGPParameter = CType(paramvalues.Element(i), IGPParameter)
                ' Values from models can arrive as variables; unpacking gives the underlying value
                ' before it is tested.
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)

                pMessage = messages.GetMessage(i)
                'Only validate if there are user input values
                If Not (pGPValue.IsEmpty = True) Then

                    Select Case i
                        Case 0  'Check Input Dataset
                            'Check if user input has datasource and it's supported
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim datasourceStr As String = pGPValue.GetAsText

                                If datasourceStr.Contains("%") = True Then datasourceStr = ET_Utils.ET_DecodeVars(datasourceStr)

                            End If
                        Case 1  'Output Feature Class:
                            'Check if user input has datasource and it's supported
                            Dim datasourceStr As String = pGPValue.GetAsText
                            ' Variables written with % are expanded first, so the workspace type
                            ' is judged from the real path.
                            If datasourceStr.Contains("%") = True Then datasourceStr = ET_Utils.ET_DecodeVars(datasourceStr)
                            ' An empty result means the output location could not be classified;
                            ' the output schema is then left as it was.
                            Dim wsType As String = UsedInGP.ET_DatasourceTypeDetail(datasourceStr)
                            If wsType <> String.Empty Then
                                Dim param0 As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                                Dim pGPValue0 As IGPValue = pGPUtilities.UnpackGPValue(param0)
                                ' When the input cannot be decoded, the jump to OutValidate also
                                ' skips the distance and polygon type checks for this call.
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPValue0)
                                'Try to decode first input
                                If pDETable Is Nothing Then
                                    GoTo OutValidate
                                End If
                                'Input is decodable and not Nothing, set output fields and field types accordingly
                                Dim pDEFeatureClass As IDEFeatureClass = pDETable
                                Dim pFields As IFieldsEdit = pDETable.Fields
                                Dim pNewFields As IFieldsEdit
                                ' Cloning keeps the edits below from changing the field collection
                                ' of the input dataset.
                                Dim pClone As IClone = pFields
                                pNewFields = pClone.Clone
                                Dim pNewDbfFields As IFields = Nothing
                                ' Shapefile outputs get fields converted for dBASE; personal and
                                ' file geodatabases get geodatabase conversion.
                                If wsType = "Shapefile" Then
                                    pNewDbfFields = UsedInGP.ET_ConvertToDbfFields2(pNewFields, Nothing)
                                ElseIf wsType = "PGDB" Or wsType = "FGDB" Then
                                    Dim isGDB As Boolean = True
                                    ' An existing feature class whose check leaves isGDB False is
                                    ' refused, and validation stops with an error on the output
                                    ' parameter.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(datasourceStr, isGDB) Then
                                        If isGDB = False Then
                                            messages.ReplaceError(i, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            GoTo OutValidate
                                        End If
                                    End If
                                    pNewDbfFields = UsedInGP.ET_ConvertToPGDBFields2(pNewFields)
                                Else
                                    ' Any other workspace type is an error, and the remaining
                                    ' checks are skipped.
                                    messages.ReplaceError(i, 2, param.DisplayName & " Unsupported output workspace")
                                    GoTo OutValidate
                                End If
                                ' If a conversion returns Nothing, the cloned input fields are
                                ' used unchanged.
                                If Not pNewDbfFields Is Nothing Then
                                    pNewFields = pNewDbfFields
                                End If

                                ' ET_ID is appended only when absent, so validating repeatedly
                                ' never adds it twice; for example, input fields OBJECTID, Shape
                                ' and NAME come out as OBJECTID, Shape, NAME and ET_ID.
                                Dim fldidx2 As Long = pNewFields.FindField("ET_ID")
                                If fldidx2 = -1 Then
                                    'create a new integer field
                                    Dim newField As IFieldEdit = New Field
                                    newField.Name_2 = "ET_ID"
                                    newField.Type_2 = esriFieldType.esriFieldTypeInteger
                                    pNewFields.AddField(newField)
                                End If
                                'Set the outputs
                                Dim pClone2 As IClone
                                ' The user's output value is cloned so the result keeps the chosen
                                ' path while gaining polygon shape type and the new fields.
                                ' Packing it back into paramvar publishes that schema to the
                                ' dialog or model.
                                pClone2 = pGPValue
                                Dim pNewGPValue As IGPValue
                                pNewGPValue = pClone2.Clone
                                pDEFeatureClass = pNewGPValue
                                pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                                pDETable = pDEFeatureClass
                                pDETable.Fields = pNewFields
                                pNewGPValue = pDETable
                                pGPUtilities.PackGPValue(pNewGPValue, paramvar)
                            End If
                        Case 2  'Cluster Distance
                            ' CDbl throws on non-numeric text, which the Catch reports as an "EH
                            ' ... Validate" error instead of this message.
                            If CDbl(pGPValue.GetAsText) < 0 Then messages.ReplaceError(i, 2, param.DisplayName & ":  Negative values are not allowed!")
                        Case 3  'Polygon Type

                    End Select

                End If
            Next
' Reached after the loop or through any GoTo, so every path that does not throw returns the
' accumulated messages.
OutValidate:
            IGPFunction_Validate = messages
        Catch ex As Exception
            ' Err.Description reflects the exception just caught.
            messages.AddError(2, "EH " & Err.Description & " Validate")
            Return messages
        End Try
    End Function
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Expected to be filled by DecodeFeatureLayer from the input layer; its dataset path goes
        ' into the command.
        Dim pPointDEFeatureClass As IFeatureClass = Nothing

        Try

            Dim param As IGPParameter
            pArray = paramvalues
            param = CType(pArray.Element(0), IGPParameter) 'Selected Input Dataset
            pGPValue = param.Value
            ' Each parameter is unpacked the same way so that model variables resolve to concrete
            ' values.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pPointDEFeatureClass, Nothing)

            param = CType(pArray.Element(1), IGPParameter) 'Selected Output Polygon Output Feature Class
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strFeatureClass As String = pGPValue.GetAsText

            Dim enableEnv As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the overwrite option in the geoprocessing
            ' settings is on; otherwise the tool stops with an error and runs nothing.
            If pGPUtilities.Exists(pGPValue) = True Then
                Dim bolOverwrite As Boolean = enableEnv.OverwriteOutput
                If bolOverwrite = True Then
                    message.AddWarning(strFeatureClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            param = CType(pArray.Element(2), IGPParameter) 'Selected Cluster Distance
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is converted implicitly to Double; non-numeric text throws and is reported
            ' by the Catch below.
            Dim dblDistance As Double = pGPValue.GetAsText

            'Polygon Type
            param = CType(pArray.Element(3), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim strPolygonType As String = pGPValue.GetAsText

            Dim ProgressLabel As String = "Check log file for details."

            Dim strToolFunction As String = "PointsToClusterPolygonsC"
            ' Paths are wrapped in double quotes so that spaces inside them do not split the
            ' command into extra tokens.
            Dim strInputfc As String = """" & UsedInGP.ET_GetDatasetPath(pPointDEFeatureClass) & """"
            Dim strOutputFC As String = """" & strFeatureClass & """"

            ' For example, input C:\data\pts.shp, output C:\out\clus.shp, distance 150 and type
            ' Convex give: PointsToClusterPolygonsC "C:\data\pts.shp" "C:\out\clus.shp" 150
            ' Convex.
            Dim strToolCommand As String = strToolFunction + " " + strInputfc + " " + strOutputFC + " " & dblDistance & " " + strPolygonType

            Dim boolResult As Boolean = False
            ' Success depends only on this Boolean; False adds an error that points the user to
            ' the log file.
            boolResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strToolCommand)
            If Not boolResult Then
                message.AddError(2, "Error occured in " & strToolFunction & ProgressLabel)
            End If

        Catch ex As Exception
            ' Any exception during execution, including failed conversions or decoding, becomes a
            ' single error message and the tool ends.
            message.AddError(2, "Create Cluster Polygons error: " & Err.Description)
            Exit Sub
        End Try
    End Sub

End Class
