' Declares a six-parameter geoprocessing tool, checks the user's values while the dialog is
' edited, then turns them into one positional command string for an external runner. ParameterInfo
' fixes the parameter order, and both Validate and Execute read values by that same index (0 input
' layer, 1 output file, 2 delimiter, 3 attributes, 4 envelopes, 5 precision). Validate caches the
' definitions in pArray. Execute overwrites that field with the incoming values. The shared fields
' are scratch state reused across calls, so adding or reordering a parameter means changing all
' three members together.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Geoprocessing tool that exports a feature layer to an ungenerate text file. It writes nothing
''' itself: it deletes an existing output, builds a command line and hands it to
''' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction.
''' </summary>
Public Class LORBEVANUngenerate
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value most recently unpacked in Validate or Execute; it carries
    ''' nothing meaningful from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only when it is Nothing, and Execute assigns the
    ''' incoming parameter values to it.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One GPUtilities instance is shared by every call and cast to IGPUtilities at each use.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass

    ''' <summary>
    ''' The getter defers to ETCommon.ET_AllowBackground, and the empty setter ignores any value
    ''' assigned, so callers cannot switch background execution on or off here.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Ungenerate"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_FullName As IName Implements IGPFunction.FullName
        Get
            Return LORBEVANUtils.CreateFunctionNames(83)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.HelpContext
        Get
            Return 1149
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the application's own directory, so the .chm must sit
            ' beside the running assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property IGPFunction_MetadataFile As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANUngenerate.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.Name
        Get
            Return "LORBEVANUngenerate" 'static function name
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the standard geoprocessing dialog in charge of showing the
    ''' parameters.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID As UID Implements IGPFunction.DialogCLSID
        Get
            'just return nothing 
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' No parameter gets a custom renderer.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as runnable.
        Return True 'tool can be executed
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Each call builds a fresh array, and any exception while building it yields Nothing
            ' instead of a partial list.
            Try
                Dim [paramArray] As IArray = New ArrayClass
                Dim parameter As IGPParameterEdit


                'input dataset done
                parameter = New GPParameter
                With parameter
                    .DataType = New GPFeatureLayerType
                    .Value = New GPFeatureLayer
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Dataset"
                    .Name = "input_dataset"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    [paramArray].Add(parameter)
                End With
                'output text file done
                parameter = New GPParameter
                With parameter
                    .DataType = New DEFileType
                    .Value = New DEFile
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Text File"
                    .Enabled = True
                    .Name = "out_file"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    [paramArray].Add(parameter)
                End With
                'Delimiter parameter done
                parameter = New GPParameter
                With parameter
                    .DataType = New GPStringType
                    .Value = New GPString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Delimiter"
                    .Enabled = True
                    .Name = "Delimiter"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    'defining the parameter as a choice parameter
                    Dim domain As IGPCodedValueDomain = New GPCodedValueDomain
                    ' The codes are matched case-insensitively in Execute and mapped to a comma, a
                    ' space or a tab character; any other text stops the run there.
                    domain.AddStringCode("Comma", "Comma")
                    domain.AddStringCode("Space", "Space")
                    domain.AddStringCode("Tab", "Tab")
                    .Domain = domain
                    [paramArray].Add(parameter)
                End With
                ' Export attributes
                parameter = New GPParameter
                With parameter
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Export attributes"
                    .Enabled = True
                    .Name = "export_attributes"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    [paramArray].Add(parameter)
                End With
                ' Export only feature envelopes
                parameter = New GPParameter
                With parameter
                    .DataType = New GPBooleanType
                    .Value = New GPBoolean
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Export only feature envelopes."
                    .Enabled = True
                    .Name = "export_only_envelope"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    [paramArray].Add(parameter)
                End With
                ' Coordinate precision
                Dim numericalDomain As IGPNumericDomain = New GPNumericDomain
                parameter = New GPParameter
                With parameter
                    .DataType = New GPLongType
                    .Value = New GPLong
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Coordinate precision (0..15) - places after the decimal point"
                    .Enabled = True
                    .Name = "coordinate_precision"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    'defining the parameter as a numerical parameter
                    numericalDomain = New GPNumericDomain
                    With numericalDomain
                        ' An empty precision is allowed here, and Execute then substitutes 6; a
                        ' filled value must lie between 0 and 15, both ends included.
                        .AllowEmpty = True
                        .LowLimit = 0
                        .LowLimitInclusive = True
                        .SetHighLimit(True, 15)
                    End With
                    .Domain = numericalDomain
                    [paramArray].Add(parameter)
                End With

                'return the parameter array
                Return [paramArray]
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    'used ONLY for validation
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim errorMessages As IGPMessages = New GPMessages
        Dim parameter As IGPParameter
        Dim pGPParam As IGPParameter
        Dim pLyrFile As IFeatureClass = Nothing
        Dim repName As String = String.Empty
        Dim name As String
        Try
            ' Make sure the parameter array is only created once
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            ' Call the base validate
            errorMessages = DirectCast(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' The loop runs over the definitions' count and reads paramvalues with the same index,
            ' so both arrays must list parameters in the same order.
            For i As Integer = 0 To pArray.Count - 1 Step 1
                pGPParam = DirectCast(pArray.Element(i), IGPParameter)
                parameter = DirectCast(paramvalues.Element(i), IGPParameter)
                pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(parameter)
                Dim pGPMessage As IGPMessage = errorMessages.GetMessage(i)
                ' Check your parameters for errors here
                If Not pGPValue.IsEmpty Then
                    If (i = 0) Then ' Check if a layer is passed

                        ' Only an input that exists is decoded; a missing one keeps whatever
                        ' message InternalValidate produced.
                        If DirectCast(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            name = pGPValue.GetAsText
                            If name.Contains("%") Then name = ET_Utils.ET_DecodeVars(name)
                            DirectCast(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pLyrFile, Nothing)
                        End If
                    ElseIf (i = 1) Then ' check if the output file exists
                        ' ReplaceWarning turns this slot's message into a warning, so an existing
                        ' output file does not block the run; Execute deletes it before calling
                        ' the runner.
                        If DirectCast(pGPUtilities, IGPUtilities).Exists(pGPValue) Then errorMessages.ReplaceWarning(i, pGPParam.DisplayName + " exists. It will be overwritten")
                    ElseIf (i = 2) Then ' Check a delimiter

                    ElseIf (i = 3) Then ' Check export attributes

                    End If
                End If
            Next
            Return errorMessages
        Catch ex As Exception
            ' Any exception during validation is reported as an error whose text comes from
            ' Err.Description, which reflects the caught exception.
            errorMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return errorMessages
        End Try
    End Function

    'called when user presses OK button
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim param As IGPParameter
        Dim outputFile As String
        Dim strOGTXT As String
        Dim exportAttributes As IGPBoolean
        Dim exportAttributesValue As Boolean
        Dim exportOnlyEnvelopeValue As Boolean
        Dim retVal As Boolean
        Dim cmd As String
        Dim inputFC As String
        Dim outTable As String
        Dim inputLayer As IFeatureClass = Nothing
        Dim strMsg As String
        Dim coordinatePss As Integer

        Try
            pArray = paramvalues
            param = pArray.Element(0)
            pGPValue = param.Value
            ' A value bound to a model variable is unpacked to the value it holds before use; the
            ' same step repeats for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            ' Resolves the layer to its feature class in inputLayer, whose dataset path is later
            ' quoted into the command.
            DirectCast(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, inputLayer, Nothing)
            param = pArray.Element(1)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            outputFile = pGPValue.GetAsText
            If DirectCast(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                message.AddWarning(outputFile & " exists. It will be overwritten")
                ' Dir returns an empty string when it lists no matching file under vbNormal, and
                ' in that case Kill is not called. With vbNormal, Dir does not list hidden or
                ' system files, so such a file is left in place even though the warning above was
                ' already added.
                If Len(Dir(outputFile, vbNormal)) > 0 Then Kill(outputFile)
            End If
            param = pArray.Element(2)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            strOGTXT = pGPValue.GetAsText
            ' UCase makes the match case-insensitive, so "tab" or "TAB" both become vbTab. An
            ' empty or unknown value adds an error and returns before anything is run.
            If UCase(strOGTXT) = "COMMA" Then
                strOGTXT = ","
            ElseIf UCase(strOGTXT) = "SPACE" Then
                strOGTXT = " "
            ElseIf UCase(strOGTXT) = "TAB" Then
                strOGTXT = vbTab
            Else
                message.AddError(2, "Unsupported delimiter!")
                Return
            End If
            param = pArray.Element(3)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            ' The unpacked value is treated as an IGPBoolean. If the cast fails, the exception
            ' goes to the handler at the end instead of producing a default.
            exportAttributes = pGPValue
            exportAttributesValue = exportAttributes.Value
            param = pArray.Element(4)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            Dim exportOnlyEnvelope As IGPBoolean = pGPValue
            exportOnlyEnvelopeValue = exportOnlyEnvelope.Value
            param = pArray.Element(5)
            pGPValue = param.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = DirectCast(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            ' A blank precision gives 6. Otherwise CInt converts the text, so "3" gives 3, and
            ' text that is not a number throws into the handler below.
            If Len(pGPValue.GetAsText) = 0 Then
                coordinatePss = 6
            Else
                coordinatePss = CInt(pGPValue.GetAsText)
            End If
            strMsg = "Check log file for details."
            cmd = "Ungenerate"
            ' Wrapping the path in Chr(34) quotes keeps a path with spaces together as one
            ' argument for the runner.
            inputFC = Chr(34) & UsedInGP.ET_GetDatasetPath(inputLayer) & Chr(34)
            outTable = Chr(34) & outputFile & Chr(34)
            ' The runner parses arguments by position: command, quoted input path, quoted output
            ' path, delimiter, attributes flag, envelope flag, precision. Reordering breaks it.
            ' The delimiter is the literal character in quotes, so Comma with attributes, no envelopes and
            ' precision 6 gives: Ungenerate "C:\d\in.shp" "C:\d\out.txt" "," True False 6. The quotes
            ' keep a Space or Tab delimiter as its own argument.
            Dim command As String = cmd & " " & inputFC & " " & outTable & " " & Chr(34) & strOGTXT & Chr(34) & " " & CStr(exportAttributesValue) & " " & CStr(exportOnlyEnvelopeValue) & " " & CStr(coordinatePss)
            ' The runner receives the whole command string and reports success only as a Boolean,
            ' so no detail about a failure comes back here.
            retVal = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(command)
            If Not retVal Then
                ' A False result produces only a generic error that points the user to the log
                ' file.
                message.AddError(2, "Error occured in " & cmd & strMsg)
            End If
        Catch ex As Exception
            ' Any exception raised while reading the parameters, deleting the old file or running
            ' the command is turned into a single error whose text comes from Err.Description.
            message.AddError(2, "Ungenerate error: " & Err.Description)
        End Try
    End Sub

End Class
