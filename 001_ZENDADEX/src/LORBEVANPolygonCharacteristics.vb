' Defines a geoprocessing tool for polygon feature layers that declares five positional
' parameters, predicts the output schema while the user edits them, and at run time hands the work
' to a command-string runner. ParameterInfo builds the parameter list. Validate and Execute both
' read that list by position: 0 is the input layer, 1 the output feature class, 2 and 3 the
' Boolean flags, and 4 the precision, so reordering it breaks both. Validate clones the input's
' fields, converts them for the output workspace type, appends the ET_ result fields and packs
' that schema into the output parameter. Execute reads the same values, handles an existing output
' according to the overwrite setting, and builds one space-separated command for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports System.Array

Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' The geoprocessing framework calls this class through IGPFunction and IGPToolBackground. Its two
''' private fields carry state between those calls, so the order in which the framework invokes
''' Validate and Execute affects what they hold.
''' </summary>
Public Class LORBEVANPolygonCharacteristics
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the parameter value being examined. Validate and Execute both overwrite
    ''' it on each step, so it never keeps a meaningful value between calls.
    ''' </summary>
    Private pGPValue As IGPValue

    ''' <summary>
    ''' Validate fills this lazily from ParameterInfo when it is Nothing. Execute replaces it with
    ''' the runtime paramvalues, so a later Validate on the same instance iterates that array
    ''' instead of a fresh definition.
    ''' </summary>
    Private pArray As IArray   ' array of gp function  parameters
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities

    Public Sub New()
        ' One GPUtilities instance serves every unpack, pack, exists, delete and decode call in
        ' this class, so it is created once here.
        pGPUtilities = New GPUtilities
    End Sub

    Property CanRunInBackground() As Boolean Implements Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Background execution is decided entirely by ET_AllowBackground each time the
            ' property is read. The setter below discards any value assigned by the host.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Polygon Characteristics"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from the shared LORBEVANUtils.CreateFunctionNames
            ' factory, selected by the index passed here.
            Return CType(LORBEVANUtils.CreateFunctionNames(89), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1103
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is expected in the same directory as the running application's
            ' assembly, so moving the .chm elsewhere breaks context help for this tool.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANPolygonCharacteristics.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANPolygonCharacteristics"
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog class is supplied for this tool.
            Return Nothing
        End Get
    End Property


    Private Function IGPFunction2_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Private Function IGPFunction2_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally, with no license check performed.
        Return True
    End Function

    Private ReadOnly Property IGPFunction2_ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array and new parameter objects are built on every read, so callers never
            ' share parameter instances. Any exception during construction makes the property
            ' return Nothing instead of throwing.
            Try
                ' ***** Define "in out, parameters here ****************%
                '
                Dim array As IArray = New ArrayClass()
                ' This one variable is reassigned to a fresh GPParameterClass before each
                ' parameter, so every entry added to the array is a distinct object.
                Dim parameter As IGPParameterEdit = New GPParameterClass()

                'Input
                Dim featureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass()
                ' Restricting the domain to the polygon geometry type limits the input picker to
                ' polygon layers.
                featureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                parameter.DataType = New GPFeatureLayerType()
                parameter.Domain = CType(featureClassDomain, IGPDomain)
                ' The input is typed as a feature layer, which is why Execute decodes it with
                ' DecodeFeatureLayer rather than reading a path directly.
                parameter.Value = CType(New GPFeatureLayer(), IGPValue)
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                array.Add(parameter)


                'Output
                parameter = New GPParameterClass
                ' A DEFeatureClass value is what Validate later clones and fills with fields and
                ' shape type to describe the output schema.
                parameter.DataType = New DEFeatureClassType()
                parameter.Value = CType(New DEFeatureClass(), IGPValue)
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                array.Add(parameter)


                'Output - Calculate polygon metrics
                parameter = New GPParameterClass
                ' This and the next parameter are optional Boolean inputs. Execute reads them as
                ' positions 2 and 3 and writes their True/False text into the command string.
                parameter.DataType = New GPBooleanType
                parameter.Value = CType(New GPBoolean, IGPValue)
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Calculate polygon depth"
                parameter.Enabled = True
                parameter.Name = "polygon_depth"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                array.Add(parameter)

                parameter = New GPParameterClass
                parameter.DataType = New GPBooleanType
                parameter.Value = CType(New GPBoolean, IGPValue)
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Calculate fractal dimention"
                parameter.Enabled = True
                parameter.Name = "fractal_dimention"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                array.Add(parameter)

                parameter = New GPParameterClass
                parameter.DataType = New GPLongType
                parameter.Value = CType(New GPLong, IGPValue)
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Precision (0..8) - places after the decimal point"
                parameter.Enabled = True
                parameter.Name = "precision"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' The precision domain accepts whole numbers from 0 to 8 with both ends inclusive,
                ' for example 0 and 8 pass but 9 is rejected during validation. An empty value is
                ' handled separately in Execute, which substitutes 2.
                Dim dmnPrecision As IGPNumericDomain = New GPNumericDomain
                dmnPrecision.AllowEmpty = False
                dmnPrecision.LowLimit = 0
                dmnPrecision.LowLimitInclusive = True
                dmnPrecision.SetHighLimit(True, 8)
                parameter.Domain = CType(dmnPrecision, IGPDomain)
                array.Add(parameter)


                'Return
                Return array
            Catch
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Validate is called on every edit in the dialog. Beyond the standard checks, its main job is
    ''' to compute the output field list so the output parameter carries a schema before Execute
    ''' runs.
    ''' </summary>
    Private Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
        'Function Purpose: Perform validation checks on the values that uses provided.
        ' NOTE that this function gets called every time the user changes a value in the dialog
        '  so validation should be limited to just checking values, without external
        '  references (e.g. cannot check file existance because the value could change in the middle of editing
        '  the path to be correct (e.g. as a user is typing a file path in the dialog).
        'Return: IGPMessages
        '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""

        Dim inputFC As IFeatureClass = Nothing
        Dim i As Integer
        Dim inputDS As String
        Dim outputData As String
        Dim outputType As String
        Dim outputFieldLength As Long
        Dim gpMessage As IGPMessage
        Dim pFieldClone As IClone
        Dim pInputTable As IDETable
        Dim pField As IFieldEdit
        Dim pFields As IFieldsEdit
        Dim pOutputFields As IFieldsEdit

        Dim pFields2 As IFields
        Dim outTable As IGPValue
        Dim outFeatureClass As IDEFeatureClass
        Dim _outFeatureClass As IDEFeatureClass

        Dim pOutputFieldsDic As Dictionary(Of String, String)

        Dim pGPMessage_ As IGPMessages
        ' The message object is created up front so the Catch block can append an error even if
        ' InternalValidate never runs.
        pGPMessage_ = New GPMessages

        Try

            ' The parameter definition is fetched lazily and cached in pArray, which decides how
            ' many parameters the loop walks.
            If pArray Is Nothing Then pArray = IGPFunction2_ParameterInfo
            ' InternalValidate returns one message per parameter, in parameter order. That
            ' ordering is why GetMessage(i) and ReplaceError(i, ...) below address the message of
            ' parameter i.
            pGPMessage_ = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' Every Exit For below ends the loop early, so parameters after the failing one get no
            ' custom checks. The messages collected so far are still returned.
            For i = 0 To pArray.Count - 1 'parameter
                'Getting the GP Parameters
                Dim pOutputParam As IGPParameter
                Dim pInputParam As IGPParameter
                pOutputParam = pArray.Element(i)
                pInputParam = paramvalues.Element(i)

                'Getting the value
                pGPValue = pGPUtilities.UnpackGPValue(pInputParam)

                ' This per-parameter message is fetched for each index, but only ReplaceError on
                ' pGPMessage_ changes what the caller sees.
                gpMessage = pGPMessage_.GetMessage(i)

                If Not pGPValue.IsEmpty Then

                    If i = 0 Then

                        ' The input's text is only read when the dataset exists. Text containing %
                        ' is passed through ET_DecodeVars before use.
                        If pGPUtilities.Exists(pGPValue) = True Then

                            'decode vars
                            inputDS = pGPValue.GetAsText
                            If inputDS.Contains("%") Then
                                inputDS = ET_DecodeVars(inputDS)
                            End If

                        End If

                    ElseIf i = 1 Then
                        'is the output data OK?

                        outputData = pGPValue.GetAsText
                        'decode vars
                        If outputData.Contains("%") Then
                            outputData = ET_DecodeVars(outputData)
                        End If

                        ' ET_DatasourceTypeDetail classifies the output path. An empty result
                        ' skips the schema work entirely, leaving the output parameter untouched
                        ' for that edit.
                        outputType = ET_DatasourceTypeDetail(outputData)
                        If outputType <> vbNullString Then
                            'Fields
                            Dim arg1 As IGPParameter = paramvalues.Element(0)
                            Dim arg2 As IGPValue = pGPUtilities.UnpackGPValue(arg1)
                            ' The schema is taken from the input parameter's value. If it cannot
                            ' be decoded as a table, the loop stops without packing any output
                            ' schema.
                            pInputTable = pGPUtilities.DecodeDETable(arg2)

                            If pInputTable Is Nothing Then
                                Exit For
                            End If

                            outFeatureClass = CType(pInputTable, IDEFeatureClass)

                            pFields = CType(pInputTable.Fields, IFieldsEdit)
                            pFieldClone = CType(pFields, IClone)
                            ' Cloning lets the fields below be added to a copy, so the input's own
                            ' field collection is never altered.
                            pOutputFields = CType(pFieldClone.Clone, IFieldsEdit) 'This will store only those fields present in the Input table we need

                            pFields2 = Nothing

                            If outputType = "Shapefile" Then
                                pOutputFieldsDic = Nothing
                                ' For shapefile output the cloned fields are converted by
                                ' ET_ConvertToDbfFields2. The dictionary argument starts as
                                ' Nothing here.
                                pFields2 = ET_ConvertToDbfFields2(pOutputFields, pOutputFieldsDic)

                            ElseIf outputType = "PGDB" Or outputType = "FGDB" Then
                                Dim blExist As Boolean
                                blExist = True
                                ' The name is rejected only when this check returns True and also
                                ' sets the ByRef flag to False. A False return from the check
                                ' itself lets validation continue.
                                If ET_DoesPGDBFeatureClassExist(outputData, blExist) = True Then
                                    If blExist = False Then
                                        pGPMessage_.ReplaceError(i, 2, pOutputParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If

                                pFields2 = ET_ConvertToPGDBFields2(pOutputFields)
                            Else
                                ' Any output type other than Shapefile, PGDB or FGDB is reported
                                ' as an error on the output parameter, and validation stops.
                                pGPMessage_.ReplaceError(i, 2, pOutputParam.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If


                            ' If a conversion produced a field set, it replaces the plain clone.
                            ' Otherwise the unconverted clone is used for the additions below.
                            If Not pFields2 Is Nothing Then
                                pOutputFields = CType(pFields2, IFieldsEdit)
                            End If


                            ' Each FindField check looks at the input's fields, not the output
                            ' copy, and a field is added only when FindField returns -1. For
                            ' example, if the input already has ET_Length at index 3, no second
                            ' ET_Length is added. Nine fields are handled this way regardless of
                            ' the Boolean flags: ET_Length, ET_Width, ET_Thick, ET_Circ and
                            ' ET_Fract as double, and ET_Parts, ET_Holes, ET_HasArcs and ET_Vert
                            ' as integer.
                            outputFieldLength = pFields.FindField("ET_Length")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Length"
                                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Width")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Width"
                                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Thick")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Thick"
                                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Circ")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Circ"
                                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Parts")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Parts"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Holes")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Holes"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_HasArcs")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_HasArcs"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Vert")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Vert"
                                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                                pOutputFields.AddField(pField)
                            End If

                            outputFieldLength = pFields.FindField("ET_Fract")
                            If outputFieldLength = -1 Then
                                pField = New Field
                                pField.Name = "ET_Fract"
                                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                                pOutputFields.AddField(pField)
                            End If

                            Dim outTable_C As IClone
                            ' The output parameter's own value is cloned, so the schema is built
                            ' on a copy before being packed back into the parameter.
                            outTable_C = CType(pGPValue, IClone)
                            outTable = CType(outTable_C.Clone, IGPValue)
                            _outFeatureClass = CType(outTable, IDEFeatureClass)
                            ' The output inherits the input's shape type, so with the polygon-only
                            ' input domain the output is described as a polygon feature class.
                            _outFeatureClass.ShapeType = outFeatureClass.ShapeType
                            pInputTable = CType(_outFeatureClass, IDETable)
                            ' The field list assembled above becomes the output's schema,
                            ' replacing whatever fields the cloned value held.
                            pInputTable.Fields = CType(pOutputFields, IFields)
                            outTable = CType(pInputTable, IGPValue)

                            'pack the output schema back into the parameter
                            pGPUtilities.PackGPValue(outTable, pInputParam)
                        End If

                    ElseIf i = 2 Then

                    End If

                End If

            Next

            IGPFunction2_Validate = pGPMessage_

        Catch ex As Exception
            ' Any exception becomes a single error message that includes Err.Description, and the
            ' messages gathered so far are still returned.
            pGPMessage_.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction2_Validate = pGPMessage_
        End Try
    End Function

    ''' <summary>
    ''' Reads parameters by index, checks whether the output exists, then hands one command string
    ''' to LORBEVAN_RunFunction. A False result from it becomes an error.
    ''' </summary>
    Private Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
        'Function Purpose:  main routine that get called everytime an
        '                   instance of a gp tool is executed. It runs
        '                   the main function of gp tools.
        '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""

        Dim inputFC As IFeatureClass = Nothing
        ' Parameters are read by the same positions that ParameterInfo defines, from 0 for the
        ' input through 4 for the precision.
        Dim gpParameter As IGPParameter
        Dim outputPath As String
        Dim pQueryFilter As IQueryFilter


        Dim gpBoolean As IGPBoolean
        Dim calcOuterFrame As Boolean
        Dim calcHoles As Boolean
        Dim frameDepth As Integer

        Dim msg1 As String


        Try

            ' holds array of parameters
            pArray = paramvalues
            ' get the parameters from the array
            gpParameter = pArray.Element(0)
            ' Unlike Validate, the value is read straight from the parameter and unpacked only
            ' when it is a geoprocessing variable, so model variables resolve to their current
            ' value.
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' get inputFC Element of parameter array
            pQueryFilter = Nothing
            ' DecodeFeatureLayer fills inputFC and pQueryFilter through their ByRef arguments.
            ' inputFC is later turned into a path for the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFC, pQueryFilter)

            'get the output Path
            gpParameter = pArray.Element(1)
            pGPValue = gpParameter.Value

            ' see if it is a geoprocessing variable
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            'Get the value valid for any type of value
            outputPath = pGPValue.GetAsText
            Dim pGPEnvironmentManager As IGeoProcessorSettings
            ' The environment manager is cast to read the host's OverwriteOutput setting.
            pGPEnvironmentManager = CType(envMgr, IGeoProcessorSettings)

            'output exists?
            If pGPUtilities.Exists(pGPValue) = True Then
                If pGPEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(outputPath & " exists. It will be overwritten")

                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outputPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' -----------------------------------
            gpParameter = pArray.Element(2)
            ' Position 2 is the polygon_depth flag. Its value goes into calcOuterFrame and becomes
            ' the first True/False token of the command.
            pGPValue = gpParameter.Value

            ' see if it is a geoprocessing variable
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' The value is assigned to IGPBoolean through an implicit cast. A value that is not a
            ' GPBoolean raises an exception, which the Catch at the end reports.
            gpBoolean = pGPValue
            'CalcOuterFrame 
            calcOuterFrame = gpBoolean.Value


            ' Position 3 is the fractal_dimention flag, stored in calcHoles and emitted as the
            ' second True/False token.
            gpParameter = pArray.Element(3)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            gpBoolean = pGPValue
            'calcHoles
            calcHoles = gpBoolean.Value

            '---------------------------------------------

            gpParameter = pArray.Element(4)
            pGPValue = gpParameter.Value

            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty precision defaults to 2. Otherwise the text is converted to an Integer, so
            ' "5" gives 5, while non-numeric text throws and is reported by the Catch block.
            If Len(pGPValue.GetAsText) = 0 Then
                frameDepth = 2
            Else
                frameDepth = CType(pGPValue.GetAsText, Integer)
            End If

            ' This suffix is appended to the error when the runner reports failure.
            msg1 = "Check log file for details."

            Dim strCmd As String
            Dim Cmd_Name As String
            Dim Input_FC As String
            Dim Output_FC As String
            Dim blRunFunct As Boolean

            Cmd_Name = "PolygonCharacteristics"
            ' Both paths are wrapped in double quotes so a path containing spaces stays one token
            ' in the command string.
            Input_FC = """" & ET_GetDatasetPath(inputFC) & """"
            Output_FC = """" & outputPath & """"

            ' The command has six space-separated tokens in a fixed order. For example, with both
            ' flags set, an empty precision and paths in and out, the string is
            ' PolygonCharacteristics "in" "out" True True 2, because VB renders Booleans as True
            ' or False when concatenated.
            strCmd = Cmd_Name & " " & Input_FC & " " & Output_FC & " " & calcOuterFrame & " " & calcHoles & " " & frameDepth

            ' The runner receives only this single string, so its token order must match what
            ' LORBEVAN_RunFunction expects to parse.
            blRunFunct = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCmd)

            ' A False result from the runner is turned into an error message. A True result adds
            ' no message.
            If blRunFunct = False Then
                message.AddError(2, "Error occured in " & Cmd_Name & msg1)
            End If

        Catch ex As Exception
            ' Any exception in reading parameters, deleting the output or running the command
            ' becomes one error message with Err.Description.
            message.AddError(2, "Polygon Characteristics error: " & Err.Description)
        End Try

    End Sub


End Class
