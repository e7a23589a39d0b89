' A small working replacement for the outside library JakStringFormats: only the members that
' NavManagerCommons calls. Everything is written and read with the invariant culture.
Imports System.Globalization

Namespace JakStringFormats

    Public Module Formattings

        Public Enum DmsFormat
            SMD
            UpToHundredsOfASeconds
        End Enum

        Public Enum DmsSign
            AppendNWSE_PrependMinus
            NoSignLongEasting
        End Enum

        Private ReadOnly PosixEpoch As New Date(1970, 1, 1, 0, 0, 0)

        ''' <summary>
        ''' An angle in radians as degrees, minutes and seconds with Decimals decimals; rounding
        ''' carries into minutes and degrees.
        ''' </summary>
        Public Function FormatDMS(angle As Double, format As DmsFormat, sign As DmsSign, decimals As Integer, isLatitude As Boolean) As String
            Dim totalSeconds = Math.Round(Math.Abs(angle) * 180 / Math.PI * 3600, decimals)
            Dim degrees = Math.Floor(totalSeconds / 3600)
            Dim minutes = Math.Floor((totalSeconds - degrees * 3600) / 60)
            Dim seconds = totalSeconds - degrees * 3600 - minutes * 60
            Dim secondsFormat = If(decimals > 0, "00." & New String("0"c, decimals), "00")
            Dim text As String
            If format = DmsFormat.UpToHundredsOfASeconds Then
                text = degrees.ToString(If(isLatitude, "00", "000"), CultureInfo.InvariantCulture) &
                       minutes.ToString("00", CultureInfo.InvariantCulture) &
                       seconds.ToString(secondsFormat, CultureInfo.InvariantCulture)
            Else
                text = degrees.ToString("0", CultureInfo.InvariantCulture) & "°" &
                       minutes.ToString("00", CultureInfo.InvariantCulture) & "'" &
                       seconds.ToString(secondsFormat, CultureInfo.InvariantCulture) & """"
            End If
            Dim hemisphere = If(isLatitude, If(angle < 0, "S", "N"), If(angle < 0, "W", "E"))
            If sign = DmsSign.AppendNWSE_PrependMinus AndAlso angle < 0 Then text = "-" & text
            Return text & hemisphere
        End Function

        Public Function FormatNumber(value As Double, decimals As Integer) As String
            Return value.ToString("F" & decimals, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' "jjj" in the format stands for the three-digit day of the year; the rest is a .NET
        ''' custom date format.
        ''' </summary>
        Public Function FormatJulianDate(value As Date, format As String) As String
            Return value.ToString(format.Replace("jjj", "'" & value.DayOfYear.ToString("000") & "'"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The inverse of FormatJulianDate; an empty format means yyyyjjjHHmmss. False when the
        ''' text does not fit the format.
        ''' </summary>
        Public Function ParseJulianDate(text As String, format As String, ByRef result As Date) As Boolean
            If String.IsNullOrEmpty(format) Then format = "yyyyjjjHHmmss"
            Dim dayIndex = format.IndexOf("jjj")
            Dim dayOfYear As Integer
            If text Is Nothing OrElse dayIndex < 0 OrElse text.Length < dayIndex + 3 Then Return False
            If Not Integer.TryParse(text.Substring(dayIndex, 3), NumberStyles.None, CultureInfo.InvariantCulture, dayOfYear) OrElse dayOfYear < 1 OrElse dayOfYear > 366 Then Return False
            Dim rest As Date
            If Not Date.TryParseExact(text.Remove(dayIndex, 3), format.Remove(dayIndex, 3), CultureInfo.InvariantCulture, DateTimeStyles.None, rest) Then Return False
            result = New Date(rest.Year, 1, 1).AddDays(dayOfYear - 1).Add(rest.TimeOfDay)
            Return True
        End Function

        ''' <summary>
        ''' Seconds since 1970-01-01 00:00:00, with three decimals.
        ''' </summary>
        Public Function FormatPosixTime(value As Date) As String
            Return (value - PosixEpoch).TotalSeconds.ToString("0.000", CultureInfo.InvariantCulture)
        End Function

        Public Function ParsePosixTime(seconds As Double) As Date
            Return PosixEpoch.AddSeconds(seconds)
        End Function

    End Module

End Namespace
