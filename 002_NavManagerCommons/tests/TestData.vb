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
End Module
