' Defines a geoprocessing tool that turns line, polygon or multipoint features into polygon
' output, with an optional expand distance, by passing a text command to LORBEVAN_RunFunction.
' ParameterInfo declares three parameters in a fixed order: input layer, output feature class and
' expand distance. Validate and Execute both read the parameters by those positions. Validate
' works out the output schema before the run: it copies the input fields, converts them for the
' output workspace, adds ET_Length and ET_Width, and packs a polygon feature class description
' into the output parameter. Execute unpacks the same parameters, handles an existing output
' according to the overwrite setting, and builds the command string.
Imports System
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Implements IGPFunction so the geoprocessing framework can describe, validate and run the tool,
''' and IGPToolBackground to report whether it may run in the background.
''' </summary>
Public Class LORBEVANFeaturesToEnvelopes
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the most recently unpacked parameter value, shared by Validate and
    ''' Execute, so its content only has meaning within a single call.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Holds the parameter definitions after Validate but the live parameter values after Execute,
    ''' because Validate reloads it from ParameterInfo only while it is Nothing.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities = New GPUtilities

#Region "IGPToolBackground Members"

    ''' <summary>
    ''' The setter discards its value, so every read asks ET_AllowBackground afresh.
    ''' </summary>
    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            Return ET_AllowBackground()
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#End Region

#Region "IGPFunction Members"

    Private ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Features To Envelopes"
        End Get
    End Property

    Private ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(73), IName)
        End Get
    End Property

    Private ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return 1057
        End Get
    End Property

    Private ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' The help file is looked up in the directory the running application reports through
            ' My.Application.Info.DirectoryPath.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANFeaturesToEnvelopes.xml"
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "LORBEVANFeaturesToEnvelopes"
        End Get
    End Property

    Private ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Private Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Private ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' The array is rebuilt on every read, and any exception while building it yields
            ' Nothing instead of a partial array.
            Try
                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pParam As IGPParameterEdit = New GPParameter
                '0
                Dim pFeatureClassDomain As IGPFeatureClassDomain = New GPFeatureClassDomain
                ' Point feature classes are left out of the domain, so only polyline, polygon and
                ' multipoint inputs are accepted for parameter 0.
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolyline)
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pFeatureClassDomain.AddType(esriGeometryType.esriGeometryMultipoint)

                pParam.DataType = New GPFeatureLayerType
                pParam.Domain = CType(pFeatureClassDomain, IGPDomain)
                pParam.Value = New GPFeatureLayer
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Input Dataset"
                pParam.Name = "input_dataset"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArray.Add(pParam)

                '1
                pParam = New GPParameter
                ' The output is described as a new feature class whose fields and shape type
                ' Validate fills in later.
                pParam.DataType = New DEFeatureClassType
                pParam.Value = New DEFeatureClass
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pParam.DisplayName = "Output Feature Class"
                pParam.Name = "out_feature_class"
                pParam.Enabled = True
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                pParamArray.Add(pParam)

                '2
                pParam = New GPParameter
                ' Optional; when left empty, Execute sends 0 as the expand distance.
                pParam.DataType = New GPDoubleType
                pParam.Value = New GPDouble
                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParam.DisplayName = "Expand Distance"
                pParam.Enabled = True
                pParam.Name = "expand_distance"
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                pParamArray.Add(pParam)

                Return pParamArray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs the framework's standard checks first and then adjusts the output parameter. For a
    ''' recognised output workspace, it replaces the output value with a copy that carries the
    ''' converted input fields, the two size fields and a polygon shape type.
    ''' </summary>
    Private Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pInFDO As IFeatureClass = Nothing
        Dim returnMessages As IGPMessages = New GPMessages

        Try
            ' Lazily takes the definitions so InternalValidate can compare each supplied value
            ' against its declared type, domain and direction.
            If (pArray Is Nothing) Then pArray = ParameterInfo
            returnMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            Dim i As Integer
            For i = 0 To pArray.Count - 1
                Dim pGPParam As IGPParameter = pArray.Element(i)
                Dim pGPParam2 As IGPParameter = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pGPParam2)

                ' The message at index i belongs to parameter i, which is why ReplaceError below
                ' uses i to attach errors to the output parameter.
                Dim pOutMsg As IGPMessage = returnMessages.GetMessage(i)

                ' Empty values are skipped, so an empty output name produces no schema and the
                ' optional distance is never checked here.
                If Not pGPValue.IsEmpty Then
                    Select Case i
                        Case 0 'Input Dataset
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim sDatasetFC As String = pGPValue.GetAsText
                                If sDatasetFC.Contains("%") Then sDatasetFC = ET_DecodeVars(sDatasetFC)
                            End If
                        Case 1 'Output Feature Class
                            Dim sOutputFC As String = pGPValue.GetAsText
                            If sOutputFC.Contains("%") Then sOutputFC = ET_DecodeVars(sOutputFC)

                            ' An empty result leaves the output value untouched and raises no
                            ' error from this branch.
                            Dim sDatasourceType As String = ET_DatasourceTypeDetail(sOutputFC)
                            If sDatasourceType <> "" Then

                                'Get the input FC
                                Dim pGPParam3 As IGPParameter = paramvalues.Element(0)
                                Dim pInGPValue As IGPValue = pGPUtilities.UnpackGPValue(pGPParam3)
                                Dim pInGPTable As IDETable = pGPUtilities.DecodeDETable(pInGPValue)
                                ' Exit Try leaves the whole loop and falls through to the final
                                ' Return, so later parameters are not examined once the input
                                ' cannot be read as a table.
                                If pInGPTable Is Nothing Then Exit Try
                                Dim pInGPFC As IDEFeatureClass = pInGPTable

                                'Get the fields from the input FC
                                Dim pInFields As IFieldsEdit = pInGPTable.Fields
                                Dim pClone1 As IClone = pInFields
                                ' The fields are cloned so that converting them and adding fields
                                ' below does not change the input's own field collection.
                                Dim pOutFields As IFieldsEdit = pClone1.Clone

                                'Convert the fields to the output format
                                Dim pFields As IFields = Nothing
                                ' Shapefile output gets the fields from ET_ConvertToDbfFields2,
                                ' while personal and file geodatabase output gets them from
                                ' ET_ConvertToPGDBFields2. Any other type is rejected as
                                ' unsupported.
                                If sDatasourceType = "Shapefile" Then
                                    pFields = ET_ConvertToDbfFields2(CType(pOutFields, IFields), Nothing)
                                ElseIf sDatasourceType = "PGDB" Or sDatasourceType = "FGDB" Then

                                    Dim bFeatureClassExists As Boolean = True
                                    ' The name is rejected only when the check returns True and
                                    ' sets the flag to False. If the check itself returns False,
                                    ' conversion continues regardless of the flag.
                                    If ET_DoesPGDBFeatureClassExist(sOutputFC, bFeatureClassExists) Then
                                        If bFeatureClassExists = False Then
                                            returnMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit Try
                                        End If
                                    End If

                                    pFields = ET_ConvertToPGDBFields2(CType(pOutFields, IFields))
                                Else
                                    returnMessages.ReplaceError(i, 2, pGPParam.DisplayName & " Unsupported output workspace")
                                    Exit Try
                                End If
                                ' If the conversion returns Nothing, the unconverted clone is used
                                ' as the output schema.
                                If Not pFields Is Nothing Then pOutFields = pFields

                                'Add the additional fields
                                Dim iFieldIndex As Long = pOutFields.FindField("ET_Length")
                                If iFieldIndex = -1 Then
                                    Dim pNewField As IFieldEdit = New Field
                                    pNewField.Name_2 = "ET_Length"
                                    pNewField.Type_2 = esriFieldType.esriFieldTypeDouble
                                    pOutFields.AddField(pNewField)
                                End If

                                iFieldIndex = pOutFields.FindField("ET_Width")
                                If iFieldIndex = -1 Then
                                    Dim pNewField As IFieldEdit = New Field
                                    pNewField.Name_2 = "ET_Width"
                                    pNewField.Type_2 = esriFieldType.esriFieldTypeDouble
                                    pOutFields.AddField(pNewField)
                                End If


                                'Add the fields to the output FC
                                Dim pClone As IClone = pGPValue
                                ' The output value is cloned rather than edited in place. The cast
                                ' to IDEFeatureClass throws if the value is not a feature class
                                ' description, and the Catch then reports it as an EH error.
                                Dim pOutGPValue As IGPValue = pClone.Clone
                                Dim pOutGPFC As IDEFeatureClass = pOutGPValue

                                'Set the new shape type
                                pOutGPFC.ShapeType = esriGeometryType.esriGeometryPolygon

                                Dim pOutGPTable As IDETable = pOutGPFC
                                pOutGPTable.Fields = pOutFields

                                'Pack the GPValue object
                                pOutGPValue = pOutGPTable
                                ' Packing writes the adjusted description back into the caller's
                                ' parameter so that later tools see the new schema.
                                pGPUtilities.PackGPValue(pOutGPValue, pGPParam2)
                            End If
                    End Select
                End If
            Next
            Return returnMessages
        Catch
            returnMessages.AddError(2, "EH " & Err.Description & " Validate")
            Return returnMessages
        End Try
        Return returnMessages
    End Function

    Private Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pInFDO As IFeatureClass = Nothing
        Try

            ' From here pArray holds values, not definitions, and positions 0, 1 and 2 must match
            ' the order declared in ParameterInfo.
            pArray = paramvalues
            Dim pGPParam As IGPParameter = pArray.Element(0)
            pGPValue = pGPParam.Value
            ' Model variables wrap their real value, so they are unpacked before use; the same
            ' step repeats for each parameter.
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' Fills pInFDO from the input layer through a ByRef argument, and its path is what
            ' goes into the command.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInFDO, pQueryFilter)
            pGPParam = pArray.Element(1)
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            Dim OutFeatureClassName As String = pGPValue.GetAsText
            Dim pSettings As IGeoProcessorSettings = envMgr
            ' With overwrite on, the existing output is deleted before the run and a warning is
            ' logged. Otherwise an error is added and the method returns without running anything.
            If pGPUtilities.Exists(pGPValue) Then
                If pSettings.OverwriteOutput = True Then
                    message.AddWarning(OutFeatureClassName & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, OutFeatureClassName & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Return
                End If
            End If

            pGPParam = pArray.Element(2)
            Dim DoubleValue As Double = 0
            pGPValue = pGPParam.Value
            If TypeOf pGPValue Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' CDbl uses the current culture, and the string concatenation below formats the value
            ' the same way. For example, a text of 2.5 under a dot-decimal culture is sent as 2.5,
            ' and an empty value stays 0.
            If Not pGPValue.IsEmpty Then DoubleValue = CDbl(pGPValue.GetAsText)

            Dim sInstruction As String = "Check log file for details."
            Dim sFunctionName As String = "FeaturesToEnvelopes"
            Dim sInputFC As String = """" & ET_GetDatasetPath(pInFDO) & """"
            Dim sOutputFC As String = """" & OutFeatureClassName & """"
            ' The input and output paths are wrapped in double quotes so that spaces inside them
            ' do not split the command. For example, the command reads FeaturesToEnvelopes "<input
            ' path>" "<output name>" 0 when no distance is given.
            Dim sInstructions As String = sFunctionName & " " & sInputFC & " " & sOutputFC & " " & DoubleValue

            ' The work is done by LORBEVAN_RunFunction; this method only assembles its arguments and
            ' reports a False result as an error.
            Dim bResult As Boolean = LORBEVAN_RunFunction(sInstructions)
            ' A False result only adds an error message; no exception is raised and the output may
            ' be left partly written.
            If (bResult = False) Then message.AddError(2, "Error occured in " & sFunctionName & sInstruction)
        Catch
            ' Any exception in the steps above, including a failed CDbl conversion of the
            ' distance, is reported as a single error carrying Err.Description.
            message.AddError(2, "Features To Envelopes error: " & Err.Description)
        End Try
    End Sub

#End Region

End Class
