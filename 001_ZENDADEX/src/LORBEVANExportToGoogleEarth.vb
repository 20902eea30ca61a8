' Builds a geoprocessing tool that turns a feature layer plus styling and height choices into a
' request for a KML or KMZ file. ParameterInfo defines each parameter's type, domain and starting
' enabled state. Validate first runs the framework's standard checks, then looks at the input's
' shape type and Z support, the output folder and extension, and the Z source choice, switching
' dependent parameters on or off and replacing messages by index. Execute reads every value, fills
' in defaults for empty ones, quotes the text values and joins them into one space-separated
' command for LORBEVAN_RunFunction. The fields pArray, pGPValue and bHasZ carry state between
' these calls.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Geoprocessing function that collects eighteen parameters, validates them, and passes them as one
''' command string to LORBEVAN_RunFunction. Validate and Execute read parameters only by position, so
''' the Add order in ParameterInfo ties all three members together.
''' </summary>
Public Class LORBEVANExportToGoogleEarth
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value being examined. Validate and Execute both overwrite it for each
    ''' parameter they read, so it has no meaning from one call to the next.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions handed to InternalValidate. Validate fills it from ParameterInfo only
    ''' when it is Nothing. Execute replaces it with the values array it receives, so a later
    ''' Validate on the same instance uses that array instead.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One utilities object per tool instance. It is used for unpacking and packing values,
    ''' existence checks, deleting the output and decoding feature layers.
    ''' </summary>
    Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    ''' <summary>
    ''' Set while Validate handles the input dataset at index 0 and read when it reaches the Z
    ''' source at index 5 later in the same loop. It is updated only when the input exists.
    ''' Otherwise it keeps the result of an earlier call, which starts as False.
    ''' </summary>
    Dim bHasZ As Boolean = False

    ''' <summary>
    ''' Each read returns the current result of ET_AllowBackground. The setter ignores the assigned
    ''' value, so nothing outside can change this answer.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean _
        Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Run in background if allowed
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property


    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Export To Google Earth"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim i As Integer = 84
            Return CType(LORBEVANUtils.CreateFunctionNames(i), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 2013
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the running application's folder, not at a fixed
            ' install path.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANExportToGoogleEarth.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANExportToGoogleEarth"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework's default tool dialog in use.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool always reports itself as licensed, so no license check can block it.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' One UID instance is given to both field parameters, the label field and the Z field,
            ' as their control class.
            Dim pUID As UID = New UIDClass
            Try

                pUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"  ' IGPMultiValue Dialog

                ' A new array is built on every read. The Add order fixes these indexes: 0 input,
                ' 1 output, 2 description, 3 label field, 4 transparency, 5 Z source, 6 Z field, 7
                ' Z constant, 8 Z units, 9 Z type, 10 extrude, 11 fill color, 12 line color, 13
                ' line width, 14 export info points, 15 info symbol, 16 info scale, 17 precision.
                Dim pParameters As IArray = New esriSystem.Array

                Dim pParam As IGPParameterEdit

                'Input Feature Layer
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                ' Only this parameter and the output file are required. Every other parameter is
                ' optional, and Execute substitutes defaults for most of them when they are left
                ' empty.
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)
                'Output File
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' The output uses a plain file type rather than a feature class type, so the
                ' framework accepts any path. Validate checks the folder and the .KML or .KMZ
                ' extension itself.
                pParam.DataType = New ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass
                pParam.Value = New ESRI.ArcGIS.DataSourcesFile.DEFileClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output File (Include the extension: KML or KMZ)"
                pParam.Enabled = True
                pParam.Name = "out_file"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameters.Add(pParam)
                'KML_Description
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "KML_Description"
                pParam.Enabled = True
                pParam.Name = "KML_Description"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Label Field
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass
                'Add Domain to Label Field
                Dim pGPFieldDomain As ESRI.ArcGIS.Geoprocessing.IGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomainClass
                ' The label field accepts numeric and string fields. The Z field domain further
                ' down omits strings, so only numeric fields can supply heights.
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeString)
                pParam.Domain = pGPFieldDomain

                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Label field"
                pParam.Enabled = True
                ' The dependency on input_dataset makes the field choices come from the fields of
                ' whatever dataset is chosen at index 0.
                pParam.AddDependency("input_dataset")
                pParam.Name = "label_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pParameters.Add(pParam)
                'Transparency
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPLongClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Transparency ( 0..100 )"
                pParam.Enabled = True
                pParam.Name = "transparency"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                Dim pGPNumericDomain As ESRI.ArcGIS.Geoprocessing.IGPNumericDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomainClass
                ' Empty is not allowed here, unlike coordinate precision. Entered values must fall
                ' from 0 to 100, with both ends included.
                pGPNumericDomain.AllowEmpty = False
                pGPNumericDomain.LowLimit = 0.0#
                pGPNumericDomain.LowLimitInclusive = True
                pGPNumericDomain.SetHighLimit(True, 100.0#)
                pParam.Domain = pGPNumericDomain
                pParameters.Add(pParam)
                'Z Source ( the source for Z values )
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z Source (source for Z values)"
                pParam.Enabled = True
                pParam.Name = "z_source"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                Dim pGPCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomainClass
                ' Validate compares these four codes as exact strings at index 5 to decide which
                ' of indexes 6 through 10 are enabled.
                pGPCodedValueDomain.AddStringCode("Z", "Z")
                pGPCodedValueDomain.AddStringCode("Field", "Field")
                pGPCodedValueDomain.AddStringCode("Constant", "Constant")
                pGPCodedValueDomain.AddStringCode("None", "None")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'Z field
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geodatabase.FieldTypeClass
                'Add Domain to Z field
                pGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomainClass
                ' Strings are left out of this domain, so only numeric fields can be chosen as the
                ' Z source field.
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                pGPFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                pParam.Domain = pGPFieldDomain
                pParam.Value = New Field
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z field (If Field is selected as Z Type)"
                pParam.Enabled = True
                pParam.AddDependency("input_dataset")
                pParam.Name = "z_field"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParam.ControlCLSID = pUID
                pParameters.Add(pParam)
                'Z constant
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' This value is needed only when Z source is Constant. Validate raises an error
                ' when it is empty in that case, and Execute uses 0 for empty or non-numeric text.
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z Constant (If Constant is selected as Z Type)"
                pParam.Enabled = True
                pParam.Name = "z_constant"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Z units
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z Units"
                pParam.Enabled = True
                pParam.Name = "z_units"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPCodedValueDomain = New GPCodedValueDomainClass
                ' Execute falls back to Meters when no unit is chosen.
                pGPCodedValueDomain.AddStringCode("Meters", "Meters")
                pGPCodedValueDomain.AddStringCode("Feet", "Feet")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'Z type
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Z type"
                pParam.Enabled = True
                pParam.Name = "z_type"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPCodedValueDomain = New GPCodedValueDomainClass
                ' Execute falls back to Absolute when no type is chosen.
                pGPCodedValueDomain.AddStringCode("Absolute", "Absolute")
                pGPCodedValueDomain.AddStringCode("Relative", "Relative")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'extrude_geometries
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' Execute reads this value through IGPBoolean and writes it into the command as
                ' True or False.
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPBooleanClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Extrude geometries"
                pParam.Enabled = True
                pParam.Name = "extrude_geometries"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Fill color
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Fill color"
                pParam.Enabled = True
                pParam.Name = "fill_color"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPCodedValueDomain = New GPCodedValueDomainClass
                ' Execute falls back to Blue when no fill color is chosen.
                pGPCodedValueDomain.AddStringCode("White", "White")
                pGPCodedValueDomain.AddStringCode("Green", "Green")
                pGPCodedValueDomain.AddStringCode("Blue", "Blue")
                pGPCodedValueDomain.AddStringCode("Red", "Red")
                pGPCodedValueDomain.AddStringCode("Cyan", "Cyan")
                pGPCodedValueDomain.AddStringCode("Magenta", "Magenta")
                pGPCodedValueDomain.AddStringCode("Yellow", "Yellow")
                pGPCodedValueDomain.AddStringCode("Grey", "Grey")
                pGPCodedValueDomain.AddStringCode("Black", "Black")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'Line color
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Line color"
                pParam.Enabled = True
                pParam.Name = "line_color"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPCodedValueDomain = New GPCodedValueDomainClass
                ' Execute falls back to Grey when no line color is chosen.
                pGPCodedValueDomain.AddStringCode("White", "White")
                pGPCodedValueDomain.AddStringCode("Green", "Green")
                pGPCodedValueDomain.AddStringCode("Blue", "Blue")
                pGPCodedValueDomain.AddStringCode("Red", "Red")
                pGPCodedValueDomain.AddStringCode("Cyan", "Cyan")
                pGPCodedValueDomain.AddStringCode("Magenta", "Magenta")
                pGPCodedValueDomain.AddStringCode("Yellow", "Yellow")
                pGPCodedValueDomain.AddStringCode("Grey", "Grey")
                pGPCodedValueDomain.AddStringCode("Black", "Black")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'Line width
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' Execute uses a width of 1 when the text is empty or not numeric.
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Line width"
                pParam.Enabled = True
                pParam.Name = "line_width"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Export info points
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' For point and multipoint inputs, Validate forces this value to True and disables
                ' the parameter. Its value in turn switches info symbol and info scale on or off.
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPBooleanClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Export info points"
                pParam.Enabled = True
                pParam.Name = "export_info_points"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Info symbol
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPStringTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPStringClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Info symbol"
                ' This parameter starts disabled, and only the export info points handler in
                ' Validate enables it. Execute uses Info when it is empty.
                pParam.Enabled = False
                pParam.Name = "info_symbol"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPCodedValueDomain = New GPCodedValueDomainClass
                pGPCodedValueDomain.AddStringCode("Paddle", "Paddle")
                pGPCodedValueDomain.AddStringCode("Pushpin", "Pushpin")
                pGPCodedValueDomain.AddStringCode("Info", "Info")
                pGPCodedValueDomain.AddStringCode("P_Square", "P_Square")
                pGPCodedValueDomain.AddStringCode("P_Circle", "P_Circle")
                pGPCodedValueDomain.AddStringCode("Dot", "Dot")
                pGPCodedValueDomain.AddStringCode("Triangle", "Triangle")
                pGPCodedValueDomain.AddStringCode("Star", "Star")
                pGPCodedValueDomain.AddStringCode("Square", "Square")
                pGPCodedValueDomain.AddStringCode("Diamond", "Diamond")
                pGPCodedValueDomain.AddStringCode("Polygon", "Polygon")
                pGPCodedValueDomain.AddStringCode("Donut", "Donut")
                pParam.Domain = pGPCodedValueDomain
                pParameters.Add(pParam)
                'Info scale
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPDoubleClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Info scale"
                ' This parameter also starts disabled and is enabled together with info symbol.
                ' Execute uses a scale of 1 when the text is empty or not numeric.
                pParam.Enabled = False
                pParam.Name = "info_scale"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameters.Add(pParam)
                'Coordinate precision
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pParam.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongTypeClass
                pParam.Value = New ESRI.ArcGIS.Geoprocessing.GPLongClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Coordinate precision (0..15) - places after the decimal point"
                pParam.Enabled = True
                pParam.Name = "coordinate_precision"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pGPNumericDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomainClass
                ' Empty is allowed so the user can leave it blank, and Execute then uses 6 decimal
                ' places. Entered values must fall from 0 to 15.
                pGPNumericDomain.AllowEmpty = True
                pGPNumericDomain.LowLimit = 0.0#
                pGPNumericDomain.LowLimitInclusive = True
                pGPNumericDomain.SetHighLimit(True, 15.0#)
                pParam.Domain = pGPNumericDomain
                pParameters.Add(pParam)

                Return pParameters
            Catch
                ' Any failure while building the list returns Nothing rather than a partial list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The framework calls this whenever parameter values change, passing updateValues straight to
    ''' InternalValidate. It returns one message slot per parameter, and the steps below replace
    ''' slots by index. It never throws: a failure becomes an added error instead.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As esriSystem.IArray, _
                            ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pMsg As IGPMessage
        Dim pMsgs As IGPMessages = New GPMessagesClass
        Dim pGPParam As IGPParameter
        Dim pParam As IGPParameter

        Dim strDatasourceType As String = String.Empty
        Dim pGPParamEdit As IGPParameterEdit
        Dim sStr As String
        Dim pFolder As DirectoryInfo
        Dim sOutputFile As String
        Dim bDeleteData As Boolean
        Dim pGPBoolean_Enable As IGPBoolean
        Dim pParam_Z_source As IGPParameter
        Dim sZ_source As String
        Dim pGPValue_Z_source As IGPValue
        Dim pParam_ZFieldorZconstant As IGPParameter
        Dim sZFieldorZconstant As String
        Dim pGPValue_Z_field As IGPValue
        Dim iParam As Integer
        Dim pQFilter As IQueryFilter
        Try

            ' ParameterInfo builds a new array on each read, so the definitions are cached here
            ' once. InternalValidate needs them to check the values against their types and
            ' domains.
            If pArray Is Nothing Then
                pArray = CType(Me, IGPFunction).ParameterInfo
            End If

            ' The standard checks return one message per parameter, in parameter order. That is
            ' why GetMessage, ReplaceError and ReplaceWarning below all take iParam.
            pMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For iParam = 0 To pArray.Count - 1

                pGPParamEdit = Nothing
                ' pGPParam is the definition, used only for its display name in messages. pParam
                ' is the current value at the same index.
                pGPParam = CType(pArray.Element(iParam), IGPParameter)
                pParam = CType(paramvalues.Element(iParam), IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pParam)
                pMsg = pMsgs.GetMessage(iParam)

                ' Empty values skip every check in this branch. They only reach the Z field and Z
                ' constant requirement tests in the Else branch further down.
                If Not pGPValue.IsEmpty Then

                    ' check feature class / layer has Z
                    If iParam = 0 Then
                        ' Shape type and Z checks run only when the input really exists. Otherwise
                        ' pFeatureClass stays Nothing, none of the enable switches run, and bHasZ
                        ' is not refreshed.
                        If pGPUtilities.Exists(pGPValue) = True Then
                            Dim sParamString As String = pGPValue.GetAsText
                            If sParamString.Contains("%") Then
                                sParamString = ET_Utils.ET_DecodeVars(sParamString)
                            End If
                            ' Fills pFeatureClass, along with a query filter that is not used
                            ' afterwards, from the layer or dataset value.
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, pQFilter)

                            ' Polygons use fill color, line color, line width and info points.
                            ' Polylines drop fill color. Points and multipoints drop all three
                            ' styling options. Any other shape type leaves the enabled states as
                            ' they were.
                            If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                                'enable fill colour
                                pGPParamEdit = CType(paramvalues.Element(11), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                                'enable line colour
                                pGPParamEdit = CType(paramvalues.Element(12), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                                'enable line width
                                pGPParamEdit = CType(paramvalues.Element(13), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                                'enable export info points
                                pGPParamEdit = CType(paramvalues.Element(14), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                                'disable fill colour
                                pGPParamEdit = CType(paramvalues.Element(11), IGPParameterEdit)
                                pGPParamEdit.Enabled = False
                                'enable line colour
                                pGPParamEdit = CType(paramvalues.Element(12), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                                'enable line width
                                pGPParamEdit = CType(paramvalues.Element(13), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                                'enable export info points
                                pGPParamEdit = CType(paramvalues.Element(14), IGPParameterEdit)
                                pGPParamEdit.Enabled = True
                            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Or _
                            pFeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint Then
                                'disable fill colour
                                pGPParamEdit = CType(paramvalues.Element(11), IGPParameterEdit)
                                pGPParamEdit.Enabled = False
                                'disable line colour
                                pGPParamEdit = CType(paramvalues.Element(12), IGPParameterEdit)
                                pGPParamEdit.Enabled = False
                                'disable line width
                                pGPParamEdit = CType(paramvalues.Element(13), IGPParameterEdit)
                                pGPParamEdit.Enabled = False
                                'set and disable export info points
                                pGPParamEdit = CType(paramvalues.Element(14), IGPParameterEdit)
                                ' Point inputs always export info points. True is written into the
                                ' value before the parameter is disabled, so the user cannot turn
                                ' it off. Because index 14 is handled later in this same loop,
                                ' that True value then enables info symbol and info scale on the
                                ' same pass.
                                Dim pGPBoolean_ExportInfoPoints As IGPBoolean = New GPBooleanClass
                                pGPBoolean_ExportInfoPoints.Value = True
                                pGPUtilities.PackGPValue(pGPBoolean_ExportInfoPoints, paramvalues.Element(14))
                                pGPParamEdit.Enabled = False
                            End If
                            ' Saved here for the Z source check at index 5, which runs later in
                            ' this loop.
                            bHasZ = ET_FCHasZ(pFeatureClass)
                        End If

                    ElseIf iParam = 1 Then
                        ' Output path handling: folder checks come first, then the extension test,
                        ' then the check for an existing file.
                        sStr = pGPValue.GetAsText

                        ' Values containing % are expanded by ET_DecodeVars before any folder or
                        ' extension test, so those tests see the real path.
                        If sStr.Contains("%") Then sStr = ET_Utils.ET_DecodeVars(sStr)

                        strDatasourceType = ET_DatasourceTypeDetail(sStr)

                        ' Taking Parent of the full output path gives the folder that will hold
                        ' the file. For example, a path ending in \out.kmz yields the directory
                        ' just above it.
                        pFolder = My.Computer.FileSystem.GetDirectoryInfo(sStr)
                        pFolder = pFolder.Parent

                        ' A missing or read-only folder replaces this parameter's message with an
                        ' error and returns at once. Indexes after 1 are therefore not processed
                        ' on that pass, including the Z and info point switching.
                        If pFolder.Exists = True Then
                            'Check write access only if folder exists
                            If (pFolder.Attributes And FileAttributes.ReadOnly) > 0 Then
                                'Folder is read only
                                pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, _
                                pGPParam.DisplayName & ": Folder " & pFolder.Name & " is read only.")
                                Return pMsgs
                            End If
                        Else
                            pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, _
                            pGPParam.DisplayName & ": Folder " & pFolder.Name & " does not exist.")
                            Return pMsgs
                        End If


                        ' The last four characters, uppercased, make up the extension test. A path
                        ' ending in out.kmz gives .KMZ and passes; out.Kml gives .KML and passes;
                        ' out.km gives T.KM and fails.
                        sOutputFile = UCase(Microsoft.VisualBasic.Right(sStr, 4))

                        If sOutputFile <> ".KML" And sOutputFile <> ".KMZ" Then
                            pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "Output file should have an extension of .KML or .KMZ.")
                        Else
                            ' An existing file only draws a warning here. Execute decides from the
                            ' OverwriteOutput setting whether to delete the file or stop.
                            If pGPUtilities.Exists(pGPValue) = True Then
                                pMsgs.ReplaceWarning(iParam, "The output file exists. It will be overwritten.")
                            End If
                        End If

                    ElseIf iParam = 2 Then

                    ElseIf iParam = 3 Then

                    ElseIf iParam = 4 Then

                    ElseIf iParam = 5 Then
                        ' check z source
                        sStr = pGPValue.GetAsText
                        ' The Z source Z takes heights from the geometry itself, so the field and
                        ' constant parameters are disabled. If the input showed no Z values when
                        ' index 0 was checked, this becomes an error.
                        If sStr = "Z" Then
                            ' disable z field
                            pGPParamEdit = CType(paramvalues.Element(6), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' disable z constant
                            pGPParamEdit = CType(paramvalues.Element(7), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' enable unit
                            pGPParamEdit = CType(paramvalues.Element(8), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable type
                            pGPParamEdit = CType(paramvalues.Element(9), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable extruded
                            pGPParamEdit = CType(paramvalues.Element(10), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            If (bHasZ = False) Then
                                pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, "The selected Feature class does not have Z values")
                            End If

                        ElseIf sStr = "Field" Then
                            ' enable z field
                            pGPParamEdit = CType(paramvalues.Element(6), IGPParameterEdit)
                            ' Field and Constant each enable only their own value parameter and
                            ' disable the other one. Unit, type and extrude stay enabled for every
                            ' choice except None.
                            pGPParamEdit.Enabled = True
                            ' disable z constant
                            pGPParamEdit = CType(paramvalues.Element(7), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' enable unit
                            pGPParamEdit = CType(paramvalues.Element(8), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable type
                            pGPParamEdit = CType(paramvalues.Element(9), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable extruded
                            pGPParamEdit = CType(paramvalues.Element(10), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                        ElseIf sStr = "Constant" Then
                            ' disable z field
                            pGPParamEdit = CType(paramvalues.Element(6), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' enable z constant
                            pGPParamEdit = CType(paramvalues.Element(7), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable unit
                            pGPParamEdit = CType(paramvalues.Element(8), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable type
                            pGPParamEdit = CType(paramvalues.Element(9), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable extruded
                            pGPParamEdit = CType(paramvalues.Element(10), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                        ElseIf sStr = "None" Then
                            ' disable z field
                            pGPParamEdit = CType(paramvalues.Element(6), IGPParameterEdit)
                            ' None turns off all five Z-related parameters, indexes 6 through 10.
                            pGPParamEdit.Enabled = False
                            ' disable z constant
                            pGPParamEdit = CType(paramvalues.Element(7), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' disable unit
                            pGPParamEdit = CType(paramvalues.Element(8), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' disable type
                            pGPParamEdit = CType(paramvalues.Element(9), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' disable extruded
                            pGPParamEdit = CType(paramvalues.Element(10), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                        End If

                    ElseIf iParam = 6 Then

                    ElseIf iParam = 7 Then
                    ElseIf iParam = 8 Then
                    ElseIf iParam = 9 Then
                    ElseIf iParam = 10 Then
                    ElseIf iParam = 11 Then
                    ElseIf iParam = 12 Then
                    ElseIf iParam = 13 Then
                    ElseIf iParam = 14 Then

                        'Enable / disable info symbol and info scale
                        pGPBoolean_Enable = CType(pGPValue, IGPBoolean)
                        ' bDeleteData holds the export info points flag. True enables info symbol
                        ' and info scale, and False disables both. For point inputs this value was
                        ' already forced to True at index 0.
                        bDeleteData = pGPBoolean_Enable.Value
                        If bDeleteData Then
                            ' enable info symbol
                            pGPParamEdit = CType(paramvalues.Element(15), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                            ' enable info scale
                            pGPParamEdit = CType(paramvalues.Element(16), IGPParameterEdit)
                            pGPParamEdit.Enabled = True
                        Else
                            ' disable info symbol
                            pGPParamEdit = CType(paramvalues.Element(15), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                            ' disable info scale
                            pGPParamEdit = CType(paramvalues.Element(16), IGPParameterEdit)
                            pGPParamEdit.Enabled = False
                        End If
                    ElseIf iParam = 15 Then
                    ElseIf iParam = 16 Then
                    ElseIf iParam = 17 Then

                    End If
                Else
                    ' An empty Z field is an error only when Z source at index 5 reads Field. With
                    ' any other choice the parameter may stay empty.
                    If iParam = 6 Then
                        pParam_Z_source = CType(paramvalues.Element(5), IGPParameter)
                        pGPValue_Z_source = pGPUtilities.UnpackGPValue(pParam_Z_source)
                        sZ_source = pGPValue_Z_source.GetAsText
                        If sZ_source = "Field" Then
                            pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, CStr(pGPParam.DisplayName & " Value is required."))
                        End If

                    ElseIf iParam = 7 Then
                        ' An empty Z constant is an error only when Z source at index 5 reads
                        ' Constant.
                        pParam_ZFieldorZconstant = CType(paramvalues.Element(5), IGPParameter)
                        pGPValue_Z_field = pGPUtilities.UnpackGPValue(pParam_ZFieldorZconstant)
                        sZFieldorZconstant = pGPValue_Z_field.GetAsText
                        If sZFieldorZconstant = "Constant" Then
                            pMsgs.ReplaceError(iParam, esriGPMessageType.esriGPMessageTypeError, CStr(pGPParam.DisplayName & " Value is required."))
                        End If
                    End If
                End If
            Next


            Return pMsgs

        Catch ex As Exception
            ' Any exception ends the loop early. The error is added to the messages gathered so
            ' far, which are returned rather than thrown.
            pMsgs.AddError(2, "EH " & Err.Description & " Validate")
            Return pMsgs
        End Try

    End Function

    ''' <summary>
    ''' Reads every parameter by index and turns empty or non-numeric entries into defaults. It then
    ''' hands one command line to LORBEVAN_RunFunction. Problems are reported through message rather
    ''' than thrown.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As esriSystem.IArray, _
                ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute


        Dim CmdStr As String
        Dim ErrStr As String
        Dim FuncStr As String
        Dim pFeatureClass As IFeatureClass = Nothing

        Try

            ' The values array is stored in the shared field, replacing any definitions Validate
            ' may have cached there.
            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Values coming from model variables arrive wrapped as IGPVariable and are unpacked
            ' first. The same step repeats for every index below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Only the feature class is needed, so no query filter is requested. Its dataset path
            ' is placed in the command later.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sShapeFile As String = pGPValue.GetAsText



            ' The environment manager is cast to the settings interface to read the
            ' OverwriteOutput option.
            Dim pGPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings = envMgr

            ' If the output already exists, it is deleted before export when overwriting is
            ' allowed. Otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) = True Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(sShapeFile & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sShapeFile & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            ' Indexes 2 and 3 are read as plain text and quoted later. They keep that same order
            ' in the command string.
            pGPParam = pArray.Element(2)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sLabelField As String = pGPValue.GetAsText


            pGPParam = pArray.Element(3)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sKMLDescript As String = pGPValue.GetAsText

            pGPParam = pArray.Element(4)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim iTransparency As Integer
            ' Empty or non-numeric text gives 0. The domain already limits any entered value to
            ' the range 0 through 100.
            If IsNumeric(pGPValue.GetAsText) Then
                iTransparency = CInt(pGPValue.GetAsText)
            Else
                iTransparency = 0
            End If

            pGPParam = pArray.Element(5)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The Z source text is passed on exactly as chosen, including an empty string when
            ' nothing was picked.
            Dim sZSource As String = pGPValue.GetAsText
            pGPParam = pArray.Element(6)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sZField As String = pGPValue.GetAsText
            pGPParam = pArray.Element(7)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dZConstant As Double
            If IsNumeric(pGPValue.GetAsText) Then
                ' The text is converted implicitly to Double. Empty or non-numeric text gives 0.
                dZConstant = pGPValue.GetAsText
            Else
                dZConstant = 0
            End If

            pGPParam = pArray.Element(8)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sZUnit As String = pGPValue.GetAsText
            ' Empty units default to Meters and an empty type defaults to Absolute, which are the
            ' first codes in their domains.
            If sZUnit = String.Empty Then
                sZUnit = "Meters"
            End If
            pGPParam = pArray.Element(9)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sZType As String = pGPValue.GetAsText
            If sZType = String.Empty Then
                sZType = "Absolute"
            End If
            pGPParam = pArray.Element(10)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The value is assigned straight to IGPBoolean, so index 10 must hold a Boolean value.
            ' An unset extrude then reads as False.
            Dim pGPBoolean As IGPBoolean = pGPValue
            Dim bExtrude As Boolean = pGPBoolean.Value

            pGPParam = pArray.Element(11)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sFillColour As String = pGPValue.GetAsText
            ' When nothing is chosen, fill becomes Blue and, just below, line becomes Grey.
            If sFillColour = String.Empty Then
                sFillColour = "Blue"
            End If
            pGPParam = pArray.Element(12)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sLineColour As String = pGPValue.GetAsText
            If sLineColour = String.Empty Then
                sLineColour = "Grey"
            End If
            pGPParam = pArray.Element(13)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dLineWidth As Double
            ' Empty or non-numeric width text gives 1.
            If IsNumeric(pGPValue.GetAsText) Then
                dLineWidth = pGPValue.GetAsText
            Else
                dLineWidth = 1
            End If
            pGPParam = pArray.Element(14)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' Read through IGPBoolean the same way as extrude. For point inputs, Validate has
            ' already set this to True.
            pGPBoolean = pGPValue
            Dim bExportInfoPoints As Boolean = pGPBoolean.Value
            pGPParam = pArray.Element(15)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sInfoSymb As String = pGPValue.GetAsText
            ' An empty info symbol defaults to Info.
            If sInfoSymb = String.Empty Then
                sInfoSymb = "Info"
            End If
            pGPParam = pArray.Element(16)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dInfoScale As Double
            ' Empty or non-numeric scale text gives 1.
            If IsNumeric(pGPValue.GetAsText) Then
                dInfoScale = pGPValue.GetAsText
            Else
                dInfoScale = 1
            End If
            pGPParam = pArray.Element(17)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim iPrecision As Integer

            ' Only an empty string gives the default of 6. Any other text goes through CInt, and
            ' the domain keeps entered values from 0 to 15.
            If Len(pGPValue.GetAsText) = 0 Then
                iPrecision = 6
            Else
                iPrecision = CInt(pGPValue.GetAsText)
            End If

            ' FuncStr is the first token of the command and also names the function in the failure
            ' message. ErrStr is appended to that message.
            ErrStr = "Check log file for details."
            FuncStr = "ExportToGoogle"

            ' The dataset path comes from the decoded feature class, not from the layer text. Like
            ' the other text values, it is wrapped in double quotes so spaces inside a value stay
            ' part of one token.
            Dim sShp As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim sShapeF As String = """" & sShapeFile & """"
            sLabelField = """" & sLabelField & """"
            sKMLDescript = """" & sKMLDescript & """"
            sZSource = """" & sZSource & """"
            sZUnit = """" & sZUnit & """"
            sZType = """" & sZType & """"
            sFillColour = """" & sFillColour & """"
            sLineColour = """" & sLineColour & """"
            sInfoSymb = """" & sInfoSymb & """"

            ' Numbers and Booleans go in unquoted, in their default text form, and so does the Z
            ' field name. Example: transparency 40, Z source Field, Z field ELEV and every other
            ' entry left at its default gives: ExportToGoogle "dataset path" "output path" "index
            ' 2 text" "index 3 text" 40 "Field" ELEV 0 "Meters" "Absolute" False "Blue" "Grey" 1
            ' False "Info" 1 6.
            CmdStr = FuncStr & " " & sShp & " " & sShapeF & " " & sLabelField & " " _
            & sKMLDescript & " " & iTransparency & " " & sZSource & " " & sZField & " " _
            & dZConstant & " " & sZUnit & " " & sZType & " " & bExtrude & " " & sFillColour & " " _
            & sLineColour & " " & dLineWidth & " " & bExportInfoPoints & " " & sInfoSymb & " " & dInfoScale & " " & iPrecision

            ' A False result is reported as an error that points to the log. An exception in any
            ' step above falls through to the Catch below.
            Dim boolReturn As Boolean = LORBEVAN_RunFunction(CmdStr)

            If boolReturn = False Then
                message.AddError(2, "Error occured in " & FuncStr & ErrStr)
                Exit Sub
            End If
            Exit Sub
        Catch
            ' Err.Description carries the text of the caught exception into the tool's messages.
            message.AddError(2, "Export To Google Earth error: " & Err.Description)
        End Try

    End Sub

End Class
