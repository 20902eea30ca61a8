' Part of the plain stand-in for the ArcGIS host's ArcObjects API: geometries (point, multipoint, polyline, polygon, envelope), measured with NetTopologySuite.
Imports ESRI.ArcGIS.esriSystem
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryMultiPatch = 9
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
    End Enum

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        ReadOnly Property Envelope As IEnvelope
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Property M As Double
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property LowerLeft As IPoint
        ReadOnly Property UpperRight As IPoint
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
    End Interface

    Public Interface IPolyline
        Inherits ICurve
    End Interface

    Public Interface IPolygon
        Inherits ICurve
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
        ReadOnly Property LabelPoint As IPoint
    End Interface

    ''' <summary>A point; a new one is empty (X and Y NaN), Z and M are NaN until set.</summary>
    Public Class Point
        Implements IPoint, IClone
        Public Property X As Double = Double.NaN Implements IPoint.X
        Public Property Y As Double = Double.NaN Implements IPoint.Y
        Public Property Z As Double = Double.NaN Implements IPoint.Z
        Public Property M As Double = Double.NaN Implements IPoint.M
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(X) OrElse Double.IsNaN(Y)
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                If IsEmpty Then Return New Envelope With {.SpatialReference = SpatialReference}
                Return New Envelope(X, Y, X, Y) With {.SpatialReference = SpatialReference}
            End Get
        End Property

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Dim t = SpatialReferenceOps.TransformBetween(SpatialReference, newReferenceSystem)
            If t IsNot Nothing AndAlso Not IsEmpty Then
                Dim xy As Double() = t.Transform(New Double() {X, Y})
                X = xy(0)
                Y = xy(1)
            End If
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), Point)
        End Function

        Friend Shared Function FromCoordinate(ByVal c As NG.Coordinate, ByVal sr As ISpatialReference) As Point
            Dim p As New Point With {.SpatialReference = sr}
            If c Is Nothing Then Return p
            p.X = c.X : p.Y = c.Y : p.Z = c.Z : p.M = c.M
            Return p
        End Function

        Friend Sub CopyTo(ByVal target As IPoint)
            target.X = X : target.Y = Y : target.Z = Z : target.M = M
            target.SpatialReference = SpatialReference
        End Sub
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    ''' <summary>An axis-aligned rectangle; a new one is empty.</summary>
    Public Class Envelope
        Implements IEnvelope, IClone
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Friend XMin As Double = Double.NaN, YMin As Double = Double.NaN, XMax As Double = Double.NaN, YMax As Double = Double.NaN

        Public Sub New()
        End Sub

        Friend Sub New(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
            Me.XMin = xMin : Me.YMin = yMin : Me.XMax = xMax : Me.YMax = yMax
        End Sub

        Friend Shared Function FromNts(ByVal e As NG.Envelope, ByVal sr As ISpatialReference) As Envelope
            If e Is Nothing OrElse e.IsNull Then Return New Envelope With {.SpatialReference = sr}
            Return New Envelope(e.MinX, e.MinY, e.MaxX, e.MaxY) With {.SpatialReference = sr}
        End Function

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return If(IsEmpty, 0.0, XMax - XMin)
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return If(IsEmpty, 0.0, YMax - YMin)
            End Get
        End Property

        Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return New Point With {.X = XMin, .Y = YMin, .SpatialReference = SpatialReference}
            End Get
        End Property

        Public ReadOnly Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return New Point With {.X = XMax, .Y = YMax, .SpatialReference = SpatialReference}
            End Get
        End Property

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(XMin)
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Return DirectCast(Clone(), IEnvelope)
            End Get
        End Property

        ''' <summary>Projects the four corners and keeps their bounds.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Dim t = SpatialReferenceOps.TransformBetween(SpatialReference, newReferenceSystem)
            If t IsNot Nothing AndAlso Not IsEmpty Then
                Dim e As New NG.Envelope()
                For Each c As Double() In {New Double() {XMin, YMin}, New Double() {XMin, YMax}, New Double() {XMax, YMin}, New Double() {XMax, YMax}}
                    Dim xy As Double() = t.Transform(c)
                    e.ExpandToInclude(xy(0), xy(1))
                Next
                XMin = e.MinX : YMin = e.MinY : XMax = e.MaxX : YMax = e.MaxY
            End If
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), Envelope)
        End Function
    End Class

    ''' <summary>
    ''' Common part of the multipoint, polyline and polygon stand-ins: each holds a NetTopologySuite
    ''' geometry (MultiPoint, MultiLineString or MultiPolygon, as a shapefile stores them).
    ''' </summary>
    Public MustInherit Class NtsGeometry
        Implements IGeometry, IClone
        Friend Geom As NG.Geometry
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Geom Is Nothing OrElse Geom.IsEmpty
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Return Global.ESRI.ArcGIS.Geometry.Envelope.FromNts(If(IsEmpty, Nothing, Geom.EnvelopeInternal), SpatialReference)
            End Get
        End Property

        ''' <summary>Transforms X and Y of every vertex; Z and M are kept.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Dim t = SpatialReferenceOps.TransformBetween(SpatialReference, newReferenceSystem)
            If t IsNot Nothing AndAlso Not IsEmpty Then
                Geom = Geom.Copy()
                Geom.Apply(New XYFilter(t))
                Geom.GeometryChanged()
            End If
            SpatialReference = newReferenceSystem
        End Sub

        ''' <summary>A point in this geometry's reference at the coordinate picked, or an empty point when the geometry is empty.</summary>
        Friend Function PointOf(ByVal pick As Func(Of NG.Coordinate)) As IPoint
            If IsEmpty Then Return New Point With {.SpatialReference = SpatialReference}
            Return Point.FromCoordinate(pick(), SpatialReference)
        End Function

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As NtsGeometry = DirectCast(MemberwiseClone(), NtsGeometry)
            If Geom IsNot Nothing Then c.Geom = Geom.Copy()
            Return c
        End Function

        Private Class XYFilter
            Implements NG.ICoordinateSequenceFilter
            Private ReadOnly m_T As ProjNet.CoordinateSystems.Transformations.MathTransform
            Public Sub New(ByVal t As ProjNet.CoordinateSystems.Transformations.MathTransform)
                m_T = t
            End Sub
            Public Sub Filter(ByVal seq As NG.CoordinateSequence, ByVal i As Integer) Implements NG.ICoordinateSequenceFilter.Filter
                Dim xy As Double() = m_T.Transform(New Double() {seq.GetX(i), seq.GetY(i)})
                seq.SetOrdinate(i, NG.Ordinate.X, xy(0))
                seq.SetOrdinate(i, NG.Ordinate.Y, xy(1))
            End Sub
            Public ReadOnly Property Done As Boolean Implements NG.ICoordinateSequenceFilter.Done
                Get
                    Return False
                End Get
            End Property
            Public ReadOnly Property GeometryChanged As Boolean Implements NG.ICoordinateSequenceFilter.GeometryChanged
                Get
                    Return True
                End Get
            End Property
        End Class
    End Class

    Public Class Multipoint
        Inherits NtsGeometry
        Implements IMultipoint
        Public Sub New()
            Geom = NG.GeometryFactory.Default.CreateMultiPoint()
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
    End Class

    ''' <summary>Polyline and polygon: a sequence of parts (paths, or rings) walked in order.</summary>
    Public MustInherit Class NtsCurve
        Inherits NtsGeometry
        Implements ICurve

        Friend Function Parts() As List(Of NG.Coordinate())
            Dim result As New List(Of NG.Coordinate())
            For i As Integer = 0 To Geom.NumGeometries - 1
                Dim g As NG.Geometry = Geom.GetGeometryN(i)
                If TypeOf g Is NG.Polygon Then
                    Dim pg As NG.Polygon = DirectCast(g, NG.Polygon)
                    result.Add(pg.ExteriorRing.Coordinates)
                    For Each h As NG.LineString In pg.InteriorRings
                        result.Add(h.Coordinates)
                    Next
                ElseIf Not g.IsEmpty Then
                    result.Add(g.Coordinates)
                End If
            Next
            Return result
        End Function

        ''' <summary>For a polygon this is the perimeter of every ring.</summary>
        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return If(IsEmpty, 0.0, Geom.Length)
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return PointOf(Function() Parts()(0)(0))
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return PointOf(Function() Parts().Last().Last())
            End Get
        End Property

        ''' <summary>
        ''' Fills outPoint with the point at that distance (or fraction of the length, asRatio) from
        ''' the start, along the parts in order. Without extension a distance outside the curve gives
        ''' its start or end. Z and M are interpolated.
        ''' </summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            If IsEmpty Then
                Call New Point().CopyTo(outPoint)
                Return
            End If
            Dim total As Double = Length
            Dim target As Double = If(asRatio, distanceAlongCurve * total, distanceAlongCurve)
            ' The extension argument is never read, so a distance outside the curve always snaps
            ' to its start or end. This matches ArcObjects only for esriNoExtension, the one value
            ' this stub's enum defines. ArcObjects also has tangent-extension values, which
            ' extrapolate past the ends.
            target = Math.Max(0.0, Math.Min(total, target))
            Dim walked As Double = 0.0
            Dim lastCoord As NG.Coordinate = Nothing
            For Each part As NG.Coordinate() In Parts()
                For i As Integer = 1 To part.Length - 1
                    Dim a As NG.Coordinate = part(i - 1)
                    Dim b As NG.Coordinate = part(i)
                    Dim segLen As Double = a.Distance(b)
                    If walked + segLen >= target AndAlso segLen > 0 Then
                        Dim f As Double = (target - walked) / segLen
                        outPoint.X = a.X + f * (b.X - a.X)
                        outPoint.Y = a.Y + f * (b.Y - a.Y)
                        outPoint.Z = a.Z + f * (b.Z - a.Z)
                        outPoint.M = a.M + f * (b.M - a.M)
                        outPoint.SpatialReference = SpatialReference
                        Return
                    End If
                    walked += segLen
                    lastCoord = b
                Next
            Next
            Point.FromCoordinate(lastCoord, SpatialReference).CopyTo(outPoint)
        End Sub
    End Class

    Public Class Polyline
        Inherits NtsCurve
        Implements IPolyline
        Public Sub New()
            Geom = NG.GeometryFactory.Default.CreateMultiLineString()
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    Public Class Polygon
        Inherits NtsCurve
        Implements IPolygon4, IArea
        Public Sub New()
            Geom = NG.GeometryFactory.Default.CreateMultiPolygon()
        End Sub
        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return If(IsEmpty, 0.0, Geom.Area)
            End Get
        End Property

        ''' <summary>The centre of gravity; it can fall outside a concave or holed polygon.</summary>
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return PointOf(Function() Geom.Centroid.Coordinate)
            End Get
        End Property

        ''' <summary>A point inside the polygon.</summary>
        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Return PointOf(Function() Geom.InteriorPoint.Coordinate)
            End Get
        End Property
    End Class

End Namespace
