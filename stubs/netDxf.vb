' A small working replacement for the outside library netDxf: only the types and members that
' FilesToDxf uses, each holding what it is given. There is no file writer: nothing calls one.
Namespace netDxf

    Public Class DxfDocument
        Public ReadOnly Property DrawingVariables As New Header.HeaderVariables
        Public ReadOnly Property TextStyles As New Collections.TableObjects(Of Tables.TextStyle)
        Public ReadOnly Property Layers As New Collections.TableObjects(Of Tables.Layer)
        Public ReadOnly Property Entities As New List(Of Entities.EntityObject)

        ''' <summary>
        ''' AddEntity here only appends to Entities. Unlike netDxf, it does not also add the
        ''' entities' layers or text styles to the Layers and TextStyles tables.
        ''' </summary>
        Public Sub AddEntity(entities As IEnumerable(Of Entities.EntityObject))
            Me.Entities.AddRange(entities)
        End Sub
    End Class

    Public Structure Vector3
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Class AciColor
        Public ReadOnly Property R As Byte
        Public ReadOnly Property G As Byte
        Public ReadOnly Property B As Byte

        Public Sub New(r As Byte, g As Byte, b As Byte)
            Me.R = r
            Me.G = g
            Me.B = b
        End Sub
    End Class

End Namespace

Namespace netDxf.Units
    Public Enum DrawingUnits
        Unitless
        Meters
    End Enum

    Public Enum AngleUnitType
        DecimalDegrees
    End Enum
End Namespace

Namespace netDxf.Header
    Public Class HeaderVariables
        Public Property InsUnits As Units.DrawingUnits
        Public Property LastSavedBy As String
        Public Property TdCreate As Date
        Public Property AUprec As Short
        Public Property LUprec As Short
        Public Property AUnits As Units.AngleUnitType
    End Class
End Namespace

Namespace netDxf.Tables
    Public MustInherit Class TableObject
        Public ReadOnly Property Name As String

        Protected Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Layer
        Inherits TableObject

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class TextStyle
        Inherits TableObject
        Public ReadOnly Property FontFile As String

        Public Sub New(name As String, fontFile As String)
            MyBase.New(name)
            Me.FontFile = fontFile
        End Sub
    End Class
End Namespace

Namespace netDxf.Collections
    ''' <summary>
    ''' A named table: Add keeps the first object of each name and returns the one kept.
    ''' </summary>
    Public Class TableObjects(Of T As Tables.TableObject)
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, T)

        ''' <summary>
        ''' Names are matched case-sensitively here, because the collection keeps the default string
        ''' comparer. netDxf matches table names without regard to case.
        ''' </summary>
        Public Overloads Function Add(item As T) As T
            If Contains(item.Name) Then Return Me(item.Name)
            MyBase.Add(item)
            Return item
        End Function

        Protected Overrides Function GetKeyForItem(item As T) As String
            Return item.Name
        End Function
    End Class
End Namespace

Namespace netDxf.Entities
    Public MustInherit Class EntityObject
        Public Property Layer As Tables.Layer
        Public Property Color As AciColor
    End Class

    Public Enum TextAlignment
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Class Text
        Inherits EntityObject
        Public Property Value As String
        Public Property Position As Vector3
        Public Property Height As Double
        Public Property WidthFactor As Double
        Public Property Rotation As Double
        Public Property Style As Tables.TextStyle
        Public Property Alignment As TextAlignment
    End Class

    Public Class Line
        Inherits EntityObject
        Public Property StartPoint As Vector3
        Public Property EndPoint As Vector3
    End Class

    Public Class Circle
        Inherits EntityObject
        Public Property Center As Vector3
        Public Property Radius As Double
    End Class

    ''' <summary>
    ''' Arc derives from Circle in this stub, unlike netDxf, where it derives from EntityObject, so
    ''' a type test for Circle here also matches every arc.
    ''' </summary>
    Public Class Arc
        Inherits Circle
        Public Property StartAngle As Double
        Public Property EndAngle As Double
    End Class

    Public Class Ellipse
        Inherits EntityObject
        Public Property Center As Vector3
        Public Property MajorAxis As Double
        Public Property MinorAxis As Double
        Public Property Rotation As Double
    End Class

    Public Class Polyline
        Inherits EntityObject
        Public ReadOnly Property Vertexes As New List(Of PolylineVertex)
        Public Property IsClosed As Boolean
    End Class

    Public Class PolylineVertex
        Public ReadOnly Property Position As Vector3

        Public Sub New(x As Double, y As Double, z As Double)
            Position = New Vector3(x, y, z)
        End Sub
    End Class
End Namespace
