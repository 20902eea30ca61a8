' Part of the plain stand-in for the ArcGIS host's ArcObjects API: the geoprocessing values that name a
' dataset, file or folder on disk (data elements and layers), their data types, and how they are opened.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>A value that names a dataset on disk by its path.</summary>
    Friend Interface IGPDatasetValue
        ReadOnly Property Path() As String
        Function Exists() As Boolean
    End Interface

    ''' <summary>
    ''' Common part of the values that name a dataset, file or folder by its path: the text is the
    ''' path, the data type a TType; Exists says whether it is there as a file (other kinds say
    ''' otherwise).
    ''' </summary>
    Public MustInherit Class GPPathValue(Of TType As {IGPDataType, New})
        Implements IGPValue, IClone, IGPDatasetValue
        Private m_Path As String = ""

        Friend ReadOnly Property Path() As String Implements IGPDatasetValue.Path
            Get
                Return m_Path
            End Get
        End Property

        Friend Overridable Function Exists() As Boolean Implements IGPDatasetValue.Exists
            Return GPDatasets.IsFile(m_Path)
        End Function

        Public Overridable ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New TType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_Path
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Empty()
            m_Path = Trim(text)
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_Path = ""
        End Function

        ''' <summary>Forgets the path and all that was read from the dataset or set for it.</summary>
        Public Overridable Sub Empty() Implements IGPValue.Empty
            m_Path = ""
        End Sub

        Public Overridable Function Clone() As IClone Implements IClone.Clone
            Return CType(MemberwiseClone(), IClone)
        End Function
    End Class

    ''' <summary>Opens and deletes the datasets that values name, through the shapefile workspace.</summary>
    Friend Module GPDatasets

        Private ReadOnly ShapefileParts As String() = {".shp", ".shx", ".dbf", ".prj", ".cpg", ".sbn", ".sbx", ".qix", ".fbn", ".fbx", ".ain", ".aih", ".atx", ".ixs", ".mxs", ".shp.xml", ".indexes.txt"}

        ''' <summary>The tools write paths with the host's "\" separator; here it stands for the local one.</summary>
        Friend Function LocalPath(ByVal sPath As String) As String
            Return sPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        End Function

        Friend Function IsFile(ByVal sPath As String) As Boolean
            Return sPath <> "" AndAlso File.Exists(LocalPath(sPath))
        End Function

        Friend Function IsFolder(ByVal sPath As String) As Boolean
            Return sPath <> "" AndAlso Directory.Exists(LocalPath(sPath))
        End Function

        Friend Function PathOf(ByVal pValue As IGPValue) As String
            Dim pDataset = TryCast(pValue, IGPDatasetValue)
            Return If(pDataset Is Nothing, pValue.GetAsText(), pDataset.Path)
        End Function

        Friend Function OpenFeatureClass(ByVal sPath As String) As IFeatureClass
            If Not IsFile(sPath) Then Throw New FileNotFoundException("Dataset " & sPath & " does not exist", sPath)
            sPath = System.IO.Path.GetFullPath(LocalPath(sPath))
            Dim pWorkspace As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(System.IO.Path.GetDirectoryName(sPath), 0)
            Return pWorkspace.OpenFeatureClass(System.IO.Path.GetFileNameWithoutExtension(sPath))
        End Function

        ''' <summary>A shapefile goes with all its side files; any other file alone.</summary>
        Friend Sub Delete(ByVal sPath As String)
            sPath = LocalPath(sPath)
            If sPath.EndsWith(".shp", StringComparison.OrdinalIgnoreCase) Then
                For Each sPart In ShapefileParts
                    Dim sFile = System.IO.Path.ChangeExtension(sPath, sPart)
                    If File.Exists(sFile) Then File.Delete(sFile)
                Next
            ElseIf File.Exists(sPath) Then
                File.Delete(sPath)
            End If
        End Sub

    End Module

    ''' <summary>A feature layer named by its dataset's path; it keeps the data element DecodeDETable hands out.</summary>
    Public Class GPFeatureLayer
        Inherits GPPathValue(Of GPFeatureLayerType)
        Private m_DataElement As DEFeatureClass

        Friend Function DataElement() As IDETable
            If m_DataElement Is Nothing AndAlso Exists() Then
                m_DataElement = New DEFeatureClass
                m_DataElement.SetAsText(Path)
            End If
            Return m_DataElement
        End Function

        Public Overrides Sub Empty()
            MyBase.Empty()
            m_DataElement = Nothing
        End Sub

        Public Overrides Function Clone() As IClone
            Dim pClone As GPFeatureLayer = MyBase.Clone()
            If m_DataElement IsNot Nothing Then pClone.m_DataElement = m_DataElement.Clone()
            Return pClone
        End Function
    End Class

    Public Class GPFeatureLayerClass
        Inherits GPFeatureLayer
    End Class

    Public Class GPFeatureLayerType
        Inherits GPValueType(Of GPFeatureLayer)
    End Class

    Public Class GPFeatureLayerTypeClass
        Inherits GPFeatureLayerType
    End Class

    ''' <summary>A TIN (a folder) named by its path.</summary>
    Public Class GPTinLayer
        Inherits GPPathValue(Of GPTinLayerType)

        Friend Overrides Function Exists() As Boolean
            Return IsFolder(Path)
        End Function
    End Class

    Public Class GPTinLayerType
        Inherits GPValueType(Of GPTinLayer)
    End Class

    Public Class GPRasterLayerType
        Inherits GPValueType(Of DERasterDatasetClass)
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IDataElement
        ReadOnly Property CatalogPath() As String
    End Interface

    ''' <summary>Common part of the data elements: the catalog path is the value's path.</summary>
    Public MustInherit Class DEPathElement(Of TType As {IGPDataType, New})
        Inherits GPPathValue(Of TType)
        Implements IDataElement

        Public ReadOnly Property CatalogPath() As String Implements IDataElement.CatalogPath
            Get
                Return Path
            End Get
        End Property
    End Class

    Public Interface IDETable
        Property Fields() As IFields
    End Interface

    Public Interface IDEFeatureClass
        Property ShapeType() As esriGeometryType
        Property HasZ() As Boolean
        Property HasM() As Boolean
    End Interface

    ''' <summary>
    ''' A feature class named by its path. Its shape type, Z and M flags and fields are read from
    ''' the dataset the first time they are asked for, unless they were set (a derived output's
    ''' schema).
    ''' </summary>
    Public Class DEFeatureClass
        Inherits DEPathElement(Of DEFeatureClassType)
        Implements IDETable, IDEFeatureClass
        Private m_Fields As IFields
        Private m_ShapeType As esriGeometryType?
        Private m_HasZ, m_HasM As Boolean?
        Private m_Described As Boolean

        Public Property Fields() As IFields Implements IDETable.Fields
            Get
                Describe()
                Return m_Fields
            End Get
            Set(ByVal value As IFields)
                m_Fields = value
            End Set
        End Property

        Public Property ShapeType() As esriGeometryType Implements IDEFeatureClass.ShapeType
            Get
                Describe()
                Return m_ShapeType.GetValueOrDefault()
            End Get
            Set(ByVal value As esriGeometryType)
                m_ShapeType = value
            End Set
        End Property

        Public Property HasZ() As Boolean Implements IDEFeatureClass.HasZ
            Get
                Describe()
                Return m_HasZ.GetValueOrDefault()
            End Get
            Set(ByVal value As Boolean)
                m_HasZ = value
            End Set
        End Property

        Public Property HasM() As Boolean Implements IDEFeatureClass.HasM
            Get
                Describe()
                Return m_HasM.GetValueOrDefault()
            End Get
            Set(ByVal value As Boolean)
                m_HasM = value
            End Set
        End Property

        Private Sub Describe()
            If m_Described Then Return
            m_Described = True
            If Not Exists() Then Return
            Dim pFeatureClass As IFeatureClass = GPDatasets.OpenFeatureClass(Path)
            If Not m_ShapeType.HasValue Then m_ShapeType = pFeatureClass.ShapeType
            Dim pShapeDef As IGeometryDef = pFeatureClass.Fields.Field(pFeatureClass.Fields.FindField(pFeatureClass.ShapeFieldName)).GeometryDef
            If Not m_HasZ.HasValue Then m_HasZ = pShapeDef.HasZ
            If Not m_HasM.HasValue Then m_HasM = pShapeDef.HasM
            If m_Fields Is Nothing Then m_Fields = CType(pFeatureClass.Fields, IClone).Clone()
        End Sub

        Public Overrides Sub Empty()
            MyBase.Empty()
            m_Fields = Nothing
            m_ShapeType = Nothing
            m_HasZ = Nothing
            m_HasM = Nothing
            m_Described = False
        End Sub

        Public Overrides Function Clone() As IClone
            Dim pClone As DEFeatureClass = MyBase.Clone()
            If m_Fields IsNot Nothing Then pClone.m_Fields = CType(m_Fields, IClone).Clone()
            Return pClone
        End Function
    End Class

    Public Class DEFeatureClassClass
        Inherits DEFeatureClass
    End Class

    Public Class DEFeatureClassType
        Inherits GPValueType(Of DEFeatureClass)
    End Class

    Public Class DEFeatureClassTypeClass
        Inherits DEFeatureClassType
    End Class

    ''' <summary>A raster dataset (a file or a folder) named by its path.</summary>
    Public Class DERasterDatasetClass
        Inherits DEPathElement(Of DERasterDatasetType)

        Friend Overrides Function Exists() As Boolean
            Return GPDatasets.IsFile(Path) OrElse GPDatasets.IsFolder(Path)
        End Function
    End Class

    Public Class DERasterDatasetType
        Inherits GPValueType(Of DERasterDatasetClass)
    End Class

    ''' <summary>
    ''' A workspace named by its path: a geodatabase (.gdb folder or .mdb file), a folder of
    ''' shapefiles, or another workspace file (a connection file). A folder is a folder value
    ''' (DEFolder), as the host makes of a folder given for a workspace parameter.
    ''' </summary>
    Public Class DEWorkspace
        Inherits DEPathElement(Of DEWorkspaceType)

        Friend Overrides Function Exists() As Boolean
            Return GPDatasets.IsFolder(Path) OrElse GPDatasets.IsFile(Path)
        End Function

        Public Overrides ReadOnly Property DataType() As IGPDataType
            Get
                If System.Text.RegularExpressions.Regex.IsMatch(Path, "\.(gdb|mdb)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse IsEmpty() OrElse GPDatasets.IsFile(Path) Then Return MyBase.DataType
                Return New DEFolderType
            End Get
        End Property
    End Class

    Public Class DEWorkspaceClass
        Inherits DEWorkspace
    End Class

    Public Class DEWorkspaceType
        Inherits GPValueType(Of DEWorkspace)
    End Class

    Public Class DEWorkspaceTypeClass
        Inherits DEWorkspaceType
    End Class

    ''' <summary>A folder named by its path.</summary>
    Public Class DEFolder
        Inherits DEPathElement(Of DEFolderType)

        Friend Overrides Function Exists() As Boolean
            Return GPDatasets.IsFolder(Path)
        End Function
    End Class

    Public Class DEFolderType
        Inherits GPValueType(Of DEFolder)
    End Class

    ''' <summary>The data type of a field value (a Field named by its text).</summary>
    Public Class FieldType
        Inherits GPValueType(Of Field)
    End Class

    Public Class FieldTypeClass
        Inherits FieldType
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>A file named by its path.</summary>
    Public Class DEFile
        Inherits DEPathElement(Of DEFileType)
    End Class

    Public Class DEFileClass
        Inherits DEFile
    End Class

    Public Class DEFileType
        Inherits GPValueType(Of DEFile)
    End Class

    Public Class DEFileTypeClass
        Inherits DEFileType
    End Class

End Namespace
