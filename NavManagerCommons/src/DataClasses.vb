' Reads and writes survey track lines as XML and keeps a list of points that can be restored
' later. A TrackLine holds its current points and a second list of original points; the XDocument
' constructor and ToXmlDocument use the same element names and formats, so a saved document loads
' back into the same values. Parsing never stops on bad text: unreadable numbers become NaN or 0
' and an unreadable time becomes the load time. RevertToOriginal rebuilds the current list from
' the originals. TrackPoint gives NaN defaults to measurements that were never set, and
' WorkListItem is a plain holder of four text values.
Imports System.Xml.Linq
Imports JakMathLib
Imports System.Windows

Public Class TrackLine
    Public Property Name As String = ""
    Public Property Points As New List(Of TrackPoint)
    ''' <summary>
    ''' Points that RevertToOriginal restores; it can be the very same list as Points, or a separate
    ''' list that holds the same TrackPoint objects.
    ''' </summary>
    Public Property OriginalPoints As List(Of TrackPoint)
    ''' <summary>
    ''' OriginalPoints starts as the Points list itself, so the points added to a new track are its
    ''' originals until the track is saved and loaded back.
    ''' </summary>
    Public Sub New()
        OriginalPoints = Points
    End Sub
    ''' <summary>
    ''' Builds a track from a document shaped like ToXmlDocument's output: a root with Name, Points
    ''' and an optional OriginalPoints, each list holding Point elements.
    ''' </summary>
    Public Sub New(value As XDocument)
        ' A separate list, so that later adds to or removals from Points leave the originals
        ' untouched, unlike the parameterless constructor.
        OriginalPoints = New List(Of TrackPoint)
        With value.Root
            'load the name
            Name = .Element("Name").Value
            'load the points
            With .Element("Points")
                ' Each Point needs all eight child elements, because .Value is read directly from
                ' each; only their text may be malformed, and each field then falls back on its
                ' own.
                For Each node In .Elements("Point")
                    Dim t As New TrackPoint
                    Dim tempdate As Date
                    ' Uses the same invariant pattern that ToXmlDocument writes, so saved times
                    ' round-trip to the millisecond; text that does not match gives the load time
                    ' instead.
                    If DateTime.TryParseExact(node.Element("Time").Value, "yyyyMMdd-HHmmss-fff", Globalization.CultureInfo.InvariantCulture, Nothing, tempdate) Then
                        t.Time = tempdate
                    Else
                        t.Time = Date.Now
                    End If
                    Dim tempint As Integer
                    ' Parsed with the current culture, unlike the doubles below; failure gives 0,
                    ' the same value a new TrackPoint starts with.
                    If Integer.TryParse(node.Element("EventNumber").Value, tempint) Then
                        t.EventNumber = tempint
                    Else
                        t.EventNumber = 0
                    End If
                    Dim tempDouble As Double
                    ' Invariant culture with NumberStyles.Float accepts "NaN", so a measurement
                    ' saved as unset loads back as NaN; unreadable text also becomes NaN.
                    If Double.TryParse(node.Element("MetricKP").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.MetricKP = tempDouble
                    Else
                        t.MetricKP = Double.NaN
                    End If
                    If Double.TryParse(node.Element("DCC").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.DCC = tempDouble
                    Else
                        t.DCC = Double.NaN
                    End If
                    If Double.TryParse(node.Element("Heading").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.Heading = tempDouble
                    Else
                        t.Heading = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishLayback").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishLayback = tempDouble
                    Else
                        t.FishLayback = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishOffset").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishOffset = tempDouble
                    Else
                        t.FishOffset = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishHeight").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishHeight = tempDouble
                    Else
                        t.FishHeight = Double.NaN
                    End If
                    Dim locString = node.Element("Position").Value
                    Dim locParts = locString.Split("|"c)
                    ' Expects exactly "X|Y|Z", such as "1.5|2|NaN", which gives X 1.5, Y 2 and Z
                    ' NaN; two or four parts fall to the Else branch.
                    If locParts.Count = 3 Then
                        If Double.TryParse(locParts(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.X = tempDouble
                        Else
                            t.Position.X = 0.0
                        End If
                        If Double.TryParse(locParts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.Y = tempDouble
                        Else
                            t.Position.Y = 0.0
                        End If
                        If Double.TryParse(locParts(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.Z = tempDouble
                        Else
                            ' X and Y fall back to 0.0 but Z falls back to NaN, so a missing
                            ' height can still be told apart from a real zero.
                            t.Position.Z = Double.NaN
                        End If
                    Else
                        ' Any part count other than three gives the same (0, 0, NaN) fallback as
                        ' three unreadable parts.
                        t.Position = New Point3D(0.0, 0.0, Double.NaN)
                    End If
                    Points.Add(t)
                Next
            End With
            ' Documents without this element load with originals equal to the loaded points.
            Dim originalPointsNode = .Element("OriginalPoints")
            If IsNothing(originalPointsNode) Then
                ' Adds the same TrackPoint objects to a separate list, so removing from Points
                ' keeps them, but changing a point's properties shows in both lists.
                For Each Tp In Points
                    OriginalPoints.Add(Tp)
                Next
            Else
                ' Same per-field parsing and fallbacks as the Points loop above; a change to one
                ' loop needs the same change in the other to keep both lists consistent.
                For Each node In originalPointsNode.Elements("Point")
                    Dim t As New TrackPoint
                    Dim tempdate As Date
                    If DateTime.TryParseExact(node.Element("Time").Value, "yyyyMMdd-HHmmss-fff", Globalization.CultureInfo.InvariantCulture, Nothing, tempdate) Then
                        t.Time = tempdate
                    Else
                        t.Time = Date.Now
                    End If
                    Dim tempint As Integer
                    If Integer.TryParse(node.Element("EventNumber").Value, tempint) Then
                        t.EventNumber = tempint
                    Else
                        t.EventNumber = 0
                    End If
                    Dim tempDouble As Double
                    If Double.TryParse(node.Element("MetricKP").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.MetricKP = tempDouble
                    Else
                        t.MetricKP = Double.NaN
                    End If
                    If Double.TryParse(node.Element("DCC").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.DCC = tempDouble
                    Else
                        t.DCC = Double.NaN
                    End If
                    If Double.TryParse(node.Element("Heading").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.Heading = tempDouble
                    Else
                        t.Heading = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishLayback").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishLayback = tempDouble
                    Else
                        t.FishLayback = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishOffset").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishOffset = tempDouble
                    Else
                        t.FishOffset = Double.NaN
                    End If
                    If Double.TryParse(node.Element("FishHeight").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                        t.FishHeight = tempDouble
                    Else
                        t.FishHeight = Double.NaN
                    End If
                    Dim locString = node.Element("Position").Value
                    Dim locParts = locString.Split("|"c)
                    If locParts.Count = 3 Then
                        If Double.TryParse(locParts(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.X = tempDouble
                        Else
                            t.Position.X = 0.0
                        End If
                        If Double.TryParse(locParts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.Y = tempDouble
                        Else
                            t.Position.Y = 0.0
                        End If
                        If Double.TryParse(locParts(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tempDouble) Then
                            t.Position.Z = tempDouble
                        Else
                            t.Position.Z = Double.NaN
                        End If
                    Else
                        t.Position = New Point3D(0.0, 0.0, Double.NaN)
                    End If
                    OriginalPoints.Add(t)
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes the document the XDocument constructor reads, with a UTF-8, standalone declaration
    ''' and Name, Points and OriginalPoints under a TrackLine root.
    ''' </summary>
    Public Function ToXmlDocument() As XDocument
        Dim ndoc As New XDocument
        ndoc.Declaration = New XDeclaration("1.0", "UTF-8", "yes")
        Dim tracklineNode As New XElement("TrackLine")
        tracklineNode.Add(New XElement("Name", Name))
        Dim pointsNode As New XElement("Points")
        For index = 0 To Points.Count - 1
            Dim pointNode As New XElement("Point")
            ' Invariant culture and the fixed pattern keep the text independent of the machine's
            ' regional settings, matching TryParseExact on load.
            pointNode.Add(New XElement("Time", Points(index).Time.ToString("yyyyMMdd-HHmmss-fff", Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("EventNumber", Points(index).EventNumber.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("MetricKP", Points(index).MetricKP.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("DCC", Points(index).DCC.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("Heading", Points(index).Heading.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishLayback", Points(index).FishLayback.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishOffset", Points(index).FishOffset.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishHeight", Points(index).FishHeight.ToString(Globalization.CultureInfo.InvariantCulture)))
            ' Joined with "|" in X, Y, Z order; a NaN coordinate is written as "NaN" and parses
            ' back to NaN.
            Dim positionString = Points(index).Position.X.ToString(Globalization.CultureInfo.InvariantCulture) & "|"
            positionString &= Points(index).Position.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "|"
            positionString &= Points(index).Position.Z.ToString(Globalization.CultureInfo.InvariantCulture)
            pointNode.Add(New XElement("Position", positionString))
            pointsNode.Add(pointNode)
        Next
        tracklineNode.Add(pointsNode)
        ' For a track made with the parameterless constructor, OriginalPoints is the Points list
        ' itself, so this section repeats the Points section exactly.
        Dim originalpointsNode As New XElement("OriginalPoints")
        For index = 0 To OriginalPoints.Count - 1
            Dim pointNode As New XElement("Point")
            pointNode.Add(New XElement("Time", OriginalPoints(index).Time.ToString("yyyyMMdd-HHmmss-fff", Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("EventNumber", OriginalPoints(index).EventNumber.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("MetricKP", OriginalPoints(index).MetricKP.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("DCC", OriginalPoints(index).DCC.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("Heading", OriginalPoints(index).Heading.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishLayback", OriginalPoints(index).FishLayback.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishOffset", OriginalPoints(index).FishOffset.ToString(Globalization.CultureInfo.InvariantCulture)))
            pointNode.Add(New XElement("FishHeight", OriginalPoints(index).FishHeight.ToString(Globalization.CultureInfo.InvariantCulture)))
            Dim positionString = OriginalPoints(index).Position.X.ToString(Globalization.CultureInfo.InvariantCulture) & "|"
            positionString &= OriginalPoints(index).Position.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "|"
            positionString &= OriginalPoints(index).Position.Z.ToString(Globalization.CultureInfo.InvariantCulture)
            pointNode.Add(New XElement("Position", positionString))
            originalpointsNode.Add(pointNode)
        Next
        tracklineNode.Add(originalpointsNode)
        ndoc.Add(tracklineNode)
        Return ndoc
    End Function
    ''' <summary>
    ''' Points become a new list with the original points in their stored order; the TrackPoint
    ''' objects are shared, so property values changed on them are not undone.
    ''' </summary>
    Public Function RevertToOriginal() As Boolean
        ' A new list is needed rather than clearing Points: when both names refer to one list,
        ' clearing would also empty the originals before the copy.
        Points = New List(Of TrackPoint)
        For Each P In OriginalPoints
            Points.Add(P)
        Next
        ' There is no failing path; the result is True on every call, even with no original
        ' points.
        Return True
    End Function

End Class
''' <summary>
''' One recorded point of a track; measurements start as NaN so a value never set can be told apart
''' from a measured zero.
''' </summary>
Public Class TrackPoint
    Public Property Time As DateTime
    Public Property EventNumber As Integer
    Public Property Position As Point3D
    Public Property MetricKP As Double
    Public Property DCC As Double
    Public Property Heading As Double
    Public Property FishLayback As Double
    Public Property FishOffset As Double
    Public Property FishHeight As Double
    Public Sub New()
        ' Stamped with the creation time, which the loader keeps when a stored time cannot be
        ' parsed.
        Time = Date.Now
        EventNumber = 0
        Position = New Point3D
        MetricKP = Double.NaN
        DCC = Double.NaN
        Heading = Double.NaN
        FishLayback = Double.NaN
        FishOffset = Double.NaN
        FishHeight = Double.NaN
    End Sub
End Class

''' <summary>
''' Four text values with no logic; Count is kept as a string, so any number in it has to be parsed
''' by the caller.
''' </summary>
Public Class WorkListItem
    Public Property Status As String
    Public Property FileName As String
    Public Property Count As String
    Public Property Group As String
End Class
