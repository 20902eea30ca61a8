' Part of the plain stand-in for the ArcGIS host's ArcObjects API: number formats (degrees-minutes-seconds text for latitude and longitude).
Imports System.Globalization

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriNumericAlignmentEnum
        esriAlignRight = 0
        esriAlignLeft = 1
    End Enum

    ''' <summary>
    ''' This stub's enum has only the decimals option, and ValueToString never reads RoundingOption,
    ''' so RoundingValue always counts decimals of the seconds; in ArcObjects the enum also has
    ''' esriRoundNumberOfSignificantDigits.
    ''' </summary>
    Public Enum esriRoundingOptionEnum
        esriRoundNumberOfDecimals = 0
    End Enum

    Public Interface INumberFormat
        Function ValueToString(ByVal value As Double) As String
    End Interface

    Public Interface INumericFormat
        Property AlignmentOption As esriNumericAlignmentEnum
        Property AlignmentWidth As Integer
        Property RoundingOption As esriRoundingOptionEnum
        Property RoundingValue As Integer
        Property ShowPlusSign As Boolean
        Property UseSeparator As Boolean
        Property ZeroPad As Boolean
    End Interface

    ''' <summary>
    ''' This stub's interface lacks the GetDMS method that ArcObjects' ILatLonFormat has for
    ''' splitting a value into degrees, minutes and seconds.
    ''' </summary>
    Public Interface ILatLonFormat
        Property IsLatitude As Boolean
        Property ShowDirections As Boolean
        Property ShowZeroMinutes As Boolean
        Property ShowZeroSeconds As Boolean
    End Interface

    ''' <summary>
    ''' Formats decimal degrees as D° MM' SS.ss" with N/S (latitude) or E/W (longitude) when
    ''' ShowDirections is set, else with a minus sign (or a plus sign with ShowPlusSign). RoundingValue
    ''' is the number of decimals of the seconds; ZeroPad keeps trailing zeros. The text is padded to
    ''' AlignmentWidth on the left (esriAlignRight) or on the right (esriAlignLeft).
    ''' </summary>
    Public Class LatLonFormat
        Implements ILatLonFormat, INumericFormat, INumberFormat
        Public Property IsLatitude As Boolean Implements ILatLonFormat.IsLatitude
        Public Property ShowDirections As Boolean Implements ILatLonFormat.ShowDirections
        Public Property ShowZeroMinutes As Boolean Implements ILatLonFormat.ShowZeroMinutes
        Public Property ShowZeroSeconds As Boolean Implements ILatLonFormat.ShowZeroSeconds
        Public Property AlignmentOption As esriNumericAlignmentEnum Implements INumericFormat.AlignmentOption
        Public Property AlignmentWidth As Integer Implements INumericFormat.AlignmentWidth
        Public Property RoundingOption As esriRoundingOptionEnum Implements INumericFormat.RoundingOption
        Public Property RoundingValue As Integer = 6 Implements INumericFormat.RoundingValue
        Public Property ShowPlusSign As Boolean Implements INumericFormat.ShowPlusSign
        Public Property UseSeparator As Boolean Implements INumericFormat.UseSeparator
        Public Property ZeroPad As Boolean Implements INumericFormat.ZeroPad

        Public Function ValueToString(ByVal value As Double) As String Implements INumberFormat.ValueToString
            Dim decimals As Integer = Math.Max(0, Math.Min(15, RoundingValue))
            Dim totalSeconds As Double = Math.Round(Math.Abs(value) * 3600.0, decimals, MidpointRounding.AwayFromZero)
            Dim deg As Double = Math.Floor(totalSeconds / 3600.0)
            Dim min As Double = Math.Floor((totalSeconds - deg * 3600.0) / 60.0)
            Dim sec As Double = Math.Round(totalSeconds - deg * 3600.0 - min * 60.0, decimals)

            Dim secFormat As String = "00" & If(decimals > 0, "." & New String(If(ZeroPad, "0"c, "#"c), decimals), "")
            Dim text As String = deg.ToString("0", CultureInfo.InvariantCulture) & "°"
            If min <> 0 OrElse ShowZeroMinutes Then text &= " " & min.ToString("00", CultureInfo.InvariantCulture) & "'"
            If sec <> 0 OrElse ShowZeroSeconds Then text &= " " & sec.ToString(secFormat, CultureInfo.InvariantCulture) & """"

            If ShowDirections Then
                If IsLatitude Then
                    text &= If(value < 0, " S", " N")
                Else
                    text &= If(value < 0, " W", " E")
                End If
            ElseIf value < 0 AndAlso totalSeconds <> 0 Then
                text = "-" & text
            ElseIf ShowPlusSign AndAlso totalSeconds <> 0 Then
                text = "+" & text
            End If

            If AlignmentOption = esriNumericAlignmentEnum.esriAlignLeft Then Return text.PadRight(AlignmentWidth)
            Return text.PadLeft(AlignmentWidth)
        End Function
    End Class

    Public Class LatLonFormatClass
        Inherits LatLonFormat
    End Class

End Namespace
