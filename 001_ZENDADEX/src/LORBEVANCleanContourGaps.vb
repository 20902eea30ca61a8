Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geoprocessing tool that checks its four parameters in Validate and, in Execute, passes them as
''' one space-separated argument string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Validate and Execute
''' both read parameters by position (0 input, 1 output, 2 gap size, 3 height field), so the order
''' in ParameterInfo must not change.
''' </summary>
Public Class LORBEVANCleanContourGaps
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Class Members"
  Dim pGPValue As IGPValue
  ''' <summary>
  ''' Holds the parameter definitions. Validate fills it once, on first use, but Execute replaces it
  ''' with the runtime values, so after Execute it holds whatever array was last passed in.
  ''' </summary>
  Dim pArray As IArray
  Dim pGPUtilities As GPUtilities = New GPUtilitiesClass
#End Region

#Region "GP Tool Background property"
  '###################################################################################################################################
  '### GP Tool Background property  '##################################################################################################
  '###################################################################################################################################
  '### Sets the tool to be cancelable '################################################################################################
  '###################################################################################################################################
  Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
    Get
      ' Whether the tool may run in the background is decided by ETCommon; the setter ignores any
      ' value assigned.
      Return ETCommon.ET_AllowBackground()
    End Get
    Set(ByVal value As Boolean)

    End Set
  End Property
#End Region

