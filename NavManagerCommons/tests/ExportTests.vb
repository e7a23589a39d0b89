''' <summary>
''' Checks the whole text that the CSV and CoDA exporters produce from one saved track document,
''' line endings included. Both tests load the same track.xml, whose second point holds NaN where
''' the first has DCC -2.50.
''' </summary>
Public Class ExportTests

    <Fact>
    Public Async Function CsvWritesTheChosenFieldsWithTheirFormatsAndSeparator() As Task
        Dim args As New FilesToCsv.ExportArguments With {
            .TrackFiles = New List(Of XDocument) From {XDocument.Load(DataPath("track.xml"))}, .FieldSeparator = ";"c, .AddHeaderLine = True,
            .Fields = New List(Of FilesToCsv.FormattedField) From {
                New FilesToCsv.FormattedField With {.Value = FilesToCsv.AvailableValues.Time, .FormatString = "yyyy-MM-dd HH:mm:ss.fff"},
                New FilesToCsv.FormattedField With {.Value = FilesToCsv.AvailableValues.PositionX, .FormatString = "0.0"},
                New FilesToCsv.FormattedField With {.Value = FilesToCsv.AvailableValues.MetricKP, .FormatString = "0.000", .IsMetric = False},
                New FilesToCsv.FormattedField With {.Value = FilesToCsv.AvailableValues.DCC, .FormatString = "0.00"},
                New FilesToCsv.FormattedField With {.Value = FilesToCsv.AvailableValues.TrackName}}}

        Dim text = Await New FilesToCsv().GetCsvDocumentsAsync(args)

        ' Columns follow the order of Fields, and the header uses the value names. NaN passes
        ' through the number format as the text NaN, and the last line also ends with CRLF.
        Assert.Equal("Time;PositionX;MetricKP;DCC;TrackName" & vbCrLf &
                     "2026-03-01 10:00:00.000;500000.0;1.500;-2.50;L-1" & vbCrLf &
                     "2026-03-01 10:00:01.500;500010.0;1.510;NaN;L-1" & vbCrLf, text)
    End Function

    <Fact>
    Public Async Function CodaWritesEveryColumnWithStarsForFieldsNotChosenAndForNaN() As Task
        Dim args As New FileToCoda.ExportArguments With {.TrackFile = XDocument.Load(DataPath("track.xml"))}
        With args.Fields
            .PositionY = False
            .PositionZ = True
            .Heading = True
            .KP = True
            .DCC = True
            .FishHeight = True
        End With

        Dim text = Await New FileToCoda().GetCodaDocumentAsync(args)

        ' All eleven columns appear whatever is chosen. A star marks a column left off, such as
        ' NORTHING, or a NaN value, as in the second row. Time is written as Unix seconds with
        ' three decimals.
        Assert.Equal("DATE_UTC	FIXNO	EASTING	NORTHING	HEADING	KP	DCC	LAYBACK	OFFSET	FISH_HEIGHT	WATER_DEPTH" & vbCrLf &
                     "1772359200.000	12	500000.00	*	90.000	1.50000	-2.50	*	*	3.25	-25.30" & vbCrLf &
                     "1772359201.500	13	500010.00	*	91.000	1.51000	*	*	*	*	*" & vbCrLf, text)
    End Function

End Class
