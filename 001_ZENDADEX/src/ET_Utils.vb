' Helpers for geoprocessing tools that measure and report geometry: they read the linear unit of a
' spatial reference, scale metric areas and lengths into a named output unit, find the geographic
' system beneath a projection, format a coordinate as latitude or longitude text, and expand
' %name% geoprocessing variables inside a string. The functions share no state, and none calls
' another. A caller would usually multiply a raw measure by ET_GetMetersPerUnit before passing it
' to ET_ConvertArea or ET_ConvertLength, since those two expect metres.
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing


Module ET_Utils

    ''' <summary>
    ''' Returns the size of one coordinate unit in metres for a projected system. It returns 1 for a
    ''' geographic system, for Nothing (TypeOf on Nothing is False) and on any error, so the result
    ''' can always be used as a multiplier.
    ''' </summary>
    Friend Function ET_GetMetersPerUnit(ByRef pSref As ESRI.ArcGIS.Geometry.ISpatialReference) As Double
        Try

            If TypeOf pSref Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                Dim pPcs As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem = pSref
                ET_GetMetersPerUnit = pPcs.CoordinateUnit.MetersPerUnit
            Else
                ET_GetMetersPerUnit = 1
            End If
        Catch
            ET_GetMetersPerUnit = 1
        End Try
    End Function

    ''' <summary>
    ''' Expects square metres. A unit name that matches no case returns the input unchanged; for
    ''' example 25000 with "Hectares" gives 2.5.
    ''' </summary>
    Friend Function ET_ConvertArea(ByRef dAreaMeters As Double, ByRef sOutUnits As String) As Double
        Select Case sOutUnits
            Case "Acres"
                ET_ConvertArea = dAreaMeters * 0.00024710538
            Case "Square Kilometers"
                ET_ConvertArea = dAreaMeters * (0.000001)
            Case "Square Meters"
                ET_ConvertArea = dAreaMeters * (1)
            Case "Square Miles"
                ET_ConvertArea = dAreaMeters * (0.0000003861022)
            Case "Square Yards"
                ET_ConvertArea = dAreaMeters * (1.19599)
            Case "Square Feet"
                ET_ConvertArea = dAreaMeters * 10.76391
            Case "Hectares"
                ET_ConvertArea = dAreaMeters * (0.0001)
            Case Else
                ET_ConvertArea = dAreaMeters * (1)
        End Select
    End Function

    ''' <summary>
    ''' Expects metres. An unmatched unit name returns the input unchanged; for example 1500 with
    ''' "Kilometers" gives 1.5.
    ''' </summary>
    Friend Function ET_ConvertLength(ByRef dLengthMeters As Double, ByRef sOutUnits As String) As Double
        Select Case sOutUnits
            Case "Kilometers"
                ET_ConvertLength = dLengthMeters * 0.001
            Case "Centimeters"
                ET_ConvertLength = dLengthMeters * 100
            Case "Millimeters"
                ET_ConvertLength = dLengthMeters * 1000
            Case "Miles"
                ET_ConvertLength = dLengthMeters * 0.00062137119
            Case "Yards"
                ET_ConvertLength = dLengthMeters * 1.0936133
            Case "Feet"
                ET_ConvertLength = dLengthMeters * 3.2808399
            Case "Inches"
                ET_ConvertLength = dLengthMeters * 39.370079
            Case Else
                ET_ConvertLength = dLengthMeters * 1
        End Select
    End Function

    ''' <summary>
    ''' bSame is False only when the input is projected, so the caller receives a different,
    ''' underlying geographic system. It is True for Nothing, for geographic input and for any other
    ''' kind.
    ''' </summary>
    Friend Function ET_GetGCS(ByRef pInSRef As ESRI.ArcGIS.Geometry.ISpatialReference, ByRef bSame As Boolean) As ESRI.ArcGIS.Geometry.ISpatialReference

        Dim pGeogCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim pPc As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem

        Try
            'Test for Input/Output same
            If pInSRef Is Nothing Then
                bSame = True
                ET_GetGCS = Nothing
                Exit Function
            End If

            If TypeOf pInSRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                pPc = pInSRef
                pGeogCoordSys = pPc.GeographicCoordinateSystem
                bSame = False
                ET_GetGCS = pGeogCoordSys
                Exit Function
            Else
                If TypeOf pInSRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                    bSame = True
                    ET_GetGCS = pInSRef
                    Exit Function
                Else
                    bSame = True
                    ET_GetGCS = Nothing
                    Exit Function
                End If
            End If
        Catch
            ' bSame is not assigned on this path, so it keeps whatever the caller passed in.
            ET_GetGCS = Nothing
        End Try

    End Function

    Friend Function ET_GetLatLon(ByRef dNumber As Double, ByRef bLat As Boolean, ByRef bShowDirection As Boolean, ByRef lPrec As Integer) As String
        Dim pLatLonFormat As ILatLonFormat
        Dim pNumberFormat As INumberFormat
        Dim pNumericFormat As INumericFormat
        Dim sOut As String

        ' The same LatLonFormat object is configured through three interfaces: one for
        ' degree-specific options, one for numeric layout and one for the conversion itself.
        pLatLonFormat = New LatLonFormatClass
        With pLatLonFormat
            .IsLatitude = bLat
            .ShowDirections = bShowDirection
            .ShowZeroMinutes = True
            .ShowZeroSeconds = True
        End With

        pNumericFormat = pLatLonFormat
        With pNumericFormat
            .AlignmentOption = esriNumericAlignmentEnum.esriAlignRight
            .RoundingOption = ESRI.ArcGIS.esriSystem.esriRoundingOptionEnum.esriRoundNumberOfDecimals
            ' The text is right-aligned and padded to 16 characters, and seconds are rounded to
            ' lPrec decimals.
            .AlignmentWidth = 16
            .RoundingValue = lPrec
            .ShowPlusSign = False
            .UseSeparator = False
            .ZeroPad = True
        End With

        pNumberFormat = pLatLonFormat
        sOut = pNumberFormat.ValueToString(dNumber)
        Return sOut
    End Function

    Friend Function ET_DecodeVars(ByVal inString As String) As String
        'required when scripts are run in background so that Get Variable Values dialog not show
        Dim VarParts As Integer
        Dim Parts As String()
        Dim pVar As IGPVariable
        Dim pVarName As String

        Dim pGPUtilities As IGPUtilities2
        pGPUtilities = New GPUtilities
        Dim gpVarMgr As IGPVariableManager
        gpVarMgr = pGPUtilities.VariableManager

        pVar = Nothing
        ' Every piece from the split is looked up, literal text as well as names. All % signs are
        ' dropped when the pieces are rejoined. For example, "C:\%ws%\out" splits into "C:\", "ws"
        ' and "\out". If the variable ws holds "data", the result is "C:\data\out".
        Parts = Split(inString, "%")
        For VarParts = 0 To Parts.Length - 1
            pVarName = Parts(VarParts)
            If pVarName <> String.Empty Then
                ' A failed lookup counts as not found, so that piece stays as written.
                Try
                    pVar = gpVarMgr.Find(pVarName)
                Catch
                    pVar = Nothing
                End Try
                If Not pVar Is Nothing Then
                    Parts(VarParts) = pVar.Value.GetAsText
                End If
            End If
        Next VarParts
        pVarName = Microsoft.VisualBasic.Join(Parts, "")
        Return pVarName
    End Function

End Module
