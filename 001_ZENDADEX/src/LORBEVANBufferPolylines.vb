' Defines a geoprocessing tool that buffers polyline features into polygons by passing its inputs,
' as one command line, to an external runner. ParameterInfo builds ten parameters in a fixed
' order, and both Validate and Execute read values by that same index, so reordering parameters
' means changing all three places together. Validate runs the framework's standard checks, then
' works per index: it derives the polygon output schema, rejects negative distances, and prunes or
' corrects the rows of the dissolve and update-rule tables. Execute unpacks each value, handles an
' existing output according to the overwrite setting, checks that a distance or a distance field
' was given, and joins everything into a space-separated argument string for LORBEVAN_RunFunction.
' The fields pArray and pGPValue are shared by both methods and are overwritten on each call.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Environment

''' <summary>
''' Implements IGPFunction so the geoprocessing framework can describe, validate and run the tool,
''' and IGPToolBackground so it can report whether it may run in the background.
''' </summary>
Public Class LORBEVANBufferPolylines
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the unpacked value of the parameter currently being examined; Validate
    ''' and Execute both overwrite it for each index, so it carries nothing meaningful from one call
    ''' to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions that Validate builds on its first call; Execute replaces it
    ''' with the run's value array, and later Validate calls on the same instance then loop over
    ''' that array instead of fresh definitions.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single GPUtilities instance, reused for unpacking and packing values, existence checks,
    ''' deletion, and decoding layers and tables.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

#Region "Constructor"
    ''' <summary>
    ''' No setup is needed here; pArray is filled lazily by Validate or Execute.
    ''' </summary>
    Public Sub New()


    End Sub
#End Region

