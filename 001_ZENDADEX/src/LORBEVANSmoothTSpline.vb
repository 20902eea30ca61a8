' Exposes a polyline smoothing operation as a geoprocessing tool with six positional parameters:
' an input polyline layer, an output feature class, smoothness, tension, and optional densify and
' generalize tolerances. ParameterInfo defines the parameters. Validate checks their values and
' builds the output schema from the input fields before the tool runs. Execute reads the values
' back by index and passes them as one space-separated command string to
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The three fields are shared by these members, and
' parameter position is the contract between all three.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

Public Class LORBEVANSmoothTSpline
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPToolBackground

    ''' <summary>
    ''' Holds the unpacked value currently being examined. Validate and Execute reassign it for
    ''' every parameter, so it carries no meaning from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter definitions used by Validate. They are filled from ParameterInfo on the first
    ''' validation, and Execute replaces them with the values of the run, so later validations index
    ''' into whatever was stored last.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' One utilities instance is reused for unpacking, packing, existence checks, decoding and
    ''' deletion. Each use casts it to IGPUtilities.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilities

    ''' <summary>
    ''' ETCommon.ET_AllowBackground decides background execution each time the property is read. The
    ''' setter discards its value, so assigning the property has no effect.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements Geoprocessing.IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Smooth T-Spline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(6), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1115
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is resolved relative to the directory of the running application, so
            ' the .chm must sit in that folder for help to open.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSmoothTSpline.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSmoothTSpline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_dialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog is supplied, so the framework's default parameter dialog is used.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_isLicensed() As Boolean Implements Geoprocessing.IGPFunction.IsLicensed
        ' Licensing always reports true, so the tool is never disabled for licence reasons.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A fresh array is built on every read. Validate and Execute address parameters by
            ' positions 0 to 5 in the order added here, so inserting or reordering a parameter
            ' means changing both. Any exception returns Nothing instead of a partial list.
            Try
                Dim parameterArray As IArray = New ArrayClass ' parameter outcome
                Dim parameter As IGPParameterEdit = New GPParameterClass

                Dim fcDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass ' domain
                Dim geometryType As esriGeometryType
                geometryType = esriGeometryType.esriGeometryPolyline
                ' Only polyline feature classes satisfy this domain, so other geometry types are
                ' rejected during internal validation.
                fcDomain.AddType(geometryType)

                ' parameter 1
                parameter.DataType = New GPFeatureLayerType
                parameter.Domain = CType(fcDomain, IGPDomain)
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                ' parameter 2
                parameter = New GPParameterClass
                ' The output is described by a DEFeatureClass value. Validate later fills in its
                ' shape type and field list.
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Name = "out_feature_class"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter)

                ' parameter 3
                parameter = New GPParameterClass
                parameter.DataType = New GPLongType
                parameter.Value = New GPLong
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Smoothness ( 2..20 )"
                parameter.Enabled = True
                parameter.Name = "smoothness"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pDomain1 As IGPNumericDomain
                ' The domain makes the framework reject empty values and values outside 2 to 20
                ' inclusive. That is why Validate does no range check of its own for smoothness.
                pDomain1 = New GPNumericDomainClass  ' 2 to 20
                pDomain1.AllowEmpty = False
                pDomain1.LowLimit = 2
                pDomain1.LowLimitInclusive = True
                Call pDomain1.SetHighLimit(True, 20)
                parameter.Domain = CType(pDomain1, IGPDomain)
                parameterArray.Add(parameter)

                ' parameter 4
                parameter = New GPParameterClass
                parameter.DataType = New GPLongType
                parameter.Value = New GPLong
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Tension ( 1..100 )"
                parameter.Enabled = True
                parameter.Name = "Tension"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                Dim pDomain2 As IGPNumericDomain
                ' The tension domain works the same way, limiting values to 1 to 100. Both ranges
                ' fit in the Short that Execute converts them to.
                pDomain2 = New GPNumericDomainClass  ' 1 to 100
                pDomain2.AllowEmpty = False
                pDomain2.LowLimit = 1
                pDomain2.LowLimitInclusive = True
                Call pDomain2.SetHighLimit(True, 100)
                parameter.Domain = CType(pDomain2, IGPDomain)
                parameterArray.Add(parameter)

                ' parameter 5
                parameter = New GPParameterClass
                ' The densify tolerance has no domain. Execute treats an empty value as 0, and
                ' Validate refuses negative values.
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                parameter.Enabled = True
                parameter.Name = "densify_tolerance"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)

                ' parameter 6
                parameter = New GPParameterClass
                parameter.DataType = New GPDoubleType
                parameter.Value = New GPDouble
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                parameter.Enabled = True
                parameter.Name = "generalize_tolerance"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter)

                IGPFunction_ParameterInfo = parameterArray
            Catch
                IGPFunction_ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                        ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements Geoprocessing.IGPFunction.Validate
        Dim messages As IGPMessages = New GPMessages
        Try
            ' No need to set Schema locks

            If pArray Is Nothing Then pArray = Me.IGPFunction_ParameterInfo
            ' InternalValidate applies the domains and required flags and returns a message list
            ' indexed like the parameters. The loop below reads message i and replaces it with an
            ' error where its own checks fail.
            messages = CType(pGPUtilities, IGPUtilities).InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            ' Add validation checks here only for outputs.
            ' ...checks for any derived outputs ( UpdateParameters )
            ' ...set error messages on parameters ( SetIGPMessage )
            Dim i As Integer
            Dim parameter As IGPParameter
            Dim argument As IGPParameter
            Dim message As IGPMessage

            Dim areaUnit As String

            For i = 0 To pArray.Count - 1 Step 1
                parameter = CType(pArray.Element(i), IGPParameter)
                argument = CType(paramvalues.Element(i), IGPParameter)
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(argument)
                message = messages.GetMessage(i)

                ' output / input check
                If Not pGPValue.IsEmpty() Then
                    If i = 0 Then
                        If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then
                            areaUnit = pGPValue.GetAsText
                            If areaUnit.Contains("%") Then areaUnit = ET_Utils.ET_DecodeVars(areaUnit)
                        End If
                    ElseIf i = 1 Then
                        ' Check the output workspace
                        Dim pWorkspace As String
                        pWorkspace = pGPValue.GetAsText
                        ' Path text containing % is passed through ET_Utils.ET_DecodeVars before
                        ' the workspace type is looked up.
                        If pWorkspace.Contains("%") Then pWorkspace = ET_Utils.ET_DecodeVars(pWorkspace)

                        Dim theWS As String
                        ' The returned string selects the field conversion below. "Shapefile",
                        ' "PGDB" and "FGDB" are handled, and any other non-empty result is
                        ' reported as unsupported. An empty result skips the schema work for the
                        ' output altogether.
                        theWS = UsedInGP.ET_DatasourceTypeDetail(pWorkspace)

                        If Not theWS = String.Empty Then

                            Dim inArgument As IGPParameter
                            inArgument = CType(paramvalues.Element(0), IGPParameter)
                            Dim inValue As IGPValue
                            inValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(inArgument)
                            Dim pInDETable As IDETable
                            pInDETable = CType(pGPUtilities, IGPUtilities).DecodeDETable(inValue)
                            ' The output schema is derived from parameter 0. If that input cannot
                            ' be decoded as a table, the loop is left through BailOutOfLoop, and
                            ' parameters 2 to 5 are not checked in this pass.
                            If pInDETable Is Nothing Then GoTo BailOutOfLoop

                            ' Concatenate the fields
                            Dim pInFie As IFieldsEdit
                            Dim pInDEFC As IDEFeatureClass
                            pInDEFC = CType(pInDETable, IDEFeatureClass)

                            ' The fields are cloned so that converting types and adding ET_ID
                            ' leave the input dataset's own field collection unchanged.
                            pInFie = CType(CType(pInDETable.Fields, IClone).Clone, IFieldsEdit)

                            Dim pFieldsToAppend As IFields = Nothing

                            If theWS = "Shapefile" Then
                                pFieldsToAppend = UsedInGP.ET_ConvertToDbfFields2(CType(pInFie, IFields), Nothing)
                            ElseIf theWS = "PGDB" Or theWS = "FGDB" Then
                                Dim bExistsOutFC As Boolean = True
                                ' ET_DoesPGDBFeatureClassExist reports through the ByRef flag.
                                ' When the call returns True and leaves the flag False, the output
                                ' name is rejected and the remaining parameters are skipped.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pWorkspace, bExistsOutFC) Then
                                    If bExistsOutFC = False Then
                                        messages.ReplaceError(i, 2, (parameter.DisplayName + " " + "Cannot use the name specified. Please set a different name for the output."))
                                        GoTo BailOutOfLoop
                                    End If
                                End If
                                pFieldsToAppend = UsedInGP.ET_ConvertToPGDBFields2(CType(pInFie, IFields))
                            Else
                                messages.ReplaceError(i, 2, (parameter.DisplayName + " " + "Unsupported output workspace"))
                                GoTo BailOutOfLoop
                            End If

                            ' A conversion that yields Nothing leaves the cloned input fields in
                            ' place as the output schema.
                            If Not pFieldsToAppend Is Nothing Then
                                pInFie = CType(pFieldsToAppend, IFieldsEdit)
                            End If

                            ' Check for ET_ID as a field - Add it if it is missing
                            Dim iField As Long
                            iField = pInFie.FindField("ET_ID")
                            ' ET_ID is added as an integer field at the end only when FindField
                            ' returns -1. An existing ET_ID field is kept whatever its type.
                            If iField = -1 Then
                                ' Not found, so add it to the end of the outFC
                                Dim pETIDFieldEdit As IFieldEdit
                                pETIDFieldEdit = New Field
                                pETIDFieldEdit.Name = "ET_ID"
                                pETIDFieldEdit.Type = esriFieldType.esriFieldTypeInteger
                                pInFie.AddField(CType(pETIDFieldEdit, IField))
                            End If

                            Dim pTempGPVal As IGPValue
                            ' The output value is cloned before editing. The edited clone, not the
                            ' original, is packed back into the argument.
                            pTempGPVal = CType(CType(pGPValue, IClone).Clone, IGPValue)

                            Dim pGPDEFC As IDEFeatureClass
                            pGPDEFC = CType(pTempGPVal, IDEFeatureClass)

                            ' The output shape type is set to polyline, matching the geometry type
                            ' the input domain allows.
                            pGPDEFC.ShapeType = esriGeometryType.esriGeometryPolyline

                            pInDETable = CType(pGPDEFC, IDETable)
                            pInDETable.Fields = CType(pInFie, IFields)

                            pTempGPVal = CType(pInDETable, IGPValue)

                            ' Packing the edited description into the argument lets the framework
                            ' and later model steps see the output's shape type and fields before
                            ' Execute runs.
                            Call CType(pGPUtilities, IGPUtilities).PackGPValue(pTempGPVal, argument)
                        End If

                    Else
                        If i = 2 Then
                            ' Smoothness
                        ElseIf i = 3 Then
                            ' Tension
                        ElseIf i = 4 Then
                            ' The densify tolerance passes when it is zero, which means no
                            ' densification, and is replaced with an error when negative. Text
                            ' that CDbl cannot convert throws, and the Catch below adds a general
                            ' error instead.
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                messages.ReplaceError(i, 2, (parameter.DisplayName + ":  " + "Negative values are not allowed!"))
                            End If
                        ElseIf i = 5 Then
                            ' The generalize tolerance follows the same rule: zero means no
                            ' generalization, and negative values become an error.
                            If CDbl(pGPValue.GetAsText) < 0 Then
                                messages.ReplaceError(i, 2, (parameter.DisplayName + ":  " + "Negative values are not allowed!"))
                            End If
                        End If
                    End If
                End If

            Next

' All early exits above land here, and the messages collected so far are returned as they stand.
BailOutOfLoop:


            Return messages
        Catch
            ' Unexpected error
            messages.AddError(2, "EH " + Err.Description & " " + "Validate")
            Return messages
        End Try
    End Function

    ''' <summary>
    ''' Parameters are read strictly by index in the order ParameterInfo defines. Every value is
    ''' unpacked first when it arrives as a variable, such as a model or script reference.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements Geoprocessing.IGPFunction.Execute

        Dim Smoothness As Short
        Dim pInFC As IFeatureClass = Nothing
        Dim bNoWarnings As Boolean
        Dim parameter As IGPParameter
        Dim Tension As Short

        Try
            pArray = paramvalues
            parameter = CType(pArray.Element(0), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If

            ' DecodeFeatureLayer fills pInFC by reference. Its dataset path is used later to build
            ' the command string.
            CType(pGPUtilities, IGPUtilities).DecodeFeatureLayer(pGPValue, pInFC, Nothing)

            parameter = CType(pArray.Element(1), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If

            Dim outFCName As String
            outFCName = pGPValue.GetAsText()
            Dim envMgr2 As IGeoProcessorSettings = CType(envMgr, IGeoProcessorSettings)
            ' Handling of an existing output depends on the overwrite setting. With overwrite on,
            ' a warning is logged and the dataset is deleted before the run. With it off, an error
            ' is added and Execute returns without running anything.
            If CType(pGPUtilities, IGPUtilities).Exists(pGPValue) Then

                ' Overwrite?
                If envMgr2.OverwriteOutput Then
                    message.AddWarning(outFCName + " " + "exists. It will be overwritten")
                    CType(pGPUtilities, IGPUtilities).Delete(pGPValue)
                Else
                    message.AddError(2, outFCName + " " + "exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            parameter = CType(pArray.Element(2), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            ' CShort is enough here because the domains already restrict smoothness to 2..20 and
            ' tension to 1..100.
            Smoothness = CShort(pGPValue.GetAsText())

            parameter = CType(pArray.Element(3), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If
            Tension = CShort(pGPValue.GetAsText())

            Dim dtol As Double
            parameter = CType(pArray.Element(4), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If

            ' An empty tolerance becomes 0, the value the parameter text defines as skipping
            ' densification. The generalize tolerance below is treated the same way.
            If pGPValue.IsEmpty() Then dtol = 0 Else dtol = CDbl(pGPValue.GetAsText())

            Dim ptol As Double
            parameter = CType(pArray.Element(5), IGPParameter)
            pGPValue = parameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = CType(pGPUtilities, IGPUtilities).UnpackGPValue(pGPValue)
            End If

            If pGPValue.IsEmpty() Then ptol = 0 Else ptol = CDbl(pGPValue.GetAsText())

            ' This text is not a feature class name. It is appended to the error message when the
            ' run reports failure.
            Dim outFeaClassName As String = "Check log file for details."
            Dim toolname As String = "SmoothTSpline"
            ' Both paths are wrapped in double quotes so that a path containing spaces stays a
            ' single token in the space-separated command.
            Dim inFeaClassName As String = """" + UsedInGP.ET_GetDatasetPath(pInFC) + """"
            Dim outFeaClassName2 As String = """" + outFCName + """"

            Dim osstr As String
            ' Arguments follow the parameter order. For example, smoothness 5, tension 50, a
            ' missing densify tolerance, a generalize tolerance of 2.5, input path roads and
            ' output path out give: SmoothTSpline "roads" "out" 5 50 0 2.5.
            osstr = toolname + " " + inFeaClassName + " " + outFeaClassName2 + " " + CStr(Smoothness) + " " + CStr(Tension) + " " + CStr(dtol) + " " + CStr(ptol)

            bNoWarnings = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(osstr)
            ' A False return is reported as an error that points the user to the log file. A True
            ' return adds no message.
            If Not bNoWarnings Then
                message.AddError(2, "Error occured in " + toolname + ". " + outFeaClassName)
            End If
        Catch
            ' Any exception in Execute, including a failed conversion, becomes a single error
            ' message instead of propagating to the framework.
            message.AddError(2, "Smooth T-Spline error: " & Err.Description)
        End Try
    End Sub

End Class
