''' <summary>A named statement parameter for TORTERIOSpatialDB.SaveGeom.</summary>
Public Class TORTERIOParameter
    Public Name As String
    Public Value As Object

    Public Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

Public Class SpatialPoint
    Public X As Double
    Public Y As Double

    Public Sub New(x As Double, y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Class

Namespace Geo
    ''' <summary>
    ''' A 2D geometry: SDO_gtype 2001 point, 2002 line string, 2003 polygon; ElemArray and
    ''' OrdinatesArray in Oracle's form, pnts (outer ring) and ChildPnts (holes) as points.
    ''' </summary>
    Public Class TORTERIOSpatialGeom
        Public SDO_gtype As Integer
        Public ElemArray As Decimal()
        Public OrdinatesArray As Decimal()
        Public pnts As List(Of SpatialPoint)
        Public ChildPnts As List(Of List(Of SpatialPoint))
    End Class
End Namespace
