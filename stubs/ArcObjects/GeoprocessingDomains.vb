' Part of the plain stand-in for the ArcGIS host's ArcObjects API: the domains that limit a parameter's values.
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IGPDomain
    End Interface

    Public Interface IGPCodedValueDomain
        Sub AddStringCode(ByVal Value As String, ByVal Name As String)
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>How GPUtilities.InternalValidate asks a domain about a value (a parameter value, a table cell or an IField).</summary>
    Friend Interface IGPDomainRule
        ''' <summary>Why the value is refused, or Nothing when it is accepted or the domain does not apply to it.</summary>
        Function Refusal(ByVal value As Object) As String
    End Interface

    Public Interface IGPFeatureClassDomain
        Sub AddType(ByVal geometryType As esriGeometryType)
    End Interface

    ''' <summary>Feature classes of the listed shape types; a layer's shape type is read from its dataset.</summary>
    Public Class GPFeatureClassDomain
        Implements IGPDomain, IGPFeatureClassDomain, IGPDomainRule
        Private ReadOnly m_Types As New List(Of esriGeometryType)

        Public Sub AddType(ByVal geometryType As esriGeometryType) Implements IGPFeatureClassDomain.AddType
            m_Types.Add(geometryType)
        End Sub

        Friend Function Refusal(ByVal value As Object) As String Implements IGPDomainRule.Refusal
            Dim pDataElement As IDEFeatureClass
            If TypeOf value Is GPFeatureLayer Then
                pDataElement = CType(value, GPFeatureLayer).DataElement()
            Else
                pDataElement = TryCast(value, IDEFeatureClass)
            End If
            If pDataElement Is Nothing OrElse CInt(pDataElement.ShapeType) = 0 Then Return Nothing
            If m_Types.Contains(pDataElement.ShapeType) Then Return Nothing
            Return "Invalid geometry type"
        End Function
    End Class

    Public Class GPFeatureClassDomainClass
        Inherits GPFeatureClassDomain
    End Class

    Public Interface IGPFieldDomain
        Sub AddType(ByVal fieldType As esriFieldType)
    End Interface

    ''' <summary>Fields of the listed field types.</summary>
    Public Class GPFieldDomain
        Implements IGPDomain, IGPFieldDomain, IGPDomainRule
        Private ReadOnly m_Types As New List(Of esriFieldType)

        Public Sub AddType(ByVal fieldType As esriFieldType) Implements IGPFieldDomain.AddType
            m_Types.Add(fieldType)
        End Sub

        Friend Function Refusal(ByVal value As Object) As String Implements IGPDomainRule.Refusal
            Dim pField = TryCast(value, IField)
            If pField Is Nothing OrElse m_Types.Contains(pField.Type) Then Return Nothing
            Return "Field " & pField.Name & " is of a type not allowed here"
        End Function
    End Class

    Public Class GPFieldDomainClass
        Inherits GPFieldDomain
    End Class

    ''' <summary>Values whose text is one of the codes; it says nothing about fields.</summary>
    Public Class GPCodedValueDomain
        Implements IGPDomain, IGPCodedValueDomain, IGPDomainRule
        Private ReadOnly m_Codes As New List(Of String)

        Public Sub AddStringCode(ByVal Value As String, ByVal Name As String) Implements IGPCodedValueDomain.AddStringCode
            m_Codes.Add(Value)
        End Sub

        Friend Function Refusal(ByVal value As Object) As String Implements IGPDomainRule.Refusal
            If TypeOf value Is IField OrElse Not TypeOf value Is IGPValue Then Return Nothing
            If m_Codes.Contains(CType(value, IGPValue).GetAsText()) Then Return Nothing
            Return "The value is not a member of " & String.Join(" | ", m_Codes)
        End Function
    End Class

    Public Class GPCodedValueDomainClass
        Inherits GPCodedValueDomain
    End Class

    Public Interface IGPCompositeDomain
        Sub AddDomain(ByVal pDomain As IGPDomain)
    End Interface

    ''' <summary>
    ''' A value must pass every domain in it that applies to it; in a value table, the cells of a
    ''' column pass the domain at the column's index (Nothing, or no domain there, takes any).
    ''' </summary>
    Public Class GPCompositeDomain
        Implements IGPDomain, IGPCompositeDomain, IGPDomainRule
        Private ReadOnly m_Domains As New List(Of IGPDomain)

        Public Sub AddDomain(ByVal pDomain As IGPDomain) Implements IGPCompositeDomain.AddDomain
            m_Domains.Add(pDomain)
        End Sub

        Friend Function Column(ByVal index As Integer) As IGPDomainRule
            Return If(index < m_Domains.Count, CType(m_Domains(index), IGPDomainRule), Nothing)
        End Function

        Friend Function Refusal(ByVal value As Object) As String Implements IGPDomainRule.Refusal
            For Each pDomain In m_Domains
                If pDomain Is Nothing Then Continue For
                Dim sRefusal = CType(pDomain, IGPDomainRule).Refusal(value)
                If sRefusal IsNot Nothing Then Return sRefusal
            Next
            Return Nothing
        End Function
    End Class

    Public Class GPCompositeDomainClass
        Inherits GPCompositeDomain
    End Class

    Public Interface IGPNumericDomain
        Property AllowEmpty() As Boolean
        Property LowLimit() As Double
        Property LowLimitInclusive() As Boolean
        Sub SetHighLimit(ByVal inclusive As Boolean, ByVal limit As Double)
    End Interface

    ''' <summary>
    ''' Numbers (GPDouble or GPLong values) between the limits, each inclusive or not; a limit that
    ''' was not set does not limit. AllowEmpty is kept: only values that are set reach a domain.
    ''' </summary>
    Public Class GPNumericDomain
        Implements IGPDomain, IGPNumericDomain, IGPDomainRule
        Private m_Low, m_High As Double?
        Private m_HighInclusive As Boolean = True

        Public Property AllowEmpty() As Boolean = True Implements IGPNumericDomain.AllowEmpty
        Public Property LowLimitInclusive() As Boolean = True Implements IGPNumericDomain.LowLimitInclusive

        Public Property LowLimit() As Double Implements IGPNumericDomain.LowLimit
            Get
                Return m_Low.GetValueOrDefault()
            End Get
            Set(ByVal value As Double)
                m_Low = value
            End Set
        End Property

        Public Sub SetHighLimit(ByVal inclusive As Boolean, ByVal limit As Double) Implements IGPNumericDomain.SetHighLimit
            m_High = limit
            m_HighInclusive = inclusive
        End Sub

        Friend Function Refusal(ByVal value As Object) As String Implements IGPDomainRule.Refusal
            Dim dValue As Double
            If TypeOf value Is IGPDouble Then
                dValue = CType(value, IGPDouble).Value
            ElseIf TypeOf value Is IGPLong Then
                dValue = CType(value, IGPLong).Value
            Else
                Return Nothing
            End If
            Dim bBelow = m_Low.HasValue AndAlso (dValue < m_Low.Value OrElse (dValue = m_Low.Value AndAlso Not LowLimitInclusive))
            Dim bAbove = m_High.HasValue AndAlso (dValue > m_High.Value OrElse (dValue = m_High.Value AndAlso Not m_HighInclusive))
            If Not (bBelow OrElse bAbove) Then Return Nothing
            Return "The value is out of the range from " & If(m_Low.HasValue, CStr(m_Low.Value), "") & " to " & If(m_High.HasValue, CStr(m_High.Value), "")
        End Function
    End Class

    Public Class GPNumericDomainClass
        Inherits GPNumericDomain
    End Class

End Namespace
