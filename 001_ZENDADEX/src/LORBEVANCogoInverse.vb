' Defines a "Cogo Inverse" geoprocessing tool, checks its inputs and output schema while the user
' fills in the dialog, and at run time passes the chosen options as one command string to an
' external runner. ParameterInfo fixes eight parameters in a set order, and both Validate and
' Execute read them back by that same index (0 to 7), so the order must not change in one place
' alone. For the output parameter, Validate copies the input dataset's fields, adds the calculated
' fields, and packs that schema into the parameter. Execute unpacks each value, deletes or refuses
' an existing output depending on OverwriteOutput, falls back to precision 2 when a precision is
' empty, and builds the command. Validate fills the shared parameter array the first time it runs,
' and Execute replaces it with the run-time values.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Imports System.Windows.Forms
Imports ZENDADEX.UsedInGP

''' <summary>
''' Carries no state beyond its shared fields, so the geoprocessing framework can call Validate many
''' times and then call Execute on the same instance.
''' </summary>
Public Class LORBEVANCogoInverse
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value being handled at that moment; Validate and Execute both
    ''' overwrite it for every parameter in turn.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter array shared by Validate and Execute; Validate uses it as the definitions to check
    ''' against, and Execute sets it to the live values.
    ''' </summary>
    Private pArray As IArray

    ''' <summary>
    ''' Single helper instance that unpacks, packs, decodes, checks existence of and deletes
    ''' geoprocessing values for both Validate and Execute.
    ''' </summary>
    Private pGPUtilities As GPUtilities

    ''' <summary>
    ''' The helper must exist before Validate or Execute runs, because both call it without a null
    ''' check.
    ''' </summary>
    Sub New()
        pGPUtilities = New GPUtilities
    End Sub

    ''' <summary>
    ''' The setter discards assigned values, so whether the tool runs in the background is decided
    ''' only by ET_AllowBackground each time the property is read.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#Region "IGPToolBackground"