#Region "IGPToolBackground"
    ''' <summary>
    ''' The answer is fetched from ETCommon.ET_AllowBackground every time it is read; the setter
    ''' discards assigned values, so the framework cannot change it.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
#End Region

#Region "ESRI.ArcGIS.Geoprocessing.IGPFunction Implemented Properties"
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Buffer Polylines"
        End Get
    End Property

    ''' <summary>
    ''' The name object comes from LORBEVANUtils.CreateFunctionNames for index 113; a different
    ''' index hands the framework a different name object.
    ''' </summary>
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(113)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1007
        End Get
    End Property

    ''' <summary>
    ''' The help file is resolved relative to the running application's directory, so it has to be
    ''' deployed alongside the assembly.
    ''' </summary>
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANBufferPolylines.xml"
        End Get
    End Property

    ''' <summary>
    ''' The framework identifies the function by this name, and it matches the base name of the
    ''' metadata file returned above.
    ''' </summary>
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANBufferPolylines"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the framework to use its default parameter dialog.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "ESRI.ArcGIS.Geoprocessing.IGPFunction Implemented Methods"
    ''' <summary>
    ''' No custom renderer is supplied for any output parameter.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports the tool as licensed unconditionally; no license check is made here.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh array of ten parameters on every read. Their insertion order defines indexes
    ''' 0 to 9, which Validate and Execute use through Element(i) on both the definition and value
    ''' arrays. Any exception raised while building returns Nothing instead of propagating to the
    ''' caller.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get


            'Set up the Parameter UID
            'Used for custom fields dialog
            Dim pUID As UID = New UID

            Try

                'Create an Array of parameters
                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                'Create each parameter

                'Param 0:  Input Polyline Feature Class
                Dim pParam1 As IGPParameterEdit = New GPParameter
                With pParam1
                    ' Restricting the domain to polylines is what guarantees that index 0 is a
                    ' polyline source when Validate and Execute decode it.
                    Dim pFCDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                    pFCDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                    .DataType = New GPFeatureLayerType
                    .Domain = pFCDomain
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    pParameters.Add(pParam1)
                End With


                'Param 1:  Feature Class Name
                Dim pParam2 As IGPParameterEdit = New GPParameter
                With pParam2
                    ' Declared as a feature class; its real schema is filled in later by Validate
                    ' for index 1, which switches the shape type to polygon and converts the field
                    ' list.
                    .DataType = New DEFeatureClassType
                    .Value = New DEFeatureClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Enabled = True
                    .Name = "out_feature_class"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    pParameters.Add(pParam2)
                End With


                'Param 2:  Buffer side
                Dim pParam3 As IGPParameterEdit = New GPParameter
                With pParam3
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Buffer side"
                    .Enabled = True
                    .Name = "buffer_side"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                    ' The selected code is placed unquoted into the argument string by Execute, so
                    ' any code added here must not contain spaces or it would split into two
                    ' tokens.
                    Dim pCvDomain As IGPCodedValueDomain = New GPCodedValueDomain
                    pCvDomain.AddStringCode("Both", "Both")
                    pCvDomain.AddStringCode("Left", "Left")
                    pCvDomain.AddStringCode("Right", "Right")
                    .Domain = pCvDomain
                    pParameters.Add(pParam3)
                End With


                'Param 3:  Shape end
                Dim pParam3a As IGPParameterEdit = New GPParameter
                With pParam3a
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Shape End"
                    .Enabled = True
                    .Name = "shape_end"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                    ' Execute accepts only these two codes and stops with an error on any other
                    ' text.
                    Dim pCvDomain As IGPCodedValueDomain = New GPCodedValueDomain
                    pCvDomain.AddStringCode("Round", "Round")
                    pCvDomain.AddStringCode("Flat", "Flat")
                    .Domain = pCvDomain

                    pParameters.Add(pParam3a)
                End With


                'Param 4:  Distance Linear
                Dim pParam4 As IGPParameterEdit = New GPParameter
                With pParam4
                    .DataType = New GPDoubleType()
                    .Value = New GPDouble
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Buffer Distance"
                    .Enabled = True
                    .Name = "buffer_distance"
                    ' Optional because a per-feature distance field may be used instead; Execute
                    ' requires at least one of the two, and Validate rejects negative values.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    pParameters.Add(pParam4)

                End With


                'Param 5:  Distance field
                Dim pParam5 As IGPParameterEdit = New GPParameter
                With pParam5
                    .DataType = New FieldType
                    ' Only the four numeric field types are offered; the dependency on
                    ' input_dataset lets the field list be drawn from whichever input layer is
                    ' chosen.
                    Dim pFldDom As IGPFieldDomain = New GPFieldDomain
                    pFldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                    pFldDom.AddType(esriFieldType.esriFieldTypeInteger)
                    pFldDom.AddType(esriFieldType.esriFieldTypeSingle)
                    pFldDom.AddType(esriFieldType.esriFieldTypeDouble)
                    .Domain = pFldDom
                    .Value = New Field
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Buffer Distance field"
                    .Enabled = True
                    .AddDependency("input_dataset")
                    .Name = "buffer_distance_field"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .ControlCLSID = pUID

                    pParameters.Add(pParam5)
                End With

                'Param 6:  Dissolve
                Dim pParam6 As IGPParameterEdit = New GPParameter
                With pParam6
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Dissolve buffers"
                    .Enabled = True
                    .Name = "dissolve_buffers"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    pParameters.Add(pParam6)
                End With


                'Param 7:  Multi-field Dissolve Fields dialog
                Dim pParam7 As IGPParameterEdit = New GPParameter
                ' A one-column value table of field names; Validate drops rows that name missing,
                ' geometry or non-editable fields, and Execute reads only column 0 when dissolve
                ' is on.
                With pParam7
                    Dim pTfieldUID As UID = New UID
                    pTfieldUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                    'Create a value table with InSpatialReference columns
                    Dim pValueTableType As IGPValueTableType = New GPValueTableType
                    'Field 1 data type
                    Dim pFt1 As IGPDataType = New FieldType
                    Dim pFldDom As IGPFieldDomain = New GPFieldDomain
                    pFldDom.AddType(esriFieldType.esriFieldTypeSmallInteger)
                    pFldDom.AddType(esriFieldType.esriFieldTypeInteger)
                    pFldDom.AddType(esriFieldType.esriFieldTypeSingle)
                    pFldDom.AddType(esriFieldType.esriFieldTypeDouble)
                    pFldDom.AddType(esriFieldType.esriFieldTypeString)
                    pFldDom.AddType(esriFieldType.esriFieldTypeDate)
                    .Domain = pFldDom
                    ' The same pFt1 object types both the column of the table type and the initial
                    ' empty value table, so the declared column and the starting value agree.
                    pValueTableType.AddDataType(pFt1, "Field", 10, pTfieldUID)

                    .DataType = pValueTableType

                    Dim pValueTable As IGPValueTable = New GPValueTable
                    pValueTable.AddDataType(pFt1)
                    .Value = pValueTable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Dissolve Fields"
                    .Enabled = True
                    .AddDependency("input_dataset")
                    .Name = "Dissolve_Fields"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .ControlCLSID = pUID

                    pParameters.Add(pParam7)
                End With

                'Param 8:  Statistics fields

                Dim pParameter_Stat As IGPParameterEdit = New GPParameter
                With pParameter_Stat
                    'Fields Dialog for parameter filling
                    Dim pTfieldUID As UID = New UID
                    pTfieldUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

                    ' The composite domain combines two field-type domains with the four rule
                    ' codes; beyond this, Validate forces each row's rule to suit its field's
                    ' type.
                    Dim pStatDom As IGPCodedValueDomain = New GPCodedValueDomain
                    pStatDom.AddStringCode("FIRST", "FIRST")
                    pStatDom.AddStringCode("SUM", "SUM")
                    pStatDom.AddStringCode("MIN", "MIN")
                    pStatDom.AddStringCode("MAX", "MAX")

                    Dim pFldDom1 As IGPFieldDomain = New GPFieldDomain
                    pFldDom1.AddType(esriFieldType.esriFieldTypeDouble)
                    pFldDom1.AddType(esriFieldType.esriFieldTypeInteger)
                    pFldDom1.AddType(esriFieldType.esriFieldTypeSingle)
                    pFldDom1.AddType(esriFieldType.esriFieldTypeString)
                    pFldDom1.AddType(esriFieldType.esriFieldTypeSmallInteger)
                    pFldDom1.AddType(esriFieldType.esriFieldTypeString)

                    Dim pFldDom2 As IGPFieldDomain = New GPFieldDomain
                    pFldDom2.AddType(esriFieldType.esriFieldTypeDouble)
                    pFldDom2.AddType(esriFieldType.esriFieldTypeInteger)
                    pFldDom2.AddType(esriFieldType.esriFieldTypeSingle)
                    pFldDom2.AddType(esriFieldType.esriFieldTypeString)
                    pFldDom2.AddType(esriFieldType.esriFieldTypeSmallInteger)

                    Dim pCompDom As IGPCompositeDomain
                    pCompDom = New GPCompositeDomain
                    pCompDom.AddDomain(pFldDom1)
                    pCompDom.AddDomain(pStatDom)
                    pCompDom.AddDomain(pFldDom2)

                    'Create a value table with InSpatialReference columns
                    Dim pValueTableType As IGPValueTableType = New GPValueTableType
                    Dim pFt As IGPDataType = New FieldType
                    ' Column 0 holds the field name and column 1 the rule text; Validate and
                    ' Execute read rows with GetValue(row, 0) and GetValue(row, 1) in exactly this
                    ' order.
                    pValueTableType.AddDataType(pFt, "Field", 10, pTfieldUID)
                    Dim pST As IGPDataType = New GPStringType
                    pValueTableType.AddDataType(pST, "Update Rule", 10, pTfieldUID)
                    .DataType = pValueTableType

                    Dim pValueTable As IGPValueTable = New GPValueTable
                    pValueTable.AddDataType(pFt)
                    pValueTable.AddDataType(pST)
                    .Value = pValueTable
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Attribute Update Rules"
                    .Enabled = True
                    .AddDependency("input_dataset")
                    .Name = "Update_Rules"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .ControlCLSID = pUID
                    .Domain = pCompDom

                    pParameters.Add(pParameter_Stat)
                End With


                'Param 9 Create Multipart
                Dim pParam9 As IGPParameterEdit = New GPParameter
                ' Read by Execute and appended as True or False as the final token of the argument
                ' string.
                With pParam9
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Create Multipart"
                    .Enabled = True
                    .Name = "Create_Multipart"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    pParameters.Add(pParam9)
                End With

                Return pParameters
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the standard checks through InternalValidate, then adds tool-specific checks by
    ''' parameter index, and may rewrite values in paramvalues: it packs a derived output schema
    ''' into index 1 and edits the value tables at indexes 7 and 8. Messages are indexed like
    ''' parameters, so ReplaceError(i, ...) attaches an error to parameter i. Any exception becomes
    ''' an error message instead of being thrown.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Dim pFC As IFeatureClass = Nothing
        Dim pMessage As IGPMessage
        Dim pMessagesOut As IGPMessages = New GPMessages
        Dim pParamOut As IGPParameter
        Dim pParam As IGPParameter
        Dim sText As String = String.Empty

        'Test the input values to see if there is enough information to execute.
        Try

            ' Definitions are built once and then cached; the loop below relies on pArray and
            ' paramvalues having the same count and order.
            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If


            ' InternalValidate returns the standard message array, read below by parameter index,
            ' which later steps overwrite with tool-specific errors or clear with ReplaceMessage.
            pMessagesOut = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            ' The index i serves both as the parameter position and as the message position.
            For i As Integer = 0 To pArray.Count - 1

                pParamOut = pArray.Element(i)
                pParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParam)

                pMessage = pMessagesOut.GetMessage(i)

                ' Empty parameters skip every custom check, so errors for missing required values
                ' come only from InternalValidate.
                If Not pGPValue.IsEmpty Then
                    'Checking some parameters when they have value used in the tool
                    ' This code will be usually used when the parameter has the Dependency set up
                    '############################################################

                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then

                            'sInputPolylinesPath
                            ' 0 - Input Polyline Feature Class
                            Dim sInPolylines As String
                            sInPolylines = pGPValue.GetAsText
                            ' Paths containing % are passed through ET_DecodeVars before use; the
                            ' same step is repeated for the output path in each branch that reads
                            ' it.
                            If sInPolylines.Contains("%") Then sInPolylines = ET_Utils.ET_DecodeVars(sInPolylines)

                            Dim pQueryFilter As IQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, pQueryFilter)

                        End If

                    ElseIf i = 1 Then

                        'sOutputPath
                        ' 1 - output Feature Class
                        '##########################################
                        Dim sOutFeatureClass As String
                        sOutFeatureClass = pGPValue.GetAsText
                        If sOutFeatureClass.Contains("%") Then sOutFeatureClass = ET_Utils.ET_DecodeVars(sOutFeatureClass)


                        'Check if the output path is usable
                        Dim sType As String
                        ' ET_DatasourceTypeDetail classifies the output location. Only Shapefile,
                        ' PGDB and FGDB are handled below; any other non-empty type becomes an
                        ' error, and an empty result skips the schema derivation entirely.
                        sType = UsedInGP.ET_DatasourceTypeDetail(sOutFeatureClass)

                        If sType <> String.Empty Then

                            Dim pUsingParam As IGPParameter
                            Dim pUsingDET As IDETable
                            Dim pUsingVal As IGPValue

                            'Get the input dataset parameter
                            pUsingParam = paramvalues.Element(0)
                            pUsingVal = pGPUtilities.UnpackGPValue(pUsingParam)

                            'Open table
                            pUsingDET = pGPUtilities.DecodeDETable(pUsingVal)
                            ' Exit Try leaves the whole parameter loop and returns the messages
                            ' collected so far, so later parameters receive no custom checks on
                            ' this pass.
                            If pUsingDET Is Nothing Then Exit Try

                            Dim pIn_DEFC As IDEFeatureClass
                            Dim pIn_DET As IDETable
                            Dim pIn_FldEdit As IFieldsEdit

                            'get input fields for filling table
                            pIn_DEFC = pUsingDET
                            pIn_FldEdit = pUsingDET.Fields

                            'clone input fields for filling table
                            Dim pIn_frFieldsClone As IClone
                            ' Cloning leaves the input dataset's own field collection untouched
                            ' while the copy is converted for the output.
                            pIn_frFieldsClone = pIn_FldEdit
                            Dim pIn_frFields_Edit As IFieldsEdit
                            pIn_frFields_Edit = pIn_frFieldsClone.Clone

                            'Create fields for the current output type
                            Dim pOutCollection As IFields = Nothing

                            Select Case sType
                                Case "Shapefile"
                                    ' Shapefile outputs have their fields converted by
                                    ' ET_ConvertToDbfFields2, working from the cloned input
                                    ' fields.
                                    pOutCollection = UsedInGP.ET_ConvertToDbfFields2(pIn_frFields_Edit, Nothing)
                                Case "PGDB", "FGDB"
                                    ' check if out FC exists
                                    Dim bTemp As Boolean = True
                                    ' ET_DoesPGDBFeatureClassExist also sets bTemp; when the class
                                    ' exists and bTemp comes back False, the name is rejected on
                                    ' parameter 1 and validation stops.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutFeatureClass, bTemp) Then
                                        If Not bTemp Then
                                            pMessagesOut.ReplaceError(i, 2, pParamOut.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                                            Exit Try
                                        End If
                                    End If
                                    ' Geodatabase outputs use ET_ConvertToPGDBFields2. If either
                                    ' conversion returns Nothing, the unconverted clone stays as
                                    ' the output field list.
                                    pOutCollection = UsedInGP.ET_ConvertToPGDBFields2(pIn_frFields_Edit)
                                Case Else
                                    pMessagesOut.ReplaceError(i, 2, pParamOut.DisplayName + " Unsupported output workspace")
                                    Exit Try

                            End Select

                            'If no error occured the output field collection is set.
                            If Not pOutCollection Is Nothing Then pIn_frFields_Edit = pOutCollection


                            ' Set out Feature class
                            Dim pClone As IClone
                            Dim pGPValCopy As IGPValue

                            ' The output value is cloned before its shape type and fields are
                            ' changed, and the altered copy is packed back into the parameter, so
                            ' the framework sees a polygon feature class with the converted fields
                            ' as the tool's output schema.
                            pClone = pGPValue
                            pGPValCopy = pClone.Clone

                            pIn_DEFC = pGPValCopy
                            ' Buffers around lines are areas, so the derived output is declared as
                            ' polygon whatever geometry the input has.
                            pIn_DEFC.ShapeType = esriGeometryType.esriGeometryPolygon

                            'Set Fields
                            pIn_DET = pIn_DEFC
                            pIn_DET.Fields = pIn_frFields_Edit

                            'Set output gp value
                            pGPValCopy = pIn_DET

                            pGPUtilities.PackGPValue(pGPValCopy, pParam)

                        End If

                    ElseIf i = 2 Then

                    ElseIf i = 3 Then

                    ElseIf i = 4 Then

                        ' 4 - Buffer distance
                        '##########################################

                        If pGPValue.GetAsText < 0 Then
                            ' Zero passes this check; Execute rejects a zero distance only when no
                            ' distance field is given either.
                            pMessagesOut.ReplaceError(i, 2, pParamOut.DisplayName + ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 5 Then

                    ElseIf i = 6 Then

                        Dim pdissolve_boolean As IGPBoolean
                        Dim b_dissolve As Boolean

                        ' The dissolve and update-rule tables below are checked regardless of what
                        ' this flag holds.
                        pdissolve_boolean = pGPValue
                        b_dissolve = pdissolve_boolean.Value

                    ElseIf i = 7 Then

                        'Dissolve fields
                        '##################################
                        Dim pDissolveFieldsParam1 As IGPParameter
                        Dim pDissolveFieldsParam2 As IGPParameter
                        Dim pDissolveFieldsVal1 As IGPValue
                        Dim pDissolveFieldsVal2 As IGPValue

                        'Get the input dataset and output feature class parameters
                        pDissolveFieldsParam1 = paramvalues.Element(0)
                        pDissolveFieldsParam2 = paramvalues.Element(1)
                        pDissolveFieldsVal1 = pGPUtilities.UnpackGPValue(pDissolveFieldsParam1)
                        pDissolveFieldsVal2 = pGPUtilities.UnpackGPValue(pDissolveFieldsParam2)


                        Dim sOutFeat1 As String
                        sOutFeat1 = pDissolveFieldsVal2.GetAsText
                        If sOutFeat1.Contains("%") Then sOutFeat1 = ET_Utils.ET_DecodeVars(sOutFeat1)

                        Dim sDissParam1Type As String
                        sDissParam1Type = UsedInGP.ET_DatasourceTypeDetail(sOutFeat1)

                        'Open table
                        Dim pUsingDET As IDETable
                        ' If the input cannot be opened as a table, validation stops here.
                        ' Otherwise the input's fields are cloned, and each row of the dissolve
                        ' table is looked up among them by name.
                        pUsingDET = pGPUtilities.DecodeDETable(pDissolveFieldsVal1)
                        If pUsingDET Is Nothing Then Exit Try

                        Dim pIn_DEFC As IDEFeatureClass
                        Dim pIn_FldEdit As IFieldsEdit

                        'get input fields for filling table
                        pIn_DEFC = pUsingDET
                        pIn_FldEdit = pUsingDET.Fields

                        'clone input fields for filling table
                        Dim pIn_frFieldsClone As IClone
                        pIn_frFieldsClone = pIn_FldEdit
                        Dim pIn_frFields_Edit As IFieldsEdit
                        pIn_frFields_Edit = pIn_frFieldsClone.Clone

                        Dim pDissFields As IGPValueTable
                        pDissFields = pGPValue

                        ' Rows naming a missing field, a geometry field or a non-editable field
                        ' are removed. Only one row is removed per pass, because Exit For follows
                        ' each RemoveRecord, which also avoids reading past the now shorter table.
                        ' For example, if rows Shape and ABC are both invalid, Shape goes on this
                        ' pass and ABC on the next Validate call.
                        For k As Integer = 0 To pDissFields.RecordCount - 1

                            Dim pDissFldVal As IGPValue
                            pDissFldVal = pDissFields.GetValue(k, 0)

                            If Not pDissFldVal.IsEmpty Then
                                Dim pDissFldName As String
                                pDissFldName = pDissFldVal.GetAsText

                                Dim iDissFldIndex As Integer
                                iDissFldIndex = pIn_frFields_Edit.FindField(pDissFldName)

                                ' FindField returns -1 when no field of that name exists.
                                If Not iDissFldIndex = -1 Then
                                    Dim pDissField As IField
                                    pDissField = pIn_frFields_Edit.Field(iDissFldIndex)

                                    If Not pDissField.Type = esriFieldType.esriFieldTypeGeometry Then 'shapefields are not valid for transfer

                                        If Not pDissField.Editable Then
                                            pDissFields.RemoveRecord(k)
                                            Exit For
                                        End If

                                    Else
                                        pDissFields.RemoveRecord(k)
                                        Exit For

                                    End If

                                Else
                                    pDissFields.RemoveRecord(k)
                                    Exit For

                                End If

                            End If

                        Next k

                    ElseIf i = 8 Then

                        Dim pUpdateRulesFieldsParam1 As IGPParameter
                        Dim pUpdateRulesFieldsParam2 As IGPParameter
                        Dim pUpdateRulesFieldsVal1 As IGPValue
                        Dim pUpdateRulesFieldsVal2 As IGPValue

                        'Get input parameters
                        pUpdateRulesFieldsParam1 = paramvalues.Element(0)
                        pUpdateRulesFieldsParam2 = paramvalues.Element(1)
                        pUpdateRulesFieldsVal1 = pGPUtilities.UnpackGPValue(pUpdateRulesFieldsParam1)
                        pUpdateRulesFieldsVal2 = pGPUtilities.UnpackGPValue(pUpdateRulesFieldsParam2)

                        'Decode output feature class
                        Dim sOutFeat2 As String
                        sOutFeat2 = pUpdateRulesFieldsVal2.GetAsText
                        If sOutFeat2.Contains("%") Then sOutFeat2 = ET_Utils.ET_DecodeVars(sOutFeat2)

                        Dim sUpdateRulesParam2Type As String
                        sUpdateRulesParam2Type = UsedInGP.ET_DatasourceTypeDetail(sOutFeat2)

                        'Open table
                        Dim pUsingDET As IDETable
                        pUsingDET = pGPUtilities.DecodeDETable(pUpdateRulesFieldsVal1)
                        If pUsingDET Is Nothing Then Exit Try

                        Dim pIn_DEFC As IDEFeatureClass
                        Dim pIn_FldEdit As IFieldsEdit

                        'get input fields for filling table
                        pIn_DEFC = pUsingDET
                        pIn_FldEdit = pUsingDET.Fields

                        'clone input fields for filling table
                        Dim pIn_frFieldsClone As IClone
                        pIn_frFieldsClone = pIn_FldEdit
                        Dim pIn_frFields_Edit As IFieldsEdit
                        pIn_frFields_Edit = pIn_frFieldsClone.Clone

                        'Make sure that the field rules specified are either sum, min, max or first 
                        Dim pUpdateRulesTable As IGPValueTable
                        pUpdateRulesTable = pGPValue
                        Dim sUpdateFieldName As String = String.Empty
                        Dim sUpdateFieldRule As String = String.Empty

                        ' Each named row is checked against the input fields. Rows for missing,
                        ' geometry or non-editable fields are removed one per pass, as in the
                        ' dissolve table, and the rule column of every remaining row is made to
                        ' suit the field type.
                        For iRow As Integer = 0 To pUpdateRulesTable.RecordCount - 1

                            Dim pUpdateRulesFieldVal As IGPValue
                            pUpdateRulesFieldVal = pUpdateRulesTable.GetValue(iRow, 0)

                            If Not pUpdateRulesFieldVal.IsEmpty Then
                                Dim sUpdateRuleFld As String = pUpdateRulesFieldVal.GetAsText
                                Dim sUpdateRule As String = String.Empty

                                Dim iFldIndex As Integer
                                iFldIndex = pIn_frFields_Edit.FindField(sUpdateRuleFld)

                                If iFldIndex <> -1 Then
                                    Dim pUpdateRuleField As IField
                                    pUpdateRuleField = pIn_frFields_Edit.Field(iFldIndex)

                                    If pUpdateRuleField.Type <> esriFieldType.esriFieldTypeGeometry Then 'shapefields are not valid for transfer

                                        If Not pUpdateRuleField.Editable Then
                                            pUpdateRulesTable.RemoveRecord(iRow)
                                            Exit For
                                        Else

                                            Dim pDissolveFldValue As IGPValue
                                            pDissolveFldValue = pUpdateRulesTable.GetValue(iRow, 1)
                                            Dim pStringFld As IGPString
                                            pStringFld = New GPString

                                            ' An empty rule is filled with a default, SUM for
                                            ' numeric fields and FIRST for all others, and the
                                            ' message for parameter 8 is cleared so the filled row
                                            ' is not reported.
                                            If pDissolveFldValue.IsEmpty Then
                                                ' In esriFieldType, SmallInteger, Integer, Single
                                                ' and Double sort at or below Double, so this test
                                                ' treats those four as numeric and everything above
                                                ' as non-numeric.
                                                If pUpdateRuleField.Type <= esriFieldType.esriFieldTypeDouble Then
                                                    pStringFld.Value = "SUM"
                                                Else
                                                    pStringFld.Value = "FIRST"
                                                End If
                                                pUpdateRulesTable.SetValue(iRow, 1, pStringFld)
                                                pMessagesOut.ReplaceMessage(i, "")

                                            Else
                                                sUpdateRule = pDissolveFldValue.GetAsText
                                                ' For an Integer field, MIN or MAX is kept and
                                                ' anything else, such as FIRST, becomes SUM. For a
                                                ' String or Date field, anything other than FIRST
                                                ' becomes FIRST, so a String row set to SUM ends up
                                                ' as FIRST.
                                                If pUpdateRuleField.Type <= esriFieldType.esriFieldTypeDouble Then

                                                    If sUpdateRule <> "SUM" And sUpdateRule <> "MIN" And sUpdateRule <> "MAX" Then
                                                        pStringFld.Value = "SUM"  ' only one string for the update role for all number fields
                                                        pUpdateRulesTable.SetValue(iRow, 1, pStringFld)
                                                        pMessagesOut.ReplaceMessage(i, "")
                                                    End If
                                                Else
                                                    If sUpdateRule <> "FIRST" Then
                                                        pStringFld.Value = "FIRST"
                                                        pUpdateRulesTable.SetValue(iRow, 1, pStringFld)
                                                        pMessagesOut.ReplaceMessage(i, "")
                                                    End If
                                                End If
                                            End If

                                        End If


                                    Else
                                        pUpdateRulesTable.RemoveRecord(iRow)
                                        Exit For

                                    End If

                                Else
                                    pUpdateRulesTable.RemoveRecord(iRow)
                                    Exit For

                                End If

                            End If

                        Next iRow

                    ElseIf i = 9 Then

                    End If

                End If
            Next i

        Catch ex As Exception
            ' Err.Description holds the text of the caught exception; the messages gathered up to
            ' that point are returned along with this error.
            pMessagesOut.AddError(2, "EH " + Err.Description + " Validate")
            Return pMessagesOut
        End Try
        Return pMessagesOut
    End Function

    ''' <summary>
    ''' Reads each parameter by index and builds a single space-separated command whose token order
    ''' is fixed: command name, input path, output path, side, end shape, distance, distance field,
    ''' dissolve flag, dissolve fields, update rules and multipart flag. Problems are reported
    ''' through message and end the run early, and nothing is thrown to the caller.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim pFC As IFeatureClass = Nothing

        Dim pParam As IGPParameter
        Dim pOutFC As IFeatureClass = Nothing

        Try
            ' From here on, pArray holds values rather than definitions; every Element(i) below
            ' relies on the parameter order set in ParameterInfo.
            pArray = paramvalues

            'Checking all the required fields have value
            '###########################################################################

            'sInputPolylinesPath
            ' 0 - Input Polyline Feature Class
            '##########################################
            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values wrapped in a GP variable are unpacked first; the same two-line pattern is
            ' repeated for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim pQueryFilter As IQueryFilter = Nothing
            ' pFC receives the decoded feature class, and it is later used to obtain the input
            ' path sent to the runner.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFC, pQueryFilter)


            'sOutputPath
            ' 1 - output feature class
            '##########################################
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sOutputPath As String
            sOutputPath = pGPValue.GetAsText

            'Check if the output already exists
            Dim pGPSettings As IGeoProcessorSettings
            ' envMgr is read through IGeoProcessorSettings to reach the overwrite option.
            pGPSettings = envMgr
            ' When overwrite is on, the existing output is deleted before the engine runs.
            ' Otherwise an error is added and the run stops.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput Then
                    message.AddWarning(sOutputPath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutputPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If


            ' 2 - sBufferSide
            '##########################################
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim sBufferSide As String
            ' The side text is passed through unchecked; only the coded domain in ParameterInfo
            ' limits it to Both, Left or Right.
            sBufferSide = pGPValue.GetAsText


            ' 3 - sEndShape
            '##########################################
            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim sEndShape As String
            sEndShape = pGPValue.GetAsText

            Dim bEndShape As Boolean
            ' Only Flat or Round is accepted; any other text stops the run before the runner is
            ' ever called.
            If sEndShape = "Flat" Then
                bEndShape = True
            ElseIf sEndShape = "Round" Then
                bEndShape = False
            Else
                message.AddError(2, "Incorrect buffer end type")
                Exit Sub
            End If


            ' 4 - dBuffDist
            '##########################################
            pParam = pArray.Element(4)
            Dim dBuffDist As Double = 0
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)


            If Not pGPValue.IsEmpty Then
                ' The text is converted to Double by Visual Basic's implicit conversion, which
                ' follows the current culture's number format.
                dBuffDist = pGPValue.GetAsText
            End If


            ' 5 - sBuffDistField
            '##########################################
            pParam = pArray.Element(5)
            Dim sBuffDistField As String = ""
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The field name is trimmed, so a value made only of spaces counts as no field in the
            ' check below.
            If Not pGPValue.IsEmpty Then sBuffDistField = Trim(pGPValue.GetAsText)


            ' At least one distance source is needed. For example, distance 0 with field WIDTH
            ' passes, distance 25 with no field passes, and distance 0 with no field stops here.
            If sBuffDistField = "" And dBuffDist = 0 Then
                message.AddError(2, "At least one of the parameters (Buffer Distance field or Buffer Distance) is required")
                Exit Sub
            End If


            ' 6 - bDissolve
            '##########################################
            pParam = pArray.Element(6)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim pGPBoolean As IGPBoolean
            pGPBoolean = pGPValue
            Dim bDissolve As Boolean
            bDissolve = pGPBoolean.Value


            Dim sDissolveFlds As String = ""
            Dim sStatFlds As String = ""

            ' Dissolve fields and update rules are read only when dissolve is on; otherwise both
            ' stay empty and are sent as empty quoted tokens.
            If bDissolve Then

                ' 7 - Dissolve Fields
                '##########################################
                pParam = pArray.Element(7)

                pGPValue = pParam.Value
                If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

                Dim sDissolveFieldsText As String = pGPValue.GetAsText
                Dim sDissolveFieldsVaL As New List(Of String)
                Dim sDissolvFldVal As String

                Dim pDissolveFieldsTable As IGPValueTable
                pDissolveFieldsTable = pGPValue
                If pDissolveFieldsTable.RecordCount > 0 Then
                    ' Rows with an empty field name are skipped, and the remaining names keep
                    ' their table order.
                    For k As Integer = 0 To pDissolveFieldsTable.RecordCount - 1

                        Dim pDissolveFldNameVal As IGPValue
                        pDissolveFldNameVal = pDissolveFieldsTable.GetValue(k, 0)
                        If Not pDissolveFldNameVal.IsEmpty Then

                            sDissolvFldVal = pDissolveFldNameVal.GetAsText 'name of the field

                            sDissolveFieldsVaL.Add(sDissolvFldVal)
                        End If

                    Next k
                End If

                Dim sDissolveTypesDic As New Dictionary(Of String, String)

                ' 8 - Attribute Update Rules
                '##########################################
                pParam = pArray.Element(8)

                pGPValue = pParam.Value
                If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

                Dim sStatFieldsValDic As New Dictionary(Of String, String)
                Dim sStatFldTypeVal As String = String.Empty

                Dim pStatFieldsTable As IGPValueTable
                pStatFieldsTable = pGPValue

                ' Only rows that have both a field name and a rule are kept.
                For k As Integer = 0 To pStatFieldsTable.RecordCount - 1

                    Dim pStatsFldNameVal As IGPValue
                    pStatsFldNameVal = pStatFieldsTable.GetValue(k, 0)
                    If Not pStatsFldNameVal.IsEmpty Then

                        Dim sStatFldVal As String = pStatsFldNameVal.GetAsText  'name of the field


                        Dim pStatsFldTypeVal As IGPValue
                        pStatsFldTypeVal = pStatFieldsTable.GetValue(k, 1)

                        If Not pStatsFldTypeVal.IsEmpty Then
                            Dim sStatFldTypeOption As String = pStatsFldTypeVal.GetAsText

                            ' For a field listed twice, the first rule wins because later
                            ' duplicates are ignored; rows POP with SUM and then POP with MAX give
                            ' POP mapped to SUM.
                            If Not sStatFieldsValDic.ContainsKey(sStatFldVal) Then
                                sStatFieldsValDic.Add(sStatFldVal, sStatFldTypeOption)
                            End If

                        End If

                    Else
                        Continue For
                    End If

                Next

                ' stringListFromList and stringListFromDic turn the collected names, and the name
                ' and rule pairs, into single strings for the argument list.
                sDissolveFlds = UsedInGP.stringListFromList(sDissolveFieldsVaL)
                sStatFlds = UsedInGP.stringListFromDic(sStatFieldsValDic)

            End If

            ' Both strings are wrapped in double quotes whether or not dissolve is on, so each
            ' stays a single token in the space-separated list even when it is empty.
            sDissolveFlds = """" & sDissolveFlds & """"
            sStatFlds = """" & sStatFlds & """"

            ' 9 - Create Multipart
            '##########################################
            pParam = pArray.Element(9)

            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            pGPBoolean = pGPValue
            Dim bMultipart As Boolean
            bMultipart = pGPBoolean.Value


            Dim strMessage As String
            Dim sSERVER As String
            strMessage = "Check log file for details."
            ' The first token names the command for the runner, and it also appears in the failure
            ' message below.
            sSERVER = "BufferPolylines"

            Dim sInputPolylinesPath As String
            sInputPolylinesPath = """" + UsedInGP.ET_GetDatasetPath(pFC) + """"
            sOutputPath = """" + sOutputPath + """"
            ' The input path comes from the decoded feature class rather than the parameter text.
            ' The paths and the field name are quoted so spaces in them cannot split tokens. For a
            ' Left, Flat, 25-unit buffer with no field, no dissolve and no multipart, the string
            ' reads BufferPolylines "in" "out" Left Flat 25 "" False "" "" False.
            sBuffDistField = """" + sBuffDistField + """"
            ' Defining arguments array
            Dim sArguments As String = sSERVER & " " & _
                                       sInputPolylinesPath & " " & _
                                       sOutputPath & " " & _
                                       sBufferSide & " " & _
                                       sEndShape & " " & _
                                       dBuffDist & " " & _
                                       sBuffDistField & " " & _
                                       bDissolve.ToString & " " & _
                                       sDissolveFlds & " " & _
                                       sStatFlds & " " & _
                                       bMultipart.ToString


            ' Calling ETGeoWizards with geoprocessing command name and its parameters
            If Not LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sArguments) Then
                ' A False result from LORBEVAN_RunFunction becomes an error naming the command and
                ' pointing to the log file, rather than giving details here.
                message.AddError(2, "Error occured in " & sSERVER & strMessage)
                Exit Sub
            End If

        Catch
            ' Any exception raised in Execute is reported as an error carrying its description
            ' instead of being thrown.
            message.AddError(2, "Buffer Polylines error: " & Err.Description)
        End Try

    End Sub


#End Region


End Class
