' Part of the plain stand-in for the ArcGIS host's ArcObjects API: tool parameters.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Enum esriGPParameterDirection
        esriGPParameterDirectionInput
        esriGPParameterDirectionOutput
    End Enum

    Public Enum esriGPParameterType
        esriGPParameterTypeRequired
        esriGPParameterTypeOptional
        esriGPParameterTypeDerived
    End Enum

    Public Interface IGPParameter
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property DataType() As IGPDataType
        ReadOnly Property Domain() As IGPDomain
        ReadOnly Property Value() As IGPValue
        ReadOnly Property Direction() As esriGPParameterDirection
        ReadOnly Property ParameterType() As esriGPParameterType
        ReadOnly Property Enabled() As Boolean
        ''' <summary>The names of the parameters this one depends on.</summary>
        ReadOnly Property Dependencies() As IArray
    End Interface

    Public Interface IGPParameterEdit
        Property Name() As String
        Property DisplayName() As String
        Property DataType() As IGPDataType
        Property Domain() As IGPDomain
        Property Value() As IGPValue
        Property Direction() As esriGPParameterDirection
        Property ParameterType() As esriGPParameterType
        Property Enabled() As Boolean
        Property ControlCLSID() As UID
        Sub AddDependency(ByVal Name As String)
    End Interface

    ''' <summary>A tool parameter: its definition (data type, domain, direction, type, dependencies) and its value.</summary>
    Public Class GPParameter
        Implements IGPParameter, IGPParameterEdit
        Private ReadOnly m_Dependencies As IArray = New ESRI.ArcGIS.esriSystem.Array

        Public Property Name() As String Implements IGPParameter.Name, IGPParameterEdit.Name
        Public Property DisplayName() As String Implements IGPParameter.DisplayName, IGPParameterEdit.DisplayName
        Public Property DataType() As IGPDataType Implements IGPParameter.DataType, IGPParameterEdit.DataType
        Public Property Domain() As IGPDomain Implements IGPParameter.Domain, IGPParameterEdit.Domain
        Public Property Value() As IGPValue Implements IGPParameter.Value, IGPParameterEdit.Value
        Public Property Direction() As esriGPParameterDirection Implements IGPParameter.Direction, IGPParameterEdit.Direction
        Public Property ParameterType() As esriGPParameterType Implements IGPParameter.ParameterType, IGPParameterEdit.ParameterType
        Public Property Enabled() As Boolean Implements IGPParameter.Enabled, IGPParameterEdit.Enabled
        Public Property ControlCLSID() As UID Implements IGPParameterEdit.ControlCLSID

        Public ReadOnly Property Dependencies() As IArray Implements IGPParameter.Dependencies
            Get
                Return m_Dependencies
            End Get
        End Property

        Public Sub AddDependency(ByVal Name As String) Implements IGPParameterEdit.AddDependency
            m_Dependencies.Add(Name)
        End Sub
    End Class

    Public Class GPParameterClass
        Inherits GPParameter
    End Class

End Namespace
