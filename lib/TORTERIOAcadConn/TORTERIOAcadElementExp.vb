Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

''' <summary>
''' One exportable piece of the drawing: the entity with its points, holes, owner ID, layer,
''' attributes and the block it came from.
''' </summary>
Public Class TORTERIOAcadElementExp
    Public AcadObject As Entity
    Public pnts As Point3dCollection
    ''' <summary>Point lists of the holes (hatch islands).</summary>
    Public ChildPnts As List(Of Point3dCollection)
    Public ID As String
    Public layer As String
    Public Atts2Save As NameValueCollection
    Public ParentBlock As TORTERIOAcadElementExp
    ''' <summary>Export type that overrides acadType when set, for example "BODENMARK".</summary>
    Public TYPE As String = ""
    Public acadType As String
    Public rotation As Double
    ''' <summary>Display colour set on the piece; Nothing leaves it to the entity.</summary>
    Public Color As Color

    Public Sub New(ent As Entity)
        AcadObject = ent
        acadType = ent.GetType.FullName
        layer = ent.Layer
    End Sub

    Public Sub New(ent As Entity, pnts As Point3dCollection, childPnts As List(Of Point3dCollection), intID As String, layer As String, atts As NameValueCollection, parentBlock As TORTERIOAcadElementExp)
        Me.New(ent)
        Me.pnts = pnts
        Me.ChildPnts = childPnts
        ID = intID
        Me.layer = layer
        Atts2Save = atts
        Me.ParentBlock = parentBlock
    End Sub

    ''' <summary>The area of a hatch or closed curve, else 0.</summary>
    Public ReadOnly Property Area As Double
        Get
            If TypeOf AcadObject Is Hatch Then Return CType(AcadObject, Hatch).Area
            If TypeOf AcadObject Is Curve Then Return CType(AcadObject, Curve).Area
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The points of lines, polylines (arcs cut to 1 % of the extents diagonal), old-style
    ''' polylines, circles, the position of texts and points, the corners of solids in outline order.
    ''' An invisible entity gives no points unless withInvisible; closeRing repeats the first point at
    ''' the end when it is not there yet. Other entities give an empty collection.
    ''' </summary>
    Public Shared Function GetPntsFromEnt(ta As Transaction, ent As Entity, withInvisible As Boolean, closeRing As Boolean) As Point3dCollection
        Dim ret As New Point3dCollection
        If Not ent.Visible AndAlso Not withInvisible Then Return ret
        If TypeOf ent Is Curve Then
            Dim ext As Extents3d = ent.GeometricExtents
            ret = TORTERIOAcTools.CurveToPoints_SegArcsOnly(ent, ext.MinPoint.GetDistanceTo(ext.MaxPoint) * 0.01)
        ElseIf TypeOf ent Is DBText Then
            ret.Add(CType(ent, DBText).Position)
        ElseIf TypeOf ent Is DBPoint Then
            ret.Add(CType(ent, DBPoint).Position)
        ElseIf TypeOf ent Is Solid Then
            For Each i As Short In {0, 1, 3, 2}
                ret.Add(CType(ent, Solid).GetPointAt(i))
            Next
        End If
        If closeRing AndAlso ret.Count > 2 AndAlso Not ret(0).Equals(ret(ret.Count - 1)) Then ret.Add(ret(0))
        Return ret
    End Function

End Class
