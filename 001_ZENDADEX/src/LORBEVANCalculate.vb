' Exposes a geoprocessing tool that takes a point, polyline or polygon feature layer and a task
' name, and hands both to CYVOVO_ET_Calculate.ET_Calculate. ParameterInfo defines three parameters
' in the fixed order input, task, output, and both Validate and Execute address them by those
' indexes. Validate first reads the input's shape type and then rejects tasks that do not fit it.
' It then writes a copy of the input schema, extended with the Double fields the task produces,
' into the derived output parameter. Execute decodes the same two inputs, runs the calculation and
' records start, success or error entries through ETLogs. The fields pArray and pGPValue are
' shared by Validate and Execute on the same instance.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Implements IGPToolBackground as well as IGPFunction, so the framework can ask whether the tool
''' may run in background processing.
''' </summary>
Public Class LORBEVANCalculate
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch holder for the most recently unpacked parameter value. Validate and Execute both
    ''' overwrite it, so it carries nothing from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions used by Validate, built from ParameterInfo on the first Validate.
    ''' Execute replaces it with the runtime values array, so a later Validate on this instance
    ''' reads its definitions from that array instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Shared helper for unpacking, decoding and packing geoprocessing values, used by both
    ''' Validate and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ETCommon.ET_AllowBackground, not from any value assigned to
            ' this property.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal b As Boolean)

        End Set
    End Property
