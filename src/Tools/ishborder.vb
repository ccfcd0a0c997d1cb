' Wraps a boundary curve as sampled points and checks whether another curve's start point lies
' within it.
Imports Autodesk.AutoCAD.DatabaseServices
Namespace Tools
    Public Class ishborder
        Public childs As DBObjectCollection
        Public acadElement As Autodesk.AutoCAD.DatabaseServices.Curve
        Private pnts As Autodesk.AutoCAD.Geometry.Point3dCollection
        Sub New(ByVal el As Autodesk.AutoCAD.DatabaseServices.Curve)

            acadElement = el
            ' The sampling step is a tenth of the 2D extents diagonal; a diagonal of 50 gives 5.
            pnts = TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints_SegArcsOnly(el, mmath.GetDist2d(el.GeometricExtents.MaxPoint, el.GeometricExtents.MinPoint) / 10.0)
        End Sub

        ''' <summary>
        ''' Checks only the start point of subel and requires PointOnArea not to report 1; otherwise
        ''' it yields False by default.
        ''' </summary>
        Function ElInArea(ByVal subel As Autodesk.AutoCAD.DatabaseServices.Curve) As Boolean
            If mmath.PointInArea(subel.GetPointAtDist(0), pnts) = 1 Then
                If Not mmath.PointOnArea(subel.GetPointAtDist(0), pnts) = 1 Then
                    Return True
                End If
            End If

        End Function

    End Class
End Namespace
