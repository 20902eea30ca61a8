Imports System.IO
Imports NetTopologySuite.Features
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Runner tools SmoothPolygonsBezier … VectorGridOrigin, as the host runs them: the command
''' each tool hands to the runner for a valid input, then the rules their Validate and Execute
''' check.
''' </summary>
Public Class RunnerToolsFromSmoothPolygonsBezierTests

    ''' <summary>
    ''' The *27 files carry this system with the same geometry as their WGS84 twins. Swapping one in
    ''' changes only the coordinate system and draws each tool's mismatch message.
    ''' </summary>
    Private Const NAD27 As String = "GEOGCS[""GCS_North_American_1927"",DATUM[""D_North_American_1927"",SPHEROID[""Clarke_1866"",6378206.4,294.9786982]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

    ''' <summary>Writes the inputs every row draws on: points, lines and polygons with ID, NAME and POP (in WGS84, and in NAD27 as *27).</summary>
    Private Shared Function NewInputs() As String
        Dim d As String = NewFolder()
        ' Both features get a text NAME (n0, n1) and a numeric POP of 10 and 20. Tests use POP
        ' where a number field is needed and NAME where a text one must be rejected, as in the
        ' "Numeric paired field required" row.
        Dim attrs As Func(Of Integer, AttributesTable) = Function(i) New AttributesTable From {{"NAME", "n" & i}, {"POP", 10 * (i + 1)}}
        ' Writes pts, lines and polys twice: once without a suffix in WGS84 and once with suffix
        ' 27 in NAD27. This gives each mismatch row a twin of the valid input.
        For Each prj In {("", WGS84), ("27", NAD27)}
            ' Points at (1,1) and (5,5) span the 4 x 4 extent that the SplitByLocation tolerance
            ' warnings are measured against.
            WriteShapefile(Path.Combine(d, "pts" & prj.Item1 & ".shp"), {PointAt(1, 1), PointAt(5, 5)}, prj.Item2, attrs)
            ' Two parallel lines, at y 0 and y 5, each 10 long. The station and split tools run on
            ' them.
            WriteShapefile(Path.Combine(d, "lines" & prj.Item1 & ".shp"), {Line(Pt(0, 0), Pt(10, 0)), Line(Pt(0, 5), Pt(10, 5))}, prj.Item2, attrs)
            ' The vector-grid test expects the extent 0 0 30 10 to be read from this file.
            WriteShapefile(Path.Combine(d, "polys" & prj.Item1 & ".shp"), {Square(0, 0, 10), Square(20, 0, 10)}, prj.Item2, attrs)
        Next
        ' One square overlapping polys.shp. VectorGridOrigin takes its origin 5 5 from it, and a
        ' later test points an output at it as a file that already exists.
        WriteShapefile(Path.Combine(d, "polys2.shp"), {Square(5, 5, 10)}, WGS84, attrs)
        ' This is the only file with a ROAD field, the text field TransferPolylineAttributes
        ' copies; passing ID there instead draws "No fields selected."
        WriteShapefile(Path.Combine(d, "roads.shp"), {Line(Pt(0, 1), Pt(10, 1))}, WGS84, Function(i) New AttributesTable From {{"ROAD", "A" & i}})
        ' The split tools write into this existing folder rather than to out.shp, which keeps them
        ' out of ToolsWritingOutShp.
        Directory.CreateDirectory(Path.Combine(d, "split"))
        Return d
    End Function

    ''' <summary>
    ''' Packs its arguments into an array to keep the tuples in ValidRun short. Each call makes a
    ''' new array, so a test that edits run.Args or run.Recorded changes only its own copy.
    ''' </summary>
    Private Shared Function A(ParamArray s As String()) As String()
        Return s
    End Function

    ''' <summary>A valid run of the tool on NewInputs' files: the host's arguments and the command the runner should record.</summary>
    Private Shared Function ValidRun(ByVal tool As String, ByVal d As String) As (Args As String(), Recorded As String())
        ' w: a path as the user passes it; p: an input's path as the tool rebuilds it from its workspace.
        Dim w = Function(n As String) Win(Path.Combine(d, n))
        ' Tools rebuild an input's path by joining the workspace folder and file name with a
        ' backslash, so expected inputs use d as given, while outputs and folders stay in the w
        ' form. With d = X, p("pts.shp") is X & "\pts.shp".
        Dim p = Function(n As String) d & "\" & n
        Dim o As String = w("out.shp")
        ' Some command names differ from the tool name: ThinPoints sends CleanPolylines,
        ' SquareGridsInPolygons sends PointGridsInPolygons, and SplitPolylinesWithFeatureClass
        ' sends SplitPolylines.
        Select Case tool
            Case "LORBEVANSmoothPolygonsBezier"
                Return (A(w("polys.shp"), o, "5", "#", "2.5"), A("SmoothPolygonsBezier", p("polys.shp"), o, "5", "0", "2.5"))
            Case "LORBEVANSmoothPolygonsTS"
                Return (A(w("polys.shp"), o, "5", "50", "#", "#"), A("SmoothPolygonsTSpline", p("polys.shp"), o, "5", "50", "0", "0"))
            Case "LORBEVANSmoothTSpline"
                Return (A(w("lines.shp"), o, "3", "10", "1.5", "#"), A("SmoothTSpline", p("lines.shp"), o, "3", "10", "1.5", "0"))
            Case "LORBEVANSnapPoints"
                Return (A(w("pts.shp"), w("lines.shp"), o, "2.5", "Vertex", "true", "#"), A("SnapPoints", p("pts.shp"), p("lines.shp"), o, "2.5", "Vertex", "True", "False"))
            Case "LORBEVANSnapPolygons"
                Return (A(w("polys.shp"), w("polys2.shp"), o, "0.5", "Edge", "Vertex", "#"), A("SnapPolygons", p("polys.shp"), p("polys2.shp"), o, "0.5", "Edge", "Vertex", "False"))
            Case "LORBEVANSnapPolylines"
                Return (A(w("lines.shp"), w("pts.shp"), o, "1", "Node", "All", "true", "false"), A("SnapPolylines", p("lines.shp"), p("pts.shp"), o, "1", "Node", "All", "True", "False"))
            ' "NAME #" becomes "NAME Ascending", and the later "NAME Descending" is dropped,
            ' leaving one rule per field.
            Case "LORBEVANSortShapes"
                Return (A(w("polys.shp"), o, "NAME #;POP Descending;NAME Descending"), A("SortShapes", p("polys.shp"), o, "NAME Ascending;POP Descending"))
            ' The "#" search distance becomes "0", and the merge rules are rewritten: POP FIRST is
            ' sent as POP SUM and NAME # as NAME FIRST.
            Case "LORBEVANSpatialJoin"
                Return (A(w("polys.shp"), w("pts.shp"), o, "OneToMany", "#", "POP FIRST;NAME #", "true", "#"), A("SpatialJoin", p("polys.shp"), p("pts.shp"), o, "OneToMany", "0", "POP SUM;NAME FIRST", "True", "False"))
            Case "LORBEVANSpiderDiagram"
                Return (A(w("pts.shp"), w("polys.shp"), o, "100", "true"), A("SpiderDiagram", p("pts.shp"), p("polys.shp"), o, "100", "True"))
            Case "LORBEVANSpiderLink"
                Return (A(w("pts.shp"), w("polys.shp"), o, "ID", "NAME", "#", "#"), A("SpiderDiagramAttributeLink", p("pts.shp"), p("polys.shp"), o, "ID", "NAME", "0", "False"))
            Case "LORBEVANSplitByAttributes"
                Return (A(w("polys.shp"), w("split"), "NAME", "p_"), A("SplitByAttributes", p("polys.shp"), w("split"), "NAME", "p_"))
            ' The "#" fuzzy tolerance and the last "#" leave no token at all, so the command ends
            ' at the NAME field.
            Case "LORBEVANSplitByLocation"
                Return (A(w("pts.shp"), w("polys.shp"), w("split"), "#", "NAME", "#"), A("SplitByLocation", p("pts.shp"), p("polys.shp"), w("split"), "NAME"))
            ' Given only "POP Proportion", the tool sends a rule for every field, Copy for the
            ' rest, with Shape first and ID last.
            Case "LORBEVANSplitPolylines"
                Return (A(w("lines.shp"), o, "Length", "10", "POP Proportion"), A("SplitPolylines", p("lines.shp"), o, "Length", "10", "Shape Copy;NAME Copy;POP Proportion;ID Copy"))
            Case "LORBEVANSplitPolylinesWithFeatureClass"
                Return (A(w("lines.shp"), w("pts.shp"), o, "0.5", "#"), A("SplitPolylines", p("lines.shp"), p("pts.shp"), o, "0.5", "Shape Copy;NAME Copy;POP Copy;ID Copy"))
            ' The unset side-length field and angle field become "", while the constants 100 and
            ' 15 pass through.
            Case "LORBEVANSquareGridsInPolygons"
                Return (A(w("polys.shp"), o, "Constant", "100", "#", "15", "#", "true"), A("PointGridsInPolygons", p("polys.shp"), o, "Constant", "100", "", "15", "", "True"))
            ' The "Constant" option is abbreviated to "C" in the command.
            Case "LORBEVANStationLines"
                Return (A(w("lines.shp"), o, "50", "Both", "Constant", "20"), A("CreateStationLines", p("lines.shp"), o, "50", "Both", "C", "20"))
            Case "LORBEVANStationPoints"
                Return (A(w("lines.shp"), o, "25"), A("StationPoints", p("lines.shp"), o, "25"))
            Case "LORBEVANSymmetricalDifference"
                Return (A(w("polys.shp"), w("polys2.shp"), o), A("SymmetricalDifference", p("polys.shp"), p("polys2.shp"), o))
            ' The link dataset is an output, so it stays in the w form.
            Case "LORBEVANThinPoints"
                Return (A(w("pts.shp"), o, "5", w("links.shp")), A("CleanPolylines", p("pts.shp"), o, "5", w("links.shp")))
            ' The "Count" transfer type given for NAME is sent as "Type".
            Case "LORBEVANTransferAttributes"
                Return (A(w("polys.shp"), w("polys2.shp"), o, "POP Value;NAME Count"), A("TransferAttributes", p("polys.shp"), p("polys2.shp"), o, "POP Value;NAME Type"))
            Case "LORBEVANTransferPolylineAttributes"
                Return (A(w("lines.shp"), w("roads.shp"), o, "5", "ROAD"), A("TransferPolylineAttributes", p("lines.shp"), p("roads.shp"), o, "5", "ROAD"))
            ' "Comma" becomes a literal ",", and the two unset options become "False" and "6".
            Case "LORBEVANUngenerate"
                Return (A(w("polys.shp"), w("out.txt"), "Comma", "true", "#", "#"), A("Ungenerate", p("polys.shp"), w("out.txt"), ",", "True", "False", "6"))
            Case "LORBEVANUniformPointsInPolygons"
                Return (A(w("polys.shp"), o, "Constant", "10", "#", "30", "#", "2"), A("UniformPointsInPolygons", p("polys.shp"), o, "Constant", "10", "", "30", "", "2"))
            ' The unset Y cell size copies X (10) and the unset flag becomes False. The unset
            ' reference layer leaves no token, and the extent string is split into four values.
            Case "LORBEVANVectorGridExtents"
                Return (A(o, "Polygon", "10", "#", "#", "#", "0 0 100 50"), A("VectorGridExtent", o, "Polygon", "10", "10", "False", "0", "0", "100", "50"))
            ' Every given value passes through unchanged; the unset flag is sent as False and the
            ' unset reference layer is dropped.
            Case "LORBEVANVectorGridOrigin"
                Return (A(o, "Polyline", "10", "5", "3", "4", "#", "#", "100", "200"), A("VectorGridOrigin", o, "Polyline", "10", "5", "3", "4", "False", "100", "200"))
        End Select
        ' A name added to Tools without its own Case fails here instead of running with no
        ' arguments.
        Throw New ArgumentException(tool)
    End Function

    ''' <summary>
    ''' Each of these 25 names needs a matching Case in ValidRun.
    ''' </summary>
    Public Shared ReadOnly Property Tools As IEnumerable(Of Object())
        Get
            Return {"LORBEVANSmoothPolygonsBezier", "LORBEVANSmoothPolygonsTS", "LORBEVANSmoothTSpline", "LORBEVANSnapPoints",
                    "LORBEVANSnapPolygons", "LORBEVANSnapPolylines", "LORBEVANSortShapes", "LORBEVANSpatialJoin",
                    "LORBEVANSpiderDiagram", "LORBEVANSpiderLink", "LORBEVANSplitByAttributes", "LORBEVANSplitByLocation",
                    "LORBEVANSplitPolylines", "LORBEVANSplitPolylinesWithFeatureClass", "LORBEVANSquareGridsInPolygons",
                    "LORBEVANStationLines", "LORBEVANStationPoints", "LORBEVANSymmetricalDifference", "LORBEVANThinPoints",
                    "LORBEVANTransferAttributes", "LORBEVANTransferPolylineAttributes", "LORBEVANUngenerate",
                    "LORBEVANUniformPointsInPolygons", "LORBEVANVectorGridExtents", "LORBEVANVectorGridOrigin"}.Select(Function(t) New Object() {t})
        End Get
    End Property

    ''' <summary>The tool, started from the host on valid input, hands the runner its command; for SnapPoints the tolerance and the snap type are two values.</summary>
    <Theory, MemberData(NameOf(Tools))>
    Public Sub HandsItsCommandToTheRunner(ByVal tool As String)
        ' NewInputs gives the run a folder of its own, and the paths ValidRun builds point into
        ' it.
        Dim run = ValidRun(tool, NewInputs())
        Dim r = RunnerCommand({tool}.Concat(run.Args).ToArray())
        Assert.Equal(0, r.Code)
        Assert.Equal(run.Recorded, r.Recorded)
    End Sub

    Public Shared ReadOnly Property ToolsWritingOutShp As IEnumerable(Of Object())
        Get
            ' ValidRun only builds strings, so a dummy folder "d" is enough to test whether a
            ' tool's arguments include out.shp. The split tools and Ungenerate, which write to a
            ' folder or to out.txt, drop out.
            Return Tools.Where(Function(t) ValidRun(CStr(t(0)), "d").Args.Contains(Win(Path.Combine("d", "out.shp"))))
        End Get
    End Property

    <Theory, MemberData(NameOf(ToolsWritingOutShp))>
    Public Sub AnExistingOutputStopsTheToolUnlessOverwriteIsSet(ByVal tool As String)
        Dim d As String = NewInputs()
        Dim run = ValidRun(tool, d)
        ' WriteShapefile returns the file's path, and the refusal must contain that path followed
        ' by " exists.".
        Dim sOut As String = WriteShapefile(Path.Combine(d, "out.shp"), {PointAt(3, 3)})
        Dim r = RunnerCommand({tool}.Concat(run.Args).ToArray())
        Assert.Equal(1, r.Code)
        Assert.Contains(sOut & " exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub UngenerateSendsASpaceDelimiterAsItsOwnArgument()
        Dim run = ValidRun("LORBEVANUngenerate", NewInputs())
        ' Args(2) is the delimiter option and Recorded(3) is its slot after name, input and
        ' output. "Space" must arrive as a one-space argument of its own.
        run.Args(2) = "Space"
        run.Recorded(3) = " "
        Assert.Equal(run.Recorded, RunnerCommand({"LORBEVANUngenerate"}.Concat(run.Args).ToArray()).Recorded)
    End Sub

    <Fact>
    Public Sub TransferAttributesDropsEveryFieldTheReferenceLacks()
        Dim run = ValidRun("LORBEVANTransferAttributes", NewInputs())
        ' Two rules naming fields the reference lacks are put ahead of the valid spec. The
        ' recorded command must equal the valid one, so both are dropped and the remaining rules
        ' are kept as they were.
        run.Args(3) = "NOPE Value;GONE Value;" & run.Args(3)
        Assert.Equal(run.Recorded, RunnerCommand({"LORBEVANTransferAttributes"}.Concat(run.Args).ToArray()).Recorded)
    End Sub

    <Fact>
    Public Sub SplitPolylinesTakesARepeatedRangeRuleOnce()
        Dim run = ValidRun("LORBEVANSplitPolylines", NewInputs())
        ' The same rule is given twice, and Recorded(5) must hold it once, with the paired field
        ' after "|"; ID then gets no Copy rule of its own.
        run.Args(4) = "POP RangeContinuous ID;POP RangeContinuous ID"
        Dim r = RunnerCommand({"LORBEVANSplitPolylines"}.Concat(run.Args).ToArray())
        Assert.Equal("Shape Copy;NAME Copy;POP RangeContinuous|ID", r.Recorded(5))
    End Sub

    <Fact>
    Public Sub SmoothPolygonsBezierNamesItsOwnFactoryEntry()
        ' The FullName of the function the factory returns is cast to IGPName to read its
        ' registered name and display name.
        Dim pName As IGPName = CType(New ZENDADEX.LORBEVANFactory12().GetFunction("LORBEVANSmoothPolygonsBezier").FullName, IGPName)
        Assert.Equal("LORBEVANSmoothPolygonsBezier", pName.Name)
        Assert.Equal("Smooth Polygons Bezier", pName.DisplayName)
    End Sub

    ''' <summary>
    ''' One valid run with argument <c>index</c> replaced ({d} is the input folder): Validate or
    ''' Execute refuses it with the tool's own message and nothing reaches the runner.
    ''' </summary>
    <Theory>
    <InlineData("LORBEVANSmoothPolygonsBezier", 3, "-1", "Densify before smoothing. No densification will be performed if 0 or missing.:  Negative values are not allowed!")>
    <InlineData("LORBEVANSmoothPolygonsBezier", 1, "{d}\out.txt", "Output Feature Class Unsupported output workspace")>
    <InlineData("LORBEVANSmoothPolygonsTS", 5, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSmoothTSpline", 4, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSnapPoints", 1, "{d}\lines27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSnapPolygons", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSnapPolygons", 1, "{d}\polys27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSnapPolylines", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSnapPolylines", 1, "{d}\pts27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSpatialJoin", 4, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSpatialJoin", 1, "{d}\pts27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSpiderDiagram", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSpiderDiagram", 1, "{d}\polys27.shp", "The input and destination datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSpiderLink", 5, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSpiderLink", 1, "{d}\polys27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSplitByLocation", 1, "{d}\polys27.shp", "The input and clip datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSplitByLocation", 3, "-1", "Fuzzy Tolerance:  Negative values are not allowed!")>
    <InlineData("LORBEVANSplitPolylines", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSplitPolylines", 3, "#", "Value is required for the selected option")>
    <InlineData("LORBEVANSplitPolylines", 4, "POP RangeContinuous ET_NONE", "Paired field not found")>
    <InlineData("LORBEVANSplitPolylines", 4, "POP RangeAddress NAME", "Numeric paired field required")>
    <InlineData("LORBEVANSplitPolylinesWithFeatureClass", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANSplitPolylinesWithFeatureClass", 3, "#", "Search tolerance is required, when the Split layer is a point layer")>
    <InlineData("LORBEVANSplitPolylinesWithFeatureClass", 1, "{d}\lines27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANSquareGridsInPolygons", 3, "#", "At least one of the parameters Side Length or Side Length Field must be specified!!!")>
    <InlineData("LORBEVANStationLines", 2, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANStationLines", 5, "#", "A numeric value is required for the length of the station lines.")>
    <InlineData("LORBEVANStationLines", 4, "ZValues", "The input dataset does not have Z values.")>
    <InlineData("LORBEVANStationLines", 4, "MValues", "The input dataset does not have M values.")>
    <InlineData("LORBEVANSymmetricalDifference", 1, "{d}\polys27.shp", "The first and second datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANThinPoints", 2, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANThinPoints", 3, "{d}\links.txt", "Link Dataset Unsupported output workspace")>
    <InlineData("LORBEVANTransferAttributes", 1, "{d}\polys27.shp", "The input and reference datasets should have the same Geographic Coordinate System.")>
    <InlineData("LORBEVANTransferPolylineAttributes", 4, "ID", "No fields selected.")>
    <InlineData("LORBEVANUniformPointsInPolygons", 3, "-1", "Negative values are not allowed!")>
    <InlineData("LORBEVANUniformPointsInPolygons", 3, "#", "At least one of the parameters (Number Points Field or Number Points) is required")>
    <InlineData("LORBEVANVectorGridExtents", 3, "-1", "Y Cell Size:  Negative values are not allowed!")>
    <InlineData("LORBEVANVectorGridOrigin", 5, "-1", "Number Rows:  Negative values are not allowed!")>
    Public Sub RefusesWithTheToolsOwnMessage(ByVal tool As String, ByVal index As Integer, ByVal value As String, ByVal message As String)
        ' Starts from the valid arguments, so only the replaced value can cause the refusal. Exit
        ' code 1 and an empty record show the tool stopped before the runner.
        Dim d As String = NewInputs()
        Dim args As String() = ValidRun(tool, d).Args
        ' Here {d} stands for the folder in the Win form, as a user types it. index counts host
        ' arguments from 0, so index 1 is the second dataset or output slot.
        args(index) = value.Replace("{d}", Win(d))
        Dim r = RunnerCommand({tool}.Concat(args).ToArray())
        Assert.Equal(1, r.Code)
        Assert.Contains(message, r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    ''' <summary>SplitByLocation's default fuzzy tolerance for pts.shp (a 4 x 4 extent) is 0.000004; a given one is checked against it, warned about, and the run goes on.</summary>
    <Theory>
    <InlineData("0", "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")>
    <InlineData("1", "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")>
    <InlineData("0.00000001", "The assigned tolerance is too small. Some of the problems might not be solved!")>
    <InlineData("0.01", "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")>
    Public Sub SplitByLocationWarnsAboutItsFuzzyTolerance(ByVal tolerance As String, ByVal warning As String)
        Dim run = ValidRun("LORBEVANSplitByLocation", NewInputs())
        ' Against the 0.000004 default, 1 is 250,000 times larger, 0.01 is 2,500 times larger and
        ' 0.00000001 is one four-hundredth of it.
        run.Args(3) = tolerance
        Dim r = RunnerCommand({"LORBEVANSplitByLocation"}.Concat(run.Args).ToArray())
        Assert.Equal(0, r.Code)
        Assert.Contains("Warning: " & warning, r.Output)
        ' Code 0 and a command equal to the valid one show each warning lets the run continue,
        ' since the valid command carries no tolerance token that could change.
        Assert.Equal(run.Recorded, r.Recorded)
    End Sub

    <Fact>
    Public Sub SquareGridsTakeSideLengthAndAngleFromFieldsOverTheConstants()
        Dim d As String = NewInputs()
        Dim o As String = Win(Path.Combine(d, "grid.shp"))
        ' With FromField and both field slots set to POP, the constant side length "#" and the
        ' constant angle 15 are both sent as "0".
        Dim r = RunnerCommand("LORBEVANSquareGridsInPolygons", Win(Path.Combine(d, "polys.shp")), o, "FromField", "#", "POP", "15", "POP", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({"PointGridsInPolygons", d & "\polys.shp", o, "FromField", "0", "POP", "0", "POP", "False"}, r.Recorded)
    End Sub

    <Fact>
    Public Sub VectorGridsTakeTheirExtentOrOriginFromTheReferenceLayer()
        Dim d As String = NewInputs()
        Dim o As String = Win(Path.Combine(d, "grid.shp"))
        ' With the reference flag true and polys.shp given, the extent is read from that layer (0
        ' 0 30 10) and appended after its path, and the "#" Y cell size copies X.
        Dim r = RunnerCommand("LORBEVANVectorGridExtents", o, "Polyline", "10", "#", "true", Win(Path.Combine(d, "polys.shp")), "#")
        Assert.Equal(0, r.Code)
        Assert.Equal({"VectorGridExtent", o, "Polyline", "10", "10", "True", d & "\polys.shp", "0", "0", "30", "10"}, r.Recorded)
        ' A negative X cell size is refused even when the extent comes from a layer.
        r = RunnerCommand("LORBEVANVectorGridExtents", o, "Polyline", "-10", "#", "true", Win(Path.Combine(d, "polys.shp")), "#")
        Assert.Contains("Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)

        ' The origin 5 5 comes from polys2.shp, the counts 2 and 3 are sent as given, and the Y
        ' cell size copies X.
        r = RunnerCommand("LORBEVANVectorGridOrigin", o, "Polygon", "10", "#", "2", "3", "true", Win(Path.Combine(d, "polys2.shp")), "#", "#")
        Assert.Equal(0, r.Code)
        Assert.Equal({"VectorGridOrigin", o, "Polygon", "10", "10", "2", "3", "True", d & "\polys2.shp", "5", "5"}, r.Recorded)
        ' A negative count is refused even with a reference layer.
        r = RunnerCommand("LORBEVANVectorGridOrigin", o, "Polygon", "10", "#", "-2", "3", "true", Win(Path.Combine(d, "polys2.shp")), "#", "#")
        Assert.Contains("Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub SplitPolylinesWithFeatureClassStopsAtAnExistingOutputAndUngenerateReplacesIt()
        Dim d As String = NewInputs()
        Dim run = ValidRun("LORBEVANSplitPolylinesWithFeatureClass", d)
        ' The output slot points at the existing input polys2.shp, and the refusal names that
        ' file.
        run.Args(2) = Win(Path.Combine(d, "polys2.shp"))
        Dim r = RunnerCommand({"LORBEVANSplitPolylinesWithFeatureClass"}.Concat(run.Args).ToArray())
        Assert.Equal(1, r.Code)
        Assert.Contains("polys2.shp exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)

        Dim sText As String = Path.Combine(d, "out.txt")
        ' An old out.txt exists before Ungenerate runs.
        File.WriteAllText(sText, "old")
        run = ValidRun("LORBEVANUngenerate", d)
        r = RunnerCommand({"LORBEVANUngenerate"}.Concat(run.Args).ToArray())
        Assert.Equal(0, r.Code)
        Assert.Contains("Output Text File exists. It will be overwritten", r.Output)
        ' Code 0, the warning and the missing file after the run show Ungenerate removes the
        ' existing text file itself and still sends its command.
        Assert.False(File.Exists(sText))
        Assert.Equal(run.Recorded, r.Recorded)
    End Sub

End Class
