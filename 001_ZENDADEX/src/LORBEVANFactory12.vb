Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The toolbox's function factory: CreateFunctionNames gives each entry, and a tool is the class
''' of this assembly whose name is the entry's Name.
''' </summary>
<Guid("5E0D7C31-2A48-4F6B-9C1E-7B3A2D9F0E12"), ProgId("ZENDADEX.LORBEVANFactory12"), ComVisible(True)>
Public Class LORBEVANFactory12
    Implements IGPFunctionFactory

    ''' <summary>
    ''' GetFunctionName and GetFunctionNames probe every entry number from 0 through this value,
    ''' inclusive.
    ''' </summary>
    Private Const LastIndex As Integer = 156

    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        Get
            Return "ZENDADEX"
        End Get
    End Property

    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.Alias
        Get
            Return "ZENDADEX"
        End Get
    End Property

    Public ReadOnly Property CLSID() As UID Implements IGPFunctionFactory.CLSID
        Get
            Dim pUID As UID = New UIDClass
            ' The CLSID is the class's Guid attribute in upper case, wrapped in braces.
            pUID.Value = "{" & GetType(LORBEVANFactory12).GUID.ToString.ToUpper & "}"
            Return pUID
        End Get
    End Property

    ''' <summary>The tool class of this name, or Nothing when there is none.</summary>
    Private Shared Function ToolType(ByVal Name As String) As Type
        ' The Name must match a class name in the ZENDADEX namespace exactly. Passing False makes
        ' a missing type return Nothing instead of throwing.
        Dim pType As Type = GetType(LORBEVANFactory12).Assembly.GetType("ZENDADEX." & Name, False)
        ' A class of that name that does not implement IGPFunction counts as no tool.
        If pType Is Nothing OrElse Not GetType(IGPFunction).IsAssignableFrom(pType) Then Return Nothing
        Return pType
    End Function

    Public Function GetFunction(ByVal Name As String) As IGPFunction Implements IGPFunctionFactory.GetFunction
        Dim pType As Type = ToolType(Name)
        If pType Is Nothing Then Return Nothing
        ' Each call builds a new instance, which needs a public parameterless constructor.
        Return CType(Activator.CreateInstance(pType), IGPFunction)
    End Function

    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        ' Unlike GetFunctionNames, this returns a matching entry even when no tool class has its
        ' name.
        For i As Integer = 0 To LastIndex
            Dim pName As IGPName = CType(CreateFunctionNames(i), IGPName)
            If pName IsNot Nothing AndAlso pName.Name = Name Then Return pName
        Next
        Return Nothing
    End Function

    Public Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        Dim pNames As New EnumGPName
        For i As Integer = 0 To LastIndex
            Dim pName As IGPName = CType(CreateFunctionNames(i), IGPName)
            ' Entries without a tool class are left out, so the listing shows only tools that
            ' GetFunction can build.
            If pName IsNot Nothing AndAlso ToolType(pName.Name) IsNot Nothing Then pNames.Add(pName)
        Next
        Return pNames
    End Function

    Public Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        Return Nothing
    End Function
End Class
