' Defines a geoprocessing tool with five positional parameters: a polyline input layer, an output
' feature class, a relative distance, a side and an optional offset. ParameterInfo declares them,
' Validate checks them and Execute reads them, all by the same element indexes. Validate derives
' the output schema from the input, as a point feature class with ET_ID, ET_Along and ET_Offset
' fields added. Execute normalizes the values and handles an existing output according to the
' overwrite setting. It then hands one space-separated command string to LORBEVAN_RunFunction. The
' pArray and pGPValue fields are shared by both calls, and each call overwrites them.
Option Explicit On

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Public Class LORBEVANPointsAlongPolylines
  Implements IGPFunction
  Implements IGPToolBackground
  ''' <summary>
  ''' Scratch holder for the parameter value being examined; Validate and Execute overwrite it at
  ''' every step, so it carries nothing useful between calls.
  ''' </summary>
  Private pGPValue As IGPValue
  ''' <summary>
  ''' Validate caches the parameter definitions here on first use; Execute replaces them with the
  ''' runtime values array, so a later Validate on the same instance reads display names from that
  ''' array.
  ''' </summary>
  Private pArray As IArray

  ''' <summary>
  ''' Shared helper used for unpacking, packing, existence checks and deletion of parameter values.
  ''' </summary>
  Private pGPUtilities As GPUtilities = New GPUtilitiesClass

  Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
    Get
      ' The setter is empty, so assignments are ignored and the answer always comes from
      ' ET_AllowBackground.
      Return ET_AllowBackground()
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
    Get
      Return "LORBEVANPointsAlongPolylines"
    End Get
  End Property

  Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
    Return True
  End Function

  Private ReadOnly Property IGPFunction_DialogCLSID() As UID Implements IGPFunction.DialogCLSID
    Get
      Return Nothing
    End Get
  End Property

  Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
    Get
      Return "Points Along Polylines"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
    Get
      Return CreateFunctionNames(99)
    End Get
  End Property

  Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
    Get
      Return 1097
    End Get
  End Property

  Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
    Get
      ' The help file is looked up in the folder of the running application, so it must be
      ' deployed beside it.
      Return My.Application.Info.DirectoryPath & "\VelriVan.chm"
    End Get
  End Property

  Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
    Get
      Return "LORBEVANPointsAlongPolylines.xml"
    End Get
  End Property

  Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
    Return Nothing
  End Function

  Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
    Get
      ' Parameter order is a contract: Validate and Execute read elements 0 to 4 by position, so
      ' reordering or inserting a parameter means changing both. Any exception while building
      ' returns Nothing.
      Try
        Dim pParArray As IArray
        pParArray = New ArrayClass
        '0
        Dim pInputFeatureClass As IGPFeatureClassDomain
        Dim pParam As IGPParameterEdit = New GPParameterClass
        pInputFeatureClass = New GPFeatureClassDomainClass
        ' The domain restricts the input layer to polyline geometry.
        pInputFeatureClass.AddType(esriGeometryType.esriGeometryPolyline)
        pParam.DataType = New GPFeatureLayerTypeClass
        pParam.Domain = pInputFeatureClass
        pParam.Value = New GPFeatureLayerClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Input Dataset"
        pParam.Name = "input_dataset"
        pParam.Enabled = True
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParArray.Add(pParam)

        '1
        pParam = New GPParameterClass
        ' Validate later replaces this value with a point-shaped schema derived from the input.
        pParam.DataType = New DEFeatureClassTypeClass
        pParam.Value = New DEFeatureClassClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
        pParam.DisplayName = "Output Feature Class"
        pParam.Enabled = True
        pParam.Name = "out_feature_class"
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParArray.Add(pParam)

        '2
        pParam = New GPParameterClass
        ' Validate only rejects negative values, while Execute clamps the value into the range 0
        ' to 1.
        pParam.DataType = New GPDoubleTypeClass
        pParam.Value = New GPDoubleClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Relative distance"
        pParam.Enabled = True
        pParam.Name = "relative_distance"
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        pParArray.Add(pParam)

        '3
        pParam = New GPParameterClass
        pParam.DataType = New GPStringTypeClass
        pParam.Value = New GPStringClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Points side relative to the polyline."
        pParam.Enabled = True
        pParam.Name = "side"
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
        ' Execute inserts the chosen code into the command string without quotes, so codes must
        ' stay single words.
        Dim pCodedDomain As IGPCodedValueDomain = New GPCodedValueDomainClass
        pCodedDomain.AddStringCode("Both", "Both")
        pCodedDomain.AddStringCode("Left", "Left")
        pCodedDomain.AddStringCode("Right", "Right")
        pParam.Domain = pCodedDomain
        pParArray.Add(pParam)

        '4
        pParam = New GPParameterClass
        pParam.DataType = New GPDoubleTypeClass
        pParam.Value = New GPDoubleClass
        pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
        pParam.DisplayName = "Offset"
        pParam.Enabled = True
        pParam.Name = "offset"
        ' An empty or non-numeric offset becomes 0 in Execute.
        pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
        pParArray.Add(pParam)
        Return pParArray
      Catch
        Return Nothing
      End Try
    End Get
  End Property

  Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
    Dim pGPMsgs As IGPMessages = New GPMessagesClass
    Dim strInputWsPath As String = String.Empty
    Try
      ' Definitions are built once per instance and supply the display names used in error
      ' messages.
      If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo

      ' InternalValidate yields one message per parameter; the loop below replaces them by index
      ' through ReplaceError.
      pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

      Dim pParam As IGPParameter
      Dim pEnumParam As IGPParameter

      For i As Integer = 0 To pArray.Count - 1
        pParam = pArray.Element(i)
        pEnumParam = paramvalues.Element(i)
        pGPValue = pGPUtilities.UnpackGPValue(pEnumParam)
        Dim pGPMsg As IGPMessage = pGPMsgs.GetMessage(i)

        ' Empty values are skipped, so an unfilled optional offset raises no error.
        If Not pGPValue.IsEmpty Then
          If i = 0 Then
            If pGPUtilities.Exists(pGPValue) Then
              strInputWsPath = pGPValue.GetAsText
              If strInputWsPath.Contains("%") Then
                strInputWsPath = ET_DecodeVars(strInputWsPath)
              End If
            End If
          ElseIf i = 1 Then
            Dim strOutputWsPath As String = pGPValue.GetAsText
            ' Paths containing % are passed through ET_DecodeVars before the workspace type is
            ' read.
            If strOutputWsPath.Contains("%") Then
              strOutputWsPath = ET_DecodeVars(strOutputWsPath)
            End If

            'Test for the workspace for valid output and existing feature class 
            Dim strOutWsType As String = ET_DatasourceTypeDetail(strOutputWsPath)
            ' An empty type leaves the output value as entered. Only "Shapefile", "PGDB" and
            ' "FGDB" get a schema; any other non-empty type is reported as unsupported.
            If strOutWsType <> String.Empty Then
              Dim pInputParam As IGPParameter
              Dim pInputGPVal As IGPValue
              Dim pInputFC As IDETable
              pInputParam = paramvalues.Element(0)
              pInputGPVal = pGPUtilities.UnpackGPValue(pInputParam)
              pInputFC = pGPUtilities.DecodeDETable(pInputGPVal)
              ' Continue For skips only the rest of the output checks, so the negative-value checks
              ' on parameters 2 and 4 still run when the input cannot be decoded.
              If pInputFC Is Nothing Then Continue For
              Dim pInputFields As IFieldsEdit
              Dim pInFeatureClass As IDEFeatureClass
              'Get the fields of the input feature class
              pInFeatureClass = pInputFC
              pInputFields = pInputFC.Fields
              'Create a new fields collection
              Dim pClone As IClone
              Dim pFields As IFieldsEdit
              Dim pField As IFieldEdit
              Dim lngIndex As Long
              ' Cloning the input's fields lets the additions below avoid changing the input's own
              ' field collection.
              pClone = pInputFields
              pFields = pClone.Clone
              Dim pOutFields As IFields = Nothing
              ' If the conversion returns Nothing, the unconverted clone is kept at the check
              ' further down.
              If strOutWsType = "Shapefile" Then
                pOutFields = ET_ConvertToDbfFields2(pFields, Nothing)
              ElseIf strOutWsType = "PGDB" Or strOutWsType = "FGDB" Then
                Dim exists As Boolean = True
                ' An error is raised only when the call returns True and sets exists to False; a
                ' False return lets the conversion proceed silently.
                If ET_DoesPGDBFeatureClassExist(strOutputWsPath, exists) Then
                  If Not exists Then
                    pGPMsgs.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                    ' Exit For ends the whole loop, so parameters 2 to 4 are not checked in this
                    ' pass.
                    Exit For
                  End If
                End If
                pOutFields = ET_ConvertToPGDBFields2(pFields)
              Else
                pGPMsgs.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Unsupported output workspace"))
                Exit For
              End If
              If Not pOutFields Is Nothing Then
                pFields = pOutFields
              End If

              'Add the field ID
              lngIndex = pFields.FindField("ET_ID")
              If lngIndex = -1 Then
                pField = New ESRI.ArcGIS.Geodatabase.Field
                pField.Name = "ET_ID"
                pField.Type_2 = esriFieldType.esriFieldTypeInteger
                pFields.AddField(pField)
              End If

              'Add the field ET_Along
              lngIndex = pFields.FindField("ET_Along")
              If lngIndex = -1 Then
                pField = New ESRI.ArcGIS.Geodatabase.Field
                pField.Name = "ET_Along"
                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                pFields.AddField(pField)
              End If

              'Add the field ET_Offset
              lngIndex = pFields.FindField("ET_Offset")
              If lngIndex = -1 Then
                pField = New ESRI.ArcGIS.Geodatabase.Field
                pField.Name = "ET_Offset"
                pField.Type_2 = esriFieldType.esriFieldTypeDouble
                pFields.AddField(pField)
              End If

              'Clone the input feature class
              pClone = pGPValue
              Dim pOutputGPValue As IGPValue
              pOutputGPValue = pClone.Clone
              pInFeatureClass = pOutputGPValue
              pInFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint
              pInputFC = pInFeatureClass
              pInputFC.Fields = pFields
              pOutputGPValue = pInputFC

              ' Packing the result back into element 1 makes the framework see the output
              ' described as a point feature class with the new fields.
              pGPUtilities.PackGPValue(pOutputGPValue, pEnumParam)
            End If
          ElseIf i = 2 Then
            ' CDbl on non-numeric text throws, which is caught below as an "EH" error and ends the
            ' loop.
            If CDbl(pGPValue.GetAsText) < 0 Then
              pGPMsgs.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
            End If
          ElseIf i = 3 Then

          ElseIf i = 4 Then
            If CDbl(pGPValue.GetAsText) < 0 Then
              pGPMsgs.ReplaceError(i, 2, pParam.DisplayName & ":  Negative values are not allowed!")
            End If
          End If
        End If
      Next

      Return pGPMsgs
    Catch
      ' Messages gathered before the exception are kept, and one error is added.
      pGPMsgs.AddError(2, "EH " & Err.Description & " Validate")
      Return pGPMsgs
    End Try
  End Function

  Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
    Try
      pArray = paramvalues
      Dim pParam As IGPParameter = pArray.Element(0)
      pGPValue = pParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim pInputFC As IFeatureClass = Nothing
      Dim pQueryFilter As IQueryFilter = Nothing
      ' DecodeFeatureLayer fills pInputFC and pQueryFilter by reference.
      pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)

      pParam = pArray.Element(1)
      pGPValue = pParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim strOutputFC As String = pGPValue.GetAsText
      ' The environment manager is cast to read the OverwriteOutput setting.
      Dim pGPSet As IGeoProcessorSettings = envMgr
      'Check existence of output and overwrite setting
      If pGPUtilities.Exists(pGPValue) Then
        If pGPSet.OverwriteOutput Then
          message.AddWarning(strOutputFC & " exists. It will be overwritten")
          pGPUtilities.Delete(pGPValue)
        Else
          message.AddError(2, strOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
          Exit Sub
        End If
      End If

      pParam = pArray.Element(2)
      pGPValue = pParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim dblRelDistance As Double
      ' Clamping examples: 1.5 becomes 1, -0.2 becomes 0, 0.25 is kept, and empty or "abc" becomes
      ' 0.
      If Not pGPValue.IsEmpty Then
        If IsNumeric(pGPValue.GetAsText) Then
          dblRelDistance = CDbl(pGPValue.GetAsText)
          If dblRelDistance <= 0 Then
            dblRelDistance = 0
          ElseIf dblRelDistance >= 1 Then
            dblRelDistance = 1
          End If
        Else
          dblRelDistance = 0
        End If
      Else
        dblRelDistance = 0
      End If

      pParam = pArray.Element(3)
      pGPValue = pParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim strPointsSide As String = pGPValue.GetAsText

      pParam = pArray.Element(4)
      pGPValue = pParam.Value
      If TypeOf pGPValue Is IGPVariable Then
        pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
      End If
      Dim dblOffset As Double
      If Not pGPValue.IsEmpty Then
        If IsNumeric(pGPValue.GetAsText) Then
          ' The offset is not clamped, so a negative number reaching Execute is passed on
          ' unchanged.
          dblOffset = CDbl(pGPValue.GetAsText)
        Else
          dblOffset = 0
        End If
      Else
        dblOffset = 0
      End If

      Dim strErrorCmd As String = "Check log file for details."
      Dim strFunction As String = "PointsAlongPolylines"
      ' The paths are wrapped in double quotes so a path with spaces stays one token in the
      ' space-separated string. Example result: PointsAlongPolylines "in" "out" 0.25 Left 10.
      Dim strInputFC As String = """" & ET_GetDatasetPath(pInputFC) & """"
      Dim strOutputShapefile As String = """" & strOutputFC & """"
      Dim strParams As String = strFunction & " " & strInputFC & " " & _
                  strOutputShapefile & " " & dblRelDistance & " " & strPointsSide & " " & dblOffset
      Dim blnResult As Boolean

      ' Only the Boolean result is checked; False adds an error pointing to the log file.
      blnResult = LORBEVAN_RunFunction(strParams)
      If Not blnResult Then
        message.AddError(2, String.Concat("Error occured in ", strFunction, strErrorCmd))
      End If

    Catch
      ' Any exception becomes a single error message and is not rethrown.
      message.AddError(2, "Points Along Polylines error: " & Err.Description)
    End Try
  End Sub

End Class
