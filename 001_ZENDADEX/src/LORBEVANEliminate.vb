' Declares a geoprocessing tool that passes a polygon layer to an external "Eliminate" command. It
' defines five parameters by position: the polygon input, the output feature class, a method
' (Largest, Longest or JoinField), an optional SQL expression and an optional join field. Validate
' checks the values while the dialog is open and gives the output parameter a polygon schema with
' an extra ETP_Type string field. Execute reads the same positions and handles an existing output.
' It then builds one command string for LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. Both methods
' share pArray, pGPValue and one GPUtilities object.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO

Public Class LORBEVANEliminate
  Implements IGPFunction
  Implements IGPToolBackground
  ''' <summary>
  ''' Scratch holder for the unpacked value of whichever parameter is being read; each step
  ''' overwrites it, so it holds nothing meaningful between steps.
  ''' </summary>
  Private pGPValue As IGPValue
  ''' <summary>
  ''' Holds the parameter definitions from ParameterInfo when Validate fills it first, but once
  ''' Execute runs it holds that run's parameter values instead.
  ''' </summary>
  Private pArray As IArray
  ''' <summary>
  ''' One GPUtilities instance is reused for unpacking, packing, existence checks and deletion
  ''' across both Validate and Execute.
  ''' </summary>
  Private pGPUtilities As GPUtilities = New GPUtilitiesClass

#Region "Restricted Tool Interfaces"

  Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
    Get
      ' Recomputed on every read from ETCommon.ET_AllowBackground; the setter discards its value,
      ' so callers cannot change the result.
      CanRunInBackground = ETCommon.ET_AllowBackground()
    End Get
    Set(value As Boolean)
    End Set
  End Property
#End Region

