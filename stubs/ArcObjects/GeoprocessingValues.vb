' Part of the plain stand-in for the ArcGIS host's ArcObjects API: geoprocessing values and data types
' (the ones that name datasets are in GeoprocessingDatasets.vb).
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IGPValue
        ReadOnly Property DataType() As IGPDataType
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As IGPMessage
        Function IsEmpty() As Boolean
        Sub Empty()
    End Interface

    Public Interface IGPDataType
        ''' <summary>The data type's name: its value's class name ("GPDouble", "DEFolder").</summary>
        ReadOnly Property Name() As String
        ''' <summary>A new value of this type holding the text ("" or "#" leaves it empty).</summary>
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface

    Public Interface IGPVariable
        ReadOnly Property Value() As IGPValue
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>
    ''' Common part of the data types: CreateValue makes a new T (see NewValue) holding the text;
    ''' the Name is the class name without "Type" (GPDoubleTypeClass is "GPDouble").
    ''' </summary>
    Public MustInherit Class GPValueType(Of T As {IGPValue, New})
        Implements IGPDataType

        Public ReadOnly Property Name() As String Implements IGPDataType.Name
            Get
                Return Regex.Replace(Me.GetType().Name, "Type(Class)?$", "")
            End Get
        End Property

        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Dim pValue As IGPValue = NewValue()
            If text <> "" AndAlso text <> "#" Then pValue.SetAsText(text)
            Return pValue
        End Function

        Protected Overridable Function NewValue() As IGPValue
            Return New T
        End Function
    End Class

    ''' <summary>
    ''' Common part of the values of a simple kind (Boolean, number, extent), of data type TType:
    ''' empty until set; blank text empties it, other text is read by the kind's own rule, and text
    ''' the rule refuses leaves the value as it was.
    ''' </summary>
    Public MustInherit Class GPSimpleValue(Of T, TType As {IGPDataType, New})
        Implements IGPValue, IClone, IGPSimpleValue(Of T)
        Private m_Value As T
        Private m_IsEmpty As Boolean = True

        ''' <summary>The value held; setting it makes the value non-empty.</summary>
        Public Property Value() As T Implements IGPSimpleValue(Of T).Value
            Get
                Return m_Value
            End Get
            Set(ByVal value As T)
                m_Value = value
                m_IsEmpty = False
            End Set
        End Property

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return New TType
            End Get
        End Property

        ''' <summary>Reads non-blank text; False when it is not of this kind.</summary>
        Protected MustOverride Function TryRead(ByVal text As String, ByRef value As T) As Boolean

        Protected MustOverride Function Write(ByVal value As T) As String

        ''' <summary>What the refusal of a text calls the kind ("a number").</summary>
        Protected MustOverride ReadOnly Property KindName() As String

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return If(m_IsEmpty, "", Write(m_Value))
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Dim value As T
            If Trim(text) = "" Then
                Empty()
            ElseIf TryRead(text, value) Then
                Me.Value = value
            Else
                Return New GPMessage(esriGPMessageType.esriGPMessageTypeError, text & " is not " & KindName)
            End If
            Return New GPMessage
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return m_IsEmpty
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            m_Value = Nothing
            m_IsEmpty = True
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return CType(MemberwiseClone(), IClone)
        End Function
    End Class

    ''' <summary>The value of a simple kind, as the .NET value (IGPBoolean, IGPDouble, IGPLong).</summary>
    Public Interface IGPSimpleValue(Of T)
        Property Value() As T
    End Interface

    Public Interface IGPString
        Property Value() As String
    End Interface

    Public Class GPString
        Implements IGPValue, IClone, IGPString
        Public Property Value() As String = "" Implements IGPString.Value

        Public Overridable ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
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
            Return CType(MemberwiseClone(), IClone)
        End Function
    End Class

    Public Class GPStringClass
        Inherits GPString
    End Class

    Public Class GPStringType
        Inherits GPValueType(Of GPString)
    End Class

    Public Class GPStringTypeClass
        Inherits GPStringType
    End Class

    ''' <summary>An SQL where clause, held as its text.</summary>
    Public Class GPSQLExpression
        Inherits GPString
        Public Overrides ReadOnly Property DataType() As IGPDataType
            Get
                Return New GPSQLExpressionType
            End Get
        End Property
    End Class

    Public Class GPSQLExpressionType
        Inherits GPValueType(Of GPSQLExpression)
    End Class

    Public Interface IGPBoolean
        Inherits IGPSimpleValue(Of Boolean)
    End Interface

    ''' <summary>Its text is "true" or "false".</summary>
    Public Class GPBoolean
        Inherits GPSimpleValue(Of Boolean, GPBooleanType)
        Implements IGPBoolean

        Protected Overrides Function TryRead(ByVal text As String, ByRef value As Boolean) As Boolean
            Return Boolean.TryParse(Trim(text), value)
        End Function

        Protected Overrides Function Write(ByVal value As Boolean) As String
            Return If(value, "true", "false")
        End Function

        Protected Overrides ReadOnly Property KindName() As String
            Get
                Return "a Boolean"
            End Get
        End Property
    End Class

    Public Class GPBooleanClass
        Inherits GPBoolean
    End Class

    Public Class GPBooleanType
        Inherits GPValueType(Of GPBoolean)
    End Class

    Public Class GPBooleanTypeClass
        Inherits GPBooleanType
    End Class

    Public Interface IGPDouble
        Inherits IGPSimpleValue(Of Double)
    End Interface

    ''' <summary>A number, written and read in the current culture (as CDbl reads it).</summary>
    Public Class GPDouble
        Inherits GPSimpleValue(Of Double, GPDoubleType)
        Implements IGPDouble

        Protected Overrides Function TryRead(ByVal text As String, ByRef value As Double) As Boolean
            Return Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value)
        End Function

        Protected Overrides Function Write(ByVal value As Double) As String
            Return CStr(value)
        End Function

        Protected Overrides ReadOnly Property KindName() As String
            Get
                Return "a number"
            End Get
        End Property
    End Class

    Public Class GPDoubleClass
        Inherits GPDouble
    End Class

    Public Class GPDoubleType
        Inherits GPValueType(Of GPDouble)
    End Class

    Public Class GPDoubleTypeClass
        Inherits GPDoubleType
    End Class

    Public Interface IGPLong
        Inherits IGPSimpleValue(Of Integer)
    End Interface

    ''' <summary>A whole number (a 32-bit "long" as COM counts), written and read in the current culture.</summary>
    Public Class GPLong
        Inherits GPSimpleValue(Of Integer, GPLongType)
        Implements IGPLong

        Protected Overrides Function TryRead(ByVal text As String, ByRef value As Integer) As Boolean
            Return Integer.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.CurrentCulture, value)
        End Function

        Protected Overrides Function Write(ByVal value As Integer) As String
            Return CStr(value)
        End Function

        Protected Overrides ReadOnly Property KindName() As String
            Get
                Return "a long integer"
            End Get
        End Property
    End Class

    Public Class GPLongClass
        Inherits GPLong
    End Class

    Public Class GPLongType
        Inherits GPValueType(Of GPLong)
    End Class

    Public Class GPLongTypeClass
        Inherits GPLongType
    End Class

    Public Interface IGPEnvelope
        Property Extent() As IEnvelope
    End Interface

    ''' <summary>An extent; its text is "XMin YMin XMax YMax", numbers in the current culture.</summary>
    Public Class GPEnvelope
        Inherits GPSimpleValue(Of IEnvelope, GPEnvelopeType)
        Implements IGPEnvelope

        Public Property Extent() As IEnvelope Implements IGPEnvelope.Extent
            Get
                Return Value
            End Get
            Set(ByVal value As IEnvelope)
                Me.Value = value
            End Set
        End Property

        Protected Overrides Function TryRead(ByVal text As String, ByRef value As IEnvelope) As Boolean
            Dim sParts = Split(Trim(Regex.Replace(text, "\s+", " ")), " ")
            Dim d(3) As Double
            If sParts.Length <> 4 Then Return False
            For i As Integer = 0 To 3
                If Not Double.TryParse(sParts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d(i)) Then Return False
            Next
            value = New Envelope(Math.Min(d(0), d(2)), Math.Min(d(1), d(3)), Math.Max(d(0), d(2)), Math.Max(d(1), d(3)))
            Return True
        End Function

        Protected Overrides Function Write(ByVal value As IEnvelope) As String
            Return CStr(value.LowerLeft.X) & " " & CStr(value.LowerLeft.Y) & " " & CStr(value.UpperRight.X) & " " & CStr(value.UpperRight.Y)
        End Function

        Protected Overrides ReadOnly Property KindName() As String
            Get
                Return "an extent (XMin YMin XMax YMax)"
            End Get
        End Property
    End Class

    Public Class GPEnvelopeClass
        Inherits GPEnvelope
    End Class

    Public Class GPEnvelopeType
        Inherits GPValueType(Of GPEnvelope)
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
                    m_SpatialReference = pFactory.CreateESRISpatialReferenceFromPRJFile(GPDatasets.LocalPath(text))
                ElseIf GPDatasets.IsFile(text) Then
                    m_SpatialReference = CType(GPDatasets.OpenFeatureClass(text), IGeoDataset).SpatialReference
                ElseIf Integer.TryParse(text, iCode) Then
                    ' Only 4326 is made geographic here; every other whole number goes to
                    ' CreateProjectedCoordinateSystem, which in ArcObjects accepts projected codes
                    ' only.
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
            Return CType(MemberwiseClone(), IClone)
        End Function
    End Class

    Public Class GPSpatialReferenceType
        Inherits GPValueType(Of GPSpatialReference)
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
                    ' The rebuilt type gets only the columns' data types and no names, widths or
                    ' controls, so every column of it is nameless.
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

    Public Class GPValueTableClass
        Inherits GPValueTable
    End Class

    Public Interface IGPValueTableType
        Sub AddDataType(ByVal pDataType As IGPDataType, ByVal Name As String, Optional ByVal width As Integer = 0, Optional ByVal pUID As UID = Nothing)
    End Interface

    Public Class GPValueTableType
        Inherits GPValueType(Of GPValueTable)
        Implements IGPValueTableType
        Private ReadOnly m_DataTypes As New List(Of IGPDataType)

        ''' <summary>
        ''' Name, width and pUID are ignored and only the data type is kept; in ArcObjects the name
        ''' becomes the column's heading and the width its display width in the tool dialog.
        ''' </summary>
        Public Sub AddDataType(ByVal pDataType As IGPDataType, ByVal Name As String, Optional ByVal width As Integer = 0, Optional ByVal pUID As UID = Nothing) Implements IGPValueTableType.AddDataType
            m_DataTypes.Add(pDataType)
        End Sub

        Protected Overrides Function NewValue() As IGPValue
            Dim pTable As New GPValueTable
            For Each pDataType In m_DataTypes
                pTable.AddDataType(pDataType)
            Next
            Return pTable
        End Function
    End Class

    Public Class GPValueTableTypeClass
        Inherits GPValueTableType
    End Class

End Namespace
