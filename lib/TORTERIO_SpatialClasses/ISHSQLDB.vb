Imports System.Globalization

''' <summary>SQL Server: the geometry goes in as WKT.</summary>
Public Class ISHSQLDB
    Inherits TORTERIOSpatialDB

    Public Sub New(connstr As String, user As String, pwd As String)
        MyBase.New(connstr, user, pwd, eDBType.SQLServer)
    End Sub

    Protected Overrides Function GeomText(g As Geo.TORTERIOSpatialGeom) As String
        If g.SDO_gtype = 2001 Then Return "POINT " & Ring(g.pnts)
        If g.SDO_gtype = 2002 Then Return "LINESTRING " & Ring(g.pnts)
        Dim s As String = "POLYGON (" & Ring(g.pnts, True)
        If g.ChildPnts IsNot Nothing Then
            For Each hole As List(Of SpatialPoint) In g.ChildPnts
                s &= ", " & Ring(hole, True)
            Next
        End If
        Return s & ")"
    End Function

    ''' <summary>"(x y, x y, ...)"; closeRing repeats the first point at the end where it is missing,
    ''' as WKT polygon rings need.</summary>
    Private Shared Function Ring(pnts As List(Of SpatialPoint), Optional closeRing As Boolean = False) As String
        If closeRing AndAlso (pnts(0).X <> pnts.Last.X OrElse pnts(0).Y <> pnts.Last.Y) Then pnts = pnts.Concat({pnts(0)}).ToList
        Return "(" & String.Join(", ", pnts.Select(Function(p) String.Format(CultureInfo.InvariantCulture, "{0} {1}", p.X, p.Y))) & ")"
    End Function
End Class
