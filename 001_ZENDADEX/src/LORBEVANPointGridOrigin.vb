' Defines a geoprocessing tool that creates a grid of points from an output path, a grid type, a
' cell size, column and row counts, and an origin. ParameterInfo builds the ten parameter
' definitions. Validate checks the values the framework passes in at the same positions, gives the
' output a point schema, and can copy the origin from a reference layer's extent. Execute reads
' the same positions again and joins them into one space-separated command line, which is logged
' and passed to LORBEVAN_RunFunction; a False result becomes an error message. Validate and
' Execute share the pArray and pGPValue fields, and Execute replaces the definitions that Validate
' caches.
#Region "Imports"
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
#End Region

''' <summary>
''' Geoprocessing tool that builds a point grid. It checks the parameters, then sends a single
''' command line to LORBEVAN_RunFunction, which does the work. The positions in ParameterInfo (0 to 9)
''' are the indices that Validate and Execute read, so the order must stay the same in all three.
''' </summary>
Public Class LORBEVANPointGridOrigin
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Global Variables"
    ''' <summary>
    ''' Scratch value reused by Validate and Execute for whichever parameter is being read; it
    ''' carries no meaning from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions: Validate fills this from ParameterInfo on first use, and Execute
    ''' overwrites it with the runtime values it receives.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One helper instance shared by both methods for unpacking, packing, standard validation,
    ''' existence checks and layer decoding.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

#End Region

