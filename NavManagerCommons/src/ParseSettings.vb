' Describes how to read a delimited text file of survey data: how many header lines to skip, the
' delimiter, and which zero-based column holds each quantity. Delimiters are also mapped to and
' from list indices, and the highest column any field uses can be found.
Imports System.Globalization

Public Class ParseSettings
    Public Enum EventFormatings
        None
        GeotraceLog
    End Enum

    Public Property HeaderLines As Integer = 0
    ''' <summary>
    ''' A String literal that VB narrows to Char.
    ''' </summary>
    Public Property FieldDelimiter As Char = ","
    Public Property FieldX As Integer = 0
    Public Property FieldY As Integer = 0
    Public Property FieldZ As Integer = 0
    Public Property InvertZ As Boolean = False

    Public Property FieldName As Integer = 0

    Public Property FieldTime1 As Integer = 0
    Public Property FieldTime2 As Integer = 0
    ''' <summary>
    ''' Captured from the culture current when the instance is created, not when parsing runs.
    ''' </summary>
    Public Property TimeFormat As String = CultureInfo.CurrentCulture.DateTimeFormat.FullDateTimePattern

    Public Property FieldEvent As Integer = 0
    Public Property EventFormat As EventFormatings = EventFormatings.None

    Public Property FieldKP As Integer = 0
    Public Property IsKpMetric As Boolean = True

    Public Property FieldDCC As Integer = 0

    Public Property FieldHeading As Integer = 0

    Public Property FieldFishLayback As Integer = 0

    Public Property FieldFishOffset As Integer = 0

    Public Property FieldFishHeight As Integer = 0

    Public Property FileName As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Maps the five supported delimiters to indices 0 to 4, for example "|" to 4. Any other
    ''' character gives 9.
    ''' </summary>
    Public Function GetDelimiterIndex(Delimiter As Char) As Integer
        Dim RetVal As Integer
        Select Case Delimiter
            Case ","
                RetVal = 0
            Case ";"
                RetVal = 1
            Case vbTab
                RetVal = 2
            Case " "
                RetVal = 3
            Case "|"
                RetVal = 4
            Case Else
                RetVal = 9
        End Select
        Return RetVal
    End Function
    ''' <summary>
    ''' Index 9, or any other unknown index, falls back to a comma. So a delimiter outside the five
    ''' does not round-trip: "x" becomes 9, then ",".
    ''' </summary>
    Public Function GetDelimiterChar(Index As Integer) As Char
        Dim RetVal As Char
        Select Case Index
            Case 0
                RetVal = ","
            Case 1
                RetVal = ";"
            Case 2
                RetVal = vbTab
            Case 3
                RetVal = " "
            Case 4
                RetVal = "|"
            Case Else
                RetVal = ","
        End Select
        Return RetVal
    End Function
    ''' <summary>
    ''' Returns the largest of the thirteen field columns. For example, X=2, Y=3, Z=5 with the
    ''' others at 0 gives 5. Starting at 0 means negative indices never win, and the result is at
    ''' least 0.
    ''' </summary>
    Public Function GetMaxColumn() As Integer
        Dim MaxCol = 0
        MaxCol = If(FieldDCC > MaxCol, FieldDCC, MaxCol)
        MaxCol = If(FieldEvent > MaxCol, FieldEvent, MaxCol)
        MaxCol = If(FieldFishHeight > MaxCol, FieldFishHeight, MaxCol)
        MaxCol = If(FieldFishLayback > MaxCol, FieldFishLayback, MaxCol)
        MaxCol = If(FieldFishOffset > MaxCol, FieldFishOffset, MaxCol)
        MaxCol = If(FieldHeading > MaxCol, FieldHeading, MaxCol)
        MaxCol = If(FieldKP > MaxCol, FieldKP, MaxCol)
        MaxCol = If(FieldName > MaxCol, FieldName, MaxCol)
        MaxCol = If(FieldTime1 > MaxCol, FieldTime1, MaxCol)
        MaxCol = If(FieldTime2 > MaxCol, FieldTime2, MaxCol)
        MaxCol = If(FieldX > MaxCol, FieldX, MaxCol)
        MaxCol = If(FieldY > MaxCol, FieldY, MaxCol)
        MaxCol = If(FieldZ > MaxCol, FieldZ, MaxCol)
        Return MaxCol
    End Function
End Class
