' Part of the plain stand-in for the ArcGIS host's ArcObjects API: geodatabase interfaces, fields, indexes, filters and the field checker.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    Public Enum esriDatasetType
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTGeometricNetwork = 7
        esriDTTopology = 8
        esriDTTable = 10
        esriDTRasterDataset = 12
        esriDTRasterCatalog = 16
        esriDTToolbox = 17
        esriDTNetworkDataset = 19
        esriDTTerrain = 20
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriFieldNameErrorType
        esriNoFieldError = 0
        esriSQLReservedWord = 1
        esriDuplicatedFieldName = 2
        esriInvalidCharacter = 3
        esriInvalidFieldNameLength = 4
    End Enum

#Region "Fields"

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property Editable As Boolean
        ReadOnly Property DefaultValue As Object
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name As String
        Shadows Property Type As esriFieldType
        Shadows Property Length As Integer
        Shadows Property Precision As Integer
        Shadows Property Scale As Integer
        Shadows Property Editable As Boolean
        Shadows Property DefaultValue As Object
        Shadows Property GeometryDef As IGeometryDef
        ''' <summary>The setters' names in the host's interop form; the same as setting Name and Type.</summary>
        WriteOnly Property Name_2 As String
        WriteOnly Property Type_2 As esriFieldType
    End Interface

    Public Interface IFieldEdit2
        Inherits IFieldEdit
    End Interface

    ''' <summary>A field definition. As a geoprocessing value its text is the field name.</summary>
    Public Class Field
        Implements IFieldEdit2, IClone, IGPValue
        Public Property Name As String = "" Implements IFieldEdit.Name, IField.Name
        Public Property Type As esriFieldType Implements IFieldEdit.Type, IField.Type
        Public Property Length As Integer Implements IFieldEdit.Length, IField.Length
        Public Property Precision As Integer Implements IFieldEdit.Precision, IField.Precision
        Public Property Scale As Integer Implements IFieldEdit.Scale, IField.Scale
        Public Property Editable As Boolean = True Implements IFieldEdit.Editable, IField.Editable
        Public Property DefaultValue As Object Implements IFieldEdit.DefaultValue, IField.DefaultValue
        Public Property GeometryDef As IGeometryDef Implements IFieldEdit.GeometryDef, IField.GeometryDef
        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(value As String)
                Name = value
            End Set
        End Property
        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(value As esriFieldType)
                Type = value
            End Set
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As Field = DirectCast(MemberwiseClone(), Field)
            If GeometryDef IsNot Nothing Then c.GeometryDef = DirectCast(DirectCast(GeometryDef, IClone).Clone(), IGeometryDef)
            Return c
        End Function

        Public ReadOnly Property DataType As IGPDataType Implements IGPValue.DataType
            Get
                Return New FieldTypeClass
            End Get
        End Property
        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return Name
        End Function
        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Name = If(text, "")
            Return New GPMessage
        End Function
        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return String.IsNullOrEmpty(Name)
        End Function
        Public Sub Empty() Implements IGPValue.Empty
            Name = ""
        End Sub
    End Class

    Public Class FieldClass
        Inherits Field
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Shadows Property FieldCount As Integer
        Shadows Property Field(ByVal index As Integer) As IField
        Sub AddField(ByVal field As IField)
    End Interface

    ''' <summary>An ordered field list. Names are matched without regard to case, as the host does.</summary>
    Public Class Fields
        Implements IFieldsEdit, IClone
        Private ReadOnly m_Fields As New List(Of IField)

        Public Property FieldCount As Integer Implements IFieldsEdit.FieldCount, IFields.FieldCount
            Get
                Return m_Fields.Count
            End Get
            Set(value As Integer)
                Do While m_Fields.Count < value
                    m_Fields.Add(Nothing)
                Loop
                If m_Fields.Count > value Then m_Fields.RemoveRange(value, m_Fields.Count - value)
            End Set
        End Property

        Public Property Field(ByVal index As Integer) As IField Implements IFieldsEdit.Field, IFields.Field
            Get
                Return m_Fields(index)
            End Get
            Set(value As IField)
                m_Fields(index) = value
            End Set
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            For i As Integer = 0 To m_Fields.Count - 1
                If m_Fields(i) IsNot Nothing AndAlso String.Equals(m_Fields(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Sub AddField(ByVal field As IField) Implements IFieldsEdit.AddField
            If FindField(field.Name) <> -1 Then Throw New ArgumentException("A field named " & field.Name & " already exists.")
            m_Fields.Add(field)
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New Fields
            For Each f As IField In m_Fields
                c.m_Fields.Add(If(f Is Nothing, Nothing, DirectCast(DirectCast(f, IClone).Clone(), IField)))
            Next
            Return c
        End Function
    End Class

    Public Class FieldsClass
        Inherits Fields
    End Class

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        Shadows Property GeometryType As esriGeometryType
        Shadows Property HasZ As Boolean
        Shadows Property HasM As Boolean
        Shadows Property SpatialReference As ISpatialReference
    End Interface

    Public Class GeometryDef
        Implements IGeometryDefEdit, IClone
        Public Property GeometryType As esriGeometryType Implements IGeometryDefEdit.GeometryType, IGeometryDef.GeometryType
        Public Property HasZ As Boolean Implements IGeometryDefEdit.HasZ, IGeometryDef.HasZ
        Public Property HasM As Boolean Implements IGeometryDefEdit.HasM, IGeometryDef.HasM
        Public Property SpatialReference As ISpatialReference Implements IGeometryDefEdit.SpatialReference, IGeometryDef.SpatialReference
        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), GeometryDef)
        End Function
    End Class

#End Region

#Region "Indexes"

    Public Interface IIndex
        ReadOnly Property Fields As IFields
        ReadOnly Property IsUnique As Boolean
        ReadOnly Property IsAscending As Boolean
    End Interface

    Public Interface IIndexEdit
        Inherits IIndex
        Shadows Property Fields As IFields
        Shadows Property IsUnique As Boolean
        Shadows Property IsAscending As Boolean
    End Interface

    Public Class Index
        Implements IIndexEdit
        Public Property Fields As IFields Implements IIndexEdit.Fields, IIndex.Fields
        Public Property IsUnique As Boolean Implements IIndexEdit.IsUnique, IIndex.IsUnique
        Public Property IsAscending As Boolean = True Implements IIndexEdit.IsAscending, IIndex.IsAscending
    End Class

    Public Interface IIndexes
        ReadOnly Property IndexCount As Integer
        ReadOnly Property Index(ByVal i As Integer) As IIndex
    End Interface

    Friend Class Indexes
        Implements IIndexes
        Friend ReadOnly Items As New List(Of IIndex)
        Public ReadOnly Property IndexCount As Integer Implements IIndexes.IndexCount
            Get
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property Index(ByVal i As Integer) As IIndex Implements IIndexes.Index
            Get
                Return Items(i)
            End Get
        End Property
    End Class

#End Region

#Region "Classes, rows and cursors"

    ''' <summary>The tools pass Nothing (every row); the shapefile classes take no other filter.</summary>
    Public Interface IQueryFilter
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property Indexes As IIndexes
        Function FindField(ByVal name As String) As Integer
        Sub AddField(ByVal field As IField)
        Sub AddIndex(ByVal index As IIndex)
    End Interface

    Public Interface IObjectClass
        Inherits IClass
    End Interface

    Public Interface ITable
        Inherits IClass
    End Interface

    Public Interface IFeatureDataset
        Inherits IDataset
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureClassID As Integer
        ReadOnly Property FeatureDataset As IFeatureDataset
        Function FeatureCount(ByVal filter As IQueryFilter) As Integer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface IRow
        Property Value(ByVal index As Integer) As Object
        ReadOnly Property OID As Integer
        Sub Store()
    End Interface

    Public Interface IObject
        Inherits IRow
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    ''' <summary>Only declared as a variable's type by the tools; nothing makes one.</summary>
    Public Interface IFeatureBuffer
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Sub UpdateFeature(ByVal feature As IFeature)
    End Interface

#End Region

#Region "Datasets and workspaces"

    Public Interface IDataset
        ReadOnly Property Name As String
        Property BrowseName As String
        ReadOnly Property Category As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property IsDirectory As Boolean
    End Interface

    Public Interface IWorkspace2
        Function NameExists(ByVal type As esriDatasetType, ByVal name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
        Function OpenTable(ByVal name As String) As ITable
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
    End Interface

#End Region

#Region "Field checker"

    Public Interface IFieldError
        ReadOnly Property FieldIndex As Integer
        ReadOnly Property FieldError As esriFieldNameErrorType
    End Interface

    Public Interface IEnumFieldError
        Function [Next]() As IFieldError
        Sub Reset()
    End Interface

    Friend Class FieldErrorList
        Implements IEnumFieldError
        Friend Class Item
            Implements IFieldError
            Friend Idx As Integer
            Friend Err As esriFieldNameErrorType
            Public ReadOnly Property FieldIndex As Integer Implements IFieldError.FieldIndex
                Get
                    Return Idx
                End Get
            End Property
            Public ReadOnly Property FieldError As esriFieldNameErrorType Implements IFieldError.FieldError
                Get
                    Return Err
                End Get
            End Property
        End Class
        Friend ReadOnly Items As New List(Of Item)
        Private m_Pos As Integer
        Public Function [Next]() As IFieldError Implements IEnumFieldError.Next
            If m_Pos >= Items.Count Then Return Nothing
            m_Pos += 1
            Return Items(m_Pos - 1)
        End Function
        Public Sub Reset() Implements IEnumFieldError.Reset
            m_Pos = 0
        End Sub
    End Class

    Public Interface IFieldChecker
        Property InputWorkspace As IWorkspace
        Property ValidateWorkspace As IWorkspace
        Sub Validate(ByVal fields As IFields, ByRef [error] As IEnumFieldError, ByRef fixedFields As IFields)
        Function ValidateTableName(ByVal tableName As String, ByRef fixedName As String) As Integer
    End Interface

    ''' <summary>
    ''' Checks names against the rules of the validate workspace: letters, digits and underscores only,
    ''' not starting with a digit, unique without regard to case, and at most 10 characters for a
    ''' folder of shapefiles (64 elsewhere). Fixed names replace bad characters with underscores and are cut to length.
    ''' </summary>
    Public Class FieldChecker
        Implements IFieldChecker
        Public Property InputWorkspace As IWorkspace Implements IFieldChecker.InputWorkspace
        Public Property ValidateWorkspace As IWorkspace Implements IFieldChecker.ValidateWorkspace

        Private ReadOnly Property MaxLength As Integer
            Get
                If ValidateWorkspace IsNot Nothing AndAlso ValidateWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then Return 10
                Return 64
            End Get
        End Property

        Private Shared Function FixName(ByVal name As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In name
                sb.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c, c, "_"c))
            Next
            If sb.Length > 0 AndAlso Char.IsDigit(sb(0)) Then sb.Insert(0, "T")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' This stub never reports esriSQLReservedWord and leaves a reserved word such as SELECT
        ''' unchanged, whereas the library's field checker also checks names against the validate
        ''' workspace's SQL reserved words.
        ''' </summary>
        Public Sub Validate(ByVal fields As IFields, ByRef [error] As IEnumFieldError, ByRef fixedFields As IFields) Implements IFieldChecker.Validate
            Dim errs As New FieldErrorList
            Dim fixedList As New Fields
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To fields.FieldCount - 1
                Dim f As IFieldEdit = DirectCast(DirectCast(fields.Field(i), IClone).Clone(), IFieldEdit)
                Dim name As String = FixName(f.Name)
                Dim kind As esriFieldNameErrorType = esriFieldNameErrorType.esriNoFieldError
                If name <> f.Name Then kind = esriFieldNameErrorType.esriInvalidCharacter
                If name.Length > MaxLength Then
                    name = name.Substring(0, MaxLength)
                    If kind = esriFieldNameErrorType.esriNoFieldError Then kind = esriFieldNameErrorType.esriInvalidFieldNameLength
                End If
                If seen.Contains(name) Then
                    Dim n As Integer = 1
                    Dim stem As String = name.Substring(0, Math.Min(name.Length, MaxLength - 2))
                    Do While seen.Contains(stem & "_" & n)
                        n += 1
                    Loop
                    name = stem & "_" & n
                    If kind = esriFieldNameErrorType.esriNoFieldError Then kind = esriFieldNameErrorType.esriDuplicatedFieldName
                End If
                seen.Add(name)
                f.Name = name
                fixedList.FieldCount = i + 1
                fixedList.Field(i) = f
                If kind <> esriFieldNameErrorType.esriNoFieldError Then errs.Items.Add(New FieldErrorList.Item With {.Idx = i, .Err = kind})
            Next
            fixedFields = fixedList
            [error] = If(errs.Items.Count = 0, Nothing, errs)
        End Sub

        Public Function ValidateTableName(ByVal tableName As String, ByRef fixedName As String) As Integer Implements IFieldChecker.ValidateTableName
            fixedName = FixName(tableName)
            Return If(fixedName = tableName, 0, 1)
        End Function
    End Class

#End Region

End Namespace
