' Turns a track XML document into fixed-column position records, one per track point, optionally
' placed after the header block returned by the P190Header. GetP190DocumentAsync runs
' ToP190Document on a background task. ExportArguments carries the track, the header object (which
' also supplies the identity character, the vessel flag and the geodetic datums), a name-trimming
' count and the vessel code. Each record is built field by field, with padding so that the columns
' line up, and ends with a space and a line break.
Imports System.Globalization
Imports JakMathLib
Imports JakRoute
Imports JakStringFormats
Imports System.Xml.Linq

Public Class FileToP190

#Region "Definitions"

    Public Class ExportArguments
        Public TrackFile As XDocument = New XDocument
        Public HeaderInfo As P190Header = New P190Header
        ''' <summary>
        ''' Number of leading characters dropped from the track name before it is written. A value
        ''' larger than the name's length makes Substring throw, which faults the export task.
        ''' </summary>
        Public NumberOfCharsToSubtractFromNames As Integer = 0
        Public WriteHeaderRecords As Boolean = True
        ''' <summary>
        ''' Written as-is, only when the header enables vessel definitions; a code that is not three
        ''' characters long shifts every later column.
        ''' </summary>
        Public SelectedVesselCode As String = "   "
    End Class

#End Region


#Region "Public"

    ''' <summary>
    ''' Runs the export on a thread-pool task, so exceptions surface through the returned task.
    ''' </summary>
    Public Function GetP190DocumentAsync(ExportSettings As ExportArguments) As Task(Of String)
        Return Task.Factory.StartNew(Of String)(Function() ToP190Document(ExportSettings))
    End Function

#End Region

#Region "Private"

    Private Function ToP190Document(ExportSettings As ExportArguments) As String
        Dim InvCult As CultureInfo = CultureInfo.InvariantCulture

        Dim hStr As String = ""
        Dim TrackFile As New TrackLine(ExportSettings.TrackFile)


        If ExportSettings.WriteHeaderRecords Then
            hStr = ExportSettings.HeaderInfo.GetHeaderStrings()
        End If

        For i As Integer = 0 To TrackFile.Points.Count - 1
            'Data lines
            hStr &= ExportSettings.HeaderInfo.CoordinateLocation.GetIdentityChar() 'Identity character (S,T,F,M)
            ' The name field is padded to 15 characters but never truncated, so a longer name
            ' widens the record.
            If ExportSettings.NumberOfCharsToSubtractFromNames > 0 Then
                '12 characters ID, striped from record
                hStr &= TrackFile.Name.Substring(ExportSettings.NumberOfCharsToSubtractFromNames).PadRight(15, " "c)
            Else
                '12 characters ID
                hStr &= TrackFile.Name.PadRight(15, " "c)
            End If
            If ExportSettings.HeaderInfo.IsVesselDefinitionsEnabled Then
                hStr &= ExportSettings.SelectedVesselCode 'Vessel code from P1/11 (3 char.)
            Else
                hStr &= "   "
            End If
            hStr &= TrackFile.Points(i).EventNumber.ToString(InvCult).PadLeft(6, " "c) 'Serial number (6 char.)

            Dim GeographicPosition As Point3D = New Point3D

            ' The post datum takes precedence over the survey datum. With neither enabled, or when
            ' the converted X value is not finite, 21 spaces (10 + 11) keep the latitude and
            ' longitude columns blank.
            If ExportSettings.HeaderInfo.IsGeodeticDatumPostEnabled Then
                GeographicPosition = ExportSettings.HeaderInfo.GeodeticDatumPost.ToGeographic(TrackFile.Points(i).Position) 'To geodetic lat / long
                If Values.IsFinite(GeographicPosition.X) Then
                    'Add Geodetic position
                    hStr &= FormatDMS(GeographicPosition.Y, DmsFormat.UpToHundredsOfASeconds, DmsSign.NoSignLongEasting, 2, True).PadLeft(10, " "c) 'Lat (10 char.)
                    hStr &= FormatDMS(GeographicPosition.X, DmsFormat.UpToHundredsOfASeconds, DmsSign.NoSignLongEasting, 2, False).PadLeft(11, " "c) 'Long (11 char.)
                Else
                    hStr &= " ".PadLeft(21, " "c)
                End If
            ElseIf ExportSettings.HeaderInfo.IsGeodeticDatumSurveyEnabled Then
                GeographicPosition = ExportSettings.HeaderInfo.GeodeticDatumSurvey.ToGeographic(TrackFile.Points(i).Position) 'To geodetic lat / long
                If Values.IsFinite(GeographicPosition.X) Then
                    'Add Geodetic position
                    hStr &= FormatDMS(GeographicPosition.Y, DmsFormat.UpToHundredsOfASeconds, DmsSign.NoSignLongEasting, 2, True).PadLeft(10, " "c) 'Lat (10 char.)
                    hStr &= FormatDMS(GeographicPosition.X, DmsFormat.UpToHundredsOfASeconds, DmsSign.NoSignLongEasting, 2, False).PadLeft(11, " "c) 'Long (11 char.)
                Else
                    hStr &= " ".PadLeft(21, " "c)
                End If
            Else
                hStr &= " ".PadLeft(21, " "c)
            End If

            hStr &= Formattings.FormatNumber(TrackFile.Points(i).Position.X, 1).PadLeft(9, " "c) 'Easting (9 char.)
            hStr &= Formattings.FormatNumber(TrackFile.Points(i).Position.Y, 1).PadLeft(9, " "c) 'Northing (9 char.)
            ' Only depth is tested for finiteness here; a non-finite depth becomes six spaces,
            ' which keeps the time field in its place.
            If Values.IsFinite(TrackFile.Points(i).Position.Z) Then
                hStr &= Formattings.FormatNumber(TrackFile.Points(i).Position.Z, 1).PadLeft(6, " "c) 'Water depth (6 char.)
            Else
                hStr &= "      " 'Water depth (6 char.)
            End If
            hStr &= FormatJulianDate(TrackFile.Points(i).Time, "jjjHHmmss") 'Julian day + time (9 char.)
            ' Each record ends with a space before the carriage return and line feed.
            hStr &= " " & Constants.vbNewLine
        Next

        Return hStr
    End Function


#End Region


End Class
