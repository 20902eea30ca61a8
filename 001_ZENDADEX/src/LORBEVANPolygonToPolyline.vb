' Geoprocessing tool that turns a polygon feature layer into a polyline feature class.
' ParameterInfo defines four positional parameters: input polygon layer, output feature class, and
' optional Keep Z and Keep M flags. Validate checks them and, once an output path is set, builds
' the output schema from the input's fields and packs it back into the output parameter. Execute
' reads the same four values by index, applies the overwrite setting and hands a space-separated
' command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Both methods depend on the parameter
' order built in ParameterInfo, and they share the pArray and pGPValue fields.
Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI


#Region "ET_Polygon To Polyline"

Public Class LORBEVANPolygonToPolyline
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Scratch value reused for each parameter in turn by Validate and Execute, so it holds only
    ''' the last value unpacked.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate caches the parameter definitions here on its first call, and Execute replaces the
    ''' cache with the values it is given.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created in the constructor and used for validation, packing and unpacking values, existence
    ''' checks and deleting output.
    ''' </summary>
    Private pGPUtilities As GPUtilities
    '***************************
    'Constructor
    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub

#Region "IGPToolBackground interface Member"

    ''' <summary>
    ''' The getter returns the shared ETCommon setting, and the setter discards any value assigned,
    ''' so callers cannot change it.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#End Region
#Region "IGPFunction Members"

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygon To Polyline"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(14)
        End Get
    End Property

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1025
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the application's own directory, not the current
            ' working directory.
            Return My.Application.Info.DirectoryPath + "\VelriVan.chm"
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonToPolyline.xml"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonToPolyline"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so no custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True unconditionally, so no license check is made before the tool runs.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' The order of the Add calls fixes indexes 0 to 3, which Validate and Execute read
                ' by position, so reordering them breaks both methods.
                Dim pParamArr As IArray = New ArrayClass
                '0
                Dim pParamFC As IGPParameterEdit = New GPParameter
                Dim pGPDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' This domain limits the input layer to polygon geometry.
                pGPDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParamFC.DataType = New GPFeatureLayerType
                pParamFC.Domain = pGPDomain
                pParamFC.Value = New GPFeatureLayer
                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamFC.DisplayName = "Input Dataset"
                pParamFC.Name = "input_dataset"
                pParamFC.Enabled = True
                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParamFC)
                '1  output featureclass
                pParamFC = New GPParameter
                ' The output is a DEFeatureClass value so that Validate can clone it and set its
                ' shape type and fields.
                pParamFC.DataType = New DEFeatureClassType
                pParamFC.Value = New DEFeatureClass
                pParamFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamFC.DisplayName = "Output Feature Class"
                pParamFC.Enabled = True
                pParamFC.Name = "out_feature_class"
                pParamFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParamArr.Add(pParamFC)
                '2
                Dim pBoolean As IGPParameterEdit = New GPParameterClass
                pBoolean.DataType = New GPBooleanType
                pBoolean.Value = New GPBooleanClass
                pBoolean.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pBoolean.DisplayName = "Keep Z"
                pBoolean.Enabled = True
                pBoolean.Name = "keep_Z"
                ' Keep Z and Keep M are optional, and Execute reads each one as an IGPBoolean.
                pBoolean.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArr.Add(pBoolean)
                '3
                pBoolean = New GPParameterClass
                pBoolean.DataType = New GPBooleanType
                pBoolean.Value = New GPBooleanClass
                pBoolean.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pBoolean.DisplayName = "Keep M"
                pBoolean.Enabled = True
                pBoolean.Name = "keep_M"
                pBoolean.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParamArr.Add(pBoolean)
                Return pParamArr
            Catch ex As Exception
                ' A failure while building the definitions returns Nothing instead of raising an
                ' error.
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Try
            ' Definitions are built once and then reused on later validations.
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If
            ' InternalValidate produces the messages, and the loop below reads and replaces them
            ' by the same index i as the parameters.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim pParam As IGPParameter
            Dim pEnumParam As IGPParameter
            For i As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(i)
                pEnumParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pEnumParam)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(i)
                ' Empty values are skipped, so no output schema is built until both input and
                ' output are filled in.
                If Not pGPValue.IsEmpty Then
                    'input
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim InputDataset As String = pGPValue.GetAsText
                            ' Paths containing % are expanded with ET_DecodeVars before use.
                            If InputDataset.Contains("%") Then
                                InputDataset = ET_DecodeVars(InputDataset)
                            End If
                        End If
                        'Output
                    ElseIf i = 1 Then
                        Dim sOutputDataset As String = pGPValue.GetAsText
                        If sOutputDataset.Contains("%") Then
                            sOutputDataset = ET_DecodeVars(sOutputDataset)
                        End If
                        ' An empty source type leaves the output parameter as it is, with no
                        ' schema attached.
                        Dim sOutputDataSourceType As String = UsedInGP.ET_DatasourceTypeDetail(sOutputDataset)
                        If Not sOutputDataSourceType = String.Empty Then
                            'copy input fields to output 
                            Dim pTempParam As IGPParameter = paramvalues.Element(0)
                            Dim pTempGPVal As IGPValue
                            pTempGPVal = pGPUtilities.UnpackGPValue(pTempParam)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pTempGPVal)
                            ' If the input cannot be decoded as a table, the messages are returned
                            ' without touching the output value.
                            If pDETable Is Nothing Then Return pGPMessages
                            '***************************************
                            'Add from ExportFeatureClassToolset
                            '***************************************
                            Dim pDEFeatureClass2, pDEFeatureClass As IDEFeatureClass
                            Dim pGPVal As IGPValue
                            pDEFeatureClass = CType(pDETable, IDEFeatureClass)

                            Dim pFieldsEdit As IFieldsEdit = pDETable.Fields
                            Dim pClone As IClone = pFieldsEdit
                            ' The fields are cloned so that converting them and adding ET_ID do
                            ' not change the input's field set.
                            Dim pOutputFields As IFieldsEdit = pClone.Clone
                            'change shapetype
                            Dim pOutputFieldsPGDB As IFields = Nothing
                            ' Shapefile output gets DBF-style fields. PGDB and FGDB output first
                            ' checks the target name, then gets geodatabase-style fields. Any
                            ' other type becomes an error on the output parameter and validation
                            ' stops.
                            Select Case sOutputDataSourceType
                                Case "Shapefile"
                                    pOutputFieldsPGDB = UsedInGP.ET_ConvertToDbfFields2(DirectCast(pOutputFields, IFields), Nothing)
                                Case "PGDB", "FGDB"
                                    Dim bIsSupportedFormats As Boolean = True
                                    ' Only when a feature class already exists at the path and the
                                    ' format flag comes back False is the name rejected.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputDataset, bIsSupportedFormats) Then
                                        If Not bIsSupportedFormats Then
                                            pGPMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Return pGPMessages
                                        End If
                                    End If
                                    pOutputFieldsPGDB = UsedInGP.ET_ConvertToPGDBFields2(DirectCast(pOutputFields, IFields))
                                Case Else
                                    pGPMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Unsupported output workspace")
                                    Return pGPMessages
                            End Select
                            ' If the conversion returns Nothing, the cloned input fields are used
                            ' unchanged.
                            If Not pOutputFieldsPGDB Is Nothing Then
                                pOutputFields = CType(pOutputFieldsPGDB, IFieldsEdit)
                            End If
                            ' ET_ID is added only when it is absent, so repeated validations do
                            ' not add it twice. For example, input fields OBJECTID, Shape and AREA
                            ' give OBJECTID, Shape, AREA and ET_ID.
                            Dim FIdIndex As Long = pOutputFields.FindField("ET_ID")
                            If FIdIndex = -1 Then
                                Dim pFieldEdit1 As IFieldEdit = New Field
                                pFieldEdit1.Name = "ET_ID"
                                pFieldEdit1.Type = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pFieldEdit1)
                            End If
                            ' pGPValue still holds the output value at index 1 here. It is cloned,
                            ' given polyline shape and the prepared fields, and packed back into
                            ' paramvalues so the edited output carries the new schema.
                            pClone = pGPValue
                            pGPVal = pClone.Clone
                            pDEFeatureClass2 = CType(pGPVal, IDEFeatureClass)
                            pDEFeatureClass2.ShapeType = esriGeometryType.esriGeometryPolyline
                            pDETable = pDEFeatureClass2
                            pDETable.Fields = pOutputFields
                            pGPVal = CType(pDETable, IGPValue)
                            pGPUtilities.PackGPValue(pGPVal, pEnumParam)
                            '***************************************
                        End If
                    End If 'output variable
                End If
            Next
            Return pGPMessages
        Catch
            ' Any exception during validation becomes a single error message carrying
            ' Err.Description.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFeatureClass As IFeatureClass = Nothing
        Try
            ' Execute works on the supplied values directly, reading positions 0 to 3 as laid out
            ' in ParameterInfo.
            pArray = paramvalues
            'input
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' A value can arrive wrapped in a variable, so it is unpacked to the underlying value
            ' before use.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The decoded feature class is returned through the pInputFeatureClass argument and is
            ' used later for the dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)
            'Output
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOutputDataset As String = pGPValue.GetAsText
            ' A separate reference to the output value is kept because pGPValue is reused for the
            ' two flags.
            Dim pOutputGPValue As IGPValue = pGPValue
            'keep z
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pBoolean As IGPBoolean = pGPValue
            Dim bKeepZ As Boolean = pBoolean.Value
            'keep M
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pBoolean = pGPValue
            Dim bKeepM As Boolean = pBoolean.Value
            'overwrite
            Dim pEnvMrg As IGeoProcessorSettings = envMgr
            ' An existing output is deleted with a warning when OverwriteOutput is set. Otherwise
            ' an error is added and the tool stops before running anything.
            If pGPUtilities.Exists(pOutputGPValue) Then
                If pEnvMrg.OverwriteOutput = True Then
                    message.AddWarning(sOutputDataset & " exists. It will be overwritten")
                    pGPUtilities.Delete(pOutputGPValue)
                Else
                    message.AddError(2, sOutputDataset & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If
            Dim bResult As Boolean
            Dim sTool As String
            Dim sMessage As String = "Check log file for details."
            sTool = "PolygonsToPolylines"
            ' Both paths are wrapped in double quotes so that spaces inside them do not split the
            ' arguments.
            Dim sInputDataset As String = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"
            Dim sOutputDS As String = """" & sOutputDataset & """"
            ' Boolean.ToString gives True or False, so the string takes the form:
            ' PolygonsToPolylines "in.shp" "out.shp" True False.
            Dim sParameter As String = sTool & " " & sInputDataset & " " & sOutputDS & " " & bKeepZ.ToString & " " & bKeepM.ToString
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sParameter)

            ' Only a False return is reported; what went wrong is not passed back here.
            If bResult = False Then
                message.AddError(2, "Error occured in " & sTool & sMessage)
            End If
        Catch
            ' Any exception raised in Execute is reported as one error that includes
            ' Err.Description.
            message.AddError(2, "Polygon To Polylines error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
#End Region
