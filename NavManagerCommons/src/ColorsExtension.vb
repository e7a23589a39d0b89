' Extension methods that turn WPF Color values into hex strings and packed ARGB integers, and hex
' text back into Integer. ToArgb, the Integer ToHexString and ToIntegerFromHex round-trip one
' another.
Imports System.Windows.Media

Public Module ColorsExtension

    ''' <summary>
    ''' Called as a plain function, Colors.Red here yields FFFF0000.
    ''' </summary>
    Private Sub example_for_usage()
        ToHexString(Colors.Red)

    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToIntegerFromHex(argb_hex_string As String) As Integer
        ' Takes bare hex digits with no # or 0x prefix. Eight digits starting 8 to F come out
        ' negative, e.g. FFFF0000 gives -65536.
        Return Integer.Parse(argb_hex_string, Globalization.NumberStyles.HexNumber)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHexString(c As Color) As String
        ' Gives AARRGGBB with two uppercase digits per channel.
        Return String.Format(
                             "{0:X2}{1:X2}{2:X2}{3:X2}",
                             c.A, c.R, c.G, c.B)
    End Function


    ''' <summary>
    ''' Digits come out in KML's aabbggrr order, e.g. Colors.Red gives FF0000FF.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToKmlHexString(c As Color) As String
        Return String.Format(
                             "{0:X2}{1:X2}{2:X2}{3:X2}",
                             c.A, c.B, c.G, c.R)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHexString(c As Integer) As String
        ' X8 pads to eight digits and prints a negative value as its bit pattern, so -65536 gives
        ' FFFF0000.
        Return String.Format(
                             "{0:X8}", c)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToArgb(c As Color) As Integer
        ' Each byte is widened before shifting. An alpha of 128 or more sets the sign bit, so
        ' Colors.Red gives -65536.
        Return (CInt(c.A) << 24) Or (CInt(c.R) << 16) Or (CInt(c.G) << 8) Or c.B
    End Function
End Module
