Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Paths and streams for the test files under data/.
''' </summary>
Module TestData
    Function DataPath(name As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "data", name)
    End Function

    Function TextStream(text As String) As Stream
        Return New MemoryStream(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' Makes the current culture write 1.234,5, as a machine set up for German does, and hands
    ''' back the culture it replaced.
    ''' </summary>
    Function UseCommaCulture() As CultureInfo
        Dim previous = CultureInfo.CurrentCulture
        Dim culture = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = ","
        culture.NumberFormat.NumberGroupSeparator = "."
        CultureInfo.CurrentCulture = culture
        Return previous
    End Function
End Module