#Region "Parameters and Validate Region"
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any exception while the list is being built returns Nothing instead of a partial
            ' array.
            Try
                'try to add the parameters
                Dim paramArr As IArray 'get a new array
                ' A new array and new parameter objects are built on every read, so callers never
                ' share definitions through this property.
                paramArr = New ESRI.ArcGIS.esriSystem.Array
                ' This one variable is reassigned for each parameter. Add stores the current
                ' object before the next New replaces it, so the order of the Add calls fixes
                ' positions 0 to 9.
                Dim pInFlowDirGrid As IGPParameterEdit

                'output Point FeatureClass
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    ' Output direction with a feature class value; Validate later attaches point
                    ' geometry and fields to this value.
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Enabled = True
                    .Name = "out_feature_class"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)

                'Grid type
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Grid type"
                    .Enabled = True
                    .Name = "grid_type"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                    ' The coded domain limits the choices to three names, and Execute still falls
                    ' back to Square for any other text.
                    Dim tmpDomain_t As IGPCodedValueDomain
                    tmpDomain_t = New GPCodedValueDomain
                    tmpDomain_t.AddStringCode("Rectangle", "Rectangle")
                    tmpDomain_t.AddStringCode("Square", "Square")
                    tmpDomain_t.AddStringCode("Triangle", "Triangle")
                    .Domain = tmpDomain_t
                End With
                paramArr.Add(pInFlowDirGrid)

                'Column Width
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Column Width"
                    .Enabled = True
                    .Name = "column_width"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)

                'Row Height
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Row Height"
                    .Enabled = True
                    .Name = "row_height"
                    ' Optional: when it is empty, Execute uses the column width instead, so a
                    ' width of 25 and no height give 25 by 25 cells.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                paramArr.Add(pInFlowDirGrid)

                'Number Columns
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    ' Long type, but Execute converts the text with CInt, so the count must fit in
                    ' an Integer.
                    .DataType = New GPLongType
                    .Value = New GPLong
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Number Columns"
                    .Enabled = True
                    .Name = "number_Columns"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)

                'Number Rows
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPLongType
                    .Value = New GPLong
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Number Rows"
                    .Enabled = True
                    .Name = "number_Rows"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)

                'Origin from Reference
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Origin from Reference Layer"
                    .Enabled = True
                    .Name = "origin_from_ref"
                    ' Optional flag. Execute uses the reference extent only when this is True and
                    ' a reference layer was decoded.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                paramArr.Add(pInFlowDirGrid)

                'Reference dataset
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Reference Dataset"
                    .Enabled = True
                    .Name = "Reference_Dataset"
                    ' Optional. Besides supplying the origin, its quoted path is added to the
                    ' command when it is present.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                paramArr.Add(pInFlowDirGrid)

                'X origin
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "X origin"
                    .Enabled = True
                    .Name = "X_origin"
                    ' Required even when the origin comes from the reference layer; in that case
                    ' Validate fills this and Y origin from the layer extent, so the requirement
                    ' is met.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)

                'Y origin
                pInFlowDirGrid = New GPParameter
                With pInFlowDirGrid
                    .DataType = New GPDoubleType
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Y origin"
                    .Enabled = True
                    .Name = "Y_origin"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                paramArr.Add(pInFlowDirGrid)


                Return paramArr ' and return the array

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first, then adds tool-specific checks by parameter
    ''' position, so any change to the order in ParameterInfo must be matched in the Case labels
    ''' here.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Try

            ' Definitions are built once and kept in the field for later calls, unless Execute has
            ' already replaced them.
            If pArray Is Nothing Then pArray = ParameterInfo

            ' The message set holds one entry per parameter index, which is why GetMessage,
            ' ReplaceError and Replace below use the same index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For pIndex As Integer = 0 To pArray.Count - 1
                Dim pGPParameter As IGPParameter = CType(pArray.Element(pIndex), IGPParameter)
                Dim pGPParameterTemp As IGPParameter = CType(paramvalues.Element(pIndex), IGPParameter)

                ' Unpacking gives the plain value even when the parameter holds a variable.
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameterTemp)
                Dim pGPMessage As IGPMessage = pGPMessages.GetMessage(pIndex)

                ' Empty values skip the custom checks; a missing required value is left to the
                ' standard checks.
                If Not pGPValue.IsEmpty Then
                    Select Case pIndex

                        Case 0 ' out_feature_class
                            Dim pDSName As String = pGPValue.GetAsText
                            ' A name containing % goes through ET_DecodeVars before its data
                            ' source type is looked up.
                            If pDSName.Contains("%") Then pDSName = ET_Utils.ET_DecodeVars(pDSName)
                            Dim dataSrcType As String = UsedInGP.ET_DatasourceTypeDetail(pDSName)
                            ' When no data source type is found, the output value is left with its
                            ' schema as given.
                            If dataSrcType <> String.Empty Then
                                'output a point feature class
                                Dim fderField As IFieldEdit
                                Dim tmpFields As IFieldsEdit

                                ' FindField on this new, empty collection returns -1 each time, so
                                ' all three fields are added: Shape as geometry, ET_ID as integer
                                ' and ET_Index as double.
                                tmpFields = New Fields
                                Dim n As Long = tmpFields.FindField("Shape")
                                If n = -1 Then
                                    fderField = New Field
                                    fderField.Name = "Shape"
                                    fderField.Type = esriFieldType.esriFieldTypeGeometry
                                    tmpFields.AddField(fderField)
                                End If

                                n = tmpFields.FindField("ET_ID")
                                If n = -1 Then
                                    fderField = New Field
                                    fderField.Name = "ET_ID"
                                    fderField.Type = esriFieldType.esriFieldTypeInteger
                                    tmpFields.AddField(fderField)
                                End If

                                n = tmpFields.FindField("ET_Index")
                                If n = -1 Then
                                    fderField = New Field
                                    fderField.Name = "ET_Index"
                                    fderField.Type = esriFieldType.esriFieldTypeDouble
                                    tmpFields.AddField(fderField)
                                End If

                                ' The schema is set on a clone, which is then packed back into the
                                ' parameter in place of the unpacked value.
                                Dim pClone As IClone = pGPValue
                                Dim pGPValueClone As IGPValue = pClone.Clone

                                Dim pDEFeatureClass As IDEFeatureClass = pGPValueClone
                                ' The point shape type and the fields let the output be described
                                ' as a point feature class before the tool runs.
                                pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint

                                Dim pDETable As IDETable = pDEFeatureClass
                                pDETable.Fields = tmpFields

                                pGPValueClone = pDETable
                                pGPUtilities.PackGPValue(pGPValueClone, pGPParameterTemp)
                            End If
                        Case 1 'GridType
                        Case 2 'ColumnW
                            ' Only values below zero are rejected, so zero passes. A width of -5
                            ' replaces this parameter's message with the error "Column Width:
                            ' Negative values are not allowed!". Text that CDbl cannot convert
                            ' throws and ends in the Catch below.
                            If CDbl(pGPValue.GetAsText()) < 0 Then pGPMessages.ReplaceError(pIndex, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        Case 3 'RowH
                            If CDbl(pGPValue.GetAsText()) < 0 Then pGPMessages.ReplaceError(pIndex, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        Case 4 'NumCol
                            ' The counts are compared as doubles here, though Execute later reads
                            ' them with CInt.
                            If CDbl(pGPValue.GetAsText()) < 0 Then pGPMessages.ReplaceError(pIndex, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        Case 5 'NumRow
                            If CDbl(pGPValue.GetAsText()) < 0 Then pGPMessages.ReplaceError(pIndex, 2, pGPParameter.DisplayName & ":  Negative values are not allowed!")
                        Case 6 'originfromref
                        Case 7 'ReferenceDS
                            If Not pGPValue.IsEmpty Then
                                Dim pFeatureClass As IFeatureClass = Nothing
                                Dim pInputQueryFilter As IQueryFilter = Nothing
                                ' DecodeFeatureLayer fills pFeatureClass by reference; the query
                                ' filter is not used afterwards.
                                Call pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pInputQueryFilter)
                                Dim pDataset As IGeoDataset = pFeatureClass
                                ' The lower-left corner of this extent is the candidate origin; it
                                ' is read even when the flag turns out to be False.
                                Dim pExt As IEnvelope = pDataset.Extent

                                'get the handle to other parameters
                                Dim pParaXOrig As IGPParameter = CType(paramvalues.Element(8), IGPParameter)
                                Dim pParaYOrig As IGPParameter = CType(paramvalues.Element(9), IGPParameter)
                                ' Positions 6, 8 and 9 are read straight from paramvalues, so this
                                ' case depends on the flag and origin parameters keeping those
                                ' indices.
                                Dim pParaOrigFromRef As IGPParameter = CType(paramvalues.Element(6), IGPParameter)

                                'check whether the origin should come from the reference layer
                                'Unpack Value
                                Dim pGPValueChex As IGPValue = pGPUtilities.UnpackGPValue(pParaOrigFromRef)
                                ' The cast assumes position 6 holds a GP boolean, as ParameterInfo
                                ' defines it.
                                Dim pGPBooChex As IGPBoolean = pGPValueChex
                                Dim pBoolChex As Boolean = pGPBooChex.Value

                                'Test for and respond to the constant True
                                Dim constFalseVal As Boolean = False
                                ' constFalseVal ends up equal to the flag, so the origins are
                                ' overwritten only when the checkbox is True.
                                If pBoolChex = True Then constFalseVal = True
                                If constFalseVal = True Then
                                    ' The X and Y values are unpacked, given the extent corner as
                                    ' text and packed back; a lower-left corner of 500000, 4200000
                                    ' sets X origin to 500000 and Y origin to 4200000.
                                    Dim pGPValueXorig As IGPValue = pGPUtilities.UnpackGPValue(pParaXOrig)
                                    Dim pGPValueYorig As IGPValue = pGPUtilities.UnpackGPValue(pParaYOrig)
                                    'set the value of the text of the x origin
                                    pGPValueXorig.SetAsText(pExt.LowerLeft.X.ToString())
                                    pGPValueYorig.SetAsText(pExt.LowerLeft.Y.ToString())
                                    'pack the value back up
                                    pGPUtilities.PackGPValue(pGPValueXorig, pParaXOrig)
                                    pGPUtilities.PackGPValue(pGPValueYorig, pParaYOrig)
                                    ' Validation runs again so the messages match the X and Y
                                    ' values just filled in. Only the X and Y messages are taken
                                    ' from it; the rest of the message set built so far stays.
                                    Dim pGPMessagesXY As IGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                    pGPMessages.Replace(8, pGPMessagesXY.GetMessage(8))
                                    pGPMessages.Replace(9, pGPMessagesXY.GetMessage(9))
                                End If
                            End If
                        ' There are no extra checks for the origins. Their messages come from the
                        ' standard checks or from the replacement in Case 7, and because 8 and 9
                        ' come after 7 in the loop, nothing later overwrites them.
                        Case 8 'xorigin
                        Case 9 'yorigin
                    End Select
                End If
            Next

            Return pGPMessages

        Catch
            ' Any exception, such as a failed conversion or cast, adds one error to the set, and
            ' the messages gathered so far are still returned.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

#End Region

#Region "Properties"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Point Grid Origin" 'LOC
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            ' The name object comes from LORBEVANUtils. The number selects which tool entry it
            ' describes.
            Return CType(LORBEVANUtils.CreateFunctionNames(62), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1095 'ID number for specific help topic
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file path is built from the running application's directory, so the file
            ' must sit next to the program.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' ET_AllowBackground decides background support each time this is read; the setter
            ' ignores any value assigned to it.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            ' The metadata file is named without a folder.
            Return "LORBEVANPointGridOrigin.xml"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANPointGridOrigin"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing means the framework shows its standard parameter dialog.
            Return Nothing
        End Get
    End Property
#End Region

#Region "Methods"
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Nothing leaves parameter rendering to the framework.
        Return Nothing
    End Function
    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license condition is checked here.
        Return True
    End Function
#End Region

#Region "LORBEVAN_Executes"

    ''' <summary>
    ''' Reads each parameter by position, resolves defaults and the origin, builds one command line
    ''' and hands it to LORBEVAN_RunFunction; failures are reported through message rather than
    ''' thrown.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pSpatialReference As ISpatialReference = Nothing

        Dim paraFromRefChex As Boolean
        Dim paraXOrigin As Double = 0.0
        Dim paraYOrigin As Double = 0.0
        Dim paraReferenceDS As IFeatureClass = Nothing

        Try
            ' Replaces the cached definitions with the runtime values, so a later Validate on this
            ' instance starts from these values.
            pArray = paramvalues
            'output feature class
            Dim pGPParameter As IGPParameter
            pGPParameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = pGPParameter.Value

            ' Each read unpacks a variable to its underlying value before GetAsText, and the same
            ' three-line pattern repeats for every position.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            ' The output path text is checked for existence and is also quoted into the command.
            Dim outputTable As String = pGPValue.GetAsText()

            '***** Check if Output Exists and if Overwrite is On
            Dim pEnvMgr As IGeoProcessorSettings = envMgr
            ' With overwrite on, a warning is added and the existing output is deleted before the
            ' command runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnvMgr.OverwriteOutput Then
                    message.AddWarning(outputTable & " exists. It will be overwritten")
                    pGPUtilities.Delete((pGPValue))
                Else
                    ' This adds an error message and stops before the command is built and run.
                    message.AddError(2, outputTable & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pGPParameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim paraGridType As String = pGPValue.GetAsText()
            'test to see if we have a result else give it a default
            If (paraGridType = "Square" Or paraGridType = "Rectangle" Or paraGridType = "Triangle") Then
            Else
                ' Any text other than the three grid names, including empty text, becomes Square.
                paraGridType = "Square"
            End If

            pGPParameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Column width is required, so it is converted without an empty check; text that is
            ' not a number throws into the Catch.
            Dim paraColWidth As Double = CDbl(pGPValue.GetAsText)

            pGPParameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim paraRowHeight As Double
            If Not pGPValue.IsEmpty Then
                paraRowHeight = CDbl(pGPValue.GetAsText)
            Else
                paraRowHeight = paraColWidth
            End If

            pGPParameter = CType(pArray.Element(4), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CInt fails for counts outside the Integer range, which also lands in the Catch.
            Dim paraNumCols As Integer = CInt(pGPValue.GetAsText)

            pGPParameter = CType(pArray.Element(5), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim paraNumRow As Integer = CInt(pGPValue.GetAsText)

            pGPParameter = CType(pArray.Element(6), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim paraFromRefDS As IGPBoolean = pGPValue
            paraFromRefChex = paraFromRefDS.Value

            pGPParameter = CType(pArray.Element(7), IGPParameter)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            If Not pGPValue.IsEmpty Then
                Dim pInputQueryFilter As IQueryFilter = Nothing
                ' paraReferenceDS stays Nothing when the reference layer is empty.
                Call pGPUtilities.DecodeFeatureLayer(pGPValue, paraReferenceDS, pInputQueryFilter)
            End If

            ' efxTest becomes True only when the flag is set and a reference feature class was
            ' decoded. When the flag is set but there is no layer, the origin falls back to the X
            ' and Y parameters.
            Dim efxTest As Boolean = False
            If paraFromRefChex Then
                'take the origin from the reference dataset extent
                If Not paraReferenceDS Is Nothing Then
                    Dim pDataset As IGeoDataset
                    pDataset = paraReferenceDS

                    ' The extent is read again here at run time, so it reflects the layer as it is
                    ' now rather than the values Validate copied earlier.
                    Dim pExt As IEnvelope = pDataset.Extent
                    paraXOrigin = pExt.LowerLeft.X
                    paraYOrigin = pExt.LowerLeft.Y


                    efxTest = True
                End If
            End If

            ' Here the typed X and Y values are used; they are required, so empty text would fail
            ' in CDbl.
            If Not efxTest Then
                pGPParameter = CType(pArray.Element(8), IGPParameter)
                pGPValue = pGPParameter.Value
                If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                paraXOrigin = CDbl(pGPValue.GetAsText)

                pGPParameter = CType(pArray.Element(9), IGPParameter)
                pGPValue = pGPParameter.Value
                If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                paraYOrigin = CDbl(pGPValue.GetAsText)
            End If


            Dim strCommand As String
            Dim strArgs As String

            Dim p_ResultsText As String = "Check log file for details."
            Dim p_ItemName As String = "PointGridOrigin"

            ' The reference path is quoted when present and empty otherwise, which leaves two
            ' adjacent spaces in the command.
            Dim paraReferenceDSText As String = ""
            If Not paraReferenceDS Is Nothing Then
                paraReferenceDSText = """" & UsedInGP.ET_GetDatasetPath(paraReferenceDS) & """"
            End If

            strArgs = """" & outputTable & """"

            ' Arguments are positional and space-separated, and only the output and reference
            ' paths are quoted. Output out_pts, Square, width 10, no height, 5 columns, 4 rows,
            ' flag off, no reference and origin 100, 200 give: PointGridOrigin "out_pts" Square 10
            ' 10 5 4 False  100 200. Concatenation turns the numbers into text using the current
            ' culture's format.
            strCommand = p_ItemName & " " & strArgs & " " & paraGridType & " " & paraColWidth & " " & paraRowHeight & " " & paraNumCols & " " & paraNumRow & " " & efxTest & " " & paraReferenceDSText & " " & paraXOrigin & " " & paraYOrigin
            Dim wErr As String = "   xxx"
            ' The command is logged before it runs, so it is on record even when the run fails.
            ETLogs.ETO_WriteLogEntry(strCommand, wErr, False)

            Dim bReturnVal As Boolean

            'Run the command
            bReturnVal = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strCommand)


            ' A False result produces one error that points to the log; no other result text from
            ' the run is reported.
            If bReturnVal = False Then
                message.AddError(2, "Error occured in " & p_ItemName & ". " & p_ResultsText)
            End If

        Catch
            ' Any exception, from reading parameters through running the command, becomes an error
            ' message instead of propagating.
            message.AddError(2, "Point Grid Origin error: " & Err.Description)
        End Try


    End Sub

#End Region

  
End Class