#Region "IGPFunction Implementations"
    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Calculate Values"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Dim nargs As Integer = 2
            Return LORBEVANUtils.CreateFunctionNames(nargs)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1137
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCalculate.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANCalculate"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on every read. The order input, task, output is a contract: Validate and
    ''' Execute fetch the parameters by indexes 0, 1 and 2, and the derived schema is packed into
    ''' index 2. Any exception yields Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pArr As IArray
                pArr = New ESRI.ArcGIS.esriSystem.Array

                Dim pFieldName As IGPParameterEdit

                Dim pDomFeatureclass As IGPFeatureClassDomain
                pFieldName = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pDomFeatureclass = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' Only these three shape types are offered for the input, matching the three cases
                ' Validate maps to a type name. Layers of other shape types are excluded by this
                ' domain.
                pDomFeatureclass.AddType(esriGeometryType.esriGeometryPolyline)
                pDomFeatureclass.AddType(esriGeometryType.esriGeometryPolygon)
                pDomFeatureclass.AddType(esriGeometryType.esriGeometryPoint)
                ' The input is a feature layer. Execute and Validate decode it to its underlying
                ' feature class.
                pFieldName.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                pFieldName.Domain = pDomFeatureclass
                pFieldName.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                pFieldName.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pFieldName.DisplayName = "Input Dataset"
                pFieldName.Name = "input_dataset"
                pFieldName.Enabled = True
                pFieldName.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pFieldName)

                pFieldName = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pFieldName.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType
                pFieldName.Value = New ESRI.ArcGIS.Geoprocessing.GPString
                pFieldName.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pFieldName.DisplayName = "Calculate Task"
                pFieldName.Enabled = True
                pFieldName.Name = "calc_task"
                pFieldName.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Ties the task parameter to input_dataset so it is revisited when the input
                ' changes. Validate needs the input's shape type before it can judge the task.
                pFieldName.AddDependency("input_dataset")
                Dim cvDomain As IGPCodedValueDomain
                cvDomain = New GPCodedValueDomain
                ' The coded values list every task Validate recognizes. The domain does not
                ' restrict by shape type, so a point layer may still pick Area, and only Validate
                ' flags that.
                cvDomain.AddStringCode("Area", "Area")
                cvDomain.AddStringCode("Length", "Length")
                cvDomain.AddStringCode("XYStart", "XYStart")
                cvDomain.AddStringCode("XYEnd", "XYEnd")
                cvDomain.AddStringCode("XYMiddle", "XYMiddle")
                cvDomain.AddStringCode("XYCenter", "XYCenter")
                cvDomain.AddStringCode("XYLabel", "XYLabel")
                cvDomain.AddStringCode("XY", "XY")
                cvDomain.AddStringCode("Z", "Z")
                cvDomain.AddStringCode("M", "M")
                pFieldName.Domain = cvDomain

                pArr.Add(pFieldName)

                pFieldName = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pFieldName.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                pFieldName.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                pFieldName.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pFieldName.DisplayName = "Output Feature Class"
                pFieldName.Enabled = True
                pFieldName.Name = "out_feature_class"
                ' Derived output: the user never enters it. Validate fills it with a copy of the
                ' input's schema plus the fields the chosen task adds.
                pFieldName.ParameterType = esriGPParameterType.esriGPParameterTypeDerived

                pArr.Add(pFieldName)
                Return pArr
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then adds tool-specific checks per parameter in
    ''' index order. Index 0 must come before index 1 because it sets fcType and pValue, which the
    ''' task check and the schema update read. Any exception is turned into an error message rather
    ''' than propagated.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pMessages As IGPMessages = New GPMessages
        Dim pFeatCls As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim pValueParam As IGPParameter
        Dim pValue As IGPValue = Nothing
        ' Stays empty when the input is empty or has another shape type. In that case the task
        ' check below is skipped.
        Dim fcType As String = String.Empty
        Try
            ' The definitions are built once and reused on later calls; see the pArray field.
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If
            ' InternalValidate yields one message per parameter, so the custom checks below can
            ' replace the message at the same index.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1
                'Get the parameter information to validate.
                pParam = DirectCast(pArray.Element(i), IGPParameter)

                'Get the value from the parameter.
                pValueParam = DirectCast(paramvalues.Element(i), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pValueParam)
                Dim message As IGPMessage = pMessages.GetMessage(i)
                ' Empty parameters keep the message from InternalValidate and get no custom check.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        ' Remember the input value; the task step clones it to build the output
                        ' schema.
                        pValue = pGPValue
                        'Get dataset shape type (only polygon, line and point supported)
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sLayer As String = pGPValue.GetAsText
                            If sLayer.Contains("%") Then
                                sLayer = ET_Utils.ET_DecodeVars(sLayer)
                            End If
                            Dim pQueryFilter As IQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)
                            ' Any other shape type, such as multipoint, leaves fcType empty.
                            If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                                fcType = "Polyline"
                            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                                fcType = "Polygon"
                            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                                fcType = "Point"
                            End If
                        Else
                            ' Data that does not exist yet is cast to a feature class description,
                            ' and its ShapeType drives the same three-way mapping.
                            Dim dFeatCls As IDEFeatureClass = DirectCast(pGPValue, IDEFeatureClass)
                            If dFeatCls.ShapeType = esriGeometryType.esriGeometryPolyline Then
                                fcType = "Polyline"
                            ElseIf dFeatCls.ShapeType = esriGeometryType.esriGeometryPolygon Then
                                fcType = "Polygon"
                            ElseIf dFeatCls.ShapeType = esriGeometryType.esriGeometryPoint Then
                                fcType = "Point"
                            End If
                        End If
                    ElseIf i = 1 Then ' Check for task match
                        Dim task As String = pGPValue.GetAsText
                        ' Allowed tasks per shape type: Point takes XY, Z or M. Polyline takes
                        ' XYStart, XYEnd, XYMiddle or Length. Polygon takes those four plus
                        ' XYCenter, XYLabel and Area. For example, a point layer with task Area
                        ' falls into the Else branch and gets an error, while a polygon layer with
                        ' Length passes.
                        Select Case fcType
                            Case "Point"
                                If task = "XY" Or task = "Z" Or task = "M" Then
                                Else
                                    ' Swaps the task parameter's message for an error with code 2
                                    ' that names the parameter.
                                    pMessages.ReplaceError(i, 2, pParam.Name + " Incorrect task for the selected dataset")
                                End If
                            Case "Polyline"
                                If task = "XYStart" Or task = "XYEnd" Or task = "XYMiddle" Or task = "Length" Then
                                Else
                                    pMessages.ReplaceError(i, 2, pParam.Name + " Incorrect task for the selected dataset")
                                End If
                            Case "Polygon"
                                If task = "XYStart" Or task = "XYEnd" Or task = "XYMiddle" Or task = "XYCenter" Or task = "XYLabel" Or task = "Length" Or task = "Area" Then
                                Else
                                    pMessages.ReplaceError(i, 2, pParam.Name + " Incorrect task for the selected dataset")
                                End If
                            ' Empty or unrecognized fcType: the task is not checked against the
                            ' shape type.
                            Case Else
                        End Select
                        ' The derived output schema is built only when an input value was seen at
                        ' index 0.
                        If pValue IsNot Nothing Then
                            Dim pClone As IClone
                            ' Cloning keeps the field edits below off the input value itself. Only
                            ' the copy is packed into the output.
                            pClone = pValue
                            Dim pDEItem As IGPValue
                            pDEItem = pClone.Clone
                            ' If the value cannot be decoded as a table description, the output
                            ' parameter is left as it was.
                            Dim pDeTab As IDETable = pGPUtilities.DecodeDETable(pDEItem)
                            If Not pDeTab Is Nothing Then
                                Dim pFields As IFieldsEdit = DirectCast(pDeTab.Fields, IFieldsEdit)
                                ' Each task adds its result fields as Double, named ET_ plus the
                                ' task's parts. For example, XYStart adds ET_XStart and ET_YStart,
                                ' while Length adds only ET_Length. FindField returns -1 when a
                                ' name is absent, so an existing field is left alone and repeated
                                ' validation adds no duplicates.
                                Select Case task
                                    Case "XYMiddle"
                                        Dim X2 As Long = pFields.FindField("ET_XMiddle")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_XMiddle"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_YMiddle")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_YMiddle"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "XYStart"
                                        Dim X2 As Long = pFields.FindField("ET_XStart")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_XStart"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_YStart")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_YStart"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "XYEnd"
                                        Dim X2 As Long = pFields.FindField("ET_XEnd")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_XEnd"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_YEnd")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_YEnd"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "Length"
                                        Dim X2 As Long = pFields.FindField("ET_Length")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_Length"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "XYCenter"
                                        Dim X2 As Long = pFields.FindField("ET_XCenter")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_XCenter"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_YCenter")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_YCenter"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "XYLabel"
                                        Dim X2 As Long = pFields.FindField("ET_XLabel")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_XLabel"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_YLabel")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_YLabel"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "Area"
                                        Dim X2 As Long = pFields.FindField("ET_Area")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_Area"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "XY"
                                        Dim X2 As Long = pFields.FindField("ET_X")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_X"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                        X2 = pFields.FindField("ET_Y")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_Y"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "Z"
                                        Dim X2 As Long = pFields.FindField("ET_Z")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_Z"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                    Case "M"
                                        Dim X2 As Long = pFields.FindField("ET_M")
                                        If X2 = -1 Then
                                            Dim objField As IFieldEdit
                                            objField = New Field
                                            objField.Name = "ET_M"
                                            objField.Type_2 = esriFieldType.esriFieldTypeDouble
                                            pFields.AddField(objField)
                                        End If
                                End Select
                                ' Writes the edited field set back into the cloned description
                                ' before it is packed.
                                pDeTab.Fields = pFields
                                ' Index 2 is the derived output, defined last in ParameterInfo.
                                pValueParam = DirectCast(paramvalues.Element(2), IGPParameter)
                                pGPUtilities.PackGPValue(pDEItem, pValueParam)
                            End If
                        End If
                    ElseIf i = 2 Then

                    End If
                End If
            Next
            Return pMessages
        Catch ex As Exception
            ' Err.Description holds the exception text here. Messages already collected stay in
            ' the returned result.
            pMessages.AddError(2, "EH " + Err.Description + " Validate")
            Return pMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the input layer and task text from the runtime values and passes them to
    ''' CYVOVO_ET_Calculate.ET_Calculate. It reports the outcome both as a geoprocessing message and
    ''' in ETLogs. The output parameter at index 2 is not read here.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pFeatureClass As IFeatureClass = Nothing
            ' Overwrites the shared parameter array with the runtime values; see the pArray field.
            pArray = paramvalues
            Dim pParam As IGPParameter = DirectCast(pArray.Element(0), IGPParameter)
            pGPValue = pParam.Value
            ' A value bound to a variable is unpacked to its underlying value before decoding.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQueryFilter)
            pParam = DirectCast(pArray.Element(1), IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The task is the coded value text, for example XYStart, exactly as Validate compared
            ' it.
            Dim task As String = pGPValue.GetAsText

            Dim sSt As String = "Check log file for details."
            ' The display name labels every log entry for this run.
            Dim sModule As String = Me.DisplayName
            Call ETLogs.ETO_WriteLogEntry("!Start", sModule, True)
            ' The feature class and task text go to ET_Calculate, and its Boolean result decides
            ' which log path follows.
            Dim bResult As Boolean = CYVOVO_ET_Calculate.ET_Calculate(pFeatureClass, task)
            ' A False result ends the run with an error message that points to the log, then
            ' closes the log block with a separator line.
            If bResult = False Then
                message.AddError(2, "Error occured in " & sModule & sSt)
                Call ETLogs.ETO_WriteLogEntry("!Error:", sModule, True)
                Call ETLogs.ETO_WriteLogEntry("!--------------------------------------------", "", False)
                ' Returning here skips the success entries below.
                Return
            End If
            ' On success the log block gets a success entry and the same separator line as the
            ' error path.
            Call ETLogs.ETO_WriteLogEntry("!Success:", sModule, True)
            Call ETLogs.ETO_WriteLogEntry("!--------------------------------------------", "", False)
        Catch
            ' Exceptions from decoding or from the calculation become an error message with code 2
            ' instead of escaping the method.
            message.AddError(2, "Calculate error: " & Err.Description)
        End Try
    End Sub
#End Region
End Class
