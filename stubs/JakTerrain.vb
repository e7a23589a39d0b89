' A small working replacement for the outside library JakTerrain: only the members that
' NavManagerCommons calls. A terrain is an ESRI ASCII grid.
Imports System.Globalization
Imports System.IO
Imports JakMathLib

Namespace JakTerrain

    Public Class Grid
        Public Property Name As String

        Private ReadOnly Columns As Integer
        Private ReadOnly Rows As Integer
        Private ReadOnly CellSize As Double
        ' Centre of the south-west cell.
        Private ReadOnly FirstX As Double
        Private ReadOnly FirstY As Double
        ' Heights(row, column), row 0 to the south.
        Private ReadOnly Heights As Double(,)

        ''' <summary>
        ''' Reads the header (ncols, nrows, xllcorner or xllcenter, yllcorner or yllcenter,
        ''' cellsize, optional NODATA_value), then the rows from north to south.
        ''' </summary>
        Public Sub New(stream As Stream)
            Dim header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            Dim values As New List(Of Double)
            Using reader As New StreamReader(stream)
                Dim line = reader.ReadLine()
                While line IsNot Nothing
                    Dim words = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    Dim number As Double
                    If words.Length >= 2 AndAlso Not Double.TryParse(words(0), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                        header(words(0)) = Double.Parse(words(1), CultureInfo.InvariantCulture)
                    Else
                        For Each word In words
                            values.Add(Double.Parse(word, CultureInfo.InvariantCulture))
                        Next
                    End If
                    line = reader.ReadLine()
                End While
            End Using
            Columns = CInt(header("ncols"))
            Rows = CInt(header("nrows"))
            CellSize = header("cellsize")
            FirstX = If(header.ContainsKey("xllcenter"), header("xllcenter"), header("xllcorner") + CellSize / 2)
            FirstY = If(header.ContainsKey("yllcenter"), header("yllcenter"), header("yllcorner") + CellSize / 2)
            Dim noData = If(header.ContainsKey("NODATA_value"), header("NODATA_value"), Double.NaN)
            If values.Count < Columns * Rows Then Throw New InvalidDataException("The grid holds fewer values than ncols x nrows.")
            ReDim Heights(Rows - 1, Columns - 1)
            For i = 0 To Rows * Columns - 1
                Dim value = values(i)
                Heights(Rows - 1 - i \ Columns, i Mod Columns) = If(value = noData, Double.NaN, value)
            Next
        End Sub

        ''' <summary>
        ''' The height at the point, bilinear between cell centres; NaN outside the grid or beside
        ''' a no-data cell.
        ''' </summary>
        Public Function GetPointElevation(point As Point3D) As Double
            Dim column = (point.X - FirstX) / CellSize
            Dim row = (point.Y - FirstY) / CellSize
            If column < -0.5 OrElse row < -0.5 OrElse column > Columns - 0.5 OrElse row > Rows - 0.5 Then Return Double.NaN
            column = Math.Min(Math.Max(column, 0), Columns - 1)
            row = Math.Min(Math.Max(row, 0), Rows - 1)
            Dim c0 = Math.Min(CInt(Math.Floor(column)), Math.Max(Columns - 2, 0))
            Dim r0 = Math.Min(CInt(Math.Floor(row)), Math.Max(Rows - 2, 0))
            Dim c1 = Math.Min(c0 + 1, Columns - 1)
            Dim r1 = Math.Min(r0 + 1, Rows - 1)
            Dim u = column - c0
            Dim v = row - r0
            Dim south = Heights(r0, c0) * (1 - u) + Heights(r0, c1) * u
            Dim north = Heights(r1, c0) * (1 - u) + Heights(r1, c1) * u
            Return south * (1 - v) + north * v
        End Function

    End Class

End Namespace
