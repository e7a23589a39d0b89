' Parses input streams into navigation data off the calling thread. Each public method wraps one
' private parser in Task.Factory.StartNew and returns the task, so the stream is read when the
' task runs, not when the method returns. Routes and terrain grids are built by their own stream
' constructors and only named here. Track input comes in two forms: delimited text mapped to
' columns by ParseSettings, and fixed-column P190 records. Both track parsers group consecutive
' rows that share a sanitized line name into one TrackLine and return the tracks in file order.
Imports System.IO
Imports JakTerrain
Imports JakRoute
Imports JakStringFormats

Public Class AsyncStreamImport


    ''' <summary>
    ''' Delimited-text overload; Settings is read inside the background task, so it should stay
    ''' unchanged until the task completes.
    ''' </summary>
    Public Function GetTrackDocumentAsync(FileToParse As Stream, Settings As ParseSettings) As Task(Of List(Of TrackLine))
        Return Task.Factory.StartNew (Function() FieldsToTracks(FileToParse, Settings))
    End Function

    ''' <summary>
    ''' P190 overload; SurveyYear is put in front of the time characters of every data record before
    ''' ParseJulianDate reads them.
    ''' </summary>
    Public Function GetTrackDocumentAsync(FileToParse As Stream, SurveyYear As Integer) As Task(Of List(Of TrackLine))
        Return Task.Factory.StartNew (Function() P190ToTracks(FileToParse, SurveyYear))
    End Function

    Public Function GetRouteDocumentAsync(FileToParse As Stream, RouteName As String) As Task(Of Route)
        Return Task.Factory.StartNew (Function() ToRoute(FileToParse, RouteName))
    End Function

    Public Function GetTerrainDocumentAsync(FileToParse As Stream, TerrainName As String) As Task(Of Grid)
        Return Task.Factory.StartNew (Function() ToTerrain(FileToParse, TerrainName))
    End Function

    Private Function ToRoute(FileToParse As Stream, RouteName As String) As Route

        Return New Route(FileToParse) With {.Name = RouteName}

    End Function

    Private Function ToTerrain(FileToParse As Stream, TerrainName As String) As Grid

        Return New Grid(FileToParse) With {.Name = TerrainName}

    End Function

    Private Function FieldsToTracks(FileToParse As Stream, Settings As ParseSettings) As List(Of TrackLine)
        Dim Result As New List(Of TrackLine)
        ' The Using block disposes the reader when parsing ends, and a StreamReader also closes
        ' the stream it wraps, so the caller's stream cannot be reused afterwards.
        Using Reader As New StreamReader(FileToParse)
            ' HeaderLines rows are discarded; if the stream is shorter, ReadLine returns Nothing
            ' and the loop below ends on EndOfStream.
            For i = 1 To Settings.HeaderLines
                Reader.ReadLine()
            Next

            ' This seed is non-empty only so the loop condition passes on the first pass. Reading
            ' stops at end of stream or at the first empty line, which is not parsed.
            Dim currentLine As String = "0,1,2,3,4,5,6"
            Dim fields As String()
            Dim NewFilename As String
            Dim Value As Double
            Dim CurrentTrack As New TrackLine
            Dim CurrentPoint As TrackPoint
            Dim EventString As String, Timestring As String
            Dim date1 As DateTime
            While currentLine <> "" And Not Reader.EndOfStream
                currentLine = Reader.ReadLine
                If currentLine = "" Then Exit While
                ' Splitting honours no quoting, so a delimiter inside a field shifts every later
                ' column.
                fields = currentLine.Split(Settings.FieldDelimiter)

                If fields.Count > 0 Then
                    Dim FieldCount = fields.Count
                    Dim maxColumn = Settings.GetMaxColumn
                    ' A row with fewer fields than the highest configured column is skipped.
                    If FieldCount < maxColumn Then Continue While
                    CurrentPoint = New TrackPoint
                    ' Column settings are 1-based, and zero or a negative value means the column
                    ' is absent. X and Y fall back to 0 when absent or unparsable, while Z, KP,
                    ' DCC, heading and the fish values fall back to NaN. Numbers here use the
                    ' current culture, unlike the P190 parser, which uses the invariant culture.
                    If Settings.FieldX > 0 Then
                        If Double.TryParse(fields(Settings.FieldX - 1), Value) Then
                            CurrentPoint.Position.X = Value
                        Else
                            CurrentPoint.Position.X = 0
                        End If
                    Else
                        CurrentPoint.Position.X = 0
                    End If



                    If Settings.FieldY > 0 Then
                        If Double.TryParse(fields(Settings.FieldY - 1), Value) Then
                            CurrentPoint.Position.Y = Value
                        Else
                            CurrentPoint.Position.Y = 0
                        End If
                    Else
                        CurrentPoint.Position.Y = 0
                    End If

                    If Settings.FieldZ > 0 Then
                        If Double.TryParse(fields(Settings.FieldZ - 1), Value) Then

                            ' InvertZ flips the sign, e.g. 12.5 is stored as -12.5.
                            If Settings.InvertZ Then
                                CurrentPoint.Position.Z = -Value
                            Else
                                CurrentPoint.Position.Z = Value
                            End If
                        Else
                            CurrentPoint.Position.Z = Double.NaN
                        End If
                    Else
                        CurrentPoint.Position.Z = Double.NaN
                    End If
                    If Settings.FieldEvent > 0 Then
                        ' For GeotraceLog the first five characters of the field are dropped
                        ' before parsing, so that field must be at least five characters long or
                        ' Substring throws.
                        If Settings.EventFormat = ParseSettings.EventFormatings.GeotraceLog Then
                            EventString = fields(Settings.FieldEvent - 1).Substring(5)
                        Else
                            EventString = fields(Settings.FieldEvent - 1)
                        End If
                        ' The event is parsed as a Double and then converted by CInt, which
                        ' rounds, so "17.6" becomes 18 and halves go to the even number.
                        If Double.TryParse(EventString, Value) Then
                            CurrentPoint.EventNumber = CInt(Value)
                        Else
                            CurrentPoint.EventNumber = 0
                        End If
                    Else
                        ' Without an event column the number is the count of points CurrentTrack
                        ' holds at this moment, taken before this row's name is compared.
                        CurrentPoint.EventNumber = CurrentTrack.Points.Count
                    End If
                    If Settings.FieldKP > 0 Then
                        If Double.TryParse(fields(Settings.FieldKP - 1), Value) Then
                            ' KP values not flagged as metric are multiplied by 1000, e.g. 1.25
                            ' becomes 1250; FilesToCsv can apply the inverse factor on export.
                            CurrentPoint.MetricKP = If(Settings.IsKpMetric, Value, Value * 1000)
                        Else
                            CurrentPoint.MetricKP = Double.NaN
                        End If
                    Else
                        CurrentPoint.MetricKP = Double.NaN
                    End If
                    If Settings.FieldDCC > 0 Then
                        If Double.TryParse(fields(Settings.FieldDCC - 1), Value) Then
                            CurrentPoint.DCC = Value
                        Else
                            CurrentPoint.DCC = Double.NaN
                        End If
                    Else
                        CurrentPoint.DCC = Double.NaN
                    End If

                    If Settings.FieldHeading > 0 Then
                        If Double.TryParse(fields(Settings.FieldHeading - 1), Value) Then
                            CurrentPoint.Heading = Value
                        Else
                            CurrentPoint.Heading = Double.NaN
                        End If
                    Else
                        CurrentPoint.Heading = Double.NaN
                    End If

                    If Settings.FieldFishHeight > 0 Then
                        If Double.TryParse(fields(Settings.FieldFishHeight - 1), Value) Then
                            CurrentPoint.FishHeight = Value
                        Else
                            CurrentPoint.FishHeight = Double.NaN
                        End If
                    Else
                        CurrentPoint.FishHeight = Double.NaN
                    End If

                    If Settings.FieldFishLayback > 0 Then
                        If Double.TryParse(fields(Settings.FieldFishLayback - 1), Value) Then
                            CurrentPoint.FishLayback = Value
                        Else
                            CurrentPoint.FishLayback = Double.NaN
                        End If
                    Else
                        CurrentPoint.FishLayback = Double.NaN
                    End If

                    If Settings.FieldFishOffset > 0 Then
                        If Double.TryParse(fields(Settings.FieldFishOffset - 1), Value) Then
                            CurrentPoint.FishOffset = Value
                        Else
                            CurrentPoint.FishOffset = Double.NaN
                        End If
                    Else
                        CurrentPoint.FishOffset = Double.NaN
                    End If

                    If Settings.FieldTime1 > 0 Then
                        ' When a second time column is set, the two fields are joined with one
                        ' space, and TimeFormat must describe the combined text.
                        If Settings.FieldTime2 > 0 Then
                            Timestring = fields(Settings.FieldTime1 - 1) & " " & fields(Settings.FieldTime2 - 1)
                        Else
                            Timestring = fields(Settings.FieldTime1 - 1)
                        End If

                        ' "unix" in any case sends the number to ParsePosixTime, a format
                        ' containing lowercase "jjj" goes to ParseJulianDate, and any other format
                        ' must match exactly under the invariant culture. A failed unix parse
                        ' gives the default date at midnight, while every other failure or a
                        ' missing time column gives the current local time.
                        If Settings.TimeFormat.ToLower = "unix" Then
                            If Double.TryParse(Timestring, Value) Then
                                CurrentPoint.Time = Formattings.ParsePosixTime(Value)
                            Else
                                CurrentPoint.Time = #12:00:00 AM#
                            End If
                        ElseIf Settings.TimeFormat.Contains("jjj") Then
                            If Formattings.ParseJulianDate(Timestring, Settings.TimeFormat, date1) Then
                                CurrentPoint.Time = date1
                            Else
                                CurrentPoint.Time = Date.Now
                            End If
                        Else
                            If Date.TryParseExact(Timestring, Settings.TimeFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, date1) Then
                                CurrentPoint.Time = date1
                            Else
                                CurrentPoint.Time = Date.Now
                            End If
                        End If
                    Else
                        CurrentPoint.Time = Date.Now
                    End If


                    ' Without a name column every row uses Settings.FileName. Dots become hyphens
                    ' and every character other than a word character or hyphen is removed, e.g.
                    ' "Line.01 A" becomes "Line-01A".
                    If Settings.FieldName > 0 Then
                        NewFilename = fields(Settings.FieldName - 1)
                    Else
                        NewFilename = Settings.FileName
                    End If
                    NewFilename = NewFilename.Replace(".", "-")
                    NewFilename = Text.RegularExpressions.Regex.Replace(NewFilename, "[^\w\-]", "")
                    NewFilename = NewFilename.Trim

                    ' Grouping follows row order, so a name that reappears after a different name
                    ' starts a separate track. A row whose cleaned name is empty leaves the track
                    ' unnamed, so its points join the track of the next named row.
                    If CurrentTrack.Name = "" Then
                        CurrentTrack.Name = NewFilename
                        CurrentTrack.Points.Add(CurrentPoint)

                    ElseIf CurrentTrack.Name = NewFilename Then
                        CurrentTrack.Points.Add(CurrentPoint)
                    Else
                        ' CurrentTrack is reused for the next name, so its points are copied into
                        ' a new TrackLine first; storing CurrentTrack itself would let the Clear
                        ' below empty the stored track.
                        Dim NewTrackLine As New TrackLine With {.Name = CurrentTrack.Name}

                        For i = 0 To CurrentTrack.Points.Count - 1
                            NewTrackLine.Points.Add(CurrentTrack.Points(i))
                        Next
                        Result.Add(NewTrackLine)
                        CurrentTrack.Name = NewFilename
                        CurrentTrack.Points.Clear()
                        CurrentTrack.Points.Add(CurrentPoint)
                    End If
                End If
            End While
            ' Added unconditionally, so an input with no data rows still returns one TrackLine
            ' with no points.
            Result.Add(CurrentTrack)

        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Reads fixed-column P190 text. A line starting with H in either case is a header, and only
    ''' lines of length 79 or 80 are read as data; lines of any other length are ignored.
    ''' </summary>
    Private Function P190ToTracks(FileToParse As Stream, Year190 As Integer) As List(Of TrackLine)


        Dim FilePrefix As String = ""
        Dim TrackList As New List(Of TrackLine)
        Using Reader As New StreamReader(FileToParse)

            ' As in FieldsToTracks, this seed only lets the loop start; reading stops at end of
            ' stream or at the first empty line.
            Dim currentLine As String = "123456789|123456789|123456789|123456789|123456789|123456789|123456789|1234567890"

            Dim CurrentTrack As New TrackLine
            Dim CurrentPoint As TrackPoint
            Dim LineType, LineName, CoordString, PointString, stringZ As String
            Dim Charcount As Integer
            Dim Value As Double
            Dim intValue As Integer

            Dim Timestring As String
            Dim date1 As DateTime
            While currentLine <> "" And Not Reader.EndOfStream
                currentLine = Reader.ReadLine
                If currentLine = "" Then Exit While
                CurrentPoint = New TrackPoint
                If currentLine.Substring(0, 1).ToUpper = "H" Then
                    LineType = currentLine.Substring(0, 5).ToUpper
                    ' Only the H0203 header is used. Its text from the 33rd character on, cleaned
                    ' like line names, prefixes every following track name until the next H0203; a
                    ' shorter H0203 line resets the prefix to empty.
                    If LineType = "H0203" Then 'Filename
                        If currentLine.Length > 32 Then
                            FilePrefix = currentLine.Substring(32)
                            FilePrefix = FilePrefix.Replace(".", "-")
                            FilePrefix = Text.RegularExpressions.Regex.Replace(FilePrefix, "[^\w\-]", "")
                            FilePrefix = FilePrefix.Trim
                        Else
                            FilePrefix = ""
                        End If
                    End If
                Else

                    Charcount = currentLine.Length
                    ' 79 is accepted because the last field read ends at the 79th character.
                    If Charcount = 80 Or Charcount = 79 Then 'regular data
                        ' One-based columns: name 2-13, point 20-25, X 47-55, Y 56-64, Z 65-70,
                        ' and time characters 71-79.
                        LineName = currentLine.Substring(1, 12)
                        PointString = currentLine.Substring(19, 6)
                        stringZ = currentLine.Substring(64, 6)

                        CoordString = currentLine.Substring(46, 9)
                        ' The year's digits followed by the nine time characters are given to
                        ' ParseJulianDate with an empty format; on failure the point gets the
                        ' current local time.
                        Timestring = Year190 & currentLine.Substring(70, 3)

                        Timestring = Timestring & currentLine.Substring(73, 6)

                        ' The invariant culture with Float style always uses a period as the
                        ' decimal mark and allows the padding spaces of fixed-width fields.
                        If Double.TryParse(CoordString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Value) Then
                            CurrentPoint.Position.X = Value
                        Else
                            CurrentPoint.Position.X = 0
                        End If

                        CoordString = currentLine.Substring(55, 9)
                        If Double.TryParse(CoordString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Value) Then
                            CurrentPoint.Position.Y = Value
                        Else
                            CurrentPoint.Position.Y = 0
                        End If


                        ' Z is always negated here, e.g. 45.2 is stored as -45.2, since this
                        ' format has no InvertZ setting; an unparsable Z becomes NaN.
                        If Double.TryParse(stringZ, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Value) Then
                            CurrentPoint.Position.Z = -Value
                        Else
                            CurrentPoint.Position.Z = Double.NaN
                        End If

                        ' A non-numeric point field falls back to the count of points CurrentTrack
                        ' holds at this moment.
                        If Integer.TryParse(PointString, intValue) Then
                            CurrentPoint.EventNumber = intValue
                        Else
                            CurrentPoint.EventNumber = CurrentTrack.Points.Count
                        End If
                        If Formattings.ParseJulianDate(Timestring, "", date1) Then
                            CurrentPoint.Time = date1
                        Else
                            CurrentPoint.Time = Date.Now
                        End If

                        LineName = LineName.Replace(".", "-")
                        LineName = Text.RegularExpressions.Regex.Replace(LineName, "[^\w\-]", "")
                        LineName = LineName.Trim
                        ' Tracks are keyed by prefix plus line name, so either a new H0203 prefix
                        ' or a change of line name closes the current track at the next data
                        ' record.
                        If CurrentTrack.Name = "" Then
                            CurrentTrack.Name = FilePrefix & LineName
                            CurrentTrack.Points.Add(CurrentPoint)

                        ElseIf CurrentTrack.Name = FilePrefix & LineName Then
                            CurrentTrack.Points.Add(CurrentPoint)
                        Else

                            ' CurrentTrack's points are copied into a new TrackLine because
                            ' CurrentTrack is cleared and reused for the next name.
                            Dim NewTrackLine As New TrackLine With {.Name = CurrentTrack.Name}

                            For i = 0 To CurrentTrack.Points.Count - 1
                                NewTrackLine.Points.Add(CurrentTrack.Points(i))
                            Next
                            TrackList.Add(NewTrackLine)
                            CurrentTrack.Name = FilePrefix & LineName
                            CurrentTrack.Points.Clear()
                            CurrentTrack.Points.Add(CurrentPoint)
                        End If

                    End If
                End If
            End While
            ' Added unconditionally, so a file with only header records still yields one TrackLine
            ' with no points.
            TrackList.Add(CurrentTrack)
        End Using
        Return TrackList

    End Function

End Class
