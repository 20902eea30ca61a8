Imports System.IO
Imports Microsoft.Win32
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries

''' <summary>
''' What the tests share: a private settings folder with a TempPath (so no log write reaches a
''' MsgBox), the runner stand-in beside the tests registered as InstallPath, small shapefiles, and
''' the host's own entry point.
''' </summary>
Public Module TestKit
    Public ReadOnly BinDir As String = Path.GetDirectoryName(GetType(TestKit).Assembly.Location)
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ZENDADEXTests_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Geo As New GeometryFactory

    Public Const WGS84 As String = "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    Public Const UTM33N As String = "PROJCS[""WGS_1984_UTM_Zone_33N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",15.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "temp"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Dim sCfg As String = Path.Combine(Root, "data", "MiviLin", "VelriVan")
        Directory.CreateDirectory(sCfg)
        File.WriteAllText(Path.Combine(sCfg, "CYVOVO_data.cfg"), "TempPath=" & Path.Combine(Root, "temp") & vbLf)
        Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\MiviLin\ETGeoWizards")
            oKey.SetValue("InstallPath", BinDir)
        End Using
    End Sub

    ''' <summary>A new empty folder for one test's data.</summary>
    Public Function NewFolder() As String
        Dim sDir As String = Path.Combine(Root, Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Public Function Pt(ByVal x As Double, ByVal y As Double) As Coordinate
        Return New Coordinate(x, y)
    End Function

    Public Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As Geometry
        Return Geo.CreatePolygon({Pt(x, y), Pt(x, y + size), Pt(x + size, y + size), Pt(x + size, y), Pt(x, y)})
    End Function

    Public Function EmptyPolygon() As Geometry
        Return Geo.CreatePolygon()
    End Function

    Public Function Line(ParamArray pts As Coordinate()) As Geometry
        Return Geo.CreateLineString(pts)
    End Function

    Public Function PointAt(ByVal x As Double, ByVal y As Double) As Geometry
        Return Geo.CreatePoint(Pt(x, y))
    End Function

    ''' <summary>Writes a shapefile (returned in the tools' path form) of the geometries, each with an ID attribute and the given extra attributes.</summary>
    Public Function WriteShapefile(ByVal sPath As String, ByVal geoms As Geometry(), Optional ByVal prj As String = Nothing, Optional ByVal attrs As Func(Of Integer, AttributesTable) = Nothing) As String
        Dim features As New List(Of IFeature)
        For i As Integer = 0 To geoms.Length - 1
            Dim table As AttributesTable = If(attrs Is Nothing, New AttributesTable, attrs(i))
            If Not table.Exists("ID") Then table.Add("ID", i + 1)
            features.Add(New Feature(geoms(i), table))
        Next
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(features, sPath, prj)
        Return Win(sPath)
    End Function

    ''' <summary>Writes a shapefile of that type with no features (returned in the tools' path form).</summary>
    Public Function EmptyShapefile(ByVal sPath As String, ByVal type As NetTopologySuite.IO.Esri.ShapeType) As String
        Using w = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(sPath, New NetTopologySuite.IO.Esri.Shapefiles.Writers.ShapefileWriterOptions(type, New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field("ID")))
        End Using
        Return Win(sPath)
    End Function

    ''' <summary>The path as the tools take it: they split paths on backslashes (MONO_IOMAP=all maps them back).</summary>
    Public Function Win(ByVal sPath As String) As String
        Return sPath.Replace("/", "\")
    End Function

    ''' <summary>The file system's form of a path in the tools' form.</summary>
    Public Function Local(ByVal sPath As String) As String
        Return sPath.Replace("\", "/")
    End Function

    ''' <summary>The values of one .dbf column, in record order.</summary>
    Public Function ReadColumn(ByVal sPath As String, ByVal sField As String) As List(Of Object)
        Dim values As New List(Of Object)
        For Each f As IFeature In NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Local(sPath))
            values.Add(f.Attributes(sField))
        Next
        Return values
    End Function

    ''' <summary>Runs the host with these arguments; returns its exit code and what it printed.</summary>
    Public Function RunHost(ParamArray args As String()) As (Code As Integer, Output As String)
        Dim oldOut As TextWriter = Console.Out
        Dim writer As New StringWriter
        Console.SetOut(writer)
        Try
            Dim code As Integer = ZENDADEX.Host.Program.Main(args)
            Return (code, writer.ToString)
        Finally
            Console.SetOut(oldOut)
        End Try
    End Function

    ''' <summary>RunnerCommand for one tool and its arguments, with --overwrite when asked.</summary>
    Public Function Run(ByVal sTool As String, ByVal args As String(), Optional ByVal bOverwrite As Boolean = False) As (Code As Integer, Output As String, Recorded As String())
        Dim all As New List(Of String)
        If bOverwrite Then all.Add("--overwrite")
        all.Add(sTool)
        all.AddRange(args)
        Return RunnerCommand(all.ToArray())
    End Function

    ''' <summary>Runs a tool through the host and returns the command the runner stand-in recorded ("" when none).</summary>
    Public Function RunnerCommand(ParamArray args As String()) As (Code As Integer, Output As String, Recorded As String())
        Dim sLog As String = Path.Combine(BinDir, "CYVOVORun.log")
        If File.Exists(sLog) Then File.Delete(sLog)
        Dim r = RunHost(args)
        Dim recorded As String() = If(File.Exists(sLog), File.ReadAllText(sLog).TrimEnd(ControlChars.Lf).Split(ControlChars.Tab), New String() {})
        Return (r.Code, r.Output, recorded)
    End Function
End Module
