' Holds the header fields of a P1/90 navigation file, each paired with an enabled flag, and turns
' them into fixed-column header records or into XML. Values come in through the truncating or
' range-checking property setters, or all at once from an XElement in the second constructor,
' which uses a default and a cleared flag for any section it cannot read. GetHeaderStrings walks
' the enabled sections in a fixed order. It builds mostly 80-column records from a 32-character
' label and a value area, and passes datum transformation parameters to
' FormatTransformationParameters. ToXml writes the same element names the constructor reads, so
' its output can be loaded back.
Option Strict On
Option Explicit On

Imports JakMathLib.Angles
Imports JakStringFormats.Formattings
Imports JakDatum

Public Class P190Header
    ''' <summary>
    ''' Every date and number conversion here uses this culture, so the XML and the header text read
    ''' and write the same digits and separators on any machine's locale.
    ''' </summary>
    Dim InvCult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    Private SrvArea As String = ""
    ''' <summary>
    ''' Gets or sets the survey area.
    ''' </summary>
    ''' <value>The survey area.</value>
    Public Property SurveyArea As String
        Get
            Return SrvArea
        End Get
        Set(value As String)
            ' Cuts input to 48 characters, the width of the value column in a header record, so a
            ' 60-character area keeps its first 48; the other text setters below repeat this rule.
            If value.Count > 48 Then
                SrvArea = value.Substring(0, 48)
            Else
                SrvArea = value
            End If
        End Set
    End Property

    Private SrvDetail As String = ""
    ''' <summary>
    ''' Gets or sets the survey details.
    ''' </summary>
    ''' <value>The survey details.</value>
    Public Property SurveyDetails As String
        Get
            Return SrvDetail
        End Get
        Set(value As String)
            If value.Count > 48 Then
                SrvDetail = value.Substring(0, 48)
            Else
                SrvDetail = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as the current date and time, but the header and the XML both write it as yyyy-MM-dd,
    ''' so only the date part reaches either output.
    ''' </summary>
    Private SrvDate As Date = Date.Now
    ''' <summary>
    ''' Gets or sets the survey date.
    ''' </summary>
    ''' <value>The survey date.</value>
    Public Property SurveyDate As Date
        Get
            Return SrvDate
        End Get
        Set(value As Date)
            SrvDate = value
        End Set
    End Property

    ''' <summary>
    ''' Written as dd.MM.yyyy in the H0201 record but as yyyy-MM-dd in XML, so the time of day is
    ''' dropped in both.
    ''' </summary>
    Private TpDate As Date = Date.Now
    ''' <summary>
    ''' Gets or sets the tape date.
    ''' </summary>
    ''' <value>The tape date.</value>
    Public Property TapeDate As Date
        Get
            Return TpDate
        End Get
        Set(value As Date)
            TpDate = value
        End Set
    End Property

    Private TpVer As String = ""
    ''' <summary>
    ''' Gets or sets the tape version.
    ''' </summary>
    ''' <value>The tape version.</value>
    Public Property TapeVersion As String
        Get
            Return TpVer
        End Get
        Set(value As String)
            ' TapeVersion is the one text property the constructor sets through its setter, so a
            ' stored version longer than 48 characters is cut on load.
            If value.Count > 48 Then
                TpVer = value.Substring(0, 48)
            Else
                TpVer = value
            End If
        End Set
    End Property

    Private LinePrfx As String = ""
    ''' <summary>
    ''' Gets or sets the line prefix.
    ''' </summary>
    ''' <value>The line prefix.</value>
    Public Property LinePrefix As String
        Get
            Return LinePrfx
        End Get
        Set(value As String)
            If value.Count > 48 Then
                LinePrfx = value.Substring(0, 48)
            Else
                LinePrfx = value
            End If
        End Set
    End Property

    Private DetClient As String = ""
    ''' <summary>
    ''' Gets or sets the client details.
    ''' </summary>
    ''' <value>The client details.</value>
    Public Property ClientDetails As String
        Get
            Return DetClient
        End Get
        Set(value As String)
            If value.Count > 48 Then
                DetClient = value.Substring(0, 48)
            Else
                DetClient = value
            End If
        End Set
    End Property

    Private DetGeoph As String = ""
    ''' <summary>
    ''' Gets or sets the geophisical contractor details.
    ''' </summary>
    ''' <value>The geophisical contractor details.</value>
    Public Property GeophisicalContractorDetails As String
        Get
            Return DetGeoph
        End Get
        Set(value As String)
            If value.Count > 48 Then
                DetGeoph = value.Substring(0, 48)
            Else
                DetGeoph = value
            End If

        End Set
    End Property

    Private DetPos As String = ""
    ''' <summary>
    ''' Gets or sets the positioning contractor details.
    ''' </summary>
    ''' <value>The positioning contractor details.</value>
    Public Property PositioningContractorDetails As String
        Get
            Return DetPos
        End Get
        Set(value As String)
            If value.Count > 48 Then
                DetPos = value.Substring(0, 48)
            Else
                DetPos = value
            End If
        End Set
    End Property

    Private DetProc As String = ""
    ''' <summary>
    ''' Gets or sets the positioning processing details.
    ''' </summary>
    ''' <value>The positioning processing details.</value>
    Public Property PositioningProcessingDetails As String
        Get
            Return DetProc
        End Get
        Set(value As String)
            If value.Count > 48 Then
                DetProc = value.Substring(0, 48)
            Else
                DetProc = value
            End If
        End Set
    End Property

    Private DetSys As String = ""
    ''' <summary>
    ''' Gets or sets the positioning system details.
    ''' </summary>
    ''' <value>The positioning system details.</value>
    Public Property PositioningSystemDetails As String
        Get
            Return DetSys
        End Get
        Set(value As String)
            If value.Count > 48 Then
                DetSys = value.Substring(0, 48)
            Else
                DetSys = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Offset in hours, written to the H1000 record as a signed value with at most one decimal.
    ''' </summary>
    Private ClkOffset As Single = 0
    ''' <summary>
    ''' Gets or sets the clock time offset.
    ''' Range between -12 and 12 hours.
    ''' </summary>
    ''' <value>The clock time offset.</value>
    Public Property ClockTimeOffset As Single
        Get
            Return ClkOffset
        End Get
        Set(value As Single)
            ' A value outside -12 to 12 is ignored and the previous offset stays, so setting 13
            ' leaves the field unchanged; the constructor writes the field directly and skips this
            ' check.
            If value >= -12 And value <= 12 Then
                ClkOffset = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' The default survey projection is UTM zone 31 north on a default-constructed Ellipsoid. The
    ''' setter refuses Nothing, and GetHeaderStrings reads BaseEllipsoid from this field without
    ''' checking it.
    ''' </summary>
    Private DatumSurvey As JakDatum.Projections = New JakDatum.ProjTransverseMercatorUniversal(New JakDatum.Ellipsoid, "U.T.M. Zone 31 Hemisphere North", "UTM31N", 31, True)
    ''' <summary>
    ''' Gets or sets the geodetic datum surveyed.
    ''' </summary>
    ''' <value>The geodetic datum surveyed.</value>
    Public Property GeodeticDatumSurvey As JakDatum.Projections
        Get
            Return DatumSurvey

        End Get
        Set(value As JakDatum.Projections)
            If value IsNot Nothing Then DatumSurvey = value

        End Set
    End Property

    ''' <summary>
    ''' Same default as DatumSurvey; this projection feeds the H1500 records instead of H1400.
    ''' </summary>
    Private DatumPost As JakDatum.Projections = New JakDatum.ProjTransverseMercatorUniversal(New JakDatum.Ellipsoid, "U.T.M. Zone 31 Hemisphere North", "UTM31N", 31, True)
    ''' <summary>
    ''' Gets or sets the geodetic datum post.
    ''' </summary>
    ''' <value>The geodetic datum post.</value>
    Public Property GeodeticDatumPost As JakDatum.Projections
        Get
            Return DatumPost

        End Get
        Set(value As JakDatum.Projections)
            If value IsNot Nothing Then DatumPost = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the coordinate location.
    ''' </summary>
    ''' <value>The coordinate location.</value>
    Public Property CoordinateLocation As New P190PointIdentity
    ''' <summary>
    ''' Gets or sets the vessel definitions.
    ''' </summary>
    ''' <value>The vessel definitions.</value>
    Public Property VesselDefinitions As New List(Of P190Vessel)

    ''' <summary>
    ''' Source of the H1700 record; the constructor replaces it with a fresh instance when the XML
    ''' section cannot be read.
    ''' </summary>
    Public Property VerticalDatum As New P190VerticalDatums

    ''' <summary>
    ''' Free text with no length limit; GetHeaderStrings wraps it across H2600 lines instead of
    ''' cutting it.
    ''' </summary>
    Private _Annotations As String = ""
    Public Property Annotations As String
        Get
            Return _Annotations
        End Get
        Set(value As String)
            _Annotations = value
        End Set
    End Property

    ''' <summary>
    ''' Each flag gates one record group in GetHeaderStrings and is stored beside its value by
    ''' ToXml. All start False, so a new header produces only the three unit records.
    ''' </summary>
    Public Property IsSurveyAreaEnabled As Boolean = False
    Public Property IsSurveyDetailEnabled As Boolean = False
    Public Property IsSurveyDateEnabled As Boolean = False
    Public Property IsTapeDateEnabled As Boolean = False
    Public Property IsTapeVersionEnabled As Boolean = False
    Public Property IsLinePrefixEnabled As Boolean = False
    Public Property IsClientDetailsEnabled As Boolean = False
    Public Property IsGeophisicalContractorDetailsEnabled As Boolean = False
    Public Property IsPositioningContractorDetailsEnabled As Boolean = False
    Public Property IsPositioningProcessingDetailsEnabled As Boolean = False
    Public Property IsPositioningSystemDetailsEnabled As Boolean = False
    Public Property IsCoordinateLocationEnabled As Boolean = False
    ''' <summary>
    ''' Gates the H0102 to H0105 vessel records; the H09 offset records also need this flag on,
    ''' because they are built inside the same block.
    ''' </summary>
    Public Property IsVesselDefinitionsEnabled As Boolean = False
    Public Property IsVesselOffsetsEnabled As Boolean = False
    Public Property IsClockTimeOffsetEnabled As Boolean = False
    Public Property IsGeodeticDatumSurveyEnabled As Boolean = False
    Public Property IsGeodeticDatumPostEnabled As Boolean = False
    Public Property IsVerticalDatumEnabled As Boolean = False
    Public Property IsAnnotationEnabled As Boolean = False


    ''' <summary>
    ''' Leaves every field at its initializer default.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads a header from an element shaped like ToXml output, reading each section in its own Try
    ''' block. A missing child makes Element return Nothing so the next access throws, and a bad
    ''' date, number or boolean also throws. Only that section then takes its default with its flag
    ''' cleared, while the others still load.
    ''' </summary>
    Public Sub New(ByVal value As XElement)

        ' Any other element name leaves the object exactly as the parameterless constructor would.
        If value.Name = "P190Header" Then
            ' Survey Area
            Try
                ' Writes the backing field and so skips the setter's 48-character cut; the other
                ' detail fields below load the same way.
                SrvArea = value.Element("SurveyArea").Element("Value").Value
                ' The Value is read before Enabled, so a section that has a value but no Enabled
                ' element is still reset to empty by the Catch.
                IsSurveyAreaEnabled = CBool(value.Element("SurveyArea").Element("Enabled").Value)
            Catch ex As Exception
                SrvArea = ""
                IsSurveyAreaEnabled = False
            End Try

            ' Survey Detail
            Try
                SrvDetail = value.Element("SurveyDetails").Element("Value").Value
                IsSurveyDetailEnabled = CBool(value.Element("SurveyDetails").Element("Enabled").Value)
            Catch ex As Exception
                SrvDetail = ""
                IsSurveyDetailEnabled = False
            End Try

            ' Tape Version
            Try
                TapeVersion = value.Element("TapeVersion").Element("Value").Value
                IsTapeVersionEnabled = CBool(value.Element("TapeVersion").Element("Enabled").Value)
            Catch ex As Exception
                TapeVersion = ""
                IsTapeVersionEnabled = False
            End Try

            ' Line Prefix
            Try
                LinePrfx = value.Element("LinePrefix").Element("Value").Value
                IsLinePrefixEnabled = CBool(value.Element("LinePrefix").Element("Enabled").Value)
            Catch ex As Exception
                LinePrfx = ""
                IsLinePrefixEnabled = False
            End Try

            ' Client Details
            Try
                DetClient = value.Element("ClientDetails").Element("Value").Value
                IsClientDetailsEnabled = CBool(value.Element("ClientDetails").Element("Enabled").Value)
            Catch ex As Exception
                DetClient = ""
                IsClientDetailsEnabled = False
            End Try

            ' Geophisical Contractor details
            Try
                DetGeoph = value.Element("GeophisicalContractorDetails").Element("Value").Value
                IsGeophisicalContractorDetailsEnabled = CBool(value.Element("GeophisicalContractorDetails").Element("Enabled").Value)
            Catch ex As Exception
                DetGeoph = ""
                IsGeophisicalContractorDetailsEnabled = False
            End Try

            ' Positioning Contractor details
            Try
                DetPos = value.Element("PositioningContractorDetails").Element("Value").Value
                IsPositioningContractorDetailsEnabled = CBool(value.Element("PositioningContractorDetails").Element("Enabled").Value)
            Catch ex As Exception
                DetPos = ""
                IsPositioningContractorDetailsEnabled = False
            End Try

            ' Positioning Processing details
            Try
                DetProc = value.Element("PositioningProcessingDetails").Element("Value").Value
                IsPositioningProcessingDetailsEnabled = CBool(value.Element("PositioningProcessingDetails").Element("Enabled").Value)
            Catch ex As Exception
                DetProc = ""
                IsPositioningProcessingDetailsEnabled = False
            End Try

            ' Positioning System details
            Try
                DetSys = value.Element("PositioningSystemDetails").Element("Value").Value
                IsPositioningSystemDetailsEnabled = CBool(value.Element("PositioningSystemDetails").Element("Enabled").Value)
            Catch ex As Exception
                DetSys = ""
                IsPositioningSystemDetailsEnabled = False
            End Try

            ' Annotations
            Try
                Annotations = value.Element("Annotations").Element("Value").Value
                IsAnnotationEnabled = CBool(value.Element("Annotations").Element("Enabled").Value)
            Catch ex As Exception
                Annotations = ""
                IsAnnotationEnabled = False
            End Try

            'Survey Date
            Try
                ' ParseExact accepts only the yyyy-MM-dd form that ToXml writes; any other text
                ' throws, and the date falls back to the current moment.
                SrvDate = Date.ParseExact(value.Element("SurveyDate").Element("Value").Value, "yyyy-MM-dd", InvCult)
                IsSurveyDateEnabled = CBool(value.Element("SurveyDate").Element("Enabled").Value)
            Catch ex As Exception
                SrvDate = Date.Now
                IsSurveyDateEnabled = False
            End Try
            ' Tape Date
            Try
                TapeDate = Date.ParseExact(value.Element("TapeDate").Element("Value").Value, "yyyy-MM-dd", InvCult)
                IsTapeDateEnabled = CBool(value.Element("TapeDate").Element("Enabled").Value)
            Catch ex As Exception
                TapeDate = Date.Now
                IsTapeDateEnabled = False
            End Try

            'Clock Time Offset
            Try
                ' Assigned to the field, so a stored offset outside -12 to 12 is kept as read.
                ClkOffset = Single.Parse(value.Element("ClockTimeOffset").Element("Value").Value, InvCult)
                IsClockTimeOffsetEnabled = CBool(value.Element("ClockTimeOffset").Element("Enabled").Value)
            Catch ex As Exception
                ClkOffset = 0
                IsClockTimeOffsetEnabled = False
            End Try


            ' Surveyed Datum and projection
            Try
                ' Reads the Projection child; on failure the same UTM zone 31 north default as the
                ' field initializer is rebuilt.
                DatumSurvey = JakDatum.Projections.FromXml(value.Element("GeodeticDatumSurvey").Element("Projection"))
                IsGeodeticDatumSurveyEnabled = CBool(value.Element("GeodeticDatumSurvey").Element("Enabled").Value)
            Catch ex As Exception
                DatumSurvey = New JakDatum.ProjTransverseMercatorUniversal(New JakDatum.Ellipsoid, "U.T.M. Zone 31 Hemisphere North", "UTM31N", 31, True)
                IsGeodeticDatumSurveyEnabled = False
            End Try

            ' Post-Plotted Datum and projection
            Try
                DatumPost = JakDatum.Projections.FromXml(value.Element("GeodeticDatumPost").Element("Projection"))
                IsGeodeticDatumPostEnabled = CBool(value.Element("GeodeticDatumPost").Element("Enabled").Value)
            Catch ex As Exception
                DatumPost = New JakDatum.ProjTransverseMercatorUniversal(New JakDatum.Ellipsoid, "U.T.M. Zone 31 Hemisphere North", "UTM31N", 31, True)
                IsGeodeticDatumPostEnabled = False
            End Try

            'Coordinate Location
            Try

                ' The nested P190PointIdentity element is passed to that type's own XML
                ' constructor.
                CoordinateLocation = New P190PointIdentity(value.Element("CoordinateLocation").Element("P190PointIdentity"))
                IsCoordinateLocationEnabled = CBool(value.Element("CoordinateLocation").Element("Enabled").Value)
            Catch ex As Exception
                CoordinateLocation = New P190PointIdentity
                IsCoordinateLocationEnabled = False

            End Try

            'Vessels
            Try
                ' Vessels are appended in document order to the list created by the property
                ' initializer, and that order sets their 1-based numbers in the header output.
                Dim d = value.Element("Vessels").Elements("P190Vessel")
                If d.Count > 0 Then
                    For Each xele In d
                        VesselDefinitions.Add(New P190Vessel(xele))
                    Next
                End If
                ' These flags are read after the vessels, so a missing DefinitionsEnabled or
                ' OffsetsEnabled element throws and the Catch replaces the list, dropping every
                ' vessel already parsed.
                IsVesselDefinitionsEnabled = CBool(value.Element("Vessels").Element("DefinitionsEnabled").Value)
                IsVesselOffsetsEnabled = CBool(value.Element("Vessels").Element("OffsetsEnabled").Value)

            Catch ex As Exception
                VesselDefinitions = New List(Of P190Vessel)
                IsVesselDefinitionsEnabled = False
                IsVesselOffsetsEnabled = False
            End Try

            'Vertical Datum
            Try

                VerticalDatum = New P190VerticalDatums(value.Element("VerticalDatum").Element("P190VerticalDatums"))
                IsVerticalDatumEnabled = CBool(value.Element("VerticalDatum").Element("Enabled").Value)
            Catch ex As Exception
                VerticalDatum = New P190VerticalDatums
                IsVerticalDatumEnabled = False

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns a string with all elements of the document header formatted according
    ''' to the SEG standard P1/90.
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Function GetHeaderStrings() As String
        ' Holds one entry per record, except that annotations and extended datum parameters put
        ' several CR LF-separated lines into a single entry; all entries are joined at the end.
        Dim strList As New List(Of String)

        If IsSurveyAreaEnabled = True AndAlso SurveyArea IsNot Nothing Then
            ' A 32-column label plus a value padded to 48 gives an 80-column record; PadRight
            ' never shortens, so a longer value makes the line longer.
            strList.Add("H0100 SURVEY AREA".PadRight(32, " "c) & SrvArea.PadRight(48, " "c))
        End If

        If IsSurveyDetailEnabled = True AndAlso SurveyArea IsNot Nothing Then
            strList.Add("H0101 SURVEY DETAIL".PadRight(32, " "c) & SrvDetail.PadRight(48, " "c))
        End If

        If IsSurveyDateEnabled = True Then
            ' The survey date uses yyyy-MM-dd, while the tape date below uses dd.MM.yyyy to match
            ' its label.
            strList.Add("H0200 DATE OF SURVEY".PadRight(32, " "c) & SrvDate.ToString("yyyy-MM-dd", InvCult).PadRight(48, " "c))
        End If

        If IsTapeDateEnabled = True Then
            strList.Add("H0201 TAPE DATE (D.M.Y.)".PadRight(32, " "c) & TpDate.ToString("dd.MM.yyyy", InvCult).PadRight(48, " "c))
        End If

        If IsTapeVersionEnabled = True AndAlso TpVer IsNot Nothing Then
            strList.Add("H0202 TAPE VERSION".PadRight(32, " "c) & TpVer.PadRight(48, " "c))
        End If

        If IsLinePrefixEnabled = True AndAlso LinePrfx IsNot Nothing Then
            strList.Add("H0203 LINE PREFIX".PadRight(32, " "c) & LinePrfx.PadRight(48, " "c))
        End If

        If IsClientDetailsEnabled = True AndAlso DetClient IsNot Nothing Then
            strList.Add("H0300 CLIENT DETAILS".PadRight(32, " "c) & DetClient.PadRight(48, " "c))
        End If

        If IsGeophisicalContractorDetailsEnabled = True AndAlso DetGeoph IsNot Nothing Then
            strList.Add("H0400 GEOPHYSICAL CONTRACTOR".PadRight(32, " "c) & DetGeoph.PadRight(48, " "c))
        End If

        If IsPositioningContractorDetailsEnabled = True AndAlso DetPos IsNot Nothing Then
            strList.Add("H0500 POSITIONING CONTRACTOR".PadRight(32, " "c) & DetPos.PadRight(48, " "c))
        End If

        If IsPositioningProcessingDetailsEnabled = True AndAlso DetProc IsNot Nothing Then
            strList.Add("H0600 POSITIONING PROCESSING".PadRight(32, " "c) & DetProc.PadRight(48, " "c))
        End If

        If IsPositioningSystemDetailsEnabled = True AndAlso DetSys IsNot Nothing Then
            strList.Add("H0700 POSITIONING SYSTEM".PadRight(32, " "c) & DetSys.PadRight(48, " "c))
        End If


        If IsCoordinateLocationEnabled = True AndAlso CoordinateLocation IsNot Nothing Then
            ' The IdentityDescription of the coordinate location fills the value column.
            strList.Add("H0800 COORDINATE LOCATION".PadRight(32, " "c) & CoordinateLocation.IdentityDescription.PadRight(48, " "c))
        End If
        ' Every later record, the unit records included, sits inside this check, so a Nothing
        ' vessel list gives Nothing for the whole header.
        If VesselDefinitions IsNot Nothing Then

            ' Vessels
            If IsVesselDefinitionsEnabled = True Then
                ' Vessels are numbered from 1 in list order, and that number repeats in each
                ' source, streamer, other and offset record of the vessel to tie those records
                ' back to it.
                For i = 0 To VesselDefinitions.Count - 1
                    'H00 Vessel 1
                    Dim hs As String = "H0102 VESSEL DETAILS".PadRight(32, " "c)
                    ' Label 32 + name 24 + vessel number 4 + 20 blanks makes 80 columns; for
                    ' example, the second vessel gets "   2" in columns 57 to 60.
                    hs &= VesselDefinitions(i).Name.PadRight(24, " "c)
                    hs &= (i + 1).ToString.PadLeft(4, " "c)
                    hs &= "                    "
                    strList.Add(hs)

                    If VesselDefinitions(i).Sources.Count > 0 Then

                        For j As Integer = 0 To VesselDefinitions(i).Sources.Count - 1
                            'H00 Vessel 1 Source 1
                            hs = "H0103 SOURCE DETAILS".PadRight(32, " "c)
                            ' Same layout, with the 1-based source number in the next 4 columns
                            ' and 16 blanks to reach 80.
                            hs &= VesselDefinitions(i).Sources(j).PadRight(24, " "c)
                            hs &= (i + 1).ToString.PadLeft(4, " "c)
                            hs &= (j + 1).ToString.PadLeft(4, " "c)
                            hs &= "                "

                            strList.Add(hs)
                        Next

                    End If
                    If VesselDefinitions(i).Streamers.Count > 0 Then

                        For j As Integer = 0 To VesselDefinitions(i).Streamers.Count - 1
                            hs = "H0104 STREAMER DETAILS".PadRight(32, " "c)
                            hs &= VesselDefinitions(i).Streamers(j).PadRight(24, " "c)
                            hs &= (i + 1).ToString.PadLeft(4, " "c)
                            ' After the vessel number come a 4-blank gap and the 1-based streamer
                            ' number written twice, then 8 blanks close the line at 80.
                            hs &= "    "
                            hs &= (j + 1).ToString.PadLeft(4, " "c)
                            hs &= (j + 1).ToString.PadLeft(4, " "c)
                            hs &= "        "
                            strList.Add(hs)
                        Next

                    End If
                    If VesselDefinitions(i).Others.Count > 0 Then

                        For j As Integer = 0 To VesselDefinitions(i).Others.Count - 1
                            hs = "H0105 OTHER DETAILS".PadRight(32, " "c)
                            hs &= VesselDefinitions(i).Others(j).PadRight(24, " "c)
                            hs &= (i + 1).ToString.PadLeft(4, " "c)
                            ' Others place their number in columns 73 to 76: 12 blanks follow the
                            ' vessel number, then 4 digits and 4 trailing blanks.
                            hs &= "            "
                            hs &= (j + 1).ToString.PadLeft(4, " "c) & "    "
                            strList.Add(hs)
                        Next

                    End If
                    If IsVesselOffsetsEnabled = True AndAlso VesselDefinitions(i).Offsets.Count > 0 Then

                        ' The record code is H09 plus the zero-based offset index in two digits,
                        ' so a vessel's first offset is H0900 and its third is H0902; the index
                        ' restarts for each vessel.
                        For j As Integer = 0 To VesselDefinitions(i).Offsets.Count - 1
                            'H00 Vessel 1 Offset 1
                            hs = "H09" & j.ToString.PadLeft(2, "0"c)
                            ' One blank and the name padded to 27 follow the 5-character code,
                            ' which puts the vessel number in columns 34 to 37.
                            hs &= " " & VesselDefinitions(i).Offsets(j).Name.PadRight(27, " "c)
                            hs &= (i + 1).ToString.PadLeft(4, " "c)

                            ' A type code follows: "   1" for a polar offset, "   2" otherwise. X
                            ' and Y come next with two decimals in 8 columns each, so an offset
                            ' record is 57 characters rather than 80.
                            hs &= If(VesselDefinitions(i).Offsets(j).IsPolar = True, "   1", "   2")
                            hs &= FormatNumber(VesselDefinitions(i).Offsets(j).X, 2).PadLeft(8, " "c)
                            hs &= FormatNumber(VesselDefinitions(i).Offsets(j).Y, 2).PadLeft(8, " "c)

                            strList.Add(hs)
                        Next

                    End If
                Next


            End If

            If IsClockTimeOffsetEnabled = True Then
                ' The two-section format always shows a sign and at most one decimal: 1.5 gives
                ' +1.5, -3 gives -3, and 0 takes the first section, giving +0.
                strList.Add("H1000 CLOCK TIME OFFSET".PadRight(32, " "c) & ClkOffset.ToString("+#0.#;-#0.#", InvCult).PadRight(48, " "c))
            End If


            If IsGeodeticDatumSurveyEnabled = True Then
                ' After the label come the ShortName of BaseEllipsoid.ToWgs84 and the ellipsoid's
                ' own ShortName, 12 columns each. Then the semi-major axis (3 decimals) and
                ' inverse flattening (7 decimals) are right-aligned in 12 columns each, for 80 in
                ' total.
                Dim hs As String = "H1400 GEODETIC DATUM SURVEYED".PadRight(32, " "c)
                hs &= DatumSurvey.BaseEllipsoid.ToWgs84.ShortName.PadRight(12, " "c)
                hs &= DatumSurvey.BaseEllipsoid.ShortName.PadRight(12, " "c)
                hs &= DatumSurvey.BaseEllipsoid.SemiMayorAxis.ToString("0.000", InvCult).PadLeft(12, " "c)
                hs &= DatumSurvey.BaseEllipsoid.InverseFlattening.ToString("0.0000000", InvCult).PadLeft(12, " "c)

                strList.Add(hs)
                ' True selects the H1401 label. The transformation parameters follow the datum
                ' record, and the projection's own records from ToP190Header come after them.
                strList.Add(FormatTransformationParameters(DatumSurvey.BaseEllipsoid.ToWgs84.GetParams, True))
                strList.AddRange(DatumSurvey.ToP190Header)
            End If

            If IsGeodeticDatumPostEnabled = True Then
                Dim hs As String = "H1500 GEODETIC DATUM POST".PadRight(32, " "c)
                hs &= DatumPost.BaseEllipsoid.ToWgs84.ShortName.PadRight(12, " "c)
                hs &= DatumPost.BaseEllipsoid.ShortName.PadRight(12, " "c)
                hs &= DatumPost.BaseEllipsoid.SemiMayorAxis.ToString("0.000", InvCult).PadLeft(12, " "c)
                hs &= DatumPost.BaseEllipsoid.InverseFlattening.ToString("0.0000000", InvCult).PadLeft(12, " "c)

                strList.Add(hs)
                ' False selects the H1501 label for the post-plot datum.
                strList.Add(FormatTransformationParameters(DatumPost.BaseEllipsoid.ToWgs84.GetParams, False))
                strList.AddRange(DatumPost.ToP190Header)
            End If

            If IsVerticalDatumEnabled = True Then
                Dim hs As String = "H1700 VERTICAL DATUM".PadRight(32, " "c)
                ' VerticalDatum.ToString and DepthLocation fill two 24-column fields after the
                ' label.
                hs &= VerticalDatum.VerticalDatum.ToString.PadRight(24, " "c)
                hs &= VerticalDatum.DepthLocation.PadRight(24, " "c)
                strList.Add(hs)
            End If

            ' The grid, height and angular unit records are added whatever the flags say: metres
            ' with a factor of 1 written to 12 decimals, and degrees.
            strList.Add(("H2000 GRID UNIT".PadRight(32, " "c) & "1Metre".PadRight(25, " "c) & 1.ToString("0.000000000000", InvCult).PadLeft(15, " "c)).PadRight(80, " "c))
            strList.Add(("H2001 HEIGHT UNIT".PadRight(32, " "c) & "1Metre".PadRight(25, " "c) & 1.ToString("0.000000000000", InvCult).PadLeft(15, " "c)).PadRight(80, " "c))
            strList.Add(("H2002 ANGULAR UNIT".PadRight(32, " "c) & "1Degree".PadRight(48, " "c)).PadRight(48, " "c))

            If IsAnnotationEnabled = True Then
                ' Splitting is on single spaces only, so line breaks or tabs inside Annotations
                ' stay inside a word. String.Split returns at least one element, so an empty
                ' annotation still yields an H2600 line.
                Dim strArr() As String = Annotations.Split(" "c)

                If strArr.Count > 0 Then
                    Dim hs As String = "H2600 "
                    For i = 0 To strArr.Count - 1
                        ' Length of the line being built: the characters after the last line feed,
                        ' or the whole string before the first break.
                        Dim lineLen As Integer = hs.Length - (hs.LastIndexOf(ControlChars.Lf) + 1)
                        ' A word that would take the current line past 73 characters starts a new
                        ' H2600 line. At length 70 a 5-letter word moves down, while a 3-letter
                        ' word stays because 73 is not over the limit.
                        If lineLen + strArr(i).Length > 73 Then
                            If strArr(i).Length > 74 Then
                                ' A word over 74 characters is split so that the first part fills
                                ' the current line to 74 columns. For example, with lineLen 6 a
                                ' 100-character word keeps 68 characters here and moves the other
                                ' 32 to a new "H2600 " line; a longer rest takes 67 characters a line.
                                Dim tmpStr As String = strArr(i).Substring(0, 74 - lineLen)
                                Dim tmpStr1 As String = strArr(i).Substring(74 - lineLen, strArr(i).Length - tmpStr.Length)
                                hs &= tmpStr & vbCrLf & "H2600 " & String.Join(vbCrLf & "H2600 ", tmpStr1.Chunk(67).Select(Function(c) New String(c))) & " "
                            Else
                                ' The word opens the new line after its "H2600 " prefix; each word
                                ' carries a trailing space as its separator.
                                hs &= vbCrLf & "H2600 " & strArr(i) & " "
                            End If

                        Else
                            hs &= strArr(i) & " "
                        End If
                    Next
                    ' The whole annotation becomes one list entry with embedded CR LF breaks, and
                    ' its lines are not padded to 80.
                    strList.Add(hs)
                End If
            End If

            ' The unit records were added unconditionally above, so this branch is taken whenever
            ' this point is reached; every entry, the last one included, ends with CR LF.
            If strList.Count > 0 Then
                Dim txt As String = ""
                For i As Integer = 0 To strList.Count - 1
                    txt &= strList(i) & vbCrLf
                Next
                Return txt
            End If

        End If

        ' Reached only when VesselDefinitions is Nothing.
        Return Nothing
    End Function


    ''' <summary>
    ''' Chooses the layout by parameter count. Three values make a translation-only H1401/H1501
    ''' record, 8 a seven-value record, and 11 that record plus an H2600 line for the last three.
    ''' Any other count gives one H2600 name-value line per parameter. The result is one string,
    ''' possibly with CR LF breaks, which the caller adds as a single list entry.
    ''' </summary>
    Private Function FormatTransformationParameters(ByVal params As List(Of JakDatum.ParamNameValue), ByVal IsSurveyDatum As Boolean) As String
        Dim locStr As String = ""
        Dim locStr2 As String = "H2600 EXTRA PARAMETERS".PadRight(32, " "c)
        Dim txt As String = ""

        If IsSurveyDatum = True Then
            locStr = "H1401 TRANSFORMATION PARAMETER".PadRight(32, " "c)
        Else
            locStr = "H1501 TRANSFORMATION PARAMETER".PadRight(32, " "c)
        End If

        ' Each of the three values gets one decimal in 6 columns, so -87 becomes " -87.0"; the 50
        ' columns are then padded to 80.
        If params.Count = 3 Then    'Geocentric Translation
            locStr &= params(0).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(1).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(2).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr = locStr.PadRight(80, " "c)
            Return locStr
        ElseIf params.Count = 8 Then    'Standard Bursa Wolf
            Dim tmp_rx As Double
            Dim tmp_ry As Double
            Dim tmp_rz As Double

            ' When the seventh value is 0 the three rotations keep their sign, and any other value
            ' negates all three. Each rotation is passed through RadDeg and multiplied by 3600, so
            ' a RadDeg result of 0.0001 becomes 0.36, written " 0.360".
            If params(6).Value = 0 Then
                tmp_rx = RadDeg(params(3).Value) * 3600
                tmp_ry = RadDeg(params(4).Value) * 3600
                tmp_rz = RadDeg(params(5).Value) * 3600
            Else
                tmp_rx = -(RadDeg(params(3).Value) * 3600)
                tmp_ry = -(RadDeg(params(4).Value) * 3600)
                tmp_rz = -(RadDeg(params(5).Value) * 3600)
            End If


            locStr &= params(0).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(1).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(2).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            ' Rotations get three decimals in 6 columns; PadLeft never trims, so a value needing
            ' more than 6 characters widens the record.
            locStr &= tmp_rx.ToString("0.000", InvCult).PadLeft(6, " "c)
            locStr &= tmp_ry.ToString("0.000", InvCult).PadLeft(6, " "c)
            locStr &= tmp_rz.ToString("0.000", InvCult).PadLeft(6, " "c)
            ' The eighth value takes 7 decimals in 10 columns, which brings the record to 78
            ' columns before it is padded to 80.
            locStr &= params(7).Value.ToString("0.0000000", InvCult).PadLeft(10, " "c)
            locStr = locStr.PadRight(80, " "c)
            Return locStr
        ElseIf params.Count = 11 Then    'Extended Bursa Wolf
            Dim tmp_rx As Double
            Dim tmp_ry As Double
            Dim tmp_rz As Double

            If params(6).Value = 0 Then
                tmp_rx = RadDeg(params(3).Value) * 3600
                tmp_ry = RadDeg(params(4).Value) * 3600
                tmp_rz = RadDeg(params(5).Value) * 3600
            Else
                tmp_rx = -(RadDeg(params(3).Value) * 3600)
                tmp_ry = -(RadDeg(params(4).Value) * 3600)
                tmp_rz = -(RadDeg(params(5).Value) * 3600)
            End If


            locStr &= params(0).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(1).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= params(2).Value.ToString("0.0", InvCult).PadLeft(6, " "c)
            locStr &= tmp_rx.ToString("0.000", InvCult).PadLeft(6, " "c)
            locStr &= tmp_ry.ToString("0.000", InvCult).PadLeft(6, " "c)
            locStr &= tmp_rz.ToString("0.000", InvCult).PadLeft(6, " "c)
            locStr &= params(7).Value.ToString("0.0000000", InvCult).PadLeft(10, " "c)
            ' The ninth to eleventh values go on a second line after the 32-column H2600 EXTRA
            ' PARAMETERS label, 16 columns each, filling 32 + 48 = 80.
            locStr2 &= params(8).Value.ToString("0.000", InvCult).PadLeft(16, " "c)
            locStr2 &= params(9).Value.ToString("0.000", InvCult).PadLeft(16, " "c)
            locStr2 &= params(10).Value.ToString("0.000", InvCult).PadLeft(16, " "c)
            locStr = locStr.PadRight(80, " "c)
            locStr2 = locStr2.PadRight(80, " "c)
            Return locStr & vbCrLf & locStr2
        Else
            ' Each parameter becomes its own line preceded by CR LF, so the text begins with a
            ' line break, and an empty parameter list gives an empty result.
            For Each prms In params
                txt &= vbCrLf & ("H2600 " & prms.Name & " " & prms.Value.ToString(InvCult)).PadRight(80, " "c)
            Next
            Return txt
        End If

    End Function


    ''' <summary>
    ''' To the XML.
    ''' </summary>
    ''' <returns>XElement.</returns>
    Public Function ToXml() As XElement
        ' Builds the XML read back by the XElement constructor with the same element names. The
        ' constructor looks sections up by name, so their order here need not match its reading
        ' order. Vessels holds both vessel flags followed by one element per vessel.
        Dim Xvessels As New XElement("Vessels")
        Xvessels.Add(New XElement("DefinitionsEnabled", IsVesselDefinitionsEnabled))
        Xvessels.Add(New XElement("OffsetsEnabled", IsVesselOffsetsEnabled))
        For Each vessel In VesselDefinitions

            Xvessels.Add(vessel.ToXml)

        Next

        Dim hd As New XElement("P190Header")
        ' Values go through the public properties, and XElement writes Booleans as true or false,
        ' which CBool in the constructor reads back.
        hd.Add(New XElement("SurveyArea", New XElement("Enabled", IsSurveyAreaEnabled), New XElement("Value", SurveyArea)))
        hd.Add(New XElement("SurveyDetails", New XElement("Enabled", IsSurveyDetailEnabled), New XElement("Value", SurveyDetails)))
        ' Dates are stored as yyyy-MM-dd, the only form the constructor's ParseExact accepts, so
        ' the time of day is dropped.
        hd.Add(New XElement("SurveyDate", New XElement("Enabled", IsSurveyDateEnabled), New XElement("Value", SurveyDate.ToString("yyyy-MM-dd", InvCult))))
        hd.Add(New XElement("TapeDate", New XElement("Enabled", IsTapeDateEnabled), New XElement("Value", TapeDate.ToString("yyyy-MM-dd", InvCult))))
        hd.Add(New XElement("TapeVersion", New XElement("Enabled", IsTapeVersionEnabled), New XElement("Value", TapeVersion)))
        hd.Add(New XElement("LinePrefix", New XElement("Enabled", IsLinePrefixEnabled), New XElement("Value", LinePrefix)))
        hd.Add(New XElement("ClientDetails", New XElement("Enabled", IsClientDetailsEnabled), New XElement("Value", ClientDetails)))
        hd.Add(New XElement("GeophisicalContractorDetails", New XElement("Enabled", IsGeophisicalContractorDetailsEnabled), New XElement("Value", GeophisicalContractorDetails)))
        hd.Add(New XElement("PositioningContractorDetails", New XElement("Enabled", IsPositioningContractorDetailsEnabled), New XElement("Value", PositioningContractorDetails)))
        hd.Add(New XElement("PositioningProcessingDetails", New XElement("Enabled", IsPositioningProcessingDetailsEnabled), New XElement("Value", PositioningProcessingDetails)))
        hd.Add(New XElement("PositioningSystemDetails", New XElement("Enabled", IsPositioningSystemDetailsEnabled), New XElement("Value", PositioningSystemDetails)))
        ' XElement writes the Single in invariant form, which Single.Parse with InvCult reads
        ' back.
        hd.Add(New XElement("ClockTimeOffset", New XElement("Enabled", IsClockTimeOffsetEnabled), New XElement("Value", ClockTimeOffset)))
        ' CDATA stores the annotation text verbatim; reading Value in the constructor returns it
        ' without the wrapper.
        hd.Add(New XElement("Annotations", New XElement("Enabled", IsAnnotationEnabled), New XElement("Value", New XCData(Annotations))))
        ' Each nested object writes its own element, which the constructor expects under the child
        ' names P190PointIdentity, P190VerticalDatums and Projection.
        hd.Add(New XElement("CoordinateLocation", New XElement("Enabled", IsCoordinateLocationEnabled), CoordinateLocation.ToXml))
        hd.Add(New XElement("VerticalDatum", New XElement("Enabled", IsVerticalDatumEnabled), VerticalDatum.ToXml))
        hd.Add(New XElement("GeodeticDatumSurvey", New XElement("Enabled", IsGeodeticDatumSurveyEnabled), GeodeticDatumSurvey.ToXml))
        hd.Add(New XElement("GeodeticDatumPost", New XElement("Enabled", IsGeodeticDatumPostEnabled), GeodeticDatumPost.ToXml))

        hd.Add(Xvessels)

        Return hd

    End Function
End Class
