''' <summary>
''' Holds the settings for P190 output (named offsets, the point identity code, the vertical datum
''' and the vessel with its equipment) and writes them to and from XML. Each class has a
''' parameterless constructor that keeps its defaults, an XElement constructor and a ToXml function,
''' and each ToXml writes the element names its constructor reads back. The XElement constructors
''' return with the defaults when the root element name does not match. They parse every child
''' separately, so a missing or malformed child resets only its own field. P190Vessel nests
''' P190Offset through its XML.
''' </summary>
Public Class P190Offset
    Public Property Name As String
    Public Property IsPolar As Boolean
    Public Property X As Double
    Public Property Y As Double
    Public Sub New()
        Name = "Not defined"
        X = 0
        Y = 0
        IsPolar = False
    End Sub
    ''' <summary>
    ''' Builds an offset from the element written by ToXml; defaults are set first so an early exit
    ''' or failed child still leaves a complete object.
    ''' </summary>
    Public Sub New(value As XElement)
        Name = "Not defined"
        X = 0
        Y = 0
        IsPolar = False
        If value.Name <> "P190Offset" Then
            Exit Sub
        End If
        Try
            Name = value.Element("Name").Value
        Catch ex As Exception
            Name = "Not defined"
        End Try
        Try
            ' XElement writes a Double in invariant XML format, so parsing with the invariant
            ' culture reads back the same value whatever the machine culture.
            X = Double.Parse(value.Element("X").Value, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            X = 0
        End Try
        Try
            Y = Double.Parse(value.Element("Y").Value, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Y = 0
        End Try
        Try
            ' ToXml writes "true" or "false", which CBool accepts; any other text falls back to
            ' False.
            IsPolar = CBool(value.Element("IsPolar").Value)
        Catch ex As Exception
            IsPolar = False
        End Try
    End Sub
    Public Function ToXml() As XElement
        Dim result As New XElement("P190Offset")
        result.Add(New XElement("Name", Name))
        result.Add(New XElement("X", X))
        result.Add(New XElement("Y", Y))
        result.Add(New XElement("IsPolar", IsPolar))
        Return result
    End Function
End Class

''' <summary>
''' Pairs a point type with the one-letter code used on a P190 line and with a readable description,
''' keeping the description in step whenever the type changes.
''' </summary>
Public Class P190PointIdentity
#Region "'Enumerations'"
    Public Enum PointID
        CentreOfSource
        ReceiverGroup
        BinCentre
        AntennaPosition
        TailbuoyPosition
        CommonMidPoint
        VesselReferencePoint
        EchoSounder
        Other
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' The backing field and IdDescr start out consistent (Centre of Source); the XML constructor
    ''' assigns both fields directly and does not go through the property setter.
    ''' </summary>
    Private SelID As PointID = PointID.CentreOfSource
    Public Property SelectedIdentity As PointID
        Get
            Return SelID
        End Get
        Set(value As PointID)
            SelID = value
            ' Recomputed on every assignment, so setting the same value again still refreshes the
            ' description, for example after SetOtherIdDescription.
            IdDescr = SetDescription(SelID)
        End Set
    End Property
    Private IdDescr As String = "Centre of Source"
    Private IdDescrOther As String = "Other position"
    Public ReadOnly Property IdentityDescription As String
        Get
            Return IdDescr
        End Get
    End Property
    ''' <summary>
    ''' Changes only the text used for Other; the current IdentityDescription changes only when
    ''' SelectedIdentity is next assigned, so call this first. Nothing is ignored.
    ''' </summary>
    Public Sub SetOtherIdDescription(value As String)
        If value Is Nothing Then
            Exit Sub
        End If
        ' Counts characters; a 60-character text keeps its first 48.
        If value.Count > 48 Then
            IdDescrOther = value.Substring(0, 48)
        Else
            IdDescrOther = value
        End If
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Gets identity char for P190 file line
    ''' </summary>
    ''' <returns>char</returns>
    Public Function GetIdentityChar() As Char
        Dim result As Char
        Select Case SelID
            Case PointID.CentreOfSource
                result = "S"
            Case PointID.ReceiverGroup
                result = "G"
            Case PointID.BinCentre
                result = "Q"
            Case PointID.AntennaPosition
                result = "A"
            Case PointID.TailbuoyPosition
                result = "T"
            Case PointID.CommonMidPoint
                result = "C"
            Case PointID.VesselReferencePoint
                result = "V"
            Case PointID.EchoSounder
                result = "E"
            Case PointID.Other
                result = "Z"
            Case Else
                result = "Z"
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Fixed text for each named type, and the custom text for Other.
    ''' </summary>
    Private Function SetDescription(value As PointID) As String
        Dim Result As String
        Select Case value
            Case P190PointIdentity.PointID.CentreOfSource
                Result = "Centre of Source"
            Case P190PointIdentity.PointID.ReceiverGroup
                Result = "Receiver Group"
            Case P190PointIdentity.PointID.BinCentre
                Result = "Bin Centre"
            Case P190PointIdentity.PointID.AntennaPosition
                Result = "Antenna Position"
            Case P190PointIdentity.PointID.TailbuoyPosition
                Result = "Tailbuoy Position"
            Case P190PointIdentity.PointID.CommonMidPoint
                Result = "Common Mid Point"
            Case P190PointIdentity.PointID.VesselReferencePoint
                Result = "Vessel Reference Point"
            Case P190PointIdentity.PointID.EchoSounder
                Result = "Echo Sounder"
            Case P190PointIdentity.PointID.Other
                Result = IdDescrOther
            ' Reached only for a value outside the enumeration, for example an integer cast to
            ' PointID; the existing description is kept.
            Case Else
                Result = IdDescr
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' convert object to xml
    ''' </summary>
    Public Function ToXml() As XElement
        ' The identity is written as its enumeration name, which is the text the XML constructor
        ' compares against.
        Dim result As New XElement("P190PointIdentity")
        result.Add(New XElement("SelectedIdentity", SelectedIdentity))
        result.Add(New XElement("IdentityDescription", IdentityDescription))
        Return result
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Create a new instance based on xml definition
    ''' </summary>
    Public Sub New(value As XElement)
        If value.Name <> "P190PointIdentity" Then
            Exit Sub
        End If
        ' Field initializers have already run here, so a missing description falls back to "Centre
        ' of Source".
        Dim d As String
        Try
            d = value.Element("IdentityDescription").Value
        Catch ex As Exception
            d = IdDescr
        End Try
        Dim s As String
        Try
            s = value.Element("SelectedIdentity").Value
        Catch ex As Exception
            s = PointID.CentreOfSource.ToString
        End Try
        ' The stored description is restored as it was written rather than recomputed, so a saved
        ' text survives even for the named types.
        Select Case s
            Case PointID.CentreOfSource.ToString
                SelID = PointID.CentreOfSource
                IdDescr = d
            Case PointID.ReceiverGroup.ToString
                SelID = PointID.ReceiverGroup
                IdDescr = d
            Case PointID.BinCentre.ToString
                SelID = PointID.BinCentre
                IdDescr = d
            Case PointID.AntennaPosition.ToString
                SelID = PointID.AntennaPosition
                IdDescr = d
            Case PointID.TailbuoyPosition.ToString
                SelID = PointID.TailbuoyPosition
                IdDescr = d
            Case PointID.CommonMidPoint.ToString
                SelID = PointID.CommonMidPoint
                IdDescr = d
            Case PointID.VesselReferencePoint.ToString
                SelID = PointID.VesselReferencePoint
                IdDescr = d
            Case PointID.EchoSounder.ToString
                SelID = PointID.EchoSounder
                IdDescr = d
            ' Any unrecognised name, including Other itself, selects Other and makes the stored
            ' text both the custom and the current description.
            Case Else
                SelID = PointID.Other
                IdDescrOther = d
                IdDescr = d
        End Select
    End Sub
#End Region

End Class

''' <summary>
''' Holds a vertical datum choice and a free-text label for where depth is measured.
''' </summary>
Public Class P190VerticalDatums
    Public Enum VerticalDatums
        EchoSounder
        HighestAstronomicalTide
        MeanHigherHighWater
        MeanHighWater
        DiurnalTideLevel
        MeanTideLevel
        MeanSeaLevel
        MeanLowWater
        MeanLowerLowWater
        LowestAstronomicalTide
        StationDatum
    End Enum

    Public Property VerticalDatum As VerticalDatums = VerticalDatums.EchoSounder
    Public Property DepthLocation As String = "Echo Sounder"

    ''' <summary>
    ''' convert object to xml
    ''' </summary>
    Public Function ToXml() As XElement
        Dim result As New XElement("P190VerticalDatums")
        ' Written as the enumeration name, which Enum.Parse reads back.
        result.Add(New XElement("VerticalDatum", VerticalDatum))
        result.Add(New XElement("DepthLocation", DepthLocation))
        Return result
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Create a new instance based on xml definition
    ''' </summary>
    Public Sub New(value As XElement)
        ' A mismatched root keeps EchoSounder and "Echo Sounder".
        If value.Name <> "P190VerticalDatums" Then
            Exit Sub
        End If
        Try
            DepthLocation = value.Element("DepthLocation").Value
        Catch ex As Exception
            DepthLocation = "Echo Sounder"
        End Try
        Try
            ' A missing element, or text that names no datum, leaves EchoSounder.
            VerticalDatum = [Enum].Parse(GetType(VerticalDatums), value.Element("VerticalDatum").Value)
        Catch ex As Exception
            VerticalDatum = P190VerticalDatums.VerticalDatums.EchoSounder
        End Try
    End Sub
End Class

''' <summary>
''' Names a vessel and lists its streamers, sources, other items and offsets, each list written as
''' repeated sibling elements.
''' </summary>
Public Class P190Vessel
#Region "properties"
    Public Property Name As String = "Not defined"
    Public Property Streamers As New List(Of String)
    Public Property Sources As New List(Of String)
    Public Property Others As New List(Of String)
    Public Property Offsets As New List(Of P190Offset)

    ''' <summary>
    ''' convert object to xml
    ''' </summary>
    Public Function ToXml() As XElement
        ' Output order is Name, then all Streamers, Sources, Others and Offsets elements, each
        ' item as its own element named after its list.
        Dim result As New XElement("P190Vessel")
        result.Add(New XElement("Name", Name))
        If Streamers.Count > 0 Then
            For Each s As String In Streamers
                result.Add(New XElement("Streamers", s))
            Next
        End If
        If Sources.Count > 0 Then
            For Each s As String In Sources
                result.Add(New XElement("Sources", s))
            Next
        End If
        If Others.Count > 0 Then
            For Each s As String In Others
                result.Add(New XElement("Others", s))
            Next
        End If
        If Offsets.Count > 0 Then
            For Each p As P190Offset In Offsets
                ' Each offset is wrapped, giving an Offsets element that contains a P190Offset
                ' element; the constructor unwraps this same shape.
                result.Add(New XElement("Offsets", p.ToXml))
            Next
        End If
        Return result
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Create a new instance based on xml definition
    ''' </summary>
    Public Sub New(value As XElement)
        ' On a mismatch the name stays "Not defined" and all four lists stay empty.
        If value.Name <> "P190Vessel" Then
            Exit Sub
        End If
        Try
            Name = value.Element("Name").Value
        Catch ex As Exception
            Name = "Not defined"
        End Try
        ' Items are appended in document order to the empty lists created by the property
        ' initializers; an absent element name leaves its list empty.
        Dim xl As IEnumerable(Of XElement)
        xl = value.Elements("Streamers")
        If xl.Count > 0 Then
            For Each ell As XElement In xl
                Streamers.Add(ell.Value)
            Next
        End If
        xl = value.Elements("Sources")
        If xl.Count > 0 Then
            For Each ell As XElement In xl
                Sources.Add(ell.Value)
            Next
        End If
        xl = value.Elements("Others")
        If xl.Count > 0 Then
            For Each ell As XElement In xl
                Others.Add(ell.Value)
            Next
        End If
        xl = value.Elements("Offsets")
        If xl.Count > 0 Then
            For Each ell As XElement In xl
                ' Passes the inner P190Offset element, not the Offsets wrapper, because the
                ' P190Offset constructor checks its root name and would otherwise keep only
                ' defaults.
                Offsets.Add(New P190Offset(ell.Element("P190Offset")))
            Next
        End If

    End Sub
#End Region
End Class