#Region "GP Function Properties"
  '###################################################################################################################################
  '### GP Function Properties  #######################################################################################################
  '###################################################################################################################################
  Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
    Get
      Return "Clean Contour Gaps"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
    Get
      ' The index is passed through unchanged; it must match this tool's entry in LORBEVANUtils.
      Return CType(LORBEVANUtils.CreateFunctionNames(96), IName)
    End Get
  End Property

  Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
    Get
      Return 1010
    End Get
  End Property

  Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
    Get
      ' The help file is looked up in the folder of the running application.
      Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
    Get
      Return "LORBEVANCleanContourGaps.xml"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
    Get
      Return "LORBEVANCleanContourGaps"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
    Get
      ' Nothing makes the standard tool dialog be used.
      Return Nothing 'get the clsid of any ui you may have associated with this gp function
    End Get
  End Property

  Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    Return Nothing
  End Function

  '###################################################################################################################################
  '### IsLicensed  ###################################################################################################################
  '###################################################################################################################################
  '''<summary>Defines the license for the tools</summary>
  ''' <remarks>Can also take parameters, i.e. for an extension dll that is checked out through this gp function</remarks>
  Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
    ' The tool always reports itself as licensed.
    Return True 'return whether the license is available to execute this GP function
  End Function

  '###################################################################################################################################
  '### ParameterInfo ########################################################################
  '###################################################################################################################################
  '''<summary>Defines Parameter Info for the tool.</summary>
  ''' <remarks> Info in here is shown when right-clicking on the tool and choose properties</remarks>
  Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
    Get
      'strings for referencing parameters faster
      Const sInput_Dataset As String = "input_dataset"
      Const sOutput_Feature_Class As String = "out_feature_class"
      Const sGap_Size As String = "gap_size"
      Const sHeight_Field As String = "height_field"

      'Get ValueTable UID
      Dim pValueTableControlCLSID As UID = New UIDClass

      'Make ParameterInfoArray
      Try
        pValueTableControlCLSID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
        Dim pParameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
        Dim pParam As IGPParameterEdit

        ' Parameter 0 - Input Dataset
        pParam = New GPParameter
        Dim pInputPolylineFC As IGPFeatureClassDomain = New GPFeatureClassDomain
        ' Only polyline feature classes are accepted as input.
        pInputPolylineFC.AddType(esriGeometryType.esriGeometryPolyline)

        'Define a datatype -- guidance uses DEFeatureClass, but can restrict to just Line  
        pParam.DataType = New GPFeatureLayerType
        pParam.Domain = CType(pInputPolylineFC, IGPDomain)
        pParam.Value = New GPFeatureLayer
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Input Dataset"
        pParam.Name = sInput_Dataset
        pParam.Enabled = True
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParameterArray.Add(pParam)

        ' Parameter 1 - Output Feature Class
        pParam = New GPParameter
        ' The output starts as a bare DEFeatureClass. Validate later gives it polyline geometry
        ' and the converted input fields.
        pParam.DataType = New DEFeatureClassType
        pParam.Value = New DEFeatureClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
        pParam.DisplayName = "Output Feature Class"
        pParam.Name = sOutput_Feature_Class
        pParam.Enabled = True
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParameterArray.Add(pParam)

        ' Parameter 2 - Gap Size
        pParam = New GPParameter
        pParam.DataType = New GPDoubleType
        pParam.Value = New GPDouble
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Gap Size"
        pParam.Enabled = True
        pParam.Name = sGap_Size
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParameterArray.Add(pParam)

        ' Parameter 3 - Height Field
        pParam = New GPParameter
        pParam.DataType = New FieldType
        Dim pDomain As IGPFieldDomain = New GPFieldDomain
        ' Only numeric field types are offered, because the field is passed on as the contour
        ' height.
        pDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
        pDomain.AddType(esriFieldType.esriFieldTypeInteger)
        pDomain.AddType(esriFieldType.esriFieldTypeSingle)
        pDomain.AddType(esriFieldType.esriFieldTypeDouble)
        pParam.Domain = CType(pDomain, IGPDomain)
        pParam.Value = New Field
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Height field"
        pParam.Enabled = True
        ' Links the field list to the input dataset. The name must equal sInput_Dataset, or the
        ' height field choices will not fill in.
        pParam.AddDependency(sInput_Dataset)
        pParam.Name = sHeight_Field
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParam.ControlCLSID = pValueTableControlCLSID 'sets  special control to value table
        pParameterArray.Add(pParam)

        'Return prepared Parameter Info
        Return pParameterArray
      Catch
        ' Any failure while building the definitions returns Nothing instead of a partial array.
        Return Nothing
      End Try
    End Get
  End Property

  '###################################################################################################################################
  '### Validate  ################################################################################################################
  '###################################################################################################################################
  '''<summary>Validates the input values before any internal or external processing occurs</summary>
  '''<param name="paramvalues">An IArray interface that contains IGPParameter objects. </param>
  '''<param name="updateValues"> A Boolean that can be used to get and update the values on the parameters on the UI thread that 
  '''<param name="envMgr">GP Environment Manager that holds the environments that controls geoprocessing </param>
  ''' This should always be set to true even if you do not intend to modify any values. </param>
  '''<remarks>This code is called when a parameter value changes or between the time the user OKs the tool and the actual execute of the tool.  
  ''' A parameter whose value is modified would be passed in as a clone of the actual parameter and in the error 
  ''' message pointing to the actual parameter. The parameter settings can be modified in place or new ones added and returned.  The setErrorMessage on the
  ''' function pointing to the actual parameter can be set when the detection of an error condition occurs.  This will used to determine if the tool can execute.
  '''</remarks>
  Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
    Dim pGPMessages As IGPMessages = New GPMessages
    Try
      If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
      
      ' Check if base class validation is sufficient
      pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

      'Loop through the ParameterInfo
      Dim lParameterIndex As Integer
      Dim pParam As IGPParameter
      Dim pEditedGPParam As IGPParameter
      Dim pGpMessage As IGPMessage
      ' This assumes paramvalues has the same count and order as the parameter definitions.
      For lParameterIndex = 0 To pArray.Count - 1
        pParam = CType(pArray.Element(lParameterIndex), IGPParameter)
        pEditedGPParam = CType(paramvalues.Element(lParameterIndex), IGPParameter)
        pGPValue = pGPUtilities.UnpackGPValue(CType(pEditedGPParam, Object))
        ' Each message lines up with the parameter at the same index. ReplaceError on that index
        ' attaches the error to that parameter.
        pGpMessage = pGPMessages.GetMessage(lParameterIndex)

        'Check if the parameter value has been supplied
        If Not pGPValue.IsEmpty Then
          If lParameterIndex = 0 Then
            'Check if dataset exists = should be stand alone dataset
            Dim sInputDatasetPathName As String
            If pGPUtilities.Exists(pGPValue) Then
              sInputDatasetPathName = pGPValue.GetAsText
              If sInputDatasetPathName.Contains("%") Then sInputDatasetPathName = ET_Utils.ET_DecodeVars(sInputDatasetPathName)
            End If
          ElseIf lParameterIndex = 1 Then
            'Check input parameter value is not folder type. 
            Dim sOutputPathName, sDataSourceType As String
            sOutputPathName = pGPValue.GetAsText
            ' Names with % are expanded first, so the data source type is found from the real
            ' path.
            If sOutputPathName.Contains("%") Then sOutputPathName = ET_Utils.ET_DecodeVars(sOutputPathName)
            sDataSourceType = UsedInGP.ET_DatasourceTypeDetail(sOutputPathName)
            ' An empty type means the output location was not recognised. The output schema is
            ' then left as it is, and no error is raised here.
            If Not sDataSourceType = String.Empty Then
              'Set all fields to DBF fields
              Dim pInputParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
              Dim pInputDatasetGPValue As IGPValue = pGPUtilities.UnpackGPValue(pInputParam)
              'Decode DEtable from input value
              Dim pInputFc As IDETable = pGPUtilities.DecodeDETable(pInputDatasetGPValue)
              ' If the input cannot be decoded as a table, validation stops here and returns the
              ' messages so far, so later parameters such as the gap size are not checked in this
              ' pass.
              If pInputFc Is Nothing Then Return pGPMessages
              Dim pDEFC As IDEFeatureClass = CType(pInputFc, IDEFeatureClass)
              Dim pFieldsEdit As IFieldsEdit = CType(pInputFc.Fields, IFieldsEdit)
              Dim pFieldsEditClone As IClone = CType(pFieldsEdit, IClone)
              ' The fields are cloned so that renaming them for the output does not change the
              ' input dataset's schema.
              Dim pFields As IFieldsEdit = CType(pFieldsEditClone.Clone, IFieldsEdit)

              'test either DBF or PGDB: Incase of PGDB, fields can potentially exceed 255 characters
              Dim pOutFields As IFields = Nothing
              ' Shapefile outputs get DBF-style field names. PGDB and FGDB outputs are checked for
              ' a usable name first, and any other workspace type is rejected.
              If sDataSourceType = "Shapefile" Then
                pOutFields = UsedInGP.ET_ConvertToDbfFields2(CType(pFields, IFields), Nothing)
              ElseIf sDataSourceType = "PGDB" Or sDataSourceType = "FGDB" Then
                'If workspace is PGDB, names do not have to be shortened to DBF
                'Perform check if shapefile exists
                Dim bExists As Boolean = True
                ' An error is raised only when this call returns True and leaves bExists False. A
                ' False return skips the check and validation goes on.
                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutputPathName, bExists) = True Then
                  If bExists = False Then
                    'Return error message: Shapefile cannot be created or overwritten
                    pGPMessages.ReplaceError(lParameterIndex, 2, pParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                    'Quit validation
                    Return pGPMessages
                  End If
                End If
                'OK to use this output name: convert paramNames
                pOutFields = UsedInGP.ET_ConvertToPGDBFields2(CType(pFields, IFields))
              Else
                'Select new output name
                pGPMessages.ReplaceError(lParameterIndex, 2, pParam.DisplayName & " Unsupported output workspace")
                'Quit validation
                Return pGPMessages
              End If

              'Replace old with new DB fields
              If Not pOutFields Is Nothing Then pFields = CType(pOutFields, IFieldsEdit)
              'set shapeType
              Dim pOutputDatasetGPValue As IGPValue = CType(CType(pGPValue, IClone).Clone, IGPValue)
              ' The output value is cloned before editing. Its shape type is forced to polyline
              ' because the output holds contour lines.
              pDEFC = CType(pOutputDatasetGPValue, IDEFeatureClass)
              pDEFC.ShapeType = esriGeometryType.esriGeometryPolyline
              pInputFc = CType(pDEFC, IDETable)
              'Reset the fields
              pInputFc.Fields = CType(pFields, IFields)
              'Repack to return value
              pOutputDatasetGPValue = CType(pInputFc, IGPValue)
              ' Packing the edited value back into the parameter is what makes the derived schema
              ' visible to the dialog and to later tools.
              pGPUtilities.PackGPValue(pOutputDatasetGPValue, pEditedGPParam)
            End If
          ElseIf lParameterIndex = 2 Then
            ' Return a warning if negative number
            If CDbl(pGPValue.GetAsText) < 0 Then
              ' ReplaceError with severity 2 makes a negative gap size an error, not a warning, so
              ' the tool cannot run. Zero is accepted. Text that is not a number makes CDbl throw,
              ' which the Catch below reports.
              pGPMessages.ReplaceError(lParameterIndex, 2, pParam.DisplayName & ":  Negative values are not allowed!")
            End If
          ElseIf lParameterIndex = 3 Then
          End If
        End If
      Next
      'everything seems to be okay - pass back messages
      Return pGPMessages
    Catch
      'Return the default ArcObjects validation since it appears ESRI did something here.
      pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
      ' Any exception during validation is returned as an error message instead of being thrown.
      Return pGPMessages 'return error message
    End Try
  End Function

  '###################################################################################################################################
  '### Execute ######################################################################################################
  '###################################################################################################################################
  ''' <summary>Executes the GP Function. </summary>
  '''<param name="paramvalues"></param>
  '''<param name="trackcancel">Object implementing the ITrackCancel interface.  
  ''' This can be used to create cancel and progress dialogs. In most cases,this objects is already created by and passed in from ArcMap.</param>
  '''<param name="envMgr">Object implementing IGPEnvironmentManager which provides access to the geoprocessing environments.</param>
  '''<param name="message">Object implementing the IGPMessages interface. This is used to return any errors or progress messages 
  ''' to the  progress dialog or the application's status bar. </param>
  '''<remarks>  If the cancel signal is true, the Cancel currently running process is set false and
  ''' the ET_CancelByUser is set true, meaning that the user has canceled the process.</remarks>
  Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    Dim pInputFeatureClass As IFeatureClass = Nothing
    Dim pOutputFeatureClassName, pHeightField As String
    Dim pGapSize As Double
    Dim pGpParam As IGPParameter
    ' Set up front so the variable has a value even if an exception happens before the height
    ' field is read.
    pHeightField = String.Empty

    Try
      'Set the member variable pArray. This array contains parameter definitions (metadata) on all parameters.
      pArray = paramvalues

      'Get input feature layer
      pGpParam = CType(pArray.Element(0), IGPParameter)
      pGPValue = pGpParam.Value
      ' Values can arrive as variables, for example from a model, and must be unpacked before
      ' decoding.
      If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      Dim pQf As IQueryFilter = Nothing
      ' This fills pInputFeatureClass through its ByRef argument. That is why it starts as
      ' Nothing.
      pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, pQf)
      'Get Output FC name
      pGpParam = CType(pArray.Element(1), IGPParameter)
      pGPValue = pGpParam.Value
      If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      pOutputFeatureClassName = pGPValue.GetAsText

      'Test if output exist or can be overwritten
      Dim gpSettings As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
      ' The overwrite setting decides the outcome for an existing output. If overwriting is
      ' allowed, the output is deleted before the run. Otherwise the tool stops with an error
      ' before anything runs.
      If pGPUtilities.Exists(pGPValue) Then
        If gpSettings.OverwriteOutput = True Then
          'Delete the dataset
          message.AddWarning(pOutputFeatureClassName & " exists. It will be overwritten")
          'Delete intermediate outputs
          pGPUtilities.Delete(pGPValue)
        Else
          message.AddError(2, pOutputFeatureClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
          Return
        End If
      End If

      'Get GapSize
      pGpParam = CType(pArray.Element(2), IGPParameter)
      pGPValue = pGpParam.Value
      If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      ' The text is parsed with CDbl, so it follows the current culture's number format. When it
      ' is joined into the argument string it is formatted the same way. For example, a gap of 2.5
      ' gives: CleanContourGaps "<input>" "<output>" 2.5 ELEV.
      pGapSize = CDbl(pGPValue.GetAsText())

      'Get Height Field
      pGpParam = CType(pArray.Element(3), IGPParameter)
      pGPValue = pGpParam.Value
      If TypeOf (pGPValue) Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      pHeightField = pGPValue.GetAsText()

      'Set return default message text
      Dim sReturnDefaultLogText As String
      Dim sArguments As String
      Dim sToolName, sInputDataset, sOutputFeatureClass As String
      sReturnDefaultLogText = "Check log file for details."
      sToolName = "CleanContourGaps"
      ' Both paths are wrapped in double quotes so that spaces in them do not split the arguments.
      ' The gap size and height field are not quoted.
      sInputDataset = """" & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & """"
      sOutputFeatureClass = """" & pOutputFeatureClassName & """"

      'Setup the argument string
      sArguments = sToolName & " " & sInputDataset & " " & sOutputFeatureClass & " " & _
                   pGapSize & " " & pHeightField
      'Execute the external exe
      Dim bReturnValue As Boolean
      ' The runner only returns success or failure. Details are written to its log, so a failure
      ' here produces a generic error.
      bReturnValue = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sArguments)
      'Check if the external executable succeeded or not
      If bReturnValue = False Then
        'Something wrong ocurred
        message.AddError(2, "Error occured in " & sToolName & sReturnDefaultLogText)
      End If
    Catch
      ' Execute reports exceptions through the message list, so the caller sees an error rather
      ' than an exception.
      message.AddError(2, "Clean Contour Gaps error: " & Err.Description)
    End Try
  End Sub
#End Region
End Class
