Imports System.IO
Imports ESRI.ArcGIS.Geoprocessing
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries

''' <summary>
''' Runner tools Multipoints To Points … Polygons To Maximum Inscribed Circles, as the host runs
''' them: the command each tool hands to the runner, and the rules its Validate and Execute check.
''' </summary>
Public Class RunnerToolsFromMultipointsToPointsTests
    ''' <summary>
    ''' A geographic system other than WGS84. It goes on the reference dataset to trigger the
    ''' coordinate-system refusal.
    ''' </summary>
    Private Const ETRS89 As String = "GEOGCS[""GCS_ETRS_1989"",DATUM[""D_ETRS_1989"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
    ''' <summary>
    ''' Used only to build the multipoint input.
    ''' </summary>
    Private Shared ReadOnly Geo As New GeometryFactory

    ''' <summary>One valid run of a tool on shapefiles written into sDir: the host's arguments, which of them is the output, and the command the runner should record.</summary>
    Private Shared Function ValidJob(ByVal sTool As String, ByVal sDir As String) As (Args As String(), Out As Integer, Expected As String())
        Dim sOut As String = Win(Path.Combine(sDir, "out.shp"))
        ' Every call writes all three input files, even for tools that read only one. P, L and G
        ' are the paths as the recorded command should show them.
        Dim sPts As String = WritePoints(sDir), sLines As String = WriteLines(sDir), sPolys As String = WritePolygons(sDir)
        Dim P As String = sDir & "\pts.shp", L As String = sDir & "\lines.shp", G As String = sDir & "\polys.shp"
        ' Out is the output's index in Args: 0 for the grid tools, which take no input layer, and
        ' 2 for tools with a reference dataset. Every other tool uses 1.
        Select Case sTool
            Case "LORBEVANMultipointsToPoints"
                Dim sMulti As String = WriteShapefile(Path.Combine(sDir, "mpts.shp"), {Geo.CreateMultiPointFromCoords({Pt(1, 1), Pt(2, 2)})})
                Return ({sMulti, sOut, "true", "false"}, 1, {"MultipointsToPoints", sDir & "\mpts.shp", sOut, "True", "False"})
            Case "LORBEVANNearFeature"
                Return ({sPts, sLines, sOut, "5", "false"}, 2, {"NearFeature", P, L, sOut, "5", "False"})
            Case "LORBEVANOrderFields"
                Return ({sPts, sOut, "NAME;GRP"}, 1, {"OrderFields", P, sOut, "NAME;GRP"})
            Case "LORBEVANPartitionPolygons"
                Return ({sPolys, sLines, sOut}, 2, {"PartitionPolygonsWithPolylines", G, L, sOut})
            Case "LORBEVANPerpendicularsToPolylines"
                Return ({sPts, sLines, sOut, "5", "true"}, 2, {"PerpendicularsToPolylines", P, L, sOut, "5", "True"})
            Case "LORBEVANPointAngleAndPosition"
                ' The trailing "False" is the overwrite setting, as
                ' PointAngleAndPositionSendsTheOverwriteSetting shows.
                Return ({sPts, sLines, sOut, "5"}, 2, {"PointsAngleAndPosition", P, L, sOut, "5", "False"})
            Case "LORBEVANPointGridExtents"
                ' Row height "#" records as the column width, 10. The unset reference "#" leaves
                ' no entry. The extent text is split into four values.
                Return ({sOut, "Square", "10", "#", "false", "#", "0 0 100 50"}, 0, {"PointGridExtent", sOut, "Square", "10", "10", "False", "0", "0", "100", "50"})
            Case "LORBEVANPointGridOrigin"
                Return ({sOut, "Rectangle", "10", "5", "3", "4", "false", "#", "100", "200"}, 0, {"PointGridOrigin", sOut, "Rectangle", "10", "5", "3", "4", "False", "100", "200"})
            Case "LORBEVANPointGridsInPolygons"
                ' Here the unset values record as empty strings.
                Return ({sPolys, sOut, "Constant", "10", "#", "15", "#"}, 1, {"PointGridsInPolygons", G, sOut, "Constant", "10", "", "15", ""})
            Case "LORBEVANPointIntersection"
                Return ({sLines, sPolys, sOut, "true"}, 2, {"PointIntersection", L, G, sOut, "True"})
            Case "LORBEVANPointToMultipoint"
                ' The host value "Shape" is recorded as "Features".
                Return ({sPts, sOut, "GRP", "ORD", "Shape", "MF", "#"}, 1, {"PointsToMultipoints", P, sOut, "GRP", "ORD", "Features", "MF", ""})
            Case "LORBEVANPointToPointZM"
                Return ({sPts, sOut, "ZF", "MF"}, 1, {"PointsToPointsZM", P, sOut, "ZF", "MF"})
            Case "LORBEVANPointToPolyline"
                Return ({sPts, sOut, "GRP", "#", "#", "#", "NAME"}, 1, {"PointsToPolylines", P, sOut, "GRP", "", "", "", "NAME"})
            Case "LORBEVANPointsAlongPolylines"
                Return ({sLines, sOut, "0.25", "Left", "2"}, 1, {"PointsAlongPolylines", L, sOut, "0.25", "Left", "2"})
            Case "LORBEVANPointsToClusterPolygonsC"
                Return ({sPts, sOut, "100", "ConcaveA"}, 1, {"PointsToClusterPolygonsC", P, sOut, "100", "ConcaveA"})
            Case "LORBEVANPointsToClusterPolygonsS"
                Return ({sPts, sOut, "100", "true"}, 1, {"PointsToClusterPolygonsS", P, sOut, "100", "True"})
            Case "LORBEVANPointsToPieSegments"
                Return ({sPts, sOut, "DIR", "DIST", "ANG", "Polar", "Radians"}, 1, {"PointsToPieSegments", P, sOut, "DIR", "DIST", "ANG", "Polar", "Radians"})
            Case "LORBEVANPointsToPolygons"
                Return ({sPts, sOut, "GRP", "ORD", "#", "#", "#"}, 1, {"PointsToPolygons", P, sOut, "GRP", "ORD", "", "", ""})
            Case "LORBEVANPointsToRectangles"
                Return ({sPts, sOut, "Center", "10", "#", "5", "#", "30", "#"}, 1, {"PointsToRectangles", P, sOut, "Center", "10", "", "5", "", "30", ""})
            Case "LORBEVANPointsToRegularPolygons"
                ' The unset value at index 4 records as "0", and the one at index 7 records as
                ' empty.
                Return ({sPts, sOut, "6", "RadiusIn", "#", "DIST", "15", "#"}, 1, {"PointsToRegularPolygons", P, sOut, "6", "RadiusIn", "0", "DIST", "15", ""})
            Case "LORBEVANPolygonAdjacency"
                Return ({sPolys, sOut, "ID"}, 1, {"PolygonAdjacency", G, sOut, "ID"})
            Case "LORBEVANPolygonCharacteristics"
                ' The unset last value records as "2".
                Return ({sPolys, sOut, "true", "false", "#"}, 1, {"PolygonCharacteristics", G, sOut, "True", "False", "2"})
            ' Any name not matched above gets this case.
            Case Else ' LORBEVANPolygonToMaxInscribedCircles
                Return ({sPolys, sOut}, 1, {"PolygonsToMaxInscribedCircles", G, sOut})
        End Select
    End Function

    Private Shared Function WritePoints(ByVal sDir As String) As String
        ' GRP is 1 + i \ 2, an integer division, giving 1, 1, 2 for i = 0, 1, 2. ORD, MF and DIR
        ' grow with i (MF 0, 2, 4; DIR 0, 45, 90), and NAME runs p0 to p2.
        Return WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(0, 0), PointAt(10, 0), PointAt(10, 10)}, attrs:=
            Function(i) New AttributesTable From {{"GRP", 1 + i \ 2}, {"ORD", CDbl(i)}, {"ZF", 5.5}, {"MF", 2.0 * i}, {"DIR", 45.0 * i}, {"DIST", 20.0}, {"ANG", 30.0}, {"NAME", "p" & i}})
    End Function

    Private Shared Function WriteLines(ByVal sDir As String) As String
        Return WriteShapefile(Path.Combine(sDir, "lines.shp"), {Line(Pt(-5, 5), Pt(15, 5)), Line(Pt(5, -5), Pt(5, 15))})
    End Function

    Private Shared Function WritePolygons(ByVal sDir As String) As String
        Return WriteShapefile(Path.Combine(sDir, "polys.shp"), {Square(0, 0, 10), Square(10, 0, 10)})
    End Function

    Public Shared ReadOnly Property Tools As IEnumerable(Of Object())
        Get
            ' Each tool name is wrapped in a one-element object array, the row shape MemberData
            ' expects.
            Return {"LORBEVANMultipointsToPoints", "LORBEVANNearFeature", "LORBEVANOrderFields", "LORBEVANPartitionPolygons",
                "LORBEVANPerpendicularsToPolylines", "LORBEVANPointAngleAndPosition", "LORBEVANPointGridExtents", "LORBEVANPointGridOrigin",
                "LORBEVANPointGridsInPolygons", "LORBEVANPointIntersection", "LORBEVANPointToMultipoint", "LORBEVANPointToPointZM",
                "LORBEVANPointToPolyline", "LORBEVANPointsAlongPolylines", "LORBEVANPointsToClusterPolygonsC", "LORBEVANPointsToClusterPolygonsS",
                "LORBEVANPointsToPieSegments", "LORBEVANPointsToPolygons", "LORBEVANPointsToRectangles", "LORBEVANPointsToRegularPolygons",
                "LORBEVANPolygonAdjacency", "LORBEVANPolygonCharacteristics", "LORBEVANPolygonToMaxInscribedCircles"}.Select(Function(s) New Object() {s})
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Tools))>
    Public Sub EachToolHandsItsCommandToTheRunner(ByVal sTool As String)
        Dim job = ValidJob(sTool, NewFolder())
        Dim r = Run(sTool, job.Args)
        Assert.True(r.Code = 0, r.Output)
        Assert.Equal(job.Expected, r.Recorded)
    End Sub

    <Theory>
    <MemberData(NameOf(Tools))>
    Public Sub AnExistingOutputIsRefusedUnlessOverwriteIsOn(ByVal sTool As String)
        Dim sDir As String = NewFolder()
        Dim job = ValidJob(sTool, sDir)
        ' The messages quote the path WriteShapefile returns.
        Dim sOut As String = WriteShapefile(Path.Combine(sDir, "out.shp"), {PointAt(3, 3)})
        Dim r = Run(sTool, job.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains(sOut & " exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)

        ' The third argument turns overwrite on. The run then succeeds with a warning, and the old
        ' out.shp is no longer on disk.
        r = Run(sTool, job.Args, True)
        Assert.True(r.Code = 0, r.Output)
        Assert.Contains(sOut & " exists. It will be overwritten", r.Output)
        Assert.False(File.Exists(Local(sOut)))
        ' Only the operation name is compared, because overwrite can change the tail;
        ' PointAngleAndPosition records it as its last value.
        Assert.Equal(job.Expected(0), r.Recorded(0))
    End Sub

    <Theory>
    <InlineData("LORBEVANNearFeature", 3, "Search tolerance")>
    <InlineData("LORBEVANPerpendicularsToPolylines", 3, "Search Tolerance")>
    <InlineData("LORBEVANPointGridExtents", 2, "Column Width")>
    <InlineData("LORBEVANPointGridExtents", 3, "Row Height")>
    <InlineData("LORBEVANPointGridOrigin", 2, "Column Width")>
    <InlineData("LORBEVANPointGridOrigin", 3, "Row Height")>
    <InlineData("LORBEVANPointGridOrigin", 4, "Number Columns")>
    <InlineData("LORBEVANPointGridOrigin", 5, "Number Rows")>
    <InlineData("LORBEVANPointsAlongPolylines", 2, "Relative distance")>
    <InlineData("LORBEVANPointsAlongPolylines", 4, "Offset")>
    <InlineData("LORBEVANPointsToClusterPolygonsC", 2, "Cluster Distance")>
    <InlineData("LORBEVANPointsToClusterPolygonsS", 2, "Cluster Distance")>
    Public Sub NegativeValuesAreRefused(ByVal sTool As String, ByVal iArg As Integer, ByVal sName As String)
        Dim job = ValidJob(sTool, NewFolder())
        ' The index is used directly, since ValidJob supplies every listed position.
        job.Args(iArg) = "-1"
        Dim r = Run(sTool, job.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains(sName & ":  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Theory>
    <InlineData("LORBEVANNearFeature")>
    <InlineData("LORBEVANPartitionPolygons")>
    <InlineData("LORBEVANPerpendicularsToPolylines")>
    <InlineData("LORBEVANPointAngleAndPosition")>
    <InlineData("LORBEVANPointIntersection")>
    Public Sub InputAndReferenceMustShareTheirGeographicCoordinateSystem(ByVal sTool As String)
        Dim job = ValidJob(sTool, NewFolder())
        ' For these tools, arguments 0 and 1 are the input and the reference. Each .prj is written
        ' beside its file under the same base name.
        File.WriteAllText(Path.ChangeExtension(Local(job.Args(0)), ".prj"), WGS84)
        File.WriteAllText(Path.ChangeExtension(Local(job.Args(1)), ".prj"), ETRS89)
        Dim r = Run(sTool, job.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains("The input and reference datasets should have the same Geographic Coordinate System.", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    ''' <summary>All but the two grid tools, whose Validate takes any output workspace.</summary>
    Public Shared ReadOnly Property ToolsCheckingTheOutputWorkspace As IEnumerable(Of Object())
        Get
            ' The grid tools are excluded from this check.
            Return Tools.Where(Function(row) CStr(row(0)) <> "LORBEVANPointGridExtents" AndAlso CStr(row(0)) <> "LORBEVANPointGridOrigin")
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(ToolsCheckingTheOutputWorkspace))>
    Public Sub OnlyShapefileAndGeodatabaseOutputsAreSupported(ByVal sTool As String)
        Dim sDir As String = NewFolder()
        Dim job = ValidJob(sTool, sDir)
        job.Args(job.Out) = Win(Path.Combine(sDir, "out.txt"))
        Dim r = Run(sTool, job.Args)
        Assert.Equal(1, r.Code)
        ' OrderFields reports the refusal under "Fields to use" instead of the output's name.
        Assert.Contains(If(sTool = "LORBEVANOrderFields", "Fields to use", "Output Feature Class") & " Unsupported output workspace", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub PointAngleAndPositionSendsTheOverwriteSetting()
        Dim job = ValidJob("LORBEVANPointAngleAndPosition", NewFolder())
        Dim r = Run("LORBEVANPointAngleAndPosition", job.Args, True)
        Assert.True(r.Code = 0, r.Output)
        ' The last recorded value follows the overwrite flag: True here, False in ValidJob.
        Assert.Equal("True", r.Recorded.Last)
    End Sub

    <Theory>
    <InlineData("LORBEVANPointsToClusterPolygonsC")>
    <InlineData("LORBEVANPointsToClusterPolygonsS")>
    Public Sub ClusterPolygonToolsAnswerToTheirFactoryEntries(ByVal sTool As String)
        Dim pFactory As IGPFunctionFactory = New Global.ZENDADEX.LORBEVANFactory12
        Dim pFunction As IGPFunction = pFactory.GetFunction(sTool)
        Assert.Equal(sTool, pFunction.Name)
        Assert.Equal(sTool, CType(pFunction.FullName, IGPName).Name)
    End Sub

    <Fact>
    Public Sub GridsTakeTheirExtentOrOriginFromTheReferenceLayer()
        Dim sDir As String = NewFolder()
        Dim sRef As String = WriteShapefile(Path.Combine(sDir, "area.shp"), {Square(100, 200, 30), Square(150, 220, 10)})
        Dim sOut As String = Win(Path.Combine(sDir, "grid.shp"))
        ' Reference area.shp with the extent "#" makes the tool record that layer's bounds: xmin
        ' 100, ymin 200, xmax 160, ymax 230.
        Dim r = Run("LORBEVANPointGridExtents", {sOut, "Triangle", "10", "5", "true", sRef, "#"})
        Assert.True(r.Code = 0, r.Output)
        Assert.Equal({"PointGridExtent", sOut, "Triangle", "10", "5", "True", sDir & "\area.shp", "100", "200", "160", "230"}, r.Recorded)
        ' A negative width is still refused when the extent comes from a reference.
        r = Run("LORBEVANPointGridExtents", {sOut, "Triangle", "-10", "5", "true", sRef, "#"})
        Assert.Contains("Column Width:  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)

        ' Row height "#" records as the width, 10, and the origin is taken from the reference as
        ' 100 200.
        r = Run("LORBEVANPointGridOrigin", {sOut, "Square", "10", "#", "3", "4", "true", sRef, "#", "#"})
        Assert.True(r.Code = 0, r.Output)
        Assert.Equal({"PointGridOrigin", sOut, "Square", "10", "10", "3", "4", "True", sDir & "\area.shp", "100", "200"}, r.Recorded)
        r = Run("LORBEVANPointGridOrigin", {sOut, "Square", "10", "#", "-3", "4", "true", sRef, "#", "#"})
        Assert.Contains("Number Columns:  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub GridsInPolygonsNeedADistanceOrADistanceField()
        Dim job = ValidJob("LORBEVANPointGridsInPolygons", NewFolder())
        ' Index 3 is the distance; the distance field at index 4 is already "#".
        job.Args(3) = "#"
        Dim r = Run("LORBEVANPointGridsInPolygons", job.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains("At least one of the parameters Distance or Distance Field must be specified!!!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub RegularPolygonsNeedASizeOrASizeField()
        Dim job = ValidJob("LORBEVANPointsToRegularPolygons", NewFolder())
        ' This clears the size field DIST at index 5; the size at index 4 is already "#".
        job.Args(5) = "#"
        Dim r = Run("LORBEVANPointsToRegularPolygons", job.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains("Size > 0 or Size field should be specified", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub PointsAlongPolylinesKeepTheRelativeDistanceWithinTheLine()
        Dim job = ValidJob("LORBEVANPointsAlongPolylines", NewFolder())
        job.Args(2) = "1.5"
        ' A relative distance of 1.5 is recorded as "1".
        Assert.Equal("1", Run("LORBEVANPointsAlongPolylines", job.Args).Recorded(3))
    End Sub

    <Fact>
    Public Sub OrderFieldsSendsEachEditablePickOnceInPickOrder()
        Dim job = ValidJob("LORBEVANOrderFields", NewFolder())
        job.Args(2) = "GRP;NAME;GRP"
        ' The repeated GRP is sent once, in its first position.
        Assert.Equal("GRP;NAME", Run("LORBEVANOrderFields", job.Args).Recorded(3))
        job.Args(2) = "Shape;NAME"
        ' Shape is dropped from the picks, leaving NAME alone.
        Assert.Equal("NAME", Run("LORBEVANOrderFields", job.Args).Recorded(3))
    End Sub
End Class
