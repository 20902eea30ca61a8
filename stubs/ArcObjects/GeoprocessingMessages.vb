' Part of the plain stand-in for the ArcGIS host's ArcObjects API: geoprocessing messages.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>
    ''' ArcObjects' esriGPMessageType has further members, such as esriGPMessageTypeAbort, that this
    ''' stub lacks, so no message made here can be of those types.
    ''' </summary>
    Public Enum esriGPMessageType
        esriGPMessageTypeEmpty
        esriGPMessageTypeInformative
        esriGPMessageTypeWarning
        esriGPMessageTypeError
    End Enum

    Public Enum esriGPMessageSeverity
        esriGPMessageSeverityInfo
        esriGPMessageSeverityWarning
        esriGPMessageSeverityError
    End Enum

    Public Interface IGPMessage
        Property Type() As esriGPMessageType
        Property Description() As String
        Property ErrorCode() As Integer
        ReadOnly Property IsError() As Boolean
    End Interface

    Public Class GPMessage
        Implements IGPMessage
        Public Sub New()
        End Sub
        Public Sub New(ByVal type As esriGPMessageType, ByVal description As String, Optional ByVal errorCode As Integer = 0)
            Me.Type = type
            Me.Description = description
            Me.ErrorCode = errorCode
        End Sub
        Public Property Type() As esriGPMessageType Implements IGPMessage.Type
        Public Property Description() As String = "" Implements IGPMessage.Description
        Public Property ErrorCode() As Integer Implements IGPMessage.ErrorCode
        Public ReadOnly Property IsError() As Boolean Implements IGPMessage.IsError
            Get
                Return Type = esriGPMessageType.esriGPMessageTypeError
            End Get
        End Property
    End Class

    Public Interface IGPMessages
        ReadOnly Property Count() As Integer
        ReadOnly Property MaxSeverity() As esriGPMessageSeverity
        ''' <summary>The messages themselves: emptying the array empties the messages.</summary>
        ReadOnly Property Messages() As IArray
        Function GetMessage(ByVal index As Integer) As IGPMessage
        Sub AddError(ByVal errorCode As Integer, ByVal description As String)
        Sub AddWarning(ByVal description As String)
        Sub ReplaceError(ByVal index As Integer, ByVal errorCode As Integer, ByVal description As String)
        Sub ReplaceWarning(ByVal index As Integer, ByVal description As String)
        Sub ReplaceMessage(ByVal index As Integer, ByVal description As String)
        Sub Replace(ByVal index As Integer, ByVal message As IGPMessage)
    End Interface

    ''' <summary>The messages of a validation or a run; a Replace call overwrites the message at that index.</summary>
    Public Class GPMessages
        Implements IGPMessages
        Private ReadOnly m_Messages As New ESRI.ArcGIS.esriSystem.Array

        Public ReadOnly Property Count() As Integer Implements IGPMessages.Count
            Get
                Return m_Messages.Count
            End Get
        End Property

        Public ReadOnly Property MaxSeverity() As esriGPMessageSeverity Implements IGPMessages.MaxSeverity
            Get
                Dim eSeverity = esriGPMessageSeverity.esriGPMessageSeverityInfo
                For Each pMessage As IGPMessage In m_Messages.Items
                    If pMessage.IsError Then Return esriGPMessageSeverity.esriGPMessageSeverityError
                    If pMessage.Type = esriGPMessageType.esriGPMessageTypeWarning Then eSeverity = esriGPMessageSeverity.esriGPMessageSeverityWarning
                Next
                Return eSeverity
            End Get
        End Property

        Public ReadOnly Property Messages() As IArray Implements IGPMessages.Messages
            Get
                Return m_Messages
            End Get
        End Property

        Public Function GetMessage(ByVal index As Integer) As IGPMessage Implements IGPMessages.GetMessage
            Return m_Messages.Element(index)
        End Function

        ''' <summary>
        ''' Informative messages come in through this Friend method or through ReplaceMessage,
        ''' because IGPMessages here has no AddMessage, unlike the ArcObjects interface, which has
        ''' one.
        ''' </summary>
        Friend Sub Add(ByVal pMessage As IGPMessage)
            m_Messages.Add(pMessage)
        End Sub

        Public Sub AddError(ByVal errorCode As Integer, ByVal description As String) Implements IGPMessages.AddError
            m_Messages.Add(New GPMessage(esriGPMessageType.esriGPMessageTypeError, description, errorCode))
        End Sub

        Public Sub AddWarning(ByVal description As String) Implements IGPMessages.AddWarning
            m_Messages.Add(New GPMessage(esriGPMessageType.esriGPMessageTypeWarning, description))
        End Sub

        Public Sub ReplaceError(ByVal index As Integer, ByVal errorCode As Integer, ByVal description As String) Implements IGPMessages.ReplaceError
            m_Messages.Items(index) = New GPMessage(esriGPMessageType.esriGPMessageTypeError, description, errorCode)
        End Sub

        Public Sub ReplaceWarning(ByVal index As Integer, ByVal description As String) Implements IGPMessages.ReplaceWarning
            m_Messages.Items(index) = New GPMessage(esriGPMessageType.esriGPMessageTypeWarning, description)
        End Sub

        Public Sub ReplaceMessage(ByVal index As Integer, ByVal description As String) Implements IGPMessages.ReplaceMessage
            m_Messages.Items(index) = New GPMessage(esriGPMessageType.esriGPMessageTypeInformative, description)
        End Sub

        Public Sub Replace(ByVal index As Integer, ByVal message As IGPMessage) Implements IGPMessages.Replace
            m_Messages.Items(index) = message
        End Sub
    End Class

    Public Class GPMessagesClass
        Inherits GPMessages
    End Class

End Namespace
