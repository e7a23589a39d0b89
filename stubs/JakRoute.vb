' A small working replacement for the outside library JakRoute: only the members that
' NavManagerCommons calls. A route file is XML of this replacement's own plain design:
'   <Route>
'     <Name>Main line</Name>
'     <Projection ... />            optional, as JakDatum.Projections.ToXml writes it
'     <Waypoint Name="WP1" Easting="500000" Northing="5760000" Radius="0" />  one per waypoint
'   </Route>
' A waypoint with a radius gets a circular arc tangent to both legs. Angles are radians, counter-
' clockwise from grid east; latitude and longitude are radians on the route's own datum.
Imports System.IO
Imports System.Xml.Linq
Imports JakDatum
Imports JakMathLib

Namespace JakRoute

    Public Class RoutePoint
        Public Property Name As String = ""
        Public Property Easting As Double
        Public Property Northing As Double
        Public Property Latitude As Double = Double.NaN
        Public Property Longitude As Double = Double.NaN
        Public Property ForwardGridKP As Double
        Public Property ReverseGridKP As Double
        Public Property ForwardEllipsoidKP As Double = Double.NaN
        Public Property ReverseEllipsoidKP As Double = Double.NaN
        ''' <summary>
        ''' The angle of the route's direction at this point.
        ''' </summary>
        Public Property Heading As Double

        Public Function LLToPoint3D() As Point3D
            Return New Point3D(Longitude, Latitude, 0)
        End Function

        Public Function ENToPoint3D() As Point3D
            Return New Point3D(Easting, Northing, 0)
        End Function
    End Class

    Public Class RouteSegment
        Public Property StartPoint As RoutePoint
        Public Property EndPoint As RoutePoint
        Public Property CenterPoint As RoutePoint
        Public Property VertexPoint As RoutePoint
        Public Property IsLine As Boolean
        Public Property Radious As Double
        Public Property IsArcClockwise As Boolean

        Friend StartGridKP As Double
        Friend StartEllipsoidKP As Double
        Friend Length As Double
        ' A line's direction, or an arc's angle from its centre to its start point.
        Friend StartAngle As Double

        Private ReadOnly Property Turn As Integer
            Get
                Return If(IsArcClockwise, -1, 1)
            End Get
        End Property

        ''' <summary>
        ''' The point Distance along the segment from its start, with the heading there.
        ''' </summary>
        Friend Function PointAt(distance As Double) As Point3D
            If IsLine Then
                Return New Point3D(StartPoint.Easting + distance * Math.Cos(StartAngle), StartPoint.Northing + distance * Math.Sin(StartAngle), StartAngle)
            End If
            Dim angle = StartAngle + Turn * distance / Radious
            Return New Point3D(CenterPoint.Easting + Radious * Math.Cos(angle), CenterPoint.Northing + Radious * Math.Sin(angle),
                               Angles.AngleFit2Pi(angle + Turn * Math.PI / 2))
        End Function

        ''' <summary>
        ''' The distance from the segment's start to its point nearest to (X, Y).
        ''' </summary>
        Friend Function NearestDistance(x As Double, y As Double) As Double
            If IsLine Then
                Dim along = (x - StartPoint.Easting) * Math.Cos(StartAngle) + (y - StartPoint.Northing) * Math.Sin(StartAngle)
                Return Math.Min(Math.Max(along, 0), Length)
            End If
            Dim swept = Angles.AngleFit2Pi(Turn * (Math.Atan2(y - CenterPoint.Northing, x - CenterPoint.Easting) - StartAngle))
            If swept * Radious <= Length Then Return swept * Radious
            Dim toStart = Math.Sqrt((x - StartPoint.Easting) ^ 2 + (y - StartPoint.Northing) ^ 2)
            Dim toEnd = Math.Sqrt((x - EndPoint.Easting) ^ 2 + (y - EndPoint.Northing) ^ 2)
            Return If(toStart <= toEnd, 0, Length)
        End Function
    End Class

    Public Class Route
        Public Enum DistanceType
            ForwardGridKP
            ReverseGridKP
            ForwardEllipsoidKP
            ReverseEllipsoidKP
        End Enum

        Public Enum LoadingStatus
            GridOnly
            Completed
        End Enum

        ' The longest step summed when measuring along the ellipsoid, in metres, on a segment of
        ' up to EllipsoidStepCount such steps; a longer segment is measured in that many steps.
        Private Const EllipsoidStep As Double = 10
        Private Const EllipsoidStepCount As Integer = 100

        Public Property Name As String
        Public ReadOnly Property ComputedSegments As New List(Of RouteSegment)
        Public ReadOnly Property Lenght As Double
        Public ReadOnly Property IsRouteLoaded As LoadingStatus = LoadingStatus.GridOnly
        Private ReadOnly Projection As Projections
        Private ReadOnly EllipsoidLength As Double = Double.NaN

        Public ReadOnly Property SegmentCount As Integer
            Get
                Return ComputedSegments.Count
            End Get
        End Property

        Public Sub New(stream As Stream)
            Me.New(XDocument.Load(stream))
        End Sub

        Public Sub New(text As String)
            Me.New(XDocument.Parse(text))
        End Sub

        Public Sub New(document As XDocument)
            Name = document.Root.Element("Name")?.Value
            If document.Root.Element("Projection") IsNot Nothing Then Projection = Projections.FromXml(document.Root.Element("Projection"))
            Dim waypoints = document.Root.Elements("Waypoint").Select(Function(w) (Point:=New RoutePoint With {
                .Name = w.Attribute("Name")?.Value, .Easting = CDbl(w.Attribute("Easting")), .Northing = CDbl(w.Attribute("Northing"))},
                Radius:=If(w.Attribute("Radius") Is Nothing, 0, CDbl(w.Attribute("Radius"))))).ToList()
            If waypoints.Count < 2 Then Throw New InvalidDataException("A route needs at least two waypoints.")
            BuildSegments(waypoints)
            For Each segment In ComputedSegments
                segment.StartGridKP = Lenght
                _Lenght += segment.Length
            Next
            If Projection IsNot Nothing Then
                EllipsoidLength = 0
                For Each segment In ComputedSegments
                    segment.StartEllipsoidKP = EllipsoidLength
                    EllipsoidLength += EllipsoidDistance(segment, segment.Length)
                Next
                IsRouteLoaded = LoadingStatus.Completed
            End If
            For Each segment In ComputedSegments
                segment.StartPoint = MakePoint(segment, 0, segment.StartPoint.Name)
                segment.EndPoint = MakePoint(segment, segment.Length, segment.EndPoint.Name)
                If Not segment.IsLine Then
                    segment.CenterPoint = MakePoint(segment, segment.Length / 2, segment.CenterPoint.Name, segment.CenterPoint)
                    segment.VertexPoint = MakePoint(segment, segment.Length / 2, segment.VertexPoint.Name, segment.VertexPoint)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Lines from waypoint to waypoint, with an arc of the waypoint's radius tangent to both
        ''' legs at each inner waypoint that has one.
        ''' </summary>
        Private Sub BuildSegments(waypoints As List(Of (Point As RoutePoint, Radius As Double)))
            Dim current = waypoints(0).Point
            For i = 1 To waypoints.Count - 1
                Dim corner = waypoints(i).Point
                If i < waypoints.Count - 1 AndAlso waypoints(i).Radius > 0 Then
                    Dim inAngle = Geometry.CalcHeading(current.ENToPoint3D, corner.ENToPoint3D)
                    Dim outAngle = Geometry.CalcHeading(corner.ENToPoint3D, waypoints(i + 1).Point.ENToPoint3D)
                    Dim deflection = Angles.AngleFit2Pi(outAngle - inAngle + Math.PI) - Math.PI
                    If Math.Abs(deflection) > 0.000000001 Then
                        Dim radius = waypoints(i).Radius
                        Dim tangent = radius * Math.Tan(Math.Abs(deflection) / 2)
                        Dim arcStart = Geometry.RangeBearing(corner.ENToPoint3D, tangent, inAngle + Math.PI)
                        Dim arcEnd = Geometry.RangeBearing(corner.ENToPoint3D, tangent, outAngle)
                        Dim isClockwise = deflection < 0
                        Dim center = Geometry.RangeBearing(arcStart, radius, inAngle + If(isClockwise, -1, 1) * Math.PI / 2)
                        AddLine(current, New RoutePoint With {.Name = corner.Name & " TS", .Easting = arcStart.X, .Northing = arcStart.Y})
                        ComputedSegments.Add(New RouteSegment With {
                            .IsLine = False, .Radious = radius, .IsArcClockwise = isClockwise, .Length = radius * Math.Abs(deflection),
                            .StartAngle = Geometry.CalcHeading(center, arcStart),
                            .StartPoint = ComputedSegments.Last.EndPoint,
                            .EndPoint = New RoutePoint With {.Name = corner.Name & " ST", .Easting = arcEnd.X, .Northing = arcEnd.Y},
                            .CenterPoint = New RoutePoint With {.Name = corner.Name & " CC", .Easting = center.X, .Northing = center.Y},
                            .VertexPoint = New RoutePoint With {.Name = corner.Name, .Easting = corner.Easting, .Northing = corner.Northing}})
                        current = ComputedSegments.Last.EndPoint
                        Continue For
                    End If
                End If
                AddLine(current, corner)
                current = corner
            Next
        End Sub

        Private Sub AddLine(fromPoint As RoutePoint, toPoint As RoutePoint)
            ComputedSegments.Add(New RouteSegment With {
                .IsLine = True, .StartPoint = fromPoint, .EndPoint = toPoint,
                .Length = Math.Sqrt((toPoint.Easting - fromPoint.Easting) ^ 2 + (toPoint.Northing - fromPoint.Northing) ^ 2),
                .StartAngle = Geometry.CalcHeading(fromPoint.Easting, fromPoint.Northing, toPoint.Easting, toPoint.Northing)})
        End Sub

        ''' <summary>
        ''' The route point Distance along the segment, with its KPs, heading and, when the route
        ''' has a projection, geographic position. A given Position (a centre or vertex point)
        ''' replaces the point's easting and northing and keeps the KPs.
        ''' </summary>
        Private Function MakePoint(segment As RouteSegment, distance As Double, name As String, Optional position As RoutePoint = Nothing) As RoutePoint
            Dim onRoute = segment.PointAt(distance)
            Dim result As New RoutePoint With {
                .Name = name, .Easting = onRoute.X, .Northing = onRoute.Y, .Heading = onRoute.Z,
                .ForwardGridKP = segment.StartGridKP + distance, .ReverseGridKP = Lenght - segment.StartGridKP - distance}
            If position IsNot Nothing Then
                result.Easting = position.Easting
                result.Northing = position.Northing
            End If
            If Projection IsNot Nothing Then
                Dim geographic = Projection.ToGeographic(result.ENToPoint3D)
                result.Longitude = geographic.X
                result.Latitude = geographic.Y
                result.ForwardEllipsoidKP = segment.StartEllipsoidKP + EllipsoidDistance(segment, distance)
                result.ReverseEllipsoidKP = EllipsoidLength - result.ForwardEllipsoidKP
            End If
            Return result
        End Function

        ''' <summary>
        ''' The ellipsoid distance from the segment's start to the point Distance along it, summed
        ''' over steps of at most EllipsoidStep metres, or of the segment's length over
        ''' EllipsoidStepCount on a longer segment, so that a lookup sums at most that many steps.
        ''' </summary>
        Private Function EllipsoidDistance(segment As RouteSegment, distance As Double, Optional stopAt As Double = Double.PositiveInfinity) As Double
            Dim steps = Math.Max(1, CInt(Math.Ceiling(distance / Math.Max(EllipsoidStep, segment.Length / EllipsoidStepCount))))
            Dim total As Double = 0
            Dim previousGrid = segment.PointAt(0)
            Dim previous = Projection.ToGeographic(previousGrid)
            For i = 1 To steps
                Dim currentGrid = segment.PointAt(distance * i / steps)
                Dim current = Projection.ToGeographic(currentGrid)
                ' On an arc a step is longer than its chord, by the same ratio on the grid and on
                ' the ellipsoid.
                Dim chord = Math.Sqrt((currentGrid.X - previousGrid.X) ^ 2 + (currentGrid.Y - previousGrid.Y) ^ 2)
                Dim stepLength = EllipsoidStepLength(previous, current) * If(chord > 0, distance / steps / chord, 1)
                If total + stepLength >= stopAt Then Return distance * (i - 1 + (stopAt - total) / stepLength) / steps
                total += stepLength
                previous = current
                previousGrid = currentGrid
            Next
            Return If(Double.IsPositiveInfinity(stopAt), total, distance)
        End Function

        ''' <summary>
        ''' The length of a short step between two geographic points, from the ellipsoid's radii of
        ''' curvature at their mean latitude.
        ''' </summary>
        Private Function EllipsoidStepLength(p1 As Point3D, p2 As Point3D) As Double
            Dim ellipsoid = Projection.BaseEllipsoid
            Dim latitude = (p1.Y + p2.Y) / 2
            Dim w = Math.Sqrt(1 - ellipsoid.E2 * Math.Sin(latitude) ^ 2)
            Dim meridian = ellipsoid.SemiMayorAxis * (1 - ellipsoid.E2) / w ^ 3
            Dim normal = ellipsoid.SemiMayorAxis / w
            Return Math.Sqrt((meridian * (p2.Y - p1.Y)) ^ 2 + (normal * Math.Cos(latitude) * (p2.X - p1.X)) ^ 2)
        End Function

        ''' <summary>
        ''' The route point where the KP of the given type equals Distance, clamped to the route's
        ''' ends.
        ''' </summary>
        Public Function GetRoutePointFromProgressiveDistance(distance As Double, type As DistanceType) As RoutePoint
            Dim segment As RouteSegment
            Dim along As Double
            If (type = DistanceType.ForwardEllipsoidKP OrElse type = DistanceType.ReverseEllipsoidKP) AndAlso Projection IsNot Nothing Then
                Dim target = If(type = DistanceType.ForwardEllipsoidKP, distance, EllipsoidLength - distance)
                target = Math.Min(Math.Max(target, 0), EllipsoidLength)
                segment = ComputedSegments.Last(Function(s) s.StartEllipsoidKP <= target OrElse s Is ComputedSegments(0))
                along = EllipsoidDistance(segment, segment.Length, target - segment.StartEllipsoidKP)
            Else
                Dim target = If(type = DistanceType.ReverseGridKP OrElse type = DistanceType.ReverseEllipsoidKP, Lenght - distance, distance)
                target = Math.Min(Math.Max(target, 0), Lenght)
                segment = ComputedSegments.Last(Function(s) s.StartGridKP <= target OrElse s Is ComputedSegments(0))
                along = Math.Min(target - segment.StartGridKP, segment.Length)
            End If
            Return MakePoint(segment, along, "")
        End Function

        ''' <summary>
        ''' The nearest point of the route to (X, Y), its forward grid KP, and the signed distance
        ''' to it, positive right of the direction of increasing KP.
        ''' </summary>
        Public Sub ProjectPointOnRoute(x As Double, y As Double, ByRef px As Double, ByRef py As Double, ByRef kp As Double, ByRef dcc As Double)
            Dim bestDistance = Double.PositiveInfinity
            For Each segment In ComputedSegments
                Dim along = segment.NearestDistance(x, y)
                Dim nearest = segment.PointAt(along)
                Dim distance = Math.Sqrt((x - nearest.X) ^ 2 + (y - nearest.Y) ^ 2)
                If distance < bestDistance Then
                    bestDistance = distance
                    px = nearest.X
                    py = nearest.Y
                    kp = segment.StartGridKP + along
                    Dim rightSide = (x - nearest.X) * Math.Sin(nearest.Z) - (y - nearest.Y) * Math.Cos(nearest.Z)
                    dcc = If(rightSide < 0, -distance, distance)
                End If
            Next
        End Sub
    End Class

End Namespace
