' Imports a TXT, ASC or CSV text file into a new feature class by handing the work to an external
' runner. ParameterInfo declares eight parameters in a fixed order, and Validate and Execute read
' them back by the same positions, so that order is what ties the three together. During
' validation the tool checks the input file. Once the output path resolves to a shapefile or
' geodatabase, it builds a cloned output schema with converted fields, an ET_ID column and a shape
' type, and packs it into the output parameter. Execute unpacks every value, quotes the paths and
' joins everything into one space-separated command string for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction, reporting failure through the message list.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF
Imports System.IO

''' <summary>
''' Geoprocessing tool that checks the text import parameters, derives the output schema during
''' validation, and hands the run to the shared LORBEVAN runner as one command string.
''' </summary>
Public Class LORBEVANGenerate
    Implements IGPFunction
    Implements IGPToolBackground


    ''' <summary>
    ''' Scratch value shared by Validate and Execute and overwritten for each parameter read, so it
    ''' holds only the last value unpacked and carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this lazily from ParameterInfo and uses it for display names and the
    ''' parameter count. Execute replaces it with the run-time value array, so any later Validate
    ''' reads from that array instead.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once in the constructor and used for validation, unpacking, decoding and packing.
    ''' Validate and Execute dereference it without a null check.
    ''' </summary>
    Private pGPUtilities As GPUtilities

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background availability is decided by ETCommon.ET_AllowBackground on every read. The
            ' setter discards the assigned value, so callers cannot override it.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Sub New()
        pGPUtilities = New GPUtilities
    End Sub
    'Provides the toolbox display name.
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate (Import from Text)"
        End Get
    End Property

    'Provides the fully qualified tool name.
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim intValue As Integer = 152
            ' The integer identifies this tool to LORBEVANUtils.CreateFunctionNames; changing it
            ' changes which name object is returned.
            Return LORBEVANUtils.CreateFunctionNames(intValue)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1149
        End Get
    End Property

    'Provides the full name of the tool help file.
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running application's directory each time the
            ' property is read.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANGenerate.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANGenerate"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    'Specify the custom renderer that provides the tree view for output values.
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    'To check if the tool will be licensed to execute.
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        ' No license or extension is checked, so the tool always reports itself as licensed.
        Return True
    End Function

    'Defines the parameter info for the tool.
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Entries are appended in a fixed order: 0 in_file, 1 out_dataset, 2 shape_type, 3
                ' Import_Attributes, 4 Has_Z, 5 Has_M, 6 Reference_Dataset, 7 Force_Closure.
                ' Validate's Select Case and Execute's Element calls use these positions, so
                ' inserting or reordering an entry shifts every index.
                Dim pParameterArray As IArray = New Array
                'Return array
                Dim pParameter As IGPParameterEdit

                'Input File
                pParameter = New GPParameter
                ' A generic file type accepts any file here; the TXT, ASC or CSV rule is enforced
                ' only in Validate.
                pParameter.DataType = New DEFileType
                pParameter.Value = New DEFile
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Input text file (.TXT, .ASC, .CSV)"
                pParameter.Enabled = True
                pParameter.Name = "in_file"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameter)


                'output dataset
                pParameter = New GPParameter
                pParameter.DataType = New DEFeatureClassType
                pParameter.Value = New DEFeatureClass
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParameter.DisplayName = "Output Dataset"
                pParameter.Enabled = True
                pParameter.Name = "out_dataset"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParameter)

                'Shape Type
                pParameter = New GPParameter
                pParameter.DataType = New GPStringType
                pParameter.Value = New GPString
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Shape Type"
                pParameter.Enabled = True
                pParameter.Name = "shape_type"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The domain limits the choice to five names. Validate resolves Box to a polygon
                ' and Line to a polyline, so they differ from Polygon and Polyline only in the
                ' text passed to the runner.
                Dim pGPDom As IGPCodedValueDomain = New GPCodedValueDomain
                pGPDom.AddStringCode("Polygon", "Polygon")
                pGPDom.AddStringCode("Polyline", "Polyline")
                pGPDom.AddStringCode("Point", "Point")
                pGPDom.AddStringCode("Box", "Box")
                pGPDom.AddStringCode("Line", "Line")

                pParameter.Domain = pGPDom
                pParameterArray.Add(pParameter)

                'Import Attributes
                pParameter = New GPParameter
                pParameter.DataType = New GPBooleanType
                pParameter.Value = New GPBoolean
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Import Attributes"
                pParameter.Enabled = True
                pParameter.Name = "Import_Attributes"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)

                'has z
                pParameter = New GPParameter
                pParameter.DataType = New GPBooleanType
                pParameter.Value = New GPBoolean
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Has Z"
                pParameter.Enabled = True
                pParameter.Name = "Has_Z"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)

                'has m
                pParameter = New GPParameter
                pParameter.DataType = New GPBooleanType
                pParameter.Value = New GPBoolean
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Has M"
                pParameter.Enabled = True
                pParameter.Name = "Has_M"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)

                'Reference Dataset
                pParameter = New GPParameter
                ' Optional; when left empty, Execute passes an empty token in the reference
                ' position of the command string.
                pParameter.DataType = New GPFeatureLayerType
                pParameter.Value = New GPFeatureLayer
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Reference Dataset"
                pParameter.Enabled = True
                pParameter.Name = "Reference_Dataset"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)

                'Force Closure
                pParameter = New GPParameter
                pParameter.DataType = New GPBooleanType
                pParameter.Value = New GPBoolean
                pParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameter.DisplayName = "Force Closure"
                pParameter.Enabled = True
                pParameter.Name = "Force_Closure"
                pParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParameter)


                Return pParameterArray
            Catch
                ' Any failure while building the list yields Nothing rather than a partial array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pGPMessage As IGPMessage
        Dim pNewMessages As IGPMessages = New GPMessages
        Dim pParameter As IGPParameter
        Dim pGPParameter As IGPParameter
        Dim outFileNameString As String = String.Empty
        Dim ouputDef As String
        Dim outputdefsTring As String
        Dim outputGeomType As String
        Try
            ' The template is built on first use only, so repeated validations reuse the same
            ' parameter objects.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If

            ' The loop below assumes message i belongs to parameter i and replaces it by that
            ' index.
            pNewMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)
                pGPMessage = pNewMessages.GetMessage(i)

                ' Parameters without a value get no further checks here; only positions 0 and 1
                ' have extra rules.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        'Properties for output FC
                        Case 0
                            ' Existence is checked first, so the extension error appears only for
                            ' files that are actually there.
                            If Not pGPUtilities.Exists(pGPValue) Then
                                pNewMessages.ReplaceError(i, esriGPMessageSeverity.esriGPMessageSeverityError, pParameter.DisplayName & " does not exist.")
                            Else
                                ' Only the last three characters are compared after upper-casing.
                                ' For example, "roads.csv" and "roads.Csv" both give "CSV" and
                                ' pass, while "roads.dbf" gives "DBF" and fails.
                                If Not (UCase(Right(pGPValue.GetAsText, 3)) = "TXT" Or UCase(Right(pGPValue.GetAsText, 3)) = "ASC" Or UCase(Right(pGPValue.GetAsText, 3)) = "CSV") Then
                                    pNewMessages.ReplaceError(i, esriGPMessageSeverity.esriGPMessageSeverityError, "TXT, ASC or CSV file expected.")
                                End If
                            End If
                        Case 1
                            ouputDef = pGPValue.GetAsText

                            ' Paths containing "%" are expanded by ET_DecodeVars before the
                            ' workspace type is looked up, so the lookup sees the real path.
                            If ouputDef.Contains("%") Then
                                ouputDef = ET_Utils.ET_DecodeVars(ouputDef)
                            End If
                            outputdefsTring = UsedInGP.ET_DatasourceTypeDetail(ouputDef)
                            ' An empty type string leaves the output parameter untouched, so no
                            ' schema is derived until the path resolves to a known data source.
                            If outputdefsTring <> String.Empty Then
                                Dim pDETable As IDETable
                                ' The output schema starts from the fields that DecodeDETable
                                ' reports for the input file in parameter 0. If that decode fails,
                                ' validation stops and returns the messages gathered so far.
                                Dim pParam As IGPParameter = paramvalues.Element(0)
                                Dim pGPValue2 As IGPValue = pGPUtilities.UnpackGPValue(pParam)
                                pDETable = pGPUtilities.DecodeDETable(pGPValue2)
                                If pDETable Is Nothing Then Return pNewMessages

                                Dim pDEFeatureClass As IDEFeatureClass = pDETable
                                Dim pDEFields As IFieldsEdit = pDETable.Fields
                                ' The fields are cloned so that converting them and adding ET_ID
                                ' never changes the input's own field collection.
                                Dim pClone As IClone = pDEFields
                                Dim clonePolys As IFieldsEdit = pClone.Clone

                                Dim fields As IFields = Nothing
                                If outputdefsTring = "Shapefile" Then
                                    fields = UsedInGP.ET_ConvertToDbfFields2(CType(clonePolys, IFields), Nothing)
                                ElseIf outputdefsTring = "PGDB" Or outputdefsTring = "FGDB" Then
                                    Dim canUseName As Boolean = True
                                    ' The name error is raised only when the feature class is
                                    ' reported as existing and canUseName comes back False. An
                                    ' existing class with a usable name passes on to field
                                    ' conversion.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(ouputDef, canUseName) Then
                                        If canUseName = False Then
                                            pNewMessages.ReplaceError(i, esriGPMessageSeverity.esriGPMessageSeverityError, pParameter.DisplayName & " " & "Cannot use the name specified. Please set a different name for the output.")
                                            Return pNewMessages
                                        End If
                                    End If
                                    fields = UsedInGP.ET_ConvertToPGDBFields2(CType(clonePolys, IFields))
                                Else
                                    pNewMessages.ReplaceError(i, esriGPMessageSeverity.esriGPMessageSeverityError, pParameter.DisplayName & " " & "Unsupported output workspace")
                                    Return pNewMessages
                                End If
                                ' If the conversion returns Nothing, the unconverted clone is kept
                                ' as the schema.
                                If Not fields Is Nothing Then
                                    clonePolys = fields
                                End If

                                ' FindField returns -1 when the field is absent, so ET_ID is added
                                ' only once even when the clone already carries it.
                                Dim nameindex2 As Long = clonePolys.FindField("ET_ID")
                                If nameindex2 = -1 Then
                                    Dim fieldEd2 As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                                    fieldEd2.Name = "ET_ID"
                                    fieldEd2.Type = esriFieldType.esriFieldTypeInteger
                                    clonePolys.AddField(fieldEd2)
                                End If


                                'Set properties of output feature class. Shape Type.
                                Dim pClone2 As IClone

                                'clone gpvalue points
                                pClone2 = pGPValue
                                ' The output value is cloned and the copy is edited, then written
                                ' back through PackGPValue below.
                                Dim clonedGPValue As IGPValue = pClone2.Clone
                                pDEFeatureClass = clonedGPValue

                                Dim pParam2 As IGPParameter = paramvalues.Element(2)
                                Dim pGPString As IGPValue = pGPUtilities.UnpackGPValue(pParam2)
                                outputGeomType = pGPString.GetAsText
                                ' Box maps to a polygon and Line to a polyline. Any other text,
                                ' including an empty shape type, falls to the final branch and
                                ' also gives a polyline, so "Point" is the only way to get point
                                ' output.
                                If outputGeomType = "Polyline" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                                ElseIf outputGeomType = "Polygon" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                                ElseIf outputGeomType = "Point" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint
                                ElseIf outputGeomType = "Box" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                                ElseIf outputGeomType = "Line" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                                Else
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                                End If

                                pDETable = pDEFeatureClass
                                pDETable.Fields = clonePolys


                                clonedGPValue = pDETable
                                ' Packing the edited copy into the output parameter exposes its
                                ' shape type and fields to the framework before the tool runs.
                                pGPUtilities.PackGPValue(clonedGPValue, pGPParameter)

                            End If

                    End Select
                End If
            Next
            Return pNewMessages
        Catch ex As Exception
            ' Any exception is reported as one added error carrying Err.Description, alongside
            ' whatever messages were already present.
            pNewMessages.AddError(2, "EH " & Err.Description & " Validate")

            Return pNewMessages

        End Try
    End Function

    'Executes the tool.
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray,
                                             ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager,
                                             ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                                             Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Every value below is read by the position fixed in ParameterInfo, not by name.
            pArray = paramvalues
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' A parameter can hold a variable rather than a value, so each read unpacks it first.
            ' The same pattern repeats for all eight positions.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim inputFile As String = pGPValue.GetAsText

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim referenceDef As String = pGPValue.GetAsText

            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim geomType As String = pGPValue.GetAsText

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The direct cast to IGPBoolean assumes a boolean value; a failed cast lands in the
            ' Catch block below.
            Dim importAttribs As IGPBoolean = pGPValue
            Dim importAttribsBool As Boolean = importAttribs.Value

            pParam = pArray.Element(4)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim hasz1 As IGPBoolean = pGPValue
            Dim hasz As Boolean = hasz1.Value

            pParam = pArray.Element(5)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim hasm1 As IGPBoolean = pGPValue
            Dim hasm As Boolean = hasm1.Value


            pParam = pArray.Element(6)
            Dim pinFeatureClass As IFeatureClass = Nothing
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty reference dataset leaves pinFeatureClass as Nothing, which becomes an empty
            ' token in the command string.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, pinFeatureClass, Nothing)
            End If

            pParam = pArray.Element(7)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim forceClosureBool As IGPBoolean = pGPValue
            Dim forceClosure As Boolean = forceClosureBool.Value

            Dim errorValue As String = "Check log file for details."
            Dim name As String = "Generate"

            ' Paths are wrapped in double quotes so that a path containing spaces stays one token
            ' in the space-separated string.
            Dim inputFileS As String = """" & inputFile & """"
            Dim referenceDefS As String = """" & referenceDef & """"
            Dim pinFeatureClassString As String = ""
            If Not pinFeatureClass Is Nothing Then
                pinFeatureClassString = """" & UsedInGP.ET_GetDatasetPath(pinFeatureClass) & """"
            End If
            ' VB renders Booleans as True or False here. For example, a CSV to shapefile point
            ' import with only Import Attributes set gives: Generate "C:\in\pts.csv"
            ' "C:\out\pts.shp" Point True False False  False, where the double space is the empty
            ' reference path. The shape type is unquoted, which works because every domain value
            ' is a single word.
            Dim sFuncString As String = name & " " & inputFileS & " " & referenceDefS & " " & geomType & " " & importAttribsBool & " " & hasz & " " & hasm & " " & pinFeatureClassString & " " & forceClosure
            ' Only the runner's Boolean result is checked; none of its output is read back here.
            Dim bSuccess As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sFuncString)

            If Not bSuccess Then
                message.AddError(2, "Error occured in " & name & errorValue)
            End If
        Catch
            ' Exceptions from unpacking, casting or the runner all end up as one error built from
            ' Err.Description.
            message.AddError(2, " error: " & Err.Description)
        End Try

    End Sub

End Class
