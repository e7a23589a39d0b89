''' <summary>
''' Holds a name with a nullable checked flag, so Nothing is a third state.
''' </summary>
Public Class CheckBoxItem
    Public Property Name As String
    Public Property Checked As Boolean?
End Class