#End Region

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Cogo Inverse"

        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' DirectCast throws InvalidCastException if the factory's result does not implement
            ' IName.
            Return DirectCast(LORBEVANUtils.CreateFunctionNames(23), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1020
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' Help file path is built from the running application's folder, so the .chm must sit
            ' next to the application's executable.
            Return My.Application.Info.DirectoryPath + "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANCogoInverse.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            ' Internal tool name that the framework uses to identify this function; it matches the
            ' class name and the metadata file's base name.
            Return "LORBEVANCogoInverse"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework to show its standard parameter dialog built
            ' from ParameterInfo.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter, so outputs draw with default
        ' symbology.
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Licensing is not checked here; the tool always reports itself available.
        Return True
    End Function

    ''' <summary>
    ''' Builds a new array on each read, so callers get fresh parameter objects and edits to one
    ''' copy do not leak into another. Any exception returns Nothing, not a partly filled array.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                ' This local shadows the class field of the same name, so reading this property
                ' never sets the shared field; Validate assigns it explicitly.
                Dim pArray As IArray
                pArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pDevpar As IGPParameterEdit
                pDevpar = New GPParameter

                ' The domain limits index 0 to line and polygon feature classes, which are the
                ' only shapes with segments to measure between vertices.
                Dim pFClassDomain As IGPFeatureClassDomain
                pFClassDomain = New GPFeatureClassDomain
                pFClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                pFClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)

                ' Index 0: a required feature layer input, read in Execute with
                ' DecodeFeatureLayer.
                pDevpar.DataType = New GPFeatureLayerType
                pDevpar.Domain = pFClassDomain
                pDevpar.Value = New GPFeatureLayer
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Input Dataset"
                pDevpar.Name = "input_dataset"
                pDevpar.Enabled = True
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pDevpar)

                ' Index 1: the output feature class. Validate later replaces its value with a
                ' polyline schema that includes the calculated fields.
                pDevpar = New GPParameter
                pDevpar.DataType = New DEFeatureClassType
                pDevpar.Value = New DEFeatureClass
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pDevpar.DisplayName = "Output Feature Class"
                pDevpar.Enabled = True
                pDevpar.Name = "out_feature_class"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(pDevpar)

                ' Index 2: required direction type. Execute passes the chosen code text unchanged
                ' as one space-separated token, so each code must stay a single word.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPStringType
                pDevpar.Value = New GPString
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Direction type"
                pDevpar.Enabled = True
                pDevpar.Name = "direction_type"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pCodeDomain As IGPCodedValueDomain
                pCodeDomain = New GPCodedValueDomain
                pCodeDomain.AddStringCode("NorthAzimuth", "NorthAzimuth")
                pCodeDomain.AddStringCode("SouthAzimuth", "SouthAzimuth")
                pCodeDomain.AddStringCode("Polar", "Polar")
                pCodeDomain.AddStringCode("QuadrantBearing", "QuadrantBearing")

                pDevpar.Domain = pCodeDomain

                pArray.Add(pDevpar)

                ' Index 3: required direction unit, restricted to these five codes and passed
                ' unchanged to the command in the same way as index 2.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPStringType
                pDevpar.Value = New GPString
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Direction unit"
                pDevpar.Enabled = True
                pDevpar.Name = "direction_unit"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pCodeDomain2 As IGPCodedValueDomain
                pCodeDomain2 = New GPCodedValueDomain
                pCodeDomain2.AddStringCode("DecimalDegrees", "DecimalDegrees")
                pCodeDomain2.AddStringCode("DegreesMinutesSeconds", "DegreesMinutesSeconds")
                pCodeDomain2.AddStringCode("Radians", "Radians")
                pCodeDomain2.AddStringCode("Gradians", "Gradians")
                pCodeDomain2.AddStringCode("Gons", "Gons")

                pDevpar.Domain = pCodeDomain2

                pArray.Add(pDevpar)

                ' Index 4: optional linear precision. The numeric domain allows 0 through 8
                ' inclusive or empty, and Execute turns an empty value into 2.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPLongType
                pDevpar.Value = New GPLong
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Linear precision (0..8) - places after the decimal point"
                pDevpar.Enabled = True
                pDevpar.Name = "linear_precision"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                Dim domain1 As IGPNumericDomain
                domain1 = New GPNumericDomain
                domain1.AllowEmpty = True
                domain1.LowLimit = 0.0
                domain1.LowLimitInclusive = True
                domain1.SetHighLimit(True, 8.0)
                pDevpar.Domain = domain1
                pArray.Add(pDevpar)

                ' Index 5: optional angular precision, with the same 0 to 8 range and the same
                ' default of 2 as index 4.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPLongType
                pDevpar.Value = New GPLong
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Angular precision (0..8) - places after the decimal point"
                pDevpar.Enabled = True
                pDevpar.Name = "angular_precision"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                Dim domain2 As IGPNumericDomain
                domain2 = New GPNumericDomain
                domain2.AllowEmpty = True
                domain2.LowLimit = 0.0
                domain2.LowLimitInclusive = True
                domain2.SetHighLimit(True, 8.0)
                pDevpar.Domain = domain2
                pArray.Add(pDevpar)

                ' Index 6: optional flag that Execute reads through IGPBoolean and writes into the
                ' command as True or False.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPBooleanType
                pDevpar.Value = New GPBoolean
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Add start end coordinates"
                pDevpar.Enabled = True
                pDevpar.Name = "add_start_end_coordinates"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pDevpar)

                ' Index 7: optional flag for Z and M values, handled the same way as index 6.
                pDevpar = New GPParameter
                pDevpar.DataType = New GPBooleanType
                pDevpar.Value = New GPBoolean
                pDevpar.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pDevpar.DisplayName = "Add ZM attributes"
                pDevpar.Enabled = True
                pDevpar.Name = "add_ZM_attributes"
                pDevpar.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pArray.Add(pDevpar)

                Return pArray

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks first, then walks each non-empty value by index. Only the output
    ''' (index 1) gets extra work, which derives and packs the output schema; indexes 2 to 7 rely on
    ''' the standard checks alone.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim i As Integer
        Dim pMessage As IGPMessage
        Dim pGPMsgs As IGPMessages
        pGPMsgs = New GPMessages
        Dim pParamDev As IGPParameter
        Dim pParamDev2 As IGPParameter

        '***************************************
        ' Declarations for functions
        '***************************************

        Dim sInFC As String = String.Empty

        ' Used only to hold the field index that FindField returns below, not a precision value.
        Dim lPrecision As Long

        Try
            'Get all the parameters
            If pArray Is Nothing Then
                ' Filled once from ParameterInfo; later calls reuse whatever array the field holds
                ' at that moment.
                pArray = IGPFunction_ParameterInfo
            End If
            ' Produces one message per parameter, in parameter order, which lets the later
            ' ReplaceError calls address the output's message by its index i.
            pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' Assumes paramvalues has at least as many elements as the definition array, since
            ' both are read with the same index.
            For i = 0 To pArray.Count - 1 Step 1

                pParamDev = pArray.Element(i)
                pParamDev2 = paramvalues.Element(i)

                ' Unpacking resolves model variables to their underlying value before the IsEmpty
                ' and text checks.
                pGPValue = pGPUtilities.UnpackGPValue(pParamDev2)
                pMessage = pGPMsgs.GetMessage(i)

                ' Empty values are skipped, so no output schema is built until the user has
                ' entered an output path.
                If pGPValue.IsEmpty = False Then

                    'Input Dataset
                    If i = 0 Then

                        'Check to see if the dataset exists in Geodatabase
                        If pGPUtilities.Exists(pGPValue) Then

                            sInFC = pGPValue.GetAsText
                            If sInFC.Contains("%") Then
                                sInFC = ET_DecodeVars(sInFC)
                            End If

                        End If

                        'Output Feature Class
                    ElseIf i = 1 Then

                        Dim sOutFC As String
                        sOutFC = pGPValue.GetAsText

                        ' Expanding % placeholders first lets ET_DatasourceTypeDetail classify the
                        ' real path.
                        If sOutFC.Contains("%") Then
                            sOutFC = ET_DecodeVars(sOutFC)
                        End If

                        Dim datasourcetype As String = ET_DatasourceTypeDetail(sOutFC)

                        ' An empty type leaves the output value untouched and adds no error at
                        ' this point.
                        If datasourcetype <> String.Empty Then

                            Dim pDETable As IDETable
                            ' The schema is read from parameter 0 directly; if it cannot be
                            ' decoded as a table, control jumps to LogicExit and the remaining
                            ' parameters are not examined.
                            pDETable = pGPUtilities.DecodeDETable(pGPUtilities.UnpackGPValue(paramvalues.Element(0)))
                            If pDETable Is Nothing Then GoTo LogicExit
                            Dim pDEFClass As IDEFeatureClass = pDETable

                            Dim sFields As IFieldsEdit
                            Dim sCloneFields As IFieldsEdit
                            Dim sFieldsClone As IClone
                            ' The fields are cloned so that adding the calculated fields does not
                            ' change the input dataset's own field collection.
                            sFields = pDETable.Fields
                            sFieldsClone = sFields
                            sCloneFields = sFieldsClone.Clone

                            Dim pFields As IFields = Nothing

                            If datasourcetype = "Shapefile" Then

                                ' Shapefile outputs get fields converted to DBF-compatible
                                ' definitions before the calculated fields are appended.
                                pFields = ET_ConvertToDbfFields2(sCloneFields, Nothing)

                            ElseIf datasourcetype = "PGDB" Or datasourcetype = "FGDB" Then

                                ' Starts as True, so only ET_DoesPGDBFeatureClassExist can clear
                                ' it; the name is rejected only when that call reports the class
                                ' exists and the flag comes back False.
                                Dim bOverwriteFC As Boolean = True

                                If ET_DoesPGDBFeatureClassExist(sOutFC, bOverwriteFC) = True Then
                                    If bOverwriteFC = False Then
                                        pGPMsgs.ReplaceError(i, 2, pParamDev.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        GoTo LogicExit
                                    End If
                                End If

                                pFields = ET_ConvertToPGDBFields2(sCloneFields)


                            Else

                                ' Any type other than Shapefile, PGDB or FGDB puts an error on the
                                ' output parameter and stops validation.
                                pGPMsgs.ReplaceError(i, 2, pParamDev.DisplayName & " Unsupported output workspace")
                                GoTo LogicExit

                            End If

                            ' When conversion returns Nothing, the unconverted clone is used as
                            ' the schema.
                            If pFields IsNot Nothing Then
                                sCloneFields = pFields
                            End If

                            'Add Calculated fields
                            lPrecision = sCloneFields.FindField("Direction")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Direction"
                                etField.Type = esriFieldType.esriFieldTypeString
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("Distance")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Distance"
                                etField.Type = esriFieldType.esriFieldTypeDouble
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("Delta")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Delta"
                                etField.Type = esriFieldType.esriFieldTypeDouble
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("Radius")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Radius"
                                etField.Type = esriFieldType.esriFieldTypeDouble
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("Tangent")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Tangent"
                                etField.Type = esriFieldType.esriFieldTypeDouble
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("ArcLength")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "ArcLength"
                                etField.Type = esriFieldType.esriFieldTypeDouble
                                sCloneFields.AddField(etField)
                            End If

                            lPrecision = sCloneFields.FindField("Side")
                            If lPrecision = -1 Then
                                Dim etField As IFieldEdit = New FieldClass
                                etField.Name = "Side"
                                etField.Type = esriFieldType.esriFieldTypeString
                                sCloneFields.AddField(etField)
                            End If

                            'Add output dataset to DET
                            Dim pGPValueClone As IGPValue
                            ' The output value is cloned so the object held by the parameter is
                            ' not edited in place before the new schema is packed back.
                            Dim pGPValueClone2 As IClone
                            pGPValueClone2 = pGPValue
                            pGPValueClone = pGPValueClone2.Clone

                            Dim sDEFClass As IDEFeatureClass
                            sDEFClass = pGPValueClone
                            ' The output is always a polyline, even when the input is a polygon
                            ' class.
                            sDEFClass.ShapeType = esriGeometryType.esriGeometryPolyline

                            pDETable = sDEFClass
                            ' Packing the edited clone back into the live parameter value lets the
                            ' dialog and downstream model tools see the output's fields before the
                            ' tool runs.
                            pDETable.Fields = sCloneFields

                            pGPValueClone = pDETable
                            pGPUtilities.PackGPValue(pGPValueClone, pParamDev2)

                        End If

                        'Direction Type
                    ElseIf i = 2 Then

                        'Direction Unit
                    ElseIf i = 3 Then

                        'Linear Precision
                    ElseIf i = 4 Then

                        'Angular Precision
                    ElseIf i = 5 Then

                        'Add start end coordinates
                    ElseIf i = 6 Then

                        'Add ZM attributes
                    ElseIf i = 7 Then
                    End If
                End If
            Next i


' Reached either by falling out of the loop or by an early GoTo; in both cases the messages
' gathered so far are returned.
LogicExit:


            Return pGPMsgs

        Catch ex As Exception
            ' Err.Description carries the text of the caught exception; the error is appended to
            ' the messages rather than thrown.
            pGPMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMsgs
        End Try

    End Function

    ''' <summary>
    ''' Reads the eight parameters in index order, resolves the output's existence against the
    ''' environment's overwrite setting, and runs the operation through one external command.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try

            ' From here on the shared field holds the run-time values, and any later Validate call
            ' on this instance reads this array.
            pArray = paramvalues

            '******************************************************************************************************************

            ' 0 Dataset

            '******************************************************************************************************************

            Dim pParam As IGPParameter
            Dim pInFClass As IFeatureClass = Nothing

            pParam = pArray.Element(0)
            pGPValue = pParam.Value

            ' A parameter set from a model may hold a variable, so each read unwraps it before
            ' use; this same step repeats for every index below.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' Fills pInFClass through its by-reference argument; the feature class is later used
            ' only to get the dataset path.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFClass, Nothing)

            '******************************************************************************************************************
            ' out_feature_class

            '******************************************************************************************************************

            Dim sOutFC As String
            Dim toolbox As IGeoProcessorSettings

            pParam = pArray.Element(1)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            sOutFC = pGPValue.GetAsText
            ' The environment manager is cast to IGeoProcessorSettings to read the user's
            ' OverwriteOutput option.
            toolbox = envMgr

            ' With OverwriteOutput on, the existing output is deleted before the command runs.
            ' With it off, an error message is added and the tool stops.
            If pGPUtilities.Exists(pGPValue) Then
                If toolbox.OverwriteOutput Then
                    message.AddWarning(sOutFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub

                End If
            End If

            '******************************************************************************************************************
            '2 direction_type 

            '******************************************************************************************************************

            Dim sDirectionType As String
            pParam = pArray.Element(2)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The coded value's text becomes a command token as is, for example NorthAzimuth.
            sDirectionType = pGPValue.GetAsText

            '******************************************************************************************************************
            '3 direction_unit 

            '******************************************************************************************************************

            Dim sDirectionUnit As String
            pParam = pArray.Element(3)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            sDirectionUnit = pGPValue.GetAsText

            '******************************************************************************************************************
            '4 linear_precision 

            '******************************************************************************************************************

            Dim lLinearPrecision As Integer
            pParam = pArray.Element(4)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' An empty optional value becomes 2; otherwise the text is converted implicitly to
            ' Integer, so "5" gives 5.
            If Len(pGPValue.GetAsText) = 0 Then
                lLinearPrecision = 2
            Else
                lLinearPrecision = pGPValue.GetAsText
            End If

            '******************************************************************************************************************
            '5 angular_precision

            '******************************************************************************************************************

            Dim lAngularPrecision As Integer
            pParam = pArray.Element(5)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' Same default rule as linear precision: empty gives 2.
            If Len(pGPValue.GetAsText) = 0 Then
                lAngularPrecision = 2
            Else
                lAngularPrecision = pGPValue.GetAsText
            End If

            '******************************************************************************************************************
            '6 add_start_end_coordinates 

            '******************************************************************************************************************

            Dim bAddStartEndCoordinates As Boolean
            Dim pGpBool As IGPBoolean

            pParam = pArray.Element(6)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' The value is cast straight to IGPBoolean, which holds for a GPBoolean parameter once
            ' any model variable has been unwrapped.
            pGpBool = pGPValue
            bAddStartEndCoordinates = pGpBool.Value

            '******************************************************************************************************************
            '7 add_ZM_attributes

            '******************************************************************************************************************
            Dim bAddZMAtributes As Boolean
            pParam = pArray.Element(7)
            pGPValue = pParam.Value

            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            pGpBool = pGPValue
            bAddZMAtributes = pGpBool.Value

            '******************************************************************************************************************

            Dim sMsg As String = "Check log file for details."
            Dim bResult As Boolean
            Dim sFunc As String

            sFunc = "CogoInverse"

            ' Both paths are wrapped in double quotes so that a path containing spaces stays a
            ' single token in the space-separated command.
            Dim sInFC As String = """" & UsedInGP.ET_GetDatasetPath(pInFClass) & """"
            Dim sOutputDataset As String = """" & sOutFC & """"
            ' Token order differs from parameter order: the two flags come before direction type
            ' and unit. For example: CogoInverse "in" "out" True False Polar Radians 2 4. A
            ' receiver that splits the string must follow this order.
            Dim sCmd As String = sFunc & " " & sInFC & " " & sOutputDataset & " " & bAddStartEndCoordinates & " " & bAddZMAtributes & " " & sDirectionType & " " & sDirectionUnit & " " & lLinearPrecision & " " & lAngularPrecision

            ' The runner reports success as a Boolean; on failure the error is added to the tool's
            ' messages, and details are to be found in the log file.
            bResult = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sCmd)
            If Not bResult Then message.AddError(2, "Error occured in " & sFunc & sMsg)



        Catch ex As Exception
            ' Any exception during execution is reported as a tool error instead of being thrown
            ' to the framework.
            message.AddError(2, "Cogo Inverse error: " & Err.Description)
        End Try
    End Sub

End Class
