Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports NetTopologySuite.Features

''' <summary>
''' Runner tools Coordinates … CreateTilesOrigin: the command each tool hands the runner for a
''' valid input, then the rules their Validate and Execute check, all through the host.
''' </summary>
Public Class RunnerToolsFromCoordinatesTests

    ''' <summary>
    ''' A geographic system on NAD 1927 and the Clarke 1866 spheroid, different from the one under
    ''' UTM33N, for the tests that need a second dataset in another geographic system.
    ''' </summary>
    Private Const NAD27 As String = "GEOGCS[""GCS_North_American_1927"",DATUM[""D_North_American_1927"",SPHEROID[""Clarke_1866"",6378206.4,294.9786982]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

    ''' <summary>
    ''' The inputs every row reads, written once. Lines span 1000 x 3000 and polygons 1000 x 1000,
    ''' so the fuzzy tolerances computed from them are 0.002 and 0.001.
    ''' </summary>
    Private Shared ReadOnly Data As String = MakeData()

    ''' <summary>
    ''' All inputs live in one folder, made once when the class is first used and shared by every
    ''' case.
    ''' </summary>
    Private Shared Function MakeData() As String
        Dim sDir As String = NewFolder()
        ' Line rows get NAME a and b, and ELEV 10.5 and 21.0.
        Dim lineRow = Function(i As Integer) New AttributesTable From {{"NAME", {"a", "b"}(i)}, {"ELEV", 10.5 * (i + 1)}}
        Dim pointRow = Function(i As Integer) New AttributesTable From {{"NAME", "p" & i}, {"ELEV", 1.0 * i}}
        ' The two lines run from (0, 0) through (500, 1500) to (1000, 3000).
        WriteShapefile(Path.Combine(sDir, "lines.shp"), {Line(Pt(0, 0), Pt(500, 1500)), Line(Pt(500, 1500), Pt(1000, 3000))}, UTM33N, lineRow)
        ' Squares at (0, 0) and (600, 600), each 400 wide, together span 0 to 1000 on both axes,
        ' the extent CreateTilesExtent records.
        WriteShapefile(Path.Combine(sDir, "polys.shp"), {Square(0, 0, 400), Square(600, 600, 400)}, UTM33N, Function(i) New AttributesTable From {{"CODE", "c" & i}})
        ' Its lower-left corner (300, 300) is the origin CreateTilesOrigin records when this file
        ' is the reference layer.
        WriteShapefile(Path.Combine(sDir, "polys2.shp"), {Square(300, 300, 400)}, UTM33N)
        ' Point rows get NAME p0, p1, p2 and ELEV 0, 1, 2; pts2 takes the first two of these.
        WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(0, 0), PointAt(100, 50), PointAt(200, 300)}, UTM33N, pointRow)
        WriteShapefile(Path.Combine(sDir, "pts2.shp"), {PointAt(50, 50), PointAt(150, 150)}, UTM33N, pointRow)
        ' These have the same shapes as polys2 and the first point of pts2, but are in NAD27, for
        ' the geographic-system refusals.
        WriteShapefile(Path.Combine(sDir, "n27polys.shp"), {Square(300, 300, 400)}, NAD27)
        WriteShapefile(Path.Combine(sDir, "n27pts.shp"), {PointAt(50, 50)}, NAD27)
        Return sDir
    End Function

    ''' <summary>A row's "|"-separated texts: {d} is the data folder as paths are typed, {w} as the workspace names it.</summary>
    Private Shared Function Expand(ByVal sText As String) As String()
        ' Paths go in as Win(Data) and come back from the workspace as Data, which is why expected
        ' commands use {w} for inputs and {d} for outputs; only "|" splits, so a ";" list stays
        ' one argument.
        Return sText.Replace("{d}", Win(Data)).Replace("{w}", Data).Split("|"c)
    End Function

    ''' <summary>The arguments of a valid row with one replaced.</summary>
    Private Shared Function ValidArgsWith(ByVal sTool As String, ByVal index As Integer, ByVal sValue As String) As String()
        ' Expand builds a new array on each call, so changing one argument leaves Rows as written;
        ' index counts from 0 over the arguments, without the tool name.
        Dim args As String() = Expand(Rows.First(Function(r) r(0) = sTool)(1))
        args(index) = sValue
        Return args
    End Function

    ' Tool, its arguments, the command the runner records.
    Private Shared ReadOnly Rows As String()() = {
        New String() {"LORBEVANFeaturesToCircles", "{d}\lines.shp|{d}\out.shp", "FeaturesToCircles|{w}\lines.shp|{d}\out.shp"},
        New String() {"LORBEVANFeaturesToConvexPolygons", "{d}\polys.shp|{d}\out.shp", "FeaturesToConvexPolygons|{w}\polys.shp|{d}\out.shp"},
        New String() {"LORBEVANAdvancedMerge", "{d}\polys.shp|{d}\polys2.shp|{d}\out.shp|High|true", "AdvancedMerge|{w}\polys.shp|{w}\polys2.shp|{d}\out.shp|HIGH|True"},
        New String() {"LORBEVANAggregatePolygons", "{d}\polys.shp|{d}\out.shp|5|2", "AggregatePolygons|{w}\polys.shp|{d}\out.shp|5|2"},
        New String() {"LORBEVANAllocate", "{d}\pts.shp|{d}\pts2.shp|{d}\links.shp|{d}\centers.shp|2|NAME|ID|NAME|500|true", "Allocate|{w}\pts.shp|{w}\pts2.shp|{d}\links.shp|{d}\centers.shp|2|NAME|ID|NAME|500|True"},
        New String() {"LORBEVANBatchClip", "{d}\lines.shp;{d}\pts.shp|{d}\polys.shp|{d}|_c", "BatchClip|{w}\lines.shp;{w}\pts.shp;|{w}\polys.shp|{d}|_c"},
        New String() {"LORBEVANBatchErase", "{d}\lines.shp;{d}\pts.shp|{d}\polys.shp|{d}|#", "BatchErase|{w}\lines.shp;{w}\pts.shp;|{w}\polys.shp|{d}"},
        New String() {"LORBEVANBufferPolylines", "{d}\lines.shp|{d}\out.shp|Both|Round|25|#|true|NAME|ELEV MAX|true", "BufferPolylines|{w}\lines.shp|{d}\out.shp|Both|Round|25||True|NAME|ELEV MAX|True"},
        New String() {"LORBEVANBuildPolygons", "{d}\lines.shp|{d}\out.shp|#|{d}\pts.shp", "BuildPolygons|{w}\lines.shp|{d}\out.shp|0.002|{w}\pts.shp"},
        New String() {"LORBEVANBuildThiessen", "{d}\pts.shp|{d}\out.shp|50", "BuildThiessen|{w}\pts.shp|{d}\out.shp|50"},
        New String() {"LORBEVANCleanContourGaps", "{d}\lines.shp|{d}\out.shp|2.5|ELEV", "CleanContourGaps|{w}\lines.shp|{d}\out.shp|2.5|ELEV"},
        New String() {"LORBEVANCleanDangle", "{d}\lines.shp|{d}\out.shp|5|true|#", "CleanDangles|{w}\lines.shp|{d}\out.shp|5|True|0.002"},
        New String() {"LORBEVANCleanGaps", "{d}\polys.shp|{d}\out.shp|true|#", "CleanGaps|{w}\polys.shp|{d}\out.shp|True|0.001"},
        New String() {"LORBEVANCleanPoints", "{d}\pts.shp|{d}\out.shp|{d}\dups.shp", "CleanPoints|{w}\pts.shp|{d}\out.shp|{d}\dups.shp"},
        New String() {"LORBEVANCleanPolygon", "{d}\polys.shp|{d}\out.shp|#|{d}\overlaps.shp", "CleanPolygons|{w}\polys.shp|{d}\out.shp|0.001|{d}\overlaps.shp"},
        New String() {"LORBEVANCleanPolyline", "{d}\lines.shp|{d}\out.shp|#|{d}\dups.shp", "CleanPolylines|{w}\lines.shp|{d}\out.shp|0.002|{d}\dups.shp"},
        New String() {"LORBEVANCleanPseudo", "{d}\lines.shp|{d}\out.shp|NAME|ELEV Sum", "CleanPseudoNodes|{w}\lines.shp|{d}\out.shp|NAME|NAME First;ELEV Sum;ID First"},
        New String() {"LORBEVANClosestFeatureDistance", "{d}\pts.shp|{d}\out.shp|100", "ClosestFeatureDistance|{w}\pts.shp|{d}\out.shp|100"},
        New String() {"LORBEVANCogoInverse", "{d}\lines.shp|{d}\out.shp|NorthAzimuth|DecimalDegrees|3|4|true|false", "CogoInverse|{w}\lines.shp|{d}\out.shp|True|False|NorthAzimuth|DecimalDegrees|3|4"},
        New String() {"LORBEVANConnectPoints", "{d}\pts.shp|{d}\out.shp|100|3|true", "ConnectPoints|{w}\pts.shp|{d}\out.shp|3|100|True"},
        New String() {"LORBEVANConnectToClosestPoint", "{d}\pts.shp|{d}\out.shp|100|true", "ConnectToClosestPoint|{w}\pts.shp|{d}\out.shp|100|True"},
        New String() {"LORBEVANConnectUnstructuredPoints", "{d}\pts.shp|{d}\out.shp|100|#", "ConnectUnstructuredPoints|{w}\pts.shp|{d}\out.shp|100|True"},
        New String() {"LORBEVANConvexHull", "{d}\pts.shp|{d}\out.shp", "ConvexHull|{w}\pts.shp|{d}\out.shp"},
        New String() {"LORBEVANCopyFields", "{d}\polys.shp|{d}\pts.shp|{d}\out.shp|NAME;ELEV", "CopyFields|{w}\polys.shp|{w}\pts.shp|{d}\out.shp|NAME;ELEV"},
        New String() {"LORBEVANCreateCenterlines", "{d}\polys.shp|{d}\out.shp|Inside|50|1", "CreateCenterlines|{w}\polys.shp|{d}\out.shp|in|50|1"},
        New String() {"LORBEVANCreateConcaveHull", "{d}\pts.shp|{d}\out.shp|30", "CreateConcaveHull|{w}\pts.shp|{d}\out.shp|30"},
        New String() {"LORBEVANCreateTilesExtent", "{d}\out.shp|Hexagon|Side|100|Pointy|true|{d}\polys.shp|#", "CreateTilesExtent|{d}\out.shp|Hexagon|Side|100|Pointy|True|{w}\polys.shp|0|0|1000|1000"},
        New String() {"LORBEVANCreateTilesOrigin", "{d}\out.shp|Triangle|4|3|RadiusIn|50|Pointy|false|#|10|20", "CreateTilesOrigin|{d}\out.shp|Triangle|4|3|RadiusIn|50|Pointy|False|10|20"},
        New String() {"LORBEVANDeleteMultipleFields", "{d}\pts.shp|{d}\out.shp|NAME;ELEV", "DeleteMultipleFields|{w}\pts.shp|{d}\out.shp|NAME;ELEV"}}

    ''' <summary>
    ''' There is one theory case per row: the tool, its argument texts and the expected command, all
    ''' still holding their placeholders.
    ''' </summary>
    Public Shared ReadOnly Property ValidRuns As TheoryData(Of String, String, String)
        Get
            Dim data As New TheoryData(Of String, String, String)
            For Each r In Rows
                data.Add(r(0), r(1), r(2))
            Next
            Return data
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(ValidRuns))>
    Public Sub EachToolHandsItsCommandToTheRunner(ByVal sTool As String, ByVal sArgs As String, ByVal sExpected As String)
        ' The recorded command starts with the runner's name for the tool, which can differ from
        ' the toolbox name (CleanDangle records CleanDangles), and carries the values the tool
        ' filled in or reformatted: "#" tolerances become 0.002 for lines and 0.001 for polygons,
        ' "true" becomes "True", and ConnectPoints records its count before its distance.
        Dim r = Run(sTool, Expand(sArgs))
        Assert.Equal(0, r.Code)
        ' The arrays are compared whole, so order and count matter: BatchErase drops its "#",
        ' BatchClip ends its input list with ";", and CreateTilesExtent's "#" becomes the four
        ' bounds 0, 0, 1000, 1000 of polys.shp.
        Assert.Equal(Expand(sExpected), r.Recorded)
    End Sub

    Public Shared ReadOnly Property ToolsCheckingTheOutputWorkspace As TheoryData(Of String)
        Get
            ' These are twenty tools, each with {d}\out.shp among its arguments, which the test
            ' below relies on to find the output.
            Return New TheoryData(Of String) From {
                "LORBEVANFeaturesToCircles", "LORBEVANFeaturesToConvexPolygons", "LORBEVANAdvancedMerge", "LORBEVANAggregatePolygons",
                "LORBEVANBufferPolylines", "LORBEVANBuildPolygons", "LORBEVANCleanContourGaps", "LORBEVANCleanDangle", "LORBEVANCleanGaps",
                "LORBEVANCleanPoints", "LORBEVANCleanPolygon", "LORBEVANCleanPolyline", "LORBEVANCleanPseudo", "LORBEVANClosestFeatureDistance",
                "LORBEVANCogoInverse", "LORBEVANConnectPoints", "LORBEVANConvexHull", "LORBEVANCopyFields", "LORBEVANCreateCenterlines",
                "LORBEVANCreateConcaveHull"}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(ToolsCheckingTheOutputWorkspace))>
    Public Sub ToolsRefuseAnOutputThatIsNeitherAShapefileNorInAGeodatabase(ByVal sTool As String)
        Dim args As String() = Expand(Rows.First(Function(row) row(0) = sTool)(1))
        ' IndexOf needs the exact text Expand made; a row without it would give -1 and fail on the
        ' next line.
        Dim iOut As Integer = System.Array.IndexOf(args, Win(Data) & "\out.shp")
        ' A .txt file in a plain folder is neither a shapefile nor a geodatabase feature class.
        args(iOut) = Win(Data) & "\out.txt"
        Dim r = Run(sTool, args)
        Assert.Equal(1, r.Code)
        Assert.Contains("Output Feature Class Unsupported output workspace", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Theory>
    <InlineData("LORBEVANAggregatePolygons", 2, "-1", "Aggregate tolerance")>
    <InlineData("LORBEVANAggregatePolygons", 3, "-1", "Area tolerance. The holes with area smaller than this tolerance will be removed. If 0 or missing - all holes will be removed.")>
    <InlineData("LORBEVANAllocate", 4, "0", "Number facilities to select")>
    <InlineData("LORBEVANAllocate", 8, "-1", "Cutoff distance")>
    <InlineData("LORBEVANBufferPolylines", 4, "-1", "Buffer Distance")>
    <InlineData("LORBEVANBuildPolygons", 2, "-1", "Fuzzy Tolerance")>
    <InlineData("LORBEVANCleanContourGaps", 2, "-1", "Gap Size")>
    <InlineData("LORBEVANCleanDangle", 2, "-1", "Dangling tolerance")>
    <InlineData("LORBEVANCleanDangle", 4, "-1", "Fuzzy tolerance")>
    <InlineData("LORBEVANCleanGaps", 3, "-1", "Fuzzy Tolerance")>
    <InlineData("LORBEVANCleanPolygon", 2, "-1", "Fuzzy Tolerance")>
    <InlineData("LORBEVANCleanPolyline", 2, "-1", "Fuzzy Tolerance")>
    <InlineData("LORBEVANClosestFeatureDistance", 2, "-1", "Search distance")>
    <InlineData("LORBEVANConnectPoints", 2, "-1", "Cutoff distance")>
    <InlineData("LORBEVANConnectToClosestPoint", 2, "-1", "Cut Off distance (in the units of the spatial reference of the input dataset)")>
    <InlineData("LORBEVANConnectUnstructuredPoints", 2, "-1", "Maximum Distance (in the units of the spatial reference of the input dataset)")>
    <InlineData("LORBEVANCreateCenterlines", 3, "-1", "Maximum Width (in the units of the spatial reference of the input dataset)")>
    <InlineData("LORBEVANCreateCenterlines", 4, "-1", "Minimum Width (in the units of the spatial reference of the input dataset)")>
    <InlineData("LORBEVANCreateConcaveHull", 2, "-1", "Distance Threshold")>
    <InlineData("LORBEVANCreateTilesOrigin", 2, "-1", "Number Columns")>
    <InlineData("LORBEVANCreateTilesOrigin", 3, "-1", "Number Rows")>
    <InlineData("LORBEVANCreateTilesOrigin", 5, "-1", "Size")>
    Public Sub ToolsRefuseNegativeValues(ByVal sTool As String, ByVal index As Integer, ByVal sValue As String, ByVal sDisplayName As String)
        ' Each case replaces one argument, indexed from 0, with a value below the allowed range;
        ' Allocate's count is refused at 0, so there zero counts as well.
        Dim r = Run(sTool, ValidArgsWith(sTool, index, sValue))
        Assert.Equal(1, r.Code)
        ' The message is the display name, a colon, then two spaces.
        Assert.Contains("Error: " & sDisplayName & ":  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    ''' <summary>The tolerance computed from the lines is 0.002, from the polygons 0.001.</summary>
    <Theory>
    <InlineData("LORBEVANBuildPolygons", 2, "0", 3, "0", "Fuzzy tolerance is 0. The default Fuzzy tolerance will be used!")>
    <InlineData("LORBEVANCleanDangle", 4, "1000", 5, "1000", "The assigned tolerance is far too big. The default Fuzzy tolerance will be used!")>
    <InlineData("LORBEVANCleanGaps", 3, "0.000001", 4, "1E-06", "The assigned tolerance is too small. Some of the problems might not be solved!")>
    <InlineData("LORBEVANCleanPolygon", 2, "5", 3, "5", "The assigned tolerance is too big. This might result in some unwanted aproximations of the input shapes!")>
    <InlineData("LORBEVANCleanPolyline", 2, "0.00001", 3, "1E-05", "The assigned tolerance is too small. Some of the problems might not be solved!")>
    Public Sub FuzzyToleranceFarFromTheComputedOneWarnsAndIsSentAsTyped(ByVal sTool As String, ByVal index As Integer, ByVal sValue As String, ByVal iSent As Integer, ByVal sSent As String, ByVal sWarning As String)
        ' The typed tolerance sits at index, and in the recorded command at iSent, one further
        ' along because the command name comes first; it is sent as the typed number's Double
        ' text, so 0.000001 reads 1E-06.
        Dim r = Run(sTool, ValidArgsWith(sTool, index, sValue))
        Assert.Equal(0, r.Code)
        Assert.Contains("Warning: " & sWarning, r.Output)
        Assert.Equal(sSent, r.Recorded(iSent))
    End Sub

    <Theory>
    <InlineData("LORBEVANAdvancedMerge", 1, "{d}\n27polys.shp")>
    <InlineData("LORBEVANAllocate", 1, "{d}\n27pts.shp")>
    <InlineData("LORBEVANBuildPolygons", 3, "{d}\n27pts.shp")>
    Public Sub SecondDatasetInAnotherGeographicSystemIsRefused(ByVal sTool As String, ByVal index As Integer, ByVal sDataset As String)
        ' The replaced argument is the second dataset: polys2 for AdvancedMerge, pts2 for
        ' Allocate, and the point layer for BuildPolygons.
        Dim r = Run(sTool, ValidArgsWith(sTool, index, Expand(sDataset)(0)))
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: The input and reference datasets should have the same Geographic Coordinate System.", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub AnExistingOutputStopsAdvancedMergeUnlessOverwriteIsSet()
        Dim sDir As String = NewFolder()
        Dim sOld As String = WriteShapefile(Path.Combine(sDir, "old.shp"), {Square(0, 0, 1)})
        ' Index 2 is AdvancedMerge's output, here a shapefile that already exists.
        Dim r = Run("LORBEVANAdvancedMerge", ValidArgsWith("LORBEVANAdvancedMerge", 2, sOld))
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: " & sOld & " exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)

        ' With overwrite set, the existing file is deleted, and its path is the fourth entry of
        ' the command, after the name and the two inputs.
        r = Run("LORBEVANAdvancedMerge", ValidArgsWith("LORBEVANAdvancedMerge", 2, sOld), bOverwrite:=True)
        Assert.Equal(0, r.Code)
        Assert.Contains("Warning: " & sOld & " exists. It will be overwritten", r.Output)
        Assert.False(File.Exists(Local(sOld)))
        Assert.Equal(sOld, r.Recorded(3))
    End Sub

    Public Shared ReadOnly Property ToolsWritingOutShp As TheoryData(Of String)
        Get
            Dim data As New TheoryData(Of String)
            ' This takes the rows whose arguments include {d}\out.shp, which covers more than the
            ' twenty above, such as BuildThiessen and both tile tools.
            For Each r In Rows.Where(Function(row) row(1).Contains("{d}\out.shp"))
                data.Add(r(0))
            Next
            Return data
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(ToolsWritingOutShp))>
    Public Sub AnExistingOutputStopsTheToolUnlessOverwriteIsSet(ByVal sTool As String)
        ' Each case gets a folder of its own, so one tool's old output cannot meet another's.
        Dim sOld As String = WriteShapefile(Path.Combine(NewFolder(), "old.shp"), {Square(0, 0, 1)})
        Dim args As String() = Expand(Rows.First(Function(row) row(0) = sTool)(1))
        args(System.Array.IndexOf(args, Win(Data) & "\out.shp")) = sOld
        Dim r = Run(sTool, args)
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: " & sOld & " exists. If you want to overwrite output", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub BufferPolylinesNeedsADistanceAndFitsUpdateRulesToTheFieldTypes()
        ' Index 4 is the distance; with the distance field at index 5 also "#", neither is given.
        Dim args As String() = ValidArgsWith("LORBEVANBufferPolylines", 4, "#")
        Dim r = Run("LORBEVANBufferPolylines", args)
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: At least one of the parameters (Buffer Distance field or Buffer Distance) is required", r.Output)
        Assert.Empty(r.Recorded)

        ' Each rule is replaced by one that fits the field's type: numeric ELEV gets SUM, text
        ' NAME gets FIRST, and ID, given with no rule, gets SUM; the result is recorded at 9, one
        ' after its argument index.
        args = ValidArgsWith("LORBEVANBufferPolylines", 8, "ELEV FIRST;NAME SUM;ID")
        r = Run("LORBEVANBufferPolylines", args)
        Assert.Equal(0, r.Code)
        Assert.Equal("ELEV SUM;NAME FIRST;ID SUM", r.Recorded(9))
    End Sub

    <Fact>
    Public Sub CleanPseudoNodesChecksPairedFieldsAndTheOutputFolder()
        ' ID, used as the paired field, loses its own "ID First" rule, and NAME keeps the First it
        ' had in the valid run.
        Dim r = Run("LORBEVANCleanPseudo", ValidArgsWith("LORBEVANCleanPseudo", 3, "ELEV RangeContinuous ID"))
        Assert.Equal(0, r.Code)
        Assert.Equal("NAME First;ELEV RangeContinuous ID", r.Recorded(4))
        ' The same entry given twice is recorded once.
        r = Run("LORBEVANCleanPseudo", ValidArgsWith("LORBEVANCleanPseudo", 3, "ELEV RangeContinuous ID;ELEV RangeContinuous ID"))
        Assert.Equal("NAME First;ELEV RangeContinuous ID", r.Recorded(4))

        r = Run("LORBEVANCleanPseudo", ValidArgsWith("LORBEVANCleanPseudo", 3, "ELEV RangeContinuous NOPE"))
        Assert.Contains("Error: Paired field not found", r.Output)
        Assert.Empty(r.Recorded)

        ' RangeAddress needs a numeric paired field, and NAME is text.
        r = Run("LORBEVANCleanPseudo", ValidArgsWith("LORBEVANCleanPseudo", 3, "ELEV RangeAddress NAME"))
        Assert.Contains("Error: Numeric paired field required", r.Output)
        Assert.Empty(r.Recorded)

        ' The output's folder does not exist; the message names it in the workspace form,
        ' Data\missing.
        r = Run("LORBEVANCleanPseudo", ValidArgsWith("LORBEVANCleanPseudo", 1, Win(Data) & "\missing\out.shp"))
        Assert.Contains("Error: Output Feature Class: " & Path.Combine(Data, "missing") & " does not exist", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub CopyFieldsDropsAFieldTheTargetHasAndThenHasNoneToCopy()
        ' With ID as the only field to copy, the list ends up empty and Validate refuses it.
        Dim r = Run("LORBEVANCopyFields", ValidArgsWith("LORBEVANCopyFields", 3, "ID"))
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: No fields selected.", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub TilesTakeTheirExtentOrOriginFromTheReferenceLayerOrAsTyped()
        ' The typed extent "10 20 1010 520" is split into four values, and "#" leaves the
        ' reference layer out.
        Dim r = Run("LORBEVANCreateTilesExtent", Expand("{d}\out.shp|Square|RadiusIn|100|Flat|false|#|10 20 1010 520"))
        Assert.Equal(Expand("CreateTilesExtent|{d}\out.shp|Square|RadiusIn|100|Flat|False|10|20|1010|520"), r.Recorded)

        ' With the reference layer given and both origin values "#", the origin comes from
        ' polys2's lower-left corner, 300, 300.
        r = Run("LORBEVANCreateTilesOrigin", Expand("{d}\out.shp|Square|4|3|Side|50|Flat|true|{d}\polys2.shp|#|#"))
        Assert.Equal(Expand("CreateTilesOrigin|{d}\out.shp|Square|4|3|Side|50|Flat|True|{w}\polys2.shp|300|300"), r.Recorded)
        ' A negative column count is still refused when the origin comes from a layer.
        r = Run("LORBEVANCreateTilesOrigin", Expand("{d}\out.shp|Square|-4|3|Side|50|Flat|true|{d}\polys2.shp|#|#"))
        Assert.Contains("Number Columns:  Negative values are not allowed!", r.Output)
        Assert.Empty(r.Recorded)

        ' With no reference layer and no origin there is nothing to place the grid, so the run
        ' fails.
        r = Run("LORBEVANCreateTilesOrigin", Expand("{d}\out.shp|Square|4|3|Side|50|Flat|false|#|#|#"))
        Assert.Equal(1, r.Code)
        Assert.Contains("Error: Vector Grid error: ", r.Output)
        Assert.Empty(r.Recorded)
    End Sub

    <Fact>
    Public Sub FeaturesToCirclesAndConvexPolygonsAreNamedAsTheirToolboxEntries()
        ' The factory is used directly, without the host, to read each tool's Name and the Name of
        ' its FullName.
        Dim pFactory As IGPFunctionFactory = New ZENDADEX.LORBEVANFactory12
        For Each sName In {"LORBEVANFeaturesToCircles", "LORBEVANFeaturesToConvexPolygons"}
            Dim pTool As IGPFunction = pFactory.GetFunction(sName)
            Assert.Equal(sName, pTool.Name)
            Assert.Equal(sName, CType(pTool.FullName, IGPName).Name)
        Next
    End Sub
End Class
