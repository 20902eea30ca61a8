' Defines a geoprocessing tool that adds an attribute index to one field of the feature class
' behind an input layer. ParameterInfo describes five positional parameters: the layer, a field
' list that depends on the layer, unique and ascending flags, and a derived output. Validate runs
' the framework's internal validation, then checks the chosen field against the layer's class and
' copies the input into the derived output. Execute unpacks the same positions, passes them to
' ZZFrom114.ET_AddAttributeIndex, and writes start and outcome entries to the log. The fields
' pArray and pGPValue are shared by Validate and Execute, and Execute replaces pArray with the
' runtime values.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile

Public Class LORBEVANAttributeIndex
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction, IGPToolBackground
    'Run in background
    Public Property CanRunInBackground As Boolean Implements IGPToolBackground.CanRunInBackground
        Get
            ' The background setting is read from ETCommon.ET_AllowBackground on every get, so it
            ' follows that shared flag rather than a value stored in this object.
            Return ETCommon.ET_AllowBackground
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Holds whichever parameter value was unpacked last. Both Validate and Execute reuse it as
    ''' scratch, so its contents only mean something within a single call.
    ''' </summary>
    Private pGPValue As IGPValue
    ''' <summary>
    ''' Validate fills this from ParameterInfo on its first call. Execute overwrites it with the
    ''' runtime value array, and later Validate calls use that array because it is no longer
    ''' Nothing.
    ''' </summary>
    Private pArray As IArray
    Private pGPUtilities As GPUtilities

    Public Sub New()
        ' A single GPUtilities instance serves every unpack, decode, pack, existence and
        ' internal-validation call made by this tool object.
        pGPUtilities = New GPUtilities
    End Sub


#Region "IGPFunction Members"
    Private ReadOnly Property IGPFunction_DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Add Attribute Index"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The full name comes from the shared utility factory, keyed by this tool's member of
            ' the function-name enum.
            Return CType(LORBEVANUtils.CreateFunctionNames(LORBEVANUtils.enumGPFunctionNames.LORBEVANAttributeIndex), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return 1135
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file path is built from the directory of the running application, so the
            ' file must sit beside the deployed assembly.
            Return My.Application.Info.DirectoryPath & "\ETGeoWizards.chm"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return "LORBEVANAttributeIndex.xml"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LORBEVANAttributeIndex"
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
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
    ''' <summary>
    ''' A fresh array is built on every read. Validate and Execute address parameters by index 0 to
    ''' 4, so reordering entries here requires matching changes in both.
    ''' </summary>
    Private ReadOnly Property IGPFunction_ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Dim uidDEBrowser As UID
            Dim parameterarray As IArray
            Dim parameter As IGPParameterEdit

            uidDEBrowser = New UID
            Try
                ' This class id string is assigned below as the ControlCLSID of the field
                ' parameter and is used exactly as written.
                uidDEBrowser.Value = "{DA8EA070-AD53-11D5-A685-0008C711C8C1}"
                parameterarray = New ESRI.ArcGIS.esriSystem.Array

                '0 input dataset
                parameter = New GPParameter
                parameter.DataType = New GPFeatureLayerType
                parameter.Value = New GPFeatureLayer
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Input Dataset"
                parameter.Name = "input_dataset"
                parameter.Enabled = True
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterarray.Add(parameter)

                '1 field to index
                parameter = New GPParameter
                parameter.DataType = New FieldType
                parameter.Value = New Field
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Field to index"
                parameter.Enabled = True
                ' The dependency name must equal parameter 0's Name, which is how the field
                ' choices are drawn from the selected layer.
                parameter.AddDependency("input_dataset")
                parameter.Name = "field_to_index"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameter.ControlCLSID = uidDEBrowser
                parameterarray.Add(parameter)

                '2 Unique
                parameter = New GPParameter
                parameter.DataType = New GPBooleanType
                parameter.Value = New GPBoolean
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Unique"
                parameter.Enabled = True
                parameter.Name = "unique"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterarray.Add(parameter)

                '3 Ascending
                parameter = New GPParameter
                parameter.DataType = New GPBooleanType
                parameter.Value = New GPBoolean
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                parameter.DisplayName = "Ascending"
                parameter.Enabled = True
                parameter.Name = "ascending"
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                parameterarray.Add(parameter)

                '4 Output Feature Class
                parameter = New GPParameter
                parameter.DataType = New DEFeatureClassType
                parameter.Value = New DEFeatureClass
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                parameter.DisplayName = "Output Feature Class"
                parameter.Enabled = True
                parameter.Name = "out_feature_class"
                ' Derived means the user never supplies this value. Validate packs a clone of the
                ' input into it, so the output reports the same dataset that received the index.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                parameterarray.Add(parameter)

                Return parameterarray
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim i As Integer
        Dim pFClass As IFeatureClass = Nothing
        Dim gpMessage As IGPMessage
        Dim pGPMsgs As IGPMessages = New GPMessages
        Dim pInPRJParam As IGPParameter
        Dim pInFCValue As IGPValue
        Dim pParam As IGPParameter
        Dim uniName As String = String.Empty
        Dim pVariable As IGPMessages
        Try


            If pArray Is Nothing Then
                pArray = IGPFunction_ParameterInfo
            End If
            ' make sure the environments are set
            pGPMsgs = pGPUtilities.InternalValidate(pArray, paramvalues, updateValues, True, envMgr)

            For i = 0 To pArray.Count - 1
                pInPRJParam = pArray.Element(i)
                pParam = paramvalues.Element(i)
                pGPValue = pGPUtilities.UnpackGPValue(pParam)
                gpMessage = pGPMsgs.GetMessage(i)
                ' Empty values receive none of the extra checks below; only the framework's own
                ' messages apply to them.
                If pGPValue.IsEmpty = False Then
                    Select Case i
                        Case 0
                            ' The layer is decoded only when it exists. Otherwise pFClass stays
                            ' Nothing, and the field checks in case 1 are skipped.
                            If pGPUtilities.Exists(pGPValue) Then
                                Dim vrImport As String = pGPValue.GetAsText
                                If vrImport.Contains("%") Then vrImport = ET_Utils.ET_DecodeVars(vrImport)
                                Dim pQFilter As IQueryFilter = Nothing
                                pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQFilter)
                                ' Cloning gives the output parameter its own value object rather
                                ' than the same instance held by the input parameter.
                                Dim pClone As IClone = pGPValue
                                Dim pOutValue As IGPValue = pClone.Clone
                                Dim pDEtable As IDETable = pGPUtilities.DecodeDETable(pOutValue)
                                ' The clone is packed into the output only when it decodes to a
                                ' data element table.
                                If pDEtable IsNot Nothing Then
                                    Dim pOutPrj4 As IGPParameter = paramvalues.Element(4)
                                    pGPUtilities.PackGPValue(pOutValue, pOutPrj4)
                                End If
                            End If

                        Case 1
                            uniName = pGPValue.GetAsText
                            ' This depends on case 0 having run earlier in the same loop pass to
                            ' set pFClass. Since i counts upward from 0, that order is guaranteed
                            ' within one Validate call.
                            If pFClass IsNot Nothing Then
                                Dim intIndex As Integer
                                ' FindField returns -1 when no field has this name. For example, a
                                ' name missing from the class gives -1, and the framework message
                                ' for parameter 1 is replaced with error 2, "Field not found".
                                intIndex = pFClass.Fields.FindField(uniName)
                                If intIndex = -1 Then
                                    pGPMsgs.ReplaceError(i, 2, "Field not found")
                                    Exit Select
                                Else
                                    Dim vrAdds As IField = pFClass.Fields.Field(intIndex)
                                    ' Geometry fields are turned away first. After that, the
                                    ' length limit is applied: a field of length 80 passes, while
                                    ' one of length 81 gets the error.
                                    If vrAdds.Type = esriFieldType.esriFieldTypeGeometry Then
                                        pGPMsgs.ReplaceError(i, 2, "Use Add Spatial Index Tool instead")
                                        Exit Select
                                    ElseIf vrAdds.Length > 80 Then
                                        pGPMsgs.ReplaceError(i, 2, "Can not create index on fields with length greater than 80")
                                        Exit Select
                                    End If
                                End If
                            Else
                                Exit Select
                            End If

                        ' The two flags and the derived output receive no checks beyond the
                        ' framework's internal validation.
                        Case 2
                        'Optional
                        Case 3
                        'Optional
                        Case 4
                    End Select

                End If


            Next
            Return pGPMsgs
        Catch
            ' Any exception adds one error carrying VB.Err.Description to whatever messages were
            ' gathered before the failure, and those messages are still returned.
            pGPMsgs.AddError(2, "EH " & VB.Err.Description & " Validate")
            Return pGPMsgs
        End Try
    End Function

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim uniCheck, ascCheck, retValue As Boolean
        Dim uniCheckPar, ascCheckPar As IGPBoolean
        Dim uniName As String
        Dim pFClass As IFeatureClass = Nothing
        Dim pParam As IGPParameter
        Dim wsName, GPToolName, strMsg As String
        Try
            ' The runtime values become the shared parameter array, so every position read below
            ' comes from this call's input.
            pArray = paramvalues
            pParam = pArray.Element(0)
            pGPValue = pParam.Value
            ' A value can arrive wrapped as a variable, for example from a model. The same unwrap
            ' step is repeated for each parameter before its value is read.
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If

            Dim pQFilter As IQueryFilter = Nothing
            ' The layer is resolved to its feature class through the ByRef argument, and that
            ' class is what receives the index.
            pGPUtilities.DecodeFeatureLayer(pGPValue, pFClass, pQFilter)

            pParam = pArray.Element(1)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            uniName = pGPValue.GetAsText

            pParam = pArray.Element(2)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ' With Option Strict Off, this assignment is a runtime cast. A value that is not a
            ' GPBoolean would throw and end up in the Catch below.
            uniCheckPar = pGPValue
            uniCheck = uniCheckPar.Value

            pParam = pArray.Element(3)
            pGPValue = pParam.Value
            If TypeOf (pGPValue) Is IGPVariable Then
                pGPValue = pGPUtilities.UnpackGPValue(pGPValue)
            End If
            ascCheckPar = pGPValue
            ascCheck = ascCheckPar.Value

            ''Log file handling
            strMsg = "Check log file for details."
            GPToolName = IGPFunction_DisplayName
            wsName = "!Start"
            ' A start entry carrying the tool name is written before the work begins. One of the
            ' two branches below always follows it with an outcome entry and a separator line.
            ETLogs.ETO_WriteLogEntry(wsName, GPToolName, True)

            'run
            retValue = ZZFrom114.ET_AddAttributeIndex(pFClass, uniName, uniCheck, ascCheck)

            ' The return value is the only success signal from the indexing call. False adds a
            ' geoprocessing error and logs the error outcome, while True logs success without
            ' adding any message.
            If retValue = False Then
                message.AddError(2, "Error occured in " & GPToolName & strMsg)
                wsName = "!Error:"
                ETLogs.ETO_WriteLogEntry(wsName, GPToolName, True)
                wsName = "!--------------------------------------------"
                ETLogs.ETO_WriteLogEntry(wsName, "", False)
            Else
                wsName = "!Success:"
                ETLogs.ETO_WriteLogEntry(wsName, GPToolName, True)
                wsName = "!--------------------------------------------"
                ETLogs.ETO_WriteLogEntry(wsName, "", False)
            End If


        Catch
            ' An exception reports its description to the geoprocessing messages. If it happens
            ' after the start entry, no outcome entry or separator is written to the log.
            message.AddError(2, "Add Attribute Index error: " & VB.Err.Description)
        End Try
    End Sub

#End Region

  
End Class
