' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): an in-memory drawing with
' handles, transactions, symbol tables, dictionaries and XData. No DWG is read or written.
Imports Autodesk.AutoCAD.Geometry

Namespace DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Not Obj.IsErased
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public MustInherit Class DBObject
        Friend Db As Database
        Friend Owner As DBObject
        Friend HandleValue As Long
        Public Property IsErased As Boolean
        Public Property ExtensionDictionary As ObjectId
        Public Property XData As ResultBuffer
        ''' <summary>How many running transactions hold the object open, -1 until one opens it. As in
        ''' AutoCAD, an object that its transactions have all closed again can't be read.</summary>
        Friend OpenCount As Integer = -1

        Friend Sub CheckOpen()
            If OpenCount = 0 Then Throw New Exception("eNotOpenForRead")
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                CheckOpen()
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public Sub CreateExtensionDictionary()
            If ExtensionDictionary.IsNull Then ExtensionDictionary = Db.Add(New DBDictionary, Me)
        End Sub

        ''' <summary>The stand-in does not track open modes.</summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>A copy that belongs to no database.</summary>
        Public Overridable Function Clone() As Object
            Dim copy As DBObject = CType(MemberwiseClone(), DBObject)
            copy.Db = Nothing : copy.Owner = Nothing : copy.HandleValue = 0 : copy.IsErased = False : copy.OpenCount = -1
            Return copy
        End Function

        ''' <summary>Containers drop the entry of an object that an aborted transaction removes.</summary>
        Friend Overridable Sub RemoveEntry(obj As DBObject)
        End Sub
    End Class

    Public Class Database
        Private ReadOnly ByHandle As New Dictionary(Of Long, DBObject)
        Private NextHandle As Long = 1
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId
        Public ReadOnly Property BlockTableId As ObjectId

        ''' <summary>Always a default drawing: layer 0, linetypes ByBlock, ByLayer and Continuous,
        ''' model space.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager
            LinetypeTableId = Add(New LinetypeTable, Nothing)
            LayerTableId = Add(New LayerTable, Nothing)
            BlockTableId = Add(New BlockTable, Nothing)
            For Each lt As String In {"ByBlock", "ByLayer", "Continuous"}
                CType(LinetypeTableId.Obj, LinetypeTable).Add(New LinetypeTableRecord With {.Name = lt})
            Next
            CType(LayerTableId.Obj, LayerTable).Add(New LayerTableRecord With {.Name = "0"})
            CType(BlockTableId.Obj, BlockTable).Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
        End Sub

        ''' <summary>Gives the object a handle; the open transaction, if any, takes it back on abort.</summary>
        Friend Function Add(obj As DBObject, owner As DBObject) As ObjectId
            If obj.Db Is Nothing Then
                obj.Db = Me
                obj.Owner = owner
                obj.HandleValue = NextHandle
                NextHandle += 1
                ByHandle(obj.HandleValue) = obj
                If TransactionManager.TopTransaction IsNot Nothing Then TransactionManager.TopTransaction.Added.Add(obj)
            End If
            Return obj.ObjectId
        End Function

        Friend Sub Remove(obj As DBObject)
            obj.IsErased = True
            ByHandle.Remove(obj.HandleValue)
            If obj.Owner IsNot Nothing Then obj.Owner.RemoveEntry(obj)
        End Sub

        ''' <summary>
        ''' The createIfNotFound and identifier arguments are ignored, so an unknown handle always
        ''' throws here; AutoCAD, given createIfNotFound True, returns an id instead.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            If Not ByHandle.TryGetValue(objHandle.Value, obj) Then Throw New Exception("eUnknownHandle " & objHandle.ToString)
            Return New ObjectId(obj)
        End Function
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault
            End Get
        End Property
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Add(tr)
            Return tr
        End Function
    End Class

    ''' <summary>Disposed without Commit, it removes the objects that were added while it was the top
    ''' transaction. Changes to existing objects stay. At its end the objects it opened are closed; a
    ''' Commit inside another transaction hands them on to that one.</summary>
    Public Class Transaction
        Implements IDisposable
        Friend ReadOnly Added As New List(Of DBObject)
        Private ReadOnly Opened As New HashSet(Of DBObject)
        Private ReadOnly Manager As TransactionManager

        Friend Sub New(manager As TransactionManager)
            Me.Manager = manager
        End Sub

        ''' <summary>
        ''' The mode is ignored here, so an object opened ForRead can still be changed; AutoCAD
        ''' throws eNotOpenForWrite when an object opened ForRead is modified.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            If id.IsNull OrElse (id.Obj.IsErased AndAlso Not openErased) Then Throw New Exception(If(id.IsNull, "eNullObjectId", "eWasErased"))
            If Opened.Add(id.Obj) Then id.Obj.OpenCount = Math.Max(id.Obj.OpenCount, 0) + 1
            Return id.Obj
        End Function

        ''' <summary>The object was already taken in when it got its id.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            If Not Manager.Open.Contains(Me) Then Return
            Manager.Open.Remove(Me)
            If Manager.TopTransaction IsNot Nothing Then Manager.TopTransaction.Added.AddRange(Added)
            Added.Clear()
            CloseOpened(Manager.TopTransaction)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Manager.Open.Contains(Me) Then Return
            Manager.Open.Remove(Me)
            For i As Integer = Added.Count - 1 To 0 Step -1
                Added(i).Db.Remove(Added(i))
            Next
            Added.Clear()
            CloseOpened(Nothing)
        End Sub

        Private Sub CloseOpened(outer As Transaction)
            For Each obj As DBObject In Opened
                If outer Is Nothing OrElse Not outer.Opened.Add(obj) Then obj.OpenCount -= 1
            Next
            Opened.Clear()
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly Records As New List(Of ObjectId)

        ''' <summary>
        ''' No check for a name already in the table is made here, so duplicates pile up; AutoCAD
        ''' throws eDuplicateRecordName instead.
        ''' </summary>
        Public Overridable Function Add(record As SymbolTableRecord) As ObjectId
            Records.Add(Db.Add(record, Me))
            Return record.ObjectId
        End Function
        Public Function Has(name As String) As Boolean
            Return Not Item(name).IsNull
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Records.FirstOrDefault(Function(id) String.Equals(CType(id.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.ToList.GetEnumerator
        End Function
        Friend Overrides Sub RemoveEntry(obj As DBObject)
            Records.Remove(New ObjectId(obj))
        End Sub
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LayerTable
        Inherits SymbolTable
        ''' <summary>A new layer without a linetype gets Continuous.</summary>
        Public Overrides Function Add(record As SymbolTableRecord) As ObjectId
            Dim lyr As LayerTableRecord = CType(record, LayerTableRecord)
            If lyr.LinetypeObjectId.IsNull Then lyr.LinetypeObjectId = CType(Db.LinetypeTableId.Obj, LinetypeTable)("Continuous")
            Return MyBase.Add(record)
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Public Property LinetypeObjectId As ObjectId
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly Entities As New List(Of ObjectId)
        ''' <summary>The stand-in has no external references.</summary>
        Public ReadOnly Property IsFromExternalReference As Boolean = False

        ''' <summary>
        ''' An entity that already belongs to a drawing is listed again here, since Db.Add hands
        ''' back its existing id; AutoCAD throws eAlreadyInDb instead.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Entities.Add(Db.Add(entity, Me))
            Return entity.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.ToList.GetEnumerator
        End Function
        Friend Overrides Sub RemoveEntry(obj As DBObject)
            Entities.Remove(New ObjectId(obj))
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly Entries As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Public Function Contains(key As String) As Boolean
            Return Entries.ContainsKey(key)
        End Function
        Public Function GetAt(key As String) As ObjectId
            Return Entries(key)
        End Function
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            Entries(key) = Db.Add(value, Me)
            Return Entries(key)
        End Function
        Friend Overrides Sub RemoveEntry(obj As DBObject)
            For Each key As String In Entries.Where(Function(e) e.Value.Obj Is obj).Select(Function(e) e.Key).ToList
                Entries.Remove(key)
            Next
        End Sub
    End Class

    Public Enum DxfCode
        LayerName = 8
        Visibility = 60
        LayoutName = 410
        ExtendedDataRegAppName = 1001
    End Enum

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly Values As TypedValue()
        Public Sub New(ParamArray values() As TypedValue)
            Me.Values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return CType(Values.Clone, TypedValue())
        End Function
    End Class

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
    End Structure

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight025 = 25
        LineWeight050 = 50
    End Enum

    Namespace Filters
        Public Class SpatialFilterDefinition
            Private ReadOnly Points As Point2dCollection
            Public Sub New(points As Point2dCollection, normal As Vector3d, elevation As Double, frontClip As Double, backClip As Double, enabled As Boolean)
                Me.Points = points
            End Sub
            Public Function GetPoints() As Point2dCollection
                Return New Point2dCollection(Points.ToArray)
            End Function
        End Class

        Public Class SpatialFilter
            Inherits DBObject
            Public Property Definition As SpatialFilterDefinition
        End Class
    End Namespace
End Namespace
