' Holds the display settings for KP flags (interval, offset, shape, size, font, decimals,
' rotation, side and colour) and round-trips them through a small XML document. Both constructors
' start from the same defaults; the XDocument constructor then overrides each setting from a
' matching child element of a FlagKpProperties root. ToXmlDocument writes those same element
' names, with numbers in invariant culture and enums by name, so its output can be fed back into
' the constructor.
Imports System.Globalization
Imports System.Windows.Media
Imports System.Xml.Linq
Imports JakMathLib


''' <summary>
''' Collects KP flag display parameters
''' </summary>
''' <remarks>Pure data class</remarks>
Public Class FlagKpProperties

#Region "Definitions"

    ''' <summary>
    ''' Quarter turns. The numeric value is the multiplier used by RotationAngle, so the members
    ''' must stay 0 to 3 in this order.
    ''' </summary>
    Public Enum FlagRotations
        Zero = 0
        Left = 1
        Upside = 2
        Right = 3
    End Enum

    Public Enum FlagType
        Diamond = 0
        Ellipse = 1
        Square = 2
    End Enum

    Public Enum Sides
        Left = 0
        Right = 1
    End Enum

#End Region
#Region "Variables"

    Private iOffset As Double
    Public Property Offset As Double
        Get
            Return iOffset
        End Get
        Set(value As Double)
            iOffset = value
        End Set
    End Property

    Private iShapeWidth As Double
    Public Property ShapeWidth As Double
        Get
            Return iShapeWidth
        End Get
        Set(value As Double)
            iShapeWidth = value
        End Set
    End Property

    Private iShapeHeight As Double
    Public Property ShapeHeight As Double
        Get
            Return iShapeHeight
        End Get
        Set(value As Double)
            iShapeHeight = value
        End Set
    End Property

    Private iFontSize As Double
    Public Property FontSize As Double
        Get
            Return iFontSize
        End Get
        Set(value As Double)
            iFontSize = value
        End Set
    End Property

    Private iInterval As Integer
    Public Property Interval As Integer
        Get
            Return iInterval
        End Get
        Set(value As Integer)
            iInterval = value
        End Set
    End Property

    Private iDecimal As Integer
    Private iRotation As FlagRotations
    Private iShape As FlagType
    Private iColor As Color
    Private iFont As String
    Private iSide As Sides

    Public Property Rotation As FlagRotations
        Get
            Return Me.iRotation
        End Get
        Set(value As FlagRotations)
            Me.iRotation = value
        End Set
    End Property
    ''' <summary>
    ''' Radians: π/2 times the quarter-turn count, e.g. Right (3) gives about 4.712.
    ''' </summary>
    Public ReadOnly Property RotationAngle As Double
        Get
            Return (Math.PI / 2) * Me.iRotation
        End Get
    End Property
    Public Property ShapeType As FlagType
        Get
            Return Me.iShape
        End Get
        Set(value As FlagType)
            Me.iShape = value
        End Set
    End Property

    Public Property Decimals As Integer
        Get
            Return Me.iDecimal
        End Get
        Set(value As Integer)
            Me.iDecimal = value
        End Set
    End Property

    Public Property FlagColor As Color
        Get
            Return Me.iColor
        End Get
        Set(value As Color)
            Me.iColor = value
        End Set
    End Property

    Public Property FontName As String
        Get
            Return Me.iFont
        End Get
        Set(value As String)
            Me.iFont = value
        End Set
    End Property

    Public Property Side As Sides
        Get
            Return Me.iSide
        End Get
        Set(value As Sides)
            Me.iSide = value
        End Set
    End Property

#End Region
#Region "Constructors"

    ''' <summary>
    ''' These defaults are repeated in the XDocument constructor and in each of its Catch blocks, so
    ''' changing a default means editing all of those places.
    ''' </summary>
    Public Sub New()
        Me.iInterval = 500
        Me.iOffset = 75
        Me.iShapeWidth = 75
        Me.iShapeHeight = 75
        Me.iFont = "Arial"
        Me.iFontSize = 12.5
        Me.iDecimal = 3
        Me.iRotation = FlagRotations.Zero
        Me.iShape = FlagType.Diamond
        Me.iColor = Colors.Black
        Me.iSide = Sides.Left
    End Sub

    ''' <summary>
    ''' If the root element has another name, every setting keeps its default. A document with no
    ''' root leaves rXElement as Nothing, and the Name check then throws.
    ''' </summary>
    Public Sub New(value As XDocument)
        Me.iInterval = 500
        Me.iOffset = 75
        Me.iShapeWidth = 75
        Me.iShapeHeight = 75
        Me.iFont = "Arial"
        Me.iFontSize = 12.5
        Me.iDecimal = 3
        Me.iRotation = FlagRotations.Zero
        Me.iShape = FlagType.Diamond
        Me.iColor = Colors.Black
        Me.iSide = Sides.Left

        Dim rXElement As XElement
        Dim colorString() As String

        rXElement = value.Root

        ' The comparison relies on XName's implicit conversion from a string, so it matches only a
        ' FlagKpProperties root with no namespace.
        If rXElement.Name = "FlagKpProperties" Then
            ' Each setting is read in its own Try. A missing element (Element returns Nothing) or
            ' an unparseable value resets only that setting to its default, and the rest still
            ' load.
            Try
                Me.iInterval = CInt(rXElement.Element("Interval").Value)
            Catch ex As Exception
                Me.iInterval = 500
            End Try
            Try
                Me.iOffset = Double.Parse(rXElement.Element("Offset").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.iOffset = 75
            End Try
            Try
                Me.iFont = rXElement.Element("FontName").Value
            Catch ex As Exception
                Me.iFont = "Arial"
            End Try
            Try
                Me.iFontSize = Double.Parse(rXElement.Element("FontSize").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.iFontSize = 12.5
            End Try
            Try
                Me.iDecimal = CInt(rXElement.Element("Decimals").Value)
            Catch ex As Exception
                Me.iDecimal = 3
            End Try
            Try
                ' Enum.Parse is case-sensitive and expects the names that ToXmlDocument writes,
                ' such as Diamond; a numeric string such as 1 is also accepted.
                Me.iShape = [Enum].Parse(GetType(FlagType), rXElement.Element("ShapeType").Value)
            Catch ex As Exception
                Me.iShape = FlagType.Diamond
            End Try
            Try
                Me.iShapeWidth = Double.Parse(rXElement.Element("ShapeWidth").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.iShapeWidth = 75
            End Try
            Try
                Me.iShapeHeight = Double.Parse(rXElement.Element("ShapeHeight").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Me.iShapeHeight = 75
            End Try
            Try
                Me.iRotation = [Enum].Parse(GetType(FlagRotations), rXElement.Element("Rotation").Value)
            Catch ex As Exception
                Me.iRotation = FlagRotations.Zero
            End Try
            Try
                Me.iSide = [Enum].Parse(GetType(Sides), rXElement.Element("Side").Value)
            Catch ex As Exception
                Me.iSide = Sides.Left
            End Try
            Try
                ' Colour is stored as R|G|B decimals, e.g. 255|0|0 gives opaque red, and alpha is
                ' always 255. A value without exactly three parts leaves the black set above. A
                ' part that is non-numeric or outside 0 to 255 makes CByte throw, and the Catch
                ' falls back to black.
                colorString = rXElement.Element("FlagColor").Value.Split("|"c)
                If colorString.Count = 3 Then
                    Me.iColor = Color.FromArgb(CByte(255), CByte(colorString(0)), CByte(colorString(1)), CByte(colorString(2)))
                End If
            Catch ex As Exception
                Me.iColor = Colors.Black
            End Try
        End If

    End Sub

#End Region
#Region "Public"

    ''' <summary>
    ''' Builds a new document on each call. The element order mirrors the read order in the
    ''' constructor, though reading looks elements up by name, so the order itself is not relied on.
    ''' </summary>
    Public Function ToXmlDocument() As XDocument
        Dim InvCult As CultureInfo

        InvCult = CultureInfo.InvariantCulture

        Dim XDoc As XDocument
        Dim XEle As XElement

        XDoc = New XDocument()
        XEle = New XElement("FlagKpProperties")
        XEle.Add(New XElement("Interval", Me.Interval.ToString(InvCult)))
        XEle.Add(New XElement("Offset", Me.Offset.ToString(InvCult)))
        XEle.Add(New XElement("FontName", Me.FontName))
        XEle.Add(New XElement("FontSize", Me.FontSize.ToString(InvCult)))
        XEle.Add(New XElement("Decimals", Me.Decimals.ToString(InvCult)))
        XEle.Add(New XElement("ShapeType", Me.ShapeType.ToString))
        XEle.Add(New XElement("ShapeWidth", Me.ShapeWidth.ToString(InvCult)))
        XEle.Add(New XElement("ShapeHeight", Me.ShapeHeight.ToString(InvCult)))
        XEle.Add(New XElement("Rotation", Me.Rotation.ToString))
        XEle.Add(New XElement("Side", Me.Side.ToString))
        ' Only R, G and B are written, so any alpha other than 255 is lost on reload.
        XEle.Add(New XElement("FlagColor", Me.FlagColor.R.ToString(InvCult) + "|" + Me.FlagColor.G.ToString(InvCult) + "|" + Me.FlagColor.B.ToString(InvCult)))
        XDoc.Add(XEle)
        ' The declaration appears when the document is saved; XDocument.ToString omits it.
        XDoc.Declaration = New XDeclaration("1.0", "utf-8", "yes")
        Return XDoc
    End Function

#End Region

End Class
