' Turns a track XML document into tab-separated text with one row per track point, optionally
' preceded by a row of column names. GetCodaDocumentAsync hands the whole job to ToCodaDocument on
' a background task, which wraps the XDocument in a TrackLine and walks its Points in order.
' ExportArguments bundles that document with a FieldStatus whose flags decide, column by column,
' whether a real value or an asterisk placeholder is written, so every row keeps the same eleven
' columns whatever is switched on.
Imports System.Globalization
Imports JakRoute
Imports System.Xml.Linq
Imports JakStringFormats
Public Class FileToCoda
#Region "Definitions"
    ''' <summary>
    ''' Input bundle for one export; both members start as new, empty objects rather than Nothing.
    ''' </summary>
    Public Class ExportArguments
        Public TrackFile As XDocument = New XDocument
        Public Fields As FieldStatus = New FieldStatus
    End Class

    ''' <summary>
    ''' One flag per optional column. HeaderLine, EventNumber and both horizontal position flags
    ''' start on and the rest start off, so by default heading, KP, DCC, fish values and depth come
    ''' out as asterisks. The time column has no flag and is always written.
    ''' </summary>
    Public Class FieldStatus
        Public HeaderLine As Boolean = True
        Public EventNumber As Boolean = True
        Public PositionX As Boolean = True
        Public PositionY As Boolean = True
        Public PositionZ As Boolean = False
        Public Heading As Boolean = False
        Public KP As Boolean = False
        Public DCC As Boolean = False
        Public FishHeight As Boolean = False
        Public FishLayback As Boolean = False
        Public FishOffset As Boolean = False
    End Class

#End Region
#Region "Public"

    ''' <summary>
    ''' Runs the export on a thread-pool task through Task.Factory.StartNew, so any exception thrown
    ''' while building the text faults the returned task instead of surfacing here.
    ''' </summary>
    Public Function GetCodaDocumentAsync(ExportSettings As ExportArguments) As Task(Of String)
        Return Task.Factory.StartNew(Of String)(Function() ToCodaDocument(ExportSettings))
    End Function

#End Region
#Region "Private"

    ''' <summary>
    ''' Builds the text by concatenation: an optional header row, then for each point the time
    ''' followed by ten tab-prefixed fields and a line break. With no points the result is just the
    ''' header row, or an empty string when HeaderLine is off.
    ''' </summary>
    Private Function ToCodaDocument(ExportSettings As ExportArguments) As String
        Dim InvCult As CultureInfo = CultureInfo.InvariantCulture
        Dim hStr As String = ""
        Dim TrackFile As TrackLine = New TrackLine(ExportSettings.TrackFile)
        ' The header column order must match the field order in the loop below, where depth
        ' (Position.Z) is written last even though PositionZ is declared third in FieldStatus.
        If ExportSettings.Fields.HeaderLine Then
            hStr = "DATE_UTC" & Constants.vbTab
            hStr &= "FIXNO" & Constants.vbTab
            hStr &= "EASTING" & Constants.vbTab
            hStr &= "NORTHING" & Constants.vbTab
            hStr &= "HEADING" & Constants.vbTab
            hStr &= "KP" & Constants.vbTab
            hStr &= "DCC" & Constants.vbTab
            hStr &= "LAYBACK" & Constants.vbTab
            hStr &= "OFFSET" & Constants.vbTab
            hStr &= "FISH_HEIGHT" & Constants.vbTab
            hStr &= "WATER_DEPTH" & Constants.vbNewLine
        End If

        For Each ThisPoint As TrackPoint In TrackFile.Points
            ' The first column has no leading tab and every later field prepends its own, so rows
            ' carry no trailing separator.
            hStr &= FormatPosixTime(ThisPoint.Time)
            If ExportSettings.Fields.EventNumber Then
                hStr &= Constants.vbTab & ThisPoint.EventNumber.ToString(InvCult) 'CoDA fix no
            Else
                hStr &= Constants.vbTab & "*" 'CoDA fix no
            End If
            If ExportSettings.Fields.PositionX Then
                ' A NaN value is written as an asterisk, the same placeholder used for a disabled
                ' column, so a reader of the output cannot tell the two apart.
                If Double.IsNaN(ThisPoint.Position.X) Then
                    hStr &= Constants.vbTab & "*" 'CoDA easting
                Else
                    hStr &= Constants.vbTab & ThisPoint.Position.X.ToString("0.00", InvCult) 'CoDA easting
                End If
            Else
                hStr &= Constants.vbTab & "*" 'CoDA easting
            End If
            If ExportSettings.Fields.PositionY Then
                If Double.IsNaN(ThisPoint.Position.Y) Then
                    hStr &= Constants.vbTab & "*" 'CoDA northing
                Else
                    hStr &= Constants.vbTab & ThisPoint.Position.Y.ToString("0.00", InvCult) 'CoDA northing
                End If
            Else
                hStr &= Constants.vbTab & "*" 'CoDA northing 
            End If

            If ExportSettings.Fields.Heading Then
                If Double.IsNaN(ThisPoint.Heading) Then
                    hStr &= Constants.vbTab & "*" 'CoDA heading 
                Else
                    ' Heading keeps three decimals, while the other distance fields use two.
                    hStr &= Constants.vbTab & ThisPoint.Heading.ToString("0.000", InvCult) 'CoDA heading
                End If
            Else
                hStr &= Constants.vbTab & "*" 'CoDA heading 
            End If
            If ExportSettings.Fields.KP Then
                If Double.IsNaN(ThisPoint.MetricKP) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    ' MetricKP is divided by 1000 and printed with five decimals, e.g. 12345.6
                    ' becomes 12.34560.
                    hStr &= Constants.vbTab & (ThisPoint.MetricKP / 1000).ToString("0.00000", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If
            If ExportSettings.Fields.DCC Then
                If Double.IsNaN(ThisPoint.DCC) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    hStr &= Constants.vbTab & ThisPoint.DCC.ToString("0.00", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If
            If ExportSettings.Fields.FishLayback Then
                If Double.IsNaN(ThisPoint.FishLayback) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    hStr &= Constants.vbTab & ThisPoint.FishLayback.ToString("0.00", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If
            If ExportSettings.Fields.FishOffset Then
                If Double.IsNaN(ThisPoint.FishOffset) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    hStr &= Constants.vbTab & ThisPoint.FishOffset.ToString("0.00", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If
            If ExportSettings.Fields.FishHeight Then
                If Double.IsNaN(ThisPoint.FishHeight) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    hStr &= Constants.vbTab & ThisPoint.FishHeight.ToString("0.00", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If
            If ExportSettings.Fields.PositionZ Then
                If Double.IsNaN(ThisPoint.Position.Z) Then
                    hStr &= Constants.vbTab & "*"
                Else
                    hStr &= Constants.vbTab & ThisPoint.Position.Z.ToString("0.00", InvCult)
                End If
            Else
                hStr &= Constants.vbTab & "*"
            End If

            ' vbNewLine is a carriage return plus line feed.
            hStr &= Constants.vbNewLine
        Next

        Return hStr
    End Function
#End Region

End Class
