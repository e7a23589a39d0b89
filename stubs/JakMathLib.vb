' A small working replacement for the outside library JakMathLib: only the members that
' NavManagerCommons calls. Angles are radians; an angle is counter-clockwise from grid east, a
' bearing is clockwise from grid north.
Namespace JakMathLib

    Public Class Point3D
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Class

    Public Module Angles
        Public Function RadDeg(value As Double) As Double
            Return value * 180 / Math.PI
        End Function

        Public Function DegRad(value As Double) As Double
            Return value * Math.PI / 180
        End Function

        ''' <summary>
        ''' The angle brought into [0, 2π).
        ''' </summary>
        Public Function AngleFit2Pi(value As Double) As Double
            Dim result = value Mod (2 * Math.PI)
            If result < 0 Then result += 2 * Math.PI
            If result >= 2 * Math.PI Then result = 0
            Return result
        End Function

        Public Function BearingToAngle(value As Double) As Double
            Return AngleFit2Pi(Math.PI / 2 - value)
        End Function
    End Module

    Public Module Geometry
        ''' <summary>
        ''' The angle of the direction from the first point to the second, in [0, 2π).
        ''' </summary>
        Public Function CalcHeading(fromPoint As Point3D, toPoint As Point3D) As Double
            Return CalcHeading(fromPoint.X, fromPoint.Y, toPoint.X, toPoint.Y)
        End Function

        Public Function CalcHeading(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
            Return AngleFit2Pi(Math.Atan2(y2 - y1, x2 - x1))
        End Function

        ''' <summary>
        ''' The point Range away from Origin along Angle; Z is kept.
        ''' </summary>
        Public Function RangeBearing(origin As Point3D, range As Double, angle As Double) As Point3D
            Return New Point3D(origin.X + range * Math.Cos(angle), origin.Y + range * Math.Sin(angle), origin.Z)
        End Function
    End Module

    Public Module Values
        Public Function Average(values As Double()) As Double
            Return values.Average()
        End Function

        ''' <summary>
        ''' The least-squares slope of the values against their index: the change per sample.
        ''' </summary>
        Public Function Trend(values As Double()) As Double
            If values.Length < 2 Then Return 0
            Dim meanIndex = (values.Length - 1) / 2
            Dim meanValue = values.Average()
            Dim sumXY As Double = 0
            Dim sumXX As Double = 0
            For i = 0 To values.Length - 1
                sumXY += (i - meanIndex) * (values(i) - meanValue)
                sumXX += (i - meanIndex) * (i - meanIndex)
            Next
            Return sumXY / sumXX
        End Function

        Public Function IsFinite(value As Double) As Boolean
            Return Double.IsFinite(value)
        End Function
    End Module

End Namespace
