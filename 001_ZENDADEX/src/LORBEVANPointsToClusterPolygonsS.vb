' Defines a geoprocessing tool whose input is a point feature layer, whose output is a feature
' class, and whose other inputs are a non-negative cluster distance and an optional remove-holes
' flag. ParameterInfo fixes the order of the four parameters, and Validate and Execute read them
' by position 0 to 3, so that order must not change. While the tool is being edited, Validate
' writes a polygon schema onto the output parameter: the input fields, converted for the target
' workspace, plus an integer ET_ID field. Execute unpacks the same four positions and handles an
' output that already exists. It then formats the values into a single command string.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Geoprocessing tool that checks its four parameters, shapes the output schema during validation,
''' and at run time passes the job as one command line to LORBEVAN_RunVELVONO.
''' </summary>
Public Class LORBEVANPointsToClusterPolygonsS
    Implements IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch value that holds whichever parameter was unpacked most recently; both Validate and
    ''' Execute overwrite it parameter by parameter, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions on first use, but Execute overwrites it
    ''' with the run-time values, so a later Validate on the same instance iterates over those
    ''' values instead.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities


    Public Sub New()
        ' A single GPUtilities instance is created here and cast to IGPUtilities wherever the
        ' unpack, pack, decode and validate calls need it.
        pGPUtilities = New GPUtilities
    End Sub

    'The source code for the geoprocessing function is implemented as NET classes.
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Whether the tool may run in the background is decided by
            ' ETCommon.ET_AllowBackground; the setter discards any value it is given.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

#Region "IGPFunction Members"

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Cluster Polygons S"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionIndex As Integer = 109
            ' The index is handed to LORBEVANUtils.CreateFunctionNames, which builds the name
            ' object the host uses to find this tool.
            Return LORBEVANUtils.CreateFunctionNames(functionIndex)
        End Get
    End Property

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1019
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the folder of the running application rather than in a
            ' fixed location.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCreateClusterPolygonsS.xml"
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointsToClusterPolygonsS"
        End Get
    End Property

    'Since this tool does not have its own custom dialog, return nothing but DO NOT THROW
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    'Since this tool does not return data, return nothing but DO NOT THROW
    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports itself licensed, so the host never blocks the tool on licensing.
        Return True
    End Function

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array is built on every call, and the order of the Add calls sets the indices
            ' that Validate and Execute read; on any exception the property returns Nothing, and
            ' Validate then fails on pArray.Count and reports the "EH" error.
            Try
                Dim [paramarray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                'input_dataset 
                Dim pParamS1 As IGPParameterEdit = New GPParameter
                Dim pFeatureClassDomain1 As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' The domain allows only point layers as input.
                pFeatureClassDomain1.AddType(esriGeometryType.esriGeometryPoint)
                pParamS1.DataType = New GPFeatureLayerType
                pParamS1.Domain = pFeatureClassDomain1
                pParamS1.Value = New GPFeatureLayer
                pParamS1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamS1.DisplayName = "Input Dataset"
                pParamS1.Name = "input_dataset"
                pParamS1.Enabled = True
                pParamS1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramarray].Add(pParamS1)

                'out_feature_class 
                pParamS1 = New GPParameter
                ' The output is declared as a data element feature class so that Validate can
                ' later set its shape type and fields.
                pParamS1.DataType = New DEFeatureClassType
                pParamS1.Value = New DEFeatureClass
                pParamS1.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamS1.DisplayName = "Output Feature Class"
                pParamS1.Enabled = True
                pParamS1.Name = "out_feature_class"
                pParamS1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramarray].Add(pParamS1)

                'cluster_distance
                pParamS1 = New GPParameter
                pParamS1.DataType = New GPDoubleType
                pParamS1.Value = New GPDouble
                pParamS1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamS1.DisplayName = "Cluster Distance"
                pParamS1.Enabled = True
                pParamS1.Name = "cluster_distance"
                pParamS1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramarray].Add(pParamS1)

                'remove_holes_from_polygons
                pParamS1 = New GPParameter
                pParamS1.DataType = New GPBooleanType
                pParamS1.Value = New GPBoolean
                pParamS1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamS1.DisplayName = "Remove Holes from Polygons"
                pParamS1.Enabled = True
                pParamS1.Name = "remove_holes_from_polygons"
                ' Because this parameter is optional, Execute simply reads whatever GPBoolean
                ' value is present when it runs.
                pParamS1.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramarray].Add(pParamS1)

                Return [paramarray]
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim eMessage As IGPMessage 'edit message
        Dim message As IGPMessages = New GPMessages 'validate message

        Try
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If

            ' The standard checks run first and return one message per parameter index, and the
            ' custom checks below replace the message at that same index.
            message = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim icount As Integer

            ' Assumes paramvalues has the same count and order as the definitions in pArray.
            For icount = 0 To pArray.Count - 1
                Dim param As IGPParameter = CType(pArray.Element(icount), IGPParameter)
                Dim paramvar As IGPParameter = CType(paramvalues.Element(icount), IGPParameter)
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(paramvar)
                eMessage = message.GetMessage(icount)
                ' Empty values are skipped, so no schema or range check happens until the user
                ' fills the parameter.
                If pGPValue.IsEmpty = False Then
                    If icount = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim DatasetPath As String = pGPValue.GetAsText
                            If DatasetPath.Contains("%") Then DatasetPath = ET_Utils.ET_DecodeVars(DatasetPath)
                        End If
                    ElseIf icount = 1 Then ' Output Feature Class
                        Dim pOutputFeatureClass As String = pGPValue.GetAsText
                        If pOutputFeatureClass.Contains("%") Then pOutputFeatureClass = ET_Utils.ET_DecodeVars(pOutputFeatureClass)

                        Dim pOutputDatasource As String = ""
                        ' Classifies the output path by workspace kind; when the result is empty,
                        ' the output schema is left untouched.
                        pOutputDatasource = UsedInGP.ET_DatasourceTypeDetail(pOutputFeatureClass)
                        If pOutputDatasource <> String.Empty Then
                            Dim paramvar1 As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                            Dim pgpvalue_current As IGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(paramvar1)

                            Dim pDETable As IDETable
                            pDETable = CType(pGPUtilities, IGPUtilities).DecodeDETable(pgpvalue_current)
                            ' If the input cannot be decoded as a table, control jumps to the
                            ' label and returns at once, which also skips the cluster distance
                            ' check at index 2.
                            If pDETable Is Nothing Then GoTo l1

                            Dim pDEFeatureClass As IDEFeatureClass
                            pDEFeatureClass = CType(pDETable, IDEFeatureClass)
                            Dim pInFields As IFields
                            pInFields = pDETable.Fields

                            Dim pOutFields As IFieldsEdit
                            Dim pFieldEdit1 As IFieldEdit

                            ' Works on a clone so that converting or adding fields does not change
                            ' the input's own field collection.
                            pOutFields = CType(pInFields, IClone).Clone
                            Dim outPutFields As IFields = Nothing
                            ' Shapefile output gets dBASE-compatible fields, and personal or file
                            ' geodatabase output gets geodatabase fields; any other workspace kind
                            ' is rejected with an error.
                            If pOutputDatasource = "Shapefile" Then
                                outPutFields = UsedInGP.ET_ConvertToDbfFields2(pOutFields, Nothing)
                            ElseIf pOutputDatasource = "PGDB" Or pOutputDatasource = "FGDB" Then
                                Dim bNoError As Boolean = True
                                ' When the existence check sets bNoError to False, the name is
                                ' rejected and validation stops at the label.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pOutputFeatureClass, bNoError) Then
                                    If Not bNoError Then
                                        message.ReplaceError(icount, 2, param.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo l1
                                    End If
                                End If
                                outPutFields = UsedInGP.ET_ConvertToPGDBFields2(pOutFields)
                            Else
                                message.ReplaceError(icount, 2, param.DisplayName & " Unsupported output workspace")
                                GoTo l1
                            End If
                            ' If the conversion returns Nothing, the cloned input fields are kept
                            ' as they are.
                            If outPutFields Is Nothing = False Then
                                pOutFields = CType(outPutFields, IFieldsEdit)
                            End If

                            Dim i As Long
                            ' ET_ID is added only when no field with that name exists, so it is
                            ' never duplicated.
                            i = pOutFields.FindField("ET_ID")
                            If i = -1 Then
                                'add the ET_ID
                                pFieldEdit1 = New Field
                                With pFieldEdit1
                                    .Name = "ET_ID"
                                    .Type = esriFieldType.esriFieldTypeInteger
                                End With
                                pOutFields.AddField(pFieldEdit1)
                            End If

                            Dim pGPValueOut_Temp As IGPValue
                            ' The output value is cloned and changed to polygon geometry with the
                            ' prepared fields, then packed back into the parameter, so the host
                            ' sees the output schema before the tool runs.
                            pGPValueOut_Temp = CType(pGPValue, IClone).Clone

                            Dim pDEFeatureClass1 As IDEFeatureClass
                            pDEFeatureClass1 = CType(pGPValueOut_Temp, IDEFeatureClass)
                            pDEFeatureClass1.ShapeType = esriGeometryType.esriGeometryPolygon
                            pDETable = CType(pDEFeatureClass1, IDETable)
                            pDETable.Fields = pOutFields
                            pGPValueOut_Temp = CType(pDETable, IGPValue)
                            CType(pGPUtilities, IGPUtilities).PackGPValue(pGPValueOut_Temp, paramvar)
                        End If

                    ElseIf icount = 2 Then
                        ' The text value is converted implicitly for the comparison, so "-5" is
                        ' flagged as an error while "0" and positive values pass.
                        If pGPValue.GetAsText < 0 Then
                            message.ReplaceError(icount, 2, param.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf icount = 3 Then

                    End If
                End If
            Next
' This is the target of every early jump; all errors collected up to this point are returned.
l1:
            Return message
        Catch
            ' Any exception during validation becomes one error whose text starts with "EH" and
            ' includes Err.Description.
            message.AddError(2, "EH " & Err.Description & " Validate")
            Return message
        End Try
    End Function

#End Region

    'Execute is called once all the parameters have been validated and the tool is ready to be run
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pInFtCls As IFeatureClass = Nothing

        Try
            pArray = paramvalues
            Dim param As IGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = param.Value
            ' A model variable wraps the real value, so it is unpacked before decoding; the same
            ' pattern is repeated for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pInFtCls and pQueryFilter by reference from the layer value.
            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pInFtCls, pQueryFilter)

            param = CType(pArray.Element(1), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Dim sOutFeatureClass As String = pGPValue.GetAsText

            Dim gpSettings As IGeoProcessorSettings
            ' The environment manager is read through IGeoProcessorSettings to get the overwrite
            ' option.
            gpSettings = envMgr

            ' An existing output is deleted with a warning only when overwriting is enabled;
            ' otherwise an error is added and the method returns before any command is built.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput Then
                    message.AddWarning(sOutFeatureClass & " exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, sOutFeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            param = CType(pArray.Element(2), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' The distance is parsed from its text form with CDbl, which follows the current
            ' culture's number format.
            Dim pClusterDistance As Double = CDbl(pGPValue.GetAsText)

            param = CType(pArray.Element(3), IGPParameter)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' The value is implicitly cast to IGPBoolean; if it is not a boolean, the cast throws
            ' and the error is reported in the Catch block.
            Dim pRemoveHoles As IGPBoolean = pGPValue
            Dim bremoveHoles As Boolean = pRemoveHoles.Value

            Dim sErrorMessage As String = "Check log file for details."

            Dim sName As String = "PointsToClusterPolygonsS"
            Dim pInputFC As String = ""
            Dim pOutputFC As String = ""
            Dim sCmdLine As String = ""
            ' Both paths are wrapped in double quotes so that paths containing spaces stay single
            ' arguments in the command line.
            pInputFC = """" & UsedInGP.ET_GetDatasetPath(pInFtCls) & """"
            pOutputFC = """" & sOutFeatureClass & """"

            ' Concatenation turns the values into text; for example, a distance of 2.5 with holes
            ' removed gives: PointsToClusterPolygonsS "in" "out" 2.5 True, and Boolean values
            ' appear as True or False.
            sCmdLine = sName & " " & pInputFC & " " & pOutputFC & " " & pClusterDistance _
& " " & bremoveHoles
            Dim RunVELVONO As Boolean
            RunVELVONO = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmdLine)
            ' A False result from the runner is reported as an error.
            If RunVELVONO = False Then
                message.AddError(2, "Error occured in " & sName & sErrorMessage)
            End If


        Catch
            ' Any exception thrown while reading parameters or running the command becomes one
            ' error that carries Err.Description.
            message.AddError(2, "Create Cluster Polygons error: " & Err.Description)
        End Try
    End Sub

End Class
