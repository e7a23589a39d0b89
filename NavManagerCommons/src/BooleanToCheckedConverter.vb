' A WPF binding converter that passes Boolean values through in both directions and turns anything
' else into False.
Imports System.Globalization
Imports System.Windows.Data

Public Class BooleanToCheckedConverter
    Implements IValueConverter


    ''' <summary>
    ''' Nothing or a non-Boolean value from the source becomes False, so the target never receives
    ''' null.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            Convert = CBool(value)
        Else
            Convert = False
        End If
    End Function


    ''' <summary>
    ''' A null from the target is stored back in the source as False.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Boolean Then
            ConvertBack = CBool(value)
        Else
            ConvertBack = False
        End If

    End Function
End Class
