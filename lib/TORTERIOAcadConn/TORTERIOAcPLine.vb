Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Polyline helpers.
''' </summary>
Public Class TORTERIOAcPLine

    ''' <summary>
    ''' The offset curves of the polyline at the given distance (both signs give the two sides).
    ''' With isClosed an open polyline whose ends meet is offset as a closed one.
    ''' </summary>
    Public Shared Function PolyOffset(doc As Document, poly As Polyline, offset As Double, isClosed As Boolean) As DBObjectCollection
        If isClosed AndAlso Not poly.Closed Then
            poly = CType(poly.Clone, Polyline)
            poly.Closed = True
        End If
        Return poly.GetOffsetCurves(offset)
    End Function

End Class
