' Holds the display settings for flagged track points and routes: font, mark shape and size, two
' on/off switches, decimal counts, degree format and sign, and the point and route colours. Each
' setting is a private field with a default, exposed through a plain get/set property. The
' XDocument constructor reads a FlagTpProperties root, and ToXmlDocument writes the same element
' names, so a saved document loads back into the same values. Numbers use the invariant culture,
' and colours are kept as "R|G|B" text. ListMarkTypes and MarkTypeStringToEnum map shape names to
' MarkType.
Imports System.ComponentModel

Public Class FlagTpProperties

    Public Enum MarkType
        Circle = 0
        Square = 1
        Triangle = 2
    End Enum
    Private ReadOnly eventArgCache As Dictionary(Of String, PropertyChangedEventArgs)
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler

    ''' <summary>
    ''' These initial values are also the per-element fallbacks in the XDocument constructor, so a
    ''' change here should be repeated in its Catch branches.
    ''' </summary>
    Private iFontName As String = "Arial"
    Private iFontSize As Double = 12.5
    Private iShapeSize As Double = 25.0
    Private iIsShapeAlign As Boolean = False
    Private iIsInfoEnable As Boolean = False
    Private iDegreeDecimals As Integer = 2
    Private iMetricDecimals As Integer = 2
    ''' <summary>
    ''' Both enum settings are saved and loaded by member name, so renaming a member in these enums
    ''' makes older documents fall back to the default.
    ''' </summary>
    Private iDegreeFormat As JakStringFormats.Formattings.DmsFormat = JakStringFormats.Formattings.DmsFormat.SMD
    Private iDegreeSign As JakStringFormats.Formattings.DmsSign = JakStringFormats.Formattings.DmsSign.AppendNWSE_PrependMinus
    Private iShapeType As MarkType = MarkType.Circle
    ''' <summary>
    ''' Only R, G and B are persisted; a loaded colour always gets alpha 255.
    ''' </summary>
    Private iRteColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black
    Private iTPColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

    Public Property FontName() As String
        Get
            Return iFontName
        End Get
        Set(ByVal Value As String)
            iFontName = Value
        End Set
    End Property

    Public Property FontSize() As Double
        Get
            Return iFontSize
        End Get
        Set(ByVal Value As Double)
            iFontSize = Value
        End Set
    End Property

    Public Property ShapeSize() As Double
        Get
            Return iShapeSize
        End Get
        Set(ByVal Value As Double)
            iShapeSize = Value
        End Set
    End Property
    Public Property IsShapeAlign() As Boolean
        Get
            Return iIsShapeAlign
        End Get
        Set(ByVal Value As Boolean)
            iIsShapeAlign = Value
        End Set
    End Property


    Public Property IsInfoEnable() As Boolean
        Get
            Return iIsInfoEnable
        End Get
        Set(ByVal Value As Boolean)
            iIsInfoEnable = Value
        End Set
    End Property


    Public Property DegreeDecimals() As Integer
        Get
            Return iDegreeDecimals
        End Get
        Set(ByVal Value As Integer)
            iDegreeDecimals = Value
        End Set
    End Property


    Public Property MetricDecimals() As Integer
        Get
            Return iMetricDecimals
        End Get
        Set(ByVal Value As Integer)
            iMetricDecimals = Value
        End Set
    End Property


    Public Property DegreeFormat() As JakStringFormats.Formattings.DmsFormat
        Get
            Return iDegreeFormat
        End Get
        Set(ByVal Value As JakStringFormats.Formattings.DmsFormat)
            iDegreeFormat = Value
        End Set
    End Property


    Public Property DegreeSign() As JakStringFormats.Formattings.DmsSign
        Get
            Return iDegreeSign
        End Get
        Set(ByVal Value As JakStringFormats.Formattings.DmsSign)
            iDegreeSign = Value
        End Set
    End Property

    Public Property ShapeType() As MarkType
        Get
            Return iShapeType
        End Get
        Set(ByVal value As MarkType)
            iShapeType = value
        End Set
    End Property

    Public Property RouteColor() As System.Windows.Media.Color
        Get
            Return iRteColor
        End Get
        Set(ByVal Value As System.Windows.Media.Color)
            iRteColor = Value
        End Set
    End Property

    Public Property PointColor() As System.Windows.Media.Color
        Get
            Return iTPColor
        End Get
        Set(ByVal Value As System.Windows.Media.Color)
            iTPColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every setting at its field default.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' When the root is not named FlagTpProperties, nothing is read and all defaults stay. A
    ''' document with no root throws here, because the name check sits outside every Try.
    ''' </summary>
    Public Sub New(ByVal value As System.Xml.Linq.XDocument)
        Dim rawText() As String
        With value.Root
            If .Name = "FlagTpProperties" Then
                ' Each element has its own Try, so one bad or missing element resets only that
                ' setting. A missing element makes .Element return Nothing, and reading .Value
                ' then throws into the Catch.
                Try : iFontName = .Element("FontName").Value : Catch ex As Exception : iFontName = "Arial" : End Try
                ' Parsing uses the invariant culture to match the writer, so "12.5" reads as 12.5
                ' even where the comma is the decimal mark.
                Try : iFontSize = Double.Parse(.Element("FontSize").Value, System.Globalization.CultureInfo.InvariantCulture) : Catch ex As Exception : iFontSize = 12.5 : End Try
                ' Enum.Parse here matches names case-sensitively and also accepts a numeric
                ' string, so "Square" and "1" both give MarkType.Square.
                Try : iShapeType = System.Enum.Parse(GetType(MarkType), .Element("ShapeType").Value) : Catch ex As Exception : iShapeType = MarkType.Circle : End Try
                Try : iShapeSize = Double.Parse(.Element("ShapeSize").Value, System.Globalization.CultureInfo.InvariantCulture) : Catch ex As Exception : iShapeSize = 25.0 : End Try
                ' The element text "True" or "False" written by ToXmlDocument converts implicitly
                ' to Boolean; text that cannot convert lands in the Catch and gives False.
                Try : iIsShapeAlign = .Element("IsShapeAlign").Value : Catch ex As Exception : iIsShapeAlign = False : End Try
                Try : iIsInfoEnable = .Element("IsInfoEnable").Value : Catch ex As Exception : iIsInfoEnable = False : End Try
                ' Implicit string-to-Integer conversion, so "3" gives 3; unconvertible text falls
                ' back to 2.
                Try : iDegreeDecimals = .Element("DegreeDecimals").Value : Catch ex As Exception : iDegreeDecimals = 2 : End Try
                Try : iMetricDecimals = .Element("MetricDecimals").Value : Catch ex As Exception : iMetricDecimals = 2 : End Try
                Try : iDegreeFormat = System.Enum.Parse(GetType(JakStringFormats.Formattings.DmsFormat), .Element("DegreeFormat").Value) : Catch ex As Exception : iDegreeFormat = JakStringFormats.Formattings.DmsFormat.SMD : End Try
                Try : iDegreeSign = System.Enum.Parse(GetType(JakStringFormats.Formattings.DmsSign), .Element("DegreeSign").Value) : Catch ex As Exception : iDegreeSign = JakStringFormats.Formattings.DmsSign.AppendNWSE_PrependMinus : End Try
                ' "255|0|0" splits into three parts and gives opaque red. Two or four parts skip
                ' the assignment without an exception. A part above 255, such as "300", overflows
                ' CByte and resets to Black.
                Try : rawText = .Element("PointColor").Value.Split("|"c) : If rawText.Count = 3 Then : iTPColor = System.Windows.Media.Color.FromArgb(255, CByte(rawText(0)), CByte(rawText(1)), CByte(rawText(2))) : End If : Catch ex As Exception : iTPColor = System.Windows.Media.Colors.Black : End Try
                Try : rawText = .Element("RouteColor").Value.Split("|"c) : If rawText.Count = 3 Then : iRteColor = System.Windows.Media.Color.FromArgb(255, CByte(rawText(0)), CByte(rawText(1)), CByte(rawText(2))) : End If : Catch ex As Exception : iRteColor = System.Windows.Media.Colors.Black : End Try
            End If
        End With
    End Sub

    ''' <summary>
    ''' Element order differs from the constructor's, for example MetricDecimals comes before
    ''' DegreeDecimals, which is harmless because reading looks elements up by name.
    ''' </summary>
    Public Function ToXmlDocument() As System.Xml.Linq.XDocument
        Dim invariantCulture = System.Globalization.CultureInfo.InvariantCulture
        Dim docXm = New System.Xml.Linq.XDocument
        Dim docRoot = New System.Xml.Linq.XElement("FlagTpProperties")


        docRoot.Add(New System.Xml.Linq.XElement("FontName", FontName))
        ' The invariant culture keeps "12.5" from becoming "12,5" under other cultures, which the
        ' invariant parse on load would reject.
        docRoot.Add(New System.Xml.Linq.XElement("FontSize", FontSize.ToString(invariantCulture)))
        docRoot.Add(New System.Xml.Linq.XElement("ShapeType", ShapeType.ToString))
        docRoot.Add(New System.Xml.Linq.XElement("ShapeSize", ShapeSize.ToString(invariantCulture)))
        docRoot.Add(New System.Xml.Linq.XElement("IsShapeAlign", IsShapeAlign.ToString))
        docRoot.Add(New System.Xml.Linq.XElement("IsInfoEnable", IsInfoEnable.ToString))
        docRoot.Add(New System.Xml.Linq.XElement("MetricDecimals", MetricDecimals.ToString(invariantCulture)))
        docRoot.Add(New System.Xml.Linq.XElement("DegreeDecimals", DegreeDecimals.ToString(invariantCulture)))
        docRoot.Add(New System.Xml.Linq.XElement("DegreeFormat", DegreeFormat.ToString))
        docRoot.Add(New System.Xml.Linq.XElement("DegreeSign", DegreeSign.ToString))
        ' Alpha is dropped: a colour with A=128, R=10, G=20, B=30 is written as "10|20|30" and
        ' reloads fully opaque.
        docRoot.Add(New System.Xml.Linq.XElement("PointColor", iTPColor.R.ToString(invariantCulture) & "|" & iTPColor.G.ToString(invariantCulture) & "|" & iTPColor.B.ToString(invariantCulture)))
        docRoot.Add(New System.Xml.Linq.XElement("RouteColor", iRteColor.R.ToString(invariantCulture) & "|" & iRteColor.G.ToString(invariantCulture) & "|" & iRteColor.B.ToString(invariantCulture)))

        docXm.Add(docRoot)
        docXm.Declaration = New System.Xml.Linq.XDeclaration("1.0", "utf-8", "yes")

        Return docXm
    End Function

    ''' <summary>
    ''' The names follow the MarkType order 0, 1, 2 and must match the cases in
    ''' MarkTypeStringToEnum; a new MarkType member needs adding in all three places.
    ''' </summary>
    Public Function ListMarkTypes() As List(Of String)
        Dim list = New List(Of String)
        list.Add("Circle")
        list.Add("Square")
        list.Add("Triangle")
        Return list
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "circle", an empty string or Nothing all fall
    ''' through to Case Else and give Circle.
    ''' </summary>
    Public Function MarkTypeStringToEnum(ByVal mark As String) As MarkType

        Select Case mark
            Case "Circle"
                Return MarkType.Circle
            Case "Square"
                Return MarkType.Square
            Case "Triangle"
                Return MarkType.Triangle
            Case Else
                Return MarkType.Circle
        End Select

    End Function
End Class
