Imports System.Globalization
Imports JakDatum

Public Class P190Tests

    ''' <summary>
    ''' Zone 31 north on a default Ellipsoid. The project test compares a projection read back from
    ''' XML against it.
    ''' </summary>
    Private Shared ReadOnly Utm31N As New ProjTransverseMercatorUniversal(New Ellipsoid, "U.T.M. Zone 31 Hemisphere North", "UTM31N", 31, True)

    ''' <summary>
    ''' Latitude and longitude in degrees of a UTM zone 31 north point on WGS84, from Krüger's
    ''' series to the third order in n.
    ''' </summary>
    Private Shared Function Geographic(easting As Double, northing As Double) As (Latitude As Double, Longitude As Double)
        ' WGS84 flattening. n is the third flattening and a is the rectifying radius of the
        ' series.
        Dim f = 1 / 298.257223563
        Dim n = f / (2 - f)
        Dim a = 6378137 / (1 + n) * (1 + n ^ 2 / 4 + n ^ 4 / 64)
        Dim beta = {n / 2 - 2 * n ^ 2 / 3 + 37 * n ^ 3 / 96, n ^ 2 / 48 + n ^ 3 / 15, 17 * n ^ 3 / 480}
        Dim delta = {2 * n - 2 * n ^ 2 / 3 - 2 * n ^ 3, 7 * n ^ 2 / 3 - 8 * n ^ 3 / 5, 56 * n ^ 3 / 15}
        ' 0.9996 is the UTM scale factor and 500000 the false easting. No false northing is
        ' removed, so only northern points are handled.
        Dim xi = northing / (0.9996 * a), eta = (easting - 500000) / (0.9996 * a)
        Dim xi1 = xi, eta1 = eta
        For j = 1 To 3
            xi1 -= beta(j - 1) * Math.Sin(2 * j * xi) * Math.Cosh(2 * j * eta)
            eta1 -= beta(j - 1) * Math.Cos(2 * j * xi) * Math.Sinh(2 * j * eta)
        Next
        Dim chi = Math.Asin(Math.Sin(xi1) / Math.Cosh(eta1))
        Dim latitude = chi
        For j = 1 To 3
            latitude += delta(j - 1) * Math.Sin(2 * j * chi)
        Next
        ' 3 degrees is the central meridian of zone 31, so an easting of 500000 gives a longitude
        ' of exactly 3.
        Return (latitude * 180 / Math.PI, 3 + Math.Atan2(Math.Sinh(eta1), Math.Cos(xi1)) * 180 / Math.PI)
    End Function

    ''' <summary>
    ''' Degrees from the P1/90 DDMMSS.ss or DDDMMSS.ss text.
    ''' </summary>
    Private Shared Function Degrees(text As String) As Double
        ' The last five characters are seconds with two decimals and the two before them are
        ' minutes; the rest is degrees. For 0030000.00 that gives 3 + 0/60 + 0/3600 = 3. The
        ' hemisphere letter is not read.
        Dim seconds = Double.Parse(text.Substring(text.Length - 5), CultureInfo.InvariantCulture)
        Dim minutes = Integer.Parse(text.Substring(text.Length - 7, 2))
        Return Integer.Parse(text.Substring(0, text.Length - 7)) + minutes / 60 + seconds / 3600
    End Function

    ''' <summary>
    ''' Event numbers start at 100 and times step by one second, so each record's point number and
    ''' time follow from its index.
    ''' </summary>
    Private Shared Function TrackDocument(ParamArray positions As Point3D()) As XDocument
        Dim track As New TrackLine With {.Name = "L-1"}
        For i = 0 To positions.Length - 1
            track.Points.Add(New TrackPoint With {.Position = positions(i), .EventNumber = 100 + i, .Time = New Date(2026, 3, 1, 10, 0, i)})
        Next
        Return track.ToXmlDocument()
    End Function

    <Fact>
    Public Async Function ExportWritesEightyColumnRecordsWithTheSurveyDatumPositions() As Task
        ' The first point sits on the central meridian, the second east of it, and the third on
        ' the equator with no depth.
        Dim positions = {New Point3D(500000, 5761038.2, 25.3), New Point3D(650000, 5800000, 30), New Point3D(600000, 0, Double.NaN)}
        Dim args As New FileToP190.ExportArguments With {.TrackFile = TrackDocument(positions)}
        args.HeaderInfo.IsGeodeticDatumSurveyEnabled = True

        ' Splitting on CRLF leaves an empty string after the final line ending, and SkipLast
        ' removes it before the lengths are checked.
        Dim lines = (Await New FileToP190().GetP190DocumentAsync(args)).Split(vbCrLf).SkipLast(1).ToArray()

        Assert.All(lines, Sub(l) Assert.Equal(80, l.Length))
        Assert.Contains(lines, Function(l) l.StartsWith("H1400 GEODETIC DATUM SURVEYED   WGS84       WGS84        6378137.000 298.2572236"))
        Assert.Contains(lines, Function(l) l.StartsWith("H1401 TRANSFORMATION PARAMETER     0.0   0.0   0.0"))
        Assert.Contains(lines, Function(l) l.StartsWith("H1800"))
        Dim records = lines.Where(Function(l) Not l.StartsWith("H")).ToArray()
        ' S, then the padded line name, then the point number right-aligned to end at column 25: 1
        ' + 3 + 18 + 3 = 25 characters.
        Assert.Equal("SL-1" & Space(18) & "100", records(0).Substring(0, 25))
        Assert.Equal("0030000.00E", records(0).Substring(35, 11))
        ' From column 47 come the easting and northing in nine characters each and the depth in
        ' six. Then come the day of year, the HHMMSS time and a final blank, 34 characters in all,
        ' reaching 80.
        Assert.Equal(" 500000.05761038.2  25.3060100000 ", records(0).Substring(46))
        For i = 0 To positions.Length - 1
            Dim expected = Geographic(positions(i).X, positions(i).Y)
            ' The tolerance is just over half of 0.01 arcseconds, the last digit printed, so
            ' rounding passes but a misplaced digit does not.
            Assert.Equal(expected.Latitude, Degrees(records(i).Substring(25, 9)), 0.0051 / 3600)
            Assert.Equal(expected.Longitude, Degrees(records(i).Substring(35, 10)), 0.0051 / 3600)
        Next

        args.HeaderInfo.IsGeodeticDatumSurveyEnabled = False
        ' Two characters are cut from the front of the name, so L-1 becomes 1, padded with blanks.
        args.NumberOfCharsToSubtractFromNames = 2
        Dim plain = Await New FileToP190().GetP190DocumentAsync(args)

        Dim record = plain.Split(vbCrLf).First(Function(l) l.StartsWith("S"))
        Assert.Equal("S1" & Space(14), record.Substring(0, 16))
        ' With the survey datum off, the latitude and longitude columns, 26 to 46, are left blank.
        Assert.Equal(New String(" "c, 21), record.Substring(25, 21))
    End Function

    <Fact>
    Public Sub HeaderSettingsGoToXmlAndBackUnchanged()
        Dim header As New P190Header With {.SurveyArea = "North Sea", .SurveyDetails = "Route survey", .TapeVersion = "1",
            .LinePrefix = "Site.A", .ClientDetails = "Client", .GeophisicalContractorDetails = "Geo", .PositioningContractorDetails = "Pos",
            .PositioningProcessingDetails = "Proc", .PositioningSystemDetails = "GNSS", .ClockTimeOffset = 5.5F,
            .Annotations = "Depths are reduced to mean sea level",
            .GeodeticDatumSurvey = New ProjTransverseMercatorUniversal(New Ellipsoid, "U.T.M. Zone 32 Hemisphere South", "UTM32S", 32, False),
            .GeodeticDatumPost = New ProjMercatorPseudo(New Ellipsoid, "Pseudo Mercator", "PSM", 15, 100, 200)}
        ' Every Is...Enabled property is switched on by reflection, so each optional header line
        ' takes part in both comparisons.
        For Each flag In GetType(P190Header).GetProperties().Where(Function(p) p.Name.StartsWith("Is") AndAlso p.Name.EndsWith("Enabled"))
            flag.SetValue(header, True)
        Next
        header.CoordinateLocation.SelectedIdentity = P190PointIdentity.PointID.TailbuoyPosition
        header.VerticalDatum.VerticalDatum = P190VerticalDatums.VerticalDatums.MeanSeaLevel
        For v = 1 To 2
            Dim vessel As New P190Vessel With {.Name = "Vessel " & v}
            vessel.Sources.Add("Gun " & v)
            vessel.Streamers.Add("Streamer " & v)
            vessel.Others.Add("Buoy " & v)
            vessel.Offsets.Add(New P190Offset With {.Name = "GNSS " & v, .X = 1.25 * v, .Y = -3.5})
            vessel.Offsets.Add(New P190Offset With {.Name = "Gun " & v, .X = 0, .Y = -40, .IsPolar = True})
            header.VesselDefinitions.Add(vessel)
        Next
        Dim xml = header.ToXml().ToString()

        ' Loaded on a machine whose decimal separator is a comma.
        Dim previous = UseCommaCulture()
        ' The XML is written in the current culture and read in a comma culture, so values such as
        ' 5.5 and 2.5 must survive the switch.
        Dim loaded As New P190Header(XElement.Parse(xml))
        CultureInfo.CurrentCulture = previous

        Assert.Equal(xml, loaded.ToXml().ToString())
        Assert.Equal(header.GetHeaderStrings(), loaded.GetHeaderStrings())
        Assert.Equal(5.5F, loaded.ClockTimeOffset)
        Assert.Equal(P190VerticalDatums.VerticalDatums.MeanSeaLevel, loaded.VerticalDatum.VerticalDatum)
        Assert.Equal("Gun 2", loaded.VesselDefinitions(1).Offsets(1).Name)
        Assert.Equal(2.5, loaded.VesselDefinitions(1).Offsets(0).X)
        Assert.IsType(Of ProjMercatorPseudo)(loaded.GeodeticDatumPost)
        Dim grid As New Point3D(123456.7, 7654321.2, 0)
        ' The projections are compared by converting the same grid point with each and checking
        ' the results to 12 decimals.
        Assert.Equal(header.GeodeticDatumPost.ToGeographic(grid).Y, loaded.GeodeticDatumPost.ToGeographic(grid).Y, 12)
        Assert.Equal(header.GeodeticDatumSurvey.ToGeographic(grid).X, loaded.GeodeticDatumSurvey.ToGeographic(grid).X, 12)
    End Sub

    <Fact>
    Public Sub HeaderWithAnUnreadableSurveyDatumFallsBackToUtm31NDisabled()
        Dim xml = New P190Header With {.IsGeodeticDatumSurveyEnabled = True,
            .GeodeticDatumSurvey = New ProjMercatorPseudo(New Ellipsoid, "Pseudo Mercator", "PSM", 0, 0, 0)}.ToXml()
        xml.Element("GeodeticDatumSurvey").Element("Projection").SetAttributeValue("Type", "Unknown")

        Dim loaded As New P190Header(xml)

        ' Instead of failing, loading is expected to switch the survey datum off and put a zone 31
        ' north projection in its place.
        Assert.False(loaded.IsGeodeticDatumSurveyEnabled)
        Assert.Equal("UTM31N", loaded.GeodeticDatumSurvey.ShortName)
        Assert.IsType(Of ProjTransverseMercatorUniversal)(loaded.GeodeticDatumSurvey)
    End Sub

    <Fact>
    Public Sub ProjectFileKeepsNameAndProjectionAndBuildsItsFolders()
        Dim project As New NavProject With {.Name = "Alpha", .ProjectCRS = Utm31N}

        ' The second argument is the base folder. Paths are expected as that folder, a backslash,
        ' the project name, then the subfolder or file.
        Dim loaded As New NavProject(XDocument.Parse(project.ToXmlDocument().ToString()), "/survey")

        Assert.Equal("Alpha", loaded.Name)
        Assert.Equal("UTM31N", loaded.ProjectCRS.ShortName)
        Assert.Equal(Utm31N.ToGeographic(New Point3D(600000, 5800000, 0)).Y, loaded.ProjectCRS.ToGeographic(New Point3D(600000, 5800000, 0)).Y, 12)
        Assert.Equal("/survey\Alpha\Tracks", loaded.TrackFolder)
        Assert.Equal("/survey\Alpha\P190Header.cfg", loaded.P190HeaderFile)

        Dim unreadable = project.ToXmlDocument()
        unreadable.Root.Element("Projection").SetAttributeValue("Type", "Unknown")
        Dim withoutCrs As New NavProject(unreadable)
        Assert.Equal("Alpha", withoutCrs.Name)
        ' Unlike the header, a project with an unreadable projection is expected to load with no
        ' projection at all.
        Assert.Null(withoutCrs.ProjectCRS)
    End Sub

End Class
