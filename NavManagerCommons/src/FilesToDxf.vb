' Turns parsed track and route XML into one netDxf drawing, with the work run on a background task
' through GetDxfDocumentAsync. ToDxfDocument reads the PlotStyle carried by ExportArguments and
' gathers text styles, layers and entities into local lists. Only at the end does it create the
' DxfDocument, set its header and add those lists. Tracks become a name label, a polyline, crosses
' or circles, plus filtered point labels and symbols; routes become lines and arcs with waypoint
' marks, then KP flags at fixed intervals for up to four distance kinds. The private helpers
' return uncoloured entity lists for marks and flags and the waypoint text, and the caller sets
' layer and colour on each part.
Imports JakMathLib
Imports JakStringFormats
Imports netDxf
Imports netDxf.Blocks
Imports netDxf.Collections
Imports netDxf.Entities
Imports netDxf.Header
Imports netDxf.IO
Imports netDxf.Objects
Imports netDxf.Tables

''' <summary>
''' Keeps no fields; every drawing is built from the ExportArguments passed in, and the helpers
''' below only return new entity lists or strings.
''' </summary>
Public Class FilesToDxf
    ''' <summary>
    ''' Input bundle for one export: the XML of each track and route file, the PlotStyle that drives
    ''' every flag, size, colour and font, and the elevation switch. Route geometry is always drawn
    ''' at Z = 0, so UseElevation only affects track entities.
    ''' </summary>
    Public Class ExportArguments
        ''' <summary>
        ''' Each document is turned into a TrackLine and gets its own layer named after the track;
        ''' an empty list simply draws no tracks.
        ''' </summary>
        Public TrackFiles As List(Of Xml.Linq.XDocument)
        ''' <summary>
        ''' Read by five separate sections below (route geometry and waypoints, then four KP flag
        ''' kinds), and each enabled section builds its own Route from the document's text again.
        ''' </summary>
        Public RouteFiles As List(Of Xml.Linq.XDocument)
        Public ExportStyle As PlotStyle
        ''' <summary>
        ''' When False every track entity sits at Z = 0; when True the point's Position.Z is used
        ''' for the name label, line vertexes, symbols and labels.
        ''' </summary>
        Public UseElevation As Boolean
    End Class

    ''' <summary>
    ''' Hands ToDxfDocument to Task.Factory.StartNew and returns that task, so the settings object
    ''' and its lists are read on a thread-pool thread and should stay unchanged until the task
    ''' completes. Exceptions raised while building come back through the task when it is awaited.
    ''' </summary>
    Public Function GetDxfDocumentAsync(ByVal ExportSettings As ExportArguments) As Task(Of DxfDocument)
        Return Task.Factory.StartNew(Function() Me.ToDxfDocument(ExportSettings))
    End Function
    ''' <summary>
    ''' Every entity is first collected into local lists and the DxfDocument is only created after
    ''' all sections have run. The sections run in a fixed order: tracks, route geometry and
    ''' waypoints, forward grid flags, reverse grid flags, forward ellipsoid flags, reverse
    ''' ellipsoid flags, so entities reach the document in that order.
    ''' </summary>
    Private Function ToDxfDocument(ExportSettings As ExportArguments) As netDxf.DxfDocument

        'Creating Entities Collectios
        Dim DxfEntities As List(Of netDxf.Entities.EntityObject) = New List(Of EntityObject)
        ' Filled with Font1 to Font7 in that order and registered on the document before its
        ' layers and entities.
        Dim DxfTextStyles As List(Of TextStyle) = New List(Of TextStyle)
        ' One entry per track and per route section; the entities below don't reuse these objects
        ' but each create a new Layer carrying the same name.
        Dim DxfLayers As List(Of Layer) = New List(Of Layer)

        ' Set by the label content switch for each point and read only when that point passes the
        ' event-number filter.
        Dim StringLabel As String
        ' Both event numbers feed the label and symbol filter.
        Dim PreviousEventNumber As Integer
        Dim CurrentEventNumber As Integer
        ' Degree form of LabelTextHeading handed to Text.Rotation; both are overwritten for each
        ' element drawn, so whichever step ran last decides their values.
        Dim HeadingDegree As Double
        Dim LabelTextHeading As Double
        Dim LabelTextHeadingOffset As Double
        ' Scratch corners for the cross symbols, shared by the track crosses and the symbol
        ' crosses and overwritten for every cross drawn.
        Dim Pt1 As New Point3D
        Dim Pt2 As New Point3D
        Dim Pt3 As New Point3D
        Dim Pt4 As New Point3D

        ' Local names for the style groups: Track drives the track name, lines, labels and
        ' symbols, Points drives the route geometry and waypoints, and the four flag styles drive
        ' the KP flags of each kind.
        Dim Track As TrackProperties = ExportSettings.ExportStyle.TrackStyle
        Dim Points As FlagTpProperties = ExportSettings.ExportStyle.RoutePointsStyle
        Dim GridKPsFwd As FlagKpProperties = ExportSettings.ExportStyle.ForwardGridFlagStyle
        Dim GridKPsRev As FlagKpProperties = ExportSettings.ExportStyle.ReverseGridFlagStyle
        Dim EllipsoidKPFwd As FlagKpProperties = ExportSettings.ExportStyle.ForwardEllipsoidFlagStyle
        Dim EllipsoidKPRev As FlagKpProperties = ExportSettings.ExportStyle.ReverseEllipsoidFlagStyle

        'Text styles definitions
        Dim Font1 As New TextStyle("TrackStyle", Track.TrackFontName & ".ttf")
        ' Every style has a fixed name, and its font file is the configured font name with .ttf
        ' appended, so a FontName of X becomes X.ttf.
        Dim Font2 As New TextStyle("LabelStyle", Track.LabelFontName & ".ttf")
        Dim Font3 As New TextStyle("RouteStyle", Points.FontName & ".ttf")
        Dim Font4 As New TextStyle("ForwardGridFlagStyle", GridKPsFwd.FontName & ".ttf")
        Dim Font5 As New TextStyle("ReverseGridFlagStyle", GridKPsRev.FontName & ".ttf")
        Dim Font6 As New TextStyle("ForwardEllipsoidFlagStyle", EllipsoidKPFwd.FontName & ".ttf")
        Dim Font7 As New TextStyle("ReverseEllipsoidFlagStyle", EllipsoidKPRev.FontName & ".ttf")

        'Adds textstyle to textstyles collection
        DxfTextStyles.Add(Font1)
        DxfTextStyles.Add(Font2)
        DxfTextStyles.Add(Font3)
        DxfTextStyles.Add(Font4)
        DxfTextStyles.Add(Font5)
        DxfTextStyles.Add(Font6)
        DxfTextStyles.Add(Font7)

        'Calculate general style parameters
        If ExportSettings.ExportStyle.IsTrackSimbolEnabled = True Then
            ' The offset pushes side-aligned labels clear of the point symbol by half the symbol
            ' size plus half the label font width. With SimbolSize 2 and LabelFontWidth 1 the
            ' label anchor sits 1 + 0.5 = 1.5 units from the point; with symbols off the offset is
            ' 0 and side-aligned labels start on the point itself.
            LabelTextHeadingOffset = Track.SimbolSize / 2 + Track.LabelFontWidth / 2
        Else
            LabelTextHeadingOffset = 0
        End If

        ' Each track is handled in four steps: its layer, then the name label and track geometry
        ' when track lines are enabled, then the point labels, then the point symbols.
        For Each TrackDoc As Xml.Linq.XDocument In ExportSettings.TrackFiles
            ' TrackLine parses the XML; Points is indexed directly below, so the later steps
            ' assume at least one point, and automatic orientation reads a second one.
            Dim Tracce As New TrackLine(TrackDoc)

            ' Layer named after the track; every track entity below is given a Layer with this
            ' same name.
            DxfLayers.Add(New Layer(Tracce.Name))

            'Track line
            If ExportSettings.ExportStyle.IsTrackLineEnabled = True Then
                'Track name label
                If Track.IsOrientationManual = True Then
                    'Style text orientation is defined by user style settings
                    LabelTextHeading = Angles.BearingToAngle(Angles.DegRad(Track.OrientationAngle))
                    ' Manual mode ignores the track's shape: the configured OrientationAngle in
                    ' degrees goes to radians, through BearingToAngle, and then back to degrees
                    ' for the text rotation.
                    HeadingDegree = Angles.RadDeg(LabelTextHeading)
                Else
                    'Style text orientation is automatically alligned to the track direction
                    LabelTextHeading = Geometry.CalcHeading(Tracce.Points(0).Position, Tracce.Points(1).Position)
                    ' Automatic mode takes the heading from the first point to the second, so a
                    ' track that reaches this branch with only one point fails on Points(1).
                    HeadingDegree = Angles.RadDeg(LabelTextHeading)
                End If

                'Eventually take float track height above ellipsoid
                Dim TextLabelAbsoluteHeight As Double = If(ExportSettings.UseElevation, Tracce.Points(0).Position.Z, 0.0)

                'Build text object avanced properies
                Dim TrackNameLabel As New netDxf.Entities.Text

                ' Maps the nine style alignments one to one onto netDxf text alignments; any other
                ' value falls back to BottomLeft.
                Select Case Track.TrackFontAlign
                    Case TrackProperties.FontAlignements.LeftTop
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.TopLeft
                    Case TrackProperties.FontAlignements.LeftCenter
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.MiddleLeft
                    Case TrackProperties.FontAlignements.LeftBottom
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.BottomLeft
                    Case TrackProperties.FontAlignements.CenterTop
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.TopCenter
                    Case TrackProperties.FontAlignements.CenterCenter
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.MiddleCenter
                    Case TrackProperties.FontAlignements.CenterBottom
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.BottomCenter
                    Case TrackProperties.FontAlignements.RightTop
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.TopRight
                    Case TrackProperties.FontAlignements.RightCenter
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.MiddleRight
                    Case TrackProperties.FontAlignements.RightBottom
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.BottomRight
                    Case Else
                        TrackNameLabel.Alignment = netDxf.Entities.TextAlignment.BottomLeft
                End Select

                ' The name label uses the track colour and the TrackFont settings, not the label
                ' ones, and the colour is passed to AciColor as separate R, G and B values.
                TrackNameLabel.Color = New AciColor(Track.TrackColor.R, Track.TrackColor.G, Track.TrackColor.B)
                TrackNameLabel.Height = Track.TrackFontHeight
                ' WidthFactor is the configured width divided by the height, so width 2 and height
                ' 4 give 0.5; because / yields a Double, a height of 0 gives Infinity, or NaN when
                ' the width is also 0.
                TrackNameLabel.WidthFactor = Track.TrackFontWidth / Track.TrackFontHeight
                TrackNameLabel.Value = Tracce.Name
                ' Rotation takes degrees, so the value comes from HeadingDegree rather than the
                ' radian heading.
                TrackNameLabel.Rotation = HeadingDegree
                TrackNameLabel.Style = Font1
                TrackNameLabel.Layer = New netDxf.Tables.Layer(Tracce.Name)
                ' Anchored on the first track point, with Z from TextLabelAbsoluteHeight, which is
                ' that point's Z only when elevation is used.
                TrackNameLabel.Position = New Vector3(Tracce.Points(0).Position.X, Tracce.Points(0).Position.Y, TextLabelAbsoluteHeight)

                'Add to collection
                DxfEntities.Add(TrackNameLabel)

                'Select plot style for track line and track point
                Select Case Track.TrackStyle
                    ' Line style draws the whole track as one open polyline with one vertex per
                    ' track point, in the order the points are stored.
                    Case TrackProperties.PlotStyles.Line

                        'Create line object
                        Dim Line As New netDxf.Entities.Polyline
                        Line.Color = New AciColor(Track.TrackColor.R, Track.TrackColor.G, Track.TrackColor.B)
                        Line.Layer = New netDxf.Tables.Layer(Tracce.Name)
                        Line.IsClosed = False

                        'Add all line nodes to the object, eventually interpolating elevation values if not available on relevant points
                        For Each pt As TrackPoint In Tracce.Points
                            ' Each vertex takes the point's own Z or 0, following UseElevation.
                            If ExportSettings.UseElevation = True Then
                                Line.Vertexes.Add(New netDxf.Entities.PolylineVertex(pt.Position.X, pt.Position.Y, pt.Position.Z))
                            Else
                                Line.Vertexes.Add(New netDxf.Entities.PolylineVertex(pt.Position.X, pt.Position.Y, 0))
                            End If
                        Next

                        'Add completed track line to collection
                        DxfEntities.Add(Line)

                    ' Cross style draws two crossing lines per point, turned either by the manual
                    ' angle or by the local track direction.
                    Case TrackProperties.PlotStyles.Cross
                        For PointIndex As Integer = 0 To Tracce.Points.Count - 1
                            If Track.IsOrientationManual = True Then
                                'Symbols don't have a continous direction default gets applied
                                LabelTextHeading = Angles.BearingToAngle(Angles.DegRad(Track.OrientationAngle))
                                HeadingDegree = Angles.RadDeg(LabelTextHeading)
                            Else
                                'Symbols don't have a continous direction, gets calcuilated
                                If PointIndex < Tracce.Points.Count - 1 Then
                                    ' Points before the last take the heading toward the next
                                    ' point, and the last point reuses the direction from its
                                    ' predecessor. With three points the headings are P0→P1, P1→P2
                                    ' and P1→P2 again; a one-point track would read Points(-1).
                                    LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex).Position, Tracce.Points(PointIndex + 1).Position)
                                Else
                                    LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex - 1).Position, Tracce.Points(PointIndex).Position)
                                End If
                                HeadingDegree = Angles.RadDeg(LabelTextHeading)
                            End If

                            'Eventually take track height above ellipsoid from points positions
                            Dim CrossLineAbsHeight As Double
                            If ExportSettings.UseElevation = True Then
                                CrossLineAbsHeight = Tracce.Points(PointIndex).Position.Z 'UOM?
                            Else
                                CrossLineAbsHeight = 0
                            End If

                            'Costruction of symbol polylines
                            Dim TrackSimbolLine1 As New Entities.Line
                            Dim TrackSimbolLine2 As New Entities.Line
                            ' The four ends lie half of TrackSize from the point at heading −45°,
                            ' +135°, −135° and +45°. Line1 joins −45° to +135° and Line2 joins
                            ' −135° to +45°, two diameters at right angles, so with TrackSize 2
                            ' each stroke is 2 long and they cross at the point in an X turned by
                            ' the heading.
                            Pt1 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.TrackSize / 2, Angles.AngleFit2Pi(LabelTextHeading - Math.PI / 4))
                            Pt4 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.TrackSize / 2, Angles.AngleFit2Pi(LabelTextHeading + Math.PI / 4))
                            Pt3 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.TrackSize / 2, Angles.AngleFit2Pi(LabelTextHeading - Math.PI * 3 / 4))
                            Pt2 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.TrackSize / 2, Angles.AngleFit2Pi(LabelTextHeading + Math.PI * 3 / 4))

                            TrackSimbolLine1.Color = New AciColor(Track.TrackColor.R, Track.TrackColor.G, Track.TrackColor.B)
                            TrackSimbolLine1.Layer = New netDxf.Tables.Layer(Tracce.Name)
                            ' Only X and Y come from the computed ends; Z is set from
                            ' CrossLineAbsHeight.
                            TrackSimbolLine1.StartPoint = New Vector3(Pt1.X, Pt1.Y, CrossLineAbsHeight)
                            TrackSimbolLine1.EndPoint = New Vector3(Pt2.X, Pt2.Y, CrossLineAbsHeight)

                            TrackSimbolLine2.Color = New AciColor(Track.TrackColor.R, Track.TrackColor.G, Track.TrackColor.B)
                            TrackSimbolLine2.Layer = New netDxf.Tables.Layer(Tracce.Name)
                            TrackSimbolLine2.StartPoint = New Vector3(Pt3.X, Pt3.Y, CrossLineAbsHeight)
                            TrackSimbolLine2.EndPoint = New Vector3(Pt4.X, Pt4.Y, CrossLineAbsHeight)

                            'Add to collection
                            DxfEntities.Add(TrackSimbolLine1)
                            DxfEntities.Add(TrackSimbolLine2)

                        Next

                    ' Circle style draws one circle per track point, centred on it with a diameter
                    ' of TrackSize, e.g. TrackSize 3 gives radius 1.5.
                    Case TrackProperties.PlotStyles.Circle
                        For PointIndex As Integer = 0 To Tracce.Points.Count - 1
                            If Track.IsOrientationManual = True Then
                                'Symbols don't have a continous direction default gets applied
                                LabelTextHeading = Angles.BearingToAngle(Angles.DegRad(Track.OrientationAngle))
                                HeadingDegree = Angles.RadDeg(LabelTextHeading)
                            Else
                                'Symbols don't have a continous direction, gets calcuilated
                                If PointIndex < Tracce.Points.Count - 1 Then
                                    LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex).Position, Tracce.Points(PointIndex + 1).Position)
                                Else
                                    LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex - 1).Position, Tracce.Points(PointIndex).Position)
                                End If
                                HeadingDegree = Angles.RadDeg(LabelTextHeading)
                            End If


                            'Eventually take track height above ellipsoid from points positions
                            Dim CircleAbsHeight As Double
                            If ExportSettings.UseElevation = True Then
                                CircleAbsHeight = Tracce.Points(PointIndex).Position.Z 'UOM?
                            Else
                                CircleAbsHeight = 0
                            End If

                            'Costruction of symbol polylines
                            Dim Circle As New Entities.Circle
                            Circle.Color = New AciColor(Track.TrackColor.R, Track.TrackColor.G, Track.TrackColor.B)
                            Circle.Layer = New netDxf.Tables.Layer(Tracce.Name)
                            Circle.Center = New Vector3(Tracce.Points(PointIndex).Position.X, Tracce.Points(PointIndex).Position.Y, CircleAbsHeight)
                            Circle.Radius = Track.TrackSize / 2

                            'Add to collection
                            DxfEntities.Add(Circle)
                        Next

                End Select

            End If

            'Labels
            If ExportSettings.ExportStyle.IsTrackLabelEnabled = True Then
                ' Every point is visited, but only the points that pass the event-number filter
                ' below get a Text entity.
                For PointIndex As Integer = 0 To Tracce.Points.Count - 1
                    If Track.IsOrientationManual = True Then
                        'Style text orientation is defined by user style settings
                        LabelTextHeading = Angles.BearingToAngle(Angles.DegRad(Track.OrientationAngle))
                    Else
                        'Style text orientation is defined by track line direction
                        If PointIndex < Tracce.Points.Count - 1 Then
                            ' Automatic label heading follows the same next-point rule as the
                            ' cross symbols, with the last point reusing its predecessor's
                            ' direction.
                            LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex).Position, Tracce.Points(PointIndex + 1).Position)
                        Else
                            LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex - 1).Position, Tracce.Points(PointIndex).Position)
                        End If
                        ' Turning the track heading back by π/2 makes the text run across the
                        ' track rather than along it, and AngleFit2Pi brings the result back into
                        ' one full turn; a heading of 3π/4 becomes π/4.
                        LabelTextHeading = Angles.AngleFit2Pi(LabelTextHeading - Math.PI / 2)
                    End If
                    ' Set after both branches, so manual and automatic headings reach Rotation the
                    ' same way.
                    HeadingDegree = Angles.RadDeg(LabelTextHeading)

                    'Eventually take track height above ellipsoid from points positions
                    Dim PointsLabelAbsHeight As Double
                    If ExportSettings.UseElevation = True Then
                        PointsLabelAbsHeight = Tracce.Points(PointIndex).Position.Z 'UOM?
                    Else
                        PointsLabelAbsHeight = 0
                    End If

                    'Retrieve current point event number label and calculate start for ancor distance
                    If PointIndex = 0 Then
                        ' On the first point the previous number is made equal to the current one,
                        ' and an event number of 0 or below is treated as 0 for both.
                        CurrentEventNumber = Tracce.Points(PointIndex).EventNumber
                        If CurrentEventNumber > 0 Then
                            PreviousEventNumber = CurrentEventNumber
                        Else
                            PreviousEventNumber = 0
                            CurrentEventNumber = 0
                        End If
                    Else
                        CurrentEventNumber = Tracce.Points(PointIndex).EventNumber
                        ' From the second point on, the previous number is read straight from the
                        ' preceding point rather than from a remembered value.
                        PreviousEventNumber = Tracce.Points(PointIndex - 1).EventNumber
                    End If

                    'Fotmat label for label content and formatting style
                    Select Case Track.LabelStyle
                        ' Each content choice is formatted with the user's LabelFormat string
                        ' under InvariantCulture, so decimal separators are the same whatever the
                        ' machine's locale.
                        Case TrackProperties.LabelContent.DCC
                            StringLabel = Tracce.Points(PointIndex).DCC.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Depth
                            ' Depth shows the point's Z whether or not UseElevation is on.
                            StringLabel = Tracce.Points(PointIndex).Position.Z.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventNumber
                            StringLabel = Tracce.Points(PointIndex).EventNumber.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.EventTime
                            StringLabel = Tracce.Points(PointIndex).Time.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.Heading
                            StringLabel = Tracce.Points(PointIndex).Heading.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case TrackProperties.LabelContent.MetricKP
                            StringLabel = Tracce.Points(PointIndex).MetricKP.ToString(Track.LabelFormat, Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            ' Any other choice labels the point with its zero-based index and
                            ' ignores LabelFormat.
                            StringLabel = PointIndex.ToString(Globalization.CultureInfo.InvariantCulture)
                    End Select

                    'Label only if event number is rounded to the interval specified
                    If (CurrentEventNumber Mod Track.LabelStep = 0) And ((PointIndex = 0) OrElse CurrentEventNumber <> PreviousEventNumber) Then
                        Dim LabelLocation As New Point3D
                        Dim LabelObject As New netDxf.Entities.Text

                        ' Alignment also places the anchor: left alignments move it
                        ' LabelTextHeadingOffset along the label heading, right alignments move it
                        ' the same distance the opposite way (heading + π), and centre alignments
                        ' keep it on the point, so side-aligned text starts clear of the symbol on
                        ' either side.
                        Select Case Track.LabelFontAlign
                            Case TrackProperties.FontAlignements.LeftTop
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.TopLeft
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, LabelTextHeading)
                            Case TrackProperties.FontAlignements.LeftCenter
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.MiddleLeft
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, LabelTextHeading)
                            Case TrackProperties.FontAlignements.LeftBottom
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.BottomLeft
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, LabelTextHeading)
                            Case TrackProperties.FontAlignements.CenterTop
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.TopCenter
                                LabelLocation = Tracce.Points(PointIndex).Position
                            Case TrackProperties.FontAlignements.CenterCenter
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.MiddleCenter
                                LabelLocation = Tracce.Points(PointIndex).Position
                            Case TrackProperties.FontAlignements.CenterBottom
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.BottomCenter
                                LabelLocation = Tracce.Points(PointIndex).Position
                            Case TrackProperties.FontAlignements.RightTop
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.TopRight
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, Angles.AngleFit2Pi(LabelTextHeading + Math.PI))
                            Case TrackProperties.FontAlignements.RightCenter
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.MiddleRight
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, Angles.AngleFit2Pi(LabelTextHeading + Math.PI))
                            Case TrackProperties.FontAlignements.RightBottom
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.BottomRight
                                LabelLocation = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, LabelTextHeadingOffset, Angles.AngleFit2Pi(LabelTextHeading + Math.PI))
                            ' Unknown values centre the text on the point, unlike the name label,
                            ' which falls back to BottomLeft.
                            Case Else
                                LabelObject.Alignment = netDxf.Entities.TextAlignment.MiddleCenter
                                LabelLocation = Tracce.Points(PointIndex).Position
                        End Select

                        'Build text object avanced properies
                        LabelObject.Color = New AciColor(Track.LabelColor.R, Track.LabelColor.G, Track.LabelColor.B)
                        LabelObject.Height = Track.LabelFontHeight
                        ' Same width-to-height ratio as the name label, e.g. LabelFontWidth 1 and
                        ' LabelFontHeight 2 give 0.5.
                        LabelObject.WidthFactor = Track.LabelFontWidth / Track.LabelFontHeight
                        LabelObject.Value = StringLabel
                        LabelObject.Rotation = HeadingDegree
                        LabelObject.Style = Font2
                        LabelObject.Layer = New netDxf.Tables.Layer(Tracce.Name)
                        ' Only X and Y come from the offset location; Z follows the elevation
                        ' choice for this point.
                        LabelObject.Position = New Vector3(LabelLocation.X, LabelLocation.Y, PointsLabelAbsHeight)

                        DxfEntities.Add(LabelObject)
                    End If
                Next

            End If

            'Symbols
            If ExportSettings.ExportStyle.IsTrackSimbolEnabled = True Then
                ' Symbols reuse the label heading rules and the same event filter, so they are
                ' drawn at the points that would get labels, whether or not labels are enabled.
                For PointIndex As Integer = 0 To Tracce.Points.Count - 1
                    If Track.IsOrientationManual = True Then
                        'Point is simbol label don't have a continous direction can't be aligned, user defined orientation is maintained
                        LabelTextHeading = Angles.BearingToAngle(Angles.DegRad(Track.OrientationAngle))
                    Else
                        'Style text orientation is defined by track line direction
                        If PointIndex < Tracce.Points.Count - 1 Then
                            LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex).Position, Tracce.Points(PointIndex + 1).Position)
                        Else
                            LabelTextHeading = Geometry.CalcHeading(Tracce.Points(PointIndex - 1).Position, Tracce.Points(PointIndex).Position)
                        End If
                        ' The same π/2 turn as the labels, so cross symbols turn with the labels
                        ' rather than lying along the track.
                        LabelTextHeading = Angles.AngleFit2Pi(LabelTextHeading - Math.PI / 2)
                    End If
                    HeadingDegree = Angles.RadDeg(LabelTextHeading)

                    'Eventually take track height above ellipsoid from points positions
                    Dim PointsLabelAbsHeight As Double
                    If ExportSettings.UseElevation = True Then
                        PointsLabelAbsHeight = Tracce.Points(PointIndex).Position.Z 'UOM?
                    Else
                        PointsLabelAbsHeight = 0
                    End If

                    'Retrieve current point event number label and calculate start for ancor distance
                    If PointIndex = 0 Then
                        CurrentEventNumber = Tracce.Points(PointIndex).EventNumber
                        If CurrentEventNumber > 0 Then
                            PreviousEventNumber = CurrentEventNumber
                        Else
                            PreviousEventNumber = 0
                            CurrentEventNumber = 0
                        End If
                    Else
                        CurrentEventNumber = Tracce.Points(PointIndex).EventNumber
                        PreviousEventNumber = Tracce.Points(PointIndex - 1).EventNumber
                    End If

                    'Label only if event number is rounded to the interval specified
                    If (CurrentEventNumber Mod Track.LabelStep = 0) And ((PointIndex = 0) OrElse CurrentEventNumber <> PreviousEventNumber) Then
                        ' Only Cross and Circle produce entities; any other SimbolStyle draws
                        ' nothing for the point.
                        Select Case Track.SimbolStyle
                            Case TrackProperties.PlotStyles.Cross
                                Dim TrackSimbolLine1 As New Entities.Line
                                Dim TrackSimbolLine2 As New Entities.Line
                                ' Same X construction as the track crosses, but sized by
                                ' SimbolSize and coloured with SimbolColor; SimbolSize 3 puts each
                                ' end 1.5 from the point.
                                Pt1 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.SimbolSize / 2, Angles.AngleFit2Pi(LabelTextHeading - Math.PI / 4))
                                Pt4 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.SimbolSize / 2, Angles.AngleFit2Pi(LabelTextHeading + Math.PI / 4))
                                Pt3 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.SimbolSize / 2, Angles.AngleFit2Pi(LabelTextHeading - Math.PI * 3 / 4))
                                Pt2 = Geometry.RangeBearing(Tracce.Points(PointIndex).Position, Track.SimbolSize / 2, Angles.AngleFit2Pi(LabelTextHeading + Math.PI * 3 / 4))

                                TrackSimbolLine1.Color = New AciColor(Track.SimbolColor.R, Track.SimbolColor.G, Track.SimbolColor.B)
                                TrackSimbolLine1.Layer = New netDxf.Tables.Layer(Tracce.Name)
                                TrackSimbolLine1.StartPoint = New Vector3(Pt1.X, Pt1.Y, PointsLabelAbsHeight)
                                TrackSimbolLine1.EndPoint = New Vector3(Pt2.X, Pt2.Y, PointsLabelAbsHeight)

                                TrackSimbolLine2.Color = New AciColor(Track.SimbolColor.R, Track.SimbolColor.G, Track.SimbolColor.B)
                                TrackSimbolLine2.Layer = New netDxf.Tables.Layer(Tracce.Name)
                                TrackSimbolLine2.StartPoint = New Vector3(Pt3.X, Pt3.Y, PointsLabelAbsHeight)
                                TrackSimbolLine2.EndPoint = New Vector3(Pt4.X, Pt4.Y, PointsLabelAbsHeight)

                                'Add to collection
                                DxfEntities.Add(TrackSimbolLine1)
                                DxfEntities.Add(TrackSimbolLine2)

                            Case TrackProperties.PlotStyles.Circle
                                Dim PointSimbol As New Entities.Circle
                                PointSimbol.Color = New AciColor(Track.SimbolColor.R, Track.SimbolColor.G, Track.SimbolColor.B)
                                PointSimbol.Layer = New netDxf.Tables.Layer(Tracce.Name)
                                PointSimbol.Center = New Vector3(Tracce.Points(PointIndex).Position.X, Tracce.Points(PointIndex).Position.Y, PointsLabelAbsHeight)
                                ' Radius is half the symbol size, matching the half-size term in
                                ' LabelTextHeadingOffset, so side labels begin at the circle's
                                ' edge plus half a font width.
                                PointSimbol.Radius = Track.SimbolSize / 2

                                'Add to collection
                                DxfEntities.Add(PointSimbol)
                        End Select
                    End If
                Next
            End If

        Next

        ' Route geometry and waypoint marks are drawn only when route points are enabled, and each
        ' route document is parsed from its XML text into a Route.
        If ExportSettings.ExportStyle.IsRoutePointsEnabled = True Then
            For Each RouteDoc As Xml.Linq.XDocument In ExportSettings.RouteFiles
                Dim RotteLine As New JakRoute.Route(RouteDoc.ToString)
                'Adds the route line segments
                DxfLayers.Add(New Layer(RotteLine.Name))
                ' Each computed segment becomes either a straight Line or an Arc in
                ' easting/northing at Z = 0, coloured with RouteColor.
                For Each Segment As JakRoute.RouteSegment In RotteLine.ComputedSegments
                    If Segment.IsLine Then
                        Dim RouteLine As New Entities.Line
                        RouteLine.Color = New AciColor(Points.RouteColor.R, Points.RouteColor.G, Points.RouteColor.B)
                        RouteLine.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        RouteLine.StartPoint = New Vector3(Segment.StartPoint.Easting, Segment.StartPoint.Northing, 0)
                        RouteLine.EndPoint = New Vector3(Segment.EndPoint.Easting, Segment.EndPoint.Northing, 0)
                        DxfEntities.Add(RouteLine)
                    Else
                        Dim RouteArc As New Entities.Arc
                        RouteArc.Color = New AciColor(Points.RouteColor.R, Points.RouteColor.G, Points.RouteColor.B)
                        RouteArc.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        RouteArc.Center = New Vector3(Segment.CenterPoint.Easting, Segment.CenterPoint.Northing, 0)
                        RouteArc.Radius = Segment.Radious

                        ' DXF arcs run counter-clockwise from StartAngle to EndAngle, so for a
                        ' clockwise segment the angle toward the end point becomes the start and
                        ' the angle toward the start point becomes the end. Both angles are
                        ' headings from the arc centre, converted to degrees.
                        If Segment.IsArcClockwise = True Then
                            RouteArc.EndAngle = Angles.RadDeg(Geometry.CalcHeading(Segment.CenterPoint.Easting, Segment.CenterPoint.Northing, Segment.StartPoint.Easting, Segment.StartPoint.Northing))
                            RouteArc.StartAngle = Angles.RadDeg(Geometry.CalcHeading(Segment.CenterPoint.Easting, Segment.CenterPoint.Northing, Segment.EndPoint.Easting, Segment.EndPoint.Northing))
                        Else
                            RouteArc.StartAngle = Angles.RadDeg(Geometry.CalcHeading(Segment.CenterPoint.Easting, Segment.CenterPoint.Northing, Segment.StartPoint.Easting, Segment.StartPoint.Northing))
                            RouteArc.EndAngle = Angles.RadDeg(Geometry.CalcHeading(Segment.CenterPoint.Easting, Segment.CenterPoint.Northing, Segment.EndPoint.Easting, Segment.EndPoint.Northing))
                        End If

                        DxfEntities.Add(RouteArc)
                    End If
                Next
                'Adds waypoint marks, tail labels and vertex labels (for arcs)
                For SegmentIndex = 0 To RotteLine.SegmentCount - 1

                    '****---- Start Point Mark and Label ----****
                    If Points.IsShapeAlign = True Then
                        'Calculates mark and label alignment
                        LabelTextHeading = Angles.AngleFit2Pi(RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint.ForwardGridKP, JakRoute.Route.DistanceType.ForwardGridKP).Heading - Math.PI / 2)
                        ' The loop that follows draws marks at the start of every segment, at the
                        ' centre and vertex points of arc segments, and at the route end on the
                        ' last segment only; three segments with an arc in the middle give 3 start
                        ' marks, 2 arc marks and 1 end mark, each labelled. With alignment on, the
                        ' heading is the route heading at the start point's forward grid KP turned
                        ' back by π/2; with alignment off both values are 0.
                        HeadingDegree = Angles.RadDeg(LabelTextHeading)
                    Else
                        'Symbols don't have a continous direction default gets applied
                        LabelTextHeading = 0
                        HeadingDegree = 0
                    End If

                    'Create Start Point Mak
                    Dim Shape As New List(Of EntityObject)
                    ' Only the three known shape types produce entities; any other ShapeType
                    ' leaves Shape empty, so no mark is drawn but the label still is.
                    Select Case Points.ShapeType
                        Case FlagTpProperties.MarkType.Circle
                            Shape = GetCircleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint.ENToPoint3D, LabelTextHeading, Points)
                        Case FlagTpProperties.MarkType.Square
                            Shape = GetSquareMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint.ENToPoint3D, LabelTextHeading, Points)
                        Case FlagTpProperties.MarkType.Triangle
                            Shape = GetTriangleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint.ENToPoint3D, LabelTextHeading, Points)
                    End Select
                    ' The helpers return parts without layer or colour, so the route layer and
                    ' PointColor are applied here to each part.
                    For Each Entity In Shape
                        Entity.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        Entity.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                        DxfEntities.Add(Entity)
                    Next

                    'Create Start Point label
                    Dim WpLabel As New netDxf.Entities.Text
                    ' The label anchor sits half a shape plus a quarter of the font size from the
                    ' point along the mark heading; ShapeSize 4 and FontSize 2 put it 2 + 0.5 =
                    ' 2.5 units away.
                    Dim LabelLocation As Point3D = Geometry.RangeBearing(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint.ENToPoint3D, Points.ShapeSize / 2 + Points.FontSize / 4, LabelTextHeading)
                    WpLabel.Position = New Vector3(LabelLocation.X, LabelLocation.Y, 0)
                    WpLabel.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                    WpLabel.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                    WpLabel.Height = Points.FontSize
                    ' Route labels use a fixed width factor of 1 and Font3, unlike track labels,
                    ' which take a width-to-height ratio.
                    WpLabel.WidthFactor = 1
                    ' The text can span several lines, holding the point's name and the extra
                    ' information when the style enables it.
                    WpLabel.Value = FormatRoutePointInformations(RotteLine.ComputedSegments.Item(SegmentIndex).StartPoint, Points)
                    WpLabel.Rotation = HeadingDegree
                    WpLabel.Style = Font3
                    DxfEntities.Add(WpLabel)

                    'Symbols and label only if intermediate segment vertex point is arc
                    If RotteLine.ComputedSegments.Item(SegmentIndex).IsLine = False Then
                        '****---- Vertex Point Marker ----****
                        If Points.IsShapeAlign = True Then
                            'Calculates mark and label alignment
                            LabelTextHeading = Angles.AngleFit2Pi(RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint.ForwardGridKP, JakRoute.Route.DistanceType.ForwardGridKP).Heading - Math.PI / 2)
                            ' The centre point heading is the route heading at the KP stored on
                            ' the segment's CenterPoint, turned back by π/2.
                            HeadingDegree = Angles.RadDeg(LabelTextHeading)
                        Else
                            'Symbols don't have a continous direction default gets applied
                            LabelTextHeading = 0
                            HeadingDegree = 0
                        End If

                        'Create Center Point Mark
                        Dim CenterShape As New List(Of EntityObject)
                        Select Case Points.ShapeType
                            Case FlagTpProperties.MarkType.Circle
                                CenterShape = GetCircleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Square
                                CenterShape = GetSquareMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Triangle
                                CenterShape = GetTriangleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint.ENToPoint3D, LabelTextHeading, Points)
                        End Select
                        For Each Entity In CenterShape
                            Entity.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                            Entity.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                            DxfEntities.Add(Entity)
                        Next

                        'Create Center Point Label
                        Dim CtLabel As New netDxf.Entities.Text
                        Dim CenterLabelLocation As Point3D = Geometry.RangeBearing(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint.ENToPoint3D, Points.ShapeSize / 2 + Points.FontSize / 4, LabelTextHeading)
                        CtLabel.Position = New Vector3(CenterLabelLocation.X, CenterLabelLocation.Y, 0)
                        CtLabel.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        CtLabel.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                        CtLabel.Height = Points.FontSize
                        CtLabel.WidthFactor = 1
                        CtLabel.Value = FormatRoutePointInformations(RotteLine.ComputedSegments.Item(SegmentIndex).CenterPoint, Points)
                        CtLabel.Rotation = HeadingDegree
                        CtLabel.Style = Font3
                        DxfEntities.Add(CtLabel)

                        '****---- Circle Curve Mark and Label ----****

                        'Create Curve Mark
                        Dim CurveShape As New List(Of EntityObject)
                        ' The vertex mark and its label reuse the LabelTextHeading and
                        ' HeadingDegree computed for the centre point, since nothing recomputes
                        ' them between the two.
                        Select Case Points.ShapeType
                            Case FlagTpProperties.MarkType.Circle
                                CurveShape = GetCircleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).VertexPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Square
                                CurveShape = GetSquareMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).VertexPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Triangle
                                CurveShape = GetTriangleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).VertexPoint.ENToPoint3D, LabelTextHeading, Points)
                        End Select
                        For Each Entity In CurveShape
                            Entity.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                            Entity.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                            DxfEntities.Add(Entity)
                        Next

                        'Create Curve Label
                        Dim VxLabel As New netDxf.Entities.Text
                        Dim VxLabelLocation As Point3D = Geometry.RangeBearing(RotteLine.ComputedSegments.Item(SegmentIndex).VertexPoint.ENToPoint3D, Points.ShapeSize / 2 + Points.FontSize / 4, LabelTextHeading)
                        VxLabel.Position = New Vector3(VxLabelLocation.X, VxLabelLocation.Y, 0)
                        VxLabel.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        VxLabel.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                        VxLabel.Height = Points.FontSize
                        VxLabel.WidthFactor = 1
                        VxLabel.Value = FormatRoutePointInformations(RotteLine.ComputedSegments.Item(SegmentIndex).VertexPoint, Points)
                        VxLabel.Rotation = HeadingDegree
                        VxLabel.Style = Font3
                        DxfEntities.Add(VxLabel)

                    End If

                    '****---- Route end point mark used only in last segment ----****
                    If SegmentIndex = RotteLine.SegmentCount - 1 Then

                        '****---- End Point Marker ----****
                        If Points.IsShapeAlign = True Then
                            'Calculates mark and label alignment
                            LabelTextHeading = Angles.AngleFit2Pi(RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint.ForwardGridKP, JakRoute.Route.DistanceType.ForwardGridKP).Heading - Math.PI / 2)
                            ' The heading at the route end comes from the EndPoint forward grid KP
                            ' of the last segment.
                            HeadingDegree = Angles.RadDeg(LabelTextHeading)
                        Else
                            'Symbols don't have a continous direction default gets applied
                            LabelTextHeading = 0
                            HeadingDegree = 0
                        End If

                        'Create End Point Mark
                        Dim EndShape As New List(Of EntityObject)
                        Select Case Points.ShapeType
                            Case FlagTpProperties.MarkType.Circle
                                EndShape = GetCircleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Square
                                EndShape = GetSquareMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint.ENToPoint3D, LabelTextHeading, Points)
                            Case FlagTpProperties.MarkType.Triangle
                                EndShape = GetTriangleMarkEntities(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint.ENToPoint3D, LabelTextHeading, Points)
                        End Select
                        For Each Entity In EndShape
                            Entity.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                            Entity.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                            DxfEntities.Add(Entity)
                        Next

                        'Create End Point Label
                        Dim EndLabel As New netDxf.Entities.Text
                        ' Same anchor offset rule as the start point label, measured from the end
                        ' point.
                        Dim EndLabelLocation As Point3D = Geometry.RangeBearing(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint.ENToPoint3D, Points.ShapeSize / 2 + Points.FontSize / 4, LabelTextHeading)
                        EndLabel.Position = New Vector3(EndLabelLocation.X, EndLabelLocation.Y, 0)
                        EndLabel.Layer = New netDxf.Tables.Layer(RotteLine.Name)
                        EndLabel.Color = New AciColor(Points.PointColor.R, Points.PointColor.G, Points.PointColor.B)
                        EndLabel.Height = Points.FontSize
                        EndLabel.WidthFactor = 1
                        EndLabel.Value = FormatRoutePointInformations(RotteLine.ComputedSegments.Item(SegmentIndex).EndPoint, Points)
                        EndLabel.Rotation = HeadingDegree
                        EndLabel.Style = Font3
                        DxfEntities.Add(EndLabel)

                    End If

                Next
            Next
        End If

        ' Forward grid flags: each route gets a dedicated layer, then a flag every
        ' GridKPsFwd.Interval units from 0, plus one more at the route end.
        If ExportSettings.ExportStyle.IsForwardGridFlagEnabled = True Then
            For Each RouteDoc As Xml.Linq.XDocument In ExportSettings.RouteFiles
                Dim RotteLine As New JakRoute.Route(RouteDoc.ToString)
                'Create label rotte/data list
                Dim KPToFlag As New JakRoute.RoutePoint
                'Add total layer of Grid KPs
                DxfLayers.Add(New Layer(RotteLine.Name & " Forward grid KPs"))
                Dim Shape As List(Of EntityObject)
                'Create Forward Grid KP Flags
                For i As Integer = 0 To CInt(Math.Floor(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardGridKP)) Step GridKPsFwd.Interval
                    ' The bound is the floored final EndPoint.ForwardGridKP as an Integer, so an
                    ' end KP of 2350 with Interval 500 flags 0, 500, 1000, 1500 and 2000. The loop
                    ' needs an Interval of at least 1 and at least one computed segment. Each
                    ' lookup returns the route point whose position, heading and KP values feed
                    ' the flag.
                    KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(i, JakRoute.Route.DistanceType.ForwardGridKP)
                    Shape = New List(Of EntityObject)
                    Shape = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ForwardGridKP, GridKPsFwd)
                    For Each Shapeentity As EntityObject In Shape
                        ' Each flag part goes on the forward grid layer and takes FlagColor.
                        Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Forward grid KPs")
                        Shapeentity.Color = New AciColor(GridKPsFwd.FlagColor.R, GridKPsFwd.FlagColor.G, GridKPsFwd.FlagColor.B)
                        DxfEntities.Add(Shapeentity)
                    Next
                Next
                'Add last KP flag after routes end
                KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardGridKP, JakRoute.Route.DistanceType.ForwardGridKP)
                Dim Shape2 As New List(Of EntityObject)
                Shape2 = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ForwardGridKP, GridKPsFwd)
                For Each Shapeentity As EntityObject In Shape2
                    Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Forward grid KPs")
                    Shapeentity.Color = New AciColor(GridKPsFwd.FlagColor.R, GridKPsFwd.FlagColor.G, GridKPsFwd.FlagColor.B)
                    DxfEntities.Add(Shapeentity)
                Next
            Next
        End If

        ' Reverse grid flags follow the forward ones, but each distance is looked up as a reverse
        ' grid KP and the heading is turned by π before the flag is built.
        If ExportSettings.ExportStyle.IsReverseGridFlagEnabled = True Then
            For Each RouteDoc As Xml.Linq.XDocument In ExportSettings.RouteFiles
                Dim RotteLine As New JakRoute.Route(RouteDoc.ToString)
                'Create label rotte/data list
                Dim KPToFlag As New JakRoute.RoutePoint
                'Add total layer of Grid KPs
                DxfLayers.Add(New Layer(RotteLine.Name & " Reverse grid KPs"))
                Dim Shape As List(Of EntityObject)
                'Create Reverse Grid KP Flags
                For i As Integer = 0 To CInt(Math.Floor(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardGridKP)) Step GridKPsRev.Interval
                    ' The loop bound still comes from the forward grid KP of the route end, while
                    ' each value i is resolved as a reverse grid distance.
                    KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(i, JakRoute.Route.DistanceType.ReverseGridKP)
                    ' Adding π reverses the direction, so with Side Right a reverse flag sticks
                    ' out on the opposite side of the route from a forward flag at the same place.
                    KPToFlag.Heading = Angles.AngleFit2Pi(KPToFlag.Heading + Math.PI)
                    Shape = New List(Of EntityObject)
                    Shape = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ReverseGridKP, GridKPsRev)
                    For Each Shapeentity As EntityObject In Shape
                        Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Reverse grid KPs")
                        Shapeentity.Color = New AciColor(GridKPsRev.FlagColor.R, GridKPsRev.FlagColor.G, GridKPsRev.FlagColor.B)
                        DxfEntities.Add(Shapeentity)
                    Next
                Next
                'Add last KP flag after routes end
                KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardGridKP, JakRoute.Route.DistanceType.ReverseGridKP)
                KPToFlag.Heading = Angles.AngleFit2Pi(KPToFlag.Heading + Math.PI)
                Dim Shape2 As New List(Of EntityObject)
                Shape2 = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ReverseGridKP, GridKPsRev)
                For Each Shapeentity As EntityObject In Shape2
                    Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Reverse grid KPs")
                    Shapeentity.Color = New AciColor(GridKPsRev.FlagColor.R, GridKPsRev.FlagColor.G, GridKPsRev.FlagColor.B)
                    DxfEntities.Add(Shapeentity)
                Next
            Next
        End If

        ' Ellipsoid flags are made only for routes that report LoadingStatus.Completed; other
        ' routes get no ellipsoid layer and no flags.
        If ExportSettings.ExportStyle.IsForwardEllipsoidFlagEnabled = True Then
            For Each RouteDoc As Xml.Linq.XDocument In ExportSettings.RouteFiles
                Dim RotteLine As New JakRoute.Route(RouteDoc.ToString)
                'Create label rotte/data list
                Dim KPToFlag As New JakRoute.RoutePoint
                'Add total layer of Grid KPs
                If RotteLine.IsRouteLoaded = JakRoute.Route.LoadingStatus.Completed Then
                    DxfLayers.Add(New Layer(RotteLine.Name & " Forward ellipsoidical KPs"))
                    Dim Shape As List(Of EntityObject)
                    'Create Forward Ellipsoidal KP Flags
                    For i As Integer = 0 To CInt(Math.Floor(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardEllipsoidKP)) Step EllipsoidKPFwd.Interval
                        ' The loop bound and the end flag both use ForwardEllipsoidKP of the last
                        ' segment's end point.
                        KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(i, JakRoute.Route.DistanceType.ForwardEllipsoidKP)
                        Shape = New List(Of EntityObject)
                        Shape = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ForwardEllipsoidKP, EllipsoidKPFwd)
                        For Each Shapeentity As EntityObject In Shape
                            Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Forward ellipsoidical KPs")
                            Shapeentity.Color = New AciColor(EllipsoidKPFwd.FlagColor.R, EllipsoidKPFwd.FlagColor.G, EllipsoidKPFwd.FlagColor.B)
                            DxfEntities.Add(Shapeentity)
                        Next
                    Next
                    'Add last KP flag after routes end
                    KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardEllipsoidKP, JakRoute.Route.DistanceType.ForwardEllipsoidKP)
                    Dim Shape2 As New List(Of EntityObject)
                    Shape2 = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ForwardEllipsoidKP, EllipsoidKPFwd)
                    For Each Shapeentity As EntityObject In Shape2
                        Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Forward ellipsoidical KPs")
                        Shapeentity.Color = New AciColor(EllipsoidKPFwd.FlagColor.R, EllipsoidKPFwd.FlagColor.G, EllipsoidKPFwd.FlagColor.B)
                        DxfEntities.Add(Shapeentity)
                    Next
                End If
            Next
        End If

        If ExportSettings.ExportStyle.IsReverseEllipsoidFlagEnabled = True Then
            For Each RouteDoc As Xml.Linq.XDocument In ExportSettings.RouteFiles
                Dim RotteLine As New JakRoute.Route(RouteDoc.ToString)
                'Create label rotte/data list
                Dim KPToFlag As New JakRoute.RoutePoint
                'Add total layer of Grid KPs
                If RotteLine.IsRouteLoaded = JakRoute.Route.LoadingStatus.Completed Then
                    DxfLayers.Add(New Layer(RotteLine.Name & " Reverse ellipsoidical KPs"))
                    Dim Shape As List(Of EntityObject)
                    'Create Reverse Ellipsoidal KP Flags
                    For i As Integer = 0 To CInt(Math.Floor(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardEllipsoidKP)) Step EllipsoidKPRev.Interval
                        ' The reverse ellipsoid loop also takes its bound from ForwardEllipsoidKP,
                        ' resolves each value as ReverseEllipsoidKP and turns the heading by π, as
                        ' the reverse grid flags do.
                        KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(i, JakRoute.Route.DistanceType.ReverseEllipsoidKP)
                        KPToFlag.Heading = Angles.AngleFit2Pi(KPToFlag.Heading + Math.PI)
                        Shape = New List(Of EntityObject)
                        Shape = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ReverseEllipsoidKP, EllipsoidKPRev)
                        For Each Shapeentity As EntityObject In Shape
                            Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Reverse ellipsoidical KPs")
                            Shapeentity.Color = New AciColor(EllipsoidKPRev.FlagColor.R, EllipsoidKPRev.FlagColor.G, EllipsoidKPRev.FlagColor.B)
                            DxfEntities.Add(Shapeentity)
                        Next
                    Next
                    'Add last KP flag after routes end
                    KPToFlag = RotteLine.GetRoutePointFromProgressiveDistance(RotteLine.ComputedSegments.Item(RotteLine.ComputedSegments.Count - 1).EndPoint.ForwardEllipsoidKP, JakRoute.Route.DistanceType.ReverseEllipsoidKP)
                    KPToFlag.Heading = Angles.AngleFit2Pi(KPToFlag.Heading + Math.PI)
                    Dim Shape2 As New List(Of EntityObject)
                    Shape2 = GetKpFlagEntities(KPToFlag, JakRoute.Route.DistanceType.ReverseEllipsoidKP, EllipsoidKPRev)
                    For Each Shapeentity As EntityObject In Shape2
                        Shapeentity.Layer = New netDxf.Tables.Layer(RotteLine.Name & " Reverse ellipsoidical KPs")
                        Shapeentity.Color = New AciColor(EllipsoidKPRev.FlagColor.R, EllipsoidKPRev.FlagColor.G, EllipsoidKPRev.FlagColor.B)
                        DxfEntities.Add(Shapeentity)
                    Next
                End If
            Next
        End If

        'Create dxf dcument and set header properties
        Dim Dxf As New netDxf.DxfDocument()
        ' Drawing units are metres; angles are decimal degrees shown with 8 decimals, and lengths
        ' are shown with 4 decimals.
        Dxf.DrawingVariables.InsUnits = netDxf.Units.DrawingUnits.Meters
        ' Fixed application name stored as the last-saved-by header value.
        Dxf.DrawingVariables.LastSavedBy = "NavManager"
        ' Creation time is the local clock at build time; it is set again with a fresh Date.Now a
        ' few lines below.
        Dxf.DrawingVariables.TdCreate = Date.Now
        Dxf.DrawingVariables.AUprec = 8
        Dxf.DrawingVariables.LUprec = 4
        Dxf.DrawingVariables.AUnits = netDxf.Units.AngleUnitType.DecimalDegrees
        Dxf.DrawingVariables.TdCreate = Date.Now

        'Add custom fonts to dxf's font collection
        For Each Style In DxfTextStyles
            ' Styles are registered under the names they were created with, before any layer or
            ' entity is added.
            Dxf.TextStyles.Add(Style)
        Next

        ' Layers follow the styles, and after them all collected entities go to AddEntity in one
        ' call, in the order they were produced: track items, route geometry and marks, then the
        ' flags.
        For Each layeritem As Layer In DxfLayers
            Dxf.Layers.Add(layeritem)
        Next

        'Add entities collection to dxf object
        Dxf.AddEntity(DxfEntities)

        ' The document is returned unsaved; writing it out is up to the caller.
        Return Dxf

    End Function

    ''' <summary>
    ''' Circle mark: a circle of diameter ShapeSize with two crossing diagonals that reach past it.
    ''' The diagonal ends lie ShapeSize·sin 45° from the point at Angle ±45° and ±135°, so with
    ''' ShapeSize 2 the circle radius is 1 and each end is about 1.414 away. All parts are flat at Z
    ''' = 0, and the list holds the two lines, then the circle.
    ''' </summary>
    Private Function GetCircleMarkEntities(ByVal BasePoint As Point3D, ByVal Angle As Double, Style As FlagTpProperties) As List(Of EntityObject)

        Dim Ln1 As New netDxf.Entities.Line
        Dim Ln2 As New netDxf.Entities.Line

        Dim CircleShape As New netDxf.Entities.Circle
        Dim TrianglePt1 As New Point3D
        Dim TrianglePt2 As New Point3D
        Dim TrianglePt3 As New Point3D
        Dim TrianglePt4 As New Point3D
        Dim CircleCt As New Point3D

        'Line one end point
        TrianglePt1 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle + Angles.DegRad(45)))
        'Line one start point
        TrianglePt2 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle + Angles.DegRad(135)))
        'Line two end point
        TrianglePt3 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle - Angles.DegRad(135)))
        'Line two start point
        TrianglePt4 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle - Angles.DegRad(45)))
        'Circle and label center point
        CircleCt = BasePoint

        'Assembling line one
        Ln1.StartPoint = New Vector3(TrianglePt1.X, TrianglePt1.Y, 0#)
        ' Line one joins +45° to −135° and line two joins +135° to −45°, so each passes through
        ' BasePoint.
        Ln1.EndPoint = New Vector3(TrianglePt3.X, TrianglePt3.Y, 0#)

        'Assembling line two
        Ln2.StartPoint = New Vector3(TrianglePt2.X, TrianglePt2.Y, 0#)
        Ln2.EndPoint = New Vector3(TrianglePt4.X, TrianglePt4.Y, 0#)

        'Assembling circle
        CircleShape.Center = New Vector3(CircleCt.X, CircleCt.Y, 0#)
        CircleShape.Radius = Style.ShapeSize / 2

        Dim resList As New List(Of EntityObject)
        resList.Add(Ln1)
        resList.Add(Ln2)
        resList.Add(CircleShape)

        Return resList
    End Function
    ''' <summary>
    ''' Square mark: corners lie ShapeSize / 2 from the point at Angle, +90°, +180° and −90°, so its
    ''' diagonals run along and across the heading. Two crossing lines at ±45° and ±135° reach
    ''' ShapeSize·sin 45° out; with ShapeSize 2 the corners are 1 away and the cross ends about
    ''' 1.414 away, beyond the square's edges.
    ''' </summary>
    Private Function GetSquareMarkEntities(ByVal BasePoint As Point3D, ByVal Angle As Double, Style As FlagTpProperties) As List(Of EntityObject)

        Dim Ln1 As New netDxf.Entities.Line
        Dim Ln2 As New netDxf.Entities.Line

        Dim SquareShape As New netDxf.Entities.Polyline
        Dim TrianglePt1 As New Point3D
        Dim TrianglePt2 As New Point3D
        Dim TrianglePt3 As New Point3D
        Dim TrianglePt4 As New Point3D
        Dim TrianglePt5 As New Point3D
        Dim TrianglePt6 As New Point3D
        Dim TrianglePt7 As New Point3D
        Dim TrianglePt8 As New Point3D

        'Poin One
        TrianglePt1 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angle)
        'Poin Two
        TrianglePt2 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle + Angles.DegRad(90)))
        'Poin three
        TrianglePt3 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle + Angles.DegRad(180)))
        'Poin four
        TrianglePt4 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle - Angles.DegRad(90)))
        'Line One End point
        TrianglePt5 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle + Angles.DegRad(45)))
        'Line One start Point
        TrianglePt6 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle - Angles.DegRad(135)))
        'Line Two End point
        TrianglePt7 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle - Angles.DegRad(45)))
        'Line Two Start Point
        TrianglePt8 = Geometry.RangeBearing(BasePoint, Style.ShapeSize * Math.Sin(Angles.DegRad(45)), Angles.AngleFit2Pi(Angle + Angles.DegRad(135)))

        ' Line one runs from +45° to −135° and line two from −45° to +135°, both through
        ' BasePoint.
        Ln1.StartPoint = New Vector3(TrianglePt5.X, TrianglePt5.Y, 0#)
        Ln1.EndPoint = New Vector3(TrianglePt6.X, TrianglePt6.Y, 0#)

        Ln2.StartPoint = New Vector3(TrianglePt7.X, TrianglePt7.Y, 0#)
        Ln2.EndPoint = New Vector3(TrianglePt8.X, TrianglePt8.Y, 0#)

        ' The outline is closed by repeating the first corner as a fifth vertex; IsClosed is never
        ' set.
        SquareShape.Vertexes.Add(New PolylineVertex(TrianglePt1.X, TrianglePt1.Y, 0#))
        SquareShape.Vertexes.Add(New PolylineVertex(TrianglePt2.X, TrianglePt2.Y, 0#))
        SquareShape.Vertexes.Add(New PolylineVertex(TrianglePt3.X, TrianglePt3.Y, 0#))
        SquareShape.Vertexes.Add(New PolylineVertex(TrianglePt4.X, TrianglePt4.Y, 0#))
        SquareShape.Vertexes.Add(New PolylineVertex(TrianglePt1.X, TrianglePt1.Y, 0#))

        Dim resList As New List(Of EntityObject)
        resList.Add(Ln1)
        resList.Add(Ln2)
        resList.Add(SquareShape)

        Return resList

    End Function
    ''' <summary>
    ''' Triangle mark: an equilateral triangle with corners ShapeSize / 2 from the point at Angle
    ''' and ±120°, plus three polylines that each run from a corner through BasePoint to the point
    ''' opposite it (−60°, +60° and 180°). With ShapeSize 2 the corners are 1 away, and each inner
    ''' stroke is 2 long and crosses the opposite side at its midpoint, 0.5 from the centre.
    ''' </summary>
    Private Function GetTriangleMarkEntities(ByVal BasePoint As Point3D, ByVal Angle As Double, Style As FlagTpProperties) As List(Of EntityObject)

        Dim TriangleShape1 As New netDxf.Entities.Polyline
        Dim TriangleShape2 As New netDxf.Entities.Polyline
        Dim TriangleShape3 As New netDxf.Entities.Polyline
        Dim TriangleShape4 As New netDxf.Entities.Polyline

        Dim TrianglePt1 As New Point3D
        Dim TrianglePt2 As New Point3D
        Dim TrianglePt3 As New Point3D
        Dim TrianglePt4 As New Point3D
        Dim TrianglePt5 As New Point3D
        Dim TrianglePt6 As New Point3D

        'Poin One
        TrianglePt1 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angle)
        'Poin Two
        TrianglePt2 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle + Angles.DegRad(120)))
        'Poin three
        TrianglePt3 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle - Angles.DegRad(120)))
        'Poin four
        TrianglePt4 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle - Angles.DegRad(60)))
        'Poin five
        TrianglePt5 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle + Angles.DegRad(60)))
        'Poin six
        TrianglePt6 = Geometry.RangeBearing(BasePoint, Style.ShapeSize / 2, Angles.AngleFit2Pi(Angle + Angles.DegRad(180)))


        ' The outline repeats its first corner to close the triangle.
        TriangleShape1.Vertexes.Add(New PolylineVertex(TrianglePt1.X, TrianglePt1.Y, 0#))
        TriangleShape1.Vertexes.Add(New PolylineVertex(TrianglePt2.X, TrianglePt2.Y, 0#))
        TriangleShape1.Vertexes.Add(New PolylineVertex(TrianglePt3.X, TrianglePt3.Y, 0#))
        TriangleShape1.Vertexes.Add(New PolylineVertex(TrianglePt1.X, TrianglePt1.Y, 0#))

        TriangleShape2.Vertexes.Add(New PolylineVertex(TrianglePt2.X, TrianglePt2.Y, 0#))
        TriangleShape2.Vertexes.Add(New PolylineVertex(BasePoint.X, BasePoint.Y, 0#))
        TriangleShape2.Vertexes.Add(New PolylineVertex(TrianglePt4.X, TrianglePt4.Y, 0#))

        TriangleShape3.Vertexes.Add(New PolylineVertex(TrianglePt3.X, TrianglePt3.Y, 0#))
        TriangleShape3.Vertexes.Add(New PolylineVertex(BasePoint.X, BasePoint.Y, 0#))
        TriangleShape3.Vertexes.Add(New PolylineVertex(TrianglePt5.X, TrianglePt5.Y, 0#))

        TriangleShape4.Vertexes.Add(New PolylineVertex(TrianglePt1.X, TrianglePt1.Y, 0#))
        TriangleShape4.Vertexes.Add(New PolylineVertex(BasePoint.X, BasePoint.Y, 0#))
        TriangleShape4.Vertexes.Add(New PolylineVertex(TrianglePt6.X, TrianglePt6.Y, 0#))

        Dim resList As New List(Of EntityObject)
        ' The list holds the outline first, then the three strokes; the caller sets layer and
        ' colour on each.
        resList.Add(TriangleShape1)
        resList.Add(TriangleShape2)
        resList.Add(TriangleShape3)
        resList.Add(TriangleShape4)

        Return resList
    End Function
    Private Function FormatRoutePointInformations(BasePoint As JakRoute.RoutePoint, Style As FlagTpProperties) As String

        ' A finite ReverseEllipsoidKP is taken as the sign that geographic data exists, and it
        ' gates both the latitude/longitude line and the ellipsoid KP line.
        Dim HasReverseKP As Boolean = Values.IsFinite(BasePoint.ReverseEllipsoidKP)

        'Name
        FormatRoutePointInformations = BasePoint.Name

        ' With IsInfoEnable off, the text is the point's name alone; with it on, the extra lines
        ' are joined with vbLf, and the result builds up in the function-name return variable.
        If Style.IsInfoEnable = True Then
            'Coordinates
            FormatRoutePointInformations &= vbLf & Formattings.FormatNumber(BasePoint.Easting, Style.MetricDecimals) & "mE "
            ' Easting and northing share one line, each with MetricDecimals and an mE or mN
            ' suffix.
            FormatRoutePointInformations &= Formattings.FormatNumber(BasePoint.Northing, Style.MetricDecimals) & "mN"
            'WGS84 Position
            If HasReverseKP = True Then
                ' Latitude and longitude go through FormatDMS with the style's degree format, sign
                ' and decimals; the last argument is True for latitude and False for longitude.
                FormatRoutePointInformations &= vbLf & Formattings.FormatDMS(BasePoint.Latitude, Style.DegreeFormat, Style.DegreeSign, Style.DegreeDecimals, True) & " "
                FormatRoutePointInformations &= Formattings.FormatDMS(BasePoint.Longitude, Style.DegreeFormat, Style.DegreeSign, Style.DegreeDecimals, False)
            End If
            'KPs no rounding
            FormatRoutePointInformations &= vbLf & "Forward Grid KP:" & Formattings.FormatNumber(BasePoint.ForwardGridKP / 1000, 3)
            ' KPs are divided by 1000 and use a fixed 3 decimals, whatever the style's decimal
            ' settings, so a forward grid KP of 12345.6 reaches FormatNumber as 12.3456.
            FormatRoutePointInformations &= " Reverse Grid KP:" & Formattings.FormatNumber(BasePoint.ReverseGridKP / 1000, 3)
            'Ellipsoid KPs no rounding
            If HasReverseKP = True Then
                ' Ellipsoid KPs follow the same rule of dividing by 1000 with 3 decimals, on their
                ' own line.
                FormatRoutePointInformations &= vbLf & "Forward Ellipsoid KP:" & Formattings.FormatNumber(BasePoint.ForwardEllipsoidKP / 1000, 3)
                FormatRoutePointInformations &= " Reverse Ellipsoid KP:" & Formattings.FormatNumber(BasePoint.ReverseEllipsoidKP / 1000, 3)
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds one KP flag: an attachment line running sideways from the route point by Offset, a
    ''' label with the KP value, and an ellipse, diamond or rectangle around that label. The label
    ''' centre sits Offset plus half of the shape's extent along the attachment direction, so the
    ''' shape's near edge meets the end of the line. Parts come back without layer or colour.
    ''' </summary>
    Private Function GetKpFlagEntities(BasePoint As JakRoute.RoutePoint, DistanceType As JakRoute.Route.DistanceType, Style As FlagKpProperties) As List(Of EntityObject)
        ' A new text style named after the KP kind, such as ForwardGridKPFlagStyle, is made on
        ' every call, using the font of this flag kind.
        Dim Font As New TextStyle(DistanceType.ToString & "FlagStyle", Style.FontName & ".ttf")

        Dim TdFlagAttack As New Line
        Dim TdFlagContour As New Polyline
        Dim TdFlagEllipse As New Ellipse
        Dim TdFlagLabel As New Text
        Dim FlagEntities As New List(Of EntityObject)
        Dim FlagOrigin As New Point3D
        Dim FlagAttack As New Point3D
        Dim ShapeVt1 As New Point3D
        Dim ShapeVt2 As New Point3D
        Dim ShapeVt3 As New Point3D
        Dim ShapeVt4 As New Point3D
        Dim ShapeCt As New Point3D
        Dim FlagHeading As Double

        'Calculates start heading and KP label angular offset wrt flag heading
        If Style.Side = FlagKpProperties.Sides.Right Then
            ' Side picks which perpendicular of the route heading the flag sticks out on: +90° for
            ' Right and −90° for any other value.
            FlagHeading = Angles.AngleFit2Pi(BasePoint.Heading + Angles.DegRad(90))
        Else
            FlagHeading = Angles.AngleFit2Pi(BasePoint.Heading - Angles.DegRad(90))
        End If

        'PRIMITIIVES DEFINITIONS
        '-Calculates connection entinies position on route
        FlagOrigin = BasePoint.ENToPoint3D

        '-Calculates attachment point
        FlagAttack = Geometry.RangeBearing(FlagOrigin, Style.Offset, FlagHeading)
        ' The attachment line runs from the route point to the spot Offset away along FlagHeading,
        ' flat at Z = 0.
        TdFlagAttack.StartPoint = New Vector3(FlagOrigin.X, FlagOrigin.Y, 0)
        TdFlagAttack.EndPoint = New Vector3(FlagAttack.X, FlagAttack.Y, 0)

        'Add attack line to collections
        FlagEntities.Add(TdFlagAttack)

        'Calculates theoretical flag shape vertexes (0 deg rotation)
        Dim LabelReHeading As Double
        Dim LabelReRange As Double
        ' Rotation sets the label and shape angle relative to FlagHeading, and the half extent
        ' that lies along it. Zero and any unknown value use +270° with half ShapeHeight, Left
        ' uses 0° with half ShapeWidth, Upside uses +90° with half height, and Right uses +180°
        ' with half width. With Offset 10, ShapeHeight 4 and Rotation Zero the label centre is 12
        ' from the route point.
        Select Case Style.Rotation
            Case FlagKpProperties.FlagRotations.Zero
                LabelReHeading = Angles.AngleFit2Pi(FlagHeading + Math.PI * 3 / 2)
                LabelReRange = Style.Offset + Style.ShapeHeight / 2
            Case FlagKpProperties.FlagRotations.Left
                LabelReHeading = Angles.AngleFit2Pi(FlagHeading)
                LabelReRange = Style.Offset + Style.ShapeWidth / 2
            Case FlagKpProperties.FlagRotations.Upside
                LabelReHeading = Angles.AngleFit2Pi(FlagHeading + Math.PI / 2)
                LabelReRange = Style.Offset + Style.ShapeHeight / 2
            Case FlagKpProperties.FlagRotations.Right
                LabelReHeading = Angles.AngleFit2Pi(FlagHeading + Math.PI)
                LabelReRange = Style.Offset + Style.ShapeWidth / 2
            Case Else
                LabelReHeading = Angles.AngleFit2Pi(FlagHeading + Math.PI * 3 / 2)
                LabelReRange = Style.Offset + Style.ShapeHeight / 2
        End Select

        '-Assembles flag label text
        Select Case DistanceType
            ' The value shown is the KP of the requested kind divided by 1000 and formatted with
            ' the style's Decimals, so 1500 reaches FormatNumber as 1.5.
            Case JakRoute.Route.DistanceType.ForwardGridKP
                TdFlagLabel.Value = Formattings.FormatNumber(BasePoint.ForwardGridKP / 1000, Style.Decimals)
            Case JakRoute.Route.DistanceType.ReverseGridKP
                TdFlagLabel.Value = Formattings.FormatNumber(BasePoint.ReverseGridKP / 1000, Style.Decimals)
            Case JakRoute.Route.DistanceType.ForwardEllipsoidKP
                TdFlagLabel.Value = Formattings.FormatNumber(BasePoint.ForwardEllipsoidKP / 1000, Style.Decimals)
            Case JakRoute.Route.DistanceType.ReverseEllipsoidKP
                TdFlagLabel.Value = Formattings.FormatNumber(BasePoint.ReverseEllipsoidKP / 1000, Style.Decimals)
        End Select

        'Assembles flag label
        ShapeCt = Geometry.RangeBearing(BasePoint.ENToPoint3D, LabelReRange, FlagHeading)
        ' The centre is measured from the route point, not from the end of the attachment line,
        ' and it doubles as the shape centre.
        TdFlagLabel.Position = New Vector3(ShapeCt.X, ShapeCt.Y, 0)
        TdFlagLabel.Height = Style.FontSize
        TdFlagLabel.WidthFactor = 1
        ' MiddleCenter makes the text centre coincide with ShapeCt, so the shape drawn around it
        ' is centred on the label.
        TdFlagLabel.Alignment = netDxf.Entities.TextAlignment.MiddleCenter
        TdFlagLabel.Rotation = Angles.RadDeg(LabelReHeading)
        TdFlagLabel.Style = Font

        'Add label line to collections
        FlagEntities.Add(TdFlagLabel)

        'Assembles flag shape
        Select Case Style.ShapeType

            Case FlagKpProperties.FlagType.Ellipse
                TdFlagEllipse.Center = New Vector3(ShapeCt.X, ShapeCt.Y, 0)
                ' The ellipse axes take ShapeWidth and ShapeHeight directly, and the ellipse is
                ' turned by the label angle in degrees.
                TdFlagEllipse.MajorAxis = Style.ShapeWidth
                TdFlagEllipse.MinorAxis = Style.ShapeHeight
                TdFlagEllipse.Rotation = Angles.RadDeg(LabelReHeading)

                'Add ellipse to collections
                FlagEntities.Add(TdFlagEllipse)

            Case FlagKpProperties.FlagType.Diamond
                ' Diamond tips sit half the width along the label direction and its opposite, and
                ' half the height across it; repeating the first tip closes the outline.
                ShapeVt1 = Geometry.RangeBearing(ShapeCt, Style.ShapeWidth / 2, LabelReHeading)
                ShapeVt2 = Geometry.RangeBearing(ShapeCt, Style.ShapeHeight / 2, Angles.AngleFit2Pi(LabelReHeading + Math.PI / 2))
                ShapeVt3 = Geometry.RangeBearing(ShapeCt, Style.ShapeWidth / 2, Angles.AngleFit2Pi(LabelReHeading + Math.PI))
                ShapeVt4 = Geometry.RangeBearing(ShapeCt, Style.ShapeHeight / 2, Angles.AngleFit2Pi(LabelReHeading + Math.PI + Math.PI / 2))

                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt1.X, ShapeVt1.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt2.X, ShapeVt2.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt3.X, ShapeVt3.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt4.X, ShapeVt4.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt1.X, ShapeVt1.Y, 0#))

                'Add contour to collections
                FlagEntities.Add(TdFlagContour)

            Case FlagKpProperties.FlagType.Square
                ' The rectangle is walked corner to corner: from the centre, half the width along
                ' the label direction and half the height at +90° give the first corner, then the
                ' path goes the full width back, the full height down and the full width forward.
                ' With ShapeWidth 6 and ShapeHeight 2 the corners are (3, 1), (−3, 1), (−3, −1)
                ' and (3, −1) in those axes, and a fifth vertex closes the outline.
                ShapeVt1 = Geometry.RangeBearing(ShapeCt, Style.ShapeWidth / 2, LabelReHeading)
                ShapeVt1 = Geometry.RangeBearing(ShapeVt1, Style.ShapeHeight / 2, Angles.AngleFit2Pi(LabelReHeading + Math.PI / 2))
                ShapeVt2 = Geometry.RangeBearing(ShapeVt1, Style.ShapeWidth, Angles.AngleFit2Pi(LabelReHeading + Math.PI))
                ShapeVt3 = Geometry.RangeBearing(ShapeVt2, Style.ShapeHeight, Angles.AngleFit2Pi(LabelReHeading + Math.PI + Math.PI / 2))
                ShapeVt4 = Geometry.RangeBearing(ShapeVt3, Style.ShapeWidth, Angles.AngleFit2Pi(LabelReHeading + Math.PI * 2))

                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt1.X, ShapeVt1.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt2.X, ShapeVt2.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt3.X, ShapeVt3.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt4.X, ShapeVt4.Y, 0#))
                TdFlagContour.Vertexes.Add(New PolylineVertex(ShapeVt1.X, ShapeVt1.Y, 0#))

                'Add contour to collections
                FlagEntities.Add(TdFlagContour)

        End Select

        ' The list holds the attachment line, the label and then the shape; no shape is added when
        ' ShapeType is none of the three handled kinds.
        Return FlagEntities

    End Function

End Class
