Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Tools
    ''' <summary>
    ''' The boundaries of a hatch as curves, and their grouping into outer borders with holes.
    ''' </summary>
    Public Class cHatchOutline

        ''' <summary>
        ''' One closed polyline per hatch loop, arcs kept.
        ''' </summary>
        Public Shared Function getHatchOutlines(ta As Transaction, hatch As Hatch) As DBObjectCollection
            Dim ret As New DBObjectCollection
            For i As Integer = 0 To hatch.NumberOfLoops - 1
                Dim outline As New Polyline With {.Closed = True}
                For Each bv As BulgeVertex In hatch.GetLoopAt(i).Polyline
                    outline.AddVertexAt(outline.NumberOfVertices, bv.Vertex, bv.Bulge, 0, 0)
                Next
                ret.Add(outline)
            Next
            Return ret
        End Function

        ''' <summary>
        ''' One closed polyline of straight segments per hatch loop, arcs cut into pieces no longer
        ''' than SegLength.
        ''' </summary>
        Public Shared Function getHatchBordersSegmented(ta As Transaction, hatch As Hatch, SegLength As Double) As DBObjectCollection
            Dim ret As New DBObjectCollection
            For Each outline As Polyline In getHatchOutlines(ta, hatch)
                Dim border As New Polyline With {.Closed = True}
                For Each pnt As Point3d In TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints_SegArcsOnly(outline, SegLength)
                    border.AddVertexAt(border.NumberOfVertices, New Point2d(pnt.X, pnt.Y), 0, 0, 0)
                Next
                ret.Add(border)
            Next
            Return ret
        End Function

        ''' <summary>
        ''' One ishborder per outer border (a curve that lies in no other), holding in childs the
        ''' curves that lie inside it.
        ''' </summary>
        Public Shared Function SortOutlines(curves As DBObjectCollection) As List(Of ishborder)
            Dim borders As List(Of ishborder) = curves.Cast(Of Curve).Select(Function(c) New ishborder(c)).ToList
            Dim ret As List(Of ishborder) = borders.Where(Function(b) Not borders.Any(Function(o) o IsNot b AndAlso o.ElInArea(b.acadElement))).ToList
            For Each inner As ishborder In borders.Except(ret)
                Dim outer As ishborder = ret.FirstOrDefault(Function(o) o.ElInArea(inner.acadElement))
                If outer IsNot Nothing Then
                    If outer.childs Is Nothing Then outer.childs = New DBObjectCollection
                    outer.childs.Add(inner.acadElement)
                End If
            Next
            Return ret
        End Function

    End Class
End Namespace
