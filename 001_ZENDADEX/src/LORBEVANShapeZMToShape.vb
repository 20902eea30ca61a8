' Converts a feature class that carries Z or M values into an output feature class without them,
' through a geoprocessing tool with two parameters: an input layer and an output feature class.
' Validate lazily takes the parameter definitions from ParameterInfo and keeps them in pArray. It
' checks that the input has Z or M values. For the output it builds a predicted schema and packs
' it into the output value: fields converted for the target workspace, an ET_ID integer field and
' the Z/M flags cleared. Execute reads the same two positions, handles an existing output
' according to the overwrite setting, then hands a quoted command string to LORBEVAN_RunFunction.
' pGPValue and pArray are shared scratch state that each call overwrites.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ZENDADEX.LORBEVAN_RunVELVONO

Public Class LORBEVANShapeZMToShape
    Implements IGPFunction
    Implements IGPToolBackground

#Region "Variables"
    ''' <summary>
    ''' Holds the value being examined at the moment; Validate and Execute both reassign it before
    ''' use, so nothing carries over between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is empty, while Execute replaces it with
    ''' the runtime parameter values.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' A single utilities instance per tool object, reused for unpacking, existence checks,
    ''' decoding and packing.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass
#End Region

    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter is empty, so assigned values are ignored and only the getter's result
            ' counts.
            Return ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

#Region "IGPFunction Members"

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            IGPFunction_DisplayName = ("Shape ZM To Shape")
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(100)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1036
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            IGPFunction_MetadataFile = "LORBEVANShapeZMToShape.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            IGPFunction_Name = ("LORBEVANShapeZMToShape")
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
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' If building the definitions fails, the property returns Nothing instead of throwing.
            Try

                Dim paramvars As IArray = New ArrayClass
                Dim updateFC As IGPParameterEdit = New GPParameter
                Dim outFC As IGPParameterEdit = New GPParameter

                '| Input Feature Class
                updateFC.DataType = New GPFeatureLayerType
                ' Validate and Execute both depend on this order: element 0 is the input layer and
                ' element 1 is the output.
                updateFC.Value = New GPFeatureLayer
                updateFC.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                updateFC.DisplayName = "Input Dataset"
                updateFC.Name = "input_dataset"
                updateFC.Enabled = True

                updateFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramvars.Add(updateFC)

                '| Output Feature Class
                outFC.DataType = New DEFeatureClassType
                ' The output starts as an empty description; Validate later replaces it with a
                ' clone that carries the derived schema.
                outFC.Value = New DEFeatureClass
                outFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                outFC.DisplayName = "Output Feature Class"
                outFC.Enabled = True
                outFC.Name = "out_feature_class"
                outFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                paramvars.Add(outFC)

                Return paramvars

            Catch
                Return Nothing
            End Try

        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

      Dim inFC As IFeatureClass = Nothing
      Dim inDEFC As IDEFeatureClass = Nothing
      Dim i As Integer

      Dim editMessages As IGPMessages = New GPMessages
      Dim editMessage As IGPMessage

      Dim editParam As IGPParameter
      Dim paramValue As IGPParameter

        Dim sTmpVal As String = String.Empty

      Try
        ' The definitions are matched to paramvalues by index, so both arrays must keep the same
        ' order and length.
        If pArray Is Nothing Then
          pArray = Me.IGPFunction_ParameterInfo
        End If

        ' The standard checks run first, and the loop below replaces or adds messages at the same
        ' indices.
        editMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

        For i = 0 To pArray.Count - 1 Step 1
          editParam = pArray.Element(i)
          paramValue = paramvalues.Element(i)

          ' Unpacking resolves variables to their concrete value before the empty test and the
          ' text read.
          pGPValue = pGPUtilities.UnpackGPValue(paramValue)
          editMessage = editMessages.GetMessage(i)

          'Testing the values

          If Not pGPValue.IsEmpty Then
            If i = 0 Then
              'First parameter - Input Dataset
              sTmpVal = pGPValue.GetAsText()

              ' Only the text copy in sTmpVal is decoded; the existence and type tests below work
              ' on pGPValue itself.
              If sTmpVal.Contains("%") Then
                sTmpVal = ET_DecodeVars(sTmpVal)
              End If

              ' Existing data is opened as a feature class. A value that does not exist yet but is
              ' a dataset type is checked through its description instead. For example, a plain 2D
              ' polygon class fails both flags and gets the error.
              If (pGPUtilities.Exists(pGPValue)) Then
                pGPUtilities.DecodeFeatureLayer(pGPValue, inFC, Nothing)
                If (Not (ET_FCHasZ(inFC) Or ET_FCHasM(inFC))) Then
                  editMessages.ReplaceError(i, 2, editParam.DisplayName & " does not have Z or M values")
                  ' Jumping to noderro ends the loop, so later parameters get no custom checks in
                  ' this pass.
                  GoTo noderro
                End If

              ElseIf (pGPUtilities.IsDatasetType(pGPValue)) Then
                inDEFC = pGPValue
                If (Not (inDEFC.HasM Or inDEFC.HasZ)) Then
                  editMessages.ReplaceError(i, 2, editParam.DisplayName & " does not have Z or M values")
                  GoTo noderro
                End If

              Else
                editMessages.AddError(2, editParam.Name & " Incorrect data type")
              End If

            ElseIf i = 1 Then
              'Second parameter - Output

              sTmpVal = pGPValue.GetAsText()

              If sTmpVal.Contains("%") Then
                sTmpVal = ET_DecodeVars(sTmpVal)
              End If


              ' Fields check
              Dim sWS_Type As String = UsedInGP.ET_DatasourceTypeDetail(sTmpVal)
              If sWS_Type <> String.Empty Then

                Dim ve0 As IGPParameter = paramvalues.Element(0)
                Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(ve0)
                ' The input is read from paramvalues, not pArray, because the values hold the
                ' user's actual choice.
                Dim inTab As IDETable = pGPUtilities.DecodeDETable(pGPVal)

                ' If no table description can be decoded, there is nothing to derive an output
                ' schema from.
                If inTab Is Nothing Then GoTo noderro
                Dim inFeatureClass As IDEFeatureClass = inTab

                Dim inFieldsEdit As IFieldsEdit = inTab.Fields
                Dim cloneFields As IClone = inFieldsEdit
                ' The fields are cloned so that conversion and the ET_ID addition never alter the
                ' input's own description.
                Dim cloneFieldsEdit As IFieldsEdit = cloneFields.Clone

                Dim newFields As IFields = Nothing


                If sWS_Type = "Shapefile" Then
                newFields = UsedInGP.ET_ConvertToDbfFields2(cloneFieldsEdit, Nothing)
                ElseIf sWS_Type = "PGDB" Or sWS_Type = "FGDB" Then
                Dim isAlterable As Boolean = True
                ' For geodatabase targets, an existing class that cannot be altered rejects the
                ' chosen output name.
                If UsedInGP.ET_DoesPGDBFeatureClassExist(sTmpVal, isAlterable) Then
                  If Not isAlterable Then
                  editMessages.ReplaceError(i, 2, editParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                  GoTo noderro
                  End If
                End If

                newFields = UsedInGP.ET_ConvertToPGDBFields2(cloneFieldsEdit)
              Else
                editMessages.ReplaceError(i, 2, editParam.DisplayName & " Unsupported output workspace")
                  GoTo noderro
                End If

                ' When the conversion returns Nothing, the unconverted clone is kept as the
                ' schema.
                If Not newFields Is Nothing Then cloneFieldsEdit = newFields

                ' FindField returns -1 when the field is missing, so ET_ID is added only once even
                ' when validation repeats.
                Dim iIDField As Long = cloneFieldsEdit.FindField("ET_ID")
                If iIDField = -1 Then
                  Dim newFieldsEdit As IFieldEdit = New Field
                  newFieldsEdit.Name_2 = "ET_ID"
                  newFieldsEdit.Type_2 = esriFieldType.esriFieldTypeInteger
                  cloneFieldsEdit.AddField(newFieldsEdit)
                End If

                Dim cloneGPValue As IClone = pGPValue
                ' The output value is cloned, and the schema is set on the copy before being
                ' packed back.
                Dim newGPValue As IGPValue = cloneGPValue.Clone
                Dim diFeatureClass As IDEFeatureClass = newGPValue

                diFeatureClass.ShapeType = inFeatureClass.ShapeType
                ' The geometry type is copied from the input while both flags are cleared, so the
                ' description shows a shape without Z or M.
                diFeatureClass.HasZ = False
                diFeatureClass.HasM = False

                Dim diDETable As IDETable = diFeatureClass
                diDETable.Fields = cloneFieldsEdit

                newGPValue = diDETable

                ' Writing the derived description into the parameter lets later tools see the
                ' expected fields before execution.
                pGPUtilities.PackGPValue(newGPValue, paramValue)

              End If
            End If
          End If
        Next


noderro:
        IGPFunction_Validate = editMessages

      Catch
        ' Any exception during validation becomes an error message returned to the caller instead
        ' of propagating.
        editMessages.AddError(2, "EH " & Err.Description & " Validate")
        Return editMessages
      End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

      Dim inFC As IFeatureClass = Nothing

      Try
        ' The runtime values take the place of the cached definitions for the rest of this call.
        pArray = paramvalues
        Dim pPar As IGPParameter = pArray.Element(0)
        pGPValue = pPar.Value
        ' Values given as variables are unpacked so DecodeFeatureLayer and GetAsText see the
        ' concrete value.
        If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
        pGPUtilities.DecodeFeatureLayer(pGPValue, inFC, Nothing)

        pPar = pArray.Element(1)
        pGPValue = pPar.Value
        If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
        Dim sOutput As String = pGPValue.GetAsText

        'Check for existing dataset if Overwrite option is set to false
        Dim enviromentmanager As IGeoProcessorSettings = envMgr
        ' An existing output is deleted with a warning when overwriting is enabled; otherwise an
        ' error is added and the command is never built.
        If (pGPUtilities.Exists(pGPValue)) Then
          If enviromentmanager.OverwriteOutput = True Then
            message.AddWarning(sOutput & " exists. It will be overwritten")
            pGPUtilities.Delete(pGPValue)
          Else
            message.AddError(2, sOutput & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
            Return
          End If
        End If

        ' Execute call
        Dim sCheckLogFile As String = "Check log file for details."

        Dim sFuncName = "ShapeZMToShape"
        ' Both paths are wrapped in double quotes so paths with spaces stay single arguments. For
        ' example, input C:\a b\roads.shp and output C:\out\flat.shp give: ShapeZMToShape "C:\a
        ' b\roads.shp" "C:\out\flat.shp". The input path comes from the decoded feature class, not
        ' the parameter text.
        Dim sInTable As String = """" & UsedInGP.ET_GetDatasetPath(inFC) & """"
        Dim sOutTable As String = """" & sOutput & """"
        Dim sCmd As String = sFuncName & " " & sInTable & " " & sOutTable

        ' Only the Boolean outcome is checked; False adds an error telling the user to consult the
        ' log.
        Dim bRes As Boolean = LORBEVAN_RunFunction(sCmd)

        If bRes = False Then
          message.AddError(2, "Error occured in " & sFuncName & sCheckLogFile)
        End If


        Return


      Catch
        ' An exception at any step is reported as a single error message, and the method returns
        ' normally.
        message.AddError(2, "DropZM error: " & Err.Description)
        Return
      End Try
    End Sub

#End Region
End Class
