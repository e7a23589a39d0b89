Imports System.IO

Public Class ImportTests

    <Fact>
    Public Async Function DelimitedLogGivesOneTrackPerNameWithItsColumns() As Task
        ' Column numbers count from 1, as the single-row test below shows with X in column 1 and
        ' the event in column 2.
        Dim settings As New ParseSettings With {.HeaderLines = 1, .FieldName = 1, .FieldX = 2, .FieldY = 3, .FieldZ = 4, .InvertZ = True,
            .FieldEvent = 5, .EventFormat = ParseSettings.EventFormatings.GeotraceLog,
            .FieldTime1 = 6, .TimeFormat = "yyyy-MM-dd HH:mm:ss", .FieldKP = 7, .IsKpMetric = False}

        Dim tracks = Await New AsyncStreamImport().GetTrackDocumentAsync(File.OpenRead(DataPath("log.csv")), settings)

        ' One track is expected for each distinct value in the name column.
        Assert.Equal({"L-1", "L-2"}, tracks.Select(Function(t) t.Name))
        Dim first = tracks(0).Points(0)
        Assert.Equal(500000.0, first.Position.X)
        Assert.Equal(-25.3, first.Position.Z)
        Assert.Equal(12, first.EventNumber)
        Assert.Equal(New Date(2026, 3, 1, 10, 0, 0), first.Time)
        Assert.Equal(1500.0, first.MetricKP, 6)
        ' A row short of columns is skipped. Unparsable numbers: Y falls back to 0, KP to NaN.
        Assert.Equal(500010.0, tracks(0).Points(1).Position.X)
        Dim broken = tracks(1).Points(0)
        Assert.Equal(0.0, broken.Position.Y)
        Assert.True(Double.IsNaN(broken.MetricKP))
        ' The second track keeps its row with unreadable numbers, so bad values do not drop a
        ' point the way a short row does.
        Assert.Equal(2, tracks(1).Points.Count)
    End Function

    <Fact>
    Public Async Function P190FileGivesTracksNamedByPrefixAndLineFromItsDataRecords() As Task
        ' Read on a machine whose decimal separator is a comma.
        Dim previous = UseCommaCulture()
        ' P1/90 data records carry the day of year and the time but no year, so the year is passed
        ' in. The culture is changed only around the read.
        Dim tracks = Await New AsyncStreamImport().GetTrackDocumentAsync(File.OpenRead(DataPath("survey.p190")), 2026)
        Globalization.CultureInfo.CurrentCulture = previous

        Assert.Equal({"Site-AL1", "Site-AL2"}, tracks.Select(Function(t) t.Name))
        Assert.Equal({101, 102}, tracks(0).Points.Select(Function(p) p.EventNumber))
        Dim second = tracks(0).Points(1)
        Assert.Equal(500010.0, second.Position.X)
        Assert.Equal(5761038.2, second.Position.Y)
        Assert.Equal(-26.0, second.Position.Z)
        Assert.Equal(New Date(2026, 3, 1, 10, 0, 1), second.Time)
        Dim other = tracks(1).Points.Single()
        Assert.Equal(201, other.EventNumber)
        ' The only point of the second line is expected with NaN rather than 0 for its depth.
        Assert.True(Double.IsNaN(other.Position.Z))
    End Function

    <Theory>
    <InlineData("unix", "1772359200.5", "2026-03-01T10:00:00.5")>
    <InlineData("yyyyjjjHHmmss", "2026060103000", "2026-03-01T10:30:00")>
    Public Async Function TimeColumnReadsUnixAndDayOfYearFormats(format As String, text As String, expected As String) As Task
        ' No name column is set, so the track name is expected to come from FileName, with its dot
        ' read as a dash. With no HeaderLines set, the single row is read as data.
        Dim settings As New ParseSettings With {.FieldX = 1, .FieldEvent = 2, .FieldTime1 = 3, .TimeFormat = format, .FileName = "log.1"}

        Dim tracks = Await New AsyncStreamImport().GetTrackDocumentAsync(TextStream("1,7," & text), settings)

        Dim point = tracks.Single().Points.Single()
        Assert.Equal("log-1", tracks(0).Name)
        Assert.Equal(7, point.EventNumber)
        ' Unix times keep their fraction of a second. The other format is a four-digit year, a
        ' three-digit day of year, then hours, minutes and seconds.
        Assert.Equal(Date.Parse(expected, Globalization.CultureInfo.InvariantCulture), point.Time)
    End Function

    <Fact>
    Public Async Function TerrainGridGivesElevationsToTrackPoints() As Task
        Dim grid = Await New AsyncStreamImport().GetTerrainDocumentAsync(File.OpenRead(DataPath("terrain.asc")), "Seabed")
        Dim track As New TrackLine With {.Name = "T"}
        track.Points.Add(New TrackPoint With {.Position = New Point3D(10, 10, -1)})
        track.Points.Add(New TrackPoint With {.Position = New Point3D(7.5, 5, -1)})
        track.Points.Add(New TrackPoint With {.Position = New Point3D(25, 5, -6)})
        track.Points.Add(New TrackPoint With {.Position = New Point3D(100, 100, -7)})
        ' ComputeElevation reads only TrackFiles, RefTerrain and IsElevationOverrideAll, which
        ' stays False for the first run.
        Dim settings As New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {track}, .RefTerrain = grid}

        ' The edit writes Z on these same TrackPoint objects, so the asserts read track directly
        ' instead of the returned list.
        Await New AsyncTrackEdit().GetTrackElevetionAsync(settings)

        Assert.Equal("Seabed", grid.Name)
        Assert.Equal(3.0, track.Points(0).Position.Z, 9)
        Assert.Equal(4.25, track.Points(1).Position.Z, 9)
        ' Beside a no-data cell and outside the grid the old Z stays ...
        Assert.Equal(-6.0, track.Points(2).Position.Z)
        Assert.Equal(-7.0, track.Points(3).Position.Z)

        settings.IsElevationOverrideAll = True
        ' The second run finds grid values for the first two points again, so only the points
        ' whose lookup gives NaN change.
        Await New AsyncTrackEdit().GetTrackElevetionAsync(settings)

        ' ... unless every point is overridden.
        Assert.True(Double.IsNaN(track.Points(2).Position.Z))
        Assert.True(Double.IsNaN(track.Points(3).Position.Z))
    End Function

End Class
