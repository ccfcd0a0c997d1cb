Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Selection, lookup and geometry helpers for the drawing.
''' </summary>
Public Class TORTERIOAcTools

    ''' <summary>
    ''' All entities whose layer matches LayerFilter (a wildcard, "*" for all), only in model space
    ''' when ModelSpaceOnly, only visible ones when VisibleOnly, only those with XData of
    ''' XDataAppName when it is not empty. Nothing when none matches.
    ''' </summary>
    Public Shared Function getSelectionSet(ed As Editor, LayerFilter As String, ModelSpaceOnly As Boolean, VisibleOnly As Boolean, XDataAppName As String) As SelectionSet
        Dim filter As New List(Of TypedValue) From {New TypedValue(DxfCode.LayerName, LayerFilter)}
        If ModelSpaceOnly Then filter.Add(New TypedValue(DxfCode.LayoutName, "Model"))
        If VisibleOnly Then filter.Add(New TypedValue(DxfCode.Visibility, 0))
        If XDataAppName <> String.Empty Then filter.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XDataAppName))
        Dim res As PromptSelectionResult = ed.SelectAll(New SelectionFilter(filter.ToArray))
        If res.Status <> PromptStatus.OK Then Return Nothing
        Return res.Value
    End Function

    ''' <summary>
    ''' The entities carrying XData of the application AppName; an empty LayerFilter means all layers.
    ''' </summary>
    Public Shared Function getSelectionSet_ByEEDAppName(ed As Editor, AppName As String, ModelSpaceOnly As Boolean, LayerFilter As String, VisibleOnly As Boolean) As SelectionSet
        Return getSelectionSet(ed, If(LayerFilter = String.Empty, "*", LayerFilter), ModelSpaceOnly, VisibleOnly, AppName)
    End Function

    ''' <summary>
    ''' Opens the selected entities in the transaction; Nothing for no selection.
    ''' </summary>
    Public Shared Function SelectionSet_to_DBObjectCollection(selSet As SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
        If selSet Is Nothing Then Return Nothing
        Dim ret As New DBObjectCollection
        For Each id As ObjectId In selSet.GetObjectIds
            ret.Add(ta.GetObject(id, mode))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The pieces of the block reference, added to model space in the transaction so that they have
    ''' ids, can be upgraded and their layers read. An abort of the transaction removes them again.
    ''' </summary>
    Public Shared Function BlockRefExplode2(ta As Transaction, db As Database, blkref As BlockReference) As DBObjectCollection
        Dim ret As New DBObjectCollection
        blkref.Explode(ret)
        Dim ms As BlockTableRecord = getModelSpace(ta, db, OpenMode.ForWrite)
        For Each ent As Entity In ret
            ms.AppendEntity(ent)
            ta.AddNewlyCreatedDBObject(ent, True)
        Next
        Return ret
    End Function

    Public Shared Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
        Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
        Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
    End Function

    ''' <summary>
    ''' The object with that hexadecimal handle.
    ''' </summary>
    Public Shared Function getObjectByHandle(ta As Transaction, db As Database, hexHandle As String, mode As OpenMode) As DBObject
        Return ta.GetObject(db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0), mode)
    End Function

    ''' <summary>
    ''' The vertices of a line, circle or polyline, in order. Arc segments are cut into pieces no
    ''' longer than SegLength, straight segments keep their two ends. A closed curve ends with its
    ''' last vertex, its first point is not repeated.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(crv As Curve, SegLength As Double) As Point3dCollection
        Dim ret As New Point3dCollection
        If TypeOf crv Is Line Then
            ret.Add(CType(crv, Line).StartPoint)
            ret.Add(CType(crv, Line).EndPoint)
        ElseIf TypeOf crv Is Circle Then
            Dim circ As Circle = CType(crv, Circle)
            Dim n As Integer = Math.Max(4, CInt(Math.Ceiling(2 * Math.PI * circ.Radius / SegLength)))
            For i As Integer = 0 To n - 1
                ret.Add(New Point3d(circ.Center.X + circ.Radius * Math.Cos(2 * Math.PI * i / n), circ.Center.Y + circ.Radius * Math.Sin(2 * Math.PI * i / n), circ.Center.Z))
            Next
        ElseIf TypeOf crv Is Polyline Then
            Dim pl As Polyline = CType(crv, Polyline)
            Dim dist As Double = 0
            For i As Integer = 0 To pl.NumberOfVertices - 1
                Dim pnt As Point2d = pl.GetPoint2dAt(i)
                ret.Add(New Point3d(pnt.X, pnt.Y, 0))
                If i = pl.NumberOfVertices - 1 AndAlso Not pl.Closed Then Exit For
                Dim nxt As Point2d = pl.GetPoint2dAt((i + 1) Mod pl.NumberOfVertices)
                ' A segment's length is read along the curve; it is longer than the chord for arcs.
                Dim seglen As Double = pl.GetDistanceAtParameter(i + 1) - pl.GetDistanceAtParameter(i)
                If pl.GetBulgeAt(i) <> 0 AndAlso seglen > SegLength Then
                    Dim n As Integer = CInt(Math.Ceiling(seglen / SegLength))
                    For k As Integer = 1 To n - 1
                        ret.Add(pl.GetPointAtDist(pl.GetDistanceAtParameter(i) + seglen * k / n))
                    Next
                End If
            Next
        ElseIf TypeOf crv Is Polyline2d Then
            CType(crv, Polyline2d).GetStretchPoints(ret)
        End If
        Return ret
    End Function

End Class
