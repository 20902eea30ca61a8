' Defines a geoprocessing tool that takes two polygon feature layers and an output feature class,
' checks them, and runs an "IntersectPolygons" command through
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. ParameterInfo fixes three parameters in order: input
' at index 0, intersect dataset at 1, output at 2. Validate and Execute read parameters only by
' these positions. Validate runs the framework's checks, requires both inputs to share a
' geographic coordinate system, and gives the output the input's fields plus an "Id" field.
' Execute decodes the layers, handles an existing output according to the overwrite setting, then
' passes the quoted paths to the runner.
Imports System.Runtime.InteropServices
Imports System.Reflection

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI

Public Class LORBEVANIntersectPolygons  'IntersectPolygons
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Shared scratch value, overwritten on every loop pass in Validate and at every step in
    ''' Execute, so it carries nothing meaningful between calls.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions only while it is Nothing. Execute
    ''' replaces it with the runtime values, and a later Validate keeps using those values because
    ''' the Nothing check no longer passes.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One utilities instance, created with the object and reused for unpacking, packing, decoding,
    ''' existence checks and deletion.
    ''' </summary>
    Dim pGPUtilities As IGPUtilities = New GPUtilities


    ''' <summary>
    ''' The setter discards any assigned value, so the result always comes from ET_AllowBackground
    ''' at the moment it is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "IntersectPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The argument 155 is passed through unchanged. DirectCast throws InvalidCastException
            ' if the returned object does not implement IName.
            Return DirectCast(LORBEVANUtils.CreateFunctionNames(155), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        'Gets the help context identifier for the tool
        'Integer specifying the tool help context identifier as defined in the help file
        'To support context sensitive help within ArcCatalog or ArcMap, the following property is 
        'implemented to define a help context identifier for the tool.  Only integers can be used 
        'as help context identifiers and the value defined must match that in the help file or an error 
        '(invalid topic number) will be displayed. 
        Get
            Return 2020
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        'Gets the path to the tool help file
        'String specifying the path to the tool help file
        'The full path to the tool help file should be provided. This help will be used when the user 
        'clicks the Help button on the tool dialog. If no help is available, a value of String.Empty can be returned.   
        Get
            ' Rebuilt on every read from the running application's directory, so the help file
            ' must sit beside the application.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' Only a bare file name is returned, with no directory.
            Return "LORBEVANIntersectPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANIntersectPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing supplies no custom dialog class, so the tool relies on the
            ' framework's standard dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No parameter gets a custom renderer.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ''' <summary>
    ''' The order of the Add calls sets indexes 0, 1 and 2, which Validate's Select Case and
    ''' Execute's Element calls depend on. Reordering the parameters breaks both methods.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pInFeatureClassDomain As IGPFeatureClassDomain
                Dim pGPParam As IGPParameterEdit
                Dim pParamArr As IArray


                ' A single domain object is shared by both input parameters and limits each of
                ' them to polygon layers.
                pInFeatureClassDomain = New GPFeatureClassDomain
                pInFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)

                pParamArr = New Array

                'input
                pGPParam = New GPParameter
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Domain = pInFeatureClassDomain
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Input Dataset"
                pGPParam.Name = "input_dataset"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pGPParam)

                'input intersect
                pGPParam = New GPParameter
                pGPParam.DataType = New GPFeatureLayerType
                pGPParam.Domain = pInFeatureClassDomain
                pGPParam.Value = New GPFeatureLayer
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParam.DisplayName = "Intersect dataset"
                pGPParam.Enabled = True
                pGPParam.Name = "intersect_dataset"
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pGPParam)

                'output
                pGPParam = New GPParameterClass
                pGPParam.DataType = New DEFeatureClassType
                ' The output parameter has no domain. Its field list and shape type are filled in
                ' later by Validate's case 2.
                pGPParam.Value = New DEFeatureClass
                pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParam.DisplayName = "Output Feature Class"
                pGPParam.Name = "out_feature_class"
                pGPParam.Enabled = True
                pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pGPParam)

                Return pParamArr
            Catch ex As Exception
                ' On any exception, callers receive Nothing rather than the exception.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each GoTo Out ends the parameter loop early and returns whatever messages exist at that
    ''' point. Any exception is turned into a single error message instead of being raised.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim i As Integer
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pTargetFeatureClass As IFeatureClass = Nothing
        Dim pMessage As IGPMessage
        Dim GPMessages As IGPMessages = New GPMessages

        Try
            ' The parameter definitions are built lazily, once, on the first call.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            'update messages created by framework
            GPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'check the environment settings and fill out output environment settings with appropriate values
            For i = 0 To pArray.Count - 1
                ' pParam is the definition and pEnvironmentValue the current value at the same
                ' index. Changes packed into pEnvironmentValue are what the dialog sees.
                Dim pParam As IGPParameter = pArray.Element(i)
                Dim pEnvironmentValue As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pEnvironmentValue)
                pMessage = GPMessages.GetMessage(i)

                ' Empty parameters are skipped. For example, if index 0 is empty, pFeatureClass
                ' stays Nothing and case 1 performs no coordinate system check.
                If Not pGPValue.IsEmpty Then

                    Select Case i
                        Case 0
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sPath As String
                                sPath = pGPValue.GetAsText

                                If sPath.Contains("%") Then sPath = ET_Utils.ET_DecodeVars(sPath)  'decode variables
                                ' pFeatureClass is filled by reference. The loop reaches index 0
                                ' before index 1, so this happens before the intersect dataset is
                                ' compared against it.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                            End If
                        Case 1
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sPath As String
                                sPath = pGPValue.GetAsText

                                If sPath.Contains("%") Then sPath = ET_Utils.ET_DecodeVars(sPath)  'decode variables
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pTargetFeatureClass, Nothing)

                                ' The comparison runs only when the input was decoded. A missing
                                ' input means no coordinate system error is raised here.
                                If Not pFeatureClass Is Nothing Then
                                    Dim pGeoMapInDS As IGeoDataset = pFeatureClass
                                    Dim psrFrom As ESRI.ArcGIS.Geometry.ISpatialReference = pGeoMapInDS.SpatialReference
                                    Dim pGeoMapRDS As IGeoDataset = pTargetFeatureClass
                                    Dim psrTo As ESRI.ArcGIS.Geometry.ISpatialReference = pGeoMapRDS.SpatialReference

                                    ' A mismatch replaces the framework message at index 1, so the
                                    ' error is shown against the intersect dataset rather than the
                                    ' input.
                                    If ET_CompareGCS(psrFrom, psrTo) = False Then
                                        GPMessages.ReplaceError(i, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If
                        Case 2

                            Dim sPath As String
                            sPath = pGPValue.GetAsText

                            If sPath.Contains("%") Then sPath = ET_Utils.ET_DecodeVars(sPath)  'decode variables

                            ' Classifies the output path. An empty result skips all schema work;
                            ' the only types handled are "Shapefile", "PGDB" and "FGDB".
                            Dim sWSType As String = UsedInGP.ET_DatasourceTypeDetail(sPath)

                            If sWSType <> String.Empty Then
                                ' The schema is taken only from the input at index 0, so fields of
                                ' the intersect dataset never appear in the output schema.
                                Dim pIPGParam As IGPParameter = paramvalues.Element(0)
                                Dim pOPGVal As IGPValue = pGPUtilities.UnpackGPValue(pIPGParam)
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pOPGVal)

                                ' If the input cannot be decoded as a table, validation ends here
                                ' without reporting an error.
                                If pDETable Is Nothing Then GoTo Out

                                Dim pOutClass As IDEFeatureClass = pDETable
                                Dim pInFields As IFieldsEdit = pDETable.Fields
                                ' The field list is cloned so that the conversion and the added
                                ' "Id" field do not change the input's own field collection.
                                Dim pOutFields As IFieldsEdit = CType(pInFields, IClone).Clone

                                Dim pFields As IFields = Nothing

                                If sWSType = "Shapefile" Then
                                    pFields = UsedInGP.ET_ConvertToDbfFields2(CType(pOutFields, IFields), Nothing)

                                ElseIf sWSType = "PGDB" Or sWSType = "FGDB" Then
                                    Dim bCheck As Boolean = True

                                    ' The existence check receives bCheck. When the check returns
                                    ' True with bCheck cleared, the chosen name is rejected and
                                    ' validation stops.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(sPath, bCheck) Then
                                        If bCheck = False Then
                                            GPMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            GoTo Out
                                        End If
                                    End If

                                    pFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pOutFields, IFields))

                                Else
                                    GPMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                    GoTo Out
                                End If

                                ' If a converter returns Nothing, the unconverted clone is kept.
                                If Not pFields Is Nothing Then pOutFields = pFields

                                'add Id
                                Dim iField As Long
                                ' FindField returns -1 when the field is absent. Only then is an
                                ' integer "Id" added, so an existing "Id" keeps its own type.
                                iField = pOutFields.FindField("Id")

                                If iField = -1 Then
                                    Dim pNewField As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                    pNewField.Name = "Id"
                                    pNewField.Type = esriFieldType.esriFieldTypeInteger
                                    pOutFields.AddField(pNewField)
                                End If

                                ' The output value is cloned so the user's path is kept while
                                ' shape type and fields are set on the copy. The copy is then
                                ' packed back into the parameter value.
                                Dim pOutVal As IGPValue = CType(pGPValue, IClone).Clone
                                Dim pOutFeatClass As IDEFeatureClass = pOutVal
                                ' The shape type is copied from the input's data element.
                                pOutFeatClass.ShapeType = pOutClass.ShapeType

                                pDETable = pOutFeatClass
                                pDETable.Fields = pOutFields
                                pOutVal = pDETable
                                pGPUtilities.PackGPValue(pOutVal, pEnvironmentValue)
                            End If
                    End Select
                End If
            Next
