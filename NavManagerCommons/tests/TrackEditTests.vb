Imports System.IO

Public Class TrackEditTests

    ''' <summary>
    ''' X, Y, Z and heading carry the same series shifted by 0, +100, −100 and 0. Each edited value
    ''' can then be read back as the plain series, and Y shows whether an XY edit moves northing
    ''' too.
    ''' </summary>
    Private Shared Function TrackWithValues(values As Double()) As TrackLine
        Dim track As New TrackLine With {.Name = "T"}
        For Each value In values
            track.Points.Add(New TrackPoint With {.Position = New Point3D(value, value + 100, value - 100), .Heading = value})
        Next
        Return track
    End Function

    <Fact>
    Public Async Function ImportedTrackSavedEditedAndLoadedBackRevertsToItsOriginals() As Task
        Dim settings As New ParseSettings With {.HeaderLines = 1, .FieldName = 1, .FieldX = 2, .FieldY = 3, .FieldZ = 4, .FieldTime1 = 6, .TimeFormat = "yyyy-MM-dd HH:mm:ss"}
        ' Only the first imported track is used; its two points are the originals that the later
        ' checks revert to.
        Dim imported = (Await New AsyncStreamImport().GetTrackDocumentAsync(File.OpenRead(DataPath("log.csv")), settings))(0)
        ' A first round trip through the track's XML happens before editing. The reload below
        ' therefore carries both the edited points and the originals.
        Dim saved As New TrackLine(XDocument.Parse(imported.ToXmlDocument().ToString()))
        saved.Points.RemoveAt(1)
        saved.Points(0).Position = New Point3D(1.5, 2, 3)

        ' Loaded back on a machine whose decimal separator is a comma.
        Dim previous = UseCommaCulture()
        ' Both the save and the parse run under the comma culture. The value 1.5 comes back only
        ' if neither step depends on the current culture.
        Dim reloaded As New TrackLine(XDocument.Parse(saved.ToXmlDocument().ToString()))
        ' The culture is restored at once so that only the save and the reload run under the comma
        ' culture.
        Globalization.CultureInfo.CurrentCulture = previous

        Assert.Equal("L-1", reloaded.Name)
        Assert.Equal(1.5, reloaded.Points.Single().Position.X)
        Assert.Equal(3.0, reloaded.Points.Single().Position.Z)
        ' The removed second point is still among the originals, with its time from log.csv.
        Assert.Equal(New Date(2026, 3, 1, 10, 0, 1), reloaded.OriginalPoints(1).Time)
        Assert.Equal(500000.0, reloaded.OriginalPoints(0).Position.X)
        ' Reverting brings back both original points, which undoes the removal and the move.
        Assert.True(reloaded.RevertToOriginal())
        Assert.Equal({500000.0, 500010.0}, reloaded.Points.Select(Function(p) p.Position.X))
    End Function

    <Fact>
    Public Async Function DespikeReplacesASpikeInPositionElevationAndHeadingAndKeepsCleanValues() As Task
        Dim values = Enumerable.Repeat(10.0, 16).ToArray()
        ' A single spike of 50 sits among sixteen values of 10. Index 8 has at least three samples
        ' on each side, so a window of 3 fits around it.
        values(8) = 50
        ' Elevation is read as Z + 100 to undo the −100 shift, so all three cases compare against
        ' the same series.
        Dim cases As New Dictionary(Of AsyncTrackEdit.EditValue, Func(Of TrackPoint, Double)) From {
            {AsyncTrackEdit.EditValue.PositionXY, Function(p) p.Position.X},
            {AsyncTrackEdit.EditValue.Elevation, Function(p) p.Position.Z + 100},
            {AsyncTrackEdit.EditValue.Heading, Function(p) p.Heading}}
        For Each kind In cases.Keys
            Dim track = TrackWithValues(values)
            Dim settings As New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {track},
                .SpikeRange = 3, .SpikeTollerance = 0.5, .ValueToEdit = kind}

            Await New AsyncTrackEdit().DespikeTracksAsync(settings)

            Dim edited = track.Points.Select(cases(kind)).ToArray()
            ' The spike becomes the mean of its neighbours stepped on by their trends.
            Assert.Equal(30.0, edited(8), 9)
            ' Every index other than the spike must come out at 10 unchanged.
            Assert.All(edited.Where(Function(v, i) i <> 8), Sub(v) Assert.Equal(10.0, v, 9))
        Next

        ' A clean rising series with a little noise keeps every value, at both ends too.
        Dim rising = {0, 1, 2, 3, 4.2, 5, 6, 7, 8, 9, 10, 11}
        ' The series rises in unit steps, with one value 0.2 above its step.
        Dim clean = TrackWithValues(rising)
        Await New AsyncTrackEdit().DespikeTracksAsync(New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {clean},
            .SpikeRange = 3, .SpikeTollerance = 0.5, .ValueToEdit = AsyncTrackEdit.EditValue.Heading})
        ' The comparison is exact equality, so any change to any value fails the test.
        Assert.Equal(rising, clean.Points.Select(Function(p) p.Heading))
    End Function

    <Fact>
    Public Async Function SmoothAveragesACentredWindowInPlace() As Task
        Dim track = TrackWithValues({0, 0, 3, 0, 0})
        Dim settings As New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {track},
            .SmoothIterations = 1, .SmoothRange = 1, .ValueToEdit = AsyncTrackEdit.EditValue.PositionXY}

        Await New AsyncTrackEdit().SmoothTracksAsync(settings)

        ' Each point averages itself and one neighbour each side, already smoothed on its left;
        ' the end points keep their values.
        Dim smoothed = track.Points.Select(Function(p) p.Position.X).ToArray()
        ' The smoothing works in place, left to right: (0 + 0 + 3) / 3 = 1, then (1 + 3 + 0) / 3 =
        ' 4/3, then (4/3 + 0 + 0) / 3 = 4/9.
        Assert.Equal(0.0, smoothed(0))
        Assert.Equal(1.0, smoothed(1), 9)
        Assert.Equal(4 / 3, smoothed(2), 9)
        Assert.Equal(4 / 9, smoothed(3), 9)
        Assert.Equal(0.0, smoothed(4))
        ' Y runs 100, 100, 103, 100, 100, and (100 + 100 + 103) / 3 = 101. This shows that
        ' PositionXY smooths northing as well.
        Assert.Equal(101.0, track.Points(1).Position.Y, 9)

        ' A track too short for any window keeps its values.
        Dim pair = TrackWithValues({1, 5})
        ' With range 1 a centred window needs one neighbour on each side, and neither of the two
        ' points has both.
        Await New AsyncTrackEdit().SmoothTracksAsync(New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {pair},
            .SmoothIterations = 1, .SmoothRange = 1, .ValueToEdit = AsyncTrackEdit.EditValue.PositionXY})
        Assert.Equal({1.0, 5.0}, pair.Points.Select(Function(p) p.Position.X))
    End Function

End Class
