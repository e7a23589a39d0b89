Imports System.IO

Public Class TrackEditTests

    Private Shared Function TrackWithValues(values As Double()) As TrackLine
        Dim track As New TrackLine With {.Name = "T"}
        For Each value In values
            track.Points.Add(New TrackPoint With {.Position = New Point3D(value, value + 100, value - 100), .Heading = value})
        Next
        Return track
    End Function

    <Fact>
    Public Sub TrackSavedAndLoadedBackKeepsItsPointsAndRevertsToTheOriginals()
        Dim track As New TrackLine(XDocument.Load(DataPath("track.xml")))
        track.Points.RemoveAt(1)
        track.Points(0).Position = New Point3D(1, 2, 3)

        Dim reloaded As New TrackLine(XDocument.Parse(track.ToXmlDocument().ToString()))

        Assert.Equal("L-1", reloaded.Name)
        Assert.Single(reloaded.Points)
        Assert.Equal(3.0, reloaded.Points(0).Position.Z)
        Assert.Equal(New Date(2026, 3, 1, 10, 0, 1, 500), reloaded.OriginalPoints(1).Time)
        Assert.Equal(3.25, reloaded.Points(0).FishHeight)
        Assert.True(Double.IsNaN(reloaded.OriginalPoints(1).Position.Z))
        Assert.True(reloaded.RevertToOriginal())
        Assert.Equal(2, reloaded.Points.Count)
        ' Without an OriginalPoints element both lists hold the same points, so the edited
        ' position is what the original list holds too.
        Assert.Equal(1.0, reloaded.Points(0).Position.X)
    End Sub

    <Fact>
    Public Async Function DespikeReplacesASpikeInPositionElevationAndHeadingAndKeepsCleanValues() As Task
        Dim values = Enumerable.Repeat(10.0, 16).ToArray()
        values(8) = 50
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
            Assert.All(edited.Where(Function(v, i) i <> 8), Sub(v) Assert.Equal(10.0, v, 9))
        Next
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
        Assert.Equal(0.0, smoothed(0))
        Assert.Equal(1.0, smoothed(1), 9)
        Assert.Equal(4 / 3, smoothed(2), 9)
        Assert.Equal(4 / 9, smoothed(3), 9)
        Assert.Equal(0.0, smoothed(4))
        Assert.Equal(101.0, track.Points(1).Position.Y, 9)
    End Function

End Class
