' Geoprocessing tool that rotates the features of an input layer by an angle and writes the result
' to a new feature class. ParameterInfo defines six positional parameters, and Validate and
' Execute both read them by index 0 to 5, so the three must keep the same order. Validate predicts
' the output schema so the tool dialog can show it. Execute collects the values, chooses an
' origin, builds a single command string and hands it to LORBEVAN_RunFunction, reporting failure
' through the messages object. The fields pGPValue, pArray and pGPUtilities are shared by Validate
' and Execute.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalogui
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Microsoft.Win32

''' <summary>
''' Geoprocessing tool that rotates the input features by an angle and writes them to a new feature
''' class. The origin comes from the first point of a point dataset or from entered X and Y
''' coordinates. The actual work is done by the shared LORBEVAN_RunFunction routine.
''' </summary>
<Guid("9EE0A3D6-D631-4F7E-84F0-1A8CFEA07BBE")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ZENDADEX.LORBEVANRotateShapes")> _
Public Class LORBEVANRotateShapes
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder reused for each parameter in turn by Validate and Execute, so its value only
    ''' has meaning right after it is assigned.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions used by Validate. Validate builds it only when it is Nothing, and
    ''' Execute overwrites it with the runtime values it is given.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' Created once in the constructor and used for unpacking, existence checks, decoding and
    ''' deleting values.
    ''' </summary>
    Dim pGPUtilities As IGPUtilities
    Sub New()
        pGPUtilities = New GPUtilitiesClass
    End Sub


    ''' <summary>
    ''' The setter ignores the value it is given, so the answer always comes from
    ''' ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Rotate Shapes"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The number passed here selects this tool's name object from
            ' LORBEVANUtils.CreateFunctionNames.
            Return LORBEVANUtils.CreateFunctionNames(129)

        End Get

    End Property
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1113
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running application, not in the working
            ' directory.
            Return My.Application.Info.DirectoryPath + "\VelriVan.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANRotateShapes.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANRotateShapes"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    ''' <summary>
    ''' The order in which parameters are added fixes their indexes: input 0, output 1, angle 2,
    ''' origin layer 3, origin X 4, origin Y 5. Validate and Execute rely on that order. Any
    ''' exception makes the property return Nothing instead of a partial array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pGPParameterEdit3 As IGPParameterEdit


                ' 0 Input
                pGPParameterEdit3 = New GPParameter
                With pGPParameterEdit3
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(pGPParameterEdit3)


                ' 1 Output
                pGPParameterEdit3 = New GPParameter
                With pGPParameterEdit3
                    .DataType = New DEFeatureClassType

                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(pGPParameterEdit3)
                ' 2 Rotation Angle
                pGPParameterEdit3 = New GPParameter
                With pGPParameterEdit3
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Rotation angle"
                    .Enabled = True
                    .Name = "rotation_angle"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameters.Add(pGPParameterEdit3)

                ' 3 Origin Point Dataset
                pGPParameterEdit3 = New GPParameter
                ' Restricts the origin dataset parameter to point feature classes, so the dialog
                ' offers only point layers.
                Dim pDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                pDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                With pGPParameterEdit3
                    .DataType = New GPFeatureLayerType
                    .Domain = pDomain
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin Point Dataset (first point used as origin)"
                    .Name = "origin_point_dataset"
                    .Enabled = True
                    ' All three origin parameters are optional here. Execute requires either the
                    ' layer or both X and Y.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                parameters.Add(pGPParameterEdit3)

                ' 4 Origin X
                pGPParameterEdit3 = New GPParameter
                With pGPParameterEdit3
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin X"
                    .Enabled = True
                    .Name = "Origin_X"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                parameters.Add(pGPParameterEdit3)

                ' 5 Origin Y
                pGPParameterEdit3 = New GPParameter
                With pGPParameterEdit3
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin Y"
                    .Enabled = True
                    .Name = "Origin_Y"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                parameters.Add(pGPParameterEdit3)

                Return parameters
            Catch
                Return Nothing
            End Try
        End Get

    End Property
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFC As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pGPMessages As IGPMessages
        Dim pParameter As IGPParameter
        Dim pParameter2 As IGPParameter

        Dim pOutputFC As IFeatureClass = Nothing
        pGPMessages = New GPMessages

        Try
            'Pull out the input parameters and convert them to IGPValue as required
            If pArray Is Nothing Then
                ' Built on first use only and kept for later Validate calls.
                pArray = IGPFunction_ParameterInfo
            End If

            'Check that all the parameters are present
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim i As Integer

            ' Parameters with empty values are skipped, so only filled-in inputs and outputs get
            ' the extra checks below.
            For i = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pParameter2 = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParameter2)
                pGPMessage = pGPMessages.GetMessage(i)
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then ' input
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sValue As String = pGPValue.GetAsText
                            ' The decoded text is not used afterwards. The feature layer is
                            ' decoded from pGPValue itself.
                            If sValue.Contains("%") Then
                                sValue = ET_Utils.ET_DecodeVars(sValue)
                            End If
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, Nothing)
                        End If

                    ElseIf i = 1 Then ' Output
                        Dim sOutput As String = pGPValue.GetAsText
                        If sOutput.Contains("%") Then
                            sOutput = ET_Utils.ET_DecodeVars(sOutput)
                        End If
                        ' An empty result means the output location is not recognised, and no
                        ' schema is predicted.
                        Dim sDatasourceType As String = ET_DatasourceTypeDetail(sOutput)
                        If sDatasourceType <> String.Empty Then
                            ' The output schema is derived from the input at index 0, so it is
                            ' unpacked again here rather than taken from the earlier loop pass.
                            Dim pParameterInput As IGPParameter = paramvalues.Element(0)
                            Dim pGPInput As IGPValue = pGPUtilities.UnpackGPValue(pParameterInput)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPInput)
                            ' Returns at once when the input cannot be decoded as a table, so the
                            ' parameters after the output are not examined in this call.
                            If pDETable Is Nothing Then Return pGPMessages
                            Dim pDEFeatureClass As IDEFeatureClass = pDETable
                            Dim pNewFields As IFieldsEdit
                            Dim pFieldsEdit As IFieldsEdit
                            pFieldsEdit = pDETable.Fields
                            ' The input's field set is cloned so that the conversions and the
                            ' added field below change only the copy and never the input's
                            ' description.
                            Dim pFieldsClone As IClone = pFieldsEdit
                            pNewFields = pFieldsClone.Clone
                            Dim pField As IFieldEdit
                            Dim idx As Long
                            Dim pOutputFields As IFields = Nothing

                            ' The field set is converted to suit the target format. A shapefile
                            ' gets the dbf conversion, and a personal or file geodatabase gets the
                            ' geodatabase conversion.
                            If sDatasourceType = "Shapefile" Then
                                pOutputFields = ET_ConvertToDbfFields2(pNewFields, Nothing)
                            ElseIf sDatasourceType = "PGDB" Or sDatasourceType = "FGDB" Then
                                Dim pGDBExists As Boolean = True
                                ' A True result with the flag set to False makes the name
                                ' unusable. The error replaces this parameter's message and
                                ' validation stops there.
                                If ET_DoesPGDBFeatureClassExist(sOutput, pGDBExists) Then
                                    If Not pGDBExists Then
                                        pGPMessages.ReplaceError(i, 2, pParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Return pGPMessages
                                    End If
                                End If
                                pOutputFields = ET_ConvertToPGDBFields2(pNewFields)
                            Else
                                ' The error is recorded, but pOutputFields stays Nothing, so the
                                ' unconverted clone is still used and packed below.
                                pGPMessages.ReplaceError(i, 2, pParameter.DisplayName & " Unsupported output workspace")
                            End If
                            If Not pOutputFields Is Nothing Then
                                pNewFields = pOutputFields
                            End If
                            ' ET_ID is added as an integer field only when the converted schema
                            ' lacks it, so the field is never duplicated.
                            idx = pNewFields.FindField("ET_ID")
                            If idx = -1 Then
                                pField = New Field
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pNewFields.AddField(pField)
                            End If
                            ' The output value is cloned, given the input's shape type and the new
                            ' fields, and then packed back into the output parameter. This lets
                            ' the dialog and later tools see the expected schema before the tool
                            ' runs.
                            Dim pGPValueClone As IClone = pGPValue
                            Dim pOutputGPValue As IGPValue = pGPValueClone.Clone
                            Dim pDEfc2 As IDEFeatureClass = pOutputGPValue
                            pDEfc2.ShapeType = pDEFeatureClass.ShapeType
                            pDETable = pDEfc2
                            pDETable.Fields = pNewFields
                            pOutputGPValue = pDETable
                            pGPUtilities.PackGPValue(pOutputGPValue, pParameter2)
                        End If

                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                    ElseIf i = 5 Then
                    End If
                End If
            Next i
            Return pGPMessages

        Catch
            ' Any exception while validating becomes an error message instead of propagating to
            ' the geoprocessing framework.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim pInputFC As IFeatureClass = Nothing
        Try

            ' From here on pArray holds the runtime values, not the definitions from
            ' ParameterInfo.
            pArray = paramvalues
            Dim pGPParameter As IGPParameter
            pGPParameter = pArray.Element(0) 'input
            pGPValue = pGPParameter.Value
            ' Values bound to variables are unpacked first, so every parameter below is read as a
            ' concrete value.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing) 'input featureclass

            Dim strOutput As String
            pGPParameter = pArray.Element(1) 'output
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If


            Dim myRotationDouble As Double
            strOutput = pGPValue.GetAsText

            '' set overwrite ability
            Dim pGeoProcessorSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when the environment allows overwriting.
            ' Otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGeoProcessorSettings.OverwriteOutput = True Then
                    message.AddWarning(strOutput + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutput + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Implicit string-to-Double conversion. Text that does not convert raises an exception
            ' that ends in the Catch block below.
            myRotationDouble = pGPValue.GetAsText

            Dim OriginPointLayer As IFeatureClass = Nothing
            pGPParameter = pArray.Element(3) ' Origin Point
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The origin layer is decoded only when supplied, so OriginPointLayer stays Nothing
            ' when it is left empty.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, OriginPointLayer, Nothing) 'Origin Point Dataset Layer
            End If


            pGPParameter = pArray.Element(4) ' Origin X
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim myOriginX As Double = 0
            Dim OriginXNumeric As Boolean = False
            ' X and Y are converted only when IsNumeric accepts their text. Otherwise they stay 0
            ' and their flag stays False.
            If IsNumeric(pGPValue.GetAsText) Then
                myOriginX = pGPValue.GetAsText
                OriginXNumeric = True
            End If

            pGPParameter = pArray.Element(5) ' Origin Y
            pGPValue = pGPParameter.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim myOriginY As Double = 0
            Dim OriginYNumeric As Boolean = False
            If IsNumeric(pGPValue.GetAsText) Then
                myOriginY = pGPValue.GetAsText
                OriginYNumeric = True
            End If


            'Validate parameters

            Dim RotationOrigin As String = ""

            ' The origin layer wins when given, and X and Y are then not checked. Without a layer,
            ' both X and Y must be numeric, or the tool stops with an error.
            If OriginPointLayer Is Nothing Then
                If OriginXNumeric And OriginYNumeric Then
                    RotationOrigin = "XY"
                Else
                    message.AddError(2, strOutput + "Origin point not defined")
                    Exit Sub
                End If
            Else
                RotationOrigin = "OP"
            End If


            Dim strErrorInfo As String = "Check log file for details."
            Dim toolname As String = "RotateShapes"
            ' Paths are wrapped in double quotes so that a path containing spaces stays one
            ' argument in the command.
            Dim strInputPath As String = """" + ET_GetDatasetPath(pInputFC) + """"
            Dim strOutputPath As String = """" + strOutput + """"
            Dim strOriginPointsPath As String = ""
            ' With the XY origin this stays empty, which leaves two adjacent spaces in the command
            ' where the path would be.
            If RotationOrigin = "OP" Then strOriginPointsPath = """" + ET_GetDatasetPath(OriginPointLayer) + """"

            ' Arguments are tool name, input, output, angle, origin layer path, X, Y, in that
            ' order. X and Y are always appended, as 0 when not entered. Example: angle 45, no
            ' layer, X 100, Y 200 gives RotateShapes "in" "out" 45, then two spaces, then 100 200.
            Dim strProcessCommand As String = toolname + " " + strInputPath + " " + strOutputPath + " " + CStr(myRotationDouble) + " " + strOriginPointsPath + " " + CStr(myOriginX) + " " + CStr(myOriginY)
            Dim GPOK As Boolean = LORBEVAN_RunFunction(strProcessCommand)

            ' Only the Boolean result is reported, so the details of a failure are not passed on
            ' in the messages.
            If Not GPOK Then
                message.AddError(2, "Error occured in " + toolname + strErrorInfo)
            End If
        Catch
            ' Exceptions from decoding, conversion, deleting or running are all reported as a
            ' single error message.
            message.AddError(2, "Rotate Shapes error: " & Err.Description)
        End Try

    End Sub

End Class
