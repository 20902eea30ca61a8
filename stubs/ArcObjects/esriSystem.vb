' Part of the plain stand-in for the ArcGIS host's ArcObjects API: esriSystem (arrays, UIDs, cloning, names, cancel tracking, licence info, message severities).

Namespace ESRI.ArcGIS.esriSystem

    Public Interface IArray
        ReadOnly Property Count() As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Clear()
    End Interface

    ''' <summary>An ordered list of objects, e.g. a tool's parameters.</summary>
    Public Class Array
        Implements IArray
        Private ReadOnly m_Items As New System.Collections.Generic.List(Of Object)
        ''' <summary>The elements themselves, for the stand-in's own collections built on an array.</summary>
        Friend ReadOnly Property Items() As System.Collections.Generic.List(Of Object)
            Get
                Return m_Items
            End Get
        End Property
        Public ReadOnly Property Count() As Integer Implements IArray.Count
            Get
                Return m_Items.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_Items(index)
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            m_Items.Add(unk)
        End Sub
        Public Sub Clear() Implements IArray.Clear
            m_Items.Clear()
        End Sub
    End Class

    Public Class ArrayClass
        Inherits Array
    End Class

    Public Enum esriMessageSeverity
        esriMessageSeverityInfo = 0
        esriMessageSeverityWarning = 1
        esriMessageSeverityError = 2
    End Enum

    Public Interface ISet
        Sub Reset()
        Function [Next]() As Object
    End Interface

    ''' <summary>A collection walked with Reset and Next; nothing here fills one, so it is empty.</summary>
    Public Class SetClass
        Implements ISet
        Public Sub Reset() Implements ISet.Reset
        End Sub
        Public Function [Next]() As Object Implements ISet.Next
            Return Nothing
        End Function
    End Class

    Public Interface IUID
        Property Value() As Object
        Sub Generate()
    End Interface

    ''' <summary>A unique identifier, held as its "{...}" text.</summary>
    Public Class UID
        Implements IUID
        Public Property Value() As Object Implements IUID.Value
        Public Sub Generate() Implements IUID.Generate
            Value = System.Guid.NewGuid().ToString("B").ToUpperInvariant()
        End Sub
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface ITrackCancel
    End Interface

    ''' <summary>The cancel tracker a host hands to a tool's Execute.</summary>
    Public Class CancelTracker
        Implements ITrackCancel
    End Class

    Public Interface ILicenseInformation
    End Interface

    Public Interface IAoInitialize
        Function InitializedProduct() As Integer
    End Interface

    ''' <summary>No ArcGIS product is ever initialized here, so the product code is 0.</summary>
    Public Class AoInitializeClass
        Implements IAoInitialize, ILicenseInformation
        Public Function InitializedProduct() As Integer Implements IAoInitialize.InitializedProduct
            Return 0
        End Function
    End Class

End Namespace
