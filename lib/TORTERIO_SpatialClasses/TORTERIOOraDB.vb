Imports System.Globalization

''' <summary>Oracle: the geometry goes in as SDO_GEOMETRY(...) text.</summary>
Public Class TORTERIOOraDB
    Inherits TORTERIOSpatialDB

    Public Sub New(connstr As String, user As String, pwd As String)
        MyBase.New(connstr, user, pwd, eDBType.Oracle)
    End Sub

    Protected Overrides Function GeomText(g As Geo.TORTERIOSpatialGeom) As String
        ' Only SDO_gtype, ElemArray and OrdinatesArray are used; pnts and ChildPnts play no part
        ' here, and the SRID and point slots stay NULL.
        Return "SDO_GEOMETRY(" & g.SDO_gtype & ", NULL, NULL, SDO_ELEM_INFO_ARRAY(" & Nums(g.ElemArray) & "), SDO_ORDINATE_ARRAY(" & Nums(g.OrdinatesArray) & "))"
    End Function

    Private Shared Function Nums(a As Decimal()) As String
        ' Invariant culture keeps the dot as decimal separator, so 12.5 stays "12.5" beside the
        ' comma list separator.
        Return String.Join(", ", a.Select(Function(d) d.ToString(CultureInfo.InvariantCulture)))
    End Function
End Class
