' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry): plain 2D geometry, Z is carried
' along unchanged. Only the members that the plug-in, its libraries, the example and the tests call.
Namespace Geometry
    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m.A * X + m.B * Y + m.E, m.C * X + m.D * Y + m.F, Z)
        End Function
        Public Function GetDistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2 + (p.Z - Z) ^ 2)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>A 2D affine transform: x' = A x + B y + E, y' = C x + D y + F.</summary>
    Public Structure Matrix3d
        Friend ReadOnly A, B, C, D, E, F As Double
        Friend Sub New(a As Double, b As Double, c As Double, d As Double, e As Double, f As Double)
            Me.A = a : Me.B = b : Me.C = c : Me.D = d : Me.E = e : Me.F = f
        End Sub
        ''' <summary>Rotation about an axis parallel to Z through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            ' Only the sign of axis.Z is read here, so an axis lying in the XY plane still gives a
            ' turn within that plane; AutoCAD's Matrix3d.Rotation turns about the given axis in
            ' 3D.
            If axis.Z < 0 Then angle = -angle
            Dim cs As Double = Math.Cos(angle), sn As Double = Math.Sin(angle)
            Return New Matrix3d(cs, -sn, sn, cs, center.X - cs * center.X + sn * center.Y, center.Y - sn * center.X - cs * center.Y)
        End Function
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(1, 0, 0, 1, v.X, v.Y)
        End Function
        ''' <summary>m1 * m2 applies m2 first, then m1.</summary>
        Public Shared Operator *(m1 As Matrix3d, m2 As Matrix3d) As Matrix3d
            Return New Matrix3d(m1.A * m2.A + m1.B * m2.C, m1.A * m2.B + m1.B * m2.D, m1.C * m2.A + m1.D * m2.C, m1.C * m2.B + m1.D * m2.D,
                                m1.A * m2.E + m1.B * m2.F + m1.E, m1.C * m2.E + m1.D * m2.F + m1.F)
        End Operator
        Friend ReadOnly Property Scale As Double
            Get
                Return Math.Sqrt(A * A + C * C)
            End Get
        End Property
        Friend ReadOnly Property Angle As Double
            Get
                Return Math.Atan2(C, A)
            End Get
        End Property
    End Structure

    Public Class Point2dCollection
        Inherits List(Of Point2d)
        Public Sub New(ParamArray points() As Point2d)
            MyBase.New(points)
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits List(Of Point3d)
        Public Sub New(ParamArray points() As Point3d)
            MyBase.New(points)
        End Sub
    End Class

    Public Class DoubleCollection
        Inherits List(Of Double)
    End Class
End Namespace
