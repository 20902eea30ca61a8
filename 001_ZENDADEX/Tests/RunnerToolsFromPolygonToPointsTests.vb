Imports System.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries

''' <summary>
''' Runner tools PolygonToPoints … SmoothPolygonsBS: each tool, started through the host on
''' shapefiles written here, hands the runner the command it builds; then the rules these tools check.
''' In the argument and expected lists "{w}" is the data folder in the tools' backslash form and "{d}"
''' the folder as the shapefile workspace names it (the input paths come from ET_GetDatasetPath).
''' </summary>
Public Class RunnerToolsFromPolygonToPointsTests

    ''' <summary>
    ''' The *27-style file written in this system holds the same point as ref.shp, which is in
    ''' WGS84. RemoveDuplicates therefore passes with one and refuses with the other, because only
    ''' the coordinate system differs.
    ''' </summary>
    Private Const NAD27 As String = "GEOGCS[""GCS_North_American_1927"",DATUM[""D_North_American_1927"",SPHEROID[""Clarke_1866"",6378206.4,294.9786982]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

    ''' <summary>Writes the inputs every case may use: polygons, lines, points with and without Z, a reference point set.</summary>
    Private Shared Function NewData() As String
        ' Every theory row and fact calls NewData itself and works only in the folder returned
        ' here, which is the folder the {w} and {d} placeholders expand to.
        Dim sDir As String = NewFolder()
        ' The factory is needed only for ptz.shp. Its point carries Z = 5, so ShapeZMToShape
        ' accepts it, while pts.shp, written without Z, is the input that tool refuses.
        Dim geo As New GeometryFactory
        ' poly.shp has two squares with NAME p0, p1 and CNT 2, 3 (i + 2). CNT is numeric, so it
        ' serves as RandomPointsInPolygons' count field, and "CNT > 2" matches only the second
        ' square. NAME is the text field behind the "Numeric field required" refusal and the
        ' RenameFields and RedefineFields specs.
        WriteShapefile(Path.Combine(sDir, "poly.shp"), {Square(0, 0, 10), Square(20, 0, 10)}, Nothing,
                       Function(i) New AttributesTable From {{"NAME", "p" & i}, {"CNT", i + 2}})
        ' line.shp is one open polyline with three vertices, NAME l0 and CNT 3. The line tools use
        ' CNT as their numeric field and NAME as the non-numeric one.
        WriteShapefile(Path.Combine(sDir, "line.shp"), {Line(Pt(0, 0), Pt(10, 0), Pt(10, 10))}, Nothing,
                       Function(i) New AttributesTable From {{"NAME", "l" & i}, {"CNT", 3}})
        ' pts.shp has two points at the same place, so RemoveDuplicates has a duplicate to remove.
        ' ELEV 12.5 is the numeric field ShapeToShapeZ reads, and having no Z, this file is what
        ' ShapeZMToShape rejects.
        WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(1, 1), PointAt(1, 1)}, WGS84,
                       Function(i) New AttributesTable From {{"ELEV", 12.5}})
        ' ref.shp shares WGS84 with pts.shp for the valid RemoveDuplicates run.
        WriteShapefile(Path.Combine(sDir, "ref.shp"), {PointAt(2, 2)}, WGS84)
        WriteShapefile(Path.Combine(sDir, "nad27.shp"), {PointAt(2, 2)}, NAD27)
        WriteShapefile(Path.Combine(sDir, "ptz.shp"), {geo.CreatePoint(New CoordinateZ(1, 1, 5))})
        Return sDir
    End Function

    ''' <summary>
    ''' Substitutes both placeholders in each string: "{d}\poly.shp" becomes sDir &amp; "\poly.shp"
    ''' and "{w}\out.shp" becomes Win(sDir) &amp; "\out.shp". Argument and expected lists both pass
    ''' through here, so they name the same folder in the two forms.
    ''' </summary>
    Private Shared Function Expand(ByVal sDir As String, ByVal texts As String()) As String()
        Return texts.Select(Function(s) s.Replace("{w}", Win(sDir)).Replace("{d}", sDir)).ToArray()
    End Function

    Private Shared Function Run(ByVal sDir As String, ByVal tool As String, ParamArray args As String()) As (Code As Integer, Output As String, Recorded As String())
        ' Puts the tool name ahead of the expanded arguments, the form RunnerCommand takes. The
        ' result holds the exit code, the console output and the command the runner recorded,
        ' which stays empty when the tool stops first.
        Return RunnerCommand({tool}.Concat(Expand(sDir, args)).ToArray())
    End Function

    ''' <summary>
    ''' Rows of tool name, host arguments and the command the runner must record. "#" leaves a
    ''' parameter unset, and the expected column shows what the tool sends instead: "False" for
    ''' flags, "0" for RotateShapes' origin and the smoothing steps, and "" for the RandomPoints
    ''' options. For ScaleShapes' third option it sends nothing, since that row records four numbers
    ''' for five given. Flags come back as "True"/"False", and input paths take the {d} form.
    ''' </summary>
    Public Shared ReadOnly Property ValidRuns As TheoryData(Of String, String(), String())
        Get
            ' PolylineToPoints turns its two unset angle flags into "No". RedefineFields keeps a
            ' given spec and appends each remaining field as "NAME NAME|len|dec", or builds the
            ' whole list from "#". RenameFields maps each unnamed field to itself. A quoted field
            ' name and a 2.5 count pass through unchanged.
            Return New TheoryData(Of String, String(), String()) From {
                {"LORBEVANPolygonToPoints", {"{w}\poly.shp", "{w}\out.shp", "Vertex", "true", "#", "#", "#"},
                    {"PolygonsToPoints", "{d}\poly.shp", "{w}\out.shp", "Vertex", "True", "False", "False", "False"}},
                {"LORBEVANPolygonToPolyline", {"{w}\poly.shp", "{w}\out.shp", "true", "false"},
                    {"PolygonsToPolylines", "{d}\poly.shp", "{w}\out.shp", "True", "False"}},
                {"LORBEVANPolygonToPolylineAdvanced", {"{w}\poly.shp", "{w}\out.shp", "0.001", "{w}\labels.shp", "NAME"},
                    {"PolygonsToPolylinesAdvanced", "{d}\poly.shp", "{w}\out.shp", "0.001", "{w}\labels.shp", "NAME"}},
                {"LORBEVANPolygonsToDeepestPoints", {"{w}\poly.shp", "{w}\out.shp"},
                    {"PolygonsToDeepestPoints", "{d}\poly.shp", "{w}\out.shp"}},
                {"LORBEVANPolygonsToEqualAreaCircles", {"{w}\poly.shp", "{w}\out.shp"},
                    {"PolygonsToEqualAreaCircles", "{d}\poly.shp", "{w}\out.shp"}},
                {"LORBEVANPolylineCharacteristics", {"{w}\line.shp", "{w}\out.shp", "3", "true"},
                    {"PolylineCharacteristics", "{d}\line.shp", "{w}\out.shp", "3", "True"}},
                {"LORBEVANPolylineToMultipoint", {"{w}\line.shp", "{w}\out.shp"},
                    {"PolylinesToMultipoints", "{d}\line.shp", "{w}\out.shp"}},
                {"LORBEVANPolylineToPoints", {"{w}\line.shp", "{w}\out.shp", "Middle", "true", "false", "#", "#", "true", "#"},
                    {"PolylinesToPoints", "{d}\line.shp", "{w}\out.shp", "Middle", "No", "True", "False", "True", "False"}},
                {"LORBEVANPolylineToPolygon", {"{w}\line.shp", "{w}\out.shp", "true", "true", "2.5"},
                    {"PolylinesToPolygons", "{d}\line.shp", "{w}\out.shp", "True", "True", "2.5"}},
                {"LORBEVANRandomPointsInPolygons", {"{w}\poly.shp", "{w}\out.shp", "5", "CNT", "1", "0.5", "#", "#"},
                    {"RandomPointsInPolygons", "{d}\poly.shp", "{w}\out.shp", "5", "CNT", "1", "0.5", "", ""}},
                {"LORBEVANRandomPointsOnPolylines", {"{w}\line.shp", "{w}\out.shp", "3", "#", "2", "CNT"},
                    {"RandomPointsOnPolylines", "{d}\line.shp", "{w}\out.shp", "3", "", "2", "CNT"}},
                {"LORBEVANRandomPointsOnPolylines", {"{w}\line.shp", "{w}\out.shp", "3", "#", "2.5", "CNT"},
                    {"RandomPointsOnPolylines", "{d}\line.shp", "{w}\out.shp", "3", "", "2.5", "CNT"}},
                {"LORBEVANRedefineFields", {"{w}\poly.shp", "{w}\out.shp", "NAME NAME STRING 254 0"},
                    {"RedefineFields", "{d}\poly.shp", "{w}\out.shp", "NAME NAME STRING 254 0;CNT CNT|10|0;ID ID|10|0"}},
                {"LORBEVANRedefineFields", {"{w}\poly.shp", "{w}\out.shp", "#"},
                    {"RedefineFields", "{d}\poly.shp", "{w}\out.shp", "NAME NAME|254|0;CNT CNT|10|0;ID ID|10|0"}},
                {"LORBEVANRedefineFields", {"{w}\poly.shp", "{w}\out.shp", "NAME LABEL STRING 50 0;CNT COUNT REAL 12 3"},
                    {"RedefineFields", "{d}\poly.shp", "{w}\out.shp", "NAME LABEL STRING 50 0;CNT COUNT REAL 12 3;ID ID|10|0"}},
                {"LORBEVANRemoveDuplicates", {"{w}\pts.shp", "{w}\out.shp", "{w}\ref.shp"},
                    {"RemoveDuplicates", "{d}\pts.shp", "{w}\out.shp", "{d}\ref.shp"}},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME LABEL"},
                    {"RenameFields", "{d}\poly.shp", "{w}\out.shp", "NAME LABEL;CNT CNT;ID ID"}},
                {"LORBEVANRenode", {"{w}\line.shp", "{w}\nodes.shp", "{w}\renoded.shp"},
                    {"RenodePolylines", "{d}\line.shp", "{w}\nodes.shp", "{w}\renoded.shp"}},
                {"LORBEVANRotateShapes", {"{w}\poly.shp", "{w}\out.shp", "45", "{w}\pts.shp", "#", "#"},
                    {"RotateShapes", "{d}\poly.shp", "{w}\out.shp", "45", "{d}\pts.shp", "0", "0"}},
                {"LORBEVANScaleShapes", {"{w}\poly.shp", "{w}\out.shp", "2", "0.5", "#", "100", "200"},
                    {"ScaleShapes", "{d}\poly.shp", "{w}\out.shp", "2", "0.5", "100", "200"}},
                {"LORBEVANSelectAndExport", {"{w}\poly.shp", "{w}\out.shp", "CNT > 2"},
                    {"SelectAndExport", "{d}\poly.shp", "{w}\out.shp", "CNT > 2"}},
                {"LORBEVANSelectAndExport", {"{w}\poly.shp", "{w}\out.shp", """CNT"" > 2"},
                    {"SelectAndExport", "{d}\poly.shp", "{w}\out.shp", """CNT"" > 2"}},
                {"LORBEVANShapeToShapeZ", {"{w}\pts.shp", "{w}\out.shp", "ELEV", "true"},
                    {"ShapeToShapeZ", "{d}\pts.shp", "{w}\out.shp", "ELEV", "True"}},
                {"LORBEVANShapeZMToShape", {"{w}\ptz.shp", "{w}\out.shp"},
                    {"ShapeZMToShape", "{d}\ptz.shp", "{w}\out.shp"}},
                {"LORBEVANSmoothBSpline", {"{w}\line.shp", "{w}\out.shp", "5", "4", "1", "#"},
                    {"SmoothBSpline", "{d}\line.shp", "{w}\out.shp", "5", "4", "1", "0"}},
                {"LORBEVANSmoothBezier", {"{w}\line.shp", "{w}\out.shp", "5", "#", "2"},
                    {"SmoothBezier", "{d}\line.shp", "{w}\out.shp", "5", "0", "2"}},
                {"LORBEVANSmoothPolygonsBS", {"{w}\poly.shp", "{w}\out.shp", "5", "4", "#", "#"},
                    {"SmoothPolygonsBSpline", "{d}\poly.shp", "{w}\out.shp", "5", "4", "0", "0"}}
            }
        End Get
    End Property

    ''' <summary>
    ''' Each row starts from new data and must end with exit code 0. Assert.Equal compares the
    ''' arrays element by element, so an extra, missing or reordered token fails the row.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(ValidRuns))>
    Public Sub ToolHandsItsCommandToTheRunner(ByVal tool As String, ByVal args As String(), ByVal expected As String())
        Dim sDir As String = NewData()
        Dim r = Run(sDir, tool, args)
        Assert.Equal(0, r.Code)
        ' The expected list goes through the same Expand, so its {d} inputs and {w} outputs match
        ' the folder the tool actually saw.
        Assert.Equal(Expand(sDir, expected), r.Recorded)
    End Sub

    ''' <summary>The first valid run of each tool that writes out.shp.</summary>
    Public Shared ReadOnly Property RunsWritingOutShp As IEnumerable(Of Object())
        Get
            ' Filters on the raw "{w}\out.shp" token because ValidRuns holds unexpanded text.
            ' Grouping by tool name and taking the first row keeps one case per tool, so the
            ' repeated RedefineFields, SelectAndExport and RandomPointsOnPolylines rows run once.
            ' Renode, which writes nodes.shp and renoded.shp, is left out.
            Return ValidRuns.Where(Function(row) CType(row(1), String()).Contains("{w}\out.shp")).GroupBy(Function(row) row(0)).Select(Function(g) New Object() {g.First()(0), g.First()(1)})
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(RunsWritingOutShp))>
    Public Sub AnExistingOutputStopsTheToolUnlessOverwriteIsSet(ByVal tool As String, ByVal args As String())
        Dim sDir As String = NewData()
        ' A one-point out.shp already sits where each selected row writes, and no row sets
        ' overwrite. Each tool must therefore exit with code 1 and name the path in its backslash
        ' form before reaching the runner.
        WriteShapefile(Path.Combine(sDir, "out.shp"), {PointAt(3, 3)})
        Dim r = Run(sDir, tool, args)
        Assert.Equal(1, r.Code)
        Assert.Contains(Win(sDir) & "\out.shp exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    ''' <summary>Each refusal: the tool, its arguments, and the tool's own message; the runner is never reached.</summary>
    Public Shared ReadOnly Property Refusals As TheoryData(Of String, String(), String)
        Get
            ' Arguments may stop short of a tool's full list. Messages are matched as substrings,
            ' so they must keep the tool's exact spacing, such as the double space after a colon
            ' and the missing one in "number_points_fieldField". The LAB-EL row is reported as
            ' LAB_EL, after the hyphen becomes an underscore. "NAME CNT" collides with a field
            ' already present, and the rotate and scale rows give only one origin coordinate.
            Return New TheoryData(Of String, String(), String) From {
                {"LORBEVANPolygonToPolylineAdvanced", {"{w}\poly.shp", "{w}\out.shp", "-1"}, "Fuzzy Tolerance:  Negative values are not allowed!"},
                {"LORBEVANPolylineToPolygon", {"{w}\line.shp", "{w}\out.shp", "#", "#", "-2"}, "Tolerance:  Negative values are not allowed!"},
                {"LORBEVANRandomPointsInPolygons", {"{w}\poly.shp", "{w}\out.shp", "-5"}, "Number points:  Negative values are not allowed!"},
                {"LORBEVANRandomPointsInPolygons", {"{w}\poly.shp", "{w}\out.shp", "#", "NAME"}, "number_points_field Numeric field required"},
                {"LORBEVANRandomPointsInPolygons", {"{w}\poly.shp", "{w}\out.shp", "#", "NOSUCH"}, "number_points_fieldField not found"},
                {"LORBEVANRandomPointsInPolygons", {"{w}\poly.shp", "{w}\out.shp"}, "At least one of the parameters (Number Points Field or Number Points) is required"},
                {"LORBEVANRandomPointsOnPolylines", {"{w}\line.shp", "{w}\out.shp", "-3"}, "Number points / Max number points:  Negative values are not allowed!"},
                {"LORBEVANRandomPointsOnPolylines", {"{w}\line.shp", "{w}\out.shp", "#", "NAME"}, "number_points_field Numeric field required"},
                {"LORBEVANRandomPointsOnPolylines", {"{w}\line.shp", "{w}\out.shp"}, "At least one of the parameters (Number Points Field or Number Points) is required"},
                {"LORBEVANRedefineFields", {"{w}\poly.shp", "{w}\out.shp", "NAME LAB-EL STRING 50 0"}, "Field: LAB_EL ==> Invalid Character"},
                {"LORBEVANRemoveDuplicates", {"{w}\pts.shp", "{w}\out.shp", "{w}\nad27.shp"}, "The input and reference datasets should have the same Geographic Coordinate System."},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME FID"}, "Reserved field name ==> FID"},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME A_VERY_LONG_NAME"}, "Max 10 characters field names supported in shapefiles ==> A_VERY_LONG_NAME"},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME X;CNT X"}, "Duplicate field name ==> X"},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME #"}, "Empty field name"},
                {"LORBEVANRenameFields", {"{w}\poly.shp", "{w}\out.shp", "NAME CNT"}, "CNT Duplicate field name!!"},
                {"LORBEVANRotateShapes", {"{w}\poly.shp", "{w}\out.shp", "45", "#", "10", "#"}, "out.shpOrigin point not defined"},
                {"LORBEVANScaleShapes", {"{w}\poly.shp", "{w}\out.shp", "2", "2", "#", "#", "5"}, "out.shpOrigin point not defined"},
                {"LORBEVANShapeZMToShape", {"{w}\pts.shp", "{w}\out.shp"}, "Input Dataset does not have Z or M values"},
                {"LORBEVANSmoothBSpline", {"{w}\line.shp", "{w}\out.shp", "5", "4", "#", "-1"}, "Generalize after smoothing. No generalization will be performed if 0 or missing.:  Negative values are not allowed!"},
                {"LORBEVANSmoothBezier", {"{w}\line.shp", "{w}\out.shp", "5", "-1"}, "Densify before smoothing. No densification will be performed if 0 or missing.:  Negative values are not allowed!"},
                {"LORBEVANSmoothPolygonsBS", {"{w}\poly.shp", "{w}\out.shp", "5", "4", "-1"}, "Densify before smoothing. No densification will be performed if 0 or missing.:  Negative values are not allowed!"}
            }
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Refusals))>
    Public Sub ToolRefusesWithItsOwnMessage(ByVal tool As String, ByVal args As String(), ByVal message As String)
        ' Each refusal gets new data, so the message comes from the arguments alone and not from
        ' files left by an earlier row.
        Dim sDir As String = NewData()
        Dim r = Run(sDir, tool, args)
        Assert.Equal(1, r.Code)
        Assert.Contains(message, r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    ''' <summary>The angle option built from point_angle and angle_at_start is the token sent (it once sent point_angle alone).</summary>
    <Fact>
    Public Sub PolylineToPointsSendsTheAngleOptionItBuilds()
        Dim sDir As String = NewData()
        ' Each tuple is point_angle, angle_at_start and the expected token: true/true gives From,
        ' true/false gives To, and false/true gives No. Recorded(4) is that token, after the
        ' command name, input, output and the "Node" type.
        For Each c In {("true", "true", "From"), ("true", "false", "To"), ("false", "true", "No")}
            Dim r = Run(sDir, "LORBEVANPolylineToPoints", "{w}\line.shp", "{w}\out.shp", "Node", "#", "#", c.Item1, c.Item2)
            Assert.Equal(0, r.Code)
            Assert.Equal(c.Item3, r.Recorded(4))
        Next
    End Sub

    <Fact>
    Public Sub PolygonToPolylineAdvancedFillsTheDefaultToleranceAndWarnsOfZero()
        Dim sDir As String = NewData()
        ' With the tolerance left out, the command carries 2E-05 at Recorded(3), the slot after
        ' name, input and output.
        Dim r = Run(sDir, "LORBEVANPolygonToPolylineAdvanced", "{w}\poly.shp", "{w}\out.shp")
        Assert.Equal(0, r.Code)
        Assert.Equal("2E-05", r.Recorded(3))
        ' Given 0, the output warns that the default tolerance will be used, yet the recorded
        ' command keeps "0" as passed.
        r = Run(sDir, "LORBEVANPolygonToPolylineAdvanced", "{w}\poly.shp", "{w}\out.shp", "0")
        Assert.Contains("Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!", r.Output)
        Assert.Equal("0", r.Recorded(3))
    End Sub

    <Fact>
    Public Sub PolylineToPolygonClosesWithNoToleranceAsZero()
        Dim sDir As String = NewData()
        ' The first flag is false, the second is true and the tolerance is omitted. The run warns
        ' that unclosed polylines are ignored, and the tolerance is sent last as "0".
        Dim r = Run(sDir, "LORBEVANPolylineToPolygon", "{w}\line.shp", "{w}\out.shp", "false", "true")
        Assert.Contains("No tolerance specified. Polylines that are not closed will be ignored", r.Output)
        Assert.Equal("0", r.Recorded.Last())
    End Sub

    ''' <summary>The refusal replaces the output's message, so Scale X (left empty) still reports its own.</summary>
    <Fact>
    Public Sub ScaleShapesReportsAnUnsupportedOutputOnTheOutput()
        Dim sDir As String = NewData()
        ' out.txt is not a shapefile workspace and Scale X is "#", so two problems exist at once.
        ' Both messages must appear, and exit code 1 with an empty record shows the runner is
        ' never reached.
        Dim r = Run(sDir, "LORBEVANScaleShapes", "{w}\poly.shp", "{w}\out.txt", "#", "1", "#", "0", "0")
        Assert.Equal(1, r.Code)
        Assert.Contains("Output Feature Class Unsupported output workspace", r.Output)
        Assert.Contains("Scale X: Value is required", r.Output)
        Assert.Empty(r.Recorded)
    End Sub
End Class
