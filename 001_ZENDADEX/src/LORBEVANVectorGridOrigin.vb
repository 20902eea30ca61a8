' Defines an ArcObjects geoprocessing tool that builds a vector grid of polygon or polyline cells
' from a cell size, a column and row count and an origin point. ParameterInfo declares ten
' parameters in a fixed order: output feature class, grid type, X and Y cell size, columns, rows,
' origin-from-reference flag, reference layer, X origin and Y origin. Validate and Execute read
' them only by those indices, so reordering the list breaks both. Validate runs the standard
' checks, then describes the output schema, rejects negative sizes and counts, and can copy the
' reference layer's lower-left corner into the origin parameters. Execute reads the same values,
' settles an existing output against the overwrite setting, resolves the origin, joins everything
' into one space-separated command line, logs it and passes it to LORBEVAN_RunFunction, reporting
' an error when that returns False.
Imports System.Xml.XPath
Imports ESRI
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.IO

''' <summary>
''' Geoprocessing tool that checks the grid parameters and then passes them as one command line to
''' LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANVectorGridOrigin
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch slot for the parameter value being examined; Validate and Execute overwrite it for
    ''' each index, so it carries nothing useful from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing; Execute assigns the runtime
    ''' paramvalues to it, and a later Validate then reuses that array.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once in the constructor and used for unpacking and packing values, internal
    ''' validation, existence checks, deletion and decoding feature layers.
    ''' </summary>
    Private pGPUtilities As IGPUtilities

    ''' <summary>
    ''' The utilities object must exist before the host calls Validate or Execute, since both use it
    ''' without a Nothing check.
    ''' </summary>
    Public Sub New()
        pGPUtilities = New GPUtilitiesClass
    End Sub

    ''' <summary>
    ''' The getter defers to ETCommon.ET_AllowBackground, and the empty setter ignores any value the
    ''' host assigns.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            CanRunInBackground = ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property


    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = "Vector Grid Origin"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The index is handed to LORBEVANUtils.CreateFunctionNames, which builds the name
            ' object that identifies the tool to the host.
            Dim pFunctionIndex As Integer = 65
            IGPFunction_FullName = LORBEVANUtils.CreateFunctionNames(pFunctionIndex)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            IGPFunction_HelpContext = 1151
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up beside the application assembly, so the .chm must be
            ' installed in that directory for help to open.
            IGPFunction_HelpFile = My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = "LORBEVANVectorGridOrigin.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            IGPFunction_Name = "LORBEVANVectorGridOrigin"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the host show its standard parameter dialog built from
            ' ParameterInfo.
            IGPFunction_DialogCLSID = Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        IGPFunction_GetRenderer = Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool never reports itself as unlicensed.
        IGPFunction_IsLicensed = True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A fresh array is built on every call; its order is the contract used by index in
            ' Validate and Execute.
            Dim pArr As IArray
            ' Any exception while building the list makes the property return Nothing instead of a
            ' partial list.
            Try
                pArr = New ArrayClass
                Dim pParam As IGPParameterEdit

                ' Index 0, the output. Its DEFeatureClass value starts empty; Validate later fills
                ' in its fields and shape type.
                pParam = New GPParameterClass
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pParam)

                'Output grid type
                pParam = New GPParameterClass
                pParam.DataType = New GPStringType
                pParam.Value = New GPString
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Grid type"
                pParam.Enabled = True
                pParam.Name = "grid_type"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domain limits the grid type to two strings; Validate and Execute
                ' compare against exactly "Polygon" and "Polyline".
                Dim pCodedValueDomain As IGPCodedValueDomain
                pCodedValueDomain = New GPCodedValueDomain
                pCodedValueDomain.AddStringCode("Polygon", "Polygon")
                pCodedValueDomain.AddStringCode("Polyline", "Polyline")
                pParam.Domain = pCodedValueDomain
                pArr.Add(pParam)

                'Cell sizes
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "X Cell Size"
                pParam.Enabled = True
                pParam.Name = "X_Cell_Size"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Index 2 is required; Execute also uses it as the Y size when index 3 is left
                ' empty.
                pArr.Add(pParam)

                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Y Cell Size"
                pParam.Enabled = True
                pParam.Name = "Y_Cell_Size"
                ' Index 3 is optional. When it is empty, Execute makes the cells square by reusing
                ' the X size.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArr.Add(pParam)

                'Number columns
                pParam = New GPParameterClass
                pParam.DataType = New GPLongType
                pParam.Value = New GPLong
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number Columns"
                pParam.Enabled = True
                pParam.Name = "number_Columns"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Index 4, the column count; Validate flags negative values but lets zero pass.
                pArr.Add(pParam)

                'Number rows
                pParam = New GPParameterClass
                pParam.DataType = New GPLongType
                pParam.Value = New GPLong
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number Rows"
                pParam.Enabled = True
                pParam.Name = "number_Rows"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Index 5, the row count, checked the same way as the columns.
                pArr.Add(pParam)

                'use reference layer
                pParam = New GPParameterClass
                pParam.DataType = New GPBooleanType
                pParam.Value = New GPBoolean
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Origin from Reference Layer"
                pParam.Enabled = True
                pParam.Name = "origin_from_ref"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Index 6. The flag only matters together with a decoded reference layer; on its
                ' own it changes nothing.
                pArr.Add(pParam)

                'Reference layer
                pParam = New GPParameterClass
                pParam.DataType = New GPFeatureLayerType
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Reference Dataset"
                pParam.Enabled = True
                pParam.Name = "Reference_Dataset"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Index 7. The layer is optional; when present, its path is always added to the
                ' command line, whatever the flag says.
                pArr.Add(pParam)

                'X
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "X origin"
                pParam.Enabled = True
                pParam.Name = "X_origin"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' Index 8 is required even when the origin comes from the layer, because Validate
                ' fills it in from the layer extent in that case.
                pArr.Add(pParam)

                'Y
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Y origin"
                pParam.Enabled = True
                pParam.Name = "Y_origin"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArr.Add(pParam)

                ' The finished list of ten parameters is returned only after every Add succeeded.
                IGPFunction_ParameterInfo = pArr

            Catch
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The host calls this while the user edits values. The returned messages line up with
    ''' parameter indices, and values packed back into paramvalues update what the dialog shows.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim pGPParam As IGPParameter
        Dim pEditGPParam As IGPParameter

        Try
            'step 1. get parameter info
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            'step 2. check parameter type and multi value counts
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            'step 3. add your own validation here  - replace error message if required
            Dim i As Integer
            ' Walks each declared index and assumes paramvalues has the same order and count as
            ' pArray.
            For i = 0 To pArray.Count - 1
                pGPParam = pArray.Element(i)
                pEditGPParam = paramvalues.Element(i)
                ' Unpacking resolves model variables to their underlying value, so the checks
                ' below see concrete values.
                pGPValue = pGPUtilities.UnpackGPValue(pEditGPParam)
                Dim pMsg As IGPMessage = pMessages.GetMessage(i)
                ' Empty values are skipped, so custom checks apply only to entered values; missing
                ' required values are reported by InternalValidate.
                If Not pGPValue.IsEmpty() Then

                    Select Case i
                        Case 0  ' Output feature class
                            Dim pOutputWorkspace As IGPValue
                            Dim pDatasrcpath As String
                            Dim pDatatype As String

                            pOutputWorkspace = pGPValue
                            pDatasrcpath = pOutputWorkspace.GetAsText
                            ' Paths that contain % are expanded by ET_DecodeVars before their data
                            ' source type is detected.
                            If pDatasrcpath.Contains("%") Then pDatasrcpath = ET_Utils.ET_DecodeVars(pDatasrcpath)

                            pDatatype = UsedInGP.ET_DatasourceTypeDetail(pDatasrcpath)
                            ' The output schema is described only when ET_DatasourceTypeDetail
                            ' recognises the path, i.e. returns a non-empty type.
                            If Not (pDatatype = String.Empty) Then

                                Dim pClone As IClone
                                Dim pDETable As IDETable
                                Dim pField As IFieldEdit
                                Dim pFields As IFieldsEdit
                                Dim pIndex As Long
                                Dim pOutputFC As IGPValue
                                Dim pDEFeatureClass As IDEFeatureClass
                                Dim pT As IGPParameter
                                Dim pGTypeValue As IGPValue
                                Dim pGType As String

                                ' The Fields collection is new and empty, so each FindField below
                                ' returns -1 and all three fields are added on every pass.
                                pFields = New Fields
                                pIndex = pFields.FindField("Shape")
                                If pIndex = -1 Then
                                    pField = New Field
                                    pField.Name = "Shape"
                                    pField.Type = esriFieldType.esriFieldTypeGeometry
                                    pFields.AddField(pField)
                                End If

                                pIndex = pFields.FindField("ET_ID")
                                If pIndex = -1 Then
                                    pField = New Field
                                    pField.Name = "ET_ID"
                                    pField.Type = esriFieldType.esriFieldTypeInteger
                                    pFields.AddField(pField)
                                End If

                                pIndex = pFields.FindField("ET_Index")
                                If pIndex = -1 Then
                                    pField = New Field
                                    pField.Name = "ET_Index"
                                    pField.Type = esriFieldType.esriFieldTypeDouble
                                    pFields.AddField(pField)
                                End If


                                ' The output value is cloned, changed on the copy and packed back,
                                ' so the description is rebuilt from the current value each time.
                                pClone = pGPValue
                                pOutputFC = pClone.Clone
                                pDEFeatureClass = pOutputFC

                                ' The grid type is read straight from index 1 of the current
                                ' values, so the shape type follows the user's choice within the
                                ' same pass.
                                pT = paramvalues.Element(1)
                                pGTypeValue = pGPUtilities.UnpackGPValue(pT)
                                pGType = pGTypeValue.GetAsText

                                ' A grid type other than the two known strings leaves the shape
                                ' type as it was on the cloned value.
                                If pGType = "Polyline" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                                ElseIf pGType = "Polygon" Then
                                    pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                                End If
                                pDETable = pDEFeatureClass

                                ' Giving the output this schema lets later tools in a model see
                                ' Shape, ET_ID and ET_Index before the tool runs.
                                pDETable.Fields = pFields
                                pOutputFC = pDETable
                                ' Packing writes the described output back into the edit parameter
                                ' the host reads.
                                pGPUtilities.PackGPValue(pOutputFC, pEditGPParam)

                            End If
                        Case 1 ' grid type

                        Case 2 ' Cell Size x
                            ' GetAsText returns a string that VB converts to a number for this
                            ' comparison: "-2.5" gives an error replacing the message for this
                            ' index, while "0" passes.
                            If pGPValue.GetAsText < 0 Then
                                pMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                        Case 3 ' Cell Size Y
                            If pGPValue.GetAsText < 0 Then
                                pMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                        Case 4 ' Columns
                            If pGPValue.GetAsText < 0 Then
                                pMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                        Case 5 ' Rows
                            If pGPValue.GetAsText < 0 Then
                                pMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                        Case 6 ' Use Origin from Layer

                        ' Origins are filled only while this index is processed with a non-empty
                        ' layer; ticking the flag without a layer leaves the typed origins alone.
                        Case 7 ' Origin Layer
                            If Not pGPValue.IsEmpty Then
                                Dim pfClass As IFeatureClass = Nothing
                                Dim pGeoDS As IGeoDataset
                                Dim pExtent As IEnvelope

                                ' The feature layer is decoded to its feature class, whose
                                ' IGeoDataset extent supplies the corner.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pfClass, Nothing)

                                pGeoDS = pfClass
                                pExtent = pGeoDS.Extent

                                'set defaults here
                                'origin X
                                Dim pOriginX As IGPParameter
                                Dim pOriginY As IGPParameter
                                Dim pUseOriginXY As Boolean
                                Dim pGPValOriginX As IGPValue
                                Dim pGPValOriginY As IGPValue


                                ' The origin parameters are taken from paramvalues by index, so
                                ' writing into them changes what the dialog shows.
                                pOriginX = paramvalues.Element(8)
                                pOriginY = paramvalues.Element(9)
                                Dim pGPUseOriginValue As IGPParameter
                                Dim pUseOriginGPValue As IGPValue
                                Dim pGPValUseOriginXY As IGPBoolean
                                Dim pUseOrig As Boolean

                                ' The flag at index 6 is unpacked and read as a GPBoolean to
                                ' decide whether the corner overwrites the origins.
                                pGPUseOriginValue = paramvalues.Element(6)
                                pUseOriginGPValue = pGPUtilities.UnpackGPValue(pGPUseOriginValue)
                                pGPValUseOriginXY = pUseOriginGPValue
                                pUseOriginXY = pGPValUseOriginXY.Value
                                pUseOrig = False
                                If pUseOriginXY = True Then pUseOrig = True

                                If pUseOrig Then
                                    pGPValOriginX = pGPUtilities.UnpackGPValue(pOriginX)
                                    pGPValOriginY = pGPUtilities.UnpackGPValue(pOriginY)

                                    ' The extent's lower-left corner becomes the origin; an extent
                                    ' starting at X 1000.5, Y 200 writes "1000.5" and "200" into
                                    ' indices 8 and 9.
                                    pGPValOriginX.SetAsText(pExtent.LowerLeft.X.ToString)
                                    pGPValOriginY.SetAsText(pExtent.LowerLeft.Y.ToString)
                                    pGPUtilities.PackGPValue(pGPValOriginX, pOriginX)
                                    pGPUtilities.PackGPValue(pGPValOriginY, pOriginY)
                                    ' Validation runs again after the origin values are packed, and
                                    ' the origin messages are taken from it so they describe the
                                    ' origins just filled in rather than the values typed before.
                                    Dim pOriginMessages As IGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                    ' Only the origin messages are swapped, so messages already
                                    ' set for the other indices in this pass are kept.
                                    pMessages.Replace(8, pOriginMessages.GetMessage(8))
                                    pMessages.Replace(9, pOriginMessages.GetMessage(9))
                                End If
                            End If 'If Not pGPValue.IsEmpty Then
                        Case 8 ' Origin X
                        Case 9 ' Origin Y

                    End Select

                End If
            Next

            ' Messages are returned even when no custom check fired, carrying whatever
            ' InternalValidate reported.
            IGPFunction_Validate = pMessages
        Catch ex As Exception
            ' Any exception is added as an error and the messages are still returned, so the host
            ' shows the failure instead of the call failing.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            IGPFunction_Validate = pMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads each parameter by the same indices as ParameterInfo, unpacking model variables, then
    ''' builds and runs the command line.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pSR As ISpatialReference = Nothing
        Dim lfW As Double
        Dim lfH As Double
        Dim leftX As Double = 0
        Dim bottomY As Double = 0
        Dim pRows As Integer
        Dim pColumns As Integer
        Dim pFeatureClass As IFeatureClass = Nothing

        Try
            pArray = paramvalues
            Dim pGPParam As IGPParameter
            Dim pSavePath As String
            Dim pFeatureType As String
            Dim pOk As Boolean

            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Values coming from a model may be variables; each read below unpacks them in the
            ' same way before use.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pSavePath = pGPValue.GetAsText()

            Dim pGPToolEnviroment As IGeoProcessorSettings
            pGPToolEnviroment = envMgr


            ' The existing output is settled before any other value is read: with overwrite on, it
            ' is deleted after a warning; otherwise an error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPToolEnviroment.OverwriteOutput = True Then
                    message.AddWarning(pSavePath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pSavePath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            'type
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pFeatureType = pGPValue.GetAsText()
            ' Any grid type other than the two accepted strings, including empty, becomes
            ' "Polygon".
            If (pFeatureType = "Polygon") Or (pFeatureType = "Polyline") Then
            Else
                pFeatureType = "Polygon"
            End If


            'CellsizeX
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The text is converted implicitly to Double; text that is not numeric throws and
            ' lands in the Catch below.
            lfW = pGPValue.GetAsText()


            'CellsizeY
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If Not pGPValue.IsEmpty Then
                lfH = pGPValue.GetAsText()
            Else
                ' With no Y size, the cells are square: an X size of 25 gives 25 for both.
                lfH = lfW
            End If


            'Columns
            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The column text is converted implicitly to Integer, in the same way as the row count
            ' below.
            pColumns = pGPValue.GetAsText()

            'Rows
            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pRows = pGPValue.GetAsText()

            'use layer
            Dim pGPUselayer As IGPBoolean
            pGPParam = pArray.Element(6)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The flag is read as a GPBoolean; its Value decides whether the layer may supply the
            ' origin.
            pGPUselayer = pGPValue
            pOk = pGPUselayer.Value


            'layer
            pGPParam = pArray.Element(7)
            pGPValue = pGPParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The layer is decoded whenever one is given, so its path reaches the command line
            ' even when the flag is off.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
            End If

            Dim pLayer As Boolean = False

            ' The origin comes from the layer only when the flag is on and a feature class was
            ' decoded; pLayer records which source was used.
            If pOk Then
                'layer
                If Not pFeatureClass Is Nothing Then
                    Dim pGeoDS As IGeoDataset
                    Dim pExtent As IEnvelope
                    pGeoDS = pFeatureClass
                    pExtent = pGeoDS.Extent
                    ' Only the lower-left corner of the extent is taken; the grid size itself
                    ' still comes from the cell sizes and counts.
                    leftX = pExtent.LowerLeft.X
                    bottomY = pExtent.LowerLeft.Y
                    pLayer = True
                End If
            End If

            ' Otherwise the typed origins are used; for example, the flag on with no layer still
            ' reads indices 8 and 9.
            If pLayer = False Then
                'origin X
                pGPParam = pArray.Element(8)
                pGPValue = pGPParam.Value
                If TypeOf (pGPValue) Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If
                leftX = pGPValue.GetAsText()

                'origin Y
                pGPParam = pArray.Element(9)
                pGPValue = pGPParam.Value
                If TypeOf (pGPValue) Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If
                bottomY = pGPValue.GetAsText()
            End If

            Dim messagetext As String = "Check log file for details."
            Dim pToolName As String = "VectorGridOrigin"
            Dim infcFC As String = ""
            If Not pFeatureClass Is Nothing Then
                ' Paths are wrapped in double quotes so spaces inside them stay inside one token;
                ' with no layer this token is empty, leaving two adjacent spaces.
                infcFC = Chr(34) + UsedInGP.ET_GetDatasetPath(pFeatureClass) + Chr(34)
            End If
            Dim outfcFC As String = Chr(34) + pSavePath + Chr(34)

            ' Token order is tool name, output, type, width, height, columns, rows, layer flag,
            ' layer path, X, Y; for example: VectorGridOrigin "C:\g.shp" Polygon 100 100 5 3 False
            ' 0 0. CStr formats numbers with the current culture.
            Dim pToolPath As String = pToolName + " " + outfcFC + " " + pFeatureType + " " + CStr(lfW) + " " + CStr(lfH) _
                + " " + CStr(pColumns) + " " + CStr(pRows) + " " + CStr(pLayer) + " " + infcFC _
                + " " + CStr(leftX) + " " + CStr(bottomY) ' whole command line

            Dim pLogMessage As String = "   xxx"

            Dim pResult As Boolean = False

            ' The full command line is logged before it runs, so it can be found in the log even
            ' when the run fails.
            ETLogs.ETO_WriteLogEntry(pToolPath, pLogMessage, False)

            ' LORBEVAN_RunFunction does the actual work; only its Boolean result is checked here.
            pResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pToolPath)
            If pResult = False Then
                message.AddError(2, "Error occured in " + pToolName + messagetext)
            End If
        Catch
            ' Any exception while reading values or running is reported as an error with its
            ' description, and the sub returns normally.
            message.AddError(2, "Vector Grid error: " & Err.Description)
        End Try
    End Sub
End Class
