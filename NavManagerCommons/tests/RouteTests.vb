Imports System.IO
Imports JakRoute

''' <summary>
''' Each test loads data/route.xml afresh, so edits made by one test never reach another.
''' </summary>
Public Class RouteTests

    ''' <summary>
    ''' Two straight legs of 1800 m in total plus the quarter-turn arc of radius 100 at the corner,
    ''' 100 × π/2 = 50π, about 1878.54 m.
    ''' </summary>
    Private Shared ReadOnly RouteLength As Double = 1800 + 50 * Math.PI

    Private Shared Function LoadRoute() As Task(Of Route)
        Return New AsyncStreamImport().GetRouteDocumentAsync(File.OpenRead(DataPath("route.xml")), "Main")
    End Function

    <Fact>
    Public Async Function RouteImportGivesLinesAndATangentArcWithGridAndEllipsoidKps() As Task
        Dim route = Await LoadRoute()

        Assert.Equal("Main", route.Name)
        ' The radius on the corner waypoint splits that corner into three segments: a line up to
        ' the arc start, the arc itself, and a line onward from the arc end.
        Assert.Equal({True, False, True}, route.ComputedSegments.Select(Function(s) s.IsLine))
        Dim arc = route.ComputedSegments(1)
        Assert.Equal(100.0, arc.Radious)
        Assert.False(arc.IsArcClockwise)
        ' The centre lies 100 north of the arc start on the eastward leg. A counter-clockwise
        ' (left) turn round it therefore ends heading north.
        Assert.Equal(500900.0, arc.CenterPoint.Easting, 6)
        Assert.Equal(5760100.0, arc.CenterPoint.Northing, 6)
        Assert.Equal(501000.0, arc.VertexPoint.Easting, 6)
        Assert.Equal(RouteLength, route.Lenght, 6)
        Dim lastPoint = route.ComputedSegments.Last.EndPoint
        Assert.Equal(RouteLength, lastPoint.ForwardGridKP, 6)
        ' ReverseGridKP is the route length less the forward KP, so it reaches 0 at the last
        ' point.
        Assert.Equal(0.0, lastPoint.ReverseGridKP, 6)
        ' Near the central meridian the ellipsoid is longer than the grid by 1 / 0.9996.
        Assert.Equal(Route.LoadingStatus.Completed, route.IsRouteLoaded)
        Assert.Equal(RouteLength / 0.9996, lastPoint.ForwardEllipsoidKP, 2)
        ' The point is found by stepping along the ellipsoid until KP 1000. Its KP is then
        ' measured again from the start of its segment. Getting 1000 back to 6 decimals shows that
        ' the search and the measure agree.
        Dim atKp = route.GetRoutePointFromProgressiveDistance(1000, Route.DistanceType.ForwardEllipsoidKP)
        Assert.Equal(1000.0, atKp.ForwardEllipsoidKP, 6)
        Assert.Equal(52.0, atKp.Latitude * 180 / Math.PI, 1)

        ' This route has no Projection element, so only grid KPs are filled and the ellipsoid
        ' values stay at their NaN defaults.
        Dim gridOnly As New Route("<Route><Name>R</Name><Waypoint Easting=""0"" Northing=""0"" /><Waypoint Easting=""0"" Northing=""10"" /></Route>")

        Assert.Equal(Route.LoadingStatus.GridOnly, gridOnly.IsRouteLoaded)
        ' Reverse KP 4 on this 10 m northward line is forward KP 10 − 4 = 6. That gives northing 6
        ' and a heading of π/2, which is north counted counter-clockwise from east.
        Dim reversePoint = gridOnly.GetRoutePointFromProgressiveDistance(4, Route.DistanceType.ReverseGridKP)
        Assert.Equal(6.0, reversePoint.Northing, 9)
        Assert.Equal(Math.PI / 2, reversePoint.Heading, 9)
        Assert.True(Double.IsNaN(reversePoint.ForwardEllipsoidKP))
        Assert.True(Double.IsNaN(reversePoint.Latitude))
    End Function

    <Fact>
    Public Async Function KpAndDccComeFromTheNearestPointOfLinesAndArc() As Task
        Dim route = Await LoadRoute()
        Dim track As New TrackLine With {.Name = "T"}
        ' This puts the point 80 from the arc centre at 45° below east: 20 inside the radius of
        ' 100 and 45° into the arc.
        Dim offset = 80 * Math.Sqrt(0.5)
        For Each position In {New Point3D(500400, 5759990, 0), New Point3D(500900 + offset, 5760100 - offset, 0), New Point3D(501005, 5760600, 0)}
            track.Points.Add(New TrackPoint With {.Position = position})
        Next
        Dim settings As New AsyncTrackEdit.EditSettings With {.TrackFiles = New List(Of TrackLine) From {track}, .RefRoute = route, .IsKpComputed = True}

        Await New AsyncTrackEdit().GetTrackKpDccAsync(settings)

        ' The three KPs are 400 along the first leg; 900 + 100 × π/4 = 978.539816 on the arc; and
        ' 900 + 50π + 500 = 1557.079633 on the second leg.
        Assert.Equal({400.0, 978.539816, 1557.079633}, track.Points.Select(Function(p) Math.Round(p.MetricKP, 6)))
        Assert.All(track.Points, Sub(p) Assert.True(Double.IsNaN(p.DCC)))

        settings.IsKpComputed = False
        settings.IsDccComputed = True
        ' -1 is a marker that a second KP pass would overwrite. The last assertion shows that the
        ' DCC-only pass leaves it in place.
        track.Points(0).MetricKP = -1
        ' The expected DCCs are 10 m south of the eastward leg, 100 − 80 = 20 inside the arc, and
        ' 5 m east of the northward leg.
        Await New AsyncTrackEdit().GetTrackKpDccAsync(settings)

        ' Right of the direction of increasing KP is positive; inside the left-hand curve is left.
        Assert.Equal({10.0, -20.0, 5.0}, track.Points.Select(Function(p) Math.Round(p.DCC, 6)))
        Assert.Equal(-1.0, track.Points(0).MetricKP)
    End Function

End Class
