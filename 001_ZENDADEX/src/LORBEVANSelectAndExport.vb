' Defines a geoprocessing tool that takes a feature layer, an output feature class path and an
' optional SQL expression. The framework reads the parameter list from ParameterInfo and calls
' Validate as values change. Validate copies the input's shape type and its converted fields onto
' the output value, so the output schema is known before anything runs. Execute resolves the input
' to a feature class and handles an existing output according to the overwrite setting. It then
' builds one quoted command line for LORBEVAN_RunFunction, whose Boolean result decides whether an
' error is reported. The pArray, pGPValue and pGPUtilities fields are shared by Validate and
' Execute.
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows.Forms

''' <summary>
''' Geoprocessing tool: Validate derives the output schema from the input dataset and the output
''' workspace type, and Execute passes the input path, output name and expression as one command
''' to LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANSelectAndExport
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value being inspected; Validate and Execute overwrite it for each
    ''' parameter they read.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo once Validate first runs; Execute
    ''' replaces it with the runtime parameter values, and Validate only rebuilds it while it is
    ''' Nothing.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One utilities instance reused for unpacking, packing, existence checks and deletes in both
    ''' Validate and Execute.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilities

    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Select And Export"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim cc As Integer = 33 ' select and export
            Return LORBEVANUtils.CreateFunctionNames(cc)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 2007 ' select and export
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Dim installDir As String = My.Application.Info.DirectoryPath

            ' help file is the same for all languages and is installed in the base folder
            Return installDir & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' the name of your metadata file
            Return "LORBEVANSelectAndExport.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSelectAndExport"
        End Get
    End Property

    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The setter is empty, so assignments are ignored and every read returns whatever
            ' ET_AllowBackground gives at that moment.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' no custom dialog for this tool
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while building the list returns Nothing instead of a partial array.
            Try
                Const direction As Geoprocessing.esriGPParameterDirection = esriGPParameterDirection.esriGPParameterDirectionInput
                Dim paramAr As IArray = New esriSystem.Array
                ' Position matters: Validate and Execute read parameters by index, so 0 is the
                ' input layer, 1 the output feature class and 2 the SQL expression.
                Dim pInputFeatureLayer As IGPParameterEdit = New GPParameter
                With pInputFeatureLayer
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = direction
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramAr.Add(pInputFeatureLayer)

                Dim pOutputFeatureClass As IGPParameterEdit = New GPParameter
                With pOutputFeatureClass
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Enabled = True
                    .Name = "out_feature_class"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramAr.Add(pOutputFeatureClass)

                Dim pSQLExpression As IGPParameterEdit = New GPParameter
                With pSQLExpression
                    .DataType = New GPSQLExpressionType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "SQL Expression"
                    .Enabled = True
                    ' The dependency names the input by its Name string, so renaming
                    ' "input_dataset" requires changing both places.
                    .AddDependency("input_dataset")
                    .Name = "SQL_Expression"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                paramAr.Add(pSQLExpression)

                Return paramAr
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pInFeatureClass As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessages
        Dim pParam As IGPParameter
        Dim pOutParam As IGPParameter
        Dim pTmpArray As IArray
        Dim inDsName As String = String.Empty

        Try
            ' Built on the first Validate call and reused by later calls on the same instance.
            If pArray Is Nothing Then
                pArray = Me.ParameterInfo
            End If
            ' The message list is read per parameter index below, and the output parameter's entry
            ' can be replaced with an error.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For index As Integer = 0 To pArray.Count - 1 Step 1
                pParam = pArray.Element(index)
                pOutParam = paramvalues.Element(index)
                pGPValue = pGPUtilities.UnpackGPValue(pOutParam)
                pGPMessage = pMessages.GetMessage(index)
                ' Empty values are skipped, so with no input or output set nothing runs beyond
                ' InternalValidate.
                If Not pGPValue.IsEmpty() Then
                    If index = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            inDsName = pGPValue.GetAsText
                            ' Text containing % is passed through ET_DecodeVars before use; the
                            ' output path gets the same treatment below.
                            If inDsName.Contains("%") Then
                                inDsName = ET_DecodeVars(inDsName)
                            End If
                        End If

                    ElseIf index = 1 Then ' check output workspace

                        Dim pTmpParam As String
                        Dim tmpName As String

                        pTmpParam = pGPValue.GetAsText
                        If pTmpParam.Contains("%") Then pTmpParam = ET_DecodeVars(pTmpParam)

                        ' The returned string selects the field conversion: "Shapefile" uses
                        ' ET_ConvertToDbfFields2, "PGDB" or "FGDB" uses ET_ConvertToPGDBFields2,
                        ' and any other non-empty value is rejected as unsupported; an empty
                        ' result skips the schema step entirely.
                        tmpName = ET_DatasourceTypeDetail(pTmpParam)

                        If tmpName <> String.Empty Then

                            ' input has to be a dataset as it has the decisions on what is allowed

                            Dim pInputParam As IGPParameter
                            Dim pInputGPValue As IGPValue
                            pInputParam = paramvalues.Element(0)
                            pInputGPValue = pGPUtilities.UnpackGPValue(pInputParam)

                            Dim pDatasetToCopy As IDETable
                            ' If the input can't be decoded as a table, validation stops and
                            ' returns the messages gathered so far, leaving the output schema
                            ' unset.
                            pDatasetToCopy = pGPUtilities.DecodeDETable(pInputGPValue)
                            If pDatasetToCopy Is Nothing Then

                                GoTo ValidateCleanup


                            End If


                            Dim pDEFeatureClass As IDEFeatureClass
                            pDEFeatureClass = pDatasetToCopy

                            Dim pGPFields As IFieldsEdit
                            pGPFields = pDatasetToCopy.Fields

                            Dim pGPNewFields As IFieldsEdit
                            ' The fields are cloned so the conversion below works on a copy and
                            ' leaves the input's own field set untouched.
                            pGPNewFields = (CType(pGPFields, IClone)).Clone

                            Dim pTempFields As IFields = Nothing
                            If tmpName = "Shapefile" Then

                                pTempFields = ET_ConvertToDbfFields2((pGPNewFields), Nothing)

                            ElseIf tmpName = "PGDB" Or tmpName = "FGDB" Then

                                Dim fcExists As Boolean = True
                                ' Example: if the check returns True and sets fcExists to False,
                                ' the output parameter gets an error and the schema is not set; if
                                ' the check returns False, fcExists is ignored and conversion
                                ' proceeds.
                                If ET_DoesPGDBFeatureClassExist(pTmpParam, fcExists) Then
                                    If fcExists = False Then ' if it does not exist and cannot be created d it is readonly
                                        pMessages.ReplaceError(index, 2, pParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                        Return pMessages
                                    End If
                                End If
                                pTempFields = ET_ConvertToPGDBFields2((pGPNewFields))

                            Else

                                pMessages.ReplaceError(index, 2, pParam.DisplayName + " Unsupported output workspace")
                                Return pMessages

                            End If
                            ' When the conversion returns Nothing, the unconverted clone of the
                            ' input fields is used for the output.
                            If Not pTempFields Is Nothing Then
                                pGPNewFields = pTempFields
                            End If


                            ' The output value is cloned before editing so the parameter's current
                            ' value object is not changed in place; only the shape type and fields
                            ' are set on the copy.
                            Dim flayerClone As IClone = pGPValue
                            Dim pOutGPValue As IGPValue = flayerClone.Clone

                            Dim pOutDEFeatureClass As IDEFeatureClass
                            pOutDEFeatureClass = pOutGPValue
                            pOutDEFeatureClass.ShapeType = pDEFeatureClass.ShapeType

                            Dim pOutDETable As IDETable
                            pOutDETable = pOutDEFeatureClass
                            pOutDETable.Fields = pGPNewFields

                            pOutGPValue = pOutDETable

                            ' Packing writes the new schema back into paramvalues, which is how
                            ' the framework sees the output's geometry type and fields.
                            pGPUtilities.PackGPValue(pOutGPValue, pOutParam)
                        End If
                    ElseIf index = 2 Then

                    End If
                End If
            Next
ValidateCleanup:
            Return pMessages

        Catch ex As Exception
            ' Any exception during validation becomes a single error message instead of
            ' propagating to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try


    End Function

    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing

        Try
            ' From here pArray holds runtime values rather than definitions, so a later Validate
            ' on this instance uses them instead of calling ParameterInfo.
            pArray = paramvalues

            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values bound to model variables arrive wrapped, so each parameter is unpacked before
            ' its dataset or text is read; the same check repeats for the output and the
            ' expression.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer fills pFeatureClass by reference, and that feature class's path
            ' becomes the first command argument.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

            Dim outName As String

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            outName = pGPValue.GetAsText

            Dim pGPSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' With overwrite on, the existing output is deleted and a warning logged before
            ' running; with it off, execution stops with an error and nothing is run.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(outName + " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outName + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sqlExpression As String
            ' Whatever text the expression holds is still sent as the third quoted argument, so
            ' the argument positions stay fixed.
            sqlExpression = pGPValue.GetAsText

            ' call ET Function
            Dim ss0 As String = "Check log file for details."
            Dim [function] As String = "SelectAndExport"
            ' Each argument is wrapped in double quotes so that paths and expressions
            ' containing spaces stay single arguments; double quotes inside the expression are
            ' escaped as \". For example: SelectAndExport
            ' "C:\data\roads.shp" "C:\out\major.shp" "TYPE = 1".
            Dim ss1 As String = """" + ET_GetDatasetPath(pFeatureClass) + """"
            Dim ss2 As String = """" + outName + """"
            ' Example: the expression NAME = "Main" becomes "NAME = \"Main\"". Only the expression
            ' is escaped this way; the input path and output name are wrapped in quotes unchanged.
            Dim ss3 As String = """" + sqlExpression.Replace("""", "\""") + """"
            Dim cmd As String = [function] + " " + ss1 + " " + ss2 + " " + ss3
            ' Only a Boolean comes back, so no failure detail is available here; that is why the
            ' error text points to the log file.
            Dim success As Boolean = LORBEVAN_RunFunction(cmd)

            If Not success Then
                message.AddError(2, "Error occured in " + [function] + ss0)
                Return
            End If

        Catch ex As Exception
            ' Exceptions from decoding, deleting or running the command are reported as one error
            ' rather than thrown to the framework.
            message.AddError(2, "Select And Export error: " & Err.Description)
        End Try
    End Sub

End Class
