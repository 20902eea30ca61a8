' Part of the plain stand-in for the ArcGIS host's ArcObjects API: tool names and the toolbox factory
' interface, which the host uses to list the toolbox and create its tools.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPFunctionFactory
        ReadOnly Property Name() As String
        ReadOnly Property [Alias]() As String
        ReadOnly Property CLSID() As UID
        Function GetFunction(ByVal Name As String) As IGPFunction
        Function GetFunctionName(ByVal Name As String) As IGPName
        Function GetFunctionNames() As IEnumGPName
        Function GetFunctionEnvironments() As IEnumGPEnvironment
    End Interface

    Public Interface IGPName
        Property Name() As String
        Property DisplayName() As String
        Property Category() As String
        Property Description() As String
        Property Factory() As IGPFunctionFactory
    End Interface

    Public Interface IGPFunctionName
        Inherits IGPName
    End Interface

    ''' <summary>A toolbox entry; Open creates its tool through the factory.</summary>
    Public Class GPFunctionNameClass
        Implements IGPFunctionName, IName
        Public Property Name As String Implements IGPName.Name
        Public Property DisplayName As String Implements IGPName.DisplayName
        Public Property Category As String Implements IGPName.Category
        Public Property Description As String Implements IGPName.Description
        Public Property Factory As IGPFunctionFactory Implements IGPName.Factory
        Public Function Open() As Object Implements IName.Open
            Return Factory.GetFunction(Name)
        End Function
    End Class

    Public Interface IEnumGPName
        Function [Next]() As IGPName
        Sub Reset()
    End Interface

    Public Class EnumGPName
        Implements IEnumGPName
        Private ReadOnly m_Names As New List(Of IGPName)
        Private m_Pos As Integer
        Public Sub Add(ByVal pName As IGPName)
            m_Names.Add(pName)
        End Sub
        Public Function [Next]() As IGPName Implements IEnumGPName.Next
            If m_Pos >= m_Names.Count Then Return Nothing
            m_Pos += 1
            Return m_Names(m_Pos - 1)
        End Function
        Public Sub Reset() Implements IEnumGPName.Reset
            m_Pos = 0
        End Sub
    End Class

    Public Interface IEnumGPEnvironment
        ''' <summary>
        ''' Only Reset is declared here; the library's IEnumGPEnvironment also has Next, which
        ''' returns each environment in turn and null after the last.
        ''' </summary>
        Sub Reset()
    End Interface

End Namespace
