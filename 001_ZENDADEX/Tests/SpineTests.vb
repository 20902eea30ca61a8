Imports System.IO
Imports NetTopologySuite.Features

''' <summary>The spine: the toolbox factory, the runner hand-off and the in-process calculations, as the host runs them.</summary>
Public Class SpineTests

    <Fact>
    Public Sub ToolboxListsTheBuiltToolsByTheirFactoryEntries()
        ' With no arguments the host prints the toolbox, one entry per line, with the entry's Name
        ' first and its display name after a tab, as the Buffer check shows.
        Dim r = RunHost()
        Assert.Equal(0, r.Code)
        ' Both line endings are split on, so the per-line check below works whichever one the host
        ' writes.
        Dim lines As String() = r.Output.Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains("LORBEVANBuffer" & vbTab & "Buffer" & vbTab, r.Output)
        Assert.Contains("LORBEVANCalculateArea" & vbTab, r.Output)
        ' A line starting with a tab would be an entry printed without a name.
        ' LORBEVANPointZMToPoint is expected to be absent because GetFunctionNames drops any entry
        ' whose Name matches no IGPFunction class.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith(vbTab) OrElse l.StartsWith("LORBEVANPointZMToPoint"))
    End Sub

    <Fact>
    Public Sub BufferHandsItsCommandToTheRunner()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "roads.shp"), {Line(Pt(0, 0), Pt(10, 0))})
        Dim sOut As String = Win(Path.Combine(sDir, "buffered.shp"))
        ' Arguments go in the host's order, with "#" for an optional value left unset.
        Dim r = RunnerCommand("LORBEVANBuffer", sIn, sOut, "50", "#", "false", "#", "#", "false")
        Assert.Equal(0, r.Code)
        ' The runner receives the tool name without its LORBEVAN prefix, "#" as an empty string
        ' and "false" as "False". The input arrives as the workspace folder in local form, joined
        ' by a backslash to the file name. The output path passes through unchanged.
        Assert.Equal({"Buffer", sDir & "\roads.shp", sOut, "50", "", "False", "", "", "False"}, r.Recorded)
    End Sub

    <Fact>
    Public Sub BufferRefusesNegativeDistanceNoDistanceAndAnExistingOutput()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(1, 1)})
        Dim sOut As String = Win(Path.Combine(sDir, "out.shp"))

        ' Each refusal leaves the runner's log empty, so these checks run in the host before any
        ' hand-off.
        Dim r = RunnerCommand("LORBEVANBuffer", sIn, sOut, "-5", "#", "false", "#", "#", "false")
        Assert.Equal(1, r.Code)
        Assert.Contains("Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)

        ' With both the distance and the distance field given as "#", there is no distance from
        ' either source.
        r = RunnerCommand("LORBEVANBuffer", sIn, sOut, "#", "#", "false", "#", "#", "false")
        Assert.Equal(1, r.Code)
        Assert.Contains("At least one of the parameters (Buffer Distance field or Buffer Distance) is required", r.Output)
        Assert.Empty(r.Recorded)

        Dim sExisting As String = WriteShapefile(Path.Combine(sDir, "old.shp"), {PointAt(2, 2)})
        ' Without --overwrite, an existing output only gets a message and nothing runs; the exit
        ' code is not checked here.
        r = RunnerCommand("LORBEVANBuffer", sIn, sExisting, "5", "#", "false", "#", "#", "false")
        Assert.Contains("exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)
        ' --overwrite comes ahead of the tool name, and the host then removes the old output
        ' before the hand-off.
        r = RunnerCommand("--overwrite", "LORBEVANBuffer", sIn, sExisting, "5", "#", "false", "#", "#", "false")
        Assert.Contains("exists. It will be overwritten", r.Output)
        ' File.Exists needs the file system's form of the path, hence Local.
        Assert.False(File.Exists(Local(sExisting)))
        Assert.Equal("Buffer", r.Recorded(0))
    End Sub

    <Fact>
    Public Sub ClipHandsItsCommandToTheRunner()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "parcels.shp"), {Square(0, 0, 10)})
        Dim sClip As String = WriteShapefile(Path.Combine(sDir, "area.shp"), {Square(5, 5, 10)})
        Dim sOut As String = Win(Path.Combine(sDir, "clipped.shp"))
        Dim r = RunnerCommand("LORBEVANClip", sIn, sClip, sOut)
        Assert.Equal(0, r.Code)
        ' Clip reaches the runner under the command name ClipSingle.
        Assert.Equal({"ClipSingle", sDir & "\parcels.shp", sDir & "\area.shp", sOut}, r.Recorded)
    End Sub

    <Fact>
    Public Sub ReleaseLicenseIsRefusedByTheRunner()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(1, 1)})
        ' ReleaseLicense ends with exit code 1 and its error message, and the runner is never
        ' reached.
        Dim r = RunnerCommand("LORBEVANReleaseLicense", sIn)
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in ReleaseLicense", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub CalculateAreaWritesEachPolygonsAreaInTheChosenUnit()
        Dim sDir As String = NewFolder()
        ' The squares sit at easting 500000 in UTM zone 33N, so units are metres: sides of 100 and
        ' 200 give 10000 and 40000 square metres, and the empty polygon gives 0.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "fields.shp"), {Square(500000, 0, 100), Square(500000, 1000, 200), EmptyPolygon()}, UTM33N)
        Dim r = RunHost("LORBEVANCalculateArea", sIn, "#", "Square Meters", "AREA", "#")
        Assert.Equal(0, r.Code)
        ' AREA does not exist yet, so the tool warns and adds it.
        Assert.Contains("Warning: Field not found. New field will be created.", r.Output)
        Assert.Equal({10000.0, 40000.0, 0.0}, ReadColumn(sIn, "AREA").Select(Function(v) CDbl(v)))

        ' The same file gets a new field: 10000 square metres is 1 hectare and 40000 is 4, and
        ' rounding to four places absorbs floating-point error.
        r = RunHost("LORBEVANCalculateArea", sIn, "#", "Hectares", "HA", "#")
        Assert.Equal(0, r.Code)
        Assert.Equal({1.0, 4.0, 0.0}, ReadColumn(sIn, "HA").Select(Function(v) Math.Round(CDbl(v), 4)))
    End Sub

    <Fact>
    Public Sub CalculateLengthWritesEachLinesLengthInTheChosenUnit()
        Dim sDir As String = NewFolder()
        ' The first line is the hypotenuse of a 300-400 triangle, 500 m or 0.5 km. The second runs
        ' 1500 m north then 2000 m east, 3.5 km in all.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "rivers.shp"), {Line(Pt(500000, 0), Pt(500300, 400)), Line(Pt(500000, 0), Pt(500000, 1500), Pt(502000, 1500))}, UTM33N)
        Dim r = RunHost("LORBEVANCalculateLength", sIn, "#", "Kilometers", "LEN", "#")
        Assert.Equal(0, r.Code)
        Assert.Equal({0.5, 3.5}, ReadColumn(sIn, "LEN").Select(Function(v) Math.Round(CDbl(v), 4)))
    End Sub

    <Fact>
    Public Sub CalculateWritesTheTasksGeometryFields()
        Dim sDir As String = NewFolder()
        ' The line is 30 long, so its midpoint lies 15 along it: 5 up the second segment, at (10,
        ' 5). That gives ET_XMiddle 10 and ET_YMiddle 5.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "lines.shp"), {Line(Pt(0, 0), Pt(10, 0), Pt(10, 20))})
        Dim r = RunHost("LORBEVANCalculate", sIn, "XYMiddle")
        Assert.Equal(0, r.Code)
        Assert.Equal(10.0, CDbl(ReadColumn(sIn, "ET_XMiddle")(0)))
        Assert.Equal(5.0, CDbl(ReadColumn(sIn, "ET_YMiddle")(0)))

        Dim sPolys As String = WriteShapefile(Path.Combine(sDir, "polys.shp"), {Square(0, 0, 4)})
        ' The centre of a 4-by-4 square at the origin is (2, 2).
        r = RunHost("LORBEVANCalculate", sPolys, "XYCenter")
        Assert.Equal(0, r.Code)
        Assert.Equal(2.0, CDbl(ReadColumn(sPolys, "ET_XCenter")(0)))
    End Sub

    <Fact>
    Public Sub CalculationsRefuseWhatTheirCodeChecks()
        Dim sDir As String = NewFolder()
        Dim sPts As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(1, 1)})
        ' Area is not a task for a point dataset, so the run fails with exit code 1.
        Dim r = RunHost("LORBEVANCalculate", sPts, "Area")
        Assert.Equal(1, r.Code)
        Assert.Contains("Incorrect task for the selected dataset", r.Output)

        Dim sWgs As String = WriteShapefile(Path.Combine(sDir, "geo.shp"), {Square(10, 50, 1)}, WGS84)
        ' For geographic WGS84 coordinates the tool warns that the area will be in decimal
        ' degrees; only the message is checked.
        r = RunHost("LORBEVANCalculateArea", sWgs, "#", "Square Meters", "AREA", "#")
        Assert.Contains("the results for the Area will be in decimal degrees", r.Output)

        ' A polyline shapefile with no features makes Calculate Length fail with exit code 1.
        r = RunHost("LORBEVANCalculateLength", EmptyShapefile(Path.Combine(sDir, "none.shp"), NetTopologySuite.IO.Esri.ShapeType.PolyLine), "#", "Meters", "LEN", "#")
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Calculate Length function No features found", r.Output)
    End Sub
End Class