#Region "IGPFunction Interface Members"

  Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
    Get
      Return "Eliminate"
    End Get
  End Property

  Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
    Get
      Return LORBEVANUtils.CreateFunctionNames(47)
    End Get
  End Property

  Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
    Get
      Return 1045
    End Get
  End Property

  Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
    Get
      ' Resolved relative to the application's own directory, so the help file must sit next to
      ' the running executable.
      Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
    End Get
  End Property

  Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
    Get
      Return "LORBEVANEliminate.xml"
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
    Get
      Return "LORBEVANEliminate"
    End Get
  End Property

  Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
    Get
      Return Nothing
    End Get
  End Property

  Public Function GetRenderer(pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    Return Nothing
  End Function

  Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
    ' Always True, so no license check ever blocks the tool.
    Return True
  End Function

  Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
    Get
      ' The order of the Add calls fixes the indexes 0 to 4 that Validate and Execute read by
      ' position; reordering parameters breaks both methods.
      Try
        Dim pParamArray As IArray
        Dim tmpUID As UID = New UIDClass
        tmpUID.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

        Dim p As IGPParameterEdit
        Dim pFeatureClassDomain As IGPFeatureClassDomain
        Dim pFieldDomain As IGPFieldDomain

        pParamArray = New ArrayClass
        p = New GPParameter
        pFeatureClassDomain = New GPFeatureClassDomain
        ' Only polygon feature layers are accepted as input.
        pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
        p.DataType = New GPFeatureLayerType
        p.Domain = pFeatureClassDomain
        p.Value = New GPFeatureLayer
        p.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        p.DisplayName = "Input Dataset"
        p.Name = "input_dataset"
        p.Enabled = True
        p.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParamArray.Add(p)

        p = New GPParameter
        p.DataType = New DEFeatureClassType
        p.Value = New DEFeatureClass
        p.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
        p.DisplayName = "Output Feature Class"
        p.Name = "out_feature_class"
        p.Enabled = True
        p.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParamArray.Add(p)

        Dim pDomain As IGPCodedValueDomain = New GPCodedValueDomain

        p = New GPParameter
        p.DataType = New GPStringType
        p.Value = New GPString
        p.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        p.DisplayName = "Elimination method"
        p.Enabled = True
        p.Name = "elimination_method"
        p.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pDomain = New GPCodedValueDomain
        ' These code strings are compared literally in Execute ("JoinField") and passed verbatim
        ' as the command's method argument, so renaming one changes the command.
        pDomain.AddStringCode("Largest", "Largest")
        pDomain.AddStringCode("Longest", "Longest")
        pDomain.AddStringCode("JoinField", "JoinField")
        p.Domain = pDomain

        pParamArray.Add(p)

        p = New GPParameter
        p.DataType = New GPSQLExpressionType
        p.Value = New GPString
        p.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        p.DisplayName = "SQL Expression"
        p.Enabled = True
        ' The dependency on input_dataset lets the expression be built against the input layer's
        ' fields.
        p.AddDependency("input_dataset")
        p.Name = "sql_expression"
        p.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
        pParamArray.Add(p)

        p = New GPParameter
        p.DataType = New FieldType
        pFieldDomain = New GPFieldDomain
        ' The join field is limited to numeric and string types.
        pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
        pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
        pFieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
        pFieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
        pFieldDomain.AddType(esriFieldType.esriFieldTypeString)
        p.Domain = pFieldDomain
        p.Value = New Field
        p.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        p.DisplayName = "Join field"
        p.Enabled = True
        p.AddDependency("input_dataset")
        p.Name = "join_field"
        p.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
        ' Only the join field gets the custom control identified by tmpUID.
        p.ControlCLSID = tmpUID
        pParamArray.Add(p)

        ParameterInfo = pParamArray
      Catch
        ' Any failure while building the list returns Nothing instead of a partial array.
        ParameterInfo = Nothing
      End Try
    End Get
  End Property

  Public Function Validate(paramValues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
    'This function will be called while the form is showing or when the user drops down one of the comboboxes.

    Dim pInputFeatureClass As IFeatureClass = Nothing
    Dim vMessages As IGPMessages = New GPMessages
    Dim vParam As IGPParameter
    Dim vValue As IGPParameter
    Dim vInputParam As String = String.Empty
    Dim vInputField As String = String.Empty
    Dim vParamName As String = String.Empty

    Dim pGpMessages As IGPMessages

    Try
      If pArray Is Nothing Then
        pArray = Me.ParameterInfo
      End If
      ' Standard checks run first; the returned message list is indexed like the parameters, so
      ' message i belongs to parameter i.
      vMessages = pGPUtilities.InternalValidate(pArray, paramValues, updateValues, True, envMgr)

      'Validate input dataset
      Dim i As Integer
      For i = 0 To pArray.Count - 1

        vParam = CType(pArray.Element(i), IGPParameter)
        vValue = CType(paramValues.Element(i), IGPParameter)
        pGPValue = pGPUtilities.UnpackGPValue(vValue)
        Dim vMessage As IGPMessage = vMessages.GetMessage(i)

        ' Empty parameters get no extra checks beyond InternalValidate.
        If Not pGPValue.IsEmpty Then
          Select Case i
            Case 0
              If pGPUtilities.Exists(pGPValue) Then
                Dim pDatasetFullName As String
                pDatasetFullName = pGPValue.GetAsText
                If pDatasetFullName.Contains("%") Then 'Could be pro's workspace
                  pDatasetFullName = ET_Utils.ET_DecodeVars(pDatasetFullName)
                End If
              End If
            Case 1
              Dim pDatasetFullName As String
              pDatasetFullName = pGPValue.GetAsText
              ' The output path may contain %-delimited variables, which are decoded before the
              ' workspace type is detected.
              If pDatasetFullName.Contains("%") Then 'Could be pro's workspace
                pDatasetFullName = ET_Utils.ET_DecodeVars(pDatasetFullName)
              End If
              ' Check the geometry type
              Dim vGeoType As String = UsedInGP.ET_DatasourceTypeDetail(pDatasetFullName)
              ' An empty type string means the output workspace was not recognised; the schema
              ' step is skipped and no error is added.
              If vGeoType <> String.Empty Then
                Dim pParameter As IGPParameter = paramValues.Element(0)
                Dim pFeatureLayerGPValue As IGPValue = pGPUtilities.UnpackGPValue(pParameter)
                Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pFeatureLayerGPValue)
                ' Without a readable input table the GoTo leaves the loop, so later parameters are
                ' not examined in this pass.
                If pDETable Is Nothing Then GoTo NextValue
                Dim pDEFeatureclass As IDEFeatureClass = pDETable
                Dim pFieldEdits As IFieldsEdit
                Dim pFields As IFields
                pFieldEdits = pDETable.Fields
                Dim pClone As IClone = pFieldEdits
                ' The input's fields are cloned so that the conversions and the added field never
                ' alter the input parameter's own schema.
                Dim cloneFieldEdits As IFieldsEdit = pClone.Clone
                pFields = Nothing
                If vGeoType = "Shapefile" Then
                  pFields = UsedInGP.ET_ConvertToDbfFields2(cloneFieldEdits, Nothing)
                ElseIf vGeoType = "PGDB" Or vGeoType = "FGDB" Then
                  Dim vPGDBFCExists As Boolean = True
                  ' An error is added only when this call returns True and sets the flag to False;
                  ' if it returns False, conversion proceeds.
                  If UsedInGP.ET_DoesPGDBFeatureClassExist(pDatasetFullName, vPGDBFCExists) Then
                    If Not vPGDBFCExists Then
                      ' ReplaceError swaps the message at this parameter's index for an error with
                      ' code 2, and the GoTo skips packing the output schema.
                      vMessages.ReplaceError(i, 2, vParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                      GoTo NextValue
                    End If
                  End If
                  pFields = UsedInGP.ET_ConvertToPGDBFields2(cloneFieldEdits)
                Else
                  ' Any type string other than Shapefile, PGDB or FGDB is rejected for the output.
                  vMessages.ReplaceError(i, 2, vParam.DisplayName & " Unsupported output workspace")
                  GoTo NextValue
                End If
                ' Replace the field in the table
                If Not pFields Is Nothing Then cloneFieldEdits = pFields
                ' Check existence of the type field
                Dim vfieldIndex As Long
                ' FindField returns -1 when absent, so ETP_Type is added only once however many
                ' times Validate runs.
                vfieldIndex = cloneFieldEdits.FindField("ETP_Type")
                If vfieldIndex = -1 Then
                  Dim vETP_TypeField As IFieldEdit = New Field()
                  vETP_TypeField.Name_2 = "ETP_Type"
                  vETP_TypeField.Type_2 = esriFieldType.esriFieldTypeString
                  cloneFieldEdits.AddField(vETP_TypeField)
                End If

                ' Place back the field edit
                Dim pCloneFeatureClass As IClone = pGPValue
                ' The output value is cloned, forced to polygon and given the edited fields before
                ' being packed back.
                Dim pFCGPValue As IGPValue = pCloneFeatureClass.Clone
                pDEFeatureclass = pFCGPValue
                pDEFeatureclass.ShapeType = esriGeometryType.esriGeometryPolygon
                pDETable = pDEFeatureclass
                pDETable.Fields = cloneFieldEdits
                pFCGPValue = pDETable
                ' Packing writes the edited description into the output parameter's value, which
                ' is how the new schema reaches the dialog.
                pGPUtilities.PackGPValue(pFCGPValue, vValue)
              End If
            Case 2
              vInputField = pGPValue.GetAsText
            Case 3

            Case 4

          End Select
        Else

        End If
      Next
NextValue:

      Return vMessages
    Catch
      ' Any exception becomes an error tagged "EH"; messages gathered so far are still returned.
      vMessages.AddError(2, "EH " & Err.Description & " Validate")
      Return vMessages
    End Try
  End Function

  Public Sub Execute(paramValues As IArray, trackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    Dim vInFeatureclass As IFeatureClass = Nothing

    Try
      ' From here pArray holds runtime values, not the ParameterInfo definitions.
      pArray = paramValues
      Dim vParam As IGPParameter
      vParam = pArray.Element(0)
      pGPValue = vParam.Value

      ' A value wrapped in an IGPVariable is unpacked to the value it holds; each parameter below
      ' repeats this step.
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If

      ' Open the feature class
      Dim pInputFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
      ' DecodeFeatureLayer fills pInputFeatureClass through its by-reference argument.
      pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFeatureClass, Nothing)

      vParam = pArray.Element(1)
      pGPValue = vParam.Value

      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' Output feature class
      Dim pOutputfcPath As String = pGPValue.GetAsText

      'Do the overwrite checking if the output already exists
      Dim _IGPSettings As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
      ' The environment manager is read as IGeoProcessorSettings to reach the overwrite option.
      _IGPSettings = envMgr
      If pGPUtilities.Exists(pGPValue) Then
        If _IGPSettings.OverwriteOutput = True Then
          message.AddWarning(pOutputfcPath & " exists. It will be overwritten")
          ' The existing output is deleted before the command runs; the GoTo lands where falling
          ' through would.
          pGPUtilities.Delete(pGPValue)
          GoTo ProcessData
        Else
          message.AddError(2, pOutputfcPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
          ' Without overwrite permission the tool stops here and no command is run.
          Exit Sub
        End If
      End If
ProcessData:

      'Get parameters value

      ' Elimination method
      vParam = pArray.Element(2)
      pGPValue = vParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim pEliminateMethod As String = pGPValue.GetAsText

      vParam = pArray.Element(3)
      pGPValue = vParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' Quotes keep an expression with spaces as one command argument, so AREA < 10 is passed as
      ' "AREA < 10". An empty expression is passed as "".
      ' Double quotes inside it, such as around field names, are escaped as \" so that they do not
      ' end the quoted argument.
      Dim pSQLExp As String = Chr(34) & Replace(pGPValue.GetAsText, Chr(34), "\" & Chr(34)) & Chr(34)

      ' Join field
      vParam = pArray.Element(4)
      pGPValue = vParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' An unset optional join field gives an empty string; with JoinField selected, FindField("")
      ' returns -1 and the check below stops the run.
      Dim pJoinFld As String = pGPValue.GetAsText

      ' Check the join field in order to prevent attribute transfer error.
      If pEliminateMethod = "JoinField" Then
        ' The join field must exist on the input before the command is started, so a missing field
        ' fails early with a clear error.
        If pInputFeatureClass.FindField(pJoinFld) = -1 Then
          message.AddError(2, "The field required for this elimination method is not found!")
          Exit Sub
        End If
      End If


      ' Default message:
      Dim vMessage2 As String = "Check log file for details."

      'Back ground processing:
      ' Get input dataset path
      Dim pDsPath As String = Chr(34) & UsedInGP.ET_GetDatasetPath(pInputFeatureClass) & Chr(34) 'Get dataset path
      Dim vFunctionName As String = "Eliminate"
      ' Quoting keeps an output path containing spaces as one command argument.
      Dim pOutputFeaturclass As String = Chr(34) & pOutputfcPath & Chr(34)
      'Command to run the elimination
      Dim pCmd As String = vFunctionName & " " & pDsPath & " " & pOutputFeaturclass & " " & pEliminateMethod & " " & pSQLExp & " " & pJoinFld
      ' With method Largest, no SQL expression and no join field, the command reads Eliminate "in
      ' path" "out path" Largest "" followed by a trailing space.
      Dim CmdReturn As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pCmd)

      ' Only a True/False outcome comes back from the command, so the error points to the log for
      ' details.
      If Not CmdReturn Then message.AddError(2, "Error occured in " & vFunctionName & vMessage2)

    Catch
      ' Any exception in Execute is reported as one error carrying the exception's description.
      message.AddError(2, "Clean Polyline error: " & Err.Description)
    End Try
  End Sub
#End Region

End Class
