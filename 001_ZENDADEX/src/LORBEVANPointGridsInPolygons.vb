' Defines a geoprocessing tool that takes a polygon feature layer and produces a point feature
' class. Spacing comes from a constant distance or a numeric field, and rotation from a constant
' or a field. ParameterInfo declares seven parameters, and Validate and Execute read them purely
' by position 0 to 6, so that order must not change. Validate runs the framework's checks and,
' once the output path maps to a known workspace type, builds the output schema: the input fields
' converted for that workspace, plus ET_ID, ET_X and ET_Y, on a point geometry. Execute unpacks
' each value, enforces overwrite and distance rules, and hands one space-separated command line to
' LORBEVAN_RunFunction.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports ZENDADEX.LORBEVAN_RunVELVONO
Imports System.Windows.Forms

''' <summary>
''' Geoprocessing function that fills each polygon of the input layer with a grid of points. It
''' validates the parameters, fixes the output schema, and passes everything as one command line to
''' LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANPointGridsInPolygons
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' IGPToolBackground.CanRunInBackground Property
    ''' Set to true to enable background processing for this geoprocessing function.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ETCommon.ET_AllowBackground each time it is read, and the
            ' setter ignores any assigned value, so callers cannot switch background processing on
            ' or off through this property.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            ' do nothing, the primary value is used
        End Set
    End Property

    ''' <summary>
    ''' Shared scratch value that Validate and Execute overwrite on every parameter they unpack; it
    ''' holds no state worth keeping between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Shared between Validate and Execute: Validate fills it from ParameterInfo only when it is
    ''' Nothing, and Execute replaces it with the runtime parameter values, so after an Execute,
    ''' Validate works against those values instead of a fresh definition.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities

    Public Sub New()
        ' The utilities object is created once per instance and reused for every unpack, pack,
        ' existence check and delete in this class.
        pGPUtilities = New GPUtilities
    End Sub

    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Point Grids In Polygons"
        End Get
    End Property

    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The fixed list number is passed unchanged to LORBEVANUtils.CreateFunctionNames,
            ' whose result becomes the function's full name.
            Dim nameList As Integer = 118
            Return LORBEVANUtils.CreateFunctionNames(nameList)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1096
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running application's own directory, so it
            ' moves with the installation.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPointGridsInPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPointGridsInPolygons"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the framework's standard parameter dialog is used.
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself licensed unconditionally; no licence check is made here.
        Return True
    End Function

    ''' <summary>
    ''' Parameter positions defined here are the contract for Validate and Execute, which use index
    ''' 0 for input, 1 for output, 2 for angle source, 3 for distance, 4 for distance field, 5 for
    ''' rotation angle and 6 for angle field.
    ''' </summary>
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            ' All geoprocessing parameters are defined in the block below. 

            Dim pUID As UID = New UID
            Dim pArray As IArray
            Dim pParam As IGPParameterEdit
            Try
                ' This UID is assigned as the ControlCLSID of both field parameters below, so they
                ' share the same editing control.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                pArray = New ArrayClass

                '0
                pParam = New GPParameter

                Dim pFClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Only polygon feature classes are accepted as input, because the domain lists
                ' just that geometry type.
                pFClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFClassDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)

                '1
                pParam = New GPParameter
                ' The output is declared as a feature class element rather than a layer; Validate
                ' later sets its shape type and fields.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pParam)

                '2 angle_from
                pParam = New GPParameter

                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Angle From"
                pParam.Enabled = True
                pParam.Name = "Angle From"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                ' The four coded values are the only strings the dialog accepts for this
                ' parameter, and Execute passes the chosen one unquoted, so a new code containing
                ' a space would split the command line.
                Dim pCVDomain3_1 As IGPCodedValueDomain = New GPCodedValueDomain
                pCVDomain3_1.AddStringCode("Constant", "Constant")
                pCVDomain3_1.AddStringCode("FromField", "FromField")
                pCVDomain3_1.AddStringCode("LongestAxis", "LongestAxis")
                pCVDomain3_1.AddStringCode("LongestSide", "LongestSide")
                pParam.Domain = pCVDomain3_1

                pArray.Add(pParam)

                '3 distance 
                pParam = New GPParameter

                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Distance between points"
                pParam.Name = "distance"
                pParam.Enabled = True
                ' Optional, because spacing may come from the distance field instead; Execute
                ' rejects a run where both are missing.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                pArray.Add(pParam)

                '4 distance_field
                pParam = New GPParameter

                pParam.DataType = New FieldType

                Dim pFieldTypeDomain3_1 As IGPFieldDomain = New GPFieldDomain

                ' Only numeric field types are offered, since the field supplies a spacing value.
                pFieldTypeDomain3_1.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldTypeDomain3_1.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldTypeDomain3_1.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldTypeDomain3_1.AddType(esriFieldType.esriFieldTypeSmallInteger)

                pParam.Domain = pFieldTypeDomain3_1
                pParam.Value = New Field

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Distance field"
                pParam.Enabled = True
                ' The dependency on input_dataset makes the field list come from the chosen input
                ' layer.
                pParam.AddDependency("input_dataset")
                pParam.Name = "distance_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID

                pArray.Add(pParam)

                '5 rotation_angle
                pParam = New GPParameter

                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Rotation angle"
                pParam.Name = "rotation_angle"
                pParam.Enabled = True
                ' Optional; Execute treats a non-numeric or empty value as 0 and also zeroes it
                ' whenever a valid angle field is given.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                pArray.Add(pParam)

                '6 angle_field
                pParam = New GPParameter

                pParam.DataType = New FieldType

                Dim pFieldTypeDomain4_1 As IGPFieldDomain = New GPFieldDomain

                pFieldTypeDomain4_1.AddType(esriFieldType.esriFieldTypeDouble)
                pFieldTypeDomain4_1.AddType(esriFieldType.esriFieldTypeInteger)
                pFieldTypeDomain4_1.AddType(esriFieldType.esriFieldTypeSingle)
                pFieldTypeDomain4_1.AddType(esriFieldType.esriFieldTypeSmallInteger)

                pParam.Domain = pFieldTypeDomain4_1
                pParam.Value = New Field

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Angle field"
                pParam.Enabled = True
                ' Same dependency as the distance field, so only numeric fields of the input layer
                ' can be picked.
                pParam.AddDependency("input_dataset")
                pParam.Name = "angle_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID

                pArray.Add(pParam)


            Catch ex As Exception
                ' Any failure while building the definitions yields Nothing instead of a partial
                ' array.
                Return Nothing ' something is wrong 
            End Try

            Return pArray
        End Get
    End Property

    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pInFClass As IFeatureClass = Nothing
        Dim i As Integer
        Dim pMessages As IGPMessages = New GPMessages
        Dim pGCSGParam As IGPParameter
        Dim pGCSGValue_param As IGPParameter

        Dim strLayerName As String = String.Empty

        Try
            'Cannot use the validate to find the input field path. it can be done in "execute" part.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' The framework's own checks run first, and their messages are the base that the
            ' output-specific checks below may replace.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim in_first_field As String
            Dim in_second_field As String
            Dim pInDataType As String

            For i = 0 To pArray.Count - 1 Step 1
                pGCSGParam = pArray.Element(i)
                pGCSGValue_param = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGCSGValue_param)
                Dim pMsg As IGPMessage = pMessages.GetMessage(i)

                ' Empty parameters are skipped, so schema building waits until the output path has
                ' been entered.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then  'Check for input table

                        If pGPUtilities.Exists(pGPValue) Then
                            in_first_field = pGPValue.GetAsText 'get the input table name
                            If in_first_field.Contains("%") Then
                                in_first_field = ET_Utils.ET_DecodeVars(in_first_field)
                            End If

                        End If

                    ElseIf i = 1 Then  ' OutTable

                        in_second_field = pGPValue.GetAsText

                        ' Path variables marked with % are expanded before the workspace type is
                        ' detected, so detection sees the real path.
                        If in_second_field.Contains("%") Then in_second_field = ET_Utils.ET_DecodeVars(in_second_field)

                        ' The output's workspace type is derived from its path; an empty result
                        ' means no schema is built yet and no error is raised here.
                        pInDataType = UsedInGP.ET_DatasourceTypeDetail(in_second_field)

                        If Not pInDataType = [String].Empty Then

                            Dim pInParam As IGPParameter
                            pInParam = paramvalues.Element(0)
                            Dim pGCSGValue_param0 As IGPValue
                            pGCSGValue_param0 = pGPUtilities.UnpackGPValue(pInParam)
                            Dim pInDETable As IDETable
                            pInDETable = pGPUtilities.DecodeDETable(pGCSGValue_param0)
                            ' Without a readable input table there are no fields to copy, so
                            ' validation stops with the framework's messages as they are.
                            If pInDETable Is Nothing Then Return pMessages

                            Dim pInDEFClass As IDEFeatureClass
                            pInDEFClass = pInDETable

                            Dim pInGFieldsEdit As IFieldsEdit
                            Dim pInFields As IFields
                            Dim pFieldsToConvert As IFields

                            pInGFieldsEdit = pInDETable.Fields
                            Dim pClone As IClone
                            pClone = pInGFieldsEdit
                            ' Fields are cloned so the conversions and added fields below never
                            ' alter the input's own field set.
                            Dim outGFields As IFieldsEdit = pClone.Clone
                            pInFields = Nothing
                            If pInDataType = "Shapefile" Then
                                pFieldsToConvert = outGFields
                                Dim pFieldNameMap As Dictionary(Of String, String) = Nothing
                                ' Shapefile output gets its fields converted by
                                ' ET_ConvertToDbfFields2; the name map is passed as Nothing.
                                pInFields = UsedInGP.ET_ConvertToDbfFields2(pFieldsToConvert, pFieldNameMap)
                            ElseIf pInDataType = "PGDB" Or pInDataType = "FGDB" Then
                                Dim datasetFound As Boolean = True
                                ' When the existence check returns True but reports datasetFound
                                ' as False, the output name is rejected with an error on this
                                ' parameter and validation stops.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(in_second_field, datasetFound) Then
                                    If Not datasetFound Then
                                        pMessages.ReplaceError(i, 2, pGCSGParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return pMessages
                                    End If
                                End If
                                pFieldsToConvert = outGFields
                                pInFields = UsedInGP.ET_ConvertToPGDBFields2(pFieldsToConvert)
                            Else
                                ' Any workspace type other than Shapefile, PGDB or FGDB gets an
                                ' error on the output parameter, and no schema is set.
                                pMessages.ReplaceError(i, 2, pGCSGParam.DisplayName & " Unsupported output workspace")
                                Return pMessages
                            End If

                            ' If a conversion returns Nothing, the unconverted clone is kept as
                            ' the output field set.
                            If Not pInFields Is Nothing Then
                                outGFields = pInFields
                            End If

                            Dim Index As Long
                            Index = outGFields.FindField("ET_ID")

                            ' FindField returns -1 for a missing name, so each of ET_ID, ET_X and
                            ' ET_Y is added only when the input does not already carry it, which
                            ' avoids duplicate field names.
                            If Index = -1 Then
                                Dim ipField5_U As IFieldEdit = New Field
                                ipField5_U.Name = "ET_ID"
                                ipField5_U.Type = esriFieldType.esriFieldTypeInteger
                                outGFields.AddField(ipField5_U)
                            End If

                            Index = outGFields.FindField("ET_X")
                            If Index = -1 Then
                                Dim ipField5_F0 As IFieldEdit = New Field
                                ipField5_F0.Name = "ET_X"
                                ipField5_F0.Type = esriFieldType.esriFieldTypeDouble
                                outGFields.AddField(ipField5_F0)
                            End If

                            Index = outGFields.FindField("ET_Y")
                            If Index = -1 Then
                                Dim ipField5_F1 As IFieldEdit = New Field
                                ipField5_F1.Name = "ET_Y"
                                ipField5_F1.Type = esriFieldType.esriFieldTypeDouble
                                outGFields.AddField(ipField5_F1)
                            End If

                            ' The output value is cloned so its shape type and fields can be
                            ' changed before it is packed back into the parameter value.
                            Dim outPutClone As IClone = pGPValue
                            Dim gpValue4 As IGPValue
                            gpValue4 = outPutClone.Clone

                            Dim pOutDEFClass As IDEFeatureClass
                            pOutDEFClass = gpValue4
                            ' Forcing point geometry makes the declared output schema differ from
                            ' the polygon input.
                            pOutDEFClass.ShapeType = esriGeometryType.esriGeometryPoint

                            Dim outDETable As IDETable

                            outDETable = pOutDEFClass
                            outDETable.Fields = outGFields

                            gpValue4 = outDETable
                            ' Packing the edited clone into the parameter value publishes the
                            ' predicted schema before Execute runs.
                            pGPUtilities.PackGPValue(gpValue4, pGCSGValue_param)

                        End If

                    ElseIf i = 2 Then  'Angle From

                    ElseIf i = 3 Then  'Distance

                    ElseIf i = 4 Then  'Distance field

                    ElseIf i = 5 Then  'Rotation angle

                    ElseIf i = 6 Then  'Angle field

                    End If
                End If
            Next i

            Return pMessages

        Catch
            ' Any unexpected failure becomes a single error message naming Validate, and the
            ' messages gathered so far are still returned.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function

    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pInFClass As IFeatureClass = Nothing
        Try

            ' From here on, Element(i) returns the runtime parameter values rather than the
            ' definitions from ParameterInfo.
            pArray = paramvalues 'Added in 10.1

            Dim pGCSGParam As IGPParameter = pArray.Element(0)
            pGPValue = pGCSGParam.Value

            ' Values bound to model variables are unpacked first; this same step is repeated for
            ' every parameter below.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' The input layer is resolved to its feature class; the query filter is returned but
            ' not passed on, so only the dataset path is sent.
            Call pGPUtilities.DecodeFeatureLayer(pGPValue, pInFClass, pQueryFilter) 'updated for 10sp1

            pGCSGParam = pArray.Element(1)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim outPutString As String
            outPutString = pGPValue.GetAsText

            Dim pGPEnv As IGeoProcessorSettings
            pGPEnv = envMgr
            ' An existing output is deleted when the environment allows overwriting; otherwise the
            ' run stops with an error before anything is launched.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnv.OverwriteOutput Then
                    message.AddWarning(outPutString & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outPutString & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pGCSGParam = pArray.Element(2)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim Angle_From_Dropdown As String 'from the list box
            Angle_From_Dropdown = pGPValue.GetAsText


            pGCSGParam = pArray.Element(3)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim distance As Double

            'optional
            If IsNumeric(pGPValue.GetAsText) Then
                ' With Option Strict Off the numeric text converts to Double implicitly;
                ' non-numeric or empty text leaves distance at 0.
                distance = pGPValue.GetAsText
            Else
                distance = 0
            End If

            pGCSGParam = pArray.Element(4)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim distance_field As String

            distance_field = pGPValue.GetAsText

            'optional
            If pInFClass.FindField(distance_field) = -1 Then
                distance_field = ""
            End If

            ' Spacing needs a source: for example, distance 0 with no valid field fails here,
            ' while distance 25 with no field, or 0 with a valid field, passes.
            If distance = 0 And distance_field = "" Then
                message.AddError(2, "At least one of the parameters Distance or Distance Field must be specified!!!")
                Return
            End If

            pGCSGParam = pArray.Element(5)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim rotation_angle As Double

            'optional
            If IsNumeric(pGPValue.GetAsText) Then
                rotation_angle = pGPValue.GetAsText
            Else
                rotation_angle = 0
            End If


            pGCSGParam = pArray.Element(6)
            pGPValue = pGCSGParam.Value

            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim angle_field As String

            angle_field = pGPValue.GetAsText

            'optional
            If Not pInFClass.FindField(angle_field) = -1 Then
                rotation_angle = 0
            Else
                angle_field = ""

            End If

            Dim strInputParameters() As String
            Dim FunctionName_p3 As String
            Dim Inputs_p3_0 As String
            Dim Inputs_p3_1 As String
            Dim Inputs_p3_2 As String
            Dim Inputs_p3_3_1 As String
            Dim Inputs_p3_5 As String
            Dim Inputs_p3_6 As String
            Dim msgToUser_p3 As String
            Dim strInputLine_Simp3 As String
            Dim boolTaskOK_p3 As Boolean
            msgToUser_p3 = "Check log file for details."

            FunctionName_p3 = "PointGridsInPolygons"
            ' Paths and field names are wrapped in double quotes so spaces inside them, or empty
            ' values, keep their place in the space-separated argument list.
            Inputs_p3_0 = """" & UsedInGP.ET_GetDatasetPath(pInFClass) & """"
            Inputs_p3_1 = """" & outPutString & """"

            Inputs_p3_2 = Angle_From_Dropdown
            Inputs_p3_3_1 = """" & distance_field & """"
            Inputs_p3_5 = rotation_angle
            Inputs_p3_6 = """" & angle_field & """"

            ' Argument order is function name, input, output, angle source, distance, distance
            ' field, rotation, angle field; for example: PointGridsInPolygons "in.shp" "out.shp"
            ' Constant 25 "" 0 "".
            strInputParameters = {FunctionName_p3, " ", Inputs_p3_0, " ", Inputs_p3_1, " ", _
                                  Inputs_p3_2, " ", CStr(distance), " ", Inputs_p3_3_1, " ", Inputs_p3_5, " ", Inputs_p3_6}
            strInputLine_Simp3 = String.Concat(strInputParameters)

            ' The whole run happens inside LORBEVAN_RunFunction, which returns False on failure;
            ' only then is an error added, pointing the user to the log.
            boolTaskOK_p3 = LORBEVAN_RunFunction(strInputLine_Simp3)

            If Not boolTaskOK_p3 Then
                message.AddError(2, "Error occured in " & FunctionName_p3 & msgToUser_p3)
            End If



        Catch ex As Exception
            ' Any exception in Execute becomes a single error message built from Err.Description,
            ' and the tool returns without launching or continuing the run.
            message.AddError(2, "Points To Rectangles error: " & Err.Description)
        End Try

    End Sub

End Class
