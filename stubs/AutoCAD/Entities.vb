' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices entities): simple 2D geometry
' (extents, length, area, point at distance, offset of straight segments), block explode under the
' block transform. No rendering.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace DatabaseServices
    ''' <summary>A straight (Bulge 0) or arc segment, as in a polyline.</summary>
    Friend Structure Seg
        Public P1 As Point2d, P2 As Point2d, Bulge As Double
        Private ReadOnly Property Theta As Double
            Get
                Return 4 * Math.Atan(Bulge)
            End Get
        End Property
        Private ReadOnly Property Radius As Double
            Get
                Return P1.GetDistanceTo(P2) / 2 / Math.Abs(Math.Sin(Theta / 2))
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return If(Bulge = 0, P1.GetDistanceTo(P2), Radius * Math.Abs(Theta))
            End Get
        End Property
        ''' <summary>Shoelace term plus the area between chord and arc, signed.</summary>
        Public ReadOnly Property AreaTerm As Double
            Get
                Return (P1.X * P2.Y - P2.X * P1.Y) / 2 + If(Bulge = 0, 0, Radius ^ 2 / 2 * (Theta - Math.Sin(Theta)))
            End Get
        End Property
        ''' <summary>The point at fraction t (0 to 1) of the segment.</summary>
        Public Function PointAt(t As Double) As Point2d
            If Bulge = 0 Then Return New Point2d(P1.X + (P2.X - P1.X) * t, P1.Y + (P2.Y - P1.Y) * t)
            Dim h As Double = 0.5 / Math.Tan(Theta / 2)
            Dim cx As Double = (P1.X + P2.X) / 2 - (P2.Y - P1.Y) * h, cy As Double = (P1.Y + P2.Y) / 2 + (P2.X - P1.X) * h
            Dim cs As Double = Math.Cos(Theta * t), sn As Double = Math.Sin(Theta * t)
            Return New Point2d(cx + (P1.X - cx) * cs - (P1.Y - cy) * sn, cy + (P1.X - cx) * sn + (P1.Y - cy) * cs)
        End Function

        ''' <summary>The segments of a vertex chain; closed adds the segment back to the start.</summary>
        Public Shared Function Chain(pts As IList(Of Point2d), bulges As IList(Of Double), closed As Boolean) As List(Of Seg)
            Dim ret As New List(Of Seg)
            Dim n As Integer = If(closed, pts.Count, pts.Count - 1)
            For i As Integer = 0 To n - 1
                ret.Add(New Seg With {.P1 = pts(i), .P2 = pts((i + 1) Mod pts.Count), .Bulge = If(bulges Is Nothing, 0, bulges(i))})
            Next
            Return ret
        End Function

        ''' <summary>Start points of the segments, arcs sampled in 16 pieces, and the end point.</summary>
        Public Shared Function Sample(segs As List(Of Seg)) As List(Of Point3d)
            Dim ret As New List(Of Point3d)
            For Each s As Seg In segs
                For k As Integer = 0 To If(s.Bulge = 0, 0, 15)
                    Dim p As Point2d = s.PointAt(k / 16)
                    ret.Add(New Point3d(p.X, p.Y, 0))
                Next
            Next
            If segs.Count > 0 Then ret.Add(New Point3d(segs.Last.P2.X, segs.Last.P2.Y, 0))
            Return ret
        End Function
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Friend LayerName As String = "0"
        ''' <summary>
        ''' Any name is accepted here; AutoCAD throws eKeyNotFound when an entity in a drawing is
        ''' given a layer name that the drawing's layer table lacks.
        ''' </summary>
        Public Property Layer As String
            Get
                CheckOpen()
                Return LayerName
            End Get
            Set(value As String)
                LayerName = value
            End Set
        End Property
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property Linetype As String = "ByLayer"
        Public Property Visible As Boolean = True

        ''' <summary>Resolved by name in the entity's drawing, or in the active one when it has none.</summary>
        Public Property LayerId As ObjectId
            Get
                Dim owner As Database = If(Db, ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database)
                Return CType(owner.LayerTableId.Obj, LayerTable)(Layer)
            End Get
            Set(value As ObjectId)
                Layer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        ''' <summary>The COM object of the entity (Interop).</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return New Interop.AcadEntityObject(Me)
            End Get
        End Property

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As List(Of Point3d) = Outline()
                If pts.Count = 0 Then Throw New Exception("eInvalidExtents")
                Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                     New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
            End Get
        End Property

        ''' <summary>Points whose box is the extents.</summary>
        Friend MustOverride Function Outline() As List(Of Point3d)
        Public MustOverride Sub TransformBy(transform As Matrix3d)

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New NotSupportedException("The stand-in explodes block references only.")
        End Sub

        ''' <summary>Writes the entity's listing to the command line; the stand-in has none.</summary>
        Public Sub List()
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public Property Closed As Boolean
        Friend MustOverride Function Segs() As List(Of Seg)

        Friend Overrides Function Outline() As List(Of Point3d)
            Return Seg.Sample(Segs)
        End Function
        Public ReadOnly Property Length As Double
            Get
                Return Segs.Sum(Function(s) s.Length)
            End Get
        End Property
        ''' <summary>
        ''' An open curve gives 0 here, while AutoCAD reports an open polyline's area as if its ends
        ''' were joined.
        ''' </summary>
        Public ReadOnly Property Area As Double
            Get
                Return If(Closed, Math.Abs(Segs.Sum(Function(s) s.AreaTerm)), 0)
            End Get
        End Property
        ''' <summary>Parameter i is vertex i; the parameter runs evenly along each segment.</summary>
        Public Function GetDistanceAtParameter(value As Double) As Double
            Dim sl As List(Of Seg) = Segs()
            Dim i As Integer = Math.Min(CInt(Math.Floor(value)), sl.Count - 1)
            Return sl.Take(i).Sum(Function(s) s.Length) + (value - i) * sl(i).Length
        End Function
        Public Function GetPointAtDist(dist As Double) As Point3d
            Dim sl As List(Of Seg) = Segs()
            For i As Integer = 0 To sl.Count - 1
                If dist <= sl(i).Length OrElse i = sl.Count - 1 Then
                    Dim p As Point2d = sl(i).PointAt(If(sl(i).Length = 0, 0, Math.Min(dist / sl(i).Length, 1)))
                    Return New Point3d(p.X, p.Y, 0)
                End If
                dist -= sl(i).Length
            Next
            Throw New Exception("eInvalidInput")
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return Seg.Chain({New Point2d(StartPoint.X, StartPoint.Y), New Point2d(EndPoint.X, EndPoint.Y)}, Nothing, False)
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform) : EndPoint = EndPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center : Me.Radius = radius : Closed = True
        End Sub
        ''' <summary>Two half circles, counter-clockwise from the rightmost point.</summary>
        Friend Overrides Function Segs() As List(Of Seg)
            Return Seg.Chain({New Point2d(Center.X + Radius, Center.Y), New Point2d(Center.X - Radius, Center.Y)}, {1.0, 1.0}, True)
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Center = Center.TransformBy(transform) : Radius *= transform.Scale
        End Sub
    End Class

    Public Class Polyline
        Inherits Curve
        Private Pts As New List(Of Point2d)
        Private Bulges As New List(Of Double)
        Private StartWidths As New List(Of Double)
        Private EndWidths As New List(Of Double)

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Pts.Insert(index, pt) : Bulges.Insert(index, bulge) : StartWidths.Insert(index, startWidth) : EndWidths.Insert(index, endWidth)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Pts.Count
            End Get
        End Property
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Pts(index)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return Bulges(index)
        End Function
        Public Function GetStartWidthAt(index As Integer) As Double
            Return StartWidths(index)
        End Function
        Public ReadOnly Property HasWidth As Boolean
            Get
                Return StartWidths.Concat(EndWidths).Any(Function(w) w <> 0)
            End Get
        End Property
        ''' <summary>Fails unless every segment has the same start and end width.</summary>
        Public ReadOnly Property ConstantWidth As Double
            Get
                If StartWidths.Concat(EndWidths).Distinct.Count <> 1 Then Throw New Exception("eNotApplicable")
                Return StartWidths(0)
            End Get
        End Property

        Friend Overrides Function Segs() As List(Of Seg)
            Return Seg.Chain(Pts, Bulges, Closed AndAlso Pts.Count > 1)
        End Function

        ''' <summary>Offsets polylines of straight segments: positive to the left of the direction of
        ''' travel, corners mitred, zero-length segments skipped.</summary>
        Public Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            If Bulges.Any(Function(b) b <> 0) Then Throw New NotSupportedException("The stand-in offsets straight segments only.")
            Dim lines As New List(Of Seg)
            For Each s As Seg In Segs.Where(Function(x) x.Length > 0)
                Dim nx As Double = -(s.P2.Y - s.P1.Y) / s.Length * offsetDist, ny As Double = (s.P2.X - s.P1.X) / s.Length * offsetDist
                lines.Add(New Seg With {.P1 = New Point2d(s.P1.X + nx, s.P1.Y + ny), .P2 = New Point2d(s.P2.X + nx, s.P2.Y + ny)})
            Next
            Dim ret As New Polyline With {.Closed = Closed, .Layer = Layer, .Color = Color}
            For i As Integer = 0 To lines.Count - 1
                If i = 0 AndAlso Not Closed Then
                    ret.AddVertexAt(ret.NumberOfVertices, lines(0).P1, 0, 0, 0)
                Else
                    ret.AddVertexAt(ret.NumberOfVertices, Corner(lines((i + lines.Count - 1) Mod lines.Count), lines(i)), 0, 0, 0)
                End If
            Next
            If Not Closed Then ret.AddVertexAt(ret.NumberOfVertices, lines.Last.P2, 0, 0, 0)
            Return New DBObjectCollection From {ret}
        End Function

        ''' <summary>Where the lines through a and b meet; the start of b when they are parallel.</summary>
        Private Shared Function Corner(a As Seg, b As Seg) As Point2d
            Dim dax As Double = a.P2.X - a.P1.X, day As Double = a.P2.Y - a.P1.Y
            Dim dbx As Double = b.P2.X - b.P1.X, dby As Double = b.P2.Y - b.P1.Y
            Dim den As Double = dax * dby - day * dbx
            If Math.Abs(den) < 0.000000001 * a.Length * b.Length Then Return b.P1
            Dim t As Double = ((b.P1.X - a.P1.X) * dby - (b.P1.Y - a.P1.Y) * dbx) / den
            Return New Point2d(a.P1.X + dax * t, a.P1.Y + day * t)
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i As Integer = 0 To Pts.Count - 1
                Dim p As Point3d = New Point3d(Pts(i).X, Pts(i).Y, 0).TransformBy(transform)
                Pts(i) = New Point2d(p.X, p.Y)
                StartWidths(i) *= transform.Scale : EndWidths(i) *= transform.Scale
            Next
        End Sub
        Public Overrides Function Clone() As Object
            Dim copy As Polyline = CType(MyBase.Clone(), Polyline)
            copy.Pts = New List(Of Point2d)(Pts) : copy.Bulges = New List(Of Double)(Bulges)
            copy.StartWidths = New List(Of Double)(StartWidths) : copy.EndWidths = New List(Of Double)(EndWidths)
            Return copy
        End Function
    End Class

    Public Enum Poly2dType
        SimplePoly = 0
    End Enum

    ''' <summary>Old-style polyline; the stand-in keeps its vertices straight (bulges are not kept).</summary>
    Public Class Polyline2d
        Inherits Curve
        Private Pts As List(Of Point3d)
        Public Property ConstantWidth As Double

        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            Pts = New List(Of Point3d)(vertices) : Me.Closed = closed : ConstantWidth = startWidth
        End Sub
        Public Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.AddRange(Pts)
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return Seg.Chain(Pts.Select(Function(p) New Point2d(p.X, p.Y)).ToList, Nothing, Closed AndAlso Pts.Count > 1)
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Pts = Pts.Select(Function(p) p.TransformBy(transform)).ToList : ConstantWidth *= transform.Scale
        End Sub
        Public Overrides Function Clone() As Object
            Dim copy As Polyline2d = CType(MyBase.Clone(), Polyline2d)
            copy.Pts = New List(Of Point3d)(Pts)
            Return copy
        End Function
    End Class

    Public Enum HatchStyle
        Normal = 0
    End Enum
    Public Enum HatchObjectType
        HatchObject = 0
    End Enum
    Public Enum HatchPatternType
        PreDefined = 1
    End Enum
    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Outermost = 16
    End Enum

    Public Class BulgeVertex
        Public Property Vertex As Point2d
        Public Property Bulge As Double
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex : Me.Bulge = bulge
        End Sub
    End Class

    Public Class BulgeVertexCollection
        Inherits List(Of BulgeVertex)
    End Class

    ''' <summary>The stand-in keeps every loop as a closed polyline.</summary>
    Public Class HatchLoop
        Public ReadOnly Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As BulgeVertexCollection
        Friend Sub New(loopType As HatchLoopTypes, vertices As BulgeVertexCollection)
            Me.LoopType = loopType : Polyline = vertices
        End Sub
        Friend Function Segs() As List(Of Seg)
            Return Seg.Chain(Polyline.Select(Function(v) v.Vertex).ToList, Polyline.Select(Function(v) v.Bulge).ToList, True)
        End Function
    End Class

    Public Class Hatch
        Inherits Entity
        Private Loops As New List(Of HatchLoop)
        Public Property Associative As Boolean
        Public Property HatchStyle As HatchStyle
        Public Property HatchObjectType As HatchObjectType
        Public Property PatternScale As Double = 1
        Public Property PatternAngle As Double
        Public ReadOnly Property PatternName As String = ""

        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            _PatternName = patternName
        End Sub

        ''' <summary>One loop from the curves (in the drawing) given by their ids, chained in order.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            Dim verts As New BulgeVertexCollection
            For Each id As ObjectId In dbObjIds
                Dim segs As List(Of Seg) = CType(id.Obj, Curve).Segs
                verts.AddRange(segs.Select(Function(s) New BulgeVertex(s.P1, s.Bulge)))
                If Not CType(id.Obj, Curve).Closed Then verts.Add(New BulgeVertex(segs.Last.P2, 0))
            Next
            Loops.Add(New HatchLoop(loopType, verts))
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return Loops.Count
            End Get
        End Property
        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return Loops(loopIndex)
        End Function
        ''' <summary>External and outermost loops add, the others cut out.</summary>
        Public ReadOnly Property Area As Double
            Get
                Return Loops.Sum(Function(l) If((l.LoopType And (HatchLoopTypes.External Or HatchLoopTypes.Outermost)) <> 0, 1, -1) * Math.Abs(l.Segs.Sum(Function(s) s.AreaTerm)))
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Point3d)
            Return Loops.SelectMany(Function(l) Seg.Sample(l.Segs)).ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            For Each l As HatchLoop In Loops
                For Each v As BulgeVertex In l.Polyline
                    Dim p As Point3d = New Point3d(v.Vertex.X, v.Vertex.Y, 0).TransformBy(transform)
                    v.Vertex = New Point2d(p.X, p.Y)
                Next
            Next
        End Sub
        Public Overrides Function Clone() As Object
            Dim copy As Hatch = CType(MyBase.Clone(), Hatch)
            copy.Loops = New List(Of HatchLoop)
            For Each l As HatchLoop In Loops
                Dim verts As New BulgeVertexCollection
                verts.AddRange(l.Polyline.Select(Function(v) New BulgeVertex(v.Vertex, v.Bulge)))
                copy.Loops.Add(New HatchLoop(l.LoopType, verts))
            Next
            Return copy
        End Function
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextFit = 5
    End Enum

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property Height As Double = 1
        Public Property Rotation As Double
        Public Property WidthFactor As Double = 1
        Public Property HorizontalMode As TextHorizontalMode

        ''' <summary>The stand-in places every text left-aligned at Position, so nothing moves.</summary>
        Public Sub AdjustAlignment(alignmentDatabase As Database)
        End Sub

        ''' <summary>A box from Position: each character as wide as Height * WidthFactor, turned by
        ''' Rotation.</summary>
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim w As Double = TextString.Length * Height * WidthFactor
            Dim m As Matrix3d = Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Position)
            Return {New Point3d(0, 0, 0), New Point3d(w, 0, 0), New Point3d(w, Height, 0), New Point3d(0, Height, 0)}.
                Select(Function(p) New Point3d(Position.X + p.X, Position.Y + p.Y, Position.Z).TransformBy(m)).ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform) : Height *= transform.Scale : Rotation += transform.Angle
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
    End Class

    Public Class AttributeReference
        Inherits DBText
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Friend Overrides Function Outline() As List(Of Point3d)
            Return New List(Of Point3d) From {Position}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    Public Class Solid
        Inherits Entity
        Private Pts As Point3d()
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            Pts = {pointer1, pointer2, pointer3, pointer4}
        End Sub
        Public Function GetPointAt(index As Short) As Point3d
            Return Pts(index)
        End Function
        Friend Overrides Function Outline() As List(Of Point3d)
            Return Pts.ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Pts = Pts.Select(Function(p) p.TransformBy(transform)).ToArray
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.Obj, BlockTableRecord).Name
            End Get
        End Property
        ''' <summary>Scaled by X and Y, turned by Rotation, moved to Position (block origins are 0,0).</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim cs As Double = Math.Cos(Rotation), sn As Double = Math.Sin(Rotation)
                Return Matrix3d.Displacement(New Vector3d(Position.X, Position.Y, 0)) * New Matrix3d(ScaleFactors.X * cs, -ScaleFactors.Y * sn, ScaleFactors.X * sn, ScaleFactors.Y * cs, 0, 0)
            End Get
        End Property

        ''' <summary>Copies of the block's entities, outside any drawing, under the block transform.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each id As ObjectId In CType(BlockTableRecord.Obj, BlockTableRecord)
                Dim piece As Entity = CType(CType(id.Obj, Entity).Clone, Entity)
                piece.TransformBy(BlockTransform)
                entitySet.Add(piece)
            Next
        End Sub
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim pieces As New DBObjectCollection
            Explode(pieces)
            Return pieces.SelectMany(Function(p) CType(p, Entity).Outline).ToList
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform) : Rotation += transform.Angle
            ScaleFactors = New Scale3d(ScaleFactors.X * transform.Scale, ScaleFactors.Y * transform.Scale, ScaleFactors.Z * transform.Scale)
        End Sub
    End Class
End Namespace
