' Builds one delimited text from a set of XML track documents on a background task. Each document
' is loaded into a TrackLine, and each of its points becomes one row. The columns follow the order
' of ExportArguments.Fields, and each column is formatted with its own format string. An optional
' first row holds the field names, and the rows from all documents are joined in list order with
' no break between documents.
Imports System.Xml.Linq

Public Class FilesToCsv


    Public Function GetCsvDocumentsAsync(ExportSettings As ExportArguments) As Task(Of String)
        Return Task.Factory.StartNew (Function() ToCsvDocument(ExportSettings))
    End Function

    Private Function ToCsvDocument(ExportSettings As ExportArguments) As String
        Dim Result As String = ""
        Dim Separator As String = ExportSettings.FieldSeparator
        Dim EndChar As String = vbCrLf
        ' Header cells are the enum member names, e.g. "PositionX", so renaming an AvailableValues
        ' member changes the exported header.
        If ExportSettings.AddHeaderLine Then
            Result = String.Join(ExportSettings.FieldSeparator, ExportSettings.Fields.Select(Function(f) f.Value.ToString)) & vbCrLf
        End If
        For Each doc As XDocument In ExportSettings.TrackFiles
            Dim CurrentTrack As New TrackLine(doc)

            For Each point As TrackPoint In CurrentTrack.Points
                ' The separator goes before every column except the first, and CRLF goes after the
                ' last, so a row reads "a,b,c" plus CRLF; with an empty Fields list no data rows
                ' are written.
                For z = 0 To ExportSettings.Fields.Count - 1
                    Separator = If(z = 0, "", ExportSettings.FieldSeparator)
                    EndChar = If(z = ExportSettings.Fields.Count - 1, vbCrLf, "")

                    ' Numbers and times are formatted by ToString with the field's format string
                    ' under the current culture, so the decimal mark and the text for NaN depend
                    ' on that culture.
                    Select Case ExportSettings.Fields(z).Value
                        Case AvailableValues.Time
                            Result &= Separator &
                                     point.Time.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.EventNumber
                            Result &= Separator &
                                     point.EventNumber.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.PositionX
                            Result &= Separator &
                                     point.Position.X.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.PositionY
                            Result &= Separator &
                                     point.Position.Y.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.PositionZ
                            Result &= Separator &
                                     point.Position.Z.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.MetricKP
                            ' Non-metric output multiplies by 0.001, e.g. a stored 1250 is written
                            ' as 1.25, which reverses the import's factor of 1000.
                            Dim m = If(ExportSettings.Fields(z).IsMetric, 1, 0.001)
                            Result &= Separator &
                                     (point.MetricKP * m).ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.DCC
                            Result &= Separator &
                                     point.DCC.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.Heading
                            Result &= Separator &
                                     point.Heading.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.FishLayback
                            Result &= Separator &
                                     point.FishLayback.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.FishOffset
                            Result &= Separator &
                                     point.FishOffset.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        Case AvailableValues.FishHeight
                            Result &= Separator &
                                     point.FishHeight.ToString(ExportSettings.Fields(z).FormatString) &
                                     EndChar
                        ' The track name ignores FormatString and is written as it is, with no
                        ' quoting.
                        Case AvailableValues.TrackName
                            Result &= Separator &
                                     CurrentTrack.Name &
                                     EndChar
                    End Select
                Next
            Next


        Next


        Return Result
    End Function

#Region "Privates"

    ''' <summary>
    ''' Member order sets the numeric values, and member names supply the header text.
    ''' </summary>
    Enum AvailableValues
        Time
        EventNumber
        PositionX
        PositionY
        PositionZ
        MetricKP
        DCC
        Heading
        FishLayback
        FishOffset
        FishHeight
        TrackName
    End Enum



#End Region

    ''' <summary>
    ''' TrackFiles are exported in list order, and FieldSeparator is a single character placed
    ''' between columns.
    ''' </summary>
    Public Class ExportArguments
        Public TrackFiles As List(Of XDocument)
        Public FieldSeparator As Char
        Public Fields As List(Of FormattedField)
        Public AddHeaderLine As Boolean
    End Class

    ''' <summary>
    ''' IsMetric affects only MetricKP columns, and FormatString is not used for TrackName.
    ''' </summary>
    Public Class FormattedField
        Public Value As AvailableValues
        Public FormatString As String
        Public IsMetric As Boolean
    End Class

End Class
