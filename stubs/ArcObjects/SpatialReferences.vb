' Part of the plain stand-in for the ArcGIS host's ArcObjects API: spatial references read from WKT (.prj) or made from EPSG factory codes, projected with ProjNET.
Imports ESRI.ArcGIS.esriSystem
Imports PN = ProjNet.CoordinateSystems

Namespace ESRI.ArcGIS.Geometry

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
    End Interface

    Public Interface IUnit
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface ILinearUnit
        Inherits IUnit
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Public Interface IAngularUnit
        Inherits IUnit
    End Interface

    Public Interface IDatum
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface IPrimeMeridian
        ReadOnly Property Longitude As Double
    End Interface

    Public Interface IProjection
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As IAngularUnit
        ReadOnly Property Datum As IDatum
        ReadOnly Property PrimeMeridian As IPrimeMeridian
    End Interface

    Public Interface IGeographicCoordinateSystem2
        Inherits IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
        ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
        ReadOnly Property Projection As IProjection
        ReadOnly Property CentralMeridian(ByVal inDegrees As Boolean) As Double
        ReadOnly Property FalseEasting As Double
        ReadOnly Property FalseNorthing As Double
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IGeoTransformation
        Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference)
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
        Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference
        Sub CreateESRISpatialReference(ByVal buffer As String, ByRef spatialReference As ISpatialReference, ByRef bytesRead As Integer)
    End Interface

    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
        Function CreatePredefinedGeographicTransformations() As ISet
    End Interface

    ''' <summary>
    ''' Makes spatial references. Factory codes are EPSG codes; the ones ProjNET can build without a
    ''' database are known: 4326 (WGS 84), 32601-32660 and 32701-32760 (WGS 84 / UTM) and 3857.
    ''' </summary>
    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2

        Public Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Dim cs As PN.ProjectedCoordinateSystem
            If pcsType = 3857 Then
                cs = PN.ProjectedCoordinateSystem.WebMercator
            ElseIf (pcsType > 32600 AndAlso pcsType <= 32660) OrElse (pcsType > 32700 AndAlso pcsType <= 32760) Then
                cs = PN.ProjectedCoordinateSystem.WGS84_UTM(pcsType Mod 100, pcsType < 32700)
            Else
                Throw New ArgumentException("Projected coordinate system " & pcsType & " is not known to this stand-in.")
            End If
            Return New ProjectedCoordinateSystem(cs, pcsType)
        End Function

        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            ' Only 4326 succeeds in this stub; ArcObjects also creates its other predefined
            ' geographic systems from their codes.
            If gcsType <> 4326 Then Throw New ArgumentException("Geographic coordinate system " & gcsType & " is not known to this stand-in.")
            Return New GeographicCoordinateSystem(PN.GeographicCoordinateSystem.WGS84)
        End Function

        Public Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
            Return SpatialReferenceOps.FromWkt(IO.File.ReadAllText(prjFile))
        End Function

        Public Sub CreateESRISpatialReference(ByVal buffer As String, ByRef spatialReference As ISpatialReference, ByRef bytesRead As Integer) Implements ISpatialReferenceFactory.CreateESRISpatialReference
            spatialReference = SpatialReferenceOps.FromWkt(buffer)
            bytesRead = buffer.Length
        End Sub

        ''' <summary>This stand-in knows no predefined datum transformations: the set is empty.</summary>
        Public Function CreatePredefinedGeographicTransformations() As ISet Implements ISpatialReferenceFactory2.CreatePredefinedGeographicTransformations
            Return New SetClass
        End Function
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    ''' <summary>A projected coordinate system wrapping a ProjNET one.</summary>
    Public Class ProjectedCoordinateSystem
        Implements IProjectedCoordinateSystem, ISpatialReference2
        Friend ReadOnly Cs As PN.ProjectedCoordinateSystem
        Private ReadOnly m_Code As Integer

        Friend Sub New(ByVal cs As PN.ProjectedCoordinateSystem, Optional ByVal code As Integer = 0)
            Me.Cs = cs
            m_Code = If(code <> 0, code, SpatialReferenceOps.EpsgCode(cs))
        End Sub

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return Cs.Name
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_Code
            End Get
        End Property
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Return New LinearUnit(Cs.LinearUnit)
            End Get
        End Property
        Public ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
            Get
                Return New GeographicCoordinateSystem(Cs.GeographicCoordinateSystem)
            End Get
        End Property
        Public ReadOnly Property Projection As IProjection Implements IProjectedCoordinateSystem.Projection
            Get
                Return New Projection(Cs.Projection)
            End Get
        End Property
        Public ReadOnly Property CentralMeridian(ByVal inDegrees As Boolean) As Double Implements IProjectedCoordinateSystem.CentralMeridian
            Get
                Dim deg As Double = Parameter("central_meridian", "longitude_of_center", "longitude_of_origin")
                Return If(inDegrees, deg, deg * Math.PI / 180.0)
            End Get
        End Property
        Public ReadOnly Property FalseEasting As Double Implements IProjectedCoordinateSystem.FalseEasting
            Get
                Return Parameter("false_easting")
            End Get
        End Property
        Public ReadOnly Property FalseNorthing As Double Implements IProjectedCoordinateSystem.FalseNorthing
            Get
                Return Parameter("false_northing")
            End Get
        End Property

        Private Function Parameter(ByVal ParamArray names As String()) As Double
            For i As Integer = 0 To Cs.Projection.NumParameters - 1
                Dim p As PN.ProjectionParameter = Cs.Projection.GetParameter(i)
                If names.Contains(p.Name.ToLowerInvariant()) Then Return p.Value
            Next
            Return 0.0
        End Function
    End Class

    ''' <summary>A geographic coordinate system wrapping a ProjNET one.</summary>
    Public Class GeographicCoordinateSystem
        Implements IGeographicCoordinateSystem2, ISpatialReference2
        Friend ReadOnly Cs As PN.GeographicCoordinateSystem

        Friend Sub New(ByVal cs As PN.GeographicCoordinateSystem)
            Me.Cs = cs
        End Sub

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return Cs.Name
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return SpatialReferenceOps.EpsgCode(Cs)
            End Get
        End Property
        Public ReadOnly Property CoordinateUnit As IAngularUnit Implements IGeographicCoordinateSystem.CoordinateUnit
            Get
                Return New AngularUnit(Cs.AngularUnit)
            End Get
        End Property
        Public ReadOnly Property Datum As IDatum Implements IGeographicCoordinateSystem.Datum
            Get
                Return New Datum(Cs.HorizontalDatum)
            End Get
        End Property
        Public ReadOnly Property PrimeMeridian As IPrimeMeridian Implements IGeographicCoordinateSystem.PrimeMeridian
            Get
                Return New PrimeMeridian(Cs.PrimeMeridian)
            End Get
        End Property
    End Class

    ''' <summary>The reference of data whose coordinate system is not known (no .prj).</summary>
    Public Class UnknownCoordinateSystem
        Implements IUnknownCoordinateSystem, ISpatialReference2
        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return "Unknown"
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>Common part of the linear and angular units: a ProjNET unit's name and EPSG code.</summary>
    Friend MustInherit Class Unit
        Implements IUnit
        Private ReadOnly m_Info As PN.IInfo
        Protected Sub New(ByVal info As PN.IInfo)
            m_Info = info
        End Sub
        Public ReadOnly Property Name As String Implements IUnit.Name
            Get
                Return m_Info.Name
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements IUnit.FactoryCode
            Get
                Return SpatialReferenceOps.EpsgCode(m_Info)
            End Get
        End Property
    End Class

    Friend Class LinearUnit
        Inherits Unit
        Implements ILinearUnit
        Private ReadOnly m_U As PN.LinearUnit
        Friend Sub New(ByVal u As PN.LinearUnit)
            MyBase.New(u)
            m_U = u
        End Sub
        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit
            Get
                Return m_U.MetersPerUnit
            End Get
        End Property
    End Class

    Friend Class AngularUnit
        Inherits Unit
        Implements IAngularUnit
        Friend Sub New(ByVal u As PN.AngularUnit)
            MyBase.New(u)
        End Sub
    End Class

    Friend Class Datum
        Implements IDatum
        Private ReadOnly m_D As PN.HorizontalDatum
        Friend Sub New(ByVal d As PN.HorizontalDatum)
            m_D = d
        End Sub
        Public ReadOnly Property Name As String Implements IDatum.Name
            Get
                Return m_D.Name
            End Get
        End Property
        ''' <summary>The EPSG datum code: the WKT authority when given, else looked up by the datum's name; 0 when unknown.</summary>
        Public ReadOnly Property FactoryCode As Integer Implements IDatum.FactoryCode
            Get
                Dim code As Integer = SpatialReferenceOps.EpsgCode(m_D)
                If code <> 0 Then Return code
                Dim key As String = New String(m_D.Name.ToLowerInvariant().Where(AddressOf Char.IsLetterOrDigit).ToArray())
                If key.StartsWith("d") AndAlso SpatialReferenceOps.DatumCodes.ContainsKey(key.Substring(1)) Then key = key.Substring(1)
                ' A datum whose WKT has no EPSG authority is matched only against the short name
                ' table. An ESRI-style name such as "D_WGS_1984" becomes "dwgs1984", loses its
                ' leading "d" because "wgs1984" is listed, and gives 6326; any datum outside the
                ' table gives 0 in this stub, whereas ArcObjects knows the codes of its predefined
                ' datums.
                Return If(SpatialReferenceOps.DatumCodes.ContainsKey(key), SpatialReferenceOps.DatumCodes(key), 0)
            End Get
        End Property
    End Class

    Friend Class PrimeMeridian
        Implements IPrimeMeridian
        Private ReadOnly m_P As PN.PrimeMeridian
        Friend Sub New(ByVal p As PN.PrimeMeridian)
            m_P = p
        End Sub
        Public ReadOnly Property Longitude As Double Implements IPrimeMeridian.Longitude
            Get
                Return m_P.Longitude
            End Get
        End Property
    End Class

    Friend Class Projection
        Implements IProjection
        Private ReadOnly m_P As PN.IProjection
        Friend Sub New(ByVal p As PN.IProjection)
            m_P = p
        End Sub
        Public ReadOnly Property Name As String Implements IProjection.Name
            Get
                Return m_P.Name
            End Get
        End Property
        Public ReadOnly Property FactoryCode As Integer Implements IProjection.FactoryCode
            Get
                Return SpatialReferenceOps.EpsgCode(m_P)
            End Get
        End Property
    End Class

    Friend Module SpatialReferenceOps
        ''' <summary>EPSG datum codes by datum name, lower case, letters and digits only.</summary>
        Friend ReadOnly DatumCodes As New Dictionary(Of String, Integer) From {
            {"wgs1984", 6326}, {"wgs84", 6326}, {"wgs1972", 6322}, {"northamerican1983", 6269}, {"northamericandatum1983", 6269}, {"northamerican1927", 6267}, {"northamericandatum1927", 6267},
            {"etrs1989", 6258}, {"europeanterrestrialreferencesystem1989", 6258}, {"european1950", 6230}, {"europeandatum1950", 6230},
            {"osgb1936", 6277}, {"gda1994", 6283}, {"geocentricdatumofaustralia1994", 6283}}

        Private ReadOnly s_Transforms As New Dictionary(Of String, PN.Transformations.MathTransform)

        Friend Function EpsgCode(ByVal info As PN.IInfo) As Integer
            If info Is Nothing OrElse Not String.Equals(info.Authority, "EPSG", StringComparison.OrdinalIgnoreCase) Then Return 0
            Return CInt(info.AuthorityCode)
        End Function

        ''' <summary>A projected or geographic reference from WKT (a .prj file's text); other kinds are unknown.</summary>
        Friend Function FromWkt(ByVal wkt As String) As ISpatialReference
            Dim cs As PN.CoordinateSystem = New PN.CoordinateSystemFactory().CreateFromWkt(wkt.Trim())
            If TypeOf cs Is PN.ProjectedCoordinateSystem Then Return New ProjectedCoordinateSystem(DirectCast(cs, PN.ProjectedCoordinateSystem))
            If TypeOf cs Is PN.GeographicCoordinateSystem Then Return New GeographicCoordinateSystem(DirectCast(cs, PN.GeographicCoordinateSystem))
            Return New UnknownCoordinateSystem
        End Function

        Friend Function SystemOf(ByVal sr As ISpatialReference) As PN.CoordinateSystem
            If TypeOf sr Is ProjectedCoordinateSystem Then Return DirectCast(sr, ProjectedCoordinateSystem).Cs
            If TypeOf sr Is GeographicCoordinateSystem Then Return DirectCast(sr, GeographicCoordinateSystem).Cs
            Return Nothing
        End Function

        ''' <summary>
        ''' The transform from one reference to another, or Nothing when no coordinate changes: either
        ''' reference is missing or unknown, or both describe the same system.
        ''' </summary>
        Friend Function TransformBetween(ByVal fromSr As ISpatialReference, ByVal toSr As ISpatialReference) As PN.Transformations.MathTransform
            Dim a As PN.CoordinateSystem = SystemOf(fromSr)
            Dim b As PN.CoordinateSystem = SystemOf(toSr)
            If a Is Nothing OrElse b Is Nothing OrElse a Is b Then Return Nothing
            Dim key As String = a.WKT & "|" & b.WKT
            If a.WKT = b.WKT Then Return Nothing
            SyncLock s_Transforms
                If Not s_Transforms.ContainsKey(key) Then
                    s_Transforms(key) = New PN.Transformations.CoordinateTransformationFactory().CreateFromCoordinateSystems(a, b).MathTransform
                End If
                Return s_Transforms(key)
            End SyncLock
        End Function
    End Module

End Namespace

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface ISpatialReferenceDialog2
        Function DoModalEdit(ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal isXYOnly As Boolean, ByVal isZOnly As Boolean, ByVal isMOnly As Boolean,
                             ByVal showXYTolerance As Boolean, ByVal showZTolerance As Boolean, ByVal showMTolerance As Boolean, ByVal showFeatureDatasetsSection As Boolean,
                             ByVal hParent As Integer) As ESRI.ArcGIS.Geometry.ISpatialReference
    End Interface

    ''' <summary>The host's spatial reference dialog. There is no user to ask here, so no reference is chosen.</summary>
    Public Class SpatialReferenceDialog
        Implements ISpatialReferenceDialog2
        Public Function DoModalEdit(ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal isXYOnly As Boolean, ByVal isZOnly As Boolean, ByVal isMOnly As Boolean,
                                    ByVal showXYTolerance As Boolean, ByVal showZTolerance As Boolean, ByVal showMTolerance As Boolean, ByVal showFeatureDatasetsSection As Boolean,
                                    ByVal hParent As Integer) As ESRI.ArcGIS.Geometry.ISpatialReference Implements ISpatialReferenceDialog2.DoModalEdit
            Return Nothing
        End Function
    End Class

End Namespace
