' Defines a geoprocessing tool that takes a point feature layer and hands it, with an output
' coordinate format, a decimal precision and a direction flag, to
' LORBEVANFunctions.ET_PointCoordinates. ParameterInfo declares five parameters in a fixed order:
' input layer, units, precision, direction and derived output. Validate and Execute both read
' values by those positions, so reordering the list affects both. Validate clones the input
' layer's schema, adds the coordinate fields that match the chosen units and packs the result into
' the derived output. The fields pArray and pGPValue are shared by Validate and Execute, and each
' call overwrites them.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Implements IGPFunction for the tool contract and IGPToolBackground so the host can ask whether
''' the tool may run in the background.
''' </summary>
Public Class LORBEVANPointCoordinates
    Implements IGPFunction             ' Explicit each Interface
    Implements IGPToolBackground

    ''' <summary>
    ''' Holds the parameter value currently being unpacked. Execute and Validate both reassign it,
    ''' so its content only has meaning within a single call.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Execute replaces this with the incoming values. Validate fills it from ParameterInfo only
    ''' while it is still Nothing, then treats it as the parameter definitions.
    ''' </summary>
    Private pArray As IArray                   'Array
    ''' <summary>
    ''' Used to unpack variables, decode layers and tables, run the standard validation and pack the
    ''' derived output value.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities


