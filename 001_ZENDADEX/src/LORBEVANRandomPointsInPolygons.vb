' Defines a geoprocessing tool that places random points inside polygon features. ParameterInfo
' declares eight parameters whose positions form a contract: Validate and Execute read values by
' index, not by name, so reordering the list breaks both. Validate runs the framework's standard
' checks, then adds its own range and field checks and, for the output parameter, builds a point
' schema from the input fields plus ET_ID, ET_X and ET_Y. Execute reads every value and applies
' the overwrite setting to an existing output. It then packs all values into one space-separated
' command line for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction and reports a False result as an
' error. The fields pArray and pGPValue are shared, reassigned scratch state between these calls.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Implements IGPFunction so the tool host can query metadata, parameters, validation and
''' execution, and IGPToolBackground to report whether it may run in background processing.
''' </summary>
Public Class LORBEVANRandomPointsInPolygons
    Implements IGPFunction
    Implements IGPToolBackground

#Region "IGPToolBackground Implementation"
    ''' <summary>
    ''' The getter defers entirely to ETCommon.ET_AllowBackground; the setter discards the value, so
    ''' assigning this property has no effect.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Scratch holder for the parameter value currently being examined; Validate and Execute both
    ''' overwrite it at each step, so it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing, and Execute replaces it
    ''' with the runtime parameter values; whichever ran last determines what a later Validate
    ''' iterates over.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single utilities instance is shared by all members for unpacking, packing, existence
    ''' checks, deletion and internal validation.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#Region "IGPFunction Implementations"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Random Points In Polygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name object comes from the shared LORBEVANUtils.CreateFunctionNames factory and
            ' is cast to IName for the host.
            Return CType(LORBEVANUtils.CreateFunctionNames(93), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'Change the help context number to alter what appears when you press F1 in the dialog. 
            Return 1107
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved from the directory of the running application, so it must
            ' be deployed beside it.
            Return My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANRandomPointsInPolygons.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANRandomPointsInPolygons"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing supplies no custom dialog class for this tool.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'Return class that implements IGPFunction used to render
        'the output from this geoprocessing function.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is performed; the tool always reports itself as licensed.
        Return True
    End Function

    ''' <summary>
    ''' Builds the parameter list in a fixed order (0 input, 1 output, 2 count, 3 count field, 4
    ''' point spacing, 5 boundary distance, 6 spacing field, 7 boundary field); any exception while
    ''' building it makes the property return Nothing.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            'Return the parameter information here
            Dim pUID As UID = New UIDClass

            'input_dataset
            Try
                ' This class ID is later assigned as ControlCLSID to the three field-picker
                ' parameters.
                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                Dim pParameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit = New GPParameterClass

                Dim pFcDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' Restricting the domain to polygon geometry makes only polygon layers acceptable
                ' as input.
                pFcDomain.AddType(esriGeometryType.esriGeometryPolygon)

                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = pFcDomain
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParam)

                'out_feature_class
                pParam = New GPParameterClass
                ' The output is a feature class data element; Validate later rewrites its shape
                ' type and fields on a clone of this value.
                pParam.DataType = New DEFeatureClassTypeClass
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParam)


                'number_points
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number points"
                pParam.Enabled = True
                pParam.Name = "number_points"
                ' Optional here, but Execute stops with an error unless either this count is
                ' nonzero or a count field is given.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParam)


                '#Number points field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                Dim pFieldDomain As IGPFieldDomain = New GPFieldDomainClass
                ' Only short and long integer fields are offered by the domain.
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pParam.Domain = pFieldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Number points field"
                pParam.Enabled = True
                ' The dependency on input_dataset lets the field list be populated from the chosen
                ' input layer.
                pParam.AddDependency("input_dataset")
                pParam.Name = "number_points_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pParameterArray.Add(pParam)

                'min_distance_between_points
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Minimum Distance between points"
                pParam.Enabled = True
                ' Position 4 is read by Execute as the minimum point-to-point distance; an empty
                ' value becomes 0.
                pParam.Name = "min_distance_bettween_points"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParam)


                'min_distance
                pParam = New GPParameterClass
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Minimum Distance from Boundary"
                pParam.Enabled = True
                ' Position 5 is read by Execute as the minimum distance from the polygon boundary;
                ' an empty value becomes 0.
                pParam.Name = "min_distance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParam)


                '#Min distance field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                pFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pParam.Domain = pFieldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Min distance between points field"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                ' Position 6 is passed by Execute as the per-feature spacing field name, quoted,
                ' or as an empty quoted token when unset.
                pParam.Name = "min_distance_between_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pParameterArray.Add(pParam)


                '#Min distance to boundary field
                pParam = New GPParameterClass
                pParam.DataType = New FieldType
                pFieldDomain = New GPFieldDomainClass
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pParam.Domain = pFieldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Min distance to boundary field"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                ' Position 7 is passed by Execute as the per-feature boundary distance field name,
                ' handled the same way as position 6.
                pParam.Name = "min_distance_boundary_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pParameterArray.Add(pParam)


                Return pParameterArray
            Catch
                ' Any failure while building parameters yields Nothing instead of a partial list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns one message per parameter: the framework's standard results first, with specific
    ''' entries replaced by custom errors; for the output parameter it also packs a derived schema
    ''' back into paramvalues when updateValues is used by the host.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = New GPMessagesClass
        Try
            ' The parameter definitions are built lazily once and reused by later validations.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' InternalValidate performs the standard checks and yields a message array indexed
            ' like the parameters, which the loop below can overwrite with ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            Dim pParam As IGPParameter
            Dim pGPParam As IGPParameter
            Dim pInputDataset As String
            Dim pMessage As IGPMessage

            ' Definitions in pArray and values in paramvalues are walked in parallel, so both must
            ' hold the same order.
            For i As Integer = 0 To pArray.Count - 1
                pParam = pArray.Element(i)
                pGPParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParam)
                pMessage = pMessages.GetMessage(i)

                ' Empty values get no custom checks; required-ness is left to InternalValidate.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0  ' Input Dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                pInputDataset = pGPValue.GetAsText
                                ' Text containing % is passed through ET_Utils.ET_DecodeVars
                                ' before use.
                                If pInputDataset.Contains("%") Then pInputDataset = ET_Utils.ET_DecodeVars(pInputDataset)
                            End If

                        Case 1 ' Output Feature Class
                            Dim pOutputFC As String
                            pOutputFC = pGPValue.GetAsText
                            If pOutputFC.Contains("%") Then pOutputFC = ET_Utils.ET_DecodeVars(pOutputFC)
                            Dim pRasterType As String

                            ' ET_DatasourceTypeDetail classifies the output path; an empty result
                            ' skips schema derivation, and only "Shapefile", "PGDB" and "FGDB" are
                            ' handled below.
                            pRasterType = UsedInGP.ET_DatasourceTypeDetail(pOutputFC)

                            If pRasterType <> String.Empty Then
                                Dim pGPValue0 As IGPValue
                                Dim pInputValue As IGPParameter = paramvalues.Element(0)
                                pGPValue0 = pGPUtilities.UnpackGPValue(pInputValue)
                                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPValue0)

                                ' Without a decodable input table no schema can be derived, and
                                ' Exit For also skips checks on every later parameter.
                                If pDETable Is Nothing Then Exit For

                                Dim pInputFeatureClass As IDEFeatureClass = pDETable
                                Dim pInputFields As IFieldsEdit
                                Dim pOutputFields As IFieldsEdit
                                Dim pClone As IClone
                                pInputFields = pDETable.Fields
                                pClone = pInputFields
                                ' The input fields are cloned so that the conversions and added
                                ' fields below never alter the input dataset's own schema.
                                pOutputFields = pClone.Clone

                                Dim pFields As IFields = Nothing

                                If pRasterType = "Shapefile" Then
                                    ' Shapefile output needs the field set converted to
                                    ' DBF-compatible definitions.
                                    pFields = UsedInGP.ET_ConvertToDbfFields2(pOutputFields, Nothing)
                                ElseIf pRasterType = "PGDB" Or pRasterType = "FGDB" Then
                                    Dim bIsM As Boolean = True
                                    ' bIsM is passed by reference and may be changed by the call;
                                    ' if the feature class exists and bIsM comes back False, the
                                    ' name is rejected and validation stops.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(pOutputFC, bIsM) Then
                                        If Not bIsM Then
                                            pMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    pFields = UsedInGP.ET_ConvertToPGDBFields2(pOutputFields)
                                Else
                                    ' Any other workspace type is rejected as unsupported, and the
                                    ' loop ends.
                                    pMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If
                                ' If a conversion returns Nothing, the cloned input fields are
                                ' kept unchanged.
                                If Not pFields Is Nothing Then
                                    pOutputFields = pFields
                                End If

                                'ET ID
                                Dim iPos As Long
                                ' Each extra field is added only when absent, so an input that
                                ' already has ET_ID, ET_X or ET_Y does not end up with duplicates.
                                iPos = pOutputFields.FindField("ET_ID")
                                If iPos = -1 Then
                                    Dim pField As IFieldEdit
                                    pField = New Field
                                    pField.Name = "ET_ID"
                                    pField.Type = esriFieldType.esriFieldTypeInteger
                                    pOutputFields.AddField(pField)
                                End If

                                'X
                                iPos = pOutputFields.FindField("ET_X")
                                If iPos = -1 Then
                                    Dim pField As IFieldEdit
                                    pField = New Field
                                    pField.Name = "ET_X"
                                    pField.Type = esriFieldType.esriFieldTypeDouble
                                    pOutputFields.AddField(pField)
                                End If

                                'Y
                                iPos = pOutputFields.FindField("ET_Y")
                                If iPos = -1 Then
                                    Dim pField As IFieldEdit
                                    pField = New Field
                                    pField.Name = "ET_Y"
                                    pField.Type = esriFieldType.esriFieldTypeDouble
                                    pOutputFields.AddField(pField)
                                End If

                                'Set the output feature class schema
                                Dim pOutputValue As IGPValue
                                Dim pDEFeatureClass As IDEFeatureClass
                                pClone = pGPValue
                                ' The output value is cloned so the schema is set on a new object,
                                ' which PackGPValue then writes into the output parameter.
                                pOutputValue = pClone.Clone


                                pDEFeatureClass = pOutputValue
                                ' The output is always a point feature class whatever the input
                                ' polygon type.
                                pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint
                                pDETable = pDEFeatureClass
                                pDETable.Fields = pOutputFields
                                pOutputValue = pDETable
                                pGPUtilities.PackGPValue(pOutputValue, pGPParam)
                            End If
                        ' Checks that the chosen count field exists in the input table and is
                        ' numeric.
                        Case 3 ' Number points field
                            Dim pFieldName As String
                            pFieldName = pGPValue.GetAsText
                            ' Check if exists Numeric Field
                            Dim pTestValue As IGPValue
                            Dim pParamDSet As IGPParameter
                            pParamDSet = paramvalues.Element(0)
                            pTestValue = pGPUtilities.UnpackGPValue(pParamDSet)
                            If (pGPUtilities.Exists(pTestValue)) Then
                                Dim pTable As IDETable
                                pTable = pGPUtilities.DecodeDETable(pTestValue)
                                ' An undecodable input table ends validation for all remaining
                                ' parameters.
                                If pTable Is Nothing Then Exit For
                                Dim iPos As Integer = pTable.Fields.FindField(pFieldName)
                                If iPos <> -1 Then
                                    Dim pField As IField
                                    pField = pTable.Fields.Field(iPos)
                                    ' esriFieldType orders SmallInteger, Integer, Single and
                                    ' Double first (0 to 3); any type beyond Double, such as
                                    ' String, is rejected as non-numeric.
                                    If pField.Type > esriFieldType.esriFieldTypeDouble Then
                                        pMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.Name & " Numeric field required")
                                    End If
                                Else
                                    pMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.Name & "Field not found")
                                End If
                            End If
                        Case 2 ' Number points
                            ' The text is converted to Double, so "-5" raises the error while "0"
                            ' passes here and is caught by Execute when no count field is set.
                            If CType(pGPValue.GetAsText, Double) < 0 Then
                                pMessages.ReplaceError(i, esriGPMessageType.esriGPMessageTypeError, pParam.DisplayName & ":  Negative values are not allowed!")
                            End If
                    End Select
                End If
            Next i


        Catch ex As Exception
            ' Any exception during custom validation is appended as a single error carrying
            ' Err.Description rather than being rethrown.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
        End Try

        Return pMessages
    End Function

    ''' <summary>
    ''' Reads all eight values by position, removes or guards an existing output, then delegates
    ''' point generation to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction via one command string.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pFCOut As IFeatureClass
        Dim sFCOut As String
        Dim pParam As IGPParameter

        Try

            ' From here on pArray holds the runtime values, not the definitions built by
            ' ParameterInfo.
            pArray = paramvalues

            pParam = pArray.Element(0)
            pGPValue = pParam.Value

            ' Values bound to model variables are unpacked to their underlying value before
            ' decoding; every parameter below repeats this step.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' pFCOut receives the feature class decoded from the input layer; it is later used
            ' only to obtain the input path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFCOut, Nothing)

            pParam = pArray.Element(1) ' Output feature class
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            sFCOut = pGPValue.GetAsText ' Output feature class

            Dim pGPEnvMgr As IGeoProcessorSettings
            ' The environment manager is cast to IGeoProcessorSettings to read the overwrite
            ' option.
            pGPEnvMgr = envMgr

            ' An existing output is deleted with a warning when overwrite is on; otherwise Execute
            ' stops before any work is done.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPEnvMgr.OverwriteOutput Then
                    message.AddWarning(sFCOut & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sFCOut & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If



            'Get values
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim iPOInt As Integer
            ' The text is converted implicitly to Integer, so "10.6" becomes 11; an empty value
            ' leaves iPOInt at 0.
            If Not pGPValue.IsEmpty Then iPOInt = pGPValue.GetAsText

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim sNumPoint As String = String.Empty
            If Not pGPValue.IsEmpty Then sNumPoint = Trim(pGPValue.GetAsText)

            ' With Number points 0 and no count field there is nothing to generate, so execution
            ' stops with an error.
            If sNumPoint = "" And iPOInt = 0 Then
                message.AddError(2, "At least one of the parameters (Number Points Field or Number Points) is required")
                Exit Sub
            End If

            pParam = pArray.Element(4)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim dPointToPointDistance As Double = 0
            ' Distances convert implicitly from text to Double; unset distances stay 0.
            If Not pGPValue.IsEmpty Then dPointToPointDistance = pGPValue.GetAsText

            pParam = pArray.Element(5)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim dMinDistancePoly As Double = 0
            If Not pGPValue.IsEmpty Then dMinDistancePoly = pGPValue.GetAsText

            Dim sPointToPointDistanceField As String = ""
            pParam = pArray.Element(6)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If Not pGPValue.IsEmpty Then sPointToPointDistanceField = Trim(pGPValue.GetAsText)

            Dim sMinDistancePolyField As String = ""
            pParam = pArray.Element(7)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If Not pGPValue.IsEmpty Then sMinDistancePolyField = Trim(pGPValue.GetAsText)


            'Call function
            Dim sErrMsg As String = "Check log file for details."


            Dim sFunctionName As String = "RandomPointsInPolygons"
            Dim bRes As Boolean

            ' Paths and field names are wrapped in double quotes so spaces survive tokenizing, and
            ' empty names become "" so every argument keeps its position.
            Dim sInputFC As String = """" & UsedInGP.ET_GetDatasetPath(pFCOut) & """"
            Dim sPointsFC As String = """" & sFCOut & """"
            sNumPoint = """" & sNumPoint & """"
            sPointToPointDistanceField = """" & sPointToPointDistanceField & """"
            sMinDistancePolyField = """" & sMinDistancePolyField & """"

            ' Argument order is name, input, output, count, count field, spacing, boundary
            ' distance, spacing field, boundary field; e.g. count 10, spacing 5 and no fields give
            ' RandomPointsInPolygons "in" "out" 10 "" 5 0 "" "".
            Dim sRunFunction As String = sFunctionName & " " & sInputFC & " " & sPointsFC & " " & iPOInt & " " & sNumPoint & " " & dPointToPointDistance & " " & dMinDistancePoly & " " & sPointToPointDistanceField & " " & sMinDistancePolyField
            ' The boolean result is the only feedback; False becomes an error that refers to the
            ' log file for details.
            bRes = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sRunFunction)
            If Not bRes Then
                message.AddError(2, "Error occured in " & sFunctionName & sErrMsg)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception while reading parameters or running the function is reported as a
            ' single error with Err.Description.
            message.AddError(2, "Random Points On Polygons error: " & Err.Description)
        End Try
    End Sub

#End Region
End Class
