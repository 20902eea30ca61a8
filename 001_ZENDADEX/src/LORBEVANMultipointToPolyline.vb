' A geoprocessing tool that turns a multipoint feature layer into a polyline feature class.
' ParameterInfo defines an input layer at index 0 and an output feature class at index 1, and both
' Validate and Execute depend on that order. Validate builds the output's schema as a polyline
' class, converts the input fields for the target workspace type and adds an ET_ID field. Execute
' handles overwrite of an existing output, then hands a quoted command string to
' LORBEVAN_RunFunction. The pArray and pGPValue fields are shared between Validate and Execute
' rather than passed between them.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Reflection

Public Class LORBEVANMultipointToPolyline
    Implements IGPFunction
    Implements IGPToolBackground



#Region "Class Members"
    ''' <summary>
    ''' Holds the most recently unpacked parameter value. Validate overwrites it on each loop pass
    ''' and Execute overwrites it twice, so it carries no state from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this once from ParameterInfo and reuses it afterwards. Execute replaces it
    ''' with the runtime values, so a later Validate on the same instance loops over those values
    ''' instead of freshly built definitions.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once per instance and used for internal validation, packing and unpacking values,
    ''' existence checks and deleting existing output.
    ''' </summary>
    Private pGPUtilities As GPUtilities
#End Region
#Region "Constructors"
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
#End Region

    ''' <summary>
    ''' The getter returns the shared ET_AllowBackground flag. The setter discards what it is given,
    ''' so only that flag decides background execution.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Multipoint To Polyline"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(enumLORBEVANFunctionNames.et_gpmultiepointtopolyline), IName)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1023
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Resolved against the running assembly's directory each time it is read.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANMultipointToPolyline.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANMultipointToPolyline"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' A new array is built on every read. The order of the Add calls sets the indexes
                ' that Validate and Execute use.
                Dim pParamArray As IArray = New ArrayClass

                'Input feature class
                Dim pParam As IGPParameterEdit = New GPParameter
                Dim pFeatureClassDomain As IGPFeatureClassDomain
                pFeatureClassDomain = New GPFeatureClassDomain
                ' Restricts the input parameter to layers whose geometry type is multipoint.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)

                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFeatureClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                pParam = New GPParameter
                ' The output is typed as a DEFeatureClass so that Validate can later set its shape
                ' type and field list.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArray.Add(pParam)

                Return pParamArray
            Catch
                ' On any failure callers receive Nothing. Validate's Catch then turns the
                ' resulting exception into an error message.
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        'Set up messages
        Dim pMessages As IGPMessages
        pMessages = New GPMessages
        Try

            Dim pParam, pOutParam As IGPParameter
            Dim pMessage As IGPMessage
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If

            ' Generic checks come first. The loop below reads the message for each parameter with
            ' the same index it uses for that parameter.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1

                pParam = pArray.Element(i)
                pOutParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pOutParam)
                pMessage = pMessages.GetMessage(i)

                ' Unset parameters are skipped, so an empty output leaves its schema untouched.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then 'Input dataset
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pInPath As String = pGPValue.GetAsText
                            If pInPath.Contains("%") Then pInPath = ET_Utils.ET_DecodeVars(pInPath)

                        End If
                    ElseIf i = 1 Then 'Output dataset
                        Dim sPath As String = pGPValue.GetAsText
                        If sPath.Contains("%") Then sPath = ET_Utils.ET_DecodeVars(sPath)
                        ' An empty result means the workspace type could not be determined, and
                        ' the output schema is then left unchanged.
                        Dim sOutDatasourceType As String = UsedInGP.ET_DatasourceTypeDetail(sPath)


                        'Check if output is shapefile, if yes and fields have more than 10 chars convert them
                        If sOutDatasourceType <> "" Then
                            ' The output schema is built from the input parameter. If the input
                            ' cannot be decoded as a table, Exit For ends validation with only the
                            ' InternalValidate messages.
                            Dim pParamInput As IGPParameter = paramvalues.Element(0)
                            Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(pParamInput)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPVal)
                            If pDETable Is Nothing Then Exit For
                            Dim pDEFeatClass As IDEFeatureClass = pDETable
                            Dim pFields As IFieldsEdit = pDETable.Fields
                            ' Cloning the field set keeps the later conversions and the ET_ID
                            ' addition off the input dataset's own description.
                            Dim pClone As IClone = pFields
                            Dim pFieldsOut As IFieldsEdit = pClone.Clone
                            Dim pNewFields As IFields = Nothing


                            ' Only Shapefile, PGDB and FGDB are accepted. Any other non-empty type
                            ' puts an error on the output parameter.
                            If sOutDatasourceType = "Shapefile" Then
                                pNewFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsOut, Nothing)
                            ElseIf sOutDatasourceType = "PGDB" Or sOutDatasourceType = "FGDB" Then
                                Dim bIsOK As Boolean = True
                                ' bIsOK starts as True and is read after the call. The name is
                                ' rejected only when the call returns True and bIsOK has become
                                ' False.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sPath, bIsOK) Then
                                    If bIsOK = False Then
                                        pMessages.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pNewFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsOut)
                            Else
                                pMessages.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If
                            ' If the conversion returns Nothing, the unconverted clone is kept.
                            If Not pNewFields Is Nothing Then pFieldsOut = pNewFields

                            ' FindField returns -1 when the field is absent. For example, input
                            ' fields OBJECTID, Shape and NAME produce an output list with ET_ID
                            ' appended as an integer field.
                            Dim lngIDOrig As Long = pFieldsOut.FindField("ET_ID")
                            If lngIDOrig = -1 Then
                                Dim pField As IField
                                Dim pFieldEd As IFieldEdit
                                pField = New ESRI.ArcGIS.Geodatabase.Field
                                pFieldEd = pField
                                pFieldEd.Name = "ET_ID"
                                pFieldEd.Type = esriFieldType.esriFieldTypeInteger
                                pFieldsOut.AddField(pField)
                            End If

                            ' The change is made on a clone of the output value. Its shape type
                            ' becomes polyline and it takes the new fields, and it is then packed
                            ' back into the output parameter.
                            Dim pExistingGPValue As IGPValue = CType(pGPValue, IClone).Clone
                            Dim pGPFeatClass As IDEFeatureClass = pExistingGPValue
                            pGPFeatClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            pDETable = pGPFeatClass
                            pDETable.Fields = pFieldsOut
                            pGPVal = pDETable
                            pGPUtilities.PackGPValue(pGPVal, pOutParam)

                        End If
                    End If
                End If
            Next
            Validate = pMessages
        Catch
            ' Any exception is added as an error carrying Err.Description. Messages gathered
            ' before the failure stay in the collection.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pMessages
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFClass As IFeatureClass = Nothing
        Dim sInfc As String

        Try

            Dim pParam As IGPParameter
            pArray = paramvalues
            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            ' Parameters that arrive as variables, such as in a model, are unpacked before they
            ' are decoded.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, Nothing)


            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' sInfc holds the output path text, which is used both in messages and in the command
            ' string.
            sInfc = pGPValue.GetAsText

            Dim pGPSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted only when Geoprocessing overwrite is on. Otherwise an
            ' error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(sInfc & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sInfc & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            Const sFunctionName As String = "MultipointsToPolylines"
            Dim sGPTool As String
            Dim sCheck As String = "Check log file for details."

            Dim sTool As String = sFunctionName

            ' Each path is wrapped in double quotes so that spaces inside it do not split the
            ' argument. With input pts.shp and output lines.shp the command reads:
            ' MultipointsToPolylines "pts.shp" "lines.shp".
            Dim sLayer As String = """" & UsedInGP.ET_GetDatasetPath(pFClass) & """"
            Dim sOutClass As String = """" & sInfc & """"

            sGPTool = sTool & " " & sLayer & " " & sOutClass

            ' The conversion runs through LORBEVAN_RunFunction using the command string. A False
            ' result only adds an error, and the details are in the log.
            Dim bComplete As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sGPTool)
            If bComplete = False Then
                message.AddError(2, "Error occured in " & sFunctionName & sCheck)

            End If

        Catch
            ' Any exception raised during setup or the run is reported as a single error that
            ' includes Err.Description.
            message.AddError(2, "Polygon To Polylines error: " & Err.Description)

        End Try



    End Sub


End Class