#Region "GPFunction interface Members"
    ''' <summary>
    ''' Returns True unconditionally, so no license check gates the tool.
    ''' </summary>
    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Point Coordinates"
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Identifying name returned to the host, which is separate from the display label
            ' above.
            Return "LORBEVANPointCoordinates"
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim i As Int32 = 42 'Mapping functionnr to Toolnr 
            ' The full name comes from the shared LORBEVANUtils helper, keyed by the number set
            ' just above.
            Return LORBEVANUtils.CreateFunctionNames(i)
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1141
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved in the running application's directory, so the .chm has to
            ' be deployed there.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' A bare file name; unlike the help file, no directory is prepended.
            Return "LORBEVANPointCoordinates.xml"
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputDataset As IFeatureClass = Nothing
        Dim sUnits As String
        Dim iPrecision As Integer
        Dim bUseDirection As Boolean
        Dim bSuccess As Boolean
        Dim pParameter As IGPParameter
        Try
            ' Stores the incoming values in the shared field. A later Validate call then finds
            ' pArray set and uses these values in place of fresh ParameterInfo definitions.
            pArray = paramvalues

            ' Parameter 0 is the input layer. A value supplied through a model variable is
            ' unpacked first, so the decode sees the concrete value. The same pattern repeats for
            ' each parameter below.
            pParameter = pArray.Element(0)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' DecodeFeatureLayer writes the feature class into pInputDataset, and Nothing is
            ' passed for the other output.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputDataset, Nothing)

            pParameter = pArray.Element(1)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            ' Units arrive as the coded value text, for example "Decimal Degrees".
            sUnits = pGPValue.GetAsText

            ' The units domain includes an empty code, so a blank choice falls back to Dataset
            ' Units. Validate makes the same assumption when it adds fields.
            If Len(sUnits) = 0 Then sUnits = "Dataset Units"

            pParameter = pArray.Element(2)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' An empty precision defaults to two decimal places. Otherwise the text is converted,
            ' so "3" becomes 3. The domain limits the value to 0..8.
            If Len(pGPValue.GetAsText) = 0 Then
                iPrecision = 2
            Else
                iPrecision = CInt(pGPValue.GetAsText)
            End If

            pParameter = pArray.Element(3)
            pGPValue = pParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The direction value is read through IGPBoolean, and an unchecked box gives False.
            Dim pBoolean As IGPBoolean = pGPValue
            bUseDirection = pBoolean.Value
            Dim sMessage As String = String.Empty
            ' All coordinate work is delegated here. It returns a success flag, and the text of
            ' sMessage is appended to the error when it fails.
            bSuccess = LORBEVANFunctions.ET_PointCoordinates(pInputDataset, sUnits, bUseDirection, iPrecision, sMessage)

            If Not bSuccess Then
                ' Failures are reported through the messages object rather than thrown to the
                ' host.
                message.AddError(2, "Error occured in Point Coordinates function " & sMessage)
                Return
            End If

        Catch ex As Exception
            ' Any exception, such as a failed cast or a failed numeric conversion of the precision
            ' text, becomes an error message carrying the Err description.
            message.AddError(2, "Point Coordinates error: " & Err.Description)
        End Try

    End Sub
    '-------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Builds a fresh definition list on every call. The positions added here are the
                ' indices that Execute and Validate read.
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pInput As IGPParameterEdit
                Dim pVartypeDS As IGPFeatureClassDomain
                pInput = New GPParameter
                pVartypeDS = New GPFeatureClassDomain
                ' The domain limits the input to point feature classes.
                pVartypeDS.AddType(esriGeometryType.esriGeometryPoint)
                pInput.DataType = New GPFeatureLayerType
                pInput.Domain = pVartypeDS
                pInput.Value = New GPFeatureLayer
                pInput.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInput.DisplayName = "Input Dataset"
                pInput.Name = "input_dataset"
                pInput.Enabled = True
                pInput.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                paramArr.Add(pInput)

                pInput = New GPParameter
                pInput.DataType = New GPStringType
                pInput.Value = New GPString
                pInput.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInput.DisplayName = "Output units"
                pInput.Enabled = True
                pInput.Name = "output_units"
                pInput.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                ' Declared dependent on the input layer parameter named above.
                pInput.AddDependency("input_dataset")
                Dim pDomCV As IGPCodedValueDomain
                pDomCV = New GPCodedValueDomain
                pDomCV.AddStringCode("Dataset Units", "Dataset Units")
                pDomCV.AddStringCode("Decimal Degrees", "Decimal Degrees")
                pDomCV.AddStringCode("Degrees Minutes Seconds", "Degrees Minutes Seconds")
                pDomCV.AddStringCode("", "")
                pInput.Domain = pDomCV
                paramArr.Add(pInput)

                pInput = New GPParameter
                pInput.DataType = New GPDoubleType
                pInput.Value = New GPDouble
                pInput.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInput.DisplayName = "Precision (0..8) - places after the decimal point"
                pInput.Enabled = True
                pInput.Name = "precision"
                pInput.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                Dim pDomN As IGPNumericDomain
                pDomN = New GPNumericDomain
                pDomN.AllowEmpty = False
                ' The accepted precision range is 0 to 8, with both ends inclusive.
                pDomN.LowLimit = 0
                pDomN.LowLimitInclusive = True
                pDomN.SetHighLimit(True, 8)
                pInput.Domain = pDomN
                paramArr.Add(pInput)

                pInput = New GPParameter
                pInput.DataType = New GPBooleanType
                pInput.Value = New GPBoolean
                pInput.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInput.DisplayName = "Use direction for coordinates in Degrees Minutes Seconds"
                pInput.Enabled = True
                pInput.Name = "use_direction"
                pInput.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                paramArr.Add(pInput)

                pInput = New GPParameter
                pInput.DataType = New GPFeatureLayerType
                pInput.Value = New GPFeatureLayer
                ' The user never sets this derived output. Validate fills it with the input schema
                ' plus the coordinate fields.
                pInput.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pInput.DisplayName = "Output Feature Class"
                pInput.Enabled = True
                pInput.Name = "out_feature_class"
                pInput.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                paramArr.Add(pInput)
                Return paramArr
            Catch e As Exception
                ' Any failure while building the list yields Nothing rather than a partial list.
                Return Nothing
            End Try
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------------
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim iParam As Integer
        Dim pValue As IGPValue = Nothing
        Dim pClone As IClone = Nothing
        Dim pNewValue As IGPValue = Nothing
        Dim pMessages As IGPMessages
        Dim pMessage As IGPMessage
        Dim sValue As String
        Dim pDEtable As IDETable
        Dim pField As IFieldEdit
        Dim pFields As IFieldsEdit
        Dim pParam As IGPParameter
        Dim sUnits As String
        Dim iFound As Integer

        ' Created before the Try so the Catch block always has a messages object to add to.
        pMessages = New GPMessages
        Try
            ' If Execute has not yet stored values, the definitions from ParameterInfo serve as
            ' the reference array.
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If
            ' The standard checks run first. The loop below only adds the schema work for the
            ' derived output.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)


            For iParam = 0 To pArray.Count - 1
                Dim pParam1 As IGPParameter
                pParam1 = pArray.Element(iParam)

                Dim pParam2 As IGPParameter
                pParam2 = paramvalues.Element(iParam)
                ' UnpackGPValue receives the parameter itself and returns its concrete value.
                pGPValue = pGPUtilities.UnpackGPValue(pParam2)
                pMessage = pMessages.GetMessage(iParam)
                If iParam = 0 Then
                    ' For parameter 0, a non-empty layer is cloned so that adding fields later
                    ' leaves the original layer's schema unchanged.
                    If Not pGPValue.IsEmpty Then
                        If pGPUtilities.Exists(pGPValue) Then
                            sValue = pGPValue.GetAsText
                            If sValue.Contains("%") Then sValue = ET_Utils.ET_DecodeVars(sValue)
                            pValue = pGPValue
                        End If
                        pClone = pGPValue
                        pNewValue = pClone.Clone

                    End If
                ElseIf iParam = 1 Then
                    ' Runs only after parameter 0 has produced a clone. With an empty input,
                    ' pNewValue stays Nothing and no output schema is built.
                    If Not pNewValue Is Nothing Then
                        pDEtable = pGPUtilities.DecodeDETable(pNewValue)
                        sUnits = pGPValue.GetAsText
                        If Len(sUnits) = 0 Then sUnits = "Dataset Units"
                        pFields = pDEtable.Fields
                        ' An empty units value is treated as dataset units here, as Execute runs it.
                        If sUnits = "Dataset Units" Then
                            ' Dataset Units adds the double fields ET_X and ET_Y. FindField
                            ' returns -1 when a field is absent, so an existing field is never
                            ' added twice.
                            iFound = pFields.FindField("ET_X")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_X"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(pField)
                            End If

                            iFound = pFields.FindField("ET_Y")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_Y"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(pField)
                            End If
                        ElseIf sUnits = "Decimal Degrees" Then
                            ' Decimal Degrees adds ET_Lon and ET_Lat as doubles. For example, if
                            ' the input already has ET_Lat, only ET_Lon is added.
                            iFound = pFields.FindField("ET_Lon")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_Lon"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(pField)
                            End If

                            iFound = pFields.FindField("ET_Lat")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_Lat"
                                pField.Type = esriFieldType.esriFieldTypeDouble
                                pFields.AddField(pField)
                            End If
                        ElseIf sUnits = "Degrees Minutes Seconds" Then
                            ' Degrees Minutes Seconds uses the same field names but as string
                            ' fields, so the value is stored as text. If an input already has a
                            ' double ET_Lon, it is kept as is.
                            iFound = pFields.FindField("ET_Lon")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_Lon"
                                pField.Type = esriFieldType.esriFieldTypeString
                                pFields.AddField(pField)
                            End If

                            iFound = pFields.FindField("ET_Lat")
                            If iFound = -1 Then
                                pField = New ESRI.ArcGIS.Geodatabase.Field()
                                pField.Name = "ET_Lat"
                                pField.Type = esriFieldType.esriFieldTypeString
                                pFields.AddField(pField)
                            End If
                        End If
                        ' Index 4 is the derived output. The edited field list is written back to
                        ' the cloned table, and that clone is packed into the output parameter.
                        pParam = paramvalues.Element(4)
                        pDEtable.Fields = pFields
                        pGPUtilities.PackGPValue(pNewValue, pParam)
                    End If

                ElseIf iParam = 2 Then

                ElseIf iParam = 3 Then

                ElseIf iParam = 4 Then
                    '--- derived parameter

                End If
            Next iParam
            Return pMessages
        Catch
            ' An exception becomes an error appended to whatever InternalValidate had already
            ' produced.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pMessages
        End Try
    End Function
#End Region

#Region "IGPToolBackground interface Members"
    Public Property CanRunInBackground() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            ' The answer comes from ET_AllowBackground each time it is read, and the setter
            ' ignores any value assigned to it.
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
#End Region

End Class
