' Defines a geoprocessing tool that takes a polygon layer, an output feature class, a fuzzy
' tolerance, an optional labels feature class and an optional link field. ParameterInfo builds the
' five parameter definitions. Validate runs the framework's internal checks and then, position by
' position, does three things: it fills in a default tolerance taken from the input, range-checks
' the tolerance, and rewrites the output and labels schemas from a clone of the input fields.
' Execute reads the same positions, deletes or refuses outputs that already exist according to the
' overwrite setting, and hands a space-separated command line to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The fields pArray and pGPValue are shared. Validate
' fills pArray with the definitions only while it is Nothing, and Execute overwrites it with the
' runtime values.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Geoprocessing tool that checks and shapes its outputs in Validate and then passes a command line
''' to LORBEVAN_RunVELVONO in Execute. Parameter positions 0 to 4 are fixed by the order of the Add calls
''' in ParameterInfo.
''' </summary>
Public Class LORBEVANPolygonToPolylineAdvanced
  Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
  Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

  ''' <summary>
  ''' Scratch value reused by each pass of Validate's loop and each step of Execute; its content
  ''' only means something inside the current call.
  ''' </summary>
  Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
  ''' <summary>
  ''' Holds the parameter definitions after Validate's first call, or the runtime values once
  ''' Execute has run; Validate takes its loop length from this array.
  ''' </summary>
  Private pArray As IArray
  ''' <summary>
  ''' One utilities instance serves every unpack, pack, existence check, decode and delete in this
  ''' class.
  ''' </summary>
  Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

  Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
    Get
      ' Returns a shared setting from ETCommon, and the setter ignores assignments, so the host
      ' cannot change the answer.
      Return ETCommon.ET_AllowBackground
    End Get
    Set(ByVal Value As Boolean)
      ' do nothing
    End Set
  End Property

  '##Name
  Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
    Get
      IGPFunction_DisplayName = "Polygon To Polyline Advanced"
    End Get
  End Property

  '##The full path name for this function
  Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
    Get
      ' The index 95 is passed to LORBEVANUtils.CreateFunctionNames, and the result is cast to
      ' IName for the host.
      Return CType(LORBEVANUtils.CreateFunctionNames(95), ESRI.ArcGIS.esriSystem.IName) 'QI to IName
    End Get
  End Property

  Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
    Get
      IGPFunction_HelpContext = 1105
      'PolygonsToPolylinesAdvanced
    End Get
  End Property

  '##Returns a path to the help file for this tool if it is provided
  Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
    Get
      Dim strTmp As String = ""
      ' The help file is looked for in the directory of the running application, joined with a
      ' single backslash.
      strTmp = My.Application.Info.DirectoryPath & "\" & "ETGeoWizards.chm"
      Return strTmp
    End Get
  End Property

  Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
    Get
      '##xml file that provides function metadata
      Return "LORBEVANPolygonToPolylineAdvanced.xml"
    End Get
  End Property

  '##The name of the function (tool name is the name of the class)
  Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
    Get
      IGPFunction_Name = "LORBEVANPolygonToPolylineAdvanced"
    End Get
  End Property

  '##The CLSID of the tools dialog object if any
  Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
    Get
      ' Returning Nothing means the tool has no custom dialog, so the host shows its standard
      ' parameter dialog.
      IGPFunction_DialogCLSID = Nothing
    End Get
  End Property

  '##a value to indicate what renderer to use if symbology is requested
  Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
    IGPFunction_GetRenderer = Nothing
  End Function

  '##Return or set true or false to indicate if this function is licensed to execute
  Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
    ' No license check is made; the tool can always execute.
    Return True
  End Function

  '##This is where you define your input and output parameters
  Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
    Get
      ' This UID is assigned only to the link field parameter, as its ControlCLSID.
      Dim clsid As UID = New UIDClass
      Try
        clsid.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"

        ' The order of the Add calls fixes the indexes used elsewhere: 0 input, 1 output, 2
        ' tolerance, 3 labels, 4 link field. Validate and Execute read these positions by number,
        ' so reordering here means updating both.
        Dim arrayParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
        'Input Dataset
        Dim inputFeatureClass As IGPParameterEdit = New GPParameterClass
        Dim domInputFeatureClass As IGPFeatureClassDomain = New GPFeatureClassDomain
        ' The domain restricts the input to layers with polygon geometry.
        domInputFeatureClass.AddType(esriGeometryType.esriGeometryPolygon)
        inputFeatureClass.DataType = New GPFeatureLayerType
        inputFeatureClass.Domain = domInputFeatureClass
        inputFeatureClass.Value = New GPFeatureLayer
        inputFeatureClass.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        inputFeatureClass.DisplayName = "Input Dataset"
        inputFeatureClass.Name = "input_dataset"
        inputFeatureClass.Enabled = True
        inputFeatureClass.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
        arrayParams.Add(inputFeatureClass)

        'Output Dataset
        Dim OutputFeatureClass As IGPParameterEdit = New GPParameterClass
        ' The output starts as a plain DEFeatureClass; Validate replaces its shape type and fields
        ' once the input and the output path are known.
        OutputFeatureClass.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
        OutputFeatureClass.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
        OutputFeatureClass.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
        OutputFeatureClass.DisplayName = "Output Feature Class"
        OutputFeatureClass.Name = "out_feature_class"
        OutputFeatureClass.Enabled = True
        OutputFeatureClass.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
        arrayParams.Add(OutputFeatureClass)

        ' Input Fuzzy Tolerance'
        Dim inputFuzzyTolerance As IGPParameterEdit = New GPParameterClass
        ' The tolerance starts as an empty GPDouble; Validate writes a default derived from the
        ' input until the user alters it.
        inputFuzzyTolerance.DataType = New GPDoubleType
        inputFuzzyTolerance.Value = New GPDouble
        inputFuzzyTolerance.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        inputFuzzyTolerance.DisplayName = "Fuzzy Tolerance"
        inputFuzzyTolerance.Enabled = True
        inputFuzzyTolerance.Name = "fuzzy_tolerance"
        inputFuzzyTolerance.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
        arrayParams.Add(inputFuzzyTolerance)

        'Output Labels Feature Class(Optional)
        Dim OutputLabels As IGPParameterEdit = New GPParameterClass
        ' Optional output; when it is set, Validate gives it point geometry and an ET_ID field.
        OutputLabels.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
        OutputLabels.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
        OutputLabels.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
        OutputLabels.DisplayName = "Labels Feature Class"
        OutputLabels.Enabled = True
        OutputLabels.Name = "labels_feature_class"
        OutputLabels.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
        arrayParams.Add(OutputLabels)

        'Link Field (Optional)
        Dim LinkField As IGPParameterEdit = New GPParameterClass
        LinkField.DataType = New ESRI.ArcGIS.Geodatabase.FieldType
        ' Only small integer, integer, string and OID fields can be chosen as the link field.
        Dim fDomain As ESRI.ArcGIS.Geoprocessing.IGPFieldDomain = New ESRI.ArcGIS.Geoprocessing.GPFieldDomainClass
        fDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
        fDomain.AddType(esriFieldType.esriFieldTypeInteger)
        fDomain.AddType(esriFieldType.esriFieldTypeString)
        fDomain.AddType(esriFieldType.esriFieldTypeOID)
        LinkField.Domain = fDomain
        LinkField.Value = New ESRI.ArcGIS.Geodatabase.Field()
        LinkField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        LinkField.DisplayName = "Link field"
        LinkField.Enabled = True
        ' The dependency lets the field list be drawn from the input parameter, so this text must
        ' match the Name set for position 0.
        LinkField.AddDependency("input_dataset")
        LinkField.Name = "link_field"
        LinkField.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
        LinkField.ControlCLSID = clsid
        arrayParams.Add(LinkField)

        ' The finished array is returned; any exception during construction makes the property
        ' return Nothing instead.
        IGPFunction_ParameterInfo = arrayParams
      Catch
        ' With Nothing here, Validate cannot read pArray.Count and finishes in its own Catch,
        ' which adds an error message.
        IGPFunction_ParameterInfo = Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns the messages from InternalValidate, with entries for individual positions replaced by
  ''' custom errors or warnings. On the same pass it packs adjusted values back into paramvalues:
  ''' the tolerance default and the output and labels schemas. Loop positions match ParameterInfo's
  ''' order, and a GoTo to ExitValidate ends the pass early.
  ''' </summary>
  Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
    Dim savedShape As IFeatureClass = Nothing
    Dim ls_FCName As String
    Dim ld_DefaultFuzzyTolerance As Double
    Dim fclass As IFeatureClass = Nothing
    Dim pIClone As ESRI.ArcGIS.esriSystem.IClone

    '## create the return message object
    Dim messages As IGPMessages = New GPMessagesClass()
    Try

      ' The definitions are built once and then kept in the field for later calls.
      If (pArray Is Nothing) Then pArray = IGPFunction_ParameterInfo

      ' InternalValidate does the standard checks and produces one message per parameter. The code
      ' below overwrites the message at index i with ReplaceError or ReplaceWarning.
      messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

      ' The loop assumes paramvalues has the same length and order as the definitions in pArray.
      For i As Integer = 0 To pArray.Count - 1 Step 1

        Dim GPParam As IGPParameter = CType(pArray.Element(i), IGPParameter)
        Dim paramv As IGPParameter = CType(paramvalues.Element(i), IGPParameter)

        ' UnpackGPValue reaches through a variable to the value it holds.
        pGPValue = pGPUtilities.UnpackGPValue(paramv)

        Dim Message As IGPMessage = messages.GetMessage(i)

        ' Empty values are skipped, so an unset labels or link parameter gets no extra checks.
        ' With an empty input, no default tolerance is computed.
        If Not pGPValue.IsEmpty Then
          ' Input Dataset Must Be THE FIRST ONE 
          If i = 0 Then
            ' The default tolerance is set only for an existing input. Otherwise
            ' ld_DefaultFuzzyTolerance stays 0, and each ratio check at position 2 is skipped
            ' because each one tests that it is non-zero.
            If pGPUtilities.Exists(pGPValue) Then
              ls_FCName = pGPValue.GetAsText
              If ls_FCName.Contains("%") Then ls_FCName = ET_Utils.ET_DecodeVars(ls_FCName)
              ' DecodeFeatureLayer fills fclass from the layer value.
              pGPUtilities.DecodeFeatureLayer(pGPValue, fclass, Nothing)
              ' The default is computed while i = 0, before the loop reaches position 2, where the
              ' ratio checks compare against it.
              ld_DefaultFuzzyTolerance = ETCommon.ET_CalcFuzzyToleranceFC2(fclass)

              Dim filter As IGPParameter = paramvalues.Element(2)
              ' An unaltered tolerance is overwritten on every validation. F10 writes ten
              ' decimals, so a default of 0.0001 becomes "0.0001000000", and a default smaller
              ' than 0.00000000005 rounds to zero and then draws the zero warning at position 2.
              If Not filter.Altered Then
                ' Default Fuzzy Tolerance
                Dim Filtervalue As IGPValue
                Filtervalue = pGPUtilities.UnpackGPValue(filter)
                Filtervalue.SetAsText(ld_DefaultFuzzyTolerance.ToString("F10"))
                pGPUtilities.PackGPValue(Filtervalue, filter)
                ' Validation runs again so the messages reflect the tolerance just packed; the
                ' fresh messages object replaces the earlier one.
                messages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
              End If
            End If
            ' output_dataset
          ElseIf i = 1 Then
            Dim outputDBstring As String = pGPValue.GetAsText
            If outputDBstring.Contains("%") Then outputDBstring = ET_Utils.ET_DecodeVars(outputDBstring)
            Dim Datasource As String
            ' The branches below handle the results "Shapefile", "PGDB" and "FGDB"; an empty
            ' result skips all schema work for this output.
            Datasource = UsedInGP.ET_DatasourceTypeDetail(outputDBstring)
            If Datasource <> String.Empty Then
              Dim gpparametr As IGPParameter = paramvalues.Element(0)
              Dim pDETable As IDETable
              Dim pInputValue As ESRI.ArcGIS.Geodatabase.IGPValue
              pInputValue = pGPUtilities.UnpackGPValue(gpparametr)
              pDETable = pGPUtilities.DecodeDETable(pInputValue) ' returns Nothing if cannot do cast
              ' Jumping to ExitValidate skips every later position in this pass, including the
              ' tolerance checks.
              If pDETable Is Nothing Then GoTo ExitValidate

              Dim pInputDEFeatureClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass
              Dim pDEFeatureClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass
              Dim pInputFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
              Dim ClonedFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
              Dim OutputFields As ESRI.ArcGIS.Geodatabase.IFields
              Dim index As Long
              Dim field As IFieldEdit

              pInputDEFeatureClass = CType(pDETable, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
              pInputFields = pDETable.Fields
              pIClone = pInputFields
              ' The input's fields are cloned so that converting them and adding fields does not
              ' touch the input's own collection.
              ClonedFields = pIClone.Clone

              OutputFields = Nothing

              If Datasource = "Shapefile" Then
                ' If the conversion returns Nothing, the unconverted clone is kept by the check
                ' below.
                OutputFields = UsedInGP.ET_ConvertToDbfFields2(ClonedFields, Nothing)
              ElseIf Datasource = "PGDB" Or Datasource = "FGDB" Then
                Dim VersionedGeodatabase As Boolean
                VersionedGeodatabase = True
                ' The flag is set to True before the call and read after it. The name is rejected
                ' only when the call reports that the class exists and the flag has become False.
                If UsedInGP.ET_DoesPGDBFeatureClassExist(outputDBstring, VersionedGeodatabase) Then
                  If Not VersionedGeodatabase Then
                    ' The error replaces the message for this output, and the jump ends the pass.
                    messages.ReplaceError(i, 2, GPParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                    GoTo ExitValidate
                  End If
                End If
                OutputFields = UsedInGP.ET_ConvertToPGDBFields2(ClonedFields)
              Else
                ' Any datasource text other than the three handled here is rejected for this
                ' output.
                messages.ReplaceError(i, 2, GPParam.DisplayName + " Unsupported output workspace")
                GoTo ExitValidate
              End If

              If Not OutputFields Is Nothing Then
                ClonedFields = OutputFields
              End If

              ' FindField returns -1 when the name is absent; adding ET_ID only then avoids a
              ' duplicate when the input already carries it.
              index = ClonedFields.FindField("ET_ID")
              If index = -1 Then
                field = New FieldClass
                field.Name = "ET_ID"
                field.Type = esriFieldType.esriFieldTypeInteger
                ClonedFields.AddField(field)
              End If

              ' ET_Left and ET_Right are added as string fields under the same absent-only rule.
              index = ClonedFields.FindField("ET_Left")
              If index = -1 Then
                field = New FieldClass
                field.Name = "ET_Left"
                field.Type = esriFieldType.esriFieldTypeString
                ClonedFields.AddField(field)
              End If

              index = ClonedFields.FindField("ET_Right")
              If index = -1 Then
                field = New FieldClass
                field.Name = "ET_Right"
                field.Type = esriFieldType.esriFieldTypeString
                ClonedFields.AddField(field)
              End If

              ' The user's output value is cloned, given polyline geometry and the prepared
              ' fields, and then packed back into paramv so the host sees the new schema.
              pIClone = pGPValue
              Dim OutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
              OutputGPValue = CType(pIClone.Clone(), ESRI.ArcGIS.Geodatabase.IGPValue)
              pDEFeatureClass = CType(OutputGPValue, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
              pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
              pDETable = CType(pDEFeatureClass, ESRI.ArcGIS.Geodatabase.IDETable)
              pDETable.Fields = ClonedFields
              OutputGPValue = CType(pDETable, ESRI.ArcGIS.Geodatabase.IGPValue)
              pGPUtilities.PackGPValue(OutputGPValue, paramv)
            End If
          ElseIf i = 2 Then
            ' Tests run in order and the first match wins. With a default of 0.001: a value above
            ' 100 is "far too big", one below 0.00001 is "too small", and one above 1 is "too
            ' big". The far-too-big test must come first, since any value above 100000 times the
            ' default is also above 1000 times it.
            If CType(pGPValue.GetAsText, System.Double) < 0 Then
              messages.ReplaceError(i, 2, GPParam.DisplayName + ":  Negative values are not allowed!")
            ElseIf CType(pGPValue.GetAsText, System.Double) = 0 Then
              messages.ReplaceWarning(i, "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")
            ElseIf (CType(pGPValue.GetAsText, System.Double) > (ld_DefaultFuzzyTolerance * 100000)) And Not ld_DefaultFuzzyTolerance = 0 Then
              messages.ReplaceWarning(i, "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")
            ElseIf (CType(pGPValue.GetAsText, System.Double) < (ld_DefaultFuzzyTolerance / 100)) And Not ld_DefaultFuzzyTolerance = 0 Then
              messages.ReplaceWarning(i, "The assigned tolerance is too small. Some of the problems might not be solved!")
            ElseIf (CType(pGPValue.GetAsText, System.Double) > (ld_DefaultFuzzyTolerance * 1000)) And Not ld_DefaultFuzzyTolerance = 0 Then
              messages.ReplaceWarning(i, "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")
            End If
          ElseIf i = 4 Then
          ElseIf i = 3 Then
            ' labels feature class
            Dim outputDBstring As String = pGPValue.GetAsText
            If outputDBstring.Contains("%") Then outputDBstring = ET_Utils.ET_DecodeVars(outputDBstring)
            Dim Datasource As String
            Datasource = UsedInGP.ET_DatasourceTypeDetail(outputDBstring)
            If Datasource <> String.Empty Then
              Dim gpparametr As IGPParameter = paramvalues.Element(0)
              Dim pDETable As IDETable
              Dim pInputValue As ESRI.ArcGIS.Geodatabase.IGPValue
              Dim pInputFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
              Dim ClonedFields As ESRI.ArcGIS.Geodatabase.IFieldsEdit
              Dim OutputFields As ESRI.ArcGIS.Geodatabase.IFields
              Dim index As Long
              Dim field As IFieldEdit

              pInputValue = pGPUtilities.UnpackGPValue(gpparametr)
              pDETable = pGPUtilities.DecodeDETable(pInputValue) ' returns Nothing if cannot do cast
              ' As at position 1, an input that cannot be decoded as a table ends the pass here.
              If pDETable Is Nothing Then GoTo ExitValidate
              pInputFields = pDETable.Fields
              pIClone = pInputFields

              ClonedFields = pIClone.Clone

              OutputFields = Nothing

              If Datasource = "Shapefile" Then
                OutputFields = UsedInGP.ET_ConvertToDbfFields2(ClonedFields, Nothing)
              ElseIf Datasource = "PGDB" Or Datasource = "FGDB" Then
                Dim VersionedGeodatabase As Boolean
                VersionedGeodatabase = True
                ' Same existence and flag rule as for the main output.
                If UsedInGP.ET_DoesPGDBFeatureClassExist(outputDBstring, VersionedGeodatabase) Then
                  If Not VersionedGeodatabase Then
                    messages.ReplaceError(i, 2, GPParam.DisplayName + " Cannot use the name specified. Please set a different name for the output.")
                    GoTo ExitValidate
                  End If
                End If
                OutputFields = UsedInGP.ET_ConvertToPGDBFields2(ClonedFields)
              Else
                messages.ReplaceError(i, 2, GPParam.DisplayName + " Unsupported output workspace")
                GoTo ExitValidate
              End If

              If Not OutputFields Is Nothing Then
                ClonedFields = OutputFields
              End If

              ' ET_ID is added only when the cloned or converted fields lack it.
              index = ClonedFields.FindField("ET_ID")
              If index = -1 Then
                field = New FieldClass
                field.Name = "ET_ID"
                field.Type = esriFieldType.esriFieldTypeInteger

                ClonedFields.AddField(field)
              End If

              pIClone = pGPValue
              Dim OutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
              OutputGPValue = CType(pIClone.Clone(), ESRI.ArcGIS.Geodatabase.IGPValue)
              Dim pDEFeatureClass As ESRI.ArcGIS.Geodatabase.IDEFeatureClass
              pDEFeatureClass = CType(OutputGPValue, ESRI.ArcGIS.Geodatabase.IDEFeatureClass)
              ' The labels schema is packed with point geometry into the labels parameter's value.
              pDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint
              pDETable = CType(pDEFeatureClass, ESRI.ArcGIS.Geodatabase.IDETable)
              pDETable.Fields = ClonedFields
              OutputGPValue = CType(pDETable, ESRI.ArcGIS.Geodatabase.IGPValue)
              pGPUtilities.PackGPValue(OutputGPValue, paramv)
            End If
          End If
        End If
      Next
' Reached either at the normal end of the loop or by an early GoTo; the messages object current at
' that moment is returned.
ExitValidate:
      IGPFunction_Validate = messages
    Catch ex As Exception
      ' If InternalValidate itself threw, messages is still the empty object created at the top,
      ' so this error is its only entry.
      messages.AddError(2, "EH " & Err.Description & " Validate")
      IGPFunction_Validate = messages
    End Try
  End Function

  ''' <summary>
  ''' Reads positions 0 to 4 in order and builds the command line from them. An existing output with
  ''' overwrite switched off adds an error and leaves through Exit Sub. Any exception is reported
  ''' through the Catch rather than rethrown.
  ''' </summary>
  Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    Dim savedShape As IFeatureClass = Nothing

    Dim OutputFCname As String
    Dim strErrorMessage As String
    Dim ls_function As String
    Dim ls_In As String
    Dim ls_Out As String
    Dim ls_labels As String
    Dim ls_LabelsText As String
    Dim ls_QuotedLabels As String

    Dim ls_FuzzyTolerance As Double
    Dim ls_CommandLine As String
    Dim resultMessage As Boolean

    Try
      ' The runtime values replace whatever Validate stored in the shared field.
      pArray = paramvalues

      Dim gpOutputParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = pArray.Element(0)
      '## Get the input and output dataset's values
      pGPValue = gpOutputParam.Value

      'If the pGPValue is a variable go inside
      If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
        ' Values coming through a variable are unpacked to the value they hold.
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' savedShape is filled here and later supplies the input path for the command line.
      pGPUtilities.DecodeFeatureLayer(pGPValue, savedShape, Nothing)

      gpOutputParam = pArray.Element(1)
      pGPValue = gpOutputParam.Value

      If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If

      OutputFCname = CStr(pGPValue.GetAsText)
      Dim enviroment As ESRI.ArcGIS.Geoprocessing.IGeoProcessorSettings
      ' The environment manager is cast to the settings interface to read OverwriteOutput.
      enviroment = envMgr

      ' An existing output is deleted here, before the labels check below, so an exit at the
      ' labels step leaves this output already removed.
      If pGPUtilities.Exists(pGPValue) Then
        If enviroment.OverwriteOutput Then
          message.AddWarning(OutputFCname + " exists. It will be overwritten")
          ' Delete the output feature class
          pGPUtilities.Delete(pGPValue)
        Else
          message.AddError(2, OutputFCname + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
          Exit Sub
        End If
      End If

      gpOutputParam = pArray.Element(2)
      pGPValue = gpOutputParam.Value
      If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' The tolerance text is converted to Double; text that cannot be converted throws and ends
      ' in the Catch.
      ls_FuzzyTolerance = CType(pGPValue.GetAsText, System.Double)

      gpOutputParam = pArray.Element(3)
      pGPValue = gpOutputParam.Value
      If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' When labels are unset this text may be empty, and the existence check below still runs on
      ' that value.
      ls_labels = CStr(pGPValue.GetAsText)

      ' Existing labels follow the same overwrite rule as the main output.
      If pGPUtilities.Exists(pGPValue) Then
        If enviroment.OverwriteOutput Then
          message.AddWarning(ls_labels + " exists. It will be overwritten")
          ' Delete the labels feature class
          pGPUtilities.Delete(pGPValue)
        Else
          message.AddError(2, ls_labels + " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
          Exit Sub
        End If
      End If

      gpOutputParam = pArray.Element(4)
      pGPValue = gpOutputParam.Value
      If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      ' The link field text is used as-is, without quotes, as the last item on the command line.
      ls_LabelsText = CStr(pGPValue.GetAsText)

      'Few messages in case of failure
      strErrorMessage = "Check log file for details."

      ls_function = "PolygonsToPolylinesAdvanced"
      ' Paths are wrapped in double quotes so a path containing spaces stays one item on the line.
      ls_In = """" + UsedInGP.ET_GetDatasetPath(savedShape) + """"
      ls_Out = """" & OutputFCname & """" 'for the fc name
      ls_QuotedLabels = """" & ls_labels & """" 'for the fc name

      ' The command line has the form: function name, quoted input, quoted output, tolerance,
      ' quoted labels path, then the link field. Items are separated by single spaces.
      ls_CommandLine = ls_function + " " _
              + ls_In + " " _
              + ls_Out + " " _
              + CType(ls_FuzzyTolerance, System.String) + " " _
              + ls_QuotedLabels + " " _
              + ls_LabelsText


      ' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction returns a Boolean, and False adds an error. For
      ' example, a tolerance of 0.5 converts to "0.5", and an unset link field leaves the line
      ' ending in the quoted labels path followed by one space.
      resultMessage = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(ls_CommandLine)
      If Not resultMessage Then
        message.AddError(2, "Error occured in " & ls_function & strErrorMessage)
      End If

    Catch
      ' Outputs deleted earlier in this method stay deleted when an exception lands here.
      message.AddError(2, "Polygon To Polyline Advanced error: " & Err.Description)
    End Try
  End Sub

End Class
