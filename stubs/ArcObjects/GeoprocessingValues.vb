' Part of the plain stand-in for the ArcGIS host's ArcObjects API: geoprocessing values and data types.
Imports System.Collections.Generic
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IGPValue
        ReadOnly Property DataType() As IGPDataType
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As IGPMessage
        Function IsEmpty() As Boolean
        Sub Empty()
    End Interface

    Public Interface IGPDataType
        ''' <summary>A new value of this type holding the text ("" or "#" leaves it empty).</summary>
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface

    Public Interface IDETable
        Property Fields() As IFields
    End Interface

    Public Interface IDEFeatureClass
        Property ShapeType() As esriGeometryType
    End Interface

    ''' <summary>
    ''' A feature class named by its path. Its shape type and fields are read from the dataset the
    ''' first time they are asked for, unless they were set (a derived output's schema).
    ''' </summary>
    Public Class DEFeatureClass
        Implements IGPValue, IClone, IDETable, IDEFeatureClass, IGPDatasetValue
        Private m_Path As String = ""
        Private m_Fields As IFields
        Private m_ShapeType As esriGeometryType
        Private m_ShapeTypeKnown As Boolean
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
                Return m_ShapeType
            End Get
            Set(ByVal value As esriGeometryType)
                m_ShapeType = value
                m_ShapeTypeKnown = True
            End Set
        End Property

        Private Sub Describe()
            If m_Described Then Return
            m_Described = True
            If Not Exists() Then Return
            Dim pFeatureClass As IFeatureClass = GPDatasets.OpenFeatureClass(m_Path)
            If Not m_ShapeTypeKnown Then ShapeType = pFeatureClass.ShapeType
            If m_Fields Is Nothing Then m_Fields = CType(pFeatureClass.Fields, IClone).Clone()
        End Sub

        Friend ReadOnly Property Path() As String Implements IGPDatasetValue.Path
            Get
                Return m_Path
            End Get
        End Property

        Friend Function Exists() As Boolean Implements IGPDatasetValue.Exists
            Return GPDatasets.IsFile(m_Path)
        End Function

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New DEFeatureClassType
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

        Public Sub Empty() Implements IGPValue.Empty
            m_Path = ""
            m_Fields = Nothing
            m_ShapeTypeKnown = False
            m_ShapeType = 0
            m_Described = False
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim pClone As New DEFeatureClass
            pClone.m_Path = m_Path
            pClone.m_ShapeType = m_ShapeType
            pClone.m_ShapeTypeKnown = m_ShapeTypeKnown
            pClone.m_Described = m_Described
            If m_Fields IsNot Nothing Then pClone.m_Fields = CType(m_Fields, IClone).Clone()
            Return pClone
        End Function
    End Class

    Public Class DEFeatureClassType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return GPDatasets.NewValue(New DEFeatureClass, text)
        End Function
    End Class

    ''' <summary>A raster dataset (a file or a folder) named by its path.</summary>
    Public Class DERasterDatasetClass
        Implements IGPValue, IClone, IGPDatasetValue
        Private m_Path As String = ""

        Friend ReadOnly Property Path() As String Implements IGPDatasetValue.Path
            Get
                Return m_Path
            End Get
        End Property

        Friend Function Exists() As Boolean Implements IGPDatasetValue.Exists
            Return GPDatasets.IsFile(m_Path) OrElse GPDatasets.IsFolder(m_Path)
        End Function

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New DERasterDatasetType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_Path
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            m_Path = Trim(text)
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_Path = ""
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Path = ""
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New DERasterDatasetClass With {.m_Path = m_Path}
        End Function
    End Class

    Public Class DERasterDatasetType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return GPDatasets.NewValue(New DERasterDatasetClass, text)
        End Function
    End Class

    ''' <summary>The data type of a field value (a Field named by its text).</summary>
    Public Class FieldType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return GPDatasets.NewValue(New Field, text)
        End Function
    End Class

    Public Class FieldTypeClass
        Inherits FieldType
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>A value that names a dataset on disk by its path.</summary>
    Friend Interface IGPDatasetValue
        ReadOnly Property Path() As String
        Function Exists() As Boolean
    End Interface

    ''' <summary>Opens and deletes the datasets that values name, through the shapefile workspace.</summary>
    Friend Module GPDatasets

        Private ReadOnly ShapefileParts As String() = {".shp", ".shx", ".dbf", ".prj", ".cpg", ".sbn", ".sbx", ".qix", ".fbn", ".fbx", ".ain", ".aih", ".atx", ".ixs", ".mxs", ".shp.xml"}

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

        Friend Function NewValue(ByVal pValue As IGPValue, ByVal text As String) As IGPValue
            If text <> "" AndAlso text <> "#" Then pValue.SetAsText(text)
            Return pValue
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
        Implements IGPValue, IClone, IGPDatasetValue
        Private m_Path As String = ""
        Private m_DataElement As DEFeatureClass

        Friend Function DataElement() As IDETable
            If m_DataElement Is Nothing AndAlso Exists() Then
                m_DataElement = New DEFeatureClass
                m_DataElement.SetAsText(m_Path)
            End If
            Return m_DataElement
        End Function

        Friend ReadOnly Property Path() As String Implements IGPDatasetValue.Path
            Get
                Return m_Path
            End Get
        End Property

        Friend Function Exists() As Boolean Implements IGPDatasetValue.Exists
            Return GPDatasets.IsFile(m_Path)
        End Function

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPFeatureLayerType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_Path
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            m_Path = Trim(text)
            m_DataElement = Nothing
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_Path = ""
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Path = ""
            m_DataElement = Nothing
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim pClone As New GPFeatureLayer With {.m_Path = m_Path}
            If m_DataElement IsNot Nothing Then pClone.m_DataElement = m_DataElement.Clone()
            Return pClone
        End Function
    End Class

    Public Class GPFeatureLayerType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPFeatureLayer, text)
        End Function
    End Class

    ''' <summary>A TIN (a folder) named by its path.</summary>
    Public Class GPTinLayer
        Implements IGPValue, IClone, IGPDatasetValue
        Private m_Path As String = ""

        Friend ReadOnly Property Path() As String Implements IGPDatasetValue.Path
            Get
                Return m_Path
            End Get
        End Property

        Friend Function Exists() As Boolean Implements IGPDatasetValue.Exists
            Return GPDatasets.IsFolder(m_Path)
        End Function

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPTinLayerType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_Path
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            m_Path = Trim(text)
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_Path = ""
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Path = ""
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New GPTinLayer With {.m_Path = m_Path}
        End Function
    End Class

    Public Class GPTinLayerType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPTinLayer, text)
        End Function
    End Class

    Public Class GPRasterLayerType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New DERasterDatasetClass, text)
        End Function
    End Class

    Public Interface IGPString
        Property Value() As String
    End Interface

    Public Class GPString
        Implements IGPValue, IClone, IGPString
        Public Property Value() As String = "" Implements IGPString.Value

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPStringType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return Value
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Value = text
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return Value = ""
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            Value = ""
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New GPString With {.Value = Value}
        End Function
    End Class

    Public Class GPStringType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPString, text)
        End Function
    End Class

    Public Interface IGPBoolean
        Property Value() As Boolean
    End Interface

    ''' <summary>Empty until set; its text is "true" or "false".</summary>
    Public Class GPBoolean
        Implements IGPValue, IClone, IGPBoolean
        Private m_Value As Boolean
        Private m_IsEmpty As Boolean = True

        Public Property Value() As Boolean Implements IGPBoolean.Value
            Get
                Return m_Value
            End Get
            Set(ByVal value As Boolean)
                m_Value = value
                m_IsEmpty = False
            End Set
        End Property

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPBooleanType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return If(m_IsEmpty, "", If(m_Value, "true", "false"))
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Dim bValue As Boolean
            If Trim(text) = "" Then
                Empty()
            ElseIf Boolean.TryParse(Trim(text), bValue) Then
                Value = bValue
            Else
                Return New GPMessage(esriGPMessageType.esriGPMessageTypeError, text & " is not a Boolean")
            End If
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_IsEmpty
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Value = False
            m_IsEmpty = True
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New GPBoolean With {.m_Value = m_Value, .m_IsEmpty = m_IsEmpty}
        End Function
    End Class

    Public Class GPBooleanType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPBoolean, text)
        End Function
    End Class

    ''' <summary>A number, written and read in the current culture (as CDbl reads it).</summary>
    Public Class GPDouble
        Implements IGPValue, IClone
        Private m_Value As Double
        Private m_IsEmpty As Boolean = True

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPDoubleType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return If(m_IsEmpty, "", CStr(m_Value))
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Dim dValue As Double
            If Trim(text) = "" Then
                Empty()
            ElseIf Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, dValue) Then
                m_Value = dValue
                m_IsEmpty = False
            Else
                Return New GPMessage(esriGPMessageType.esriGPMessageTypeError, text & " is not a number")
            End If
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_IsEmpty
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Value = 0
            m_IsEmpty = True
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New GPDouble With {.m_Value = m_Value, .m_IsEmpty = m_IsEmpty}
        End Function
    End Class

    Public Class GPDoubleType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPDouble, text)
        End Function
    End Class

    Public Interface IGPSpatialReference
        ReadOnly Property SpatialReference() As ISpatialReference
    End Interface

    ''' <summary>
    ''' A spatial reference, given as a .prj file, a dataset whose spatial reference it takes, an
    ''' EPSG code or a WKT string; its text is the text it was given.
    ''' </summary>
    Public Class GPSpatialReference
        Implements IGPValue, IClone, IGPSpatialReference
        Private m_Text As String = ""
        Private m_SpatialReference As ISpatialReference

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGPSpatialReference.SpatialReference
            Get
                Return m_SpatialReference
            End Get
        End Property

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New GPSpatialReferenceType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_Text
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Empty()
            text = Trim(text)
            If text = "" Then Return New GPMessage
            Dim pFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironment
            Dim iCode As Integer
            Try
                If text.EndsWith(".prj", StringComparison.OrdinalIgnoreCase) Then
                    m_SpatialReference = pFactory.CreateESRISpatialReferenceFromPRJFile(LocalPath(text))
                ElseIf IsFile(text) Then
                    m_SpatialReference = CType(OpenFeatureClass(text), IGeoDataset).SpatialReference
                ElseIf Integer.TryParse(text, iCode) Then
                    m_SpatialReference = If(iCode = 4326, pFactory.CreateGeographicCoordinateSystem(iCode), pFactory.CreateProjectedCoordinateSystem(iCode))
                Else
                    pFactory.CreateESRISpatialReference(text, m_SpatialReference, 0)
                End If
            Catch ex As Exception
                m_SpatialReference = Nothing
                Return New GPMessage(esriGPMessageType.esriGPMessageTypeError, "Invalid spatial reference " & text & ": " & ex.Message)
            End Try
            m_Text = text
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_SpatialReference Is Nothing
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Text = ""
            m_SpatialReference = Nothing
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return New GPSpatialReference With {.m_Text = m_Text, .m_SpatialReference = m_SpatialReference}
        End Function
    End Class

    Public Class GPSpatialReferenceType
        Implements IGPDataType
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Return NewValue(New GPSpatialReference, text)
        End Function
    End Class

    Public Interface IGPValueTable
        ReadOnly Property RecordCount() As Integer
        Sub AddDataType(ByVal pDataType As IGPDataType)
        Function GetValue(ByVal row As Integer, ByVal column As Integer) As IGPValue
        Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal pValue As IGPValue)
        Sub RemoveRecord(ByVal row As Integer)
    End Interface

    ''' <summary>
    ''' Rows of cells, one column per data type. As text, rows are separated by ";" and cells by
    ''' spaces; a cell holding a space is quoted with ' and an empty cell is written #.
    ''' </summary>
    Public Class GPValueTable
        Implements IGPValue, IClone, IGPValueTable
        Private ReadOnly m_DataTypes As New List(Of IGPDataType)
        Private ReadOnly m_Rows As New List(Of IGPValue())

        Friend ReadOnly Property ColumnCount() As Integer
            Get
                Return m_DataTypes.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount() As Integer Implements IGPValueTable.RecordCount
            Get
                Return m_Rows.Count
            End Get
        End Property

        Public Sub AddDataType(ByVal pDataType As IGPDataType) Implements IGPValueTable.AddDataType
            m_DataTypes.Add(pDataType)
        End Sub

        Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As IGPValue Implements IGPValueTable.GetValue
            Return m_Rows(row)(column)
        End Function

        Public Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal pValue As IGPValue) Implements IGPValueTable.SetValue
            m_Rows(row)(column) = pValue
        End Sub

        Public Sub RemoveRecord(ByVal row As Integer) Implements IGPValueTable.RemoveRecord
            m_Rows.RemoveAt(row)
        End Sub

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Dim pType As New GPValueTableType
                For Each pDataType In m_DataTypes
                    pType.AddDataType(pDataType, "", 0, Nothing)
                Next
                Return pType
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Dim sRows As New List(Of String)
            For Each pRow In m_Rows
                Dim sCells As New List(Of String)
                For Each pCell In pRow
                    Dim sCell = pCell.GetAsText()
                    sCells.Add(If(sCell = "", "#", If(sCell.Contains(" "), "'" & sCell & "'", sCell)))
                Next
                sRows.Add(String.Join(" ", sCells))
            Next
            Return String.Join(";", sRows)
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Empty()
            For Each sRow In Split(text, ";")
                Dim sCells = SplitCells(sRow)
                If sCells.Count = 0 OrElse Trim(sRow) = "#" Then Continue For
                Dim pRow(m_DataTypes.Count - 1) As IGPValue
                For c As Integer = 0 To m_DataTypes.Count - 1
                    pRow(c) = m_DataTypes(c).CreateValue(If(c < sCells.Count, sCells(c), ""))
                Next
                m_Rows.Add(pRow)
            Next
            Return New GPMessage
        End Function

        Private Shared Function SplitCells(ByVal sRow As String) As List(Of String)
            Dim sCells As New List(Of String)
            Dim sCell As New Text.StringBuilder
            Dim bQuoted, bStarted As Boolean
            For Each ch In sRow & " "
                If ch = "'"c Then
                    bQuoted = Not bQuoted
                    bStarted = True
                ElseIf ch = " "c AndAlso Not bQuoted Then
                    If bStarted Then sCells.Add(sCell.ToString())
                    sCell.Clear()
                    bStarted = False
                Else
                    sCell.Append(ch)
                    bStarted = True
                End If
            Next
            Return sCells
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_Rows.Count = 0
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Rows.Clear()
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim pClone As New GPValueTable
            pClone.m_DataTypes.AddRange(m_DataTypes)
            For Each pRow In m_Rows
                pClone.m_Rows.Add(System.Array.ConvertAll(pRow, Function(pCell) CType(CType(pCell, IClone).Clone(), IGPValue)))
            Next
            Return pClone
        End Function
    End Class

    Public Interface IGPValueTableType
        Sub AddDataType(ByVal pDataType As IGPDataType, ByVal Name As String, ByVal width As Integer, ByVal pUID As UID)
    End Interface

    Public Class GPValueTableType
        Implements IGPDataType, IGPValueTableType
        Private ReadOnly m_DataTypes As New List(Of IGPDataType)

        Public Sub AddDataType(ByVal pDataType As IGPDataType, ByVal Name As String, ByVal width As Integer, ByVal pUID As UID) Implements IGPValueTableType.AddDataType
            m_DataTypes.Add(pDataType)
        End Sub

        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Dim pTable As New GPValueTable
            For Each pDataType In m_DataTypes
                pTable.AddDataType(pDataType)
            Next
            Return NewValue(pTable, text)
        End Function
    End Class

End Namespace
