Imports Autodesk.AutoCAD.Geometry

Namespace Tools
    ''' <summary>
    ''' Plane geometry on drawing points; Z is ignored. A ring is a point list whose last point joins
    ''' the first.
    ''' </summary>
    Public Class mmath
        Public Shared Function GetDist2d(p1 As Point2d, p2 As Point2d) As Double
            Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
        End Function

        Public Shared Function GetDist2d(p1 As Point3d, p2 As Point3d) As Double
            Return GetDist2d(New Point2d(p1.X, p1.Y), New Point2d(p2.X, p2.Y))
        End Function

        ''' <summary>
        ''' 1 when pnt lies inside the ring (even-odd rule), else 0.
        ''' </summary>
        Public Shared Function PointInArea(pnt As Point3d, ring As Point3dCollection) As Integer
            Dim inside As Boolean = False
            For i As Integer = 0 To ring.Count - 1
                Dim a As Point3d = ring(i)
                Dim b As Point3d = ring((i + 1) Mod ring.Count)
                If (a.Y > pnt.Y) <> (b.Y > pnt.Y) AndAlso pnt.X < a.X + (pnt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
            Next
            Return If(inside, 1, 0)
        End Function

        ''' <summary>
        ''' 1 when pnt lies on the ring's outline, within cMain.Tolerance, else 0.
        ''' </summary>
        Public Shared Function PointOnArea(pnt As Point3d, ring As Point3dCollection) As Integer
            For i As Integer = 0 To ring.Count - 1
                Dim a As Point3d = ring(i)
                Dim b As Point3d = ring((i + 1) Mod ring.Count)
                Dim len2 As Double = (b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2
                Dim t As Double = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((pnt.X - a.X) * (b.X - a.X) + (pnt.Y - a.Y) * (b.Y - a.Y)) / len2)))
                If GetDist2d(pnt, New Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), 0)) <= cMain.Tolerance Then Return 1
            Next
            Return 0
        End Function

        ''' <summary>
        ''' The area the ring encloses, positive in either direction.
        ''' </summary>
        Public Shared Function CalcArea(ring As Point3dCollection) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To ring.Count - 1
                Dim a As Point3d = ring(i)
                Dim b As Point3d = ring((i + 1) Mod ring.Count)
                sum += a.X * b.Y - b.X * a.Y
            Next
            Return Math.Abs(sum) / 2
        End Function
    End Class
End Namespace
