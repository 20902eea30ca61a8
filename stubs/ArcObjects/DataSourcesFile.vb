' Part of the plain stand-in for the ArcGIS host's ArcObjects API: a folder of shapefiles as a workspace, read and rewritten with NetTopologySuite.IO.Esri.Shapefile (index definitions kept in <name>.indexes.txt).
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NE = NetTopologySuite.IO.Esri
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>Opens a folder as a workspace of shapefiles (feature classes) and dBASE tables.</summary>
    <ProgId("esriDataSourcesFile.ShapefileWorkspaceFactory")>
    Public Class ShapefileWorkspaceFactory
        Implements IWorkspaceFactory

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Dim folder As String = ShapefileTable.LocalPath(fileName)
            If Not Directory.Exists(folder) Then Throw New COMException("The folder " & fileName & " does not exist.")
            Return New ShapefileWorkspace(Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar))
        End Function
    End Class

    Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class

    Friend Class ShapefileWorkspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace
        Private ReadOnly m_Folder As String

        Friend Sub New(ByVal folder As String)
            m_Folder = folder
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_Folder
            End Get
        End Property
        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
        Public ReadOnly Property IsDirectory As Boolean Implements IWorkspace.IsDirectory
            Get
                Return True
            End Get
        End Property

        ''' <summary>The dataset's path without extension: "roads", "roads.shp" and "roads.dbf" all name roads.</summary>
        Private Function BasePath(ByVal name As String) As String
            Dim n As String = ShapefileTable.LocalPath(name)
            Dim ext As String = Path.GetExtension(n).ToLowerInvariant()
            If ext = ".shp" OrElse ext = ".dbf" Then n = n.Substring(0, n.Length - 4)
            Return Path.Combine(m_Folder, n)
        End Function

        Public Function NameExists(ByVal type As esriDatasetType, ByVal name As String) As Boolean Implements IWorkspace2.NameExists
            Dim b As String = BasePath(name)
            Select Case type
                Case esriDatasetType.esriDTFeatureClass
                    Return File.Exists(b & ".shp")
                Case esriDatasetType.esriDTTable
                    Return File.Exists(b & ".dbf") AndAlso Not File.Exists(b & ".shp")
                Case Else
                    Return False
            End Select
        End Function

        Public Function OpenFeatureClass(ByVal name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim b As String = BasePath(name)
            If Not File.Exists(b & ".shp") Then Throw New COMException("Shapefile " & name & " not found in " & m_Folder & ".")
            Return New ShapefileFeatureClass(Me, b)
        End Function

        ''' <summary>A shapefile opens as its feature class, a lone .dbf as a table.</summary>
        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim b As String = BasePath(name)
            If File.Exists(b & ".shp") Then Return New ShapefileFeatureClass(Me, b)
            If Not File.Exists(b & ".dbf") Then Throw New COMException("Table " & name & " not found in " & m_Folder & ".")
            Return New ShapefileTable(Me, b)
        End Function
    End Class

    ''' <summary>One .dbf column: how its values are held and how it is written back.</summary>
    Friend Class DbfColumn
        Friend Kind As Type
        Friend Length As Integer
        Friend Scale As Integer
        Friend IsFloat As Boolean

        Friend Shared Function FromDbf(ByVal d As DbfField, ByRef f As Field) As DbfColumn
            Dim c As New DbfColumn With {.Length = d.Length, .Scale = d.NumericScale}
            f = New Field With {.Name = d.Name, .Length = d.Length, .Precision = d.Length, .Scale = d.NumericScale}
            If TypeOf d Is DbfCharacterField OrElse TypeOf d Is DbfLogicalField Then
                c.Kind = If(TypeOf d Is DbfLogicalField, GetType(Boolean), GetType(String))
                f.Type = esriFieldType.esriFieldTypeString
                f.Precision = 0
            ElseIf TypeOf d Is DbfDateField Then
                c.Kind = GetType(Date)
                f.Type = esriFieldType.esriFieldTypeDate
            ElseIf TypeOf d Is DbfNumericInt32Field Then
                c.Kind = GetType(Integer)
                f.Type = If(d.Length <= 4, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger)
            ElseIf TypeOf d Is DbfNumericInt64Field Then
                c.Kind = GetType(Long)
                f.Type = esriFieldType.esriFieldTypeDouble
            Else
                c.Kind = GetType(Double)
                c.IsFloat = TypeOf d Is DbfFloatField
                f.Type = esriFieldType.esriFieldTypeDouble
            End If
            Return c
        End Function

        ''' <summary>The column for a new field, sized as the host sizes shapefile fields when none is given.</summary>
        Friend Shared Function FromField(ByVal f As IField) As DbfColumn
            Select Case f.Type
                Case esriFieldType.esriFieldTypeString
                    Return New DbfColumn With {.Kind = GetType(String), .Length = If(f.Length > 0, Math.Min(f.Length, 254), 50)}
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                    Dim w As Integer = If(f.Precision > 0, f.Precision, If(f.Type = esriFieldType.esriFieldTypeSmallInteger, 4, 9))
                    ' A short integer holds 16-bit values whatever its width.
                    Return New DbfColumn With {.Kind = If(f.Type = esriFieldType.esriFieldTypeSmallInteger, GetType(Short), If(w > 9, GetType(Long), GetType(Integer))), .Length = Math.Min(w, 18)}
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                    Dim w As Integer = If(f.Precision > 0, Math.Min(f.Precision, 19), 19)
                    Dim s As Integer = If(f.Precision > 0, f.Scale, 11)
                    Return New DbfColumn With {.Kind = GetType(Double), .Length = w, .Scale = Math.Max(0, Math.Min(s, w - 2))}
                Case esriFieldType.esriFieldTypeDate
                    Return New DbfColumn With {.Kind = GetType(Date), .Length = 8}
                Case Else
                    Throw New ArgumentException("A shapefile cannot hold a field of type " & f.Type.ToString() & ".")
            End Select
        End Function

        Friend Function NewDbfField(ByVal name As String) As DbfField
            If Kind Is GetType(String) Then Return New DbfCharacterField(name, Length)
            If Kind Is GetType(Boolean) Then Return New DbfLogicalField(name, 1)
            If Kind Is GetType(Date) Then Return New DbfDateField(name, 8)
            If Kind Is GetType(Integer) OrElse Kind Is GetType(Short) Then Return New DbfNumericInt32Field(name, Length)
            If Kind Is GetType(Long) Then Return New DbfNumericInt64Field(name, Length)
            If IsFloat Then Return New DbfFloatField(name, Length, Scale)
            Return New DbfNumericDoubleField(name, Length, Scale)
        End Function

        ''' <summary>Converts a value to the column's kind; text longer than the column is cut.</summary>
        Friend Function Convert(ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If Kind Is GetType(String) Then
                Dim s As String = CStr(value)
                Return If(s.Length > Length, s.Substring(0, Length), s)
            End If
            If Kind Is GetType(Boolean) Then Return CBool(value)
            If Kind Is GetType(Date) Then Return CDate(value)
            If Kind Is GetType(Short) Then Return CShort(value)
            If Kind Is GetType(Integer) Then Return CInt(value)
            If Kind Is GetType(Long) Then Return CLng(value)
            Return CDbl(value)
        End Function
    End Class

    ''' <summary>
    ''' A dBASE table (and the base of a shapefile feature class). All rows are held in memory; an
    ''' update cursor that reaches its end, Store and AddField rewrite the files.
    ''' </summary>
    Friend Class ShapefileTable
        Implements ITable, IObjectClass, IDataset
        Protected ReadOnly m_Workspace As ShapefileWorkspace
        Friend ReadOnly BasePath As String
        Friend ReadOnly FieldList As New Fields
        Friend ReadOnly Columns As New List(Of DbfColumn)
        Friend ReadOnly Rows As New List(Of Object())
        Friend SystemFieldCount As Integer = 1
        Friend Encoding As Text.Encoding
        Private ReadOnly m_Indexes As New Indexes
        Private m_BrowseName As String

        ''' <summary>Backslashes in a path given in the host's Windows form become this system's separator.</summary>
        Friend Shared Function LocalPath(ByVal p As String) As String
            If Path.DirectorySeparatorChar = "/"c Then Return p.Replace("\"c, "/"c)
            Return p
        End Function

        Friend Sub New(ByVal workspace As ShapefileWorkspace, ByVal basePath As String)
            m_Workspace = workspace
            Me.BasePath = basePath
            m_BrowseName = Path.GetFileName(basePath)
            FieldList.AddField(New Field With {.Name = "FID", .Type = esriFieldType.esriFieldTypeOID, .Editable = False})
            Load()
            ReadIndexes()
        End Sub

        Protected Overridable Sub Load()
            Using r As New NE.Dbf.DbfReader(BasePath & ".dbf")
                Encoding = r.Encoding
                AddColumns(r.Fields)
                Dim deleted As Boolean
                Do While r.Read(deleted)
                    If Not deleted Then Rows.Add(ReadValues(r.Fields))
                Loop
            End Using
        End Sub

        Protected Sub AddColumns(ByVal dbfFields As DbfFieldCollection)
            For i As Integer = 0 To dbfFields.Count - 1
                Dim f As Field = Nothing
                Columns.Add(DbfColumn.FromDbf(dbfFields(i), f))
                FieldList.AddField(f)
            Next
        End Sub

        Protected Function ReadValues(ByVal dbfFields As DbfFieldCollection) As Object()
            Dim v(Columns.Count - 1) As Object
            For i As Integer = 0 To Columns.Count - 1
                v(i) = Columns(i).Convert(dbfFields(i).Value)
            Next
            Return v
        End Function

        Protected Function AttributeName(ByVal column As Integer) As String
            Return FieldList.Field(column + SystemFieldCount).Name
        End Function

        Protected Sub SetWriterValues(ByVal dbfFields As DbfFieldCollection, ByVal row As Integer)
            For c As Integer = 0 To Columns.Count - 1
                Dim v As Object = Rows(row)(c)
                dbfFields(c).Value = If(TypeOf v Is DBNull, Nothing, v)
            Next
        End Sub

        ''' <summary>Writes every row to new files beside the old ones, then puts them in their place.</summary>
        Friend Sub Save()
            Dim tmp As String = Path.Combine(Path.GetDirectoryName(BasePath), "~" & Guid.NewGuid().ToString("N"))
            Try
                WriteFiles(tmp)
                For Each ext As String In {".shp", ".shx", ".dbf", ".cpg"}
                    If File.Exists(tmp & ext) Then File.Copy(tmp & ext, BasePath & ext, True)
                Next
            Finally
                For Each ext As String In {".shp", ".shx", ".dbf", ".cpg"}
                    If File.Exists(tmp & ext) Then File.Delete(tmp & ext)
                Next
            End Try
        End Sub

        Protected Overridable Sub WriteFiles(ByVal tmp As String)
            Dim defs = Enumerable.Range(0, Columns.Count).Select(Function(c) Columns(c).NewDbfField(AttributeName(c))).ToList()
            Using w As New NE.Dbf.DbfWriter(tmp & ".dbf", defs, Encoding)
                For r As Integer = 0 To Rows.Count - 1
                    SetWriterValues(w.Fields, r)
                    w.Write()
                Next
            End Using
        End Sub

        Friend Shared Sub CheckFilter(ByVal filter As IQueryFilter)
            ' In ArcObjects a query filter narrows Search, Update and FeatureCount by its where
            ' clause. This stub throws for any filter other than Nothing, so only unfiltered calls
            ' work here.
            If filter IsNot Nothing Then Throw New NotSupportedException("This stand-in reads every row; a query filter is not supported.")
        End Sub

        Protected Overridable Function NewRow() As ShapefileRow
            Return New ShapefileRow(Me)
        End Function

        ''' <summary>Loads row i into a row object, as copies, so edits stay on the row until it is written.</summary>
        Friend Overridable Sub Fill(ByVal row As ShapefileRow, ByVal i As Integer)
            row.Index = i
            row.Values = DirectCast(Rows(i).Clone(), Object())
        End Sub

        Friend Overridable Sub WriteRow(ByVal row As ShapefileRow)
            Rows(row.Index) = DirectCast(row.Values.Clone(), Object())
        End Sub

        Friend Function OpenCursor(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByVal forUpdate As Boolean) As ShapefileCursor
            CheckFilter(filter)
            Return New ShapefileCursor(Me, recycling, forUpdate, AddressOf NewRow)
        End Function

#Region "IClass"
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FieldList
            End Get
        End Property
        Public ReadOnly Property Indexes As IIndexes Implements IClass.Indexes
            Get
                Return m_Indexes
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IClass.FindField
            Return FieldList.FindField(name)
        End Function

        ''' <summary>Adds a dBASE column (name cut to 10 characters), empty in every row, and rewrites the files.</summary>
        Public Sub AddField(ByVal field As IField) Implements IClass.AddField
            Dim f As Field = DirectCast(DirectCast(field, IClone).Clone(), Field)
            If f.Name.Length > 10 Then f.Name = f.Name.Substring(0, 10)
            If FieldList.FindField(f.Name) <> -1 Then Throw New COMException("Field " & f.Name & " already exists.")
            Dim c As DbfColumn = DbfColumn.FromField(f)
            f.Length = If(c.Kind Is GetType(String), c.Length, 0)
            f.Precision = If(c.Kind Is GetType(String), 0, c.Length)
            f.Scale = c.Scale
            FieldList.AddField(f)
            Columns.Add(c)
            For i As Integer = 0 To Rows.Count - 1
                Dim v As Object() = Rows(i)
                System.Array.Resize(v, Columns.Count)
                v(Columns.Count - 1) = DBNull.Value
                Rows(i) = v
            Next
            Save()
        End Sub

        ''' <summary>
        ''' The index is recorded on the class (listed by Indexes) and in the definitions file beside the
        ''' shapefile; its fields must exist, and a second index on the same fields is refused.
        ''' </summary>
        Public Sub AddIndex(ByVal index As IIndex) Implements IClass.AddIndex
            For i As Integer = 0 To index.Fields.FieldCount - 1
                If FieldList.FindField(index.Fields.Field(i).Name) = -1 Then Throw New COMException("Field " & index.Fields.Field(i).Name & " not found.")
            Next
            Dim names As String = IndexFieldNames(index)
            If m_Indexes.Items.Any(Function(x) String.Equals(IndexFieldNames(x), names, StringComparison.OrdinalIgnoreCase)) Then Throw New COMException("An index on " & names & " already exists.")
            m_Indexes.Items.Add(index)
            ' ArcGIS keeps a shapefile's attribute index in an .atx file. This stub writes only
            ' its own definitions file and builds no index data.
            File.WriteAllLines(IndexFile, m_Indexes.Items.Select(Function(x) x.IsUnique.ToString() & vbTab & x.IsAscending.ToString() & vbTab & IndexFieldNames(x)))
        End Sub

        ''' <summary>Index definitions, one a line: unique, ascending and the field names, tab-separated (this stand-in's own form).</summary>
        Private ReadOnly Property IndexFile As String
            Get
                Return BasePath & ".indexes.txt"
            End Get
        End Property

        Private Shared Function IndexFieldNames(ByVal index As IIndex) As String
            Return String.Join(",", Enumerable.Range(0, index.Fields.FieldCount).Select(Function(i) index.Fields.Field(i).Name))
        End Function

        ''' <summary>Reads the recorded definitions back; one naming a field the table no longer has is left out.</summary>
        Private Sub ReadIndexes()
            If Not File.Exists(IndexFile) Then Return
            For Each line As String In File.ReadAllLines(IndexFile)
                Dim parts As String() = line.Split(ControlChars.Tab)
                If parts.Length <> 3 Then Continue For
                Dim found As Integer() = parts(2).Split(","c).Select(Function(n) FieldList.FindField(n)).ToArray()
                If found.Contains(-1) Then Continue For
                Dim flds As New Fields
                For Each i As Integer In found
                    flds.AddField(FieldList.Field(i))
                Next
                m_Indexes.Items.Add(New Index With {.Fields = flds, .IsUnique = Boolean.Parse(parts(0)), .IsAscending = Boolean.Parse(parts(1))})
            Next
        End Sub

#End Region

#Region "IDataset"
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return Path.GetFileName(BasePath)
            End Get
        End Property
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return m_BrowseName
            End Get
            Set(value As String)
                m_BrowseName = value
            End Set
        End Property
        Public Overridable ReadOnly Property Category As String Implements IDataset.Category
            Get
                Return "dBASE Table"
            End Get
        End Property
        Public Overridable ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_Workspace
            End Get
        End Property
#End Region
    End Class

    ''' <summary>A shapefile: fields FID, Shape, then the .dbf columns; the spatial reference comes from the .prj.</summary>
    Friend Class ShapefileFeatureClass
        Inherits ShapefileTable
        Implements IFeatureClass, IGeoDataset
        Friend Shapes As List(Of IGeometry)
        Private m_ShpType As NE.ShapeType
        Private m_GeometryType As esriGeometryType
        Private m_SpatialReference As ISpatialReference

        Friend Sub New(ByVal workspace As ShapefileWorkspace, ByVal basePath As String)
            MyBase.New(workspace, basePath)
        End Sub

        Protected Overrides Sub Load()
            ' Runs from the base constructor, before this class's field initializers, so it sets up its own lists.
            Shapes = New List(Of IGeometry)
            SystemFieldCount = 2
            m_SpatialReference = New UnknownCoordinateSystem
            If File.Exists(BasePath & ".prj") Then
                Try
                    m_SpatialReference = SpatialReferenceOps.FromWkt(File.ReadAllText(BasePath & ".prj"))
                Catch
                    ' A .prj that cannot be read leaves the coordinate system unknown.
                End Try
            End If
            Using r As NE.Shapefiles.Readers.ShapefileReader = NE.Shapefile.OpenRead(BasePath & ".shp")
                Encoding = r.Encoding
                m_ShpType = r.ShapeType
                m_GeometryType = GeometryTypeOf(m_ShpType)
                Dim gd As New GeometryDef With {.GeometryType = m_GeometryType, .HasZ = NE.ShapeTypeExtensions.HasZ(m_ShpType),
                                                .HasM = NE.ShapeTypeExtensions.HasM(m_ShpType), .SpatialReference = m_SpatialReference}
                FieldList.AddField(New Field With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = gd})
                AddColumns(r.Fields)
                Dim deleted As Boolean
                Do While r.Read(deleted)
                    If deleted Then Continue Do
                    Rows.Add(ReadValues(r.Fields))
                    Shapes.Add(FromNts(r.Geometry))
                Loop
            End Using
        End Sub

        Private Shared Function GeometryTypeOf(ByVal t As NE.ShapeType) As esriGeometryType
            If NE.ShapeTypeExtensions.IsPoint(t) Then Return esriGeometryType.esriGeometryPoint
            If NE.ShapeTypeExtensions.IsMultiPoint(t) Then Return esriGeometryType.esriGeometryMultipoint
            If NE.ShapeTypeExtensions.IsPolyLine(t) Then Return esriGeometryType.esriGeometryPolyline
            If NE.ShapeTypeExtensions.IsPolygon(t) Then Return esriGeometryType.esriGeometryPolygon
            If t = NE.ShapeType.MultiPatch Then Return esriGeometryType.esriGeometryMultiPatch
            Return esriGeometryType.esriGeometryNull
        End Function

        Private Function FromNts(ByVal g As NG.Geometry) As IGeometry
            Dim result As IGeometry
            Select Case m_GeometryType
                Case esriGeometryType.esriGeometryPoint
                    result = Point.FromCoordinate(If(g Is Nothing OrElse g.IsEmpty, Nothing, g.Coordinate), m_SpatialReference)
                Case esriGeometryType.esriGeometryMultipoint
                    result = New Multipoint
                Case esriGeometryType.esriGeometryPolyline
                    result = New Polyline
                Case esriGeometryType.esriGeometryPolygon
                    result = New Polygon
                Case Else
                    Throw New NotSupportedException("Shapefiles of type " & m_ShpType.ToString() & " are not supported by this stand-in.")
            End Select
            If TypeOf result Is NtsGeometry AndAlso g IsNot Nothing AndAlso Not g.IsEmpty Then DirectCast(result, NtsGeometry).Geom = g
            result.SpatialReference = m_SpatialReference
            Return result
        End Function

        Private Function ToNts(ByVal shape As IGeometry) As NG.Geometry
            Dim f As NG.GeometryFactory = NG.GeometryFactory.Default
            If TypeOf shape Is Point Then
                Dim p As Point = DirectCast(shape, Point)
                If p.IsEmpty Then Return NG.Point.Empty
                If NE.ShapeTypeExtensions.HasZ(m_ShpType) Then Return f.CreatePoint(New NG.CoordinateZM(p.X, p.Y, If(Double.IsNaN(p.Z), 0.0, p.Z), p.M))
                If NE.ShapeTypeExtensions.HasM(m_ShpType) Then Return f.CreatePoint(New NG.CoordinateM(p.X, p.Y, p.M))
                Return f.CreatePoint(New NG.Coordinate(p.X, p.Y))
            End If
            Dim g As NG.Geometry = DirectCast(shape, NtsGeometry).Geom
            If TypeOf g Is NG.LineString Then Return f.CreateMultiLineString({DirectCast(g, NG.LineString)})
            If TypeOf g Is NG.Polygon Then Return f.CreateMultiPolygon({DirectCast(g, NG.Polygon)})
            If TypeOf g Is NG.Point Then Return f.CreateMultiPoint({DirectCast(g, NG.Point)})
            Return g
        End Function

        Protected Overrides Sub WriteFiles(ByVal tmp As String)
            Dim defs = Enumerable.Range(0, Columns.Count).Select(Function(c) Columns(c).NewDbfField(AttributeName(c))).ToArray()
            Dim opts As New NE.Shapefiles.Writers.ShapefileWriterOptions(m_ShpType, defs) With {.Encoding = Encoding}
            Using w As NE.Shapefiles.Writers.ShapefileWriter = NE.Shapefile.OpenWrite(tmp & ".shp", opts)
                For r As Integer = 0 To Rows.Count - 1
                    w.Geometry = ToNts(Shapes(r))
                    SetWriterValues(w.Fields, r)
                    w.Write()
                Next
            End Using
        End Sub

        Protected Overrides Function NewRow() As ShapefileRow
            Return New ShapefileFeature(Me)
        End Function

        Friend Overrides Sub Fill(ByVal row As ShapefileRow, ByVal i As Integer)
            MyBase.Fill(row, i)
            DirectCast(row, ShapefileFeature).ShapeValue = DirectCast(DirectCast(Shapes(i), IClone).Clone(), IGeometry)
        End Sub

        ''' <summary>
        ''' Keeps a copy of the row's shape. A shape of another kind is refused; one in another spatial
        ''' reference is projected back into the class's reference.
        ''' </summary>
        Friend Overrides Sub WriteRow(ByVal row As ShapefileRow)
            Dim shape As IGeometry = DirectCast(row, ShapefileFeature).ShapeValue
            If shape Is Nothing Then
                shape = FromNts(Nothing)
            Else
                If shape.GeometryType <> m_GeometryType Then Throw New COMException("The shape's geometry type does not match the feature class.")
                shape = DirectCast(DirectCast(shape, IClone).Clone(), IGeometry)
                If SpatialReferenceOps.TransformBetween(shape.SpatialReference, m_SpatialReference) IsNot Nothing Then shape.Project(m_SpatialReference)
                shape.SpatialReference = m_SpatialReference
            End If
            MyBase.WriteRow(row)
            Shapes(row.Index) = shape
        End Sub

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return m_GeometryType
            End Get
        End Property
        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return "Shape"
            End Get
        End Property
        Public ReadOnly Property FeatureClassID As Integer Implements IFeatureClass.FeatureClassID
            Get
                Return -1
            End Get
        End Property
        Public ReadOnly Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property Category As String
            Get
                Return "Shapefile Feature Class"
            End Get
        End Property
        Public Overrides ReadOnly Property Type As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property

        Public Function FeatureCount(ByVal filter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            CheckFilter(filter)
            Return Rows.Count
        End Function
        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return OpenCursor(filter, recycling, False)
        End Function
        Public Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return OpenCursor(filter, recycling, True)
        End Function

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_SpatialReference
            End Get
        End Property

        ''' <summary>The bounds of every non-empty shape.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New NG.Envelope()
                For Each s As IGeometry In Shapes
                    If s.IsEmpty Then Continue For
                    If TypeOf s Is Point Then
                        e.ExpandToInclude(DirectCast(s, Point).X, DirectCast(s, Point).Y)
                    Else
                        e.ExpandToInclude(DirectCast(s, NtsGeometry).Geom.EnvelopeInternal)
                    End If
                Next
                Return Envelope.FromNts(e, m_SpatialReference)
            End Get
        End Property
    End Class

    ''' <summary>A row: its own copy of the values, written back by the cursor's UpdateRow or by Store.</summary>
    Friend Class ShapefileRow
        Implements IObject
        Friend ReadOnly Owner As ShapefileTable
        Friend Index As Integer
        Friend Values As Object()

        Friend Sub New(ByVal owner As ShapefileTable)
            Me.Owner = owner
        End Sub

        Public Property Value(ByVal fieldIndex As Integer) As Object Implements IRow.Value
            Get
                CheckIndex(fieldIndex)
                If fieldIndex = 0 Then Return Index
                If fieldIndex < Owner.SystemFieldCount Then Return DirectCast(Me, ShapefileFeature).ShapeValue
                Return Values(fieldIndex - Owner.SystemFieldCount)
            End Get
            Set(value As Object)
                CheckIndex(fieldIndex)
                If fieldIndex = 0 Then Throw New COMException("The FID field is not editable.")
                If fieldIndex < Owner.SystemFieldCount Then
                    DirectCast(Me, ShapefileFeature).ShapeValue = DirectCast(value, IGeometry)
                Else
                    Values(fieldIndex - Owner.SystemFieldCount) = Owner.Columns(fieldIndex - Owner.SystemFieldCount).Convert(value)
                End If
            End Set
        End Property

        Private Sub CheckIndex(ByVal fieldIndex As Integer)
            If fieldIndex < 0 OrElse fieldIndex >= Owner.FieldList.FieldCount Then Throw New ArgumentOutOfRangeException(NameOf(fieldIndex), "There is no field " & fieldIndex & ".")
        End Sub

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return Index
            End Get
        End Property

        Public Sub Store() Implements IRow.Store
            Owner.WriteRow(Me)
            Owner.Save()
        End Sub
    End Class

    Friend Class ShapefileFeature
        Inherits ShapefileRow
        Implements IFeature
        Friend ShapeValue As IGeometry

        Friend Sub New(ByVal owner As ShapefileFeatureClass)
            MyBase.New(owner)
        End Sub

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return ShapeValue
            End Get
            Set(value As IGeometry)
                ShapeValue = value
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return DirectCast(DirectCast(ShapeValue, IClone).Clone(), IGeometry)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Walks the rows in FID order. A recycling cursor hands out the same row object each time.
    ''' An update cursor rewrites the files when it reaches its end.
    ''' </summary>
    Friend Class ShapefileCursor
        Implements IFeatureCursor
        Private ReadOnly m_Owner As ShapefileTable
        Private ReadOnly m_Recycling As Boolean
        Private ReadOnly m_ForUpdate As Boolean
        Private ReadOnly m_NewRow As Func(Of ShapefileRow)
        Private m_Recycled As ShapefileRow
        Private m_Pos As Integer
        Private m_Dirty As Boolean

        Friend Sub New(ByVal owner As ShapefileTable, ByVal recycling As Boolean, ByVal forUpdate As Boolean, ByVal newRow As Func(Of ShapefileRow))
            m_Owner = owner
            m_Recycling = recycling
            m_ForUpdate = forUpdate
            m_NewRow = newRow
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If m_Pos >= m_Owner.Rows.Count Then
                ' In this stub, edits reach the files only here, when NextFeature runs past the
                ' last row. In ArcObjects, UpdateFeature writes the row to the data itself. So a
                ' cursor abandoned before its end keeps its edits only in memory here.
                If m_Dirty Then m_Owner.Save()
                m_Dirty = False
                Return Nothing
            End If
            Dim row As ShapefileRow
            If m_Recycling Then
                If m_Recycled Is Nothing Then m_Recycled = m_NewRow()
                row = m_Recycled
            Else
                row = m_NewRow()
            End If
            m_Owner.Fill(row, m_Pos)
            m_Pos += 1
            Return DirectCast(row, IFeature)
        End Function

        Public Sub UpdateFeature(ByVal feature As IFeature) Implements IFeatureCursor.UpdateFeature
            If Not m_ForUpdate Then Throw New COMException("A search cursor cannot update rows.")
            m_Owner.WriteRow(DirectCast(feature, ShapefileRow))
            m_Dirty = True
        End Sub
    End Class

End Namespace
