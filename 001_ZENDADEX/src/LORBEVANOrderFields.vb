' Builds a geoprocessing tool that copies a feature class into a new output whose attribute fields
' are the ones the user picks from the input. ParameterInfo declares three parameters: the input
' layer, the output feature class, and a field pick list tied to the input. Validate runs while
' the dialog is edited. It drops bad picks from the field list, converts the kept fields for the
' output workspace type, and writes the resulting schema into the output parameter. Execute reads
' the same three positions, handles an existing output, and passes a quoted "OrderFields" command
' string to LORBEVAN_RunFunction. The class fields pGPValue and pArray are shared scratch state
' between these methods.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.AddIns
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Math
Imports System.Diagnostics.FileVersionInfo
Imports SA = ESRI.ArcGIS.SpatialAnalyst


Public Class LORBEVANOrderFields
    Implements IGPFunction
    Implements IGPToolBackground
    ''' <summary>
    ''' Scratch value that Validate and Execute overwrite for each parameter they read, so it holds
    ''' nothing between calls that either method relies on.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, while Execute replaces it
    ''' with the runtime parameter values. Whichever ran last decides what a later Validate loops
    ''' over.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

#Region "IGPToolBackground Members"
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' Evaluated on every read through ET_AllowBackground; the setter below ignores the
            ' assigned value.
            CanRunInBackground = ET_AllowBackground()
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
#End Region

#Region "IGPFunction Members"
    Private ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Order Fields"
        End Get
    End Property
    Private ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(50), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = 1091
        End Get
    End Property
    Private ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = "LORBEVANOrderFields.xml"
        End Get
    End Property
    Private ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "LORBEVANOrderFields"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' assume dynamically availability based on license status
        IsLicensed = True
    End Function
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Implement to describe the parameters accepted by the function 
            Dim pArray As IArray
            Try
                ' *******Must use UID with all caps http://forums.esri.com/Thread.asp?c=93&f=935&t=194782&mc=3#bac
                ' Allows well Known Type
                Dim pControlCLSID As UID = New UIDClass
                ' This class ID is assigned to the fields parameter's ControlCLSID further down,
                ' so only that parameter uses this control.
                pControlCLSID.Value = "{ECC50417-8F28-4829-89E2-E7026BEBFBB7}"

                ' Define an array for parameters.
                pArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParam As IGPParameterEdit

                'Input Feature class
                pParam = New GPParameter
                ' A feature layer type lets Execute call DecodeFeatureLayer to get both the
                ' feature class and any query filter.
                pParam.DataType = New GPFeatureLayerType
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = 0 'esriGPParameterTypeRequired
                ' ********The first ParameterInfo must be a Feature Layer
                pArray.Add(pParam)

                'Out Features
                pParam = New GPParameter
                ' The output must be a concrete DEFeatureClass so Validate can clone it and set
                ' ShapeType and Fields on it.
                pParam.DataType = New DEFeatureClassType
                'Feature Class output is a DEFeatureClass and Not IDEFeatureclass
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Enabled = True
                pParam.Name = "out_feature_class"
                pParam.ParameterType = 0
                pArray.Add(pParam)

                'Order Fields
                pParam = New GPParameter
                Dim pFieldType As IGPDataType
                Dim pValueTableType As IGPValueTableType

                'Pickable Value Table (allows pick list from Table)
                ' Arguments: UID = Pick List from Table, string = name of argument, fields specified in UID, width
                Dim pPickableUID As New UID
                pPickableUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                pValueTableType = New GPValueTableType
                pFieldType = New ESRI.ArcGIS.Geodatabase.FieldType
                ' Declares one column named "Field" with width 10, whose choices come from the
                ' pick-list UID.
                pValueTableType.AddDataType(pFieldType, "Field", 10, pPickableUID)
                pParam.DataType = pValueTableType
                Dim pValueTable As IGPValueTable = New GPValueTable
                ' The value table gets the same field data type as the declared column, so its
                ' records match the column definition.
                pValueTable.AddDataType(pFieldType)
                pParam.Value = pValueTable
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Fields to use"
                pParam.Enabled = True
                ' The dependency on the input parameter is what lets the pick list show the
                ' input's fields and lets Validate rebuild the output schema when the input
                ' changes.
                pParam.AddDependency("input_dataset")
                pParam.Name = "order_fields"
                pParam.ParameterType = 0     ' 0=required
                pParam.ControlCLSID = pControlCLSID
                pArray.Add(pParam)

                ParameterInfo = pArray
            Catch
                ' Any failure returns Nothing instead of a half-built array.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property
    Private Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Implement Optional. Called whenever the tool dialog is modified (not at execute time).

        Dim pGPMessages As IGPMessages = New GPMessages


        Try
            Dim sInputFeatureClass As String
            Dim sReferenceInfo As String
            Dim sIntoTable As String
            Dim iDim As Integer

            'Check that functions ParameterInfo are created
            If pArray Is Nothing Then pArray = ParameterInfo
            ' InternalValidate returns one message per parameter in the same order as pArray,
            ' which GetMessage(iDim) and ReplaceError(iDim, ...) rely on.
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            'Loop through the parameters
            For iDim = 0 To pArray.Count - 1
                Dim pParam As IGPParameter = pArray.Element(iDim)
                Dim pValue As IGPParameter = paramvalues.Element(iDim)
                ' Unpacking resolves model variables to their underlying value before the
                ' emptiness check.
                pGPValue = pGPUtilities.UnpackGPValue(pValue)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(iDim)

                ' An empty parameter is skipped. For the fields list this means the output schema
                ' is not rebuilt until at least one field is picked.
                If Not pGPValue.IsEmpty Then
                    Select Case iDim
                        Case 0 'Input Feature Class
                            If pGPUtilities.Exists(pGPValue) Then
                                sInputFeatureClass = pGPValue.GetAsText
                                If sInputFeatureClass.Contains("%") Then sInputFeatureClass = ET_Utils.ET_DecodeVars(sInputFeatureClass)
                            End If
                        Case 1 'output_feature_class
                            sIntoTable = pGPValue.GetAsText
                            If sIntoTable.Contains("%") Then sIntoTable = ET_Utils.ET_DecodeVars(sIntoTable)
                            Dim sDataType As String = UsedInGP.ET_DatasourceTypeDetail(sIntoTable)

                        Case 2 'Order Fields
                            ' Input and output are read straight from positions 0 and 1, whatever
                            ' happened to those parameters earlier in this loop.
                            Dim pInValue As IGPParameter = paramvalues.Element(0)
                            Dim pOutValue As IGPParameter = paramvalues.Element(1)
                            Dim pPickGPValue As IGPValue = pGPUtilities.UnpackGPValue(pInValue)
                            Dim pPutGPValue As IGPValue = pGPUtilities.UnpackGPValue(pOutValue)
                            'Check if output workspace is pgdb or shp
                            sReferenceInfo = pPutGPValue.GetAsText
                            If sReferenceInfo.Contains("%") Then sReferenceInfo = ET_Utils.ET_DecodeVars(sReferenceInfo)
                            Dim sType As String = UsedInGP.ET_DatasourceTypeDetail(sReferenceInfo)

                            'Get Field Info
                            Dim pInput As IDETable = pGPUtilities.DecodeDETable(pPickGPValue)
                            ' Exit For here leaves the whole parameter loop. Validate then returns
                            ' its messages and leaves the output parameter unchanged.
                            If pInput Is Nothing Then Exit For
                            ' The cast assumes the decoded input is a feature class, because its
                            ' ShapeType is copied to the output later.
                            Dim pInDEFcls As IDEFeatureClass = pInput
                            Dim pInFields As IFieldsEdit = pInput.Fields
                            Dim pClone As IClone = pInFields
                            ' Working on a clone keeps the conversions and the later Fields
                            ' assignment from touching the input's own field collection.
                            Dim pFields As IFieldsEdit = pClone.Clone

                            'Loop through delivered fieldlist to check for invalid field names or text fields
                            Dim pPickTable As IGPValueTable = pGPValue
                            'Not using list here. We're going to use the output above as a dictionary for order later
                            Dim dictReadFields As New Dictionary(Of String, String)
                            Dim iRecord As Integer
                            Dim iFldIndex As Integer
                            ' A pick is kept only if it names an existing, non-geometry, editable
                            ' field that has not already been picked.
                            For iRecord = 0 To pPickTable.RecordCount - 1
                                Dim pOneGPValue As IGPValue = pPickTable.GetValue(iRecord, 0)
                                If Not pOneGPValue.IsEmpty Then
                                    Dim InfName As String = pOneGPValue.GetAsText
                                    iFldIndex = pFields.FindField(InfName)
                                    If Not iFldIndex = -1 Then
                                        'Fieldname exist. Now check if field is valid
                                        Dim pfield As IField = pFields.Field(iFldIndex)
                                        If Not pfield.Type = esriFieldType.esriFieldTypeGeometry Then
                                            If pfield.Editable Then
                                                If dictReadFields.ContainsKey(InfName) Then
                                                    ' Exit For leaves only this record loop. Each pass
                                                    ' therefore removes at most one record, and picks
                                                    ' after it are not added to the dictionary this
                                                    ' time. Those fields are missing from the output
                                                    ' schema until the next Validate.
                                                    pPickTable.RemoveRecord(iRecord)
                                                    Exit For
                                                Else
                                                    dictReadFields.Add(InfName, "")
                                                End If
                                            Else
                                                pPickTable.RemoveRecord(iRecord)
                                                Exit For
                                            End If
                                        Else
                                            pPickTable.RemoveRecord(iRecord)
                                            Exit For
                                        End If
                                    Else
                                        'Fieldname doesn't exist. This should never happen
                                        pPickTable.RemoveRecord(iRecord)
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Fields are collected in the input's field order, not the pick order.
                            ' For example, with input fields Shape, NAME, AREA and picks AREA,
                            ' NAME, the list becomes NAME, AREA, and Shape is skipped because it
                            ' is geometry.
                            Dim arrReadFields As IFieldsEdit = New Fields
                            If Not pFields Is Nothing Then
                                Dim intFieldWalker As Integer
                                For intFieldWalker = 0 To pFields.FieldCount - 1
                                    Dim pfield As IField = pFields.Field(intFieldWalker)
                                    If Not pfield.Type = esriFieldType.esriFieldTypeGeometry Then
                                        If pfield.Editable Then
                                            Dim sPickFieldname As String = pfield.Name
                                            If dictReadFields.ContainsKey(sPickFieldname) Then
                                                arrReadFields.AddField(pfield)
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            Dim pOutFields As IFields = Nothing
                            ' sType, worked out from the output path, chooses the field-name
                            ' conversion for the target format.
                            Select Case sType
                                Case "Shapefile"
                                    'Check and convert fieldnames
                                    pOutFields = ET_ConvertToDbfFields2(arrReadFields, Nothing)
                                Case "PGDB", "FGDB"
                                    'Check and convert fieldnames
                                    pOutFields = ET_ConvertToPGDBFields2(arrReadFields)
                                Case Else
                                    'Because the ET_shape name field isn't added back
                                    'Its not possible as of 10.0 to set the name field
                                    'So we need do delete the field or throw an error
                                    pGPMessages.ReplaceError(iDim, 2, pParam.DisplayName & " Unsupported output workspace")
                                    ' Jumping to Cleanup skips the packing step, so the output
                                    ' parameter keeps its previous schema and the error is shown
                                    ' on the fields parameter.
                                    GoTo Cleanup
                            End Select
                            'Add fields back in. This needs to be all fields or they will be deleted
                            If Not pOutFields Is Nothing Then
                                ' If the conversion returns Nothing, pFields is still the full
                                ' cloned input field set, not just the picked fields.
                                pFields = pOutFields
                            End If

                            'Now create a backup output structure
                            pClone = pPutGPValue
                            ' The output value is cloned before editing, and the edited copy is
                            ' what gets packed back.
                            pPutGPValue = pClone.Clone
                            Dim pDeCls As IDEFeatureClass = pPutGPValue
                            ' The shape type comes from the input feature class so the output
                            ' geometry matches it.
                            pDeCls.ShapeType = pInDEFcls.ShapeType
                            Dim pInDEtable As IDETable = pDeCls
                            pInDEtable.Fields = pFields
                            pPutGPValue = pInDEtable
                            ' Packing the edited structure into the output parameter makes the new
                            ' schema visible to the dialog and to model tools downstream.
                            pGPUtilities.PackGPValue(pPutGPValue, pOutValue)

                    End Select
                End If
            Next
Cleanup:
            Validate = pGPMessages
        Catch
            ' Any exception becomes one error message built from Err.Description instead of a
            ' thrown error.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pGPMessages
        End Try
    End Function
    Private Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Implement the body of the function which is to be called by the
        ' Geoprocessor
        Dim pFClass As IFeatureClass = Nothing
        Try
            ' Set the pointer to first for the arguments
            pArray = paramvalues

            ' **************** Input feature class **********************
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Check if a model argument is delivered
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            ' DecodeFeatureLayer sets pFClass, whose dataset path becomes the first argument of
            ' the command string.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQueryFilter)

            ' **************** Output feature class *********************
            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            '	Check if a model argument is delivered
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim sOutFClass As String = pGPValue.GetAsText
            Dim psettings As IGeoProcessorSettings = envMgr
            ' With OverwriteOutput on, an existing output is deleted with a warning. Otherwise an
            ' error is raised and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If psettings.OverwriteOutput Then
                    message.AddWarning(sOutFClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, sOutFClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' **************** Order Fields **********************
            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            '	Check if a model argument is delivered
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pFieldList As New List(Of String)
            Dim pPickTable As IGPValueTable = pGPValue
            Dim iRecords As Integer
            ' Collects the non-empty picks in pick order and keeps only the first of any repeated
            ' name. For example, picks NAME, AREA, NAME give the list NAME, AREA.
            For iRecords = 0 To pPickTable.RecordCount - 1
                Dim pGPField As IGPValue = pPickTable.GetValue(iRecords, 0)
                If Not pGPField.IsEmpty Then
                    Dim sField As String = pGPField.GetAsText
                    If Not pFieldList.Contains(sField) Then pFieldList.Add(sField)
                End If
            Next

            Dim sMsg As String = "Check log file for details."
            Dim sFunctionName As String = "OrderFields"
            'Execute Order Fields with input values
            Dim sOrderFields As String = sFunctionName & " " & """" & ET_GetDatasetPath(pFClass) & """" & " " & """" & sOutFClass & """" & " " & """" & stringListFromList(pFieldList) & """"

            ' A False result only adds an error message; the Sub still reaches Exit Sub normally.
            Dim pRunResult As Boolean = LORBEVAN_RunFunction(sOrderFields)
            If Not pRunResult Then message.AddError(2, "Error occured in " & sFunctionName & sMsg)

            Exit Sub

        Catch
            ' Exceptions from any step above, including decoding or deleting, end up as this
            ' single error message.
            message.AddError(2, "Sort Shapes error: " & Err.Description)
        End Try
    End Sub
#End Region
End Class
