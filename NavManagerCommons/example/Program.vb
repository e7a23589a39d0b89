''' <summary>
''' Runs the library's jobs on the sample files: imports a delimited log, a route and a terrain
''' grid, computes KP, DCC and elevation, saves the tracks as XML and writes the CSV, CoDA and
''' P1/90 exports into the folder given as the first argument, reads the P1/90 files back and
''' prints what it made.
''' </summary>
Module Program

    Sub Main(args As String())
        ' A relative output path resolves against the working directory, while the samples are
        ' looked up beside the executable.
        Dim output = If(args.Length > 0, args(0), "output")
        Dim samples = Path.Combine(AppContext.BaseDirectory, "samples")
        Directory.CreateDirectory(output)
        Dim import As New AsyncStreamImport

        ' Column numbers count from 1. One header line is skipped, and the time column is parsed
        ' with TimeFormat.
        Dim logSettings As New ParseSettings With {.HeaderLines = 1, .FieldName = 1, .FieldX = 2, .FieldY = 3,
            .FieldTime1 = 4, .TimeFormat = "yyyy-MM-dd HH:mm:ss", .FieldEvent = 5}
        Dim tracks = import.GetTrackDocumentAsync(File.OpenRead(Path.Combine(samples, "survey.csv")), logSettings).Result
        Dim route = import.GetRouteDocumentAsync(File.OpenRead(Path.Combine(samples, "route.xml")), "Export cable").Result
        Dim terrain = import.GetTerrainDocumentAsync(File.OpenRead(Path.Combine(samples, "seabed.asc")), "Seabed").Result

        Dim editSettings As New AsyncTrackEdit.EditSettings With {.TrackFiles = tracks, .RefRoute = route, .RefTerrain = terrain,
            .IsKpComputed = True, .IsDccComputed = True}
        Dim edit As New AsyncTrackEdit
        ' Both edits change the same TrackPoint objects in place, so each task is waited on before
        ' the next one starts. KP and DCC come from projecting X and Y onto the route. Elevation
        ' then replaces Z wherever the grid gives a value.
        edit.GetTrackKpDccAsync(editSettings).Wait()
        edit.GetTrackElevetionAsync(editSettings).Wait()

        Console.WriteLine($"Route '{route.Name}': {route.SegmentCount} segments, {route.Lenght:0.00} m")
        Dim written As New List(Of String)
        Dim documents As New List(Of XDocument)
        For Each track In tracks
            Dim first = track.Points.First
            Console.WriteLine($"Track {track.Name}: {track.Points.Count} points, first KP {first.MetricKP:0.00} m, DCC {first.DCC:0.00} m, Z {first.Position.Z:0.00} m")
            ' The XML is built after the edits, so it carries KP, DCC and the new Z. Every
            ' exporter below reads this document, not the TrackLine.
            Dim document = track.ToXmlDocument()
            documents.Add(document)
            written.Add(Save(output, track.Name & ".xml", document.ToString()))

            Dim codaArgs As New FileToCoda.ExportArguments With {.TrackFile = document}
            codaArgs.Fields.PositionZ = True
            codaArgs.Fields.KP = True
            codaArgs.Fields.DCC = True
            written.Add(Save(output, track.Name & ".coda", New FileToCoda().GetCodaDocumentAsync(codaArgs).Result))

            Dim p190Args As New FileToP190.ExportArguments With {.TrackFile = document}
            p190Args.HeaderInfo.SurveyArea = "Sample survey"
            p190Args.HeaderInfo.IsSurveyAreaEnabled = True
            p190Args.HeaderInfo.IsGeodeticDatumSurveyEnabled = True
            written.Add(Save(output, track.Name & ".p190", New FileToP190().GetP190DocumentAsync(p190Args).Result))
        Next

        ' The CSV exporter takes all the documents at once and returns one text, which is why they
        ' are collected inside the loop.
        Dim csvArgs As New FilesToCsv.ExportArguments With {.TrackFiles = documents, .FieldSeparator = ","c, .AddHeaderLine = True,
            .Fields = New List(Of FilesToCsv.FormattedField)}
        For Each field In {FilesToCsv.AvailableValues.TrackName, FilesToCsv.AvailableValues.EventNumber, FilesToCsv.AvailableValues.PositionX,
                           FilesToCsv.AvailableValues.PositionY, FilesToCsv.AvailableValues.PositionZ, FilesToCsv.AvailableValues.MetricKP,
                           FilesToCsv.AvailableValues.DCC}
            ' Event numbers are written as whole numbers and every other field with two decimals.
            csvArgs.Fields.Add(New FilesToCsv.FormattedField With {.Value = field, .FormatString = If(field = FilesToCsv.AvailableValues.EventNumber, "0", "0.00"), .IsMetric = True})
        Next
        written.Add(Save(output, "tracks.csv", New FilesToCsv().GetCsvDocumentsAsync(csvArgs).Result))

        For Each track In tracks
            ' P1/90 data records give only the day of year and the time, so the year is taken from
            ' the first point of the track that was exported.
            Dim readBack = import.GetTrackDocumentAsync(File.OpenRead(Path.Combine(output, track.Name & ".p190")), track.Points.First.Time.Year).Result
            For Each p190Track In readBack
                Console.WriteLine($"Read back from {track.Name}.p190: track {p190Track.Name}, {p190Track.Points.Count} points, last event {p190Track.Points.Last.EventNumber}")
            Next
        Next
        Console.WriteLine("Files written: " & String.Join(", ", written))
    End Sub

    ''' <summary>
    ''' Returns the file name alone, so the caller can list what it wrote.
    ''' </summary>
    Private Function Save(folder As String, name As String, text As String) As String
        File.WriteAllText(Path.Combine(folder, name), text)
        Return name
    End Function

End Module
