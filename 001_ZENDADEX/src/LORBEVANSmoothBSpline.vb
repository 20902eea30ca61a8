' Exposes B-spline smoothing of polylines as an ArcGIS geoprocessing tool that can be configured,
' validated and run. ParameterInfo defines six parameters in a fixed order: input polyline layer,
' output feature class, smoothness, freedom, and optional densify and generalize tolerances.
' Validate and Execute read those parameters by that index. Validate adds tool-specific checks and
' builds the output schema. Execute unpacks the values, applies the overwrite setting, and hands a
' quoted, space-separated command string to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction. The pArray
' field is shared: Validate fills it with the parameter definitions only while it is Nothing, and
' Execute overwrites it with the runtime values.
Imports System.Resources
Imports System.Reflection
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices


''' <summary>
''' The fixed Guid and ComVisible attributes let ArcGIS create this tool through COM by class ID, so
''' the Guid must stay stable once the tool is registered.
''' </summary>
<Guid("2bb570d4-656e-49ab-a5c3-81917e813c2c"), ComVisible(True)> _
Public Class LORBEVANSmoothBSpline
    Implements IGPFunction, IGPToolBackground


#Region "Class variables"
    ''' <summary>
    ''' Scratch holder for whichever parameter value Validate or Execute is inspecting at the
    ''' moment; it carries no meaning between calls.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions cached by the first Validate call, and later the runtime
    ''' values that Execute assigns to it.
    ''' </summary>
    Private pArray As IArray
    ''' <summary>
    ''' Created once per instance in the constructor and reused for unpacking, packing, existence
    ''' checks and deletion of GP values.
    ''' </summary>
    Private pGPUtilities As GPUtilities
#End Region

    Sub New()
        pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    End Sub

#Region "IGPFunction Implementations"


    ''' <summary>
    ''' The getter defers to ETCommon.ET_AllowBackground and the setter discards its value, so
    ''' background support cannot be switched through this property.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Smooth B-Spline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(5), ESRI.ArcGIS.esriSystem.IName)

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1115
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory reported by My.Application.Info, so the
            ' chm must be installed there for help to open.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANSmoothBSpline.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANSmoothBSpline"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog is used, and ArcGIS builds its standard
            ' dialog from ParameterInfo.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True 'return false if your function has a dependency on a particular extension
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' A new array is built on every call. Validate and Execute address elements 0 to 5 by
            ' position, so reordering or inserting parameters here requires matching changes in
            ' both methods.
            Try
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                'Set up in params
                Dim pFeatC As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain
                Dim parameter1 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

                pFeatC = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                ' Only polyline feature classes are accepted as input, which matches the polyline
                ' shape type that Validate stamps on the output.
                pFeatC.AddType(esriGeometryType.esriGeometryPolyline)
                parameter1.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                parameter1.Domain = CType(pFeatC, ESRI.ArcGIS.Geodatabase.IGPDomain)
                parameter1.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter1.DisplayName = "Input Dataset"
                parameter1.Name = "input_dataset"
                parameter1.Enabled = True
                parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter1)

                'Set up output params
                Dim parameter3 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' The output starts as an empty DEFeatureClass, and Validate later fills in its
                ' fields and shape type from the input.
                parameter3.DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                parameter3.Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                parameter3.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter3.DisplayName = "Output Feature Class"
                parameter3.Name = "out_feature_class"
                parameter3.Enabled = True
                parameter3.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(parameter3)

                Dim parameter4 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                parameter4.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                parameter4.Value = New ESRI.ArcGIS.Geoprocessing.GPLong
                parameter4.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter4.DisplayName = "Smoothness ( 2..20 )"
                parameter4.Enabled = True
                parameter4.Name = "smoothness"
                parameter4.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The inclusive 2 to 20 domain lets the framework reject smoothness values outside
                ' that range, which is why Validate adds no check for index 2.
                Dim pNumRange As IGPNumericDomain = New GPNumericDomain
                pNumRange.AllowEmpty = False
                pNumRange.LowLimit = 2.0
                pNumRange.LowLimitInclusive = True
                pNumRange.SetHighLimit(True, 20.0)
                parameter4.Domain = CType(pNumRange, IGPDomain)
                parameterArray.Add(parameter4)

                Dim parameter5 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                parameter5.DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                parameter5.Value = New ESRI.ArcGIS.Geoprocessing.GPLong
                parameter5.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter5.DisplayName = "Freedom ( 3..10 )"
                parameter5.Enabled = True
                parameter5.Name = "freedom"
                parameter5.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The same inclusive-domain approach limits freedom to 3 to 10, so index 3 also
                ' has no extra check in Validate.
                Dim pNumRange1 As IGPNumericDomain = New GPNumericDomain
                pNumRange1.AllowEmpty = False
                pNumRange1.LowLimit = 3.0
                pNumRange1.LowLimitInclusive = True
                pNumRange1.SetHighLimit(True, 10.0)
                parameter5.Domain = CType(pNumRange1, IGPDomain)
                parameterArray.Add(parameter5)

                ' This optional tolerance has no numeric domain, so Validate rejects negative
                ' values at index 4 instead.
                Dim parameter6 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                parameter6.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                parameter6.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                parameter6.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter6.DisplayName = "Densify before smoothing. No densification will be performed if 0 or missing."
                parameter6.Enabled = True
                parameter6.Name = "densify_tolerance"
                parameter6.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter6)

                ' This tolerance is likewise domain-free, and Validate rejects negative values at
                ' index 5.
                Dim parameter7 As IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
                parameter7.DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                parameter7.Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                parameter7.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter7.DisplayName = "Generalize after smoothing. No generalization will be performed if 0 or missing."
                parameter7.Enabled = True
                parameter7.Name = "generalize_tolerance"
                parameter7.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterArray.Add(parameter7)

                Return parameterArray

            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' InternalValidate runs first and yields one message per parameter. The loop then overrides
    ''' the message at the same index with ReplaceError when a tool-specific rule fails.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Dim i As Integer
        Try
            ' The definitions are built lazily and cached, so later Validate calls on the same
            ' instance reuse whatever pArray already holds.
            If pArray Is Nothing Then pArray = IGPFunction_ParameterInfo
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            For i = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(i)
                Dim paramvar As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(paramvar)
                Dim pMessage As IGPMessage = pGPMessages.GetMessage(i)

                ' Empty values skip all checks, so the optional tolerances left blank are never
                ' tested for negativity.
                If pGPValue.IsEmpty = False Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim sInPath As String = pGPValue.GetAsText
                            If sInPath.Contains("%") Then
                                sInPath = ET_Utils.ET_DecodeVars(sInPath)
                            End If

                        End If
                    ElseIf i = 1 Then
                        ' Environment-style variables marked with % are expanded before the
                        ' workspace type is determined from the path.
                        Dim sOutPath As String = pGPValue.GetAsText
                        If sOutPath.Contains("%") Then
                            sOutPath = ET_Utils.ET_DecodeVars(sOutPath)
                        End If

                        Dim DataSourceType As String
                        ' An empty result skips schema building entirely. "Shapefile", "PGDB" and
                        ' "FGDB" are handled, and any other non-empty type is reported as an
                        ' unsupported workspace.
                        DataSourceType = UsedInGP.ET_DatasourceTypeDetail(sOutPath)


                        If DataSourceType <> String.Empty Then
                            ' The schema is derived from parameter 0, the input layer, despite the
                            ' variable name.
                            Dim pOutParam As IGPParameter = paramvalues.Element(0)
                            Dim pGPVal As IGPValue = pGPUtilities.UnpackGPValue(pOutParam)
                            Dim pDETable As IDETable = pGPUtilities.DecodeDETable(pGPVal)
                            ' Exit For leaves the whole loop, so when the input cannot be decoded,
                            ' later parameters get no tool-specific checks in this pass.
                            If pDETable Is Nothing Then Exit For

                            Dim deFeatureClass As IDEFeatureClass = CType(pDETable, IDEFeatureClass)
                            Dim innputFLds As IFieldsEdit = pDETable.Fields
                            Dim clone As IClone = innputFLds
                            ' The input's fields are cloned so that adding ET_ID or converting
                            ' types does not alter the input's own description.
                            Dim outputFields As IFieldsEdit = clone.Clone


                            Dim oFields As IFields = Nothing

                            If DataSourceType = "Shapefile" Then
                                oFields = UsedInGP.ET_ConvertToDbfFields2(CType(outputFields, IFields), Nothing)
                            ElseIf DataSourceType = "PGDB" Or DataSourceType = "FGDB" Then

                                Dim FC_Exists As Boolean = True
                                ' An error is raised only when this call returns True and also
                                ' sets FC_Exists to False. If the call returns False, conversion
                                ' proceeds without a name error.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(sOutPath, FC_Exists) Then
                                    If FC_Exists = False Then
                                        pGPMessages.ReplaceError(i, 2, String.Concat(pGPParam.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                                        Exit For
                                    End If
                                End If
                                oFields = UsedInGP.ET_ConvertToPGDBFields2(CType(outputFields, IFields))
                            Else
                                'error output workspace
                                pGPMessages.ReplaceError(i, 2, String.Concat(pGPParam.DisplayName, " Unsupported output workspace"))
                                Exit For
                            End If

                            ' If conversion returns Nothing, the unconverted clone of the input
                            ' fields is kept.
                            If Not oFields Is Nothing Then
                                outputFields = oFields
                            End If

                            ' FindField returns -1 when the field is absent, so ET_ID is added
                            ' only once, even on repeated validation or when the input already has
                            ' it.
                            Dim pos As Long = outputFields.FindField("ET_ID")
                            If pos = -1 Then
                                Dim pFldEd As IFieldEdit = New Field
                                pFldEd.Name = "ET_ID"
                                pFldEd.Type = esriFieldType.esriFieldTypeInteger
                                outputFields.AddField(pFldEd)
                            End If

                            ' The output value is cloned and edited rather than edited in place.
                            ' It is then stamped with polyline shape type and the derived fields,
                            ' and packed back into the output parameter so the dialog and model
                            ' see the expected schema.
                            Dim clone2 As IClone = pGPValue
                            Dim gpVal As IGPValue = clone2.Clone

                            'to set shape type we need to cast to IDEFeatureClass
                            deFeatureClass = gpVal
                            deFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline
                            pDETable = deFeatureClass

                            pDETable.Fields = outputFields
                            gpVal = pDETable
                            pGPUtilities.PackGPValue(gpVal, paramvar)

                        End If
                    ElseIf i = 2 Then
                    ElseIf i = 3 Then
                    ElseIf i = 4 Then
                        ' CDbl throws on non-numeric text, which jumps to the Catch below. That
                        ' Catch adds an "EH" error and returns the messages gathered up to that
                        ' point.
                        If CDbl(pGPValue.GetAsText) < 0.0 Then
                            pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    ElseIf i = 5 Then
                        If CDbl(pGPValue.GetAsText) < 0.0 Then
                            pGPMessages.ReplaceError(i, 2, pGPParam.DisplayName & ":  Negative values are not allowed!")
                        End If
                    End If
                End If
            Next i

        Catch
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
        Return pGPMessages
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Try
            ' From here on, pArray holds the runtime values instead of the definitions that
            ' Validate cached.
            pArray = paramvalues ' set the global variant array

            'Check arguments
            Dim pParam As IGPParameter = pArray.Element(0)
            pGPValue = pParam.Value
            ' Values arriving as model variables are unpacked to their underlying value before
            ' use. The same pattern repeats for every parameter below.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim pQueryFilter As IQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, pQueryFilter)
            pParam = pArray.Element(1)

            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim OutputName As String = pGPValue.GetAsText

            'check to see if the output already exists - if so delete if the function is allowed to overwrite outputs
            Dim pSettings1 As IGeoProcessorSettings
            pSettings1 = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted before processing only when the geoprocessing
            ' overwrite setting allows it. Otherwise an error is added and the tool returns
            ' without running.
            If pGPUtilities.Exists(pGPValue) Then
                If pSettings1.OverwriteOutput = True Then
                    message.AddWarning(String.Concat(OutputName, " exists. It will be overwritten"))
                    pGPUtilities.Delete(pGPValue) 'delete the existing dataset
                Else
                    message.AddError(2, String.Concat(OutputName, " exists. If you want to overwrite output, please change the setting in Geoprocessing Options"))
                    Exit Sub
                End If
            End If


            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The text is implicitly converted to Short, and the parameter domain has already
            ' limited it to the range 2 to 20.
            Dim nSmoothness As Short = pGPValue.GetAsText

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim nFreedom As Short = pGPValue.GetAsText

            pParam = pArray.Element(4)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            Dim dDensifyTol As Double
            ' A blank optional tolerance becomes 0, which is the value the parameter description
            ' says disables densification. The generalize tolerance below follows the same rule.
            If pGPValue.IsEmpty Then
                dDensifyTol = 0
            Else
                dDensifyTol = pGPValue.GetAsText
            End If

            pParam = pArray.Element(5)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)

            Dim dGeneralizeTol As Double
            If pGPValue.IsEmpty Then
                dGeneralizeTol = 0
            Else
                dGeneralizeTol = pGPValue.GetAsText
            End If


            Dim sshort As String = "Check log file for details."
            Dim sFunctionName As String = "SmoothBSpline"
            ' Both paths are wrapped in double quotes so that spaces in them survive the
            ' space-separated command string.
            Dim sInFc As String = String.Concat(Chr(34), UsedInGP.ET_GetDatasetPath(pInputFC), Chr(34))
            Dim sOutPath As String = String.Concat(Chr(34), OutputName, Chr(34))

            ' The result looks like: SmoothBSpline "in path" "out path" 5 4 0 0. The doubles are
            ' turned into text by string concatenation, so they follow the current culture's
            ' number formatting.
            Dim sParameters As String = sFunctionName & " " & sInFc & " " & sOutPath & " " & nSmoothness & " " & nFreedom & " " & dDensifyTol & " " & dGeneralizeTol

            ' A False result is the only failure signal from the external run. The message added
            ' below points the user to the log file rather than carrying details.
            Dim bRes As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(sParameters)

            If bRes = False Then
                message.AddError(2, String.Concat("Error occured in ", sFunctionName, sshort))
            End If

        Catch
            ' Any exception is reported as a tool error and not rethrown, so the geoprocessing
            ' framework sees an error message rather than an exception.
            message.AddError(2, String.Concat("Smooth B-Spline error: ", Err.Description))
            Exit Sub
        End Try
    End Sub

#End Region


End Class
