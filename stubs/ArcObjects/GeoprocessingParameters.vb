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
        ''' <summary>True when the value was changed (by the user) since it was last set on the parameter.</summary>
        ReadOnly Property Altered() As Boolean
    End Interface

    Public Interface IGPParameter2
        Inherits IGPParameter
    End Interface

    Public Interface IGPParameter3
        Inherits IGPParameter2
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

    Public Interface IGPParameterEdit3
        Inherits IGPParameterEdit
    End Interface

    ''' <summary>A tool parameter: its definition (data type, domain, direction, type, dependencies) and its value.</summary>
    Public Class GPParameter
        Implements IGPParameter3, IGPParameterEdit3
        Private ReadOnly m_Dependencies As IArray = New ESRI.ArcGIS.esriSystem.Array
        Private m_Value As IGPValue
        Private m_ValueText As String = ""

        Public Property Name() As String Implements IGPParameter.Name, IGPParameterEdit.Name
        Public Property DisplayName() As String Implements IGPParameter.DisplayName, IGPParameterEdit.DisplayName
        Public Property DataType() As IGPDataType Implements IGPParameter.DataType, IGPParameterEdit.DataType
        Public Property Domain() As IGPDomain Implements IGPParameter.Domain, IGPParameterEdit.Domain
        ''' <summary>Setting a value (the tool's own, or one it packs) takes its text as the unaltered one.</summary>
        Public Property Value() As IGPValue Implements IGPParameter.Value, IGPParameterEdit.Value
            Get
                Return m_Value
            End Get
            Set(ByVal value As IGPValue)
                m_Value = value
                m_ValueText = If(value Is Nothing, "", value.GetAsText())
            End Set
        End Property

        ''' <summary>
        ''' Altered is worked out here by comparing texts, so a value edited back to the text it had
        ''' when Value was last set reads as unaltered; in ArcGIS a parameter the user changed stays
        ''' altered until its value is emptied.
        ''' </summary>
        Public ReadOnly Property Altered() As Boolean Implements IGPParameter.Altered
            Get
                Return m_Value IsNot Nothing AndAlso m_Value.GetAsText() <> m_ValueText
            End Get
        End Property

        Public Property Direction() As esriGPParameterDirection Implements IGPParameter.Direction, IGPParameterEdit.Direction
        Public Property ParameterType() As esriGPParameterType Implements IGPParameter.ParameterType, IGPParameterEdit.ParameterType
        Public Property Enabled() As Boolean Implements IGPParameter.Enabled, IGPParameterEdit.Enabled
        ''' <summary>
        ''' The UID is only stored and nothing in this stub reads it, whereas in ArcGIS it names the
        ''' control that the tool dialog uses for the parameter.
        ''' </summary>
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
