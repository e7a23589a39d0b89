' A small working replacement for the outside library JakDatum: only the members that
' NavManagerCommons calls. Geographic points are Point3D with X = longitude and Y = latitude in
' radians; grid points are Point3D with X = easting and Y = northing.
Imports System.Globalization
Imports System.Xml.Linq
Imports JakMathLib
Imports JakStringFormats

Namespace JakDatum

    Public Class ParamNameValue
        Public Property Name As String
        Public Property Value As Double
    End Class

    ''' <summary>
    ''' The shift from an ellipsoid's datum to WGS84: 3 parameters (DX, DY, DZ in metres) or 8 (DX,
    ''' DY, DZ, RX, RY, RZ in radians, 0 for the position vector convention and otherwise
    ''' coordinate frame, and the scale in ppm).
    ''' </summary>
    Public Class DatumShift
        Public ReadOnly Property ShortName As String = "WGS84"
        Private ReadOnly Params As List(Of ParamNameValue)
        Private ReadOnly Source As Ellipsoid
        Private Shared ReadOnly Wgs84 As New Ellipsoid

        Friend Sub New(params As List(Of ParamNameValue), source As Ellipsoid)
            Me.Params = params
            Me.Source = source
        End Sub

        Public Function GetParams() As List(Of ParamNameValue)
            Return Params
        End Function

        ''' <summary>
        ''' Geographic on the source ellipsoid to geographic on WGS84, through geocentric X, Y, Z
        ''' and the Helmert shift. A NaN height (no depth) is shifted as 0 and handed back as it was.
        ''' </summary>
        Public Function ToWGS84(geographic As Point3D) As Point3D
            If Double.IsNaN(geographic.Z) Then
                Dim shifted = ToWGS84(New Point3D(geographic.X, geographic.Y, 0))
                Return New Point3D(shifted.X, shifted.Y, geographic.Z)
            End If
            Dim xyz = Source.ToGeocentric(geographic)
            Dim v = Params.Select(Function(p) p.Value).ToArray()
            Dim x = xyz(0) + v(0), y = xyz(1) + v(1), z = xyz(2) + v(2)
            If v.Length = 8 Then
                Dim sign = If(v(6) = 0, 1, -1)
                Dim rx = sign * v(3), ry = sign * v(4), rz = sign * v(5)
                Dim s = 1 + v(7) * 0.000001
                x = v(0) + s * (xyz(0) - rz * xyz(1) + ry * xyz(2))
                y = v(1) + s * (rz * xyz(0) + xyz(1) - rx * xyz(2))
                z = v(2) + s * (-ry * xyz(0) + rx * xyz(1) + xyz(2))
            End If
            Return Wgs84.ToGeographic(x, y, z)
        End Function

    End Class

    Public Class Ellipsoid
        Public ReadOnly Property ShortName As String
        Public ReadOnly Property SemiMayorAxis As Double
        Public ReadOnly Property InverseFlattening As Double
        Public ReadOnly Property ToWgs84 As DatumShift

        ''' <summary>
        ''' WGS84, whose own shift is three zeros.
        ''' </summary>
        Public Sub New()
            Me.New("WGS84", 6378137, 298.257223563, {0.0, 0.0, 0.0})
        End Sub

        Friend Sub New(shortName As String, semiMayorAxis As Double, inverseFlattening As Double, shift As IEnumerable(Of Double))
            Me.ShortName = shortName
            Me.SemiMayorAxis = semiMayorAxis
            Me.InverseFlattening = inverseFlattening
            Dim names = If(shift.Count = 3, {"DX", "DY", "DZ"}, {"DX", "DY", "DZ", "RX", "RY", "RZ", "Convention", "Scale"})
            ToWgs84 = New DatumShift(shift.Select(Function(v, i) New ParamNameValue With {.Name = names(i), .Value = v}).ToList(), Me)
        End Sub

        Friend ReadOnly Property E2 As Double
            Get
                Dim f = 1 / InverseFlattening
                Return f * (2 - f)
            End Get
        End Property

        Friend Function ToGeocentric(p As Point3D) As Double()
            Dim n = SemiMayorAxis / Math.Sqrt(1 - E2 * Math.Sin(p.Y) ^ 2)
            Return {(n + p.Z) * Math.Cos(p.Y) * Math.Cos(p.X), (n + p.Z) * Math.Cos(p.Y) * Math.Sin(p.X), (n * (1 - E2) + p.Z) * Math.Sin(p.Y)}
        End Function

        Friend Function ToGeographic(x As Double, y As Double, z As Double) As Point3D
            Dim pr = Math.Sqrt(x * x + y * y)
            Dim lat = Math.Atan2(z, pr * (1 - E2))
            Dim n As Double
            For i = 1 To 10
                n = SemiMayorAxis / Math.Sqrt(1 - E2 * Math.Sin(lat) ^ 2)
                lat = Math.Atan2(z + E2 * n * Math.Sin(lat), pr)
            Next
            n = SemiMayorAxis / Math.Sqrt(1 - E2 * Math.Sin(lat) ^ 2)
            Dim h = If(Math.Abs(Math.Cos(lat)) > 0.000001, pr / Math.Cos(lat) - n, Math.Abs(z) - n * (1 - E2))
            Return New Point3D(Math.Atan2(y, x), lat, h)
        End Function

        Friend Function ToXml() As XElement
            Return New XElement("Ellipsoid", New XElement("ShortName", ShortName), New XElement("SemiMayorAxis", SemiMayorAxis),
                                New XElement("InverseFlattening", InverseFlattening),
                                ToWgs84.GetParams.Select(Function(p) New XElement("Shift", p.Value)))
        End Function

        Friend Shared Function FromXml(value As XElement) As Ellipsoid
            Return New Ellipsoid(value.Element("ShortName").Value, CDbl(value.Element("SemiMayorAxis")), CDbl(value.Element("InverseFlattening")),
                                 value.Elements("Shift").Select(Function(e) CDbl(e)).ToList())
        End Function
    End Class

    Public MustInherit Class Projections
        Public ReadOnly Property Name As String
        Public ReadOnly Property ShortName As String
        Public ReadOnly Property BaseEllipsoid As Ellipsoid

        Protected Sub New(ellipsoid As Ellipsoid, name As String, shortName As String)
            BaseEllipsoid = ellipsoid
            Me.Name = name
            Me.ShortName = shortName
        End Sub

        ''' <summary>
        ''' The inverse projection on the base ellipsoid; Z is kept.
        ''' </summary>
        Public MustOverride Function ToGeographic(grid As Point3D) As Point3D

        ''' <summary>
        ''' The P1/90 projection records, 80 characters each.
        ''' </summary>
        Public MustOverride Function ToP190Header() As List(Of String)

        Protected MustOverride Function ProjectionParameters() As IEnumerable(Of XElement)

        Public Function ToXml() As XElement
            Return New XElement("Projection", New XAttribute("Type", [GetType]().Name), New XElement("Name", Name),
                                New XElement("ShortName", ShortName), BaseEllipsoid.ToXml(), ProjectionParameters())
        End Function

        ''' <summary>
        ''' Rebuilds a projection written by ToXml; throws on an element it cannot read.
        ''' </summary>
        Public Shared Function FromXml(value As XElement) As Projections
            Dim baseEllipsoid = Ellipsoid.FromXml(value.Element("Ellipsoid"))
            Dim name = value.Element("Name").Value
            Dim shortName = value.Element("ShortName").Value
            Select Case value.Attribute("Type")?.Value
                Case NameOf(ProjTransverseMercatorUniversal)
                    Return New ProjTransverseMercatorUniversal(baseEllipsoid, name, shortName, CInt(value.Element("Zone")), CBool(value.Element("IsNorth")))
                Case NameOf(ProjMercatorPseudo)
                    Return New ProjMercatorPseudo(baseEllipsoid, name, shortName, CDbl(value.Element("CentralMeridian")), CDbl(value.Element("FalseEasting")), CDbl(value.Element("FalseNorthing")))
                Case Else
                    Throw New FormatException("Unknown projection type.")
            End Select
        End Function

        Protected Shared Function Record(label As String, value As String) As String
            Return (label.PadRight(32, " "c) & value).PadRight(80, " "c)
        End Function

        Protected Function OriginRecords(centralMeridian As Double, falseEasting As Double, falseNorthing As Double) As List(Of String)
            Return New List(Of String) From {
                Record("H2200 CENTRAL MERIDIAN", Formattings.FormatDMS(centralMeridian, Formattings.DmsFormat.UpToHundredsOfASeconds, Formattings.DmsSign.NoSignLongEasting, 2, False)),
                Record("H2302 GRID ORIGIN", Formattings.FormatNumber(falseEasting, 2).PadLeft(11, " "c) & "E" & Formattings.FormatNumber(falseNorthing, 2).PadLeft(11, " "c) & "N")}
        End Function
    End Class

    ''' <summary>
    ''' UTM: central meridian 6 x zone - 183 degrees, scale 0.9996, false easting 500000, false
    ''' northing 0 in the north and 10000000 in the south.
    ''' </summary>
    Public Class ProjTransverseMercatorUniversal
        Inherits Projections
        Private ReadOnly Zone As Integer
        Private ReadOnly IsNorth As Boolean
        Private Const ScaleFactor As Double = 0.9996

        Public Sub New(ellipsoid As Ellipsoid, name As String, shortName As String, zone As Integer, isNorth As Boolean)
            MyBase.New(ellipsoid, name, shortName)
            Me.Zone = zone
            Me.IsNorth = isNorth
        End Sub

        Private ReadOnly Property CentralMeridian As Double
            Get
                Return Angles.DegRad(6 * Zone - 183)
            End Get
        End Property

        Public Overrides Function ToGeographic(grid As Point3D) As Point3D
            Dim a = BaseEllipsoid.SemiMayorAxis
            Dim e2 = BaseEllipsoid.E2
            Dim ep2 = e2 / (1 - e2)
            Dim m = (grid.Y - If(IsNorth, 0, 10000000)) / ScaleFactor
            Dim mu = m / (a * (1 - e2 / 4 - 3 * e2 ^ 2 / 64 - 5 * e2 ^ 3 / 256))
            Dim e1 = (1 - Math.Sqrt(1 - e2)) / (1 + Math.Sqrt(1 - e2))
            Dim phi1 = mu + (3 * e1 / 2 - 27 * e1 ^ 3 / 32) * Math.Sin(2 * mu) + (21 * e1 ^ 2 / 16 - 55 * e1 ^ 4 / 32) * Math.Sin(4 * mu) +
                       151 * e1 ^ 3 / 96 * Math.Sin(6 * mu) + 1097 * e1 ^ 4 / 512 * Math.Sin(8 * mu)
            Dim sin1 = Math.Sin(phi1), cos1 = Math.Cos(phi1), tan1 = Math.Tan(phi1)
            Dim c1 = ep2 * cos1 ^ 2
            Dim t1 = tan1 ^ 2
            Dim n1 = a / Math.Sqrt(1 - e2 * sin1 ^ 2)
            Dim r1 = a * (1 - e2) / (1 - e2 * sin1 ^ 2) ^ 1.5
            Dim d = (grid.X - 500000) / (n1 * ScaleFactor)
            Dim lat = phi1 - n1 * tan1 / r1 * (d ^ 2 / 2 - (5 + 3 * t1 + 10 * c1 - 4 * c1 ^ 2 - 9 * ep2) * d ^ 4 / 24 +
                                              (61 + 90 * t1 + 298 * c1 + 45 * t1 ^ 2 - 252 * ep2 - 3 * c1 ^ 2) * d ^ 6 / 720)
            Dim lon = CentralMeridian + (d - (1 + 2 * t1 + c1) * d ^ 3 / 6 + (5 - 2 * c1 + 28 * t1 - 3 * c1 ^ 2 + 8 * ep2 + 24 * t1 ^ 2) * d ^ 5 / 120) / cos1
            Return New Point3D(lon, lat, grid.Z)
        End Function

        Public Overrides Function ToP190Header() As List(Of String)
            Dim result As New List(Of String) From {
                Record("H1800 PROJECTION TYPE", "001 UNIVERSAL TRANSVERSE MERCATOR"),
                Record("H1900 PROJECTION ZONE", Zone.ToString("000", CultureInfo.InvariantCulture) & If(IsNorth, "N", "S"))}
            result.AddRange(OriginRecords(CentralMeridian, 500000, If(IsNorth, 0, 10000000)))
            result.Add(Record("H2401 SCALE FACTOR ON C.M.", ScaleFactor.ToString("0.000000000000", CultureInfo.InvariantCulture)))
            Return result
        End Function

        Protected Overrides Function ProjectionParameters() As IEnumerable(Of XElement)
            Return {New XElement("Zone", Zone), New XElement("IsNorth", IsNorth)}
        End Function
    End Class

    ''' <summary>
    ''' Spherical Mercator on the semi-major axis of the base ellipsoid.
    ''' </summary>
    Public Class ProjMercatorPseudo
        Inherits Projections
        Private ReadOnly CentralMeridian As Double
        Private ReadOnly FalseEasting As Double
        Private ReadOnly FalseNorthing As Double

        Public Sub New(ellipsoid As Ellipsoid, name As String, shortName As String, centralMeridianDegrees As Double, falseEasting As Double, falseNorthing As Double)
            MyBase.New(ellipsoid, name, shortName)
            CentralMeridian = centralMeridianDegrees
            Me.FalseEasting = falseEasting
            Me.FalseNorthing = falseNorthing
        End Sub

        Public Overrides Function ToGeographic(grid As Point3D) As Point3D
            Dim a = BaseEllipsoid.SemiMayorAxis
            Return New Point3D(Angles.DegRad(CentralMeridian) + (grid.X - FalseEasting) / a,
                               Math.PI / 2 - 2 * Math.Atan(Math.Exp(-(grid.Y - FalseNorthing) / a)), grid.Z)
        End Function

        Public Overrides Function ToP190Header() As List(Of String)
            Dim result As New List(Of String) From {Record("H1800 PROJECTION TYPE", "005 MERCATOR")}
            result.AddRange(OriginRecords(Angles.DegRad(CentralMeridian), FalseEasting, FalseNorthing))
            Return result
        End Function

        Protected Overrides Function ProjectionParameters() As IEnumerable(Of XElement)
            Return {New XElement("CentralMeridian", CentralMeridian), New XElement("FalseEasting", FalseEasting), New XElement("FalseNorthing", FalseNorthing)}
        End Function
    End Class

End Namespace
