Imports System.Globalization
Imports System.Threading.Tasks
Imports JakDatum
Imports JakMathLib
Imports JakRoute
Imports JakStringFormats
Imports JakTerrain
Imports System.Xml.Linq

''' <summary>
''' Turns route and track documents into one KML document of styled placemarks, folders and lines.
''' GetKmlDocumentAsync passes the ExportArguments to ToKmlDocument on a task. That method reads
''' every color from ExportStyle, writes nine shared Style elements, then walks RouteFiles and
''' TrackFiles in list order. Each input is parsed into a Route or TrackLine, and the method appends
''' folders whose placemarks refer back to the styles by id. Every written position passes through
''' CRS.BaseEllipsoid.ToWgs84 and becomes a longitude,latitude,0 tuple, and the class holds no
''' fields, so each call builds a fresh document from its own arguments.
''' </summary>
Public Class FilesToKml

    ''' <summary>
    ''' These are the inputs for one export. RouteFiles and TrackFiles must not be Nothing, because
    ''' For Each over Nothing throws. Empty lists give a document holding only the shared styles.
    ''' </summary>
    Public Class ExportArguments
        ''' <summary>
        ''' The TrackLine constructor parses each document here, and each one yields one "Track: "
        ''' folder. Track folders come after all route folders, in list order.
        ''' </summary>
        Public TrackFiles As List(Of XDocument)
        ''' <summary>
        ''' The Route constructor parses each document, and each one yields up to five folders, in
        ''' list order. A route with every route feature switched off still gets parsed but adds
        ''' nothing to the output.
        ''' </summary>
        Public RouteFiles As List(Of XDocument)
        ''' <summary>
        ''' This carries the colors, the enable switches, the flag intervals and the track label and
        ''' symbol steps. It is dereferenced before any element is built.
        ''' </summary>
        Public ExportStyle As PlotStyle
        Public UseElevation As Boolean
        ''' <summary>
        ''' CRS supplies BaseEllipsoid.ToWgs84 for every written position and ToGeographic for track
        ''' positions. Route points are brought in with LLToPoint3D instead of ToGeographic.
        ''' </summary>
        Public CRS As Projections
    End Class

    ''' <summary>
    ''' Because all the work runs inside the task, a Nothing ExportSettings or ExportStyle does not
    ''' throw here. It shows up as a fault on the returned task, the same way a parse error does.
    ''' </summary>
    Public Function GetKmlDocumentAsync(ExportSettings As ExportArguments) As Task(Of XDocument)

        ' The document is built on a thread-pool task, and an exception from parsing a route or
        ' track faults the returned task. The argument lists are read while the task runs, so
        ' callers must not change them before it completes.
        Return Task(Of XDocument).Factory.StartNew(Function() ToKmlDocument(ExportSettings))

    End Function


    ''' <summary>
    ''' The output is a kml root with one Document: the shared styles come first, then up to five
    ''' folders per route (points and line, plus four KP flag sets), then one folder per track.
    ''' </summary>
    Private Function ToKmlDocument(ExportSettings As ExportArguments) As XDocument

        ' Every color is read up front whether or not its feature is enabled, so ExportStyle and
        ' each of its nested styles must be set.
        Dim kmlPointColor As String = ExportSettings.ExportStyle.RoutePointsStyle.PointColor.ToKmlHexString
        ' Each ToKmlHexString result is written unchanged into color elements below, so the color
        ' text format is decided by that method and this file only places the text.
        Dim kmlLineColor As String = ExportSettings.ExportStyle.RoutePointsStyle.RouteColor.ToKmlHexString
        Dim kmlForwardGridColor As String = ExportSettings.ExportStyle.ForwardGridFlagStyle.FlagColor.ToKmlHexString
        Dim kmlReverseGridColor As String = ExportSettings.ExportStyle.ReverseGridFlagStyle.FlagColor.ToKmlHexString
        Dim kmlForwardEllipsoidColor As String = ExportSettings.ExportStyle.ForwardEllipsoidFlagStyle.FlagColor.ToKmlHexString
        Dim kmlReverseEllipsoidColor As String = ExportSettings.ExportStyle.ReverseEllipsoidFlagStyle.FlagColor.ToKmlHexString
        Dim kmlTrackLineColor As String = ExportSettings.ExportStyle.TrackStyle.TrackColor.ToKmlHexString
        Dim kmlTrackLabelColor As String = ExportSettings.ExportStyle.TrackStyle.LabelColor.ToKmlHexString
        Dim kmlTrackSimbolColor As String = ExportSettings.ExportStyle.TrackStyle.SimbolColor.ToKmlHexString

        ' The tree is built from detached elements. Styles and folders go into Document, and
        ' Document is joined to kmlRoot, and kmlRoot to KmlDoc, only at the end, so Document's
        ' child order is exactly the order of the Add calls.
        Dim KmlDoc As New XDocument
        Dim kmlRoot = New XElement("kml")
        Dim Document = New XElement("Document")
        ' The document name is the fixed text RoutePlanner for every export, whatever the inputs
        ' are called.
        Document.Add(New XElement("name", "RoutePlanner"))
        ' The Points style has only an IconStyle, at full scale with a square icon, so it sets no
        ' line or label color. Every route point placemark refers to it as #Points.
        Dim PointsStyle = New XElement("Style")
        PointsStyle.SetAttributeValue("id", "Points")
        Dim IconStyle = New XElement("IconStyle")
        IconStyle.Add(New XElement("scale", "1.0"))
        IconStyle.Add(New XElement("color", kmlPointColor))
        IconStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_square.png")))
        PointsStyle.Add(IconStyle)
        ' The Route style has only a LineStyle of width 2, and only the sampled route line
        ' placemark uses it, through #Route.
        Dim RouteStyle = New XElement("Style")
        RouteStyle.SetAttributeValue("id", "Route")
        Dim LineStyle = New XElement("LineStyle")
        LineStyle.Add(New XElement("color", kmlLineColor))
        LineStyle.Add(New XElement("width", "2"))
        RouteStyle.Add(LineStyle)
        ' The four KP styles GFKP, GRKP, EFKP and ERKP share one shape: a 0.8-scale circle icon, a
        ' label color and a line of width 2, all in one flag color. Only the id and the color
        ' differ, so a change to one shape should be copied to the other three.
        Dim ForwardGridStyle = New XElement("Style")
        ForwardGridStyle.SetAttributeValue("id", "GFKP")
        Dim ForwardGridLineStyle = New XElement("LineStyle")
        ForwardGridLineStyle.Add(New XElement("color", kmlForwardGridColor))
        ForwardGridLineStyle.Add(New XElement("width", "2"))
        Dim ForwardGridLabelStyle = New XElement("IconStyle")
        ForwardGridLabelStyle.Add(New XElement("scale", "0.8"))
        ForwardGridLabelStyle.Add(New XElement("color", kmlForwardGridColor))
        ForwardGridLabelStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim ForwardGridTextStyle = New XElement("LabelStyle")
        ForwardGridTextStyle.Add(New XElement("color", kmlForwardGridColor))
        ' Children are added in IconStyle, LabelStyle, LineStyle order, which is the sequence the
        ' KML schema gives for Style.
        ForwardGridStyle.Add(ForwardGridLabelStyle)
        ForwardGridStyle.Add(ForwardGridTextStyle)
        ForwardGridStyle.Add(ForwardGridLineStyle)
        ' GRKP takes the reverse grid color, and every flag in the Reverse Grid KPs folder refers
        ' to it.
        Dim ReverseGridStyle = New XElement("Style")
        ReverseGridStyle.SetAttributeValue("id", "GRKP")
        Dim ReverseGridLineStyle = New XElement("LineStyle")
        ReverseGridLineStyle.Add(New XElement("color", kmlReverseGridColor))
        ReverseGridLineStyle.Add(New XElement("width", "2"))
        Dim ReverseGridLabelStyle = New XElement("IconStyle")
        ReverseGridLabelStyle.Add(New XElement("scale", "0.8"))
        ReverseGridLabelStyle.Add(New XElement("color", kmlReverseGridColor))
        ReverseGridLabelStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim ReverseGridTextStyle = New XElement("LabelStyle")
        ReverseGridTextStyle.Add(New XElement("color", kmlReverseGridColor))
        ReverseGridStyle.Add(ReverseGridLabelStyle)
        ReverseGridStyle.Add(ReverseGridTextStyle)
        ReverseGridStyle.Add(ReverseGridLineStyle)
        ' EFKP serves the forward ellipsoid flags, which are written only for routes whose loading
        ' status is Completed.
        Dim ForwardEllipsoidStyle = New XElement("Style")
        ForwardEllipsoidStyle.SetAttributeValue("id", "EFKP")
        Dim ForwardEllipsoidLineStyle = New XElement("LineStyle")
        ForwardEllipsoidLineStyle.Add(New XElement("color", kmlForwardEllipsoidColor))
        ForwardEllipsoidLineStyle.Add(New XElement("width", "2"))
        Dim ForwardEllipsoidLabelStyle = New XElement("IconStyle")
        ForwardEllipsoidLabelStyle.Add(New XElement("scale", "0.8"))
        ForwardEllipsoidLabelStyle.Add(New XElement("color", kmlForwardEllipsoidColor))
        ForwardEllipsoidLabelStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim ForwardEllipsoidTextStyle = New XElement("LabelStyle")
        ForwardEllipsoidTextStyle.Add(New XElement("color", kmlForwardEllipsoidColor))
        ForwardEllipsoidStyle.Add(ForwardEllipsoidLabelStyle)
        ForwardEllipsoidStyle.Add(ForwardEllipsoidTextStyle)
        ForwardEllipsoidStyle.Add(ForwardEllipsoidLineStyle)
        ' ERKP serves the reverse ellipsoid flags, under the same Completed loading condition as
        ' EFKP.
        Dim ReverseEllipsoidStyle = New XElement("Style")
        ReverseEllipsoidStyle.SetAttributeValue("id", "ERKP")
        Dim ReverseEllipsoidLineStyle = New XElement("LineStyle")
        ReverseEllipsoidLineStyle.Add(New XElement("color", kmlReverseEllipsoidColor))
        ReverseEllipsoidLineStyle.Add(New XElement("width", "2"))
        Dim ReverseEllipsoidLabelStyle = New XElement("IconStyle")
        ReverseEllipsoidLabelStyle.Add(New XElement("scale", "0.8"))
        ReverseEllipsoidLabelStyle.Add(New XElement("color", kmlReverseEllipsoidColor))
        ReverseEllipsoidLabelStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim ReverseEllipsoidTextStyle = New XElement("LabelStyle")
        ReverseEllipsoidTextStyle.Add(New XElement("color", kmlReverseEllipsoidColor))
        ReverseEllipsoidStyle.Add(ReverseEllipsoidLabelStyle)
        ReverseEllipsoidStyle.Add(ReverseEllipsoidTextStyle)
        ReverseEllipsoidStyle.Add(ReverseEllipsoidLineStyle)
        ' TrackLine differs from the other styles: its line has width 1 instead of 2 and it has no
        ' LabelStyle, so no label color is set. Both the line mode and the point mode of the track
        ' line refer to it.
        Dim TrackLineStyle = New XElement("Style")
        TrackLineStyle.SetAttributeValue("id", "TrackLine")
        Dim TrackLineLineStyle = New XElement("LineStyle")
        TrackLineLineStyle.Add(New XElement("color", kmlTrackLineColor))
        TrackLineLineStyle.Add(New XElement("width", "1"))
        Dim TrackLineIconStyle = New XElement("IconStyle")
        TrackLineIconStyle.Add(New XElement("scale", "0.8"))
        TrackLineIconStyle.Add(New XElement("color", kmlTrackLineColor))
        TrackLineIconStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        TrackLineStyle.Add(TrackLineIconStyle)
        TrackLineStyle.Add(TrackLineLineStyle)
        ' TrackLabel repeats the KP style shape in the track label color. Every placemark in a
        ' Track Labels folder uses it.
        Dim TrackLabelStyle = New XElement("Style")
        TrackLabelStyle.SetAttributeValue("id", "TrackLabel")
        Dim TrackLabelLineStyle = New XElement("LineStyle")
        TrackLabelLineStyle.Add(New XElement("color", kmlTrackLabelColor))
        TrackLabelLineStyle.Add(New XElement("width", "2"))
        Dim TrackLabelIconStyle = New XElement("IconStyle")
        TrackLabelIconStyle.Add(New XElement("scale", "0.8"))
        TrackLabelIconStyle.Add(New XElement("color", kmlTrackLabelColor))
        TrackLabelIconStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim TrackLabelTextStyle = New XElement("LabelStyle")
        TrackLabelTextStyle.Add(New XElement("color", kmlTrackLabelColor))
        TrackLabelStyle.Add(TrackLabelIconStyle)
        TrackLabelStyle.Add(TrackLabelTextStyle)
        TrackLabelStyle.Add(TrackLabelLineStyle)
        ' TrackSimbol repeats the same shape in the track symbol color, for the Track Simbols
        ' folders.
        Dim TrackSimbolStyle = New XElement("Style")
        TrackSimbolStyle.SetAttributeValue("id", "TrackSimbol")
        Dim TrackSimbolLineStyle = New XElement("LineStyle")
        TrackSimbolLineStyle.Add(New XElement("color", kmlTrackSimbolColor))
        TrackSimbolLineStyle.Add(New XElement("width", "2"))
        Dim TrackSimbolIconStyle = New XElement("IconStyle")
        TrackSimbolIconStyle.Add(New XElement("scale", "0.8"))
        TrackSimbolIconStyle.Add(New XElement("color", kmlTrackSimbolColor))
        TrackSimbolIconStyle.Add(New XElement("Icon", New XElement("href", "http://maps.google.com/mapfiles/kml/shapes/placemark_circle.png")))
        Dim TrackSimbolTextStyle = New XElement("LabelStyle")
        TrackSimbolTextStyle.Add(New XElement("color", kmlTrackSimbolColor))
        TrackSimbolStyle.Add(TrackSimbolIconStyle)
        TrackSimbolStyle.Add(TrackSimbolTextStyle)
        TrackSimbolStyle.Add(TrackSimbolLineStyle)
        ' Shared styles are direct children of Document, and placemarks refer to them through
        ' styleUrl as "#" plus the id. Renaming an id means changing every matching styleUrl
        ' string.
        Document.Add(PointsStyle)
        Document.Add(RouteStyle)
        Document.Add(ForwardGridStyle)
        Document.Add(ReverseGridStyle)
        Document.Add(ForwardEllipsoidStyle)
        Document.Add(ReverseEllipsoidStyle)
        Document.Add(TrackLineStyle)
        Document.Add(TrackLabelStyle)
        Document.Add(TrackSimbolStyle)


        ' Route Processing
        For Each RouteDocument As XDocument In ExportSettings.RouteFiles
            ' A parse failure in the Route constructor stops the whole export, and no partial
            ' document is returned.
            Dim RouteFromXml As New Route(RouteDocument)

            ' Route Points and Line
            If ExportSettings.ExportStyle.IsRoutePointsEnabled Then
                ' This points-and-line folder is a direct child of Document. The KP flag folders
                ' below are its siblings, not its children, so each route adds up to five
                ' top-level folders in a fixed order.
                Dim Route_Folder = New XElement("Folder")
                ' The VB & operator treats a Nothing name as an empty string, so the folder is
                ' then named "Route ".
                Route_Folder.Add(New XElement("name", "Route " & RouteFromXml.Name))
                ' Each segment adds its start point, and each arc (IsLine False) also adds its
                ' center and vertex points. Only the final segment adds its end point, so n
                ' segments give n+1 start/end placemarks plus two per arc.
                For SegmentCounter As Integer = 0 To RouteFromXml.SegmentCount - 1
                    Dim PointString As String = ""
                    Dim AuxPoint2D As New Point3D
                    ' Positions are converted from the CRS base ellipsoid to WGS84 before writing,
                    ' since KML coordinates are WGS84.
                    AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments(SegmentCounter).StartPoint.LLToPoint3D)
                    ' KML reads each tuple as longitude,latitude,altitude in decimal degrees, so X
                    ' goes first, both values pass through Angles.RadDeg, and altitude is always
                    ' written as 0. InvariantCulture keeps the decimal separator a dot, because a
                    ' comma would split the tuple.
                    PointString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    ' Each placemark is appended empty and then filled through the Descendants
                    ' lookup. Its children must therefore all be added before the next Placemark
                    ' goes into the folder, or they would land in the wrong one.
                    Route_Folder.Add(New XElement("Placemark"))
                    ' The Placemark just added is the last one in document order, so
                    ' Descendants(...).Last reaches it. Each call rescans every placemark already
                    ' in the folder, so the cost of building a folder grows with the square of its
                    ' placemark count.
                    Route_Folder.Descendants("Placemark").Last.Add(New XElement("name", RouteFromXml.ComputedSegments(SegmentCounter).StartPoint.Name))
                    Route_Folder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#Points"))
                    ' The name, styleUrl, geometry order follows the KML schema for Placemark.
                    ' LINQ to XML escapes the name text, so point names containing & or < are
                    ' written as entities.
                    Route_Folder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))

                    ' Trace for two segments where the second is an arc: the placemarks come out
                    ' as start of segment 0, start of segment 1, center of segment 1, vertex of
                    ' segment 1, then end of segment 1. That is five in this order.
                    If Not RouteFromXml.ComputedSegments(SegmentCounter).IsLine Then
                        PointString = ""
                        Dim CenterPoint As New Point3D
                        CenterPoint = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments(SegmentCounter).CenterPoint.LLToPoint3D)
                        PointString = Angles.RadDeg(CenterPoint.X).ToString(CultureInfo.InvariantCulture) & ","
                        PointString &= Angles.RadDeg(CenterPoint.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                        Route_Folder.Add(New XElement("Placemark"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("name", RouteFromXml.ComputedSegments(SegmentCounter).CenterPoint.Name))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#Points"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))

                        PointString = ""
                        Dim VertexPoint As New Point3D
                        VertexPoint = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments(SegmentCounter).VertexPoint.LLToPoint3D)
                        PointString = Angles.RadDeg(VertexPoint.X).ToString(CultureInfo.InvariantCulture) & ","
                        PointString &= Angles.RadDeg(VertexPoint.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                        Route_Folder.Add(New XElement("Placemark"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("name", RouteFromXml.ComputedSegments(SegmentCounter).VertexPoint.Name))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#Points"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                    End If

                    ' When SegmentCount is zero the loop body never runs. No end placemark is
                    ' written, and the folder holds only the route line placemark.
                    If SegmentCounter = RouteFromXml.SegmentCount - 1 Then
                        PointString = ""
                        Dim EndPoint As New Point3D
                        EndPoint = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments(SegmentCounter).EndPoint.LLToPoint3D)
                        PointString = Angles.RadDeg(EndPoint.X).ToString(CultureInfo.InvariantCulture) & ","
                        PointString &= Angles.RadDeg(EndPoint.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                        Route_Folder.Add(New XElement("Placemark"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("name", RouteFromXml.ComputedSegments(SegmentCounter).EndPoint.Name))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#Points"))
                        Route_Folder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                    End If


                Next
                ' The line placemark is added after all point placemarks, so it is the last child
                ' of the route folder. Its name is always the fixed text Route.
                Dim RouteLine_Placemark = New XElement("Placemark")
                RouteLine_Placemark.Add(New XElement("name", "Route"))
                RouteLine_Placemark.Add(New XElement("styleUrl", "#Route"))
                Dim RouteLine_Geometry = New XElement("MultiGeometry")
                ' LinePointString collects the tuples of the open LineString, each followed by a
                ' space. Only the chunks closed at a multiple of 1000 drop that space, so the
                ' final flushed chunk ends with a trailing space.
                Dim LinePointString As String = ""
                ' The route is sampled at every whole unit of progressive distance, up to one past
                ' Floor(Lenght). For Lenght 2500.4 that is i = 0 to 2501, or 2502 samples, and the
                ' last one asks for a distance beyond the route length.
                For i As Integer = 0 To CInt(Math.Floor(RouteFromXml.Lenght) + 1)
                    Dim AuxPoint2D As New Point3D
                    ' The line is always sampled by ForwardGridKP distance, whichever flag types
                    ' are enabled. The loop bound goes through CInt, which throws
                    ' OverflowException if Floor(Lenght) + 1 lies outside the Integer range.
                    AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.GetRoutePointFromProgressiveDistance(i, Route.DistanceType.ForwardGridKP).LLToPoint3D)
                    Dim AuxPointString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                    AuxPointString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    ' Every 1000th sample closes the current LineString inside the MultiGeometry.
                    ' The first chunk holds samples 0 to 1000 (1001 tuples), and later chunks hold
                    ' 1000 to 2000, 2000 to 3000 and so on, so the closing sample also opens the
                    ' next chunk. It closes its chunk without a trailing space.
                    If i Mod 1000 = 0 And i > 0 Then
                        LinePointString &= AuxPointString
                        RouteLine_Geometry.Add(New XElement("LineString", New XElement("coordinates", LinePointString)))
                        ' The closing sample is written again at the start of the new chunk.
                        ' Consecutive LineStrings therefore share an endpoint, and the drawn route
                        ' has no gap between chunks.
                        LinePointString = AuxPointString & " "
                    Else
                        LinePointString &= AuxPointString & " "
                    End If
                Next
                ' This flushes the samples left after the last full chunk as the final LineString.
                ' When the last i is a multiple of 1000, this string holds only that sample.
                RouteLine_Geometry.Add(New XElement("LineString", New XElement("coordinates", LinePointString)))

                ' The MultiGeometry is attached only after every chunk is in place, and the whole
                ' folder joins Document only after its line placemark.
                RouteLine_Placemark.Add(RouteLine_Geometry)
                Route_Folder.Add(RouteLine_Placemark)
                Document.Add(Route_Folder)
            End If

            ' Forward Grid
            If ExportSettings.ExportStyle.IsForwardGridFlagEnabled Then
                ' PointString and GridPoint3D are reused by every flag in this folder, including
                ' the end flag written after the loop.
                Dim PointString As String = ""
                Dim GridPoint3D As New Point3D
                Dim GridFlags As XElement = New XElement("Folder")
                ' A negative Interval skips the loop whenever Floor(Lenght) is above zero, and the
                ' folder then holds only the end flag.
                GridFlags.Add(New XElement("name", "Forward Grid KPs"))
                ' Interval is the loop Step, so a zero Interval never ends the loop, and the bound
                ' is inclusive. For Lenght 1234.5 and Interval 500, flags fall at 0, 500 and 1000,
                ' labelled 0, 0.5 and 1 before formatting.
                For i As Integer = 0 To CInt(Math.Floor(RouteFromXml.Lenght)) Step ExportSettings.ExportStyle.ForwardGridFlagStyle.Interval
                    ' Flag positions come from the ForwardGridKP lookup, the same call the route
                    ' line makes for its whole-unit samples.
                    GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.GetRoutePointFromProgressiveDistance(i, Route.DistanceType.ForwardGridKP).LLToPoint3D)
                    PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    GridFlags.Add(New XElement("Placemark"))
                    ' The / operator divides in floating point in VB, so i = 1500 gives 1.5 rather
                    ' than 1.
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(i / 1000, 3)))
                    ' #GFKP must match the id set on ForwardGridStyle, or viewers fall back to
                    ' their default styling for these flags.
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#GFKP"))
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Next
                ' The end flag is always added after the loop and is labelled with the exact
                ' length. When Lenght is a whole multiple of Interval, the loop has already
                ' flagged that distance; for example, Lenght 3000 with Interval 1000 gives two
                ' flags labelled KP 3. ComputedSegments.Last needs at least one segment.
                GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments.Last.EndPoint.LLToPoint3D)
                ' The end flag sits at the last segment's EndPoint rather than at a looked-up
                ' distance. Its label uses Lenght / 1000, so Lenght 1234.5 gives 1.2345 before
                ' three-decimal formatting.
                PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                GridFlags.Add(New XElement("Placemark"))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(RouteFromXml.Lenght / 1000, 3)))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#GFKP"))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                ' Forward grid flags depend only on their switch. Unlike the ellipsoid folders, no
                ' loading status is checked.
                Document.Add(GridFlags)
            End If

            ' Reverse Grid
            If ExportSettings.ExportStyle.IsReverseGridFlagEnabled Then
                ' This folder mirrors the forward grid folder and keeps its Lenght-based bound,
                ' but its spacing comes from ReverseGridFlagStyle.
                Dim PointString As String = ""
                Dim GridPoint3D As New Point3D
                Dim GridFlags As XElement = New XElement("Folder")
                GridFlags.Add(New XElement("name", "Reverse Grid KPs"))
                ' ReverseGridFlagStyle.Interval is this loop's Step, so zero and negative values
                ' behave as they do for the forward grid.
                For i As Integer = 0 To CInt(Math.Floor(RouteFromXml.Lenght)) Step ExportSettings.ExportStyle.ReverseGridFlagStyle.Interval
                    ' This uses the same indices and labels as the forward grid, but each position
                    ' is looked up with DistanceType.ReverseGridKP instead of
                    ' ForwardGridKP.
                    GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.GetRoutePointFromProgressiveDistance(i, Route.DistanceType.ReverseGridKP).LLToPoint3D)
                    PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    GridFlags.Add(New XElement("Placemark"))
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(i / 1000, 3)))
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#GRKP"))
                    GridFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Next
                ' This end flag is placed at the first segment's StartPoint but labelled with the
                ' full Lenght / 1000, whereas the forward folder places its end flag at the last
                ' EndPoint. ComputedSegments.First needs at least one segment.
                GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments.First.StartPoint.LLToPoint3D)
                PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                GridFlags.Add(New XElement("Placemark"))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(RouteFromXml.Lenght / 1000, 3)))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#GRKP"))
                GridFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Document.Add(GridFlags)
            End If

            ' Forward Ellipsoid
            If ExportSettings.ExportStyle.IsForwardEllipsoidFlagEnabled AndAlso RouteFromXml.IsRouteLoaded = Route.LoadingStatus.Completed Then
                ' Ellipsoid folders need both the enable switch and a Completed loading status,
                ' and AndAlso reads IsRouteLoaded only when the switch is on. A route whose
                ' loading did not complete still gets its grid folders.
                Dim PointString As String = ""
                Dim GridPoint3D As New Point3D
                Dim EllipsoidFlags As XElement = New XElement("Folder")
                EllipsoidFlags.Add(New XElement("name", "Forward Ellipsoid KPs"))
                ' The bound is the last EndPoint's ForwardEllipsoidKP, not Lenght. For
                ' ForwardEllipsoidKP 2999.7 and Interval 1000, Floor gives 2999 and flags fall at
                ' 0, 1000 and 2000, with the end flag labelled from 2.9997.
                For i As Integer = 0 To CInt(Math.Floor(RouteFromXml.ComputedSegments.Last.EndPoint.ForwardEllipsoidKP)) Step ExportSettings.ExportStyle.ForwardEllipsoidFlagStyle.Interval
                    GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.GetRoutePointFromProgressiveDistance(i, Route.DistanceType.ForwardEllipsoidKP).LLToPoint3D)
                    PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    EllipsoidFlags.Add(New XElement("Placemark"))
                    EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(i / 1000, 3)))
                    EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#EFKP"))
                    EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Next
                ' The end flag is at the last segment's EndPoint and is labelled with the same
                ' ForwardEllipsoidKP value that bounds the loop.
                GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments.Last.EndPoint.LLToPoint3D)
                PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                EllipsoidFlags.Add(New XElement("Placemark"))
                EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(RouteFromXml.ComputedSegments.Last.EndPoint.ForwardEllipsoidKP / 1000, 3)))
                EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#EFKP"))
                EllipsoidFlags.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Document.Add(EllipsoidFlags)
            End If

            ' Reverse Ellipsoid
            If ExportSettings.ExportStyle.IsReverseEllipsoidFlagEnabled AndAlso RouteFromXml.IsRouteLoaded = Route.LoadingStatus.Completed Then
                Dim PointString As String = ""
                Dim GridPoint3D As New Point3D
                ' The loop and its end flag follow the reverse grid pattern, but with ellipsoid
                ' distances.
                Dim RKP As XElement = New XElement("Folder")
                RKP.Add(New XElement("name", "Reverse Ellipsoid KPs"))
                ' The range again comes from the last EndPoint's ForwardEllipsoidKP, while each
                ' position is looked up with DistanceType.ReverseEllipsoidKP and the step is
                ' ReverseEllipsoidFlagStyle.Interval.
                For i As Integer = 0 To CInt(Math.Floor(RouteFromXml.ComputedSegments.Last.EndPoint.ForwardEllipsoidKP)) Step ExportSettings.ExportStyle.ReverseEllipsoidFlagStyle.Interval
                    GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.GetRoutePointFromProgressiveDistance(i, Route.DistanceType.ReverseEllipsoidKP).LLToPoint3D)
                    PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    RKP.Add(New XElement("Placemark"))
                    RKP.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(i / 1000, 3)))
                    RKP.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#ERKP"))
                    RKP.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Next
                ' As with the reverse grid, the end flag sits at the first segment's StartPoint.
                ' Its label is the forward ellipsoid total taken from the last EndPoint.
                GridPoint3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(RouteFromXml.ComputedSegments.First.StartPoint.LLToPoint3D)
                PointString = Angles.RadDeg(GridPoint3D.X).ToString(CultureInfo.InvariantCulture) & ","
                PointString &= Angles.RadDeg(GridPoint3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                RKP.Add(New XElement("Placemark"))
                RKP.Descendants("Placemark").Last.Add(New XElement("name", "KP " & Formattings.FormatNumber(RouteFromXml.ComputedSegments.Last.EndPoint.ForwardEllipsoidKP / 1000, 3)))
                RKP.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#ERKP"))
                RKP.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Document.Add(RKP)
            End If
        Next


        ' Tracks
        For Each TrackDocument As XDocument In ExportSettings.TrackFiles
            ' A parse failure in the TrackLine constructor faults the whole export, as a route
            ' failure does. Tracks are reached only after every route has been processed.
            Dim FromXml As New TrackLine(TrackDocument)
            ' The track folder is always added to Document, so a track with all three track
            ' features switched off still yields a folder holding only its name.
            Dim TrackFolder = New XElement("Folder")
            TrackFolder.Add(New XElement("name", "Track: " & FromXml.Name))
            ' The three track switches are independent, and each enabled one adds one subfolder to
            ' TrackFolder.
            If ExportSettings.ExportStyle.IsTrackLineEnabled Then
                Dim AuxPoint2D As New Point3D
                Dim TrackLineFolder = New XElement("Folder")
                TrackLineFolder.Add(New XElement("name", "Track Line"))
                TrackLineFolder.Add(New XElement("styleUrl", "#TrackLine"))
                ' Line style emits one MultiGeometry of chunked LineStrings. Any other
                ' PlotStyles value emits one point placemark per track point.
                If ExportSettings.ExportStyle.TrackStyle.TrackStyle = TrackProperties.PlotStyles.Line Then
                    ' For a track with no points the loop does not run, and the flush below adds a
                    ' single LineString with empty coordinates text.
                    Dim TrackLine_Geometry = New XElement("MultiGeometry")
                    Dim TrackPointString As String = ""
                    For i As Integer = 0 To FromXml.Points.Count - 1
                        ' Track positions go through CRS.ToGeographic before the WGS84 conversion,
                        ' unlike route points, which arrive through LLToPoint3D.
                        AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(FromXml.Points(i).Position))
                        Dim AuxPointString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                        AuxPointString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                        ' This uses the same chunking as the route line: every 1000th point closes
                        ' a LineString.
                        If i Mod 1000 = 0 And i > 0 Then
                            TrackPointString &= AuxPointString
                            TrackLine_Geometry.Add(New XElement("LineString", New XElement("coordinates", TrackPointString)))
                            TrackPointString = AuxPointString & " "
                        Else
                            TrackPointString &= AuxPointString & " "
                        End If
                    Next
                    ' The final flush mirrors the route line. For 2500 points the loop closes
                    ' chunks at 1000 and 2000, and this adds the third chunk, indices 2000 to
                    ' 2499.
                    TrackLine_Geometry.Add(New XElement("LineString", New XElement("coordinates", TrackPointString)))
                    Dim TrackLine_Placemark = New XElement("Placemark")
                    ' The line placemark carries the bare track name, while the enclosing folder
                    ' has the "Track: " prefix.
                    TrackLine_Placemark.Add(New XElement("name", FromXml.Name))
                    TrackLine_Placemark.Add(New XElement("styleUrl", "#TrackLine"))
                    TrackLine_Placemark.Add(TrackLine_Geometry)
                    TrackLineFolder.Add(TrackLine_Placemark)
                Else
                    ' In point mode, each placemark is named by its EventNumber formatted with no
                    ' decimals.
                    For Each TrackLinePoint As TrackPoint In FromXml.Points
                        ' Point mode writes one placemark per track point. Each one goes through
                        ' the Descendants lookup, which rescans the folder's existing placemarks
                        ' every time.
                        AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(TrackLinePoint.Position))
                        Dim PointString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                        PointString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                        TrackLineFolder.Add(New XElement("Placemark"))
                        TrackLineFolder.Descendants("Placemark").Last.Add(New XElement("name", Formattings.FormatNumber(TrackLinePoint.EventNumber, 0)))
                        ' In KML a Folder's styleUrl does not style its placemarks, so each
                        ' placemark names #TrackLine itself.
                        TrackLineFolder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#TrackLine"))
                        TrackLineFolder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                    Next
                End If
                ' The subfolder is attached after it is filled, whichever mode built it.
                TrackFolder.Add(TrackLineFolder)


            End If

            If ExportSettings.ExportStyle.IsTrackLabelEnabled Then
                Dim AuxPoint2D As New Point3D
                Dim TrackLabelFolder = New XElement("Folder")
                TrackLabelFolder.Add(New XElement("name", "Track Labels"))
                TrackLabelFolder.Add(New XElement("styleUrl", "#TrackLabel"))
                ' LabelStep is the loop Step, so zero never ends the loop. Points(i) here and
                ' Points.Last below both need the track to hold at least one point.
                For i As Integer = 0 To FromXml.Points.Count - 1 Step ExportSettings.ExportStyle.TrackStyle.LabelStep
                    ' Labels use the same ToGeographic then ToWgs84 chain as the track line, at
                    ' indices 0, LabelStep, 2 × LabelStep and so on.
                    AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(FromXml.Points(i).Position))
                    Dim PointString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                    PointString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    Dim AuxLabel As String
                    ' LabelStyle picks which point value becomes the label text. One LabelFormat
                    ' string is passed to whichever value's ToString is selected.
                    Select Case ExportSettings.ExportStyle.TrackStyle.LabelStyle
                        Case TrackProperties.LabelContent.DCC
                            ' Each value is formatted with LabelFormat under InvariantCulture, so
                            ' labels come out the same whatever the machine locale.
                            AuxLabel = FromXml.Points(i).DCC.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Depth
                            AuxLabel = FromXml.Points(i).Position.Z.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventNumber
                            AuxLabel = FromXml.Points(i).EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventTime
                            AuxLabel = FromXml.Points(i).Time.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Heading
                            AuxLabel = FromXml.Points(i).Heading.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.MetricKP
                            AuxLabel = FromXml.Points(i).MetricKP.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        ' Any LabelContent outside the six listed falls back to the loop index i,
                        ' written without LabelFormat.
                        Case Else
                            AuxLabel = i.ToString(CultureInfo.InvariantCulture)
                    End Select

                    TrackLabelFolder.Add(New XElement("Placemark"))
                    TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("name", AuxLabel))
                    TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#TrackLabel"))
                    TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", PointString)))
                Next

                ' The last point is always labelled after the loop, so it gets two labels when
                ' Count - 1 is a multiple of LabelStep. With 101 points and LabelStep 10, the loop
                ' has already labelled index 100.
                AuxPoint2D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(FromXml.Points.Last.Position))
                ' The last point's coordinates are computed afresh here rather than taken from the
                ' loop.
                Dim LabelString = Angles.RadDeg(AuxPoint2D.X).ToString(CultureInfo.InvariantCulture) & ","
                LabelString &= Angles.RadDeg(AuxPoint2D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                Dim AuxLabels As String
                ' This repeats the selection for the last point, but its Case Else formats the
                ' point's EventNumber with LabelFormat instead of using an index. The fallback
                ' label of the last point therefore differs in kind from the loop's fallback
                ' labels.
                Select Case ExportSettings.ExportStyle.TrackStyle.LabelStyle
                    Case TrackProperties.LabelContent.DCC
                        AuxLabels = FromXml.Points.Last.DCC.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.Depth
                        AuxLabels = FromXml.Points.Last.Position.Z.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.EventNumber
                        AuxLabels = FromXml.Points.Last.EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.EventTime
                        AuxLabels = FromXml.Points.Last.Time.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.Heading
                        AuxLabels = FromXml.Points.Last.Heading.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.MetricKP
                        AuxLabels = FromXml.Points.Last.MetricKP.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case Else
                        AuxLabels = FromXml.Points.Last.EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                End Select
                TrackLabelFolder.Add(New XElement("Placemark"))
                TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("name", AuxLabels))
                TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#TrackLabel"))
                TrackLabelFolder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", LabelString)))

                ' When all three are enabled, the subfolders appear as line, labels, symbols,
                ' because that is the order they are added to TrackFolder.
                TrackFolder.Add(TrackLabelFolder)
            End If

            If ExportSettings.ExportStyle.IsTrackSimbolEnabled Then
                Dim TrackSmbol3D As New Point3D
                Dim TrackIconsFolder = New XElement("Folder")
                TrackIconsFolder.Add(New XElement("name", "Track Simbols"))
                TrackIconsFolder.Add(New XElement("styleUrl", "#TrackSimbol"))
                ' SimbolStep is the loop Step, so zero never ends the loop.
                For i As Integer = 0 To FromXml.Points.Count - 1 Step ExportSettings.ExportStyle.TrackStyle.SimbolStep
                    ' Symbols fall at indices 0, SimbolStep, 2 × SimbolStep and so on,
                    ' independently of labels. With LabelStep 10 and SimbolStep 25, only indices
                    ' 0, 50, 100 and so on carry both.
                    TrackSmbol3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(FromXml.Points(i).Position))
                    Dim IconString = Angles.RadDeg(TrackSmbol3D.X).ToString(CultureInfo.InvariantCulture) & ","
                    IconString &= Angles.RadDeg(TrackSmbol3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                    Dim SimbolText As String
                    ' Symbol text is chosen by LabelStyle and formatted with LabelFormat, the same
                    ' settings the track labels use.
                    Select Case ExportSettings.ExportStyle.TrackStyle.LabelStyle
                        Case TrackProperties.LabelContent.DCC
                            SimbolText = FromXml.Points(i).DCC.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Depth
                            SimbolText = FromXml.Points(i).Position.Z.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventNumber
                            SimbolText = FromXml.Points(i).EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventTime
                            SimbolText = FromXml.Points(i).Time.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Heading
                            SimbolText = FromXml.Points(i).Heading.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.MetricKP
                            SimbolText = FromXml.Points(i).MetricKP.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                        ' As in the labels loop, an unlisted LabelContent gives the index i as the
                        ' text.
                        Case Else
                            SimbolText = i.ToString(CultureInfo.InvariantCulture)
                    End Select
                    TrackIconsFolder.Add(New XElement("Placemark"))
                    TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("name", SimbolText))
                    TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#TrackSimbol"))
                    TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", IconString)))
                Next
                ' As with labels, the last point always gets a symbol here, and it is doubled when
                ' Count - 1 is a multiple of SimbolStep.
                TrackSmbol3D = ExportSettings.CRS.BaseEllipsoid.ToWgs84.ToWGS84(ExportSettings.CRS.ToGeographic(FromXml.Points.Last.Position))
                Dim IconString3 = Angles.RadDeg(TrackSmbol3D.X).ToString(CultureInfo.InvariantCulture) & ","
                IconString3 &= Angles.RadDeg(TrackSmbol3D.Y).ToString(CultureInfo.InvariantCulture) & ",0"
                Dim SimbolText3 As String
                ' The final symbol's Case Else falls back to EventNumber with LabelFormat,
                ' matching the final label rather than the loop's fallback.
                Select Case ExportSettings.ExportStyle.TrackStyle.LabelStyle
                    Case TrackProperties.LabelContent.DCC
                        SimbolText3 = FromXml.Points.Last.DCC.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.Depth
                        SimbolText3 = FromXml.Points.Last.Position.Z.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.EventNumber
                        SimbolText3 = FromXml.Points.Last.EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.EventTime
                        SimbolText3 = FromXml.Points.Last.Time.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.Heading
                        SimbolText3 = FromXml.Points.Last.Heading.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case TrackProperties.LabelContent.MetricKP
                        SimbolText3 = FromXml.Points.Last.MetricKP.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                    Case Else
                        SimbolText3 = FromXml.Points.Last.EventNumber.ToString(ExportSettings.ExportStyle.TrackStyle.LabelFormat, CultureInfo.InvariantCulture)
                End Select
                TrackIconsFolder.Add(New XElement("Placemark"))
                TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("name", SimbolText3))
                TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("styleUrl", "#TrackSimbol"))
                TrackIconsFolder.Descendants("Placemark").Last.Add(New XElement("Point", New XElement("coordinates", IconString3)))

                ' The symbols subfolder is added last among the track's subfolders.
                TrackFolder.Add(TrackIconsFolder)
            End If
            ' Each TrackFolder joins Document only after all its subfolders are in place, so track
            ' folders follow every route folder, in TrackFiles order.
            Document.Add(TrackFolder)
        Next


        ' Document is attached to kmlRoot only now, after all styles and folders are in it, so the
        ' returned XDocument has one root holding a single Document element.
        kmlRoot.Add(Document)
        KmlDoc.Add(kmlRoot)

        ' The document is returned without being saved, and writing it to a file or stream is left
        ' to the caller.
        Return KmlDoc

    End Function
End Class
