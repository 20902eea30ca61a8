' Defines an eleven-parameter tile tool for the geoprocessing framework, checks the entered
' values, and hands the tile settings to LORBEVAN_RunFunction as one command line. ParameterInfo
' builds the parameter definitions. Validate caches those definitions in pArray and runs the
' framework's own validation. It then adds its own checks by index: it gives the output a polygon
' schema, rejects negative counts and sizes, and copies the reference layer's lower-left corner
' into the X and Y origin when asked. Execute reads the runtime values in the same order, applies
' defaults, and builds, logs and runs the command. The pArray and pGPValue fields are shared by
' Validate and Execute, and each call overwrites them.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.Win32

Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ZENDADEX.UsedInGP
Imports ZENDADEX.ETLogs
Imports ZENDADEX.ETDateTime

''' <summary>
''' Geoprocessing tool that checks and collects eleven positional parameters and passes them as one
''' command string to LORBEVAN_RunFunction. Validate and Execute read parameters by index (0 to 10), so
''' that order must match ParameterInfo.
''' </summary>
Public Class LORBEVANCreateTilesOrigin
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground
    ''' <summary>
    ''' Holds whichever value was unpacked last. Validate and Execute both reassign it for each
    ''' parameter, so its content has no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this with the parameter definitions only while it is Nothing. Execute
    ''' replaces it with that run's parameter values, and a later Validate then uses whatever the
    ''' field holds as is.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities object per tool instance, shared by the unpack, pack, validate, exists, delete
    ''' and layer-decode calls below.
    ''' </summary>
    Private pGPUtilities As esri.arcgis.geoprocessing.gputilities = New esri.arcgis.geoprocessing.gputilities

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ET_AllowBackground on every read; the setter below discards
            ' the value, so the host cannot change this flag.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Tiles Origin"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim ArrayNames As Integer = 122
            ' The integer is passed unchanged to CreateFunctionNames, which builds the name object
            ' the framework uses to find this tool.
            Return LORBEVANUtils.CreateFunctionNames(ArrayNames)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1040
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up next to the running assembly, so the .chm must be
            ' deployed in the same folder.
            Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANCreateTilesOrigin.xml"
        End Get
    End Property


    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANCreateTilesOrigin"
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
        ' No license check is made; the tool reports itself licensed in every case.
        Return True
    End Function


    ''' <summary>
    ''' The order of the pArray.Add calls below fixes the index of each parameter, and Validate,
    ''' Execute and the command string all rely on those indexes.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim pPar As IGPParameterEdit
            Dim pArray As IArray
            Try
                pArray = New ESRI.ArcGIS.esriSystem.Array

                'Output parameters
                '-------------------------'
                'Param 0
                pPar = New GPParameter
                pPar.DataType = New DEFeatureClassType
                ' The output holds a DEFeatureClass value, so Validate can later cast a clone of
                ' it to IDEFeatureClass and IDETable.
                pPar.Value = New DEFeatureClass

                '-------------------------'
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                pPar.DisplayName = "Output Feature Class"
                pPar.Enabled = True
                pPar.Name = "out_feature_class"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pPar)
                'End of Param 0

                pPar = New GPParameter
                pPar.DataType = New GPStringType
                pPar.Value = New GPString
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Shape type"
                pPar.Enabled = True
                pPar.Name = "shape_type"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                Dim pSTDomain3 As IGPCodedValueDomain
                pSTDomain3 = New GPCodedValueDomain
                pSTDomain3.AddStringCode("Hexagon", "Hexagon")
                pSTDomain3.AddStringCode("Square", "Square")
                pSTDomain3.AddStringCode("Triangle", "Triangle")
                ' The coded domain limits the dialog to these three choices. A value arriving as
                ' plain text, for example through a model variable, is still checked again in
                ' Execute.
                pPar.Domain = CType(pSTDomain3, ESRI.ArcGIS.Geodatabase.IGPDomain)
                pArray.Add(pPar)

                pPar = New GPParameter
                ' Column and row counts are long integers. Validate rejects only negative values,
                ' so zero is accepted.
                pPar.DataType = New GPLongType
                pPar.Value = New GPLong
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Number Columns"
                pPar.Enabled = True
                pPar.Name = "number_Columns"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPLongType
                pPar.Value = New GPLong
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Number Rows"
                pPar.Enabled = True
                pPar.Name = "number_Rows"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPStringType
                pPar.Value = New GPString
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Size represents"
                pPar.Enabled = True
                pPar.Name = "Size_represents"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                Dim pSTDomain4 As IGPCodedValueDomain
                pSTDomain4 = New GPCodedValueDomain
                pSTDomain4.AddStringCode("RadiusIn", "RadiusIn")
                pSTDomain4.AddStringCode("RadiusOut", "RadiusOut")
                pSTDomain4.AddStringCode("Side", "Side")
                pPar.Domain = CType(pSTDomain4, ESRI.ArcGIS.Geodatabase.IGPDomain)
                ' These choices say how Size is measured. Execute falls back to Side for any other
                ' text.
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPDoubleType
                pPar.Value = New GPDouble
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Size"
                pPar.Enabled = True
                pPar.Name = "Size"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPStringType
                pPar.Value = New GPString
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Orientation"
                pPar.Enabled = True
                pPar.Name = "Orientation"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                Dim pSTDomain5 As IGPCodedValueDomain
                pSTDomain5 = New GPCodedValueDomain
                pSTDomain5.AddStringCode("Flat", "Flat")
                pSTDomain5.AddStringCode("Pointy", "Pointy")
                pPar.Domain = CType(pSTDomain5, ESRI.ArcGIS.Geodatabase.IGPDomain)
                ' Execute replaces any orientation other than Flat or Pointy with Flat.
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPBooleanType
                pPar.Value = New GPBoolean
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Origin from Reference Layer"
                pPar.Enabled = True
                pPar.Name = "origin_from_ref"
                ' This flag has an effect only when a reference dataset is also given; on its own
                ' it changes nothing.
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPFeatureLayerType
                pPar.Value = New GPFeatureLayer
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Reference Dataset"
                pPar.Enabled = True
                pPar.Name = "Reference_Dataset"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPDoubleType
                pPar.Value = New GPDouble
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "X origin"
                pPar.Enabled = True
                pPar.Name = "X_origin"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                ' X and Y origin are optional because Validate and Execute can take them from the
                ' reference layer's extent instead.
                pArray.Add(pPar)

                pPar = New GPParameter
                pPar.DataType = New GPDoubleType
                pPar.Value = New GPDouble
                pPar.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                pPar.DisplayName = "Y origin"
                pPar.Enabled = True
                pPar.Name = "Y_origin"
                pPar.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pPar)


                Return pArray
            Catch
                ' If any step of building the definitions fails, the result is Nothing rather than
                ' a partly filled array.
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages
        pGPMessages = New GPMessages
        Try
            ' The definitions are built once and kept in the field for later Validate calls.
            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate returns one message per parameter, in the same order as
            ' paramvalues. The loop below overwrites single entries of that set by index.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pParameter As esri.arcgis.geoprocessing.IGPParameter
            Dim pGPParameter As esri.arcgis.geoprocessing.IGPParameter
            Dim pGPMessage As esri.arcgis.geodatabase.IGPMessage

            ' The loop count comes from the definitions, so paramvalues must hold at least as many
            ' elements, eleven here.
            For i = 0 To pArray.Count - 1
                pParameter = pArray.Element(i)
                pGPParameter = paramvalues.Element(i)
                ' Get the value that has been input for this parameter
                pGPValue = pGPUtilities.UnpackGPValue(pGPParameter)

                ' Get the corresponding GPMessage
                pGPMessage = pGPMessages.GetMessage(i)

                'If this parameter has a value then check the value
                If Not pGPValue.IsEmpty Then
                    ' Index 0 is the output. Its value is rewritten so that the framework sees the
                    ' schema the tool will create.
                    If i = 0 Then
                        Dim ParamText As String
                        ParamText = pGPValue.GetAsText
                        If ParamText.Contains("%") Then
                            ' Variables marked with % are expanded before the data source type is
                            ' looked up, so a path built from variables is judged by its real
                            ' value.
                            ParamText = ET_DecodeVars(ParamText)
                        End If

                        Dim InputType As String
                        InputType = UsedInGP.ET_DatasourceTypeDetail(ParamText)

                        ' When ET_DatasourceTypeDetail returns an empty string, no schema is
                        ' attached and the output value is left as entered.
                        If Not InputType = String.Empty Then
                            Dim pFieldsEdit As IFieldsEdit
                            pFieldsEdit = New Fields
                            Dim pField As IFieldEdit
                            Dim lngIdx As Long 'index of field
                            ' The fields collection was just created and is empty, so each
                            ' FindField call here returns -1 and all three fields are always
                            ' added.
                            lngIdx = pFieldsEdit.FindField("Shape")

                            If lngIdx = -1 Then
                                pField = New Field
                                pField.Name = "Shape"
                                pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry
                                pFieldsEdit.AddField(pField)
                            End If

                            lngIdx = pFieldsEdit.FindField("ET_ID")

                            If lngIdx = -1 Then
                                pField = New Field
                                pField.Name = "ET_ID"
                                pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeInteger
                                pFieldsEdit.AddField(pField)
                            End If

                            lngIdx = pFieldsEdit.FindField("ET_Index")
                            If lngIdx = -1 Then
                                pField = New Field
                                pField.Name = "ET_Index"
                                pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeDouble
                                pFieldsEdit.AddField(pField)
                            End If

                            Dim cloneValue As IClone
                            cloneValue = pGPValue
                            Dim newGPValue As IGPValue
                            ' The edits go to a clone, so the value object held by the dialog is
                            ' never changed in place; only the packed clone replaces it.
                            newGPValue = cloneValue.Clone
                            Dim pFC As IDEFeatureClass
                            pFC = newGPValue
                            ' The output is declared as polygons with Shape, ET_ID and ET_Index
                            ' fields, so later tools in a model can see that schema before the
                            ' tool runs.
                            pFC.ShapeType = esriGeometryType.esriGeometryPolygon
                            Dim pTable As IDETable
                            pTable = pFC
                            pTable.Fields = pFieldsEdit

                            newGPValue = pTable
                            ' PackGPValue writes the edited clone back into the parameter object
                            ' in paramvalues.
                            pGPUtilities.PackGPValue(newGPValue, pGPParameter)
                        End If

                    ElseIf i = 1 Then
                        'Tile type


                    ElseIf i = 2 Then 'Cols
                        ' The text is converted to Double, so any non-numeric text throws and goes
                        ' to the Catch below. For example, -3 replaces this parameter's message
                        ' with an error, while 0 passes.
                        If CType(pGPValue.GetAsText, Double) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                        End If

                    ElseIf i = 3 Then 'Rows
                        If CType(pGPValue.GetAsText, Double) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 4 Then  'size representation
                        'nothing here
                    ElseIf i = 5 Then  'size
                        If CType(pGPValue.GetAsText, Double) < 0 Then
                            pGPMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 6 Then  'orientation
                        'nothing here
                    ElseIf i = 7 Then  'origin_from_ref
                        'nothing here
                    ElseIf i = 8 Then  'Reference_Dataset

                        If Not pGPValue.IsEmpty Then
                            Dim pFeatureClass As IFeatureClass = Nothing
                            ' DecodeFeatureLayer fills pFeatureClass through its by-reference
                            ' argument; the extent below is read from that class.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

                            Dim pGeodataset As IGeoDataset
                            pGeodataset = pFeatureClass
                            Dim pEnvelope As IEnvelope
                            ' The full extent of the reference class gives the origin. For an
                            ' extent from X 500 to 900 and Y 200 to 600, the lower-left corner is
                            ' (500, 200).
                            pEnvelope = pGeodataset.Extent


                            Dim pXgpParam As esri.arcgis.geoprocessing.IGPParameter
                            ' Parameters 9, 10 and 7 are read by fixed position, so this branch
                            ' depends on that order in ParameterInfo.
                            pXgpParam = paramvalues.Element(9)
                            Dim pYgpParam As esri.arcgis.geoprocessing.IGPParameter
                            pYgpParam = paramvalues.Element(10)

                            Dim uOriginFromFC As esri.arcgis.geoprocessing.IGPParameter
                            uOriginFromFC = paramvalues.Element(7)
                            Dim vOriginFromFC As IGPValue
                            vOriginFromFC = pGPUtilities.UnpackGPValue(uOriginFromFC)
                            Dim gvOrigin As IGPBoolean
                            ' The unpacked value is cast to IGPBoolean. A value of another type
                            ' throws and ends in the Catch below.
                            gvOrigin = vOriginFromFC
                            Dim bOrigin As Boolean
                            bOrigin = gvOrigin.Value
                            Dim bUseOrigin As Boolean = False
                            If bOrigin = True Then
                                bUseOrigin = True
                            End If

                            ' The origin is filled only when the flag is set. Otherwise any X and
                            ' Y the user typed are left as they are.
                            If bUseOrigin = True Then
                                Dim pXVal As IGPValue = Nothing
                                Dim pYVal As IGPValue = Nothing

                                pXVal = pGPUtilities.UnpackGPValue(pXgpParam)
                                pYVal = pGPUtilities.UnpackGPValue(pYgpParam)
                                ' The corner coordinates are written as text produced by
                                ' Double.ToString, which uses the current culture's number format.
                                pXVal.SetAsText(pEnvelope.LowerLeft.X.ToString)
                                pYVal.SetAsText(pEnvelope.LowerLeft.Y.ToString)

                                ' Packing the values back makes the dialog show the new origin and
                                ' makes Execute read it when it falls back to parameters 9 and 10.
                                pGPUtilities.PackGPValue(pXVal, pXgpParam)
                                pGPUtilities.PackGPValue(pYVal, pYgpParam)

                                ' Validation runs again after the X and Y values change. Only the
                                ' X and Y origin messages are taken from it; the rest of the
                                ' message set built so far stays.
                                Dim pOriginMessages As IGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                pGPMessages.Replace(9, pOriginMessages.GetMessage(9))
                                pGPMessages.Replace(10, pOriginMessages.GetMessage(10))

                            End If
                        End If
                    ElseIf i = 9 Then  'Xorigin
                        'nothing here
                    ElseIf i = 10 Then  'Yorigin
                        'nothing here
                    End If
                End If
            Next
            ' The returned set holds one message per parameter, so the dialog can mark errors next
            ' to the field they belong to.
            Return pGPMessages
        Catch
            ' The VB Err object holds the description of the exception caught here. It is added as
            ' an extra error rather than replacing a parameter's message.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads every parameter, unpacks model variables and resets unknown choice values to defaults.
    ''' It then builds a single command string and passes it to LORBEVAN_RunFunction.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim pSR As ISpatialReference
            pSR = Nothing

            Dim pGPParam As IGPParameter
            ' From here the field holds the runtime values, so every Element call below reads what
            ' the user or model supplied.
            pArray = paramvalues

            'out_feature_class
            pGPParam = pArray.Element(0)
            pGPValue = pGPParam.Value

            ' A model variable wraps the real value, so it is unpacked first. Each parameter below
            ' follows the same pattern.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim Output As String
            Output = pGPValue.GetAsText

            Dim geoPro As IGeoProcessorSettings
            geoPro = envMgr

            ' The environment manager is cast to IGeoProcessorSettings to read the overwrite
            ' option. An existing output is deleted first when overwrite is on; otherwise the run
            ' stops with an error before anything is created.
            If pGPUtilities.Exists(pGPValue) Then
                If geoPro.OverwriteOutput = True Then
                    message.AddWarning(Output & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, Output & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            'shape_type
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim TT As String
            TT = pGPValue.GetAsText

            ' The check ignores case, but valid text keeps its case in the command. For example,
            ' HEXAGON passes through as HEXAGON, while Circle becomes Square.
            If LCase(TT) = "triangle" Or LCase(TT) = "square" Or LCase(TT) = "hexagon" Then
            Else
                TT = "Square"
            End If

            'number_Columns
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim Columns As Integer
            ' The text is converted to Integer implicitly. Non-numeric text throws to the Catch
            ' below, and a fractional value such as 2.5 is rounded by VB's conversion rules,
            ' giving 2.
            Columns = pGPValue.GetAsText

            'number_Rows
            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim Rows As Integer
            Rows = pGPValue.GetAsText

            'Size_represents
            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim SizeRepresents As String
            SizeRepresents = pGPValue.GetAsText

            ' An unrecognised size meaning is replaced with Side, compared without regard to case
            ' like the other choices.
            If LCase(SizeRepresents) = "radiusin" Or LCase(SizeRepresents) = "radiusout" Or LCase(SizeRepresents) = "side" Then
            Else
                SizeRepresents = "Side"
            End If

            'Size
            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sSize As Double
            ' Unlike the column and row counts, Size is checked with IsNumeric, so bad text ends
            ' the run with a clear error instead of an exception.
            If IsNumeric(pGPValue.GetAsText) Then
                sSize = pGPValue.GetAsText
            Else
                message.AddError(2, "Numeric input required for Size")
                Return
            End If

            'Orientation
            pGPParam = pArray.Element(6)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim sOrientation As String
            sOrientation = pGPValue.GetAsText

            If LCase(sOrientation) = "flat" Or LCase(sOrientation) = "pointy" Then
            Else
                sOrientation = "Flat"
            End If

            'origin_from_ref
            pGPParam = pArray.Element(7)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim gvOrigin As IGPBoolean
            ' The origin flag must unpack to a boolean value; if it does not, the cast throws and
            ' the Catch reports the failure.
            gvOrigin = pGPValue
            Dim bOrigin As Boolean
            bOrigin = gvOrigin.Value

            'Reference_Dataset
            pGPParam = pArray.Element(8)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pRefFC As IFeatureClass = Nothing

            ' With no reference dataset, pRefFC stays Nothing, and both the extent origin and the
            ' quoted path below are skipped.
            If Not pGPValue.IsEmpty Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFC, Nothing)
            End If

            Dim dXOrigin As Double
            Dim dYOrigin As Double

            Dim bBoxCheck As Boolean
            bBoxCheck = False

            ' The extent is used only when the flag is set and a reference class was decoded.
            ' bBoxCheck records whether that happened.
            If bOrigin = True Then
                If Not pRefFC Is Nothing Then
                    Dim pGdataSet As IGeoDataset
                    pGdataSet = pRefFC
                    Dim pEnvelope As IEnvelope
                    pEnvelope = pGdataSet.Extent
                    dXOrigin = pEnvelope.LowerLeft.X
                    dYOrigin = pEnvelope.LowerLeft.Y
                    bBoxCheck = True
                End If
            End If

            ' Otherwise the typed X and Y origin are used. Their text must convert to Double or
            ' the Catch ends the run.
            If bBoxCheck = False Then
                pGPParam = pArray.Element(9)
                pGPValue = pGPParam.Value
                If TypeOf pGPValue Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If
                dXOrigin = pGPValue.GetAsText

                pGPParam = pArray.Element(10)
                pGPValue = pGPParam.Value
                If TypeOf pGPValue Is IGPVariable Then
                    pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
                End If
                dYOrigin = pGPValue.GetAsText
            End If


            Dim ErrorMsg As String
            ErrorMsg = "Check log file for details."

            'CreateTilesOrigin <out_feature_class> <shape_type> <number_Columns> <number_Rows> <Size_represents> <Size> <Orientation> <origin_from_ref> <Reference_Dataset> <XOrigin> <YOrigin>

            Dim Argument As String
            Dim Statement As String
            ' The command's first token names the operation, followed by the arguments in the
            ' order shown in the comment above.
            Statement = "CreateTilesOrigin"

            Dim pDTPath As String
            pDTPath = ""

            If Not pRefFC Is Nothing Then
                ' The reference path is wrapped in quotes so that spaces in it survive splitting.
                ' Without a reference layer this stays empty, leaving two adjacent spaces in that
                ' slot.
                pDTPath = """" & ET_GetDatasetPath(pRefFC) & """"
            End If
            Dim QuotedOutput As String
            QuotedOutput = """" & Output & """"
            ' bBoxCheck, not the raw flag, is sent, so the command says True only when the extent
            ' was actually used. For example: CreateTilesOrigin "out.shp" Hexagon 10 5 Side 100
            ' Flat True "ref.shp" 500 200.
            Argument = Statement & " " & QuotedOutput & " " & TT & " " & Columns & " " & Rows & " " & SizeRepresents & " " & sSize & " " & sOrientation & " " & bBoxCheck & " " & pDTPath & " " & dXOrigin & " " & dYOrigin

            ' The full command is written to the log before it runs, so a failed run can be traced
            ' from the log file.
            ETO_WriteLogEntry(Argument, "   xxx", False)

            Dim iReturn As Boolean
            ' LORBEVAN_RunFunction returns False on failure. That adds an error here but does not
            ' throw, so the sub still ends normally.
            iReturn = LORBEVAN_RunFunction(Argument)

            If iReturn = False Then
                message.AddError(2, "Error occured in " & Statement & ErrorMsg)
            End If


        Catch ex As Exception
            ' Any exception thrown while reading, converting or running the parameters is reported
            ' as one error, with the description taken from the VB Err object.
            message.AddError(2, "Vector Grid error: " & Err.Description)
            Return
        End Try
    End Sub
End Class
