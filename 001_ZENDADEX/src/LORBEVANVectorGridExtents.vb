' Defines a geoprocessing tool that builds a vector grid over an extent by handing its parameters
' to a shared command runner. ParameterInfo declares seven parameters by position, and Validate
' and Execute both read them back by the same indexes 0 to 6. Validate sets the output feature
' class schema from the grid type, rejects negative cell sizes and, when the reference flag is
' set, fills the extent from the reference layer. Execute clears or refuses an existing output,
' applies defaults, joins every value into one argument string and reports a failed run as an
' error. The fields pArray and pGPValue are shared between these calls.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
''' <summary>
''' Implementing IGPToolBackground lets the geoprocessing framework ask this tool whether it may run
''' in the background, alongside the IGPFunction members.
''' </summary>
Public Class LORBEVANVectorGridExtents
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value being examined. Validate and Execute overwrite it for each
    ''' parameter, so it carries nothing useful from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this once from ParameterInfo and then reuses it as the parameter definition
    ''' list. Execute replaces it with the runtime parameter values, so a later Validate on the same
    ''' instance uses those values instead of rebuilding the definitions.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance serves all unpacking, packing, existence checks, deletion and layer
    ''' decoding in this class.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ET_AllowBackground each time it is read. The setter below
            ' ignores the assigned value, so setting this property has no effect.
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Vector Grid Extents"
        End Get
    End Property
    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            FullName = LORBEVANUtils.CreateFunctionNames(64)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = 1151
        End Get
    End Property
    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is resolved from the running application's directory, so the .chm has
            ' to sit in the same folder.
            HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANVectorGridExtents.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Name = "LORBEVANVectorGridExtents"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property
    Private Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made, so the tool always reports itself as available.
        IsLicensed = True
    End Function
    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim ipArray As IArray
            ' The order of Add calls sets the parameter indexes that Validate and Execute use
            ' directly. Inserting or reordering a parameter here shifts every index there. Any
            ' exception while building the list returns Nothing rather than a partial list.
            Try
                ipArray = New ArrayClass
                Dim ipParameter As IGPParameterEdit
                ipParameter = New GPParameterClass
                ' The output is declared as a feature class data element. Validate later replaces
                ' its fields and shape type.
                ipParameter.DataType = New DEFeatureClassType
                ipParameter.Value = New DEFeatureClass
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                ipParameter.DisplayName = "Output Feature Class"
                ipParameter.Enabled = True
                ipParameter.Name = "out_feature_class"
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(ipParameter)
                '0
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPStringType
                ipParameter.Value = New GPString
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "Grid type"
                ipParameter.Enabled = True
                ipParameter.Name = "grid_type"
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim ipCodedValueDomain As IGPCodedValueDomain
                ' The coded value domain limits the grid type to the two strings that Validate and
                ' Execute compare against.
                ipCodedValueDomain = New GPCodedValueDomain
                ipCodedValueDomain.AddStringCode("Polygon", "Polygon")
                ipCodedValueDomain.AddStringCode("Polyline", "Polyline")
                ipParameter.Domain = ipCodedValueDomain
                ipArray.Add(ipParameter)
                '1
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPDoubleType
                ipParameter.Value = New GPDouble
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "X Cell Size"
                ipParameter.Enabled = True
                ipParameter.Name = "X_Cell_Size"
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(ipParameter)
                '2
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPDoubleType
                ipParameter.Value = New GPDouble
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "Y Cell Size"
                ipParameter.Enabled = True
                ipParameter.Name = "Y_Cell_Size"
                ' Optional. When it is left empty, Execute uses the X cell size for Y as well.
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ipArray.Add(ipParameter)
                '3
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPBooleanType
                ipParameter.Value = New GPBoolean
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "Extents from Reference Layer"
                ipParameter.Enabled = True
                ipParameter.Name = "extents_from_ref"
                ' The flag only has an effect in Validate when parameter 5 also names an existing
                ' layer.
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ipArray.Add(ipParameter)
                '4
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPFeatureLayerType
                ipParameter.Value = New GPFeatureLayer
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "Reference Dataset"
                ipParameter.Enabled = True
                ipParameter.Name = "Reference_Dataset"
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ipArray.Add(ipParameter)
                '5
                ipParameter = New GPParameterClass
                ipParameter.DataType = New GPEnvelopeType
                ipParameter.Value = New GPEnvelope
                ipParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                ipParameter.DisplayName = "Extent"
                ipParameter.Enabled = True
                ipParameter.Name = "Extent"
                ' Required, but Validate can fill it from the reference layer's extent when the
                ' flag is set.
                ipParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ipArray.Add(ipParameter)
                '6
                ParameterInfo = ipArray
            Catch
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim pParameter, pParameterValue As IGPParameter, pMessage As IGPMessage
        Try
            If pArray Is Nothing Then pArray = Me.ParameterInfo
            ' Standard validation runs first. The tool's own checks then overwrite entries in this
            ' message set by index, so message i always belongs to parameter i.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i As Integer = 0 To pArray.Count - 1 'we dont check the envelope
                pParameter = pArray.Element(i)
                pParameterValue = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParameterValue)
                pMessage = pMessages.GetMessage(i)
                ' Empty values skip every custom check. Errors for missing required values come
                ' from InternalValidate.
                If Not pGPValue.IsEmpty Then

                    If i = 0 Then
                        Dim sPath As String
                        Dim sDatasourceType As String
                        sPath = pGPValue.GetAsText
                        ' Paths containing % are passed through ET_DecodeVars before their data
                        ' source type is worked out.
                        If sPath.Contains("%") Then sPath = ET_DecodeVars(sPath)
                        sDatasourceType = ET_DatasourceTypeDetail(sPath)
                        ' An empty type means the path was not recognised, and the output
                        ' parameter is left as it is.
                        If sDatasourceType <> String.Empty Then 'the path got a valid filename or table name
                            Dim pFields As IFieldsEdit
                            ' The field collection is new, so each FindField below returns -1 and
                            ' all three fields are added in the order Shape, ET_ID, ET_Index.
                            pFields = New FieldsClass
                            Dim pField As IFieldEdit
                            Dim lIndex As Long
                            lIndex = pFields.FindField("Shape")
                            If lIndex = -1 Then
                                pField = New FieldClass
                                pField.Name = "Shape"
                                pField.Type = esriFieldType.esriFieldTypeGeometry
                                pFields.AddField(pField)
                            End If
                            lIndex = pFields.FindField("ET_ID")
                            If lIndex = -1 Then
                                pField = New FieldClass
                                pField.Name = "ET_ID"
                                pField.Type = esriFieldType.esriFieldTypeInteger
                                pFields.AddField(pField)
                            End If
                            lIndex = pFields.FindField("ET_Index")
                            If lIndex = -1 Then
                                pField = New FieldClass
                                pField.Name = "ET_Index"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(pField)
                            End If

                            Dim pClone As IClone
                            pClone = pGPValue
                            Dim pOutDEFeatureClass As IDEFeatureClass
                            ' The schema is changed on a clone of the output element, and that
                            ' clone is packed back into the parameter at the end of this block.
                            pOutDEFeatureClass = pClone.Clone

                            Dim sGeometry As String
                            Dim pGeometryParameter As IGPParameter
                            pGeometryParameter = paramvalues.Element(1)
                            Dim pValue As IGPValue
                            pValue = pGPUtilities.UnpackGPValue(pGeometryParameter)
                            sGeometry = pValue.GetAsText
                            ' Any other text leaves the shape type as it arrived on the cloned
                            ' element.
                            If sGeometry = "Polyline" Then
                                pOutDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            ElseIf sGeometry = "Polygon" Then
                                pOutDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon
                            End If
                            Dim pDETable As IDETable
                            pDETable = pOutDEFeatureClass
                            pDETable.Fields = pFields
                            pClone = pDETable
                            pGPUtilities.PackGPValue(pClone, pParameterValue)
                        End If
                    ElseIf i = 1 Then 'do not check geometry type  
                    ElseIf i = 2 Then
                        ' Zero passes this check. A value of -5 replaces this parameter's message
                        ' with the error "X Cell Size:  Negative values are not allowed!". CDbl
                        ' throws on non-numeric text, which lands in the Catch at the end of this
                        ' method.
                        If CDbl(pGPValue.GetAsText()) < 0 Then pMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                    ElseIf i = 3 Then
                        ' This is the same rule for the optional Y size. It only runs when a Y
                        ' value is given, because empty values are skipped above.
                        If CDbl(pGPValue.GetAsText()) < 0 Then pMessages.ReplaceError(i, 2, pParameter.DisplayName & ":  Negative values are not allowed!")
                    ElseIf i = 4 Then
                        'do not check datatype
                    ElseIf i = 5 Then
                        ' The extent is filled only when the reference layer exists and parameter
                        ' 4 holds True. Otherwise parameter 6 keeps whatever the user entered.
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pExtentParameter As IGPParameter
                            pExtentParameter = paramvalues.Element(6)
                            Dim pExtentFromRef As IGPParameter
                            pExtentFromRef = paramvalues.Element(4)
                            Dim pValue As IGPValue
                            pValue = pGPUtilities.UnpackGPValue(pExtentFromRef)
                            Dim pBool As IGPBoolean
                            ' The cast assumes parameter 4 holds a GPBoolean, as ParameterInfo
                            ' declares.
                            pBool = pValue
                            Dim bDo As Boolean
                            bDo = pBool.Value
                            Dim bOK As Boolean
                            bOK = False
                            If bDo = True Then bOK = True
                            If bOK = True Then
                                Dim pFeatureClass As IFeatureClass
                                pFeatureClass = Nothing
                                Dim pGeoDataset As IGeoDataset
                                ' DecodeFeatureLayer returns the layer's feature class through its
                                ' ByRef argument. Its extent is then read through IGeoDataset.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)
                                pGeoDataset = pFeatureClass
                                Dim pEnvl As IGPEnvelope
                                pEnvl = New GPEnvelopeClass
                                pEnvl.Extent = pGeoDataset.Extent
                                pValue = pEnvl
                                ' The reference layer's full extent overwrites any extent the user
                                ' typed into parameter 6.
                                pGPUtilities.PackGPValue(pValue, pExtentParameter) 'update value
                                ' Validation runs again after parameter 6 has been changed. Only
                                ' parameter 6's message is taken from it, so it is based on the
                                ' updated extent and the messages built so far stay.
                                Dim pExtentMessages As IGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                pMessages.Replace(6, pExtentMessages.GetMessage(6))
                            End If
                        End If
                    ElseIf i = 6 Then
                    End If
                End If
            Next
            Validate = pMessages
        Catch
            ' Messages already collected are kept, and the exception text is added as error code 2
            ' with the prefix EH.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pMessages
        End Try
    End Function
    ''' <summary>
    ''' Parameters are read by the same indexes as in ParameterInfo. All grid work is done by the
    ''' external runner; this method only prepares its arguments and reports the outcome.
    ''' </summary>
    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim dCellsizeX As Double
        Dim dCellsizeY As Double
        Dim pGPParameter As IGPParameter
        Dim pSR As ISpatialReference = Nothing
        Dim pEnv As IEnvelope = Nothing
        Dim pRefFLayer As IFeatureClass = Nothing
        Try
            pArray = paramvalues
            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            ' Values supplied through model variables are unwrapped to their underlying value
            ' before their text is read. The same step repeats for each parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sGrid As String
            sGrid = pGPValue.GetAsText
            Dim pSettings As IGeoProcessorSettings
            pSettings = envMgr
            ' If the output exists, the OverwriteOutput setting decides between deleting it with a
            ' warning and stopping with an error before any other parameter is read.
            If pGPUtilities.Exists(pGPValue) Then 'if output exist delete it
                If pSettings.OverwriteOutput = True Then
                    message.AddWarning(sGrid & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sGrid & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If
            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sGeometry As String
            sGeometry = pGPValue.GetAsText
            ' Any text other than the two domain values falls back to Polygon, so the runner
            ' always receives one of them.
            If sGeometry = "Polygon" Or sGeometry = "Polyline" Then
            Else
                sGeometry = "Polygon"
            End If
            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' CDbl throws on non-numeric text, which is caught at the end of this method and
            ' reported as an error.
            dCellsizeX = CDbl(pGPValue.GetAsText)
            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' An empty Y size copies X. For example, X = 100 with Y left blank gives 100 by 100
            ' cells.
            If Not pGPValue.IsEmpty Then
                dCellsizeY = CDbl(pGPValue.GetAsText)
            Else
                dCellsizeY = dCellsizeX
            End If
            pGPParameter = pArray.Element(4)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pBool As IGPBoolean
            pBool = pGPValue
            Dim bExtentFromRef As Boolean
            bExtentFromRef = pBool.Value
            pGPParameter = pArray.Element(5)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            If Not pGPValue.IsEmpty Then
                ' The reference layer is decoded only when one is given. Otherwise pRefFLayer
                ' stays Nothing and the reference slot in the arguments stays empty.
                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFLayer, Nothing)
            End If
            pGPParameter = pArray.Element(6)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dXMin As Double
            Dim dYMin As Double
            Dim dXMax As Double
            Dim dYMax As Double
            dXMin = 0
            dYMin = 0
            dXMax = 0
            dYMax = 0
            ' With no extent, all four bounds stay 0 and are passed to the runner as 0 0 0 0.
            If Not pGPValue.IsEmpty Then
                Dim pEnvGP As IGPEnvelope
                pEnvGP = pGPValue
                pEnv = pEnvGP.Extent
                dXMin = pEnv.LowerLeft.X
                dYMin = pEnv.LowerLeft.Y
                dXMax = pEnv.UpperRight.X
                dYMax = pEnv.UpperRight.Y
            End If
            Dim sWarningMessage, sGridName, sArguments, sCopyFeatureCmd As String
            sWarningMessage = "Check log file for details."
            sCopyFeatureCmd = "VectorGridExtent"
            Dim sRefFeature As String
            sRefFeature = ""
            If Not pRefFLayer Is Nothing Then
                ' The reference dataset's path is wrapped in double quotes, in the same way as the
                ' output name below.
                sRefFeature = String.Concat(Chr(34), UsedInGP.ET_GetDatasetPath(pRefFLayer), Chr(34))
            End If
            sGridName = String.Concat(Chr(34), sGrid, Chr(34))
            ' Builds one space-separated command line for the shared runner. Paths are wrapped in
            ' double quotes so spaces inside them stay in one argument. Numbers and the flag are
            ' formatted by VB string concatenation, so the flag is written as True or False. With
            ' no reference layer the slot stays empty, for example: VectorGridExtent "out.shp"
            ' Polygon 100 100 False  0 0 500 500.
            sArguments = sCopyFeatureCmd & " " & sGridName & " " & sGeometry & " " & dCellsizeX & " " & dCellsizeY & " " & bExtentFromRef & " " & sRefFeature & " " & dXMin & " " & dYMin & " " & dXMax & " " & dYMax
            Dim bExecute As Boolean
            ' The runner returns False on failure. Details are only in its log, which the error
            ' message points the user to.
            bExecute = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sArguments)
            If bExecute = False Then
                message.AddError(2, "Error occured in " & sCopyFeatureCmd & sWarningMessage)
            End If
        Catch
            ' Any exception is turned into an error message, so Execute never throws back to the
            ' framework.
            message.AddError(2, "Point Grid Extents error: " & Err.Description)
        End Try
    End Sub
End Class
