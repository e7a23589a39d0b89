' Lets WPF multi-bindings show a number at a chosen precision. The first bound value is the number
' and the second is the digit count passed to the shared formatter.
Imports JakStringFormats
Imports System.Globalization
Imports System.Windows.Data
Public Class NumberFormatter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' Both values are cast directly, so fewer than two values or non-numeric ones throw.
        Return Formattings.FormatNumber(CType(values(0), Double), CType(values(1), Integer))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' Returning Nothing means edits in the target are never pushed back to the sources.
        Return Nothing
    End Function
End Class
