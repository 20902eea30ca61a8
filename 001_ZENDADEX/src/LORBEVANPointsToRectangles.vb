' Defines a geoprocessing tool that turns point features into rectangle polygons. It describes its
' parameters, validates them, then hands the work to an external runner as one command string.
' ParameterInfo builds nine parameters in a fixed order: input points, output feature class,
' location, then a value and field pair each for width, height and angle. Validate and Execute
' both read these by position, so all three places must keep the same order. Validate reshapes the
' output schema into a polygon class carrying the input's converted fields plus an ET_ID integer
' field. Execute unpacks each runtime value, joins them into a space-separated command for
' LORBEVAN_RunFunction, and reports failures through the messages object instead of throwing.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports VB = Microsoft.VisualBasic

''' <summary>
''' This implements IGPFunction for ET GeoWizards
''' </summary>
''' <remarks></remarks>
Public Class LORBEVANPointsToRectangles : Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, IGPToolBackground
    ''' <summary>
    ''' Scratch slot reused by Validate and Execute for each unpacked parameter in turn, so its
    ''' content only means something inside one pass of those methods.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list: filled lazily from ParameterInfo by Validate, then replaced by the runtime
    ''' values when Execute runs, so a later Validate indexes into those values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Shared helper used for unpacking, packing, existence checks, deletion and decoding of
    ''' geoprocessing values throughout the class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get

            ' Background support is decided by ET_AllowBackground on every read; the setter
            ' discards the assigned value, so it cannot be switched from outside.
            Return ET_AllowBackground()

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Name of the tool as shown in the ArcToolbox
    ''' </summary>
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Points To Rectangles"
        End Get
    End Property

    ''' <summary>
    ''' Needed for the XML Metadata staff
    ''' http://resources.esri.com/help/9.3/ArcGISengine/dotnet/2f0e59b8-5bb3-42ed-9ec3-a7b82d8c4cee.htm
    ''' </summary>
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Delegates to LORBEVANUtils.CreateFunctionNames with the fixed argument 103; changing
            ' that argument changes which name object the tool reports.
            Return LORBEVANUtils.CreateFunctionNames(103)
        End Get
    End Property

    ''' <summary>
    ''' Help ractively includes the full and short version of messages
    ''' http://edndoc.esri.com/arcobjects/9.2/NET/d3bde3a2-8b8e-4e51-8349-1edba7529f93.htm
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Fixed topic number inside the help file returned by HelpFile.
            Return 1099
        End Get
    End Property

    ''' <summary>
    ''' Provides infos about the algorithm
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the running application's directory, so it has to be
            ' deployed beside the program.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    ''' <summary>
    ''' XML Metadata file for additional tool infos
    ''' </summary>
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' A bare file name with no folder; it must match the metadata file shipped with the
            ' tool.
            Return "LORBEVANPointsToRectangles.xml"
        End Get
    End Property

    ''' <summary>
    ''' Name of the tool
    ''' </summary>
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Internal identifier of the tool, kept separate from the DisplayName that users see.
            Return "LORBEVANPointsToRectangles"
        End Get
    End Property

    ''' <summary>
    ''' http://edndoc.esri.com/arcobjects/9.2/NET/fd61f8b6-bbea-40df-9f45-142a899450b1.htm
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the framework builds its standard dialog from
            ' ParameterInfo.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Renderer object just needed for Model Builder
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing leaves rendering of every parameter to the default behaviour.
        Return Nothing
    End Function

    ''' <summary>
    ''' http://edndoc.esri.com/arcobjects/9.2/NET/3a82b92a-6f85-4f4c-8a57-bacddd93d6fe.htm
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No licence check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ''' <summary>
    ''' Parameter Infos
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Builds a fresh array on every read, with nine parameters at positions 0 to 8 that
            ' Validate and Execute rely on; any failure while building returns Nothing instead of
            ' raising.
            Dim [paramArray] As IArray
            Dim featureClassDomain As IGPFeatureClassDomain
            Dim param As IGPParameterEdit
            Dim uid1 As UID = New UIDClass
            Try

                ' This UID is assigned as ControlCLSID to all three field parameters below, so
                ' they share one control.
                uid1.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                [paramArray] = New ArrayClass


                'dataset
                param = New GPParameter
                featureClassDomain = New GPFeatureClassDomain
                ' Only point feature layers are accepted as input.
                featureClassDomain.AddType(esriGeometryType.esriGeometryPoint)
                param.DataType = New GPFeatureLayerType
                param.Domain = featureClassDomain
                param.Value = New GPFeatureLayer
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Input Dataset"
                param.Name = "input_dataset"
                param.Enabled = True
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(param)


                '
                'out_feature_class
                '
                param = New GPParameter
                ' Declared as a feature class data element; Validate later rewrites its shape type
                ' and fields to describe the polygon result.
                param.DataType = New DEFeatureClassType
                param.Value = New DEFeatureClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.DisplayName = "Output Feature Class"
                param.Enabled = True
                param.Name = "out_feature_class"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                [paramArray].Add(param)

                param = New GPParameter
                param.DataType = New GPStringType
                param.Value = New GPString
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Location"
                param.Enabled = True
                param.Name = "location"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                'Codedvaluedomain
                Dim codedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                ' Execute passes the chosen code into the command string exactly as written here,
                ' so these spellings are what the runner receives.
                codedValueDomain.AddStringCode("LowerLeft", "LowerLeft")
                codedValueDomain.AddStringCode("UpperLeft", "UpperLeft")
                codedValueDomain.AddStringCode("UpperRight", "UpperRight")
                codedValueDomain.AddStringCode("LowerRight", "LowerRight")
                codedValueDomain.AddStringCode("Center", "Center")
                param.Domain = codedValueDomain
                [paramArray].Add(param)

                '
                'Width
                '
                param = New GPParameter
                ' Optional fixed width; when it is left empty, Execute sends 0 in its place.
                param.DataType = New GPDoubleType
                param.Value = New GPDouble
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Width"
                param.Enabled = True
                param.Name = "Width"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                '
                'Width field
                '
                param = New GPParameter
                param.DataType = New FieldType

                ' Only numeric field types are offered: double, integer, single and small integer.
                ' The same variable is reused for the height and angle domains, each time with a
                ' new instance.
                Dim fieldDomainHeight As IGPFieldDomain = New GPFieldDomainClass
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSmallInteger)

                param.Domain = fieldDomainHeight

                param.Value = New Field
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Width field"
                param.Enabled = True
                ' The dependency on input_dataset makes the field list come from the fields of the
                ' selected input layer.
                param.AddDependency("input_dataset")
                param.Name = "width_field"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                param.ControlCLSID = uid1
                [paramArray].Add(param)

                '
                'Height
                '
                param = New GPParameter
                ' Optional fixed height; Execute substitutes 0 when it is empty.
                param.DataType = New GPDoubleType
                param.Value = New GPDouble
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Height"
                param.Enabled = True
                param.Name = "Height"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                '
                'Height field
                '
                param = New GPParameter
                param.DataType = New FieldType
                fieldDomainHeight = New GPFieldDomainClass
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSmallInteger)

                param.Domain = fieldDomainHeight

                param.Value = New Field
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Height field"
                param.Enabled = True
                param.AddDependency("input_dataset")
                param.Name = "height_field"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                param.ControlCLSID = uid1
                [paramArray].Add(param)

                '
                'Angle
                '
                param = New GPParameter
                ' Optional fixed angle; Execute substitutes 0 when it is empty.
                param.DataType = New GPDoubleType
                param.Value = New GPDouble
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Angle"
                param.Enabled = True
                param.Name = "Angle"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(param)

                '
                'Angle field
                '
                param = New GPParameter
                param.DataType = New FieldType
                fieldDomainHeight = New GPFieldDomainClass
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeDouble)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeInteger)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSingle)
                fieldDomainHeight.AddType(esriFieldType.esriFieldTypeSmallInteger)

                param.Domain = fieldDomainHeight

                param.Value = New Field
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.DisplayName = "Angle field"
                param.Enabled = True
                param.AddDependency("input_dataset")
                param.Name = "angle_field"
                param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                param.ControlCLSID = uid1
                [paramArray].Add(param)

                Return [paramArray]

            Catch

                ' Nothing signals that the list could not be built; Validate then fails on
                ' pArray.Count, and its own Catch reports the failure.
                Return Nothing

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Updates Parameters
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        ' Message list; it is replaced by the InternalValidate result, so message i lines up with
        ' parameter i.
        Dim msgs As IGPMessages = New GPMessages
        Dim pParam As IGPParameter
        Dim actualParam As IGPParameter


        'http://edndoc.esri.com/arcobjects/9.2/NET/cd6a611c-2b35-45de-b24a-98326610b981.htm
        Dim descriptionString As String = String.Empty
        Try

            ' The definitions are built once and cached here; after Execute has run, pArray holds
            ' the last runtime values instead.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' The framework's standard checks run first, and the loop below only adjusts or
            ' replaces their messages.
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Select individual parameters to properly update and validate based on the choice of the user.
            'http://edndoc.esri.com/arcobjects/9.2/NET/2ae2a032-2db1-416b-94e0-68fe26465bbf.htm
            Dim msg As IGPMessage
            Dim i As Integer
            ' Walks the definitions and the user values in parallel by index, skipping empty
            ' values; only positions 0 and 1 carry logic.
            For i = 0 To pArray.Count - 1

                pParam = pArray.Element(i)
                actualParam = paramvalues.Element(i)
                ' Unpacking resolves variables, so IsEmpty and GetAsText see the actual value.
                pGPValue = pGPUtilities.UnpackGPValue(actualParam)
                msg = msgs.GetMessage(i)

                If Not pGPValue.IsEmpty Then

                    Select Case i

                        Case 0

                            'Check if exists
                            If pGPUtilities.Exists(pGPValue) Then

                                'feature class
                                Dim fc As String = pGPValue.GetAsText
                                ' Paths containing a percent sign are passed through
                                ' ET_DecodeVars.
                                If fc.Contains("%") Then
                                    fc = ET_DecodeVars(fc)
                                End If

                            End If

                        ' Output parameter: its schema is rebuilt from the input's fields on each
                        ' validation pass where the output workspace can be classified.
                        Case 1

                            'Out feature class
                            Dim outFeatureClass As String = pGPValue.GetAsText

                            'Decode variable
                            If outFeatureClass.Contains("%") Then
                                ' Decoding first lets ET_DatasourceTypeDetail classify the real
                                ' path rather than the variable text.
                                outFeatureClass = ET_DecodeVars(outFeatureClass)
                            End If

                            'Get output workspace of out_feature_dataset
                            Dim outWS As String = ET_DatasourceTypeDetail(outFeatureClass)

                            ' An empty workspace type means the output path could not be
                            ' classified, and the output schema is left as it was.
                            If outWS <> String.Empty Then

                                'Delete or add shp/dbf extention if necessary 
                                Dim pGPParam As IGPParameter = paramvalues.Element(0)
                                Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                                ' The input layer's schema is the template; if it cannot be
                                ' decoded as a table, the loop ends and no further parameters are
                                ' examined.
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPVal)
                                If pDETable Is Nothing Then Exit For
                                Dim pDEFC As IDEFeatureClass = pDETable
                                Dim pEditFields As IFieldsEdit = pDETable.Fields
                                Dim pCloneEditFields As IClone = pEditFields
                                ' The fields are cloned so that the conversion and the added ET_ID
                                ' field never alter the input's own schema.
                                Dim pTestFields As IFieldsEdit = pCloneEditFields.Clone
                                Dim pFields As IFields = Nothing

                                ' Fields are converted to suit the target: ET_ConvertToDbfFields2
                                ' for "Shapefile", ET_ConvertToPGDBFields2 for "PGDB" or "FGDB".
                                ' Any other type becomes an error on this parameter.
                                If outWS = "Shapefile" Then
                                    Dim conFields As IFields = pTestFields
                                    pFields = ET_ConvertToDbfFields2(conFields, Nothing)
                                ElseIf outWS = "PGDB" Or outWS = "FGDB" Then
                                    'Check if feature class exist and name valid
                                    Dim fcNameOK As Boolean = True
                                    ' fcNameOK is filled in by the existence check; an existing
                                    ' class whose name is flagged as unusable becomes an error.
                                    If ET_DoesPGDBFeatureClassExist(outFeatureClass, fcNameOK) Then
                                        If fcNameOK = False Then
                                            ' ReplaceError swaps the framework's message at index
                                            ' i, the output parameter, for this error with code 2,
                                            ' and the loop stops.
                                            msgs.ReplaceError(i, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If

                                    Dim conFields As IFields = pTestFields

                                    pFields = ET_ConvertToPGDBFields2(conFields)
                                Else
                                    msgs.ReplaceError(i, 2, pParam.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If

                                'Add shape field and FClass name
                                If Not pFields Is Nothing Then
                                    ' When the conversion returns Nothing, the cloned fields are
                                    ' kept unconverted.
                                    pTestFields = pFields
                                End If

                                'Add ET_ID field
                                Dim idx As Long = pTestFields.FindField("ET_ID")
                                If idx = -1 Then
                                    Dim pFieldCheck As IFieldEdit = New Field
                                    pFieldCheck.Name = "ET_ID"
                                    pFieldCheck.Type = esriFieldType.esriFieldTypeInteger
                                    pTestFields.AddField(pFieldCheck)
                                End If

                                ' The output value is cloned, marked as polygon, given the
                                ' prepared fields, and packed back into the user's parameter, so
                                ' the output parameter shows the polygon schema before the tool
                                ' runs.
                                Dim pCloneVal As IClone = pGPValue
                                Dim Val As IGPValue = pCloneVal.Clone
                                pDEFC = Val
                                pDEFC.ShapeType = esriGeometryType.esriGeometryPolygon
                                pDETable = pDEFC
                                pDETable.Fields = pTestFields
                                Val = pDETable
                                pGPUtilities.PackGPValue(Val, actualParam)

                            End If


                        ' Positions 2 to 8 get no extra checks; their validation comes only from
                        ' InternalValidate and the domains set in ParameterInfo.
                        Case 2
                            'Location


                        Case 3
                            'Width


                        Case 4
                            'Width field


                        Case 5
                            'Height


                        Case 6
                            'Height field


                        Case 7
                            'Angle


                        Case 8
                            'Angle field


                    End Select

                End If

            Next

        Catch

            ' Any exception becomes an error message built from Err.Description instead of
            ' propagating to the caller.
            msgs.AddError(2, "EH " & Err.Description & " Validate")

        End Try

        Return msgs

    End Function

    ''' <summary>
    ''' Where all the code executes
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        ' Input feature class, filled in by DecodeFeatureLayer through a ByRef argument.
        Dim pFClass As IFeatureClass = Nothing

        Try

            ' Runtime values replace the cached definitions; from here on, each Element(i) read
            ' follows the ParameterInfo order.
            pArray = paramvalues

            'Get values and decode values from UI
            Dim pTmpGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pTmpGPParam.Value
            ' A value may arrive wrapped in a variable, for example from a model; unpacking
            ' reaches the underlying value before it is read.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer returns the layer's feature class and query filter through its
            ' ByRef arguments.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQueryFilter)
            pTmpGPParam = pArray.Element(1)
            pGPValue = pTmpGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim strOutfeatureClass As String = pGPValue.GetAsText

            ' The environment manager is cast to the settings interface to reach the overwrite
            ' option.
            Dim gpSettings As IGeoProcessorSettings = envMgr
            ' An existing output is deleted only when overwriting is enabled; otherwise the tool
            ' adds an error and returns before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If gpSettings.OverwriteOutput = True Then
                    message.AddWarning(strOutfeatureClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, strOutfeatureClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pTmpGPParam = pArray.Element(2)
            pGPValue = pTmpGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The location code is taken as text and goes into the command unquoted.
            Dim strLocation As String = pGPValue.GetAsText

            pTmpGPParam = pArray.Element(3)
            pGPValue = pTmpGPParam.Value
            Dim dblWidth As Double
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty or missing width becomes 0; otherwise CDbl parses the text, and text that
            ' is not a number raises an exception that the Catch below reports.
            If pGPValue IsNot Nothing AndAlso Not pGPValue.IsEmpty Then
                dblWidth = CDbl(pGPValue.GetAsText)
            Else
                dblWidth = 0
            End If

            pTmpGPParam = pArray.Element(4)
            pGPValue = pTmpGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The field name is kept as text and wrapped in quotes later.
            Dim strWidthField As String = pGPValue.GetAsText

            pTmpGPParam = pArray.Element(5)
            pGPValue = pTmpGPParam.Value
            Dim dblHeight As Double
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Same rule as the width: empty means 0, otherwise CDbl parses the text.
            If pGPValue IsNot Nothing AndAlso Not pGPValue.IsEmpty Then
                dblHeight = CDbl(pGPValue.GetAsText)
            Else
                dblHeight = 0
            End If

            pTmpGPParam = pArray.Element(6)
            pGPValue = pTmpGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Height field name, handled like the width field.
            Dim strHeightField As String = pGPValue.GetAsText

            pTmpGPParam = pArray.Element(7)
            pGPValue = pTmpGPParam.Value
            Dim dblAngle As Double
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If pGPValue IsNot Nothing AndAlso Not pGPValue.IsEmpty Then
                ' Same rule as the width: empty means 0, otherwise CDbl parses the text.
                dblAngle = CDbl(pGPValue.GetAsText)
            Else
                dblAngle = 0
            End If

            pTmpGPParam = pArray.Element(8)
            pGPValue = pTmpGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' Angle field name, handled like the other field names.
            Dim strAngleField As String = pGPValue.GetAsText


            ' Appended to the failure message directly after the tool name, with no separating
            ' space.
            Dim opeSys As String = "Check log file for details."
            Dim toolName As String = "PointsToRectangles"
            ' Paths and field names are wrapped in double quotes so that spaces inside them do not
            ' split arguments; the location and the numbers are left bare.
            Dim strInfeatureClass As String = """" & ET_GetDatasetPath(pFClass) & """"
            Dim strOutfc As String = """" & strOutfeatureClass & """"
            strWidthField = """" & strWidthField & """"
            strHeightField = """" & strHeightField & """"
            strAngleField = """" & strAngleField & """"

            ' Example: PointsToRectangles "C:\in.shp" "C:\out.shp" LowerLeft 10 "" 5 "" 0 "ANGLE".
            ' The arguments are positional, so their order must match what LORBEVAN_RunFunction
            ' expects. The numbers are converted to text with the current culture, so 2.5 can
            ' appear as 2,5.
            Dim str As String = toolName & " " & strInfeatureClass & " " & strOutfc & " " & _
                                strLocation & " " & dblWidth & " " & strWidthField & " " & _
                                dblHeight & " " & strHeightField & " " & dblAngle & " " & strAngleField

            ' The whole command goes to LORBEVAN_RunFunction; a False result becomes an error
            ' message, and a True result adds nothing.
            Dim rundll32 As Boolean = LORBEVAN_RunFunction(str)

            If rundll32 = False Then
                message.AddError(2, "Error occured in " & toolName & opeSys)
            End If

        Catch

            ' Exceptions raised anywhere in Execute, such as a failed CDbl parse or a failed
            ' delete, end up here as a single error with code 2.
            message.AddError(2, "Points To Rectangles error: " & Err.Description)

        End Try

    End Sub

End Class
