' Stores styling settings for a track, its labels and its symbols, and converts them to and from
' XML. The settings are colours, font names, sizes and alignments, plot styles, step counts and an
' orientation. ToXmlDocument writes one child element per property under a TrackProperties root.
' The XDocument constructor reads the same element names back, so names and text formats must stay
' matched between the two. Reading is lenient: each element is parsed in its own Try block and
' falls back to a default on any error.
Imports System.Windows.Media
Imports System.Xml.Linq
Imports JakMathLib

''' <summary>
''' The property initializers act as defaults, and the XML constructor's Catch blocks repeat the
''' same values, so changing a default means changing both places.
''' </summary>
Public Class TrackProperties
#Region "Subclasses & Enum Declarations"
    Public Enum PlotStyles
        Line = 0
        Cross = 1
        Circle = 2
    End Enum

    Public Enum LabelContent
        EventNumber = 0
        Depth = 1
        EventTime = 2
        MetricKP = 3
        DCC = 4
        Heading = 5
    End Enum

    ''' <summary>
    ''' Members form a 3x3 grid numbered horizontal index times 3 plus vertical index; for example,
    ''' Right is 2 and Center is 1, giving 2*3+1 = 7 for RightCenter.
    ''' </summary>
    Public Enum FontAlignements As Integer
        LeftTop = 0
        LeftCenter = 1
        LeftBottom = 2
        CenterTop = 3
        CenterCenter = 4
        CenterBottom = 5
        RightTop = 6
        RightCenter = 7
        RightBottom = 8
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Only R, G and B are written to XML, and reading always rebuilds colours with alpha 255, so
    ''' any other alpha is lost on a round trip.
    ''' </summary>
    Public Property TrackColor As Color = Color.FromArgb(255, 0, 0, 0)

    Public Property TrackFontName As String = "Segoe UI"
    Public Property TrackFontAlign As FontAlignements = FontAlignements.RightCenter
    Public Property TrackFontHeight As Double = 10
    Public Property TrackFontWidth As Double = 10

    Public Property TrackStyle As PlotStyles = PlotStyles.Line
    Public Property TrackSize As Double = 10


    Public Property LabelColor As Color = Color.FromArgb(255, 0, 0, 0)

    Public Property LabelFontName As String = "Segoe UI"
    Public Property LabelFontAlign As FontAlignements = FontAlignements.LeftCenter
    Public Property LabelFontHeight As Double = 10
    Public Property LabelFontWidth As Double = 10


    Public Property LabelStep As Int32 = 25
    Public Property LabelStyle As LabelContent = LabelContent.EventNumber
    ''' <summary>
    ''' Kept as plain text and copied verbatim in both directions, with no check that it is a valid
    ''' format string.
    ''' </summary>
    Public Property LabelFormat As String = "0"

    Public Property SimbolColor As Color = Color.FromArgb(255, 0, 0, 0)
    Public Property SimbolStyle As PlotStyles = PlotStyles.Circle
    Public Property SimbolSize As Double = 10
    Public Property SimbolStep As Int32 = 5

    Public Property IsOrientationManual As Boolean = False
    Public Property OrientationAngle As Double = 0
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves every property at its initializer value.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' If the root is not named TrackProperties, every property keeps its initializer. A document
    ''' with no root makes value.Root Nothing, so reading its Name throws NullReferenceException
    ''' outside any Try.
    ''' </summary>
    Sub New(ByVal value As XDocument)

        If value.Root.Name = "TrackProperties" Then
            Try
                'read track font name
                Me.TrackFontName = value.Root.Element("TrackFontName").Value
            Catch ex As Exception
                Me.TrackFontName = "Segoe UI"
            End Try

            Try
                'read track font height
                Me.TrackFontHeight = Double.Parse(value.Root.Element("TrackFontHeight").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.TrackFontHeight = 10
            End Try

            Try
                'read track font width
                Me.TrackFontWidth = Double.Parse(value.Root.Element("TrackFontWidth").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.TrackFontWidth = 10
            End Try

            Try
                'read track font Alignement
                Me.TrackFontAlign = [Enum].Parse(GetType(FontAlignements), value.Root.Element("TrackFontAlign").Value)
            Catch ex As System.Exception
                Me.TrackFontAlign = FontAlignements.RightCenter
            End Try


            Try
                'read track Style
                Me.TrackStyle = [Enum].Parse(GetType(PlotStyles), value.Root.Element("TrackStyle").Value)
            Catch ex As System.Exception
                Me.TrackStyle = PlotStyles.Line
            End Try

            Try
                'read track Size
                Me.TrackSize = Double.Parse(value.Root.Element("TrackSize").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.TrackSize = 10
            End Try

            Try
                'read track Color
                Dim TrackColor = value.Root.Element("TrackColor").Value.Split("|")

                If TrackColor.Count = 3 Then
                    Me.TrackColor = Color.FromArgb(255, TrackColor(0), TrackColor(1), TrackColor(2))
                End If
            Catch ex As Exception
                Me.TrackColor = Colors.Black
            End Try


            Try
                'read Label font name
                Me.LabelFontName = value.Root.Element("LabelFontName").Value
            Catch ex As Exception
                Me.LabelFontName = "Segoe UI"
            End Try

            Try
                'read Lable font height
                Me.LabelFontHeight = Double.Parse(value.Root.Element("LabelFontHeight").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.LabelFontHeight = 10
            End Try

            Try
                'read Lable font width
                Me.LabelFontWidth = Double.Parse(value.Root.Element("LabelFontWidth").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.LabelFontWidth = 10
            End Try

            Try
                'read Lable font Alignement
                Me.LabelFontAlign = [Enum].Parse(GetType(FontAlignements), value.Root.Element("LabelFontAlign").Value)
            Catch ex As System.Exception
                Me.LabelFontAlign = FontAlignements.LeftCenter
            End Try


            Try
                'read Lable Step
                Me.LabelStep = value.Root.Element("LabelStep").Value
            Catch ex As Exception
                Me.LabelStep = 25
            End Try

            Try
                'read Label Style
                Me.LabelStyle = [Enum].Parse(GetType(LabelContent), value.Root.Element("LabelStyle").Value)
            Catch ex As System.Exception
                Me.LabelStyle = LabelContent.EventNumber
            End Try


            Try
                'read Label format
                Me.LabelFormat = value.Root.Element("LabelFormat").Value
            Catch ex As Exception
                Me.LabelFormat = "0"
            End Try

            Try
                'read Label Color
                Dim LabelColor = value.Root.Element("LabelColor").Value.Split("|")

                If LabelColor.Count = 3 Then
                    Me.LabelColor = Color.FromArgb(255, LabelColor(0), LabelColor(1), LabelColor(2))
                End If
            Catch ex As Exception
                Me.LabelColor = Colors.Black
            End Try


            Try
                'read Simbol Style
                Me.SimbolStyle = [Enum].Parse(GetType(PlotStyles), value.Root.Element("SimbolStyle").Value)
            Catch ex As System.Exception
                Me.SimbolStyle = PlotStyles.Circle
            End Try

            Try
                'read Simbol Size
                Me.SimbolSize = Double.Parse(value.Root.Element("SimbolSize").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.SimbolSize = 10
            End Try

            Try
                'read Simbol Step
                Me.SimbolStep = value.Root.Element("SimbolStep").Value
            Catch ex As Exception
                Me.SimbolStep = 5
            End Try

            Try
                'read Simbol Color
                Dim SimbolColor = value.Root.Element("SimbolColor").Value.Split("|")

                If SimbolColor.Count = 3 Then
                    Me.SimbolColor = Color.FromArgb(255, SimbolColor(0), SimbolColor(1), SimbolColor(2))
                End If
            Catch ex As Exception
                Me.SimbolColor = Colors.Black
            End Try

            Try
                ' The implicit string-to-Boolean conversion accepts the "True" and "False" text
                ' written by Boolean.ToString; anything unconvertible falls back to False.
                Me.IsOrientationManual = value.Root.Element("IsOrientationManual").Value
            Catch ex As Exception
                Me.IsOrientationManual = False
            End Try

            Try
                Me.OrientationAngle = Double.Parse(value.Root.Element("OrientationAngle").Value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.OrientationAngle = 0
            End Try
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Builds a new document on each call. Element order follows this method, while the constructor
    ''' looks elements up by name, so order does not matter when reading.
    ''' </summary>
    Public Function ToXmlDocument() As XDocument
        ' Shared by every numeric ToString call so the written text parses back with the invariant
        ' Double.Parse in the constructor.
        Dim InvCult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        Dim sDoc As New XDocument

        Dim rootElement As New XElement("TrackProperties")


        rootElement.Add(New XElement("TrackFontName", TrackFontName))
        rootElement.Add(New XElement("TrackFontHeight", TrackFontHeight.ToString(InvCult)))
        rootElement.Add(New XElement("TrackFontWidth", TrackFontWidth.ToString(InvCult)))
        ' Enum ToString writes the member name, for example "RightCenter", which Enum.Parse reads
        ' back.
        rootElement.Add(New XElement("TrackFontAlign", TrackFontAlign.ToString))

        rootElement.Add(New XElement("TrackStyle", TrackStyle.ToString))
        rootElement.Add(New XElement("TrackSize", TrackSize.ToString(InvCult)))
        ' Written as "R|G|B" in decimal with no alpha, for example "0|0|0" for the default black,
        ' matching the three-part split in the constructor.
        rootElement.Add(New XElement("TrackColor", TrackColor.R.ToString(InvCult) & "|" & TrackColor.G.ToString(InvCult) & "|" & TrackColor.B.ToString(InvCult)))

        rootElement.Add(New XElement("LabelFontName", LabelFontName))
        rootElement.Add(New XElement("LabelFontHeight", LabelFontHeight.ToString(InvCult)))
        rootElement.Add(New XElement("LabelFontWidth", LabelFontWidth.ToString(InvCult)))
        rootElement.Add(New XElement("LabelFontAlign", LabelFontAlign.ToString))

        ' Integer text written with the invariant culture so it stays plain digits for the
        ' implicit conversion on reading.
        rootElement.Add(New XElement("LabelStep", LabelStep.ToString(InvCult)))
        rootElement.Add(New XElement("LabelStyle", LabelStyle.ToString))
        rootElement.Add(New XElement("LabelFormat", LabelFormat))
        rootElement.Add(New XElement("LabelColor", LabelColor.R.ToString(InvCult) & "|" & LabelColor.G.ToString(InvCult) & "|" & LabelColor.B.ToString(InvCult)))

        rootElement.Add(New XElement("SimbolStyle", SimbolStyle.ToString))
        rootElement.Add(New XElement("SimbolSize", SimbolSize.ToString(InvCult)))
        rootElement.Add(New XElement("SimbolStep", SimbolStep.ToString(InvCult)))
        rootElement.Add(New XElement("SimbolColor", SimbolColor.R.ToString(InvCult) & "|" & SimbolColor.G.ToString(InvCult) & "|" & SimbolColor.B.ToString(InvCult)))

        ' Writes "True" or "False", the forms the constructor's implicit Boolean conversion
        ' accepts.
        rootElement.Add(New XElement("IsOrientationManual", IsOrientationManual.ToString))
        rootElement.Add(New XElement("OrientationAngle", OrientationAngle.ToString(InvCult)))


        sDoc.Add(rootElement)
        ' Marks the document as UTF-8 and standalone; the declaration is set after the root is
        ' added and does not affect element content.
        sDoc.Declaration = New XDeclaration("1.0", "utf-8", "yes")

        Return sDoc
    End Function
End Class
