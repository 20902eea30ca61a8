' Defines a geoprocessing tool that describes and produces a point feature class from a multipoint
' input layer. ParameterInfo fixes four parameters by position: input layer, output feature class,
' and the optional Keep Z and Keep M flags. Validate runs while the dialog is edited and builds
' the output's schema description from the input. Execute reads the same positions and hands the
' work to LORBEVAN_RunVELVONO.LORBEVAN_RunFunction as one command string. Validate and Execute
' both write the shared fields pArray and pGPValue, so the index order must stay identical across
' all three members.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Reflection
Imports System.Security.Cryptography


Public Class LORBEVANMultipointsToPoints
    Implements IGPFunction
    Implements IGPToolBackground

    ''' <summary>
    ''' Scratch value reassigned at every step of Validate's loop and of Execute; nothing in it is
    ''' read across calls.
    ''' </summary>
    Dim pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo only while it is Nothing; Execute replaces it with
    ''' the incoming values, and later Validate calls then use that array without rebuilding it.
    ''' </summary>
    Dim pArray As IArray
    ''' <summary>
    ''' One utilities instance is reused for internal validation, unpacking and packing values,
    ''' existence checks and deleting existing output.
    ''' </summary>
    Dim pGPUtilities As GPUtilities = New GPUtilities

    Public Sub New()
    End Sub

    Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The setter below discards its value, so the host cannot change this flag; only
            ' ETCommon.ET_AllowBackground decides it.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Multipoints To Points"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName() As IName Implements IGPFunction.FullName
        Get
            Dim pArgID As Integer = 111
            Return CType(LORBEVANUtils.CreateFunctionNames(pArgID), IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1024
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the folder the running assembly was loaded from, not
            ' the current directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANMultipointsToPoints.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANMultipointsToPoints"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the host to show its standard tool dialog.
            Return Nothing
        End Get
    End Property

    Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always True, so the tool is offered at every license level.
        Return True
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' The order of the Add calls below sets indices 0 to 3, which Validate and Execute
                ' read by position; moving a parameter means updating both.
                Dim pParameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pFeatureClassDomain As IGPFeatureClassDomain

                Dim pParamEdit As IGPParameterEdit

                pParamEdit = New GPParameter

                pFeatureClassDomain = New GPFeatureClassDomain
                ' Only multipoint layers pass this domain, so other geometry types are rejected
                ' before Validate's own code runs.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)

                pParamEdit.DataType = New GPFeatureLayerType
                pParamEdit.Domain = pFeatureClassDomain
                pParamEdit.Value = New GPFeatureLayer
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Input Dataset"
                pParamEdit.Name = "input_dataset"
                pParamEdit.Enabled = True
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParamEdit)

                pParamEdit = New GPParameter
                ' The output's schema starts empty; Validate fills in its fields, Z/M flags and
                ' point shape type.
                pParamEdit.DataType = New DEFeatureClassType
                pParamEdit.Value = New DEFeatureClass
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParamEdit.DisplayName = "Output Feature Class"
                pParamEdit.Enabled = True
                pParamEdit.Name = "out_feature_class"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pParamEdit)

                pParamEdit = New GPParameter
                pParamEdit.DataType = New GPBooleanType
                pParamEdit.Value = New GPBoolean
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Keep Z"
                pParamEdit.Enabled = True
                pParamEdit.Name = "keep_Z"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParamEdit)

                pParamEdit = New GPParameter
                pParamEdit.DataType = New GPBooleanType
                pParamEdit.Value = New GPBoolean
                pParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParamEdit.DisplayName = "Keep M"
                pParamEdit.Enabled = True
                pParamEdit.Name = "keep_M"
                pParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pParamEdit)

                Return pParameterArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' InternalValidate does the standard checks first; the loop then rewrites only the output
    ''' parameter's description. Any exception becomes a single error prefixed "EH" instead of
    ''' propagating.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pGPMessages As IGPMessages = New GPMessages
        Try
            If pArray Is Nothing Then
                pArray = Me.IGPFunction_ParameterInfo
            End If
            pGPMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim pGPParameter As IGPParameter
            Dim pParam As IGPParameter
            Dim pGPMessage As IGPMessage
            Dim i As Integer

            ' Both flags are read before the loop because the output description at index 1
            ' depends on them; the casts assume elements 2 and 3 unpack to booleans.
            Dim pGPParameterKeepZ As IGPParameter = paramvalues.Element(2)
            Dim pGPValueKeepZ As IGPValue = pGPUtilities.UnpackGPValue(pGPParameterKeepZ)
            Dim pGPBooleanKeepZ As IGPBoolean = pGPValueKeepZ
            Dim pKeepZ As Boolean = pGPBooleanKeepZ.Value

            Dim pGPParameterKeepM As IGPParameter = paramvalues.Element(3)
            Dim pGPValueKeepM As IGPValue = pGPUtilities.UnpackGPValue(pGPParameterKeepM)
            Dim pGPBooleanKeepM As IGPBoolean = pGPValueKeepM
            Dim pKeepM As Boolean = pGPBooleanKeepM.Value

            For i = 0 To pArray.Count - 1
                pGPParameter = pArray.Element(i)
                pParam = paramvalues.Element(i)

                pGPValue = pGPUtilities.UnpackGPValue(pParam)
                pGPMessage = pGPMessages.GetMessage(i)

                ' Empty values are skipped, so the output schema is only derived once an output
                ' path has been entered.
                If Not pGPValue.IsEmpty Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pGPValueString As String = pGPValue.GetAsText()
                            If pGPValueString.Contains("%") = True Then pGPValueString = ET_Utils.ET_DecodeVars(pGPValueString)
                        End If
                    ElseIf i = 1 Then
                        ' %-style variables in the output path are expanded before the workspace
                        ' type is detected.
                        Dim pGPValueString As String = pGPValue.GetAsText()
                        If pGPValueString.Contains("%") = True Then pGPValueString = ET_Utils.ET_DecodeVars(pGPValueString)
                        ' Only "Shapefile", "PGDB" and "FGDB" lead to a schema; any other
                        ' non-empty type ends the loop with an error on this parameter.
                        Dim pOutFCDataType As String = UsedInGP.ET_DatasourceTypeDetail(pGPValueString)

                        If pOutFCDataType <> String.Empty Then

                            Dim pGPVariableInputFC As IGPParameter = paramvalues.Element(0)
                            Dim pGPValueInputFC As IGPValue = pGPUtilities.UnpackGPValue(pGPVariableInputFC)
                            Dim pInputDetable As IDETable = pGPUtilities.DecodeDETable(pGPValueInputFC)
                            ' Without a decodable input table, no schema can be derived; the loop
                            ' stops and the messages from InternalValidate are returned unchanged.
                            If pInputDetable Is Nothing Then Exit For

                            Dim pInputDEFeatureClass As IDEFeatureClass = pInputDetable

                            Dim pInputFields As IFieldsEdit = pInputDetable.Fields
                            ' The fields are cloned so the edits made for the output never alter
                            ' the input's description.
                            Dim pClone As IClone = pInputFields
                            Dim pCloneFields As IFieldsEdit = CType(pClone.Clone, IFields)

                            Dim pOutFields As IFields = Nothing

                            If pOutFCDataType = "Shapefile" Then
                                ' Shapefile output gets its fields converted to DBF-compatible
                                ' definitions.
                                pOutFields = UsedInGP.ET_ConvertToDbfFields2(pCloneFields, Nothing)
                            ElseIf pOutFCDataType = "PGDB" Or pOutFCDataType = "FGDB" Then
                                Dim pGDBFeatureClassexists As Boolean = True
                                ' The helper returns a result and also sets the ByRef flag; a True
                                ' result with the flag cleared rejects the name with an error on
                                ' the output parameter and stops the loop.
                                Dim pExists As Boolean = UsedInGP.ET_DoesPGDBFeatureClassExist(pGPValueString, pGDBFeatureClassexists)
                                If pExists = True Then
                                    If pGDBFeatureClassexists = False Then
                                        pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                        Exit For
                                    End If
                                End If
                                pOutFields = UsedInGP.ET_ConvertToPGDBFields2(pCloneFields)
                            Else
                                pGPMessages.ReplaceError(i, 2, pGPParameter.DisplayName & " Unsupported output workspace")
                                Exit For
                            End If

                            ' If a converter returns Nothing, the unconverted clone is kept as the
                            ' output schema.
                            If Not pOutFields Is Nothing Then pCloneFields = pOutFields

                            ' ET_ID is added only when FindField returns -1, so repeated
                            ' validation of an already described output never adds a duplicate
                            ' field.
                            Dim ET_IDFieldIndex As Long = pCloneFields.FindField("ET_ID")
                            If ET_IDFieldIndex = -1 Then
                                Dim pNewidField As IFieldEdit = New Field
                                pNewidField.Name = "ET_ID"
                                pNewidField.Type = esriFieldType.esriFieldTypeInteger
                                pCloneFields.AddField(pNewidField)
                            End If

                            ' The output value is cloned, edited, and then packed back, rather
                            ' than modified in place.
                            pClone = CType(pGPValue, IClone)
                            Dim pOutGPValue As IGPValue = CType(pClone.Clone, IGPValue)

                            Dim pOutDEFeatureClass As IDEFeatureClass = pOutGPValue
                            ' Z and M are changed only when the input has them; for example, an
                            ' input with HasZ True and Keep Z unchecked gives HasZ False, while an
                            ' input without Z leaves the cloned flag untouched.
                            If pInputDEFeatureClass.HasZ = True Then
                                If pKeepZ = False Then
                                    pOutDEFeatureClass.HasZ = False
                                Else
                                    pOutDEFeatureClass.HasZ = True
                                End If
                            End If
                            If pInputDEFeatureClass.HasM = True Then
                                If pKeepM = False Then
                                    pOutDEFeatureClass.HasM = False
                                Else
                                    pOutDEFeatureClass.HasM = True
                                End If
                            End If
                            ' The shape type is always set to point, whatever the input's
                            ' multipoint type.
                            pOutDEFeatureClass.ShapeType = esriGeometryType.esriGeometryPoint

                            pInputDetable = CType(pOutDEFeatureClass, IDETable)
                            pInputDetable.Fields = pCloneFields

                            pOutGPValue = CType(pInputDetable, IGPValue)
                            ' Packing into pParam, the entry at index 1, is what makes the host
                            ' show the derived output schema.
                            pGPUtilities.PackGPValue(pOutGPValue, pParam)
                        End If
                    End If
                End If
            Next i
            Return pGPMessages
        Catch
            ' Err.Description here is the VB runtime error text of the caught exception.
            pGPMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return pGPMessages
        End Try
    End Function

    ''' <summary>
    ''' Reads the four parameters by index, resolves the input feature class, and applies the
    ''' overwrite setting to an existing output. It then runs the conversion through a single
    ''' command string; failures and exceptions are reported only as messages.
    ''' </summary>
    Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pFeatureClass As IFeatureClass = Nothing
        Try

            ' From here on, pArray holds the executed values, not the parameter definitions.
            pArray = paramvalues

            Dim pGPParameter As IGPParameter

            'Input feature class
            pGPParameter = pArray.Element(0)
            pGPValue = pGPParameter.Value
            ' Values supplied through model variables are unwrapped to their underlying values
            ' before use.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' The input feature class is returned through the ByRef argument pFeatureClass.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFeatureClass, Nothing)

            pGPParameter = pArray.Element(1)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pOutputFC As String = pGPValue.GetAsText

            ' Geoprocessing settings.
            Dim pGPSettings As IGeoProcessorSettings
            pGPSettings = CType(envMgr, IGeoProcessorSettings)
            ' With overwrite enabled, an existing output is deleted with a warning; otherwise an
            ' error is added and nothing runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(pOutputFC & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutputFC & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            ' Keep Z
            pGPParameter = pArray.Element(2)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' This cast assumes the unpacked Keep Z value is a GPBoolean, matching ParameterInfo.
            Dim pGPBooleanKeepZ As IGPBoolean = pGPValue
            Dim pKeepZ As Boolean = pGPBooleanKeepZ.Value

            ' Keep M
            pGPParameter = pArray.Element(3)
            pGPValue = pGPParameter.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim pGPBooleanKeepM As IGPBoolean = pGPValue
            Dim pKeepM As Boolean = pGPBooleanKeepM.Value

            Dim pMessage As String = "Check log file for details."
            Dim pFunctionName As String = "MultipointsToPoints"
            ' Both paths are wrapped in double quotes so that paths containing spaces stay one
            ' token. For example, D:\a\in.shp, D:\b\out.shp, Keep Z True and Keep M False give:
            ' MultipointsToPoints "D:\a\in.shp" "D:\b\out.shp" True False.
            Dim pp1 As String = """" & UsedInGP.ET_GetDatasetPath(pFeatureClass) & """"
            Dim pp2 As String = """" & pOutputFC & """"
            Dim pETInputString As String = pFunctionName & " " & pp1 & " " & pp2 & " " & pKeepZ.ToString & " " & pKeepM.ToString
            ' The conversion itself runs inside LORBEVAN_RunFunction; this method only learns
            ' whether it succeeded.
            Dim RanSuccessfully As Boolean = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(pETInputString)

            If RanSuccessfully = False Then message.AddError(2, "Error occured in " & pFunctionName & pMessage)

        Catch
            ' Any exception during parameter handling or the run becomes an error message and is
            ' not rethrown.
            message.AddError(2, "Multipoints To Points error: " & Err.Description)
        End Try
    End Sub

End Class
