' Holds the display settings for a plotted track and converts them to and from XML: on/off
' switches for the track line, label, symbol, route points and four flag sets, plus a style object
' for each part. The XML constructor reads every setting in its own Try block, so a missing or
' unreadable element falls back to a default instead of failing the whole load. ToXDocument writes
' the element names that constructor looks up (properties ending in Enabled map to elements ending
' in Visible), so both sides must be changed together to keep saved styles readable.
Imports System.Xml.Linq

Public Class PlotStyle

    ''' <summary>
    ''' Track-related switches default to True in every fallback path.
    ''' </summary>
    Public Property IsTrackLineEnabled As Boolean
    Public Property IsTrackLabelEnabled As Boolean
    Public Property IsTrackSimbolEnabled As Boolean
    Public Property IsRoutePointsEnabled As Boolean

    ''' <summary>
    ''' Flag switches default to False in every fallback path.
    ''' </summary>
    Public Property IsForwardGridFlagEnabled As Boolean
    Public Property IsReverseGridFlagEnabled As Boolean
    Public Property IsForwardEllipsoidFlagEnabled As Boolean
    Public Property IsReverseEllipsoidFlagEnabled As Boolean


    ''' <summary>
    ''' After either constructor finishes, each style object is set, either parsed from XML or
    ''' freshly defaulted.
    ''' </summary>
    Public Property TrackStyle As TrackProperties
    Public Property RoutePointsStyle As FlagTpProperties

    Public Property ForwardGridFlagStyle As FlagKpProperties
    Public Property ReverseGridFlagStyle As FlagKpProperties

    Public Property ForwardEllipsoidFlagStyle As FlagKpProperties
    Public Property ReverseEllipsoidFlagStyle As FlagKpProperties

    Public Sub New()
        IsTrackLineEnabled = True
        IsTrackLabelEnabled = True
        IsTrackSimbolEnabled = True
        IsRoutePointsEnabled = True

        IsForwardGridFlagEnabled = False
        IsReverseGridFlagEnabled = False
        IsForwardEllipsoidFlagEnabled = False
        IsReverseEllipsoidFlagEnabled = False

        TrackStyle = New TrackProperties
        RoutePointsStyle = New FlagTpProperties

        ForwardGridFlagStyle = New FlagKpProperties
        ReverseGridFlagStyle = New FlagKpProperties

        ForwardEllipsoidFlagStyle = New FlagKpProperties
        ReverseEllipsoidFlagStyle = New FlagKpProperties
    End Sub

    ''' <summary>
    ''' Any root name other than "PlotStyle" gives all defaults. A Nothing document, or one with no
    ''' root, throws here because Root or its Name is dereferenced.
    ''' </summary>
    Public Sub New(Style As XDocument)
        If Style.Root.Name = "PlotStyle" Then

            With Style.Root
                Try
                    ' A missing element makes Element return Nothing and Value throw. Text that
                    ' CBool cannot convert throws too. Both are caught. CBool accepts
                    ' "True"/"False" in any case and numeric strings, so "0" reads as False and
                    ' "1" as True.
                    IsTrackLineEnabled = CBool(.Element("IsTrackLineVisible").Value)
                Catch ex As Exception
                    IsTrackLineEnabled = True
                End Try
                Try
                    IsTrackLabelEnabled = CBool(.Element("IsTrackLabelVisible").Value)
                Catch ex As Exception
                    IsTrackLabelEnabled = True
                End Try
                Try
                    IsTrackSimbolEnabled = CBool(.Element("IsTrackSimbolVisible").Value)
                Catch ex As Exception
                    IsTrackSimbolEnabled = True
                End Try
                Try
                    IsRoutePointsEnabled = CBool(.Element("IsRoutePointsVisible").Value)
                Catch ex As Exception
                    IsRoutePointsEnabled = True
                End Try

                ' Unlike the track switches, a failed read here falls back to False.
                Try
                    IsForwardGridFlagEnabled = CBool(.Element("IsForwardGridFlagVisible").Value)
                Catch ex As Exception
                    IsForwardGridFlagEnabled = False
                End Try
                Try
                    IsReverseGridFlagEnabled = CBool(.Element("IsReverseGridFlagVisible").Value)
                Catch ex As Exception
                    IsReverseGridFlagEnabled = False
                End Try
                Try
                    IsForwardEllipsoidFlagEnabled = CBool(.Element("IsForwardEllipsoidFlagVisible").Value)
                Catch ex As Exception
                    IsForwardEllipsoidFlagEnabled = False
                End Try

                Try
                    IsReverseEllipsoidFlagEnabled = CBool(.Element("IsReverseEllipsoidFlagVisible").Value)
                Catch ex As Exception
                    IsReverseEllipsoidFlagEnabled = False
                End Try


                Try
                    ' The sub-style constructor takes a whole XDocument, so the child element is
                    ' wrapped in a new one. LINQ to XML clones a node that already has a parent,
                    ' so the source document is left intact. If the element is missing,
                    ' Add(Nothing) adds nothing and the document stays rootless. Any exception the
                    ' constructor then raises falls back to defaults.
                    Dim XTrackStyle As New XDocument
                    XTrackStyle.Add(.Element("TrackProperties"))
                    TrackStyle = New TrackProperties(XTrackStyle)
                Catch ex As Exception
                    TrackStyle = New TrackProperties
                End Try
                Try
                    Dim XRoutePointsStyle As New XDocument
                    XRoutePointsStyle.Add(.Element("FlagTpProperties"))
                    RoutePointsStyle = New FlagTpProperties(XRoutePointsStyle)
                Catch ex As Exception
                    RoutePointsStyle = New FlagTpProperties
                End Try
                Try
                    Dim XKpFlagStyle As New XDocument
                    ' The four flag styles share one type, so each is stored inside a named
                    ' wrapper element. FirstNode takes the wrapper's first child node. A missing
                    ' wrapper makes FirstNode throw, which falls back to defaults.
                    XKpFlagStyle.Add(.Element("ForwardGrid").FirstNode)
                    ForwardGridFlagStyle = New FlagKpProperties(XKpFlagStyle)
                Catch ex As Exception
                    ForwardGridFlagStyle = New FlagKpProperties
                End Try
                Try
                    Dim XKpFlagStyle As New XDocument
                    XKpFlagStyle.Add(.Element("ReverseGrid").FirstNode)
                    ReverseGridFlagStyle = New FlagKpProperties(XKpFlagStyle)
                Catch ex As Exception
                    ReverseGridFlagStyle = New FlagKpProperties
                End Try
                Try
                    Dim XKpFlagStyle As New XDocument
                    XKpFlagStyle.Add(.Element("ForwardEllipsoid").FirstNode)
                    ForwardEllipsoidFlagStyle = New FlagKpProperties(XKpFlagStyle)
                Catch ex As Exception
                    ForwardEllipsoidFlagStyle = New FlagKpProperties
                End Try
                Try
                    Dim XKpFlagStyle As New XDocument
                    XKpFlagStyle.Add(.Element("ReverseEllipsoid").FirstNode)
                    ReverseEllipsoidFlagStyle = New FlagKpProperties(XKpFlagStyle)
                Catch ex As Exception
                    ReverseEllipsoidFlagStyle = New FlagKpProperties
                End Try
            End With
        Else
            ' These defaults repeat the parameterless constructor and the Catch fallbacks, so a
            ' changed default must be edited in all of them.
            IsTrackLineEnabled = True
            IsTrackLabelEnabled = True
            IsTrackSimbolEnabled = True
            IsRoutePointsEnabled = True

            IsForwardGridFlagEnabled = False
            IsReverseGridFlagEnabled = False
            IsForwardEllipsoidFlagEnabled = False
            IsReverseEllipsoidFlagEnabled = False

            TrackStyle = New TrackProperties
            RoutePointsStyle = New FlagTpProperties

            ForwardGridFlagStyle = New FlagKpProperties
            ReverseGridFlagStyle = New FlagKpProperties

            ForwardEllipsoidFlagStyle = New FlagKpProperties
            ReverseEllipsoidFlagStyle = New FlagKpProperties
        End If

    End Sub

    ''' <summary>
    ''' Booleans are written with ToString, giving "True" or "False", which CBool in the XML
    ''' constructor reads back.
    ''' </summary>
    Public Function ToXDocument() As XDocument
        Dim Xstyle As New XDocument
        Dim XRoot As New XElement("PlotStyle")

        XRoot.Add(New XElement("IsTrackLineVisible", IsTrackLineEnabled.ToString))
        XRoot.Add(New XElement("IsTrackLabelVisible", IsTrackLabelEnabled.ToString))
        XRoot.Add(New XElement("IsTrackSimbolVisible", IsTrackSimbolEnabled.ToString))
        XRoot.Add(New XElement("IsRoutePointsVisible", IsRoutePointsEnabled.ToString))
        XRoot.Add(New XElement("IsForwardGridFlagVisible", IsForwardGridFlagEnabled.ToString))
        XRoot.Add(New XElement("IsReverseGridFlagVisible", IsReverseGridFlagEnabled.ToString))
        XRoot.Add(New XElement("IsForwardEllipsoidFlagVisible", IsForwardEllipsoidFlagEnabled.ToString))
        XRoot.Add(New XElement("IsReverseEllipsoidFlagVisible", IsReverseEllipsoidFlagEnabled.ToString))


        ' The reader finds these two by the names "TrackProperties" and "FlagTpProperties", so a
        ' round trip works only if ToXmlDocument gives its roots those names. Because each Root
        ' already belongs to a document, Add copies it.
        XRoot.Add(TrackStyle.ToXmlDocument.Root)
        XRoot.Add(RoutePointsStyle.ToXmlDocument.Root)

        ' The wrapper names must match the ones the XML constructor looks up. The flag element
        ' must be the wrapper's only child, since the reader takes its first node.
        XRoot.Add(New XElement("ForwardGrid", ForwardGridFlagStyle.ToXmlDocument.Root))
        XRoot.Add(New XElement("ReverseGrid", ReverseGridFlagStyle.ToXmlDocument.Root))
        XRoot.Add(New XElement("ForwardEllipsoid", ForwardEllipsoidFlagStyle.ToXmlDocument.Root))
        XRoot.Add(New XElement("ReverseEllipsoid", ReverseEllipsoidFlagStyle.ToXmlDocument.Root))

        Xstyle.Add(XRoot)
        Return Xstyle
    End Function
End Class
