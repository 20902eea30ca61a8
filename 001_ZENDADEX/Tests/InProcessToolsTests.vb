Imports System.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports GDB = ESRI.ArcGIS.Geodatabase
Imports NE = NetTopologySuite.IO.Esri

''' <summary>
''' The six tools that work inside the host, run as the host runs them: the values and indexes they
''' leave in their input, and what their Validate and Execute refuse.
''' </summary>
Public Class InProcessToolsTests

    ' A point of WGS 84 / UTM zone 33N and its place, 48° 12' 30.50" N 16° 22' 15.25" E, worked out
    ' with the Krueger series of the transverse Mercator (the same series gives 5538630.703 m for
    ' 50° N on the central meridian, the known value).
    Private Const ViennaE As Double = 601849.4256, ViennaN As Double = 5340380.0063, Lat50N As Double = 5538630.7029
    ''' <summary>
    ''' Rounded to 8 places so they equal exactly what a run with precision "8" writes: 16 + 22/60 +
    ''' 15.25/3600 = 16.3709027778 becomes 16.37090278, and the latitude 48.2084722222 becomes
    ''' 48.20847222.
    ''' </summary>
    Private Shared ReadOnly ViennaLon As Double = Math.Round(16 + 22 / 60 + 15.25 / 3600, 8)
    Private Shared ReadOnly ViennaLat As Double = Math.Round(48 + 12 / 60 + 30.5 / 3600, 8)

    ''' <summary>
    ''' NetTopologySuite needs the ring closed, so callers repeat the first coordinate at the end.
    ''' </summary>
    Private Shared Function PolygonOf(ParamArray pts As Coordinate()) As Geometry
        Return New GeometryFactory().CreatePolygon(pts)
    End Function

    ''' <summary>
    ''' Each value of the column is converted with CDbl, in the order ReadColumn returns them.
    ''' </summary>
    Private Shared Function Doubles(ByVal sShp As String, ByVal sField As String) As Double()
        Return ReadColumn(sShp, sField).Select(Function(v) CDbl(v)).ToArray()
    End Function

    ''' <summary>The indexes the shapefile's class lists, each as "field unique ascending".</summary>
    Private Shared Function IndexesOf(ByVal sShp As String) As String()
        Dim sLocal As String = Local(sShp)
        ' The workspace is the shapefile's folder, and the class is its file name without the
        ' extension.
        Dim pWorkspace As GDB.IFeatureWorkspace = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(Path.GetDirectoryName(sLocal), 0)
        Dim pIndexes As GDB.IIndexes = pWorkspace.OpenFeatureClass(Path.GetFileNameWithoutExtension(sLocal)).Indexes
        ' Only the first field of each index is named, and the Booleans print as True or False,
        ' giving for example "Shape False True".
        Return Enumerable.Range(0, pIndexes.IndexCount).Select(Function(i) pIndexes.Index(i).Fields.Field(0).Name & " " & pIndexes.Index(i).IsUnique & " " & pIndexes.Index(i).IsAscending).ToArray()
    End Function

    <Fact>
    Public Sub PointCoordinatesWritesXYAndTheLatLonOfProjectedPoints()
        Dim sDir As String = NewFolder()
        ' The second point lies on zone 33N's central meridian, so its longitude comes out as
        ' exactly 15 and its latitude as 50.
        Dim pts As Geometry() = {PointAt(ViennaE, ViennaN), PointAt(500000, Lat50N)}
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), pts, UTM33N)
        ' Precision 3 rounds the stored 601849.4256 to 601849.426 and 5340380.0063 to 5340380.006.
        Dim r = RunHost("LORBEVANPointCoordinates", sIn, "Dataset Units", "3", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({601849.426, 500000.0}, Doubles(sIn, "ET_X"))
        Assert.Equal({5340380.006, 5538630.703}, Doubles(sIn, "ET_Y"))

        ' This is a second run on the same file, and the degree fields are added beside ET_X and
        ' ET_Y.
        r = RunHost("LORBEVANPointCoordinates", sIn, "Decimal Degrees", "8", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({ViennaLon, 15.0}, Doubles(sIn, "ET_Lon"))
        Assert.Equal({ViennaLat, 50.0}, Doubles(sIn, "ET_Lat"))
        ' Only the written values are in degrees; the points are stored exactly as they were.
        Dim first As Coordinate = NE.Shapefile.ReadAllGeometries(Local(sIn))(0).Coordinate
        Assert.Equal({ViennaE, ViennaN}, {first.X, first.Y})

        ' A fresh file is used because sIn now has numeric ET_Lon and ET_Lat, and the last test
        ' shows that degrees-minutes-seconds text is refused into such fields.
        Dim sDms As String = WriteShapefile(Path.Combine(sDir, "dms.shp"), pts, UTM33N)
        ' With "true" the direction letter is appended; precision 2 applies to the seconds, so
        ' 15.25 stays 15.25 and whole degrees print as 00' 00.00".
        r = RunHost("LORBEVANPointCoordinates", sDms, "Degrees Minutes Seconds", "2", "true")
        Assert.Equal(0, r.Code)
        Assert.Equal({"16° 22' 15.25"" E", "15° 00' 00.00"" E"}, ReadColumn(sDms, "ET_Lon"))
        Assert.Equal({"48° 12' 30.50"" N", "50° 00' 00.00"" N"}, ReadColumn(sDms, "ET_Lat"))
    End Sub

    <Fact>
    Public Sub PointCoordinatesWritesAGeographicPointAsItIs()
        Dim sDir As String = NewFolder()
        ' The point is about 73° 59' 8.4" W and 33° 51' 35.9" S, stored in a geographic system, so
        ' nothing is projected.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "geo.shp"), {PointAt(-(73 + 59 / 60 + 8.4 / 3600), -(33 + 51 / 60 + 35.9 / 3600))}, WGS84)
        ' Precision 1 gives one decimal of seconds, padded to two whole digits as 08.4.
        Dim r = RunHost("LORBEVANPointCoordinates", sIn, "Degrees Minutes Seconds", "1", "false")
        Assert.Equal(0, r.Code)
        ' Right-aligned in 16 characters; with no direction a minus sign marks west and south.
        Assert.Equal({"  -73° 59' 08.4"""}, ReadColumn(sIn, "ET_Lon"))
        Assert.Equal({"  -33° 51' 35.9"""}, ReadColumn(sIn, "ET_Lat"))
    End Sub

    <Fact>
    Public Sub PolylineCoordinatesWritesThePointAtTheGivenShareOfEachLine()
        Dim sDir As String = NewFolder()
        ' Each 2000 m line is centred on a point of the point test, so its midpoint gives the same
        ' degrees.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "roads.shp"), {Line(Pt(ViennaE - 1000, ViennaN), Pt(ViennaE + 1000, ViennaN)), Line(Pt(499000, Lat50N), Pt(501000, Lat50N))}, UTM33N)
        ' The share 0.5 names the fields P_50_*, just as 0.25 names P_25_* below.
        Dim r = RunHost("LORBEVANPolylineCoordinates", sIn, "0.5", "Decimal Degrees", "8", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({ViennaLon, 15.0}, Doubles(sIn, "P_50_Lon"))
        Assert.Equal({ViennaLat, 50.0}, Doubles(sIn, "P_50_Lat"))

        ' There is no spatial reference, yet dataset units still work; the line is 10 + 20 = 30
        ' long, so a quarter, 7.5, falls on the first segment at (7.5, 0).
        Dim sBends As String = WriteShapefile(Path.Combine(sDir, "bends.shp"), {Line(Pt(0, 0), Pt(10, 0), Pt(10, 20))})
        r = RunHost("LORBEVANPolylineCoordinates", sBends, "0.25", "Dataset Units", "2", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({7.5}, Doubles(sBends, "P_25_X"))
        Assert.Equal({0.0}, Doubles(sBends, "P_25_Y"))
    End Sub

    <Fact>
    Public Sub PolygonCoordinatesWritesTheCentreOrAPointInside()
        Dim sDir As String = NewFolder()
        ' An L whose centre of gravity, (11, 11), lies in the missing corner.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "ell.shp"), {PolygonOf(Pt(0, 0), Pt(0, 30), Pt(10, 30), Pt(10, 10), Pt(30, 10), Pt(30, 0), Pt(0, 0))})
        Dim r = RunHost("LORBEVANPolygonCoordinates", sIn, "Center", "Dataset Units", "2", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({11.0}, Doubles(sIn, "Center_X"))
        Assert.Equal({11.0}, Doubles(sIn, "Center_Y"))

        r = RunHost("LORBEVANPolygonCoordinates", sIn, "Label", "Dataset Units", "2", "false")
        Assert.Equal(0, r.Code)
        Dim x As Double = Doubles(sIn, "Label_X")(0), y As Double = Doubles(sIn, "Label_Y")(0)
        ' A label point must fall inside the L, within the 30 x 30 box and in the arm with x < 10
        ' or the one with y < 10, so it cannot be the centre (11, 11).
        Assert.True(x > 0 AndAlso y > 0 AndAlso x < 30 AndAlso y < 30 AndAlso (x < 10 OrElse y < 10), "label point " & x & " " & y)

        ' The 100 m square is centred on the Vienna point, so its centre gives the same DMS text
        ' as that point.
        Dim sLots As String = WriteShapefile(Path.Combine(sDir, "lots.shp"), {Square(ViennaE - 50, ViennaN - 50, 100)}, UTM33N)
        r = RunHost("LORBEVANPolygonCoordinates", sLots, "Center", "Degrees Minutes Seconds", "2", "true")
        Assert.Equal(0, r.Code)
        Assert.Equal({"16° 22' 15.25"" E"}, ReadColumn(sLots, "Center_Lon"))
        Assert.Equal({"48° 12' 30.50"" N"}, ReadColumn(sLots, "Center_Lat"))
    End Sub

    <Fact>
    Public Sub FieldMarkDuplicatesCountsEachRepeatOrNamesItsFirst()
        Dim sDir As String = NewFolder()
        Dim names As String() = {"A", "B", "A", "C", "B", "A"}
        ' Each point's X is its index; attrs receives the same index, so row i carries names(i).
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), names.Select(Function(s, i) PointAt(i, 0)).ToArray(), attrs:=Function(i) New AttributesTable From {{"NAME", names(i)}})
        Dim r = RunHost("LORBEVANFieldMarkDuplicates", sIn, "NAME", "Count")
        Assert.Equal(0, r.Code)
        ' In Count mode each repeat is numbered by how many of the same value came before it, so A
        ' at rows 0, 2 and 5 gives 0, 1 and 2.
        Assert.Equal({0, 0, 1, 0, 1, 2}, ReadColumn(sIn, "ET_DUP").Select(Function(v) CInt(v)))

        ' ID: the first of each value gets -1, a repeat the FID of that first one.
        r = RunHost("LORBEVANFieldMarkDuplicates", sIn, "NAME", "ID")
        Assert.Equal(0, r.Code)
        ' A's first row is FID 0 and B's is FID 1, so the repeats at rows 2, 4 and 5 read 0, 1 and
        ' 0; this run rewrites the ET_DUP made by the previous one.
        Assert.Equal({-1, -1, 0, -1, 1, 0}, ReadColumn(sIn, "ET_DUP").Select(Function(v) CInt(v)))
    End Sub

    ''' <summary>The mark field is made a long integer; with no type it was a short one, which stops at 32767.</summary>
    <Fact>
    Public Sub FieldMarkDuplicatesCountsPastAShortInteger()
        Dim sDir As String = NewFolder()
        ' 32770 equal names give counts 0 to 32769, and the last one is past 32767.
        Dim pts As Geometry() = Enumerable.Range(0, 32770).Select(Function(i) PointAt(i, 0)).ToArray()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "many.shp"), pts, attrs:=Function(i) New AttributesTable From {{"NAME", "A"}})
        Dim r = RunHost("LORBEVANFieldMarkDuplicates", sIn, "NAME", "Count")
        Assert.Equal(0, r.Code)
        Assert.Equal(32769, CInt(ReadColumn(sIn, "ET_DUP").Last()))
    End Sub

    <Fact>
    Public Sub IndexToolsAddTheirIndexToTheShapefile()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "parcels.shp"), {Square(0, 0, 10), Square(20, 0, 10)})
        ' The two flags after the field come out as the index's unique and ascending values.
        Dim r = RunHost("LORBEVANAttributeIndex", sIn, "ID", "true", "false")
        Assert.Equal(0, r.Code)
        Assert.Equal({"ID True False"}, IndexesOf(sIn))

        r = RunHost("LORBEVANSpatialIndex", sIn)
        Assert.Equal(0, r.Code)
        ' The spatial index is listed after the attribute index, on Shape, not unique and
        ' ascending.
        Assert.Equal({"ID True False", "Shape False True"}, IndexesOf(sIn))
    End Sub

    <Fact>
    Public Sub AttributeIndexRefusesFieldsItCannotIndex()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "parcels.shp"), {Square(0, 0, 10)}, attrs:=Function(i) New AttributesTable From {{"OWNER", "Smith"}})
        ' PARCEL is not a field of the file; each of these runs fails before any index is made, as
        ' the empty list at the end checks.
        Dim r = RunHost("LORBEVANAttributeIndex", sIn, "PARCEL", "false", "true")
        Assert.Equal(1, r.Code)
        Assert.Contains("Field not found", r.Output)
        r = RunHost("LORBEVANAttributeIndex", sIn, "Shape", "false", "true")
        ' Shape is refused with a pointer to the spatial-index tool.
        Assert.Contains("Use Add Spatial Index Tool instead", r.Output)
        ' A text column written with no width given is 254 characters wide.
        r = RunHost("LORBEVANAttributeIndex", sIn, "OWNER", "false", "true")
        Assert.Contains("Can not create index on fields with length greater than 80", r.Output)
        Assert.Empty(IndexesOf(sIn))
    End Sub

    <Fact>
    Public Sub IndexToolsReportAnIndexTheShapefileAlreadyHas()
        Dim sDir As String = NewFolder()
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "parcels.shp"), {Square(0, 0, 10)})
        ' The first index succeeds; the same index again fails with exit code 1, and so does a
        ' second spatial index below.
        Assert.Equal(0, RunHost("LORBEVANAttributeIndex", sIn, "ID", "false", "true").Code)
        Dim r = RunHost("LORBEVANAttributeIndex", sIn, "ID", "false", "true")
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Add Attribute IndexCheck log file for details.", r.Output)

        Assert.Equal(0, RunHost("LORBEVANSpatialIndex", sIn).Code)
        r = RunHost("LORBEVANSpatialIndex", sIn)
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Add Spatial Index function", r.Output)
    End Sub

    <Fact>
    Public Sub FieldMarkDuplicatesRefusesAMarkFieldThatIsNotANumber()
        Dim sDir As String = NewFolder()
        ' ET_DUP already exists as a date field, which can hold neither a count nor an ID, so the
        ' run fails with 1.
        Dim sIn As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(0, 0), PointAt(1, 0)}, attrs:=Function(i) New AttributesTable From {{"NAME", "A"}, {"ET_DUP", New DateTime(2020, 1, 1)}})
        Dim r = RunHost("LORBEVANFieldMarkDuplicates", sIn, "NAME", "Count")
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Polygon Coordinates function", r.Output)
    End Sub

    <Fact>
    Public Sub CoordinatesToolsNeedAKnownSystemForDegrees()
        Dim sDir As String = NewFolder()
        ' No spatial reference is given, so degrees cannot be worked out; dataset units, as in the
        ' bends test, need none.
        Dim r = RunHost("LORBEVANPointCoordinates", WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(1, 1)}), "Decimal Degrees", "2", "false")
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Point Coordinates function Could not identify the input spatial reference", r.Output)
        r = RunHost("LORBEVANPolylineCoordinates", WriteShapefile(Path.Combine(sDir, "lines.shp"), {Line(Pt(0, 0), Pt(1, 1))}), "0.5", "Degrees Minutes Seconds", "2", "false")
        Assert.Contains("Error occured in Polyline Coordinates function Could not identify the input spatial reference", r.Output)
        r = RunHost("LORBEVANPolygonCoordinates", WriteShapefile(Path.Combine(sDir, "polys.shp"), {Square(0, 0, 1)}), "Center", "Decimal Degrees", "2", "false")
        Assert.Contains("Error occured in Polygon Coordinates function Could not identify the input spatial reference", r.Output)
    End Sub

    <Fact>
    Public Sub CoordinatesToolsRefuseADatasetWithNoFeatures()
        Dim sDir As String = NewFolder()
        ' Each tool gets an empty shapefile of its own shape type.
        Dim r = RunHost("LORBEVANPointCoordinates", EmptyShapefile(Path.Combine(sDir, "pts.shp"), NE.ShapeType.Point), "Dataset Units", "2", "false")
        Assert.Equal(1, r.Code)
        Assert.Contains("Error occured in Point Coordinates function No features found", r.Output)
        r = RunHost("LORBEVANPolylineCoordinates", EmptyShapefile(Path.Combine(sDir, "lines.shp"), NE.ShapeType.PolyLine), "0.5", "Dataset Units", "2", "false")
        Assert.Contains("Error occured in Polyline Coordinates function No features found", r.Output)
        r = RunHost("LORBEVANPolygonCoordinates", EmptyShapefile(Path.Combine(sDir, "polys.shp"), NE.ShapeType.Polygon), "Label", "Dataset Units", "2", "false")
        Assert.Contains("Error occured in Polygon Coordinates function No features found", r.Output)
    End Sub

    <Fact>
    Public Sub CoordinatesToolsWriteDegreesMinutesSecondsOnlyIntoTextFields()
        Dim sDir As String = NewFolder()
        Dim sPts As String = WriteShapefile(Path.Combine(sDir, "pts.shp"), {PointAt(ViennaE, ViennaN)}, UTM33N)
        Dim sLines As String = WriteShapefile(Path.Combine(sDir, "lines.shp"), {Line(Pt(ViennaE, ViennaN), Pt(ViennaE + 10, ViennaN))}, UTM33N)
        Dim sPolys As String = WriteShapefile(Path.Combine(sDir, "polys.shp"), {Square(ViennaE, ViennaN, 10)}, UTM33N)
        ' These runs create numeric degree fields, which the DMS runs below then meet.
        Assert.Equal(0, RunHost("LORBEVANPointCoordinates", sPts, "Decimal Degrees", "8", "false").Code)
        Assert.Equal(0, RunHost("LORBEVANPolylineCoordinates", sLines, "0.5", "Decimal Degrees", "8", "false").Code)
        Assert.Equal(0, RunHost("LORBEVANPolygonCoordinates", sPolys, "Center", "Decimal Degrees", "8", "false").Code)

        Dim r = RunHost("LORBEVANPointCoordinates", sPts, "Degrees Minutes Seconds", "2", "false")
        Assert.Equal(1, r.Code)
        Assert.Contains("Field [ET_Lon] exists and is not a string field. A string field is required for DMS calculations", r.Output)
        r = RunHost("LORBEVANPolylineCoordinates", sLines, "0.5", "Degrees Minutes Seconds", "2", "false")
        Assert.Contains("Field P_50_Lon exists and is not a string field. A string field is required for DMS calculations", r.Output)
        r = RunHost("LORBEVANPolygonCoordinates", sPolys, "Center", "Degrees Minutes Seconds", "2", "false")
        Assert.Contains("Field Center_Lon exists and is not a string field. A string field is required for DMS calculations", r.Output)
        ' The refused run leaves the earlier decimal-degree value in place.
        Assert.Equal({ViennaLat}, Doubles(sPts, "ET_Lat"))
    End Sub
End Class
