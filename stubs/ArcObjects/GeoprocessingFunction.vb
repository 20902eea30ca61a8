' Part of the plain stand-in for the ArcGIS host's ArcObjects API: the tool interface, environment and GPUtilities.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPFunction
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property FullName() As IName
        ReadOnly Property HelpContext() As Integer
        ReadOnly Property HelpFile() As String
        ReadOnly Property MetadataFile() As String
        ReadOnly Property DialogCLSID() As UID
        ReadOnly Property ParameterInfo() As IArray
        Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Function IsLicensed() As Boolean
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Public Interface IGPToolBackground
        Property CanRunInBackground() As Boolean
    End Interface

    Public Interface IGPEnvironmentManager
    End Interface

    Public Interface IGeoProcessorSettings
        Property OverwriteOutput() As Boolean
    End Interface

    ''' <summary>The geoprocessing environment a host hands to Validate and Execute.</summary>
    Public Class GPEnvironmentManager
        Implements IGPEnvironmentManager, IGeoProcessorSettings
        Public Property OverwriteOutput() As Boolean Implements IGeoProcessorSettings.OverwriteOutput
    End Class

    Public Interface IGPVariableManager
        Function Find(ByVal Name As String) As IGPVariable
    End Interface

    ''' <summary>Holds no model variables (there is no ModelBuilder here), so Find finds none.</summary>
    Friend Class GPVariableManager
        Implements IGPVariableManager
        Public Function Find(ByVal Name As String) As IGPVariable Implements IGPVariableManager.Find
            Return Nothing
        End Function
    End Class

    Public Interface IGPUtilities
        Function InternalValidate(ByVal paramInfo As IArray, ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal validateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Function UnpackGPValue(ByVal pValue As Object) As IGPValue
        Sub PackGPValue(ByVal pValue As IGPValue, ByVal pParam As IGPParameter)
        Sub DecodeFeatureLayer(ByVal pValue As IGPValue, ByRef pFeatureClass As IFeatureClass, ByRef pQueryFilter As IQueryFilter)
        Function DecodeDETable(ByVal pValue As IGPValue) As IDETable
        Function Exists(ByVal pValue As IGPValue) As Boolean
        Sub Delete(ByVal pValue As IGPValue)
        Function IsDatasetType(ByVal pValue As IGPValue) As Boolean
    End Interface

    Public Interface IGPUtilities2
        Inherits IGPUtilities
        ReadOnly Property VariableManager() As IGPVariableManager
    End Interface

    Public Interface IGPUtilities3
        Inherits IGPUtilities2
    End Interface

    ''' <summary>Checks, unpacks, opens and deletes the datasets that parameter values name.</summary>
    Public Class GPUtilities
        Implements IGPUtilities3

        Public ReadOnly Property VariableManager() As IGPVariableManager Implements IGPUtilities2.VariableManager
            Get
                Return New GPVariableManager
            End Get
        End Property

        ''' <summary>
        ''' One message per parameter, in order: an error when a required value is missing, an
        ''' input dataset does not exist, a field is not in the dataset its parameter depends on, or
        ''' a value (or a value table cell) is outside the parameter's domain; otherwise an empty
        ''' message.
        ''' </summary>
        Public Function InternalValidate(ByVal paramInfo As IArray, ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal validateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPUtilities.InternalValidate
            Dim pMessages As New GPMessages
            If paramInfo Is Nothing Then paramInfo = paramValues
            For i As Integer = 0 To paramValues.Count - 1
                Dim pInfo As IGPParameter = paramInfo.Element(i)
                Dim pValue As IGPValue = UnpackGPValue(paramValues.Element(i))
                Dim sError As String = Nothing
                If pValue Is Nothing OrElse pValue.IsEmpty() Then
                    If pInfo.ParameterType = esriGPParameterType.esriGPParameterTypeRequired Then sError = "Value is required"
                ElseIf validateValues Then
                    sError = CheckValue(pInfo, pValue, paramValues)
                End If
                pMessages.Add(If(sError Is Nothing, New GPMessage, New GPMessage(esriGPMessageType.esriGPMessageTypeError, pInfo.DisplayName & ": " & sError)))
            Next
            Return pMessages
        End Function

        Private Function CheckValue(ByVal pInfo As IGPParameter, ByVal pValue As IGPValue, ByVal paramValues As IArray) As String
            Dim pDataset = TryCast(pValue, IGPDatasetValue)
            If pDataset IsNot Nothing AndAlso pInfo.Direction = esriGPParameterDirection.esriGPParameterDirectionInput AndAlso Not pDataset.Exists() Then
                Return "Dataset " & pValue.GetAsText() & " does not exist or is not supported"
            End If
            Dim pDomain = TryCast(pInfo.Domain, IGPDomainRule)
            Dim pTable = TryCast(pValue, IGPValueTable)
            If pTable Is Nothing Then Return CheckCell(pInfo, pDomain, pValue, paramValues)
            For r As Integer = 0 To pTable.RecordCount - 1
                For c As Integer = 0 To CType(pTable, GPValueTable).ColumnCount - 1
                    Dim pCell As IGPValue = pTable.GetValue(r, c)
                    If Not pCell.IsEmpty() Then
                        Dim pCellDomain As IGPDomainRule = If(TypeOf pDomain Is GPCompositeDomain, CType(pDomain, GPCompositeDomain).Column(c), pDomain)
                        Dim sError = CheckCell(pInfo, pCellDomain, pCell, paramValues)
                        If sError IsNot Nothing Then Return sError
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>A field value is looked up in the fields of the dataset its parameter depends on.</summary>
        Private Function CheckCell(ByVal pInfo As IGPParameter, ByVal pDomain As IGPDomainRule, ByVal pValue As IGPValue, ByVal paramValues As IArray) As String
            Dim pMember As Object = pValue
            If TypeOf pValue Is IField Then
                Dim pFields As IFields = DependencyFields(pInfo, paramValues)
                If pFields Is Nothing Then Return Nothing
                Dim iField As Integer = pFields.FindField(pValue.GetAsText())
                If iField = -1 Then Return "Field " & pValue.GetAsText() & " does not exist within table"
                pMember = pFields.Field(iField)
            End If
            If pDomain Is Nothing Then Return Nothing
            Return pDomain.Refusal(pMember)
        End Function

        Private Function DependencyFields(ByVal pInfo As IGPParameter, ByVal paramValues As IArray) As IFields
            Dim pDependencies As IArray = pInfo.Dependencies
            For d As Integer = 0 To pDependencies.Count - 1
                For i As Integer = 0 To paramValues.Count - 1
                    Dim pParam As IGPParameter = paramValues.Element(i)
                    If pParam.Name = CStr(pDependencies.Element(d)) Then
                        Dim pValue = UnpackGPValue(pParam)
                        If pValue Is Nothing OrElse pValue.IsEmpty() Then Return Nothing
                        Dim pTable As IDETable = DecodeDETable(pValue)
                        If pTable IsNot Nothing Then Return pTable.Fields
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>The value of a parameter, or of a variable, or the value itself.</summary>
        Public Function UnpackGPValue(ByVal pValue As Object) As IGPValue Implements IGPUtilities.UnpackGPValue
            If TypeOf pValue Is IGPParameter Then pValue = CType(pValue, IGPParameter).Value
            If TypeOf pValue Is IGPVariable Then Return CType(pValue, IGPVariable).Value
            Return CType(pValue, IGPValue)
        End Function

        Public Sub PackGPValue(ByVal pValue As IGPValue, ByVal pParam As IGPParameter) Implements IGPUtilities.PackGPValue
            CType(pParam, IGPParameterEdit).Value = pValue
        End Sub

        ''' <summary>Opens the feature class the value names; there is no layer filter, so the query filter is Nothing.</summary>
        Public Sub DecodeFeatureLayer(ByVal pValue As IGPValue, ByRef pFeatureClass As IFeatureClass, ByRef pQueryFilter As IQueryFilter) Implements IGPUtilities.DecodeFeatureLayer
            pFeatureClass = GPDatasets.OpenFeatureClass(GPDatasets.PathOf(pValue))
            pQueryFilter = Nothing
        End Sub

        ''' <summary>
        ''' The data element describing the dataset: a feature class value is its own; a layer's
        ''' is kept in the layer (so edits to it travel with the layer), or Nothing when the dataset
        ''' does not exist.
        ''' </summary>
        Public Function DecodeDETable(ByVal pValue As IGPValue) As IDETable Implements IGPUtilities.DecodeDETable
            If TypeOf pValue Is IDETable Then Return CType(pValue, IDETable)
            If TypeOf pValue Is GPFeatureLayer Then Return CType(pValue, GPFeatureLayer).DataElement()
            Return Nothing
        End Function

        Public Function Exists(ByVal pValue As IGPValue) As Boolean Implements IGPUtilities.Exists
            Dim pDataset = TryCast(pValue, IGPDatasetValue)
            If pDataset Is Nothing Then Return False
            Return pDataset.Exists()
        End Function

        Public Sub Delete(ByVal pValue As IGPValue) Implements IGPUtilities.Delete
            GPDatasets.Delete(GPDatasets.PathOf(pValue))
        End Sub

        ''' <summary>True for a value that is a dataset itself (a data element), not a layer or a plain value.</summary>
        Public Function IsDatasetType(ByVal pValue As IGPValue) As Boolean Implements IGPUtilities.IsDatasetType
            Return TypeOf pValue Is IDataElement
        End Function

    End Class

    Public Class GPUtilitiesClass
        Inherits GPUtilities
    End Class

End Namespace
