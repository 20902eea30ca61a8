' Offsets the features of an input feature layer by a fixed X and Y distance into a new feature
' class, as a geoprocessing tool. The framework reads ParameterInfo for the four parameters (input
' layer, output feature class, delta X, delta Y), calls Validate while they are edited and then
' calls Execute. Validate builds the output parameter's schema from the input's fields, adapted to
' a shapefile or geodatabase target and extended with an integer ET_ID field. Execute resolves the
' four values and applies the overwrite setting to an existing output. It then hands a quoted
' argument string to LORBEVAN_RunFunction. Both methods address parameters by position 0 to 3 and
' share the pArray and pGPValue fields.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Public Class LORBEVANMoveShapes
	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
	Implements IGPToolBackground
    ''' <summary>
    ''' Scratch slot for the most recently unpacked parameter value; Validate and Execute overwrite
    ''' it for each parameter, so it only means something inside the step that set it.
    ''' </summary>
    Private pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
    ''' <summary>
    ''' Holds the parameter definitions in Validate, filled from ParameterInfo when Nothing, but
    ''' Execute assigns the runtime paramvalues array to it.
    ''' </summary>
    Private pArray As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' One utilities instance per tool object, used for unpacking, packing, decoding, existence
    ''' checks and deletion of parameter values.
    ''' </summary>
    Private pGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

    ''' <summary>
    ''' The setter discards the value; whether the tool may run in the background is decided only by
    ''' ETCommon.ET_AllowBackground.
    ''' </summary>
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Set(value As Boolean)

        End Set
        Get
            Return ETCommon.ET_AllowBackground()
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Move Shapes"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim i As Integer = 128
            ' The name object comes from LORBEVANUtils.CreateFunctionNames with the code 128;
            ' CType throws if the result does not implement IName.
            Return CType(LORBEVANUtils.CreateFunctionNames(i), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements IGPFunction.helpContext
        Get
            Return 1087
        End Get
    End Property
    Private ReadOnly Property IGPFunction_HelpFile As String Implements IGPFunction.HelpFile
		Get
            ' The help file is looked for next to the running application, so it must be deployed
            ' in the same directory.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
		End Get
	End Property

    Private ReadOnly Property IGPFunction_MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANMoveShapes.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements IGPFunction.name
		Get
            Return "LORBEVANMoveShapes"
		End Get
	End Property

	Private ReadOnly Property IGPFunction_DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.dialogCLSID
		Get
			Return Nothing
		End Get
	End Property

	Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
		Return Nothing
	End Function

	Private Function IGPFunction_IsLicensed() As Boolean Implements IGPFunction.IsLicensed
		' No license check gates this tool; it reports itself licensed in every case.
		Return True
	End Function

	''' <summary>
	''' A new array is built on every call, and its order (input, output, delta X, delta Y) is the
	''' index order that Validate and Execute depend on. Any exception makes the property return
	''' Nothing.
	''' </summary>
	Private ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.parameterInfo
		Get
			Try
				Dim pArray As ESRI.ArcGIS.esriSystem.IArray
                pArray = New ESRI.ArcGIS.esriSystem.ArrayClass
				Dim pParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                'Input Dataset
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
				With pParameter
					' A feature layer type lets Execute read the input with DecodeFeatureLayer.
					.DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass
					.Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass
					.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
					.DisplayName = "Input dataset"
					.Name = "input_dataset"
					.Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
				End With
                pArray.Add(pParameter)

                'Output dataset
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                With pParameter
                    ' The output is described as a DE feature class so that Validate can set its
                    ' shape type and fields before the tool runs.
                    .DataType = New ESRI.ArcGIS.Geodatabase.DEFeatureClassType
                    .Value = New ESRI.ArcGIS.Geodatabase.DEFeatureClass
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Feature Class"
                    .Name = "out_feature_class"
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParameter)

                'Delta X
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                With pParameter
                    ' Delta X is a double; Execute falls back to 0 when its text is not numeric.
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Delta X"
                    .Enabled = True
                    .Name = "Delta_X"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParameter)

                'Delta Y
                pParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                With pParameter
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPDoubleType
                    .Value = New ESRI.ArcGIS.Geoprocessing.GPDouble
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .Enabled = True
                    .DisplayName = "Delta Y"
                    .Name = "Delta_Y"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pArray.Add(pParameter)


                ' In VB, assigning to the property name inside Get sets the value returned.
                ParameterInfo = pArray
			Catch
				ParameterInfo = Nothing
			End Try
		End Get
	End Property
	''' <summary>
	''' Returns the messages from InternalValidate, changed only where the output name is rejected
	''' or its workspace is unsupported. It also rewrites the output parameter's value with a
	''' derived schema so the framework sees the output's fields and shape type.
	''' </summary>
	Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim inputFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim msg1 As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim msgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
        Dim pParam, pParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim outputFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Try
            Dim pQueryFilter As IQueryFilter
            'make sure the internal array has been populated
            If pArray Is Nothing Then pArray = ParameterInfo
            'let the base system validate against the parameters
            msgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            Dim i As Integer
            ' Definition i is paired with value i, which relies on paramvalues having the same
            ' order as ParameterInfo.
            For i = 0 To pArray.Count - 1
                'call inspect to get the parameter of interest
                pParam = CType(pArray.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pParam2 = CType(paramvalues.Element(i), ESRI.ArcGIS.Geoprocessing.IGPParameter)
                pGPValue = pGPUtilities.UnpackGPValue(pParam2)
                msg1 = msgs.GetMessage(i)
                ' Empty parameters are skipped, so the output schema is only derived once an
                ' output path has been entered.
                If Not pGPValue.IsEmpty() Then
                    If i = 0 Then
                        If pGPUtilities.Exists(pGPValue) Then
                            Dim pDS As String = pGPValue.GetAsText
                            ' Paths containing % go through ET_DecodeVars before they are used.
                            If pDS.Contains("%") = True Then pDS = ET_Utils.ET_DecodeVars(pDS)
                            pQueryFilter = Nothing
                            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFClass, pQueryFilter)
                        End If
                    ElseIf i = 1 Then
                        Dim pDS As String = pGPValue.GetAsText
                        If pDS.Contains("%") = True Then pDS = ET_Utils.ET_DecodeVars(pDS)
                        ' An empty type string means the output path is not recognised, and the
                        ' output parameter is then left as entered.
                        Dim Dtype As String = UsedInGP.ET_DatasourceTypeDetail(pDS)
                        If Not Dtype = String.Empty Then
                            Dim ParamPos As IGPParameter
                            Dim pInvalue As IGPValue
                            Dim inDEFc As IDETable
                            Dim inFeatDEFc As IDEFeatureClass
                            Dim outDEFc As IDEFeatureClass
                            Dim pFields1 As IFields
                            Dim pFields3 As IFieldsEdit
                            Dim cloneF As IClone
                            Dim pGPField As IFieldEdit
                            Dim BK As System.Collections.Generic.Dictionary(Of String, String)

                            ParamPos = CType(paramvalues.Element(0), IGPParameter)
                            pInvalue = pGPUtilities.UnpackGPValue(ParamPos)
                            inDEFc = pGPUtilities.DecodeDETable(pInvalue)
                            ' If the input cannot be described as a DE table, validation stops
                            ' here with the base messages, and the later parameters are not
                            ' visited.
                            If inDEFc Is Nothing Then Return msgs
                            ' This implicit conversion requires the input description to be a
                            ' feature class; otherwise the exception lands in the Catch and is
                            ' reported as an error.
                            inFeatDEFc = inDEFc

                            pFields1 = inDEFc.Fields
                            cloneF = pFields1
                            ' The field list is cloned so that converting and adding fields for
                            ' the output leaves the input's field definitions untouched.
                            pFields3 = cloneF.Clone
                            Dim pNewFields As IFields = Nothing
                            ' Shapefile targets get DBF-compatible fields and personal or file
                            ' geodatabase targets get geodatabase fields. Any other type records
                            ' an error but continues with the unconverted clone.
                            If Dtype = "Shapefile" Then
                                pNewFields = (UsedInGP.ET_ConvertToDbfFields2((pFields3), BK))
                            ElseIf Dtype = "PGDB" Or Dtype = "FGDB" Then
                                Dim PGDBtable As Boolean = True
                                ' When the call reports an existing dataset and leaves PGDBtable
                                ' False, the name is rejected and validation returns at once.
                                If UsedInGP.ET_DoesPGDBFeatureClassExist(pDS, PGDBtable) Then
                                    If PGDBtable = False Then
                                        msgs.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Cannot use the name specified. Please set a different name for the output."))
                                        Return msgs
                                    End If
                                End If
                                pNewFields = (UsedInGP.ET_ConvertToPGDBFields2((pFields3)))
                            Else
                                msgs.ReplaceError(i, 2, String.Concat(pParam.DisplayName, " Unsupported output workspace"))
                            End If
                            If Not pNewFields Is Nothing Then pFields3 = pNewFields
                            ' FindField returns -1 when the field is missing, and only then is the
                            ' integer ET_ID field appended, so it is never added twice.
                            Dim myindex As Long = pFields3.FindField("ET_ID")
                            If myindex = -1 Then
                                pGPField = New Field
                                pGPField.Name = "ET_ID"
                                pGPField.Type = esriFieldType.esriFieldTypeInteger
                                pFields3.AddField(pGPField)
                            End If
                            ' The output value is cloned rather than edited in place. It takes the
                            ' input's shape type (a polygon input gives a polygon output) and the
                            ' derived fields, and is then packed back into the parameter.
                            cloneF = pGPValue
                            pInvalue = cloneF.Clone
                            outDEFc = pInvalue
                            outDEFc.ShapeType = inFeatDEFc.ShapeType
                            inDEFc = outDEFc
                            inDEFc.Fields = pFields3
                            pInvalue = inDEFc
                            pGPUtilities.PackGPValue(pInvalue, pParam2)
                        End If
                    ElseIf i = 2 Then

                    ElseIf i = 3 Then

                    End If
                End If
            Next
            Return msgs

        Catch ex As Exception
            ' Any exception adds one error carrying Err.Description after the messages already
            ' collected.
            msgs.AddError(2, "EH " & Err.Description & " Validate")
            Return msgs
        End Try

    End Function

	''' <summary>
	''' Reads the four parameter values in order, stops with an error if the output exists and
	''' overwriting is off, and reports an error when LORBEVAN_RunFunction returns False.
	''' </summary>
	Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Dim inputFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim ParamCheck As Boolean
        Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim outXshift As Double
        Dim outYshift As Double
        Dim outFClass As String
        Try
            Dim pQueryFilter As IQueryFilter
            ' From here pArray holds the runtime values, not the definitions.
            pArray = paramvalues
            pParam = CType(pArray.Element(0), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pParam.Value
            ' A value given as a variable is unpacked so that the underlying layer is decoded.
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            pQueryFilter = Nothing
            pGPUtilities.DecodeFeatureLayer(pGPValue, inputFClass, pQueryFilter)

            pParam = CType(pArray.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            outFClass = pGPValue.GetAsText

            ' The environment manager is cast to IGeoProcessorSettings only to read
            ' OverwriteOutput.
            Dim pGPSettings = CType(envMgr, IGeoProcessorSettings)
            ' An existing output is deleted before the run when overwriting is on, after a
            ' warning. When it is off, the tool stops with an error and LORBEVAN_RunFunction is
            ' never called.
            If pGPUtilities.Exists(pGPValue) Then
                If pGPSettings.OverwriteOutput = True Then
                    message.AddWarning(outFClass & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, outFClass & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            pParam = CType(pArray.Element(2), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' A non-numeric value leaves the shift at its default of 0; for example "12.5" gives
            ' 12.5 and "abc" gives 0.
            If IsNumeric(pGPValue.GetAsText) Then outXshift = CDbl(pGPValue.GetAsText)

            pParam = CType(pArray.Element(3), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            pGPValue = pParam.Value
            If TypeOf pGPValue Is ESRI.ArcGIS.Geodatabase.IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            If IsNumeric(pGPValue.GetAsText) Then outYshift = CDbl(pGPValue.GetAsText)

            Dim Pmessage As String = "Check log file for details."
            Dim ETGPtool As String = "MoveShapes"
            ' Paths are wrapped in double quotes so that a path with spaces stays one argument.
            Dim in_FC As String = """" & UsedInGP.ET_GetDatasetPath(inputFClass) & """"
            Dim out_FC As String = """" & outFClass & """"
            ' The doubles are turned into text by VB string concatenation, which uses the current
            ' culture, so 2.5 can appear as "2,5". A full string looks like: MoveShapes "input
            ' path" "output path" 10 -5.
            Dim Args1 As String = ETGPtool & " " & in_FC & " " & out_FC & " " & outXshift & " " & outYshift
            ' The shift itself is done by LORBEVAN_RunFunction; False means it failed, and the details
            ' go to its log file.
            ParamCheck = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(Args1)
            ' A False result adds one error that points to the log file and ends the run.
            If Not ParamCheck Then
                message.AddError(2, "Error occured in " & ETGPtool & ". " & Pmessage)
                Exit Sub
            End If

        Catch
            ' Any unexpected exception is turned into a single error message instead of escaping
            ' to the framework.
            message.AddError(2, "Move Shapes error: " & Err.Description)
        End Try
    End Sub

End Class
