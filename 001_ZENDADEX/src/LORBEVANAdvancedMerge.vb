' Exposes a geoprocessing tool that merges one polygon layer with a second polygon layer into a
' new feature class. The tool checks its parameters inside the geoprocessing framework and then
' hands the real work to an external command runner. ParameterInfo defines five parameters, and
' their positions 0 to 4 are the indexes that Validate and Execute read, so that order cannot
' change unless both methods change with it. Validate checks that both inputs share a geographic
' coordinate system and derives the output schema from the input's fields. Execute reads the
' values, handles an output that already exists, and builds a command string for
' LORBEVAN_RunVELVONO.LORBEVAN_RunFunction; the pArray and pGPValue fields are shared between
' these methods.
Option Explicit On
Imports System
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Public Class LORBEVANAdvancedMerge
    Implements IGPFunction, IGPToolBackground

    ''' <summary>
    ''' Scratch holder for the value currently being unpacked; Validate and Execute both overwrite
    ''' it for every parameter, so it carries no meaning from one call to the next.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Parameter list used by Validate; it is filled lazily from ParameterInfo on the first
    ''' Validate and replaced by the runtime values when Execute runs.
    ''' </summary>
    Private pArray As IArray

#Region "Plugin definitions"
    '---------------------------------------------------------------------
    'Class that supports IGPFunction interface to expose a tool to the
    '   geoprocessing framework.
    '---------------------------------------------------------------------
#End Region

    Public Property CanRunInBackground() As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' Background execution is decided by ETCommon.ET_AllowBackground on every read; the
            ' setter discards whatever the framework assigns, so this flag cannot be changed from
            ' outside.
            Return ETCommon.ET_AllowBackground()
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property

#Region "IGPFunction Members"
    Private ReadOnly Property DisplayName As String Implements IGPFunction.DisplayName
        Get
            Return "Advanced Merge"
        End Get
    End Property
    Private ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return CType(LORBEVANUtils.CreateFunctionNames(54), IName)
        End Get
    End Property
    Private ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1000
        End Get
    End Property
    Private ReadOnly Property HelpFile As String Implements IGPFunction.HelpFile
        Get
            ' The help file is expected in the same folder as the running application's
            ' executable.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property
    Private ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return "LORBEVANAdvancedMerge.xml"
        End Get
    End Property
    Private ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANAdvancedMerge"
        End Get
    End Property
    Private ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private Function GetRenderer(pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    Private Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function
    Private ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' A new array is built on every read; the position of each parameter added below
                ' is its index in Validate and Execute (0 input, 1 merge, 2 output, 3 priority, 4
                ' all attributes).
                Dim pParameterArray As IArray = New ArrayClass

                ' feature layer
                Dim pGPParameter As IGPParameterEdit = New GPParameterClass
                Dim pDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' The domain restricts the input to polygon layers; the merge dataset below gets
                ' the same restriction.
                pDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pGPParameter.DataType = New GPFeatureLayerTypeClass
                pGPParameter.Domain = pDomain
                pGPParameter.Value = New GPFeatureLayerClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Input Dataset"
                pGPParameter.Name = "input_dataset"
                pGPParameter.Enabled = True
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGPParameter)

                pGPParameter = New GPParameterClass
                pDomain = New GPFeatureClassDomainClass
                pDomain.AddType(esriGeometryType.esriGeometryPolygon)
                pGPParameter.DataType = New GPFeatureLayerTypeClass
                pGPParameter.Domain = pDomain
                pGPParameter.Value = New GPFeatureLayerClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Merge dataset"
                pGPParameter.Enabled = True
                pGPParameter.Name = "merge_dataset"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGPParameter)

                ' feature class
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New DEFeatureClassTypeClass
                pGPParameter.Value = New DEFeatureClassClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pGPParameter.DisplayName = "Output Feature Class"
                pGPParameter.Name = "out_feature_class"
                pGPParameter.Enabled = True
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pGPParameter)

                ' string  - methods
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPStringTypeClass
                pGPParameter.Value = New GPStringClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "Merge priority"
                pGPParameter.Enabled = True
                pGPParameter.Name = "merge_priority"
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                ' The coded domain limits the priority to these four strings; Execute upper-cases
                ' the chosen one before passing it on.
                Dim pCD As IGPCodedValueDomain = New GPCodedValueDomainClass
                pCD.AddStringCode("Erase", "Erase")
                pCD.AddStringCode("Low", "Low")
                pCD.AddStringCode("Standard", "Standard")
                pCD.AddStringCode("High", "High")
                pGPParameter.Domain = CType(pCD, IGPDomain)
                pParameterArray.Add(pGPParameter)

                ' boolean
                pGPParameter = New GPParameterClass
                pGPParameter.DataType = New GPBooleanTypeClass
                pGPParameter.Value = New GPBooleanClass
                pGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameter.DisplayName = "All Attributes"
                pGPParameter.Enabled = True
                pGPParameter.Name = "All_Attributes"
                ' This is the only optional parameter of the five.
                pGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pParameterArray.Add(pGPParameter)

                Return pParameterArray
            Catch ex As Exception
                ' On failure this returns Nothing, so pArray stays Nothing and Validate then fails
                ' on pArray.Count and reports the error through its own handler.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shared helper for unpacking, packing, decoding and internal validation of parameter values,
    ''' created once per tool instance.
    ''' </summary>
    Private pGPUtilities As GPUtilities = New GPUtilitiesClass
    Private Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim idx As Integer
        Dim pInputFC As IFeatureClass = Nothing
        Dim pMessage As IGPMessage
        Dim pMessages As IGPMessages = New GPMessagesClass
        Dim gpSubParam As IGPParameter, gpSubParamValue As IGPParameter
        Dim pRefFC As IFeatureClass = Nothing

        Try
            If pArray Is Nothing Then
                pArray = ParameterInfo
            End If

            ' Framework checks on required values, types and domains run first; the loop below
            ' then replaces individual messages at the same index as each parameter through
            ' ReplaceError.
            pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
            'Loop thru the params
            For idx = 0 To pArray.Count - 1
                gpSubParam = pArray.Element(idx)
                gpSubParamValue = paramvalues.Element(idx)
                pGPValue = pGPUtilities.UnpackGPValue(gpSubParamValue)
                pMessage = pMessages.GetMessage(idx) 'internal validate results

                ' Empty parameters are skipped, so an empty input, for example, leaves pInputFC as
                ' Nothing and the coordinate system check in case 1 does not run.
                If Not pGPValue.IsEmpty Then
                    Select Case idx
                        Case 0
                            'Input FC
                            If (pGPUtilities.Exists(pGPValue)) Then
                                Dim strFC As String = pGPValue.GetAsText
                                If strFC.Contains("%") Then strFC = ET_Utils.ET_DecodeVars(strFC)

                                ' The decoded input class is kept in pInputFC for case 1, which
                                ' relies on the loop visiting index 0 before index 1 in the same
                                ' pass.
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)
                                Dim pTF As Double = ETCommon.ET_CalcFuzzyToleranceFC2(pInputFC)
                                Dim vr As IGPParameter = paramvalues.Element(4)

                                If Not vr.Altered Then
                                    Dim ptv As IGPValue = pGPUtilities.UnpackGPValue(vr)
                                    ptv.SetAsText(pTF.ToString("F10"))
                                    pGPUtilities.PackGPValue(ptv, vr)
                                    pMessages = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)
                                End If
                            End If

                        Case 1
                            'Reference FC
                            If (pGPUtilities.Exists(pGPValue)) Then
                                Dim strFC As String = pGPValue.GetAsText
                                If strFC.Contains("%") Then strFC = ET_Utils.ET_DecodeVars(strFC)
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFC, Nothing)
                                ' The comparison only runs when the input was decoded by case 0
                                ' earlier in this pass.
                                If Not pInputFC Is Nothing Then
                                    Dim pGeoIn As IGeoDataset = CType(pInputFC, IGeoDataset)
                                    Dim pSpatialRefIn As ISpatialReference = pGeoIn.SpatialReference
                                    Dim pGeoRef As IGeoDataset = CType(pRefFC, IGeoDataset)
                                    Dim pSpatialRefRef As ISpatialReference = pGeoRef.SpatialReference
                                    ' A mismatch replaces the merge dataset's message with an
                                    ' error, which keeps the tool from running.
                                    If Not ETCommon.ET_CompareGCS(pSpatialRefIn, pSpatialRefRef) Then
                                        'Can not Merge datasets with different coordinate system
                                        pMessages.ReplaceError(idx, 2, "The input and reference datasets should have the same Geographic Coordinate System.")
                                    End If
                                End If
                            End If

                        Case 2
                            '' Output
                            Dim strOutFC As String = pGPValue.GetAsText
                            If strOutFC.Contains("%") Then strOutFC = ET_Utils.ET_DecodeVars(strOutFC)

                            'Check outputs using input
                            Dim outType As String = UsedInGP.ET_DatasourceTypeDetail(strOutFC)
                            If outType <> String.Empty Then
                                Dim pInputGPV As IGPParameter
                                Dim pPGPVal As IGPValue
                                Dim pOutputTable As IDETable
                                pInputGPV = paramvalues.Element(0)
                                pPGPVal = pGPUtilities.UnpackGPValue(pInputGPV)

                                ' The schema comes from the input at index 0, not from the merge
                                ' dataset; if the input cannot be read as a table, the loop stops
                                ' and later parameters are not checked.
                                pOutputTable = pGPUtilities.DecodeDETable(pPGPVal)
                                If pOutputTable Is Nothing Then
                                    Exit For
                                End If
                                Dim pInputFTCA As IDEFeatureClass = CType(pOutputTable, IDEFeatureClass)
                                Dim pInputFieldsEdit As IFieldsEdit = pOutputTable.Fields

                                ''Copy fields to the outFC
                                ' Creat existing fields
                                Dim pClone As IClone = CType(pInputFieldsEdit, IClone)
                                ' Fields are cloned so that the conversions and the added ET_ID
                                ' field below change only the output schema, not the input's own
                                ' field set.
                                Dim pExistingFieldsClone As IFieldsEdit = CType(pClone.Clone, IFieldsEdit)

                                Dim NewOutFlds As IFields = Nothing
                                ' Shapefile outputs get dbf-compatible fields, and personal or
                                ' file geodatabase outputs get geodatabase fields; any other type
                                ' is an error. Each error path uses Exit For to stop validating
                                ' the remaining parameters.
                                If outType = "Shapefile" Then
                                    NewOutFlds = UsedInGP.ET_ConvertToDbfFields2(CType(pExistingFieldsClone, IFields), Nothing)
                                ElseIf outType = "PGDB" Or outType = "FGDB" Then
                                    Dim bCheck As Boolean = True
                                    ' bCheck starts as True and is read after the call; when the
                                    ' check returns True and bCheck is False, the chosen output
                                    ' name is rejected.
                                    If UsedInGP.ET_DoesPGDBFeatureClassExist(strOutFC, bCheck) = True Then
                                        If bCheck = False Then
                                            'Output Feature class can't be created
                                            pMessages.ReplaceError(idx, 2, gpSubParam.DisplayName & " Cannot use the name specified. Please set a different name for the output.")
                                            Exit For
                                        End If
                                    End If
                                    NewOutFlds = UsedInGP.ET_ConvertToPGDBFields2(CType(pExistingFieldsClone, IFields))
                                Else
                                    'Output Feature class can't be created
                                    pMessages.ReplaceError(idx, 2, gpSubParam.DisplayName & " Unsupported output workspace")
                                    Exit For
                                End If

                                ' A Nothing result from either conversion keeps the cloned input
                                ' fields unchanged.
                                If Not NewOutFlds Is Nothing Then
                                    pExistingFieldsClone = CType(NewOutFlds, IFieldsEdit)
                                End If

                                ' ET_ID is added as an integer field only when it is not already
                                ' present, so repeated validation does not add it twice.
                                Dim pI As Long = pExistingFieldsClone.FindField("ET_ID")
                                If pI = -1 Then  'Add ET_ID field
                                    Dim pFldEdit2 As IFieldEdit = New FieldClass
                                    pFldEdit2.Name = "ET_ID"
                                    pFldEdit2.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                                    pExistingFieldsClone.AddField(pFldEdit2)
                                End If
                                ' The output value is cloned, typed as polygon and given the
                                ' derived fields, then packed back into the parameter so the
                                ' framework and downstream tools see the output's schema before
                                ' Execute runs.
                                Dim pCloneGPV As IClone = CType(pGPValue, IClone)
                                Dim pOutputGPValue As IGPValue = CType(pCloneGPV.Clone, IGPValue)
                                Dim pDEfc As IDEFeatureClass = CType(pOutputGPValue, IDEFeatureClass)
                                pDEfc.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                                pOutputTable = CType(pDEfc, IDETable)
                                pOutputTable.Fields = pExistingFieldsClone
                                pOutputGPValue = pOutputTable
                                pGPUtilities.PackGPValue(pOutputGPValue, gpSubParamValue)
                            End If

                        Case 3
                            'Merge priority
                            'nothing to validate!

                        Case 4

                    End Select
                End If
            Next

            Validate = pMessages
        Catch
            ' Any exception becomes an error message appended after the internal validation
            ' results, instead of propagating to the framework.
            pMessages.AddError(2, "EH " & Err.Description & " Validate")
            Validate = pMessages
        End Try
    End Function
    ''' <summary>
    ''' Reads the five parameter values by position, resolves model variables to their values and
    ''' deals with an existing output. It then runs the merge through LORBEVAN_RunVELVONO and
    ''' reports a failed run as an error.
    ''' </summary>
    Private Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pInputFC As IFeatureClass = Nothing
        Dim pRefFC As IFeatureClass = Nothing
        Dim pOutputPath As String
        Dim pBool As IGPBoolean
        Dim pgpParam As IGPParameter
        Try
            ' The runtime values replace the shared pArray field; indexes 0 to 4 below follow the
            ' order set in ParameterInfo.
            pArray = paramvalues
            'get the input feature class
            pgpParam = CType(pArray.Element(0), IGPParameter)
            pGPValue = pgpParam.Value
            ' Values supplied through model variables are unpacked before decoding; plain values
            ' are used as they are.
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pInputFC, Nothing)

            pgpParam = CType(pArray.Element(1), IGPParameter)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pGPUtilities.DecodeFeatureLayer(pGPValue, pRefFC, Nothing)

            'get the output feature class
            pgpParam = CType(pArray.Element(2), IGPParameter)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pOutputPath = pGPValue.GetAsText

            Dim pEnvironmentManager As IGeoProcessorSettings
            pEnvironmentManager = CType(envMgr, IGeoProcessorSettings)

            ' An existing output is deleted with a warning when the environment allows
            ' overwriting; otherwise the tool stops with an error before anything runs.
            If pGPUtilities.Exists(pGPValue) Then
                If pEnvironmentManager.OverwriteOutput = True Then
                    message.AddWarning(pOutputPath & " exists. It will be overwritten")
                    pGPUtilities.Delete(pGPValue)
                Else
                    message.AddError(2, pOutputPath & " exists. If you want to overwrite output, please change the setting in Geoprocessing Options")
                    Exit Sub
                End If
            End If

            'get the merge priority
            pgpParam = CType(pArray.Element(3), IGPParameter)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            ' The priority is upper-cased, so a choice of Standard reaches the command as
            ' STANDARD.
            Dim strMergePriority As String = UCase(pGPValue.GetAsText)

            'get the all attributes flag
            pgpParam = CType(pArray.Element(4), IGPParameter)
            pGPValue = pgpParam.Value
            If TypeOf pGPValue Is IGPVariable Then pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            pBool = CType(pGPValue, IGPBoolean)
            Dim bAllAtt As Boolean = pBool.Value

            Dim strMessage As String = "Check log file for details."

            Dim strFunctionName As String = "AdvancedMerge"

            ' Each path is wrapped in double quotes so that a path containing spaces stays one
            ' token in the command string.
            Dim strInputFC As String = """" & UsedInGP.ET_GetDatasetPath(pInputFC) & """"
            Dim strRefFC As String = """" & UsedInGP.ET_GetDatasetPath(pRefFC) & """"
            Dim strOutputFC As String = """" & pOutputPath & """"

            ' Tokens are separated by spaces in a fixed order: name, input, merge, output,
            ' priority, flag. For inputs in, ref and out with High chosen and the box unchecked,
            ' the result is: AdvancedMerge "in" "ref" "out" HIGH False.
            Dim strFunction As String = strFunctionName & " " & strInputFC & " " & strRefFC & " " & strOutputFC & " " & _
                    strMergePriority & " " & bAllAtt

            Dim bSuccess As Boolean
            ' Only the returned flag is checked; the details of a failure are left to the runner's
            ' log, as the message text says.
            bSuccess = LORBEVAN_RunVELVONO.LORBEVAN_RunFunction(strFunction)

            If bSuccess = False Then
                message.AddError(2, "Error occured in " & strFunctionName & strMessage)
            End If

        Catch ex As Exception
            ' Unexpected exceptions are reported as a tool error rather than thrown back to the
            ' framework.
            message.AddError(2, "Advanced Merge error: " & Err.Description)
        End Try
    End Sub

#End Region
End Class
