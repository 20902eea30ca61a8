Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries

''' <summary>Runner tools Densify … MultipointToPolyline: the command each tool hands the runner, and what each one refuses.</summary>
Public Class RunnerToolsFromDensifyTests
    ''' <summary>
    ''' Shared factory for the inputs built straight from coordinates, the Z line and the
    ''' multipoint. The other inputs come from the Line, Square and PointAt helpers.
    ''' </summary>
    Private Shared ReadOnly Geo As New GeometryFactory

#Region "Inputs"

    ''' <summary>
    ''' Two lines, each with LID = 7. ExportNodes names LID as its field. ZToolsRefuseInputsWithoutZ
    ''' uses this file as the input that lacks Z.
    ''' </summary>
    Private Shared Function Lines(ByVal d As String) As String
        Return WriteShapefile(Path.Combine(d, "lines.shp"), {Line(Pt(0, 0), Pt(10, 0)), Line(Pt(10, 0), Pt(10, 10))}, Nothing, Function(i) New AttributesTable From {{"LID", 7}})
    End Function

    ''' <summary>
    ''' One line with CoordinateZ vertices whose Z falls from 10 to 4. It has no attributes and is
    ''' the input for FlipPolylineZ and GetZChars.
    ''' </summary>
    Private Shared Function LinesZ(ByVal d As String) As String
        Return WriteShapefile(Path.Combine(d, "linesz.shp"), {Geo.CreateLineString({New CoordinateZ(0, 0, 10), New CoordinateZ(10, 0, 4)})})
    End Function

    ''' <summary>
    ''' Two squares, Square(0,0,10) and Square(10,0,10), carrying a text NAME and an integer POP.
    ''' DissolvePolygons depends on those field types. The optional prj lets the coordinate-system
    ''' test give this file a different system from Zones.
    ''' </summary>
    Private Shared Function Parcels(ByVal d As String, Optional ByVal prj As String = Nothing) As String
        Return WriteShapefile(Path.Combine(d, "parcels.shp"), {Square(0, 0, 10), Square(10, 0, 10)}, prj, Function(i) New AttributesTable From {{"NAME", "lot"}, {"POP", 12}})
    End Function

    ''' <summary>
    ''' One square, Square(5,5,10), used as the second dataset for IntersectPolygons. The GCS test
    ''' also passes it as the second dataset to Erase and Merge.
    ''' </summary>
    Private Shared Function Zones(ByVal d As String, Optional ByVal prj As String = Nothing) As String
        Return WriteShapefile(Path.Combine(d, "zones.shp"), {Square(5, 5, 10)}, prj)
    End Function

    ''' <summary>
    ''' Two points with NAME, DIR and DIST. The name parameter lets the merge cases write pts2, a
    ''' and b beside pts.shp without replacing it. DIR and DIST are the direction and distance
    ''' fields for LinesFromPointDirDist.
    ''' </summary>
    Private Shared Function Points(ByVal d As String, Optional ByVal name As String = "pts", Optional ByVal prj As String = Nothing) As String
        Return WriteShapefile(Path.Combine(d, name & ".shp"), {PointAt(1, 1), PointAt(4, 2)}, prj, Function(i) New AttributesTable From {{"NAME", "well"}, {"DIR", 45.0}, {"DIST", 100.0}})
    End Function

    ''' <summary>
    ''' One multipoint of three vertices, the only input for MultipointToPolyline.
    ''' </summary>
    Private Shared Function Multipoints(ByVal d As String) As String
        Return WriteShapefile(Path.Combine(d, "mpts.shp"), {Geo.CreateMultiPointFromCoords({Pt(0, 0), Pt(5, 5), Pt(9, 1)})})
    End Function

    ''' <summary>A file of the kind an import tool checks for (its extension and its existence).</summary>
    Private Shared Function TextFile(ByVal d As String, ByVal name As String) As String
        ' The tests never read the content; only the file's presence and name matter. Writing the
        ' same name again replaces the file, so a loop can call this repeatedly, for example with
        ' notes.doc.
        File.WriteAllText(Path.Combine(d, name), "1,0,0" & vbLf & "END" & vbLf)
        Return Win(Path.Combine(d, name))
    End Function

    Private Shared Function Folder(ByVal d As String, ByVal name As String) As String
        ' CreateDirectory does nothing when the folder already exists, so a plain directory named
        ' *.gdb can stand as the output workspace.
        Directory.CreateDirectory(Path.Combine(d, name))
        Return Win(Path.Combine(d, name))
    End Function

#End Region

    ''' <summary>Writes a valid input for the tool into d; returns its arguments and the command the runner should record.</summary>
    Private Shared Function ValidRun(ByVal sTool As String, ByVal d As String) As (Args As String(), Recorded As String())
        ' Every case that writes a shapefile passes this exact string as its output.
        ' OutputOutsideAShapefileOrGeodatabaseIsRefused finds the output argument by comparing
        ' against it, so cases must not rebuild it.
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        ' In each case, Args is what the host supplies and Recorded is what the runner should log,
        ' beginning with the runner's own operation name. A "#" marks an unset parameter; the
        ' recorded side shows what the tool sends in its place.
        Select Case sTool
            Case "LORBEVANDensify"
                ' The operation name differs from the tool name: DensifyPolylines for
                ' LORBEVANDensify.
                Return ({Lines(d), sOut, "2.5"}, {"DensifyPolylines", d & "\lines.shp", sOut, "2.5"})
            Case "LORBEVANDensifyPolygons"
                ' The text "true" is recorded as "True", so the tool re-renders booleans instead
                ' of passing the text through.
                Return ({Parcels(d), sOut, "5", "true"}, {"DensifyPolygons", d & "\parcels.shp", sOut, "5", "True"})
            Case "LORBEVANDispersePoints"
                Return ({Points(d), sOut, "5", "Random"}, {"DispersePoints", d & "\pts.shp", sOut, "5", "Random"})
            Case "LORBEVANDissolvePolygons"
                ' "POP SUM" passes unchanged because POP is numeric.
                ' DissolvePolygonsChecksItsOutputFolderAndFitsRulesToFieldTypes shows a rule that
                ' does not suit its field being replaced.
                Return ({Parcels(d), sOut, "NAME", "POP SUM", "true"}, {"DissolvePolygons", d & "\parcels.shp", sOut, "NAME", "POP SUM", "True"})
            Case "LORBEVANEliminate"
                ' Here the unset expression "#" is recorded as an empty string, not as a default
                ' value.
                Return ({Parcels(d), sOut, "JoinField", "#", "NAME"}, {"Eliminate", d & "\parcels.shp", sOut, "JoinField", "", "NAME"})
            Case "LORBEVANErase"
                ' The recorded operation is EraseSingle, with the lines first and the parcels
                ' second.
                Return ({Lines(d), Parcels(d), sOut}, {"EraseSingle", d & "\lines.shp", d & "\parcels.shp", sOut})
            Case "LORBEVANExplodeMultiPart"
                Return ({Parcels(d), sOut}, {"ExplodeMultipart", d & "\parcels.shp", sOut})
            Case "LORBEVANExportNodes"
                ' With the first flag set to "true", the two unset flags record as False.
                ' EmptyChoicesTakeTheToolsDefaults shows all three record as True when none is
                ' set.
                Return ({Lines(d), sOut, "true", "#", "#", "LID"}, {"ExportNodes", d & "\lines.shp", sOut, "True", "False", "False", "LID"})
            Case "LORBEVANExportToGoogleEarth"
                ' The empty Z field is sent unquoted, so it leaves no argument behind.
                Dim sKml As String = Win(Path.Combine(d, "pts.kml"))
                ' After "None", eleven values are the tool's own settings for parameters the host
                ' left out. This case fixes every one of them, so changing any default breaks it.
                Return ({Points(d), sKml, "Sample wells", "NAME", "50", "None"},
                        {"ExportToGoogle", d & "\pts.shp", sKml, "Sample wells", "NAME", "50", "None", "0", "Meters", "Absolute", "False", "Blue", "Grey", "1", "True", "Info", "1", "6"})
            Case "LORBEVANFeaturesToEnvelopes"
                Return ({Lines(d), sOut, "10"}, {"FeaturesToEnvelopes", d & "\lines.shp", sOut, "10"})
            Case "LORBEVANFeaturesToRectangles"
                ' "MinArea" is given explicitly. When it is left out,
                ' EmptyChoicesTakeTheToolsDefaults expects LongestSegment instead.
                Return ({Parcels(d), sOut, "MinArea"}, {"FeaturesToRectangles", d & "\parcels.shp", sOut, "MinArea"})
            Case "LORBEVANFillPolygonHoles"
                Return ({Parcels(d), sOut, "100"}, {"FillPolygonHoles", d & "\parcels.shp", sOut, "100"})
            Case "LORBEVANFindClosestPoint"
                Return ({Points(d), sOut, "50"}, {"FindClosestPoint", d & "\pts.shp", sOut, "50"})
            Case "LORBEVANFlipPolylineZ"
                Return ({LinesZ(d), sOut, "true"}, {"FlipPolylinesZ", d & "\linesz.shp", sOut, "True"})
            Case "LORBEVANGeneralize"
                Return ({Lines(d), sOut, "1.5"}, {"GeneralizePolylines", d & "\lines.shp", sOut, "1.5"})
            Case "LORBEVANGeneralizePolygons"
                ' The recorded command gains a trailing "False" for a parameter the host never
                ' supplied.
                Return ({Parcels(d), sOut, "2"}, {"GeneralizePolygons", d & "\parcels.shp", sOut, "2", "False"})
            Case "LORBEVANGenerate"
                Dim sTxt As String = TextFile(d, "coords.txt")
                ' The two "#" flags record as False, the points path is recorded as given, and a
                ' trailing False is appended.
                Return ({sTxt, sOut, "Polygon", "true", "#", "#", Points(d)}, {"Generate", sTxt, sOut, "Polygon", "True", "False", "False", d & "\pts.shp", "False"})
            Case "LORBEVANGetZChars"
                ' Unset parameters 3 and 4 record as "2" and "-1000000000".
                ' NegativeValuesAreRefused pads the arguments up to index 4 to reach the NODATA
                ' value.
                Return ({LinesZ(d), sOut, "3"}, {"PolylineZCharacteristics", d & "\linesz.shp", sOut, "3", "2", "-1000000000"})
            Case "LORBEVANImportFromDXF"
                Dim sDxf As String = TextFile(d, "site.dxf")
                ' cad.gdb is never created, yet the run is expected to succeed. Only
                ' ImportFromGoogle insists on an existing geodatabase.
                Return ({sDxf, Win(d & "/cad.gdb")}, {"ImportFromDXF", sDxf, Win(d & "/cad.gdb")})
            Case "LORBEVANImportFromGoogle"
                Dim sKml As String = TextFile(d, "places.kml")
                ' Folder creates kml.gdb on disk first. The expected path is rebuilt with Win so
                ' it matches the string Folder returned.
                Return ({sKml, Folder(d, "kml.gdb")}, {"ImportFromGoogle", sKml, Win(d & "/kml.gdb")})
            Case "LORBEVANImportFromMapInfo"
                Dim sTab As String = TextFile(d, "roads.tab")
                Return ({sTab, Win(d & "/mi.gdb")}, {"ImportFromMapInfo", sTab, Win(d & "/mi.gdb")})
            Case "LORBEVANIntersectPolygons"
                Return ({Parcels(d), Zones(d), sOut}, {"IntersectPolygons", d & "\parcels.shp", d & "\zones.shp", sOut})
            Case "LORBEVANLinesFromPointDirDist"
                Return ({Points(d), sOut, "DIR", "DIST", "NorthAzimuth", "DecimalDegrees"}, {"LinesFromPointDirDist", d & "\pts.shp", sOut, "DIR", "DIST", "NorthAzimuth", "DecimalDegrees"})
            Case "LORBEVANMerge"
                ' A second point file keeps Merge's two datasets distinct while sharing their
                ' shape type.
                Return ({Points(d), Points(d, "pts2"), sOut}, {"MergeLayers", d & "\pts.shp", d & "\pts2.shp", sOut})
            Case "LORBEVANMergeMulti"
                Dim sMerge As String = Points(d, "a") & ";" & Points(d, "b")
                ' The list is joined with ";" and recorded with a ";" after every path. For
                ' example, a.shp;b.shp becomes d\a.shp;d\b.shp;.
                Return ({Points(d), sMerge, sOut}, {"MergeMulti", d & "\pts.shp", d & "\a.shp;" & d & "\b.shp;", sOut})
            Case "LORBEVANMoveShapes"
                Return ({Parcels(d), sOut, "10", "-5"}, {"MoveShapes", d & "\parcels.shp", sOut, "10", "-5"})
            Case "LORBEVANMultipointToPolyline"
                Return ({Multipoints(d), sOut}, {"MultipointsToPolylines", d & "\mpts.shp", sOut})
        End Select
        ' This is reached only by a tool name with no case, so a theory row added without a case
        ' fails at once.
        Throw New ArgumentException(sTool)
    End Function

    ''' <summary>
    ''' The tool name is prepended to its arguments. RunnerCommand returns the exit code, the output
    ''' text and the recorded command; the tests expect that command to be empty whenever the tool
    ''' refuses.
    ''' </summary>
    Private Shared Function Run(ByVal sTool As String, ByVal args As String()) As (Code As Integer, Output As String, Recorded As String())
        Return RunnerCommand((New String() {sTool}).Concat(args).ToArray())
    End Function

    ''' <summary>
    ''' Each tool must exit with 0 and record exactly the command its ValidRun case predicts.
    ''' </summary>
    <Theory>
    <InlineData("LORBEVANDensify")>
    <InlineData("LORBEVANDensifyPolygons")>
    <InlineData("LORBEVANDispersePoints")>
    <InlineData("LORBEVANDissolvePolygons")>
    <InlineData("LORBEVANEliminate")>
    <InlineData("LORBEVANErase")>
    <InlineData("LORBEVANExplodeMultiPart")>
    <InlineData("LORBEVANExportNodes")>
    <InlineData("LORBEVANExportToGoogleEarth")>
    <InlineData("LORBEVANFeaturesToEnvelopes")>
    <InlineData("LORBEVANFeaturesToRectangles")>
    <InlineData("LORBEVANFillPolygonHoles")>
    <InlineData("LORBEVANFindClosestPoint")>
    <InlineData("LORBEVANFlipPolylineZ")>
    <InlineData("LORBEVANGeneralize")>
    <InlineData("LORBEVANGeneralizePolygons")>
    <InlineData("LORBEVANGenerate")>
    <InlineData("LORBEVANGetZChars")>
    <InlineData("LORBEVANImportFromDXF")>
    <InlineData("LORBEVANImportFromGoogle")>
    <InlineData("LORBEVANImportFromMapInfo")>
    <InlineData("LORBEVANIntersectPolygons")>
    <InlineData("LORBEVANLinesFromPointDirDist")>
    <InlineData("LORBEVANMerge")>
    <InlineData("LORBEVANMergeMulti")>
    <InlineData("LORBEVANMoveShapes")>
    <InlineData("LORBEVANMultipointToPolyline")>
    Public Sub ToolHandsItsCommandToTheRunner(ByVal sTool As String)
        Dim c = ValidRun(sTool, NewFolder())
        Dim r = Run(sTool, c.Args)
        Assert.True(r.Code = 0, r.Output)
        Assert.Equal(c.Recorded, r.Recorded)
    End Sub

    ''' <summary>
    ''' The check swaps out.shp for out.txt, so every tool listed here has out.shp as its ValidRun
    ''' output.
    ''' </summary>
    <Theory>
    <InlineData("LORBEVANDensify")>
    <InlineData("LORBEVANDensifyPolygons")>
    <InlineData("LORBEVANDispersePoints")>
    <InlineData("LORBEVANDissolvePolygons")>
    <InlineData("LORBEVANEliminate")>
    <InlineData("LORBEVANErase")>
    <InlineData("LORBEVANExplodeMultiPart")>
    <InlineData("LORBEVANFeaturesToEnvelopes")>
    <InlineData("LORBEVANFeaturesToRectangles")>
    <InlineData("LORBEVANFillPolygonHoles")>
    <InlineData("LORBEVANFlipPolylineZ")>
    <InlineData("LORBEVANGeneralize")>
    <InlineData("LORBEVANGeneralizePolygons")>
    <InlineData("LORBEVANGetZChars")>
    <InlineData("LORBEVANIntersectPolygons")>
    <InlineData("LORBEVANLinesFromPointDirDist")>
    <InlineData("LORBEVANMerge")>
    <InlineData("LORBEVANMergeMulti")>
    <InlineData("LORBEVANMoveShapes")>
    <InlineData("LORBEVANMultipointToPolyline")>
    Public Sub OutputOutsideAShapefileOrGeodatabaseIsRefused(ByVal sTool As String)
        Dim d As String = NewFolder()
        Dim c = ValidRun(sTool, d)
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        ' Only the argument equal to sOut changes, because no input path matches out.shp.
        Dim r = Run(sTool, c.Args.Select(Function(a) If(a = sOut, Win(Path.Combine(d, "out.txt")), a)).ToArray())
        Assert.Equal(1, r.Code)
        ' The message is prefixed with the output parameter's display name.
        Assert.Contains("Output Feature Class Unsupported output workspace", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub MoveShapesPutsTheWorkspaceRefusalOnTheOutput()
        Dim d As String = NewFolder()
        ' This calls the geoprocessing function directly, bypassing the runner, to see which
        ' parameter carries the message.
        Dim pFunction As IGPFunction = New ZENDADEX.LORBEVANFactory12().GetFunction("LORBEVANMoveShapes")
        Dim pParams As IArray = pFunction.ParameterInfo
        Dim texts As String() = {Parcels(d), Win(Path.Combine(d, "out.txt")), "10", "-5"}
        ' Parameter i receives text i, so parameter 1 holds out.txt and parameter 2 holds "10".
        For i As Integer = 0 To texts.Length - 1
            CType(pParams.Element(i), IGPParameter).Value.SetAsText(texts(i))
        Next
        ' Messages are read by parameter index. The refusal must sit on message 1, the output, and
        ' must not reach message 2.
        Dim pMessages As IGPMessages = pFunction.Validate(pParams, True, New GPEnvironmentManager)
        Assert.True(pMessages.GetMessage(1).IsError)
        Assert.Equal("Output Feature Class Unsupported output workspace", pMessages.GetMessage(1).Description)
        Assert.False(pMessages.GetMessage(2).IsError)
    End Sub

    <Fact>
    Public Sub MultipointToPolylineNamesItsOwnToolboxEntry()
        Dim pFunction As IGPFunction = New ZENDADEX.LORBEVANFactory12().GetFunction("LORBEVANMultipointToPolyline")
        ' FullName, cast to IGPName, carries the toolbox entry's name and category.
        Dim pName As IGPName = CType(pFunction.FullName, IGPName)
        Assert.Equal("LORBEVANMultipointToPolyline", pName.Name)
        Assert.Equal("Convert", pName.Category)
    End Sub

    <Theory>
    <InlineData("LORBEVANDensify", 2, "Max segment length")>
    <InlineData("LORBEVANDensifyPolygons", 2, "Densify tolerance")>
    <InlineData("LORBEVANDispersePoints", 2, "Tolerance")>
    <InlineData("LORBEVANFillPolygonHoles", 2, "Max Area of holes to be filled.")>
    <InlineData("LORBEVANFindClosestPoint", 2, "Cut Off distance (in the units of the spatial reference of the input dataset)")>
    <InlineData("LORBEVANGeneralize", 2, "Generalize tolerance")>
    <InlineData("LORBEVANGeneralizePolygons", 2, "Generalize tolerance")>
    <InlineData("LORBEVANGetZChars", 4, "NODATA Value")>
    Public Sub NegativeValuesAreRefused(ByVal sTool As String, ByVal iParam As Integer, ByVal sDisplayName As String)
        Dim c = ValidRun(sTool, NewFolder())
        ' If the parameter lies beyond the arguments ValidRun supplies, "#" fills the gap. For
        ' GetZChars, three arguments grow to five, and index 4 becomes "-1".
        Dim args As New List(Of String)(c.Args)
        Do While args.Count <= iParam
            args.Add("#")
        Loop
        args(iParam) = "-1"
        Dim r = Run(sTool, args.ToArray())
        Assert.Equal(1, r.Code)
        ' The message is the display name, a colon, two spaces, and then the fixed text.
        Assert.Contains(sDisplayName & ":  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Theory>
    <InlineData("LORBEVANDensify")>
    <InlineData("LORBEVANDensifyPolygons")>
    <InlineData("LORBEVANDispersePoints")>
    <InlineData("LORBEVANDissolvePolygons")>
    <InlineData("LORBEVANEliminate")>
    <InlineData("LORBEVANErase")>
    <InlineData("LORBEVANExplodeMultiPart")>
    <InlineData("LORBEVANExportNodes")>
    <InlineData("LORBEVANFeaturesToEnvelopes")>
    <InlineData("LORBEVANFeaturesToRectangles")>
    <InlineData("LORBEVANFillPolygonHoles")>
    <InlineData("LORBEVANFindClosestPoint")>
    <InlineData("LORBEVANFlipPolylineZ")>
    <InlineData("LORBEVANGeneralize")>
    <InlineData("LORBEVANGeneralizePolygons")>
    <InlineData("LORBEVANGetZChars")>
    <InlineData("LORBEVANIntersectPolygons")>
    <InlineData("LORBEVANLinesFromPointDirDist")>
    <InlineData("LORBEVANMerge")>
    <InlineData("LORBEVANMergeMulti")>
    <InlineData("LORBEVANMoveShapes")>
    <InlineData("LORBEVANMultipointToPolyline")>
    Public Sub AnExistingOutputIsAnErrorUnlessOverwriteIsOn(ByVal sTool As String)
        Dim d As String = NewFolder()
        Dim c = ValidRun(sTool, d)
        ' A point layer is written at out.shp whatever the tool's output type. Only the path being
        ' taken is tested, and no overwrite flag is passed to Run.
        WriteShapefile(Path.Combine(d, "out.shp"), {PointAt(0, 0)})
        Dim r = Run(sTool, c.Args)
        Assert.Equal(1, r.Code)
        Assert.Contains(Win(Path.Combine(d, "out.shp")) & " exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub ZToolsRefuseInputsWithoutZ()
        Dim d As String = NewFolder()
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        Dim r = Run("LORBEVANFlipPolylineZ", {Lines(d), sOut, "true"})
        ' The wording differs between tools: two spaces before "values" here, one for GetZChars.
        ' The assertions must keep each exact.
        Assert.Contains("Input Dataset does not have Z  values", r.Output)
        ' Only the input and output are given, so GetZChars' number parameters stay unset.
        r = Run("LORBEVANGetZChars", {Lines(d), sOut})
        Assert.Contains("Input Dataset does not have Z values", r.Output)
        ' Three "#" skip the optional parameters so "Z" lands at index 5, the slot where ValidRun
        ' passes "None".
        r = Run("LORBEVANExportToGoogleEarth", {Lines(d), Win(Path.Combine(d, "l.kml")), "#", "#", "#", "Z"})
        Assert.Contains("The selected Feature class does not have Z values", r.Output)
        ' Recorded is checked only after the last of the three runs.
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub OverlayAndMergeToolsRefuseAnotherGeographicCoordinateSystem()
        ' Zones receives this system while Parcels receives WGS84, so the files differ only in
        ' their .prj.
        Const NAD27 As String = "GEOGCS[""GCS_North_American_1927"",DATUM[""D_North_American_1927"",SPHEROID[""Clarke_1866"",6378206.4,294.9786982]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
        Const Refusal As String = "The input and reference datasets should have the same Geographic Coordinate System."
        Dim d As String = NewFolder()
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        Dim sParcels As String = Parcels(d, WGS84)
        Dim sZones As String = Zones(d, NAD27)
        ' All three tools take the same argument layout: parcels first, zones second, then the
        ' output.
        For Each sTool In {"LORBEVANErase", "LORBEVANIntersectPolygons", "LORBEVANMerge"}
            Dim r = Run(sTool, {sParcels, sZones, sOut})
            Assert.Equal(1, r.Code)
            Assert.Contains(Refusal, r.Output)
            Assert.Empty(r.Recorded)
        Next
    End Sub

    <Fact>
    Public Sub MergesRefuseDatasetsOfAnotherShapeType()
        Dim d As String = NewFolder()
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        ' Points against lines is refused by Merge before anything is recorded.
        Dim r = Run("LORBEVANMerge", {Points(d), Lines(d), sOut})
        Assert.Contains("Base and Merge datasets must have the same Shape Type.", r.Output)
        ' b.shp matches the base and lines.shp does not. The message names only lines.shp, in its
        ' Win form, followed by two spaces.
        r = Run("LORBEVANMergeMulti", {Points(d), Points(d, "b") & ";" & Lines(d), sOut})
        Assert.Contains(Win(d & "/lines.shp") & "  different Shape Type from the base dataset", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub ImportsRefuseMissingFilesAndOtherKinds()
        Dim d As String = NewFolder()
        Dim sOut As String = Win(d & "/out.gdb")
        ' Each tuple holds the tool, a file name, the input's display name and the wrong-kind
        ' message. The extensions differ from those in ValidRun, so alternate accepted kinds get
        ' covered.
        Dim cases = {("LORBEVANImportFromDXF", "site.dxf", "Input DXF file", "DXF file expected."),
                     ("LORBEVANImportFromMapInfo", "roads.mid", "Input MID or TAB file", "MID or TAB file expected."),
                     ("LORBEVANImportFromGoogle", "places.kmz", "Input KML or KMZ file", "KML or KMZ file expected."),
                     ("LORBEVANGenerate", "coords.csv", "Input text file (.TXT, .ASC, .CSV)", "TXT, ASC or CSV file expected.")}
        ' Creating out.gdb first keeps the output valid, so only the input decides each outcome.
        Folder(d, "out.gdb")
        ' The third argument is Generate's shape type; the other tools have two parameters and ignore it.
        For Each c In cases
            ' The file is not yet written, so the input is refused as missing.
            Dim r = Run(c.Item1, {Win(Path.Combine(d, c.Item2)), sOut, "Point"})
            Assert.Contains(c.Item3 & " does not exist.", r.Output)
            ' Once the file exists under an accepted extension, the same arguments must succeed.
            TextFile(d, c.Item2)
            r = Run(c.Item1, {Win(Path.Combine(d, c.Item2)), sOut, "Point"})
            Assert.Equal(0, r.Code)
            ' notes.doc exists but has the wrong extension, which gives the kind message. Recorded
            ' below belongs to this run.
            r = Run(c.Item1, {TextFile(d, "notes.doc"), sOut, "Point"})
            Assert.Contains(c.Item4, r.Output)
            Assert.Empty(r.Recorded)
        Next
    End Sub

    <Fact>
    Public Sub ImportFromGoogleWantsAnExistingGeodatabase()
        Dim d As String = NewFolder()
        Dim sKml As String = TextFile(d, "places.kml")
        ' none.gdb is never created, so the workspace is missing.
        Dim r = Run("LORBEVANImportFromGoogle", {sKml, Win(d & "/none.gdb")})
        Assert.Contains("out_workspace does not exist.", r.Output)
        ' server.sde exists as a file, but it is not a supported output workspace.
        r = Run("LORBEVANImportFromGoogle", {sKml, TextFile(d, "server.sde")})
        Assert.Contains("out_workspace Unsupported output workspace", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub ExportToGoogleEarthChecksItsFileAndZSettings()
        Dim d As String = NewFolder()
        Dim sPts As String = Points(d)
        ' pts.txt fails the KML or KMZ extension check.
        Dim r = Run("LORBEVANExportToGoogleEarth", {sPts, Win(d & "/pts.txt")})
        Assert.Contains("Output file should have an extension of .KML or .KMZ.", r.Output)
        ' The missing folder is refused before the extension check matters.
        r = Run("LORBEVANExportToGoogleEarth", {sPts, Win(d & "/missing/pts.kml")})
        Assert.Contains("Output File (Include the extension: KML or KMZ): Folder missing does not exist.", r.Output)
        ' A Z type of Field or Constant makes its matching value parameter required.
        r = Run("LORBEVANExportToGoogleEarth", {sPts, Win(d & "/pts.kml"), "#", "#", "#", "Field"})
        Assert.Contains("Z field (If Field is selected as Z Type) Value is required.", r.Output)
        r = Run("LORBEVANExportToGoogleEarth", {sPts, Win(d & "/pts.kml"), "#", "#", "#", "Constant"})
        Assert.Contains("Z Constant (If Constant is selected as Z Type) Value is required.", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub DissolvePolygonsChecksItsOutputFolderAndFitsRulesToFieldTypes()
        Dim d As String = NewFolder()
        Dim sIn As String = Parcels(d)
        Dim r = Run("LORBEVANDissolvePolygons", {sIn, Win(d & "/missing/out.shp")})
        ' The folder in this message keeps the "/missing" form as it was built here, without Win.
        Assert.Contains("Output Feature Class: " & d & "/missing does not exist", r.Output)
        r = Run("LORBEVANDissolvePolygons", {sIn, Win(d & "/out.shp"), "NAME", "POP FIRST;NAME MAX"})
        ' Index 4 is the statistics, because index 0 holds the operation name. "POP FIRST;NAME
        ' MAX" comes out as "POP SUM;NAME FIRST": numeric POP gets SUM and text NAME gets FIRST.
        Assert.Equal("POP SUM;NAME FIRST", r.Recorded(4))
    End Sub

    <Fact>
    Public Sub EliminateByJoinFieldNeedsTheField()
        Dim d As String = NewFolder()
        ' Index 3 is the expression, and the join field at index 4 is absent. JoinField
        ' elimination is therefore refused.
        Dim r = Run("LORBEVANEliminate", {Parcels(d), Win(d & "/out.shp"), "JoinField", "AREA < 10"})
        Assert.Equal(1, r.Code)
        Assert.Contains("The field required for this elimination method is not found!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub EliminatePassesAnExpressionWithQuotedFieldNamesWhole()
        Dim c = ValidRun("LORBEVANEliminate", NewFolder())
        ' Index 3 is the expression slot; the recorded copy sits at 4. The quoted name must come
        ' through unsplit and with its quotes intact.
        c.Args(3) = """POP"" < 10"
        Assert.Equal("""POP"" < 10", Run("LORBEVANEliminate", c.Args).Recorded(4))
    End Sub

    <Fact>
    Public Sub EmptyChoicesTakeTheToolsDefaults()
        Dim d As String = NewFolder()
        Dim sOut As String = Win(Path.Combine(d, "out.shp"))
        ' With all three flags unset, recorded entries 3 to 5 are True.
        Dim r = Run("LORBEVANExportNodes", {Lines(d), sOut, "#", "#", "#", "LID"})
        Assert.Equal({"True", "True", "True"}, r.Recorded.Skip(3).Take(3))
        ' With the method omitted, the last recorded value is LongestSegment.
        r = Run("LORBEVANFeaturesToRectangles", {Parcels(d), sOut})
        Assert.Equal("LongestSegment", r.Recorded.Last())
    End Sub
End Class