' Every early exit lands here and returns the messages collected so far.
Out:
            Return GPMessages
        Catch ex As Exception
            ' Any failure during validation is reported as one error built from the VB Err
            ' description.
            GPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return GPMessages
        End Try
    End Function

    ''' <summary>
    ''' Parameters are read by the fixed indexes 0, 1 and 2. An existing output is deleted or
    ''' reported according to the overwrite setting, and the external command is then run once.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pTargetFeatureClass As IFeatureClass = Nothing

        Try
            'get the parameter array
            pArray = paramvalues

            'feature classes 
            Dim pInFeatureClass As IGPParameter = pArray.Element(0)
            pGPValue = pInFeatureClass.Value
            ' Values held as variables are unpacked to their underlying value, as in Validate,
            ' before being decoded.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

            pInFeatureClass = pArray.Element(1)
            pGPValue = pInFeatureClass.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pTargetFeatureClass, Nothing)

            'output
            pInFeatureClass = pArray.Element(2)
            pGPValue = pInFeatureClass.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sOut As String = pGPValue.GetAsText

            'check if output exists and overwrite  
            Dim pGeoProcessorSettings As IGeoProcessorSettings = envMgr
            ' OverwriteOutput is read through the environment manager cast to
            ' IGeoProcessorSettings.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoProcessorSettings.OverwriteOutput = True Then
                    message.AddWarning(sOut & " exists. It will be overwritten")
                    ' The existing output is deleted before the command runs, so the command
                    ' writes to a free location.
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOut & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    ' Without overwrite permission the command is never run.
                    Exit Sub
                End If
            End If

            '  Run the command function and check for error
            Dim CurrentResult As Boolean
            Dim ErrorMsg As String
            Dim sCurGP As String
            Dim sInFC As String
            Dim sTargetFC As String
            Dim sOutFC As String
            Dim sGPCommand As String

            ' This text is appended to the failure message added below.
            ErrorMsg = "Check log file for details."
            sCurGP = "IntersectPolygons"
            ' Each path is wrapped in double quotes so that paths containing spaces stay single
            ' arguments.
            sInFC = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            sTargetFC = """" & UsedInGP.ET_GetDatasetPath(pTargetFeatureClass) & """"
            sOutFC = """" & sOut & """"

            ' For example, this produces: IntersectPolygons "D:\data\in.shp" "D:\data\cut.shp"
            ' "D:\data\out.shp".
            sGPCommand = sCurGP & " " & sInFC & " " & sTargetFC & " " & sOutFC


            ' Only a Boolean comes back. False adds one error, and success adds no message at all.
            CurrentResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sGPCommand)
            If CurrentResult = False Then
                message.AddError(2, "Error occured in " & sCurGP & ErrorMsg)
                Exit Sub
            End If


        Catch ex As Exception
            ' Exceptions are not rethrown; they are reported only through the message list.
            message.AddError(2, "Erase error: " & Err.Description)
        End Try

    End Sub


End Class
