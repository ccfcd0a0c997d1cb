' Stand-in for AutoCAD's .NET API: ApplicationServices (documents), EditorInput (SelectAll with
' filters, command line on the console), Runtime (plug-in interface and command attribute) and the
' COM objects of Interop. The host program (AutoCAD) itself is not rebuilt.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace ApplicationServices
    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Database(True, False)
        Public ReadOnly Property Editor As Editor
        Friend Sub New(name As String)
            Me.Name = name
            Editor = New Editor(Me)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' This does nothing here, whereas in AutoCAD disposing the lock releases the document.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As Document
        ''' <summary>A new empty drawing of that name, made the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            ' No template file is read: the argument only becomes the document's name, and the new
            ' drawing starts empty.
            _MdiActiveDocument = New Document(templateFileName)
            Return _MdiActiveDocument
        End Function
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        End Class
    End Namespace
End Namespace

Namespace EditorInput
    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(value() As TypedValue)
            Values = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly Ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.Ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return CType(Ids.Clone, ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly Doc As ApplicationServices.Document
        Friend Sub New(doc As ApplicationServices.Document)
            Me.Doc = doc
        End Sub

        ''' <summary>The command line is the console.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter() As Object)
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ''' <summary>Model-space entities passing every filter value: layer (8) and layout (410) as
        ''' wildcards with "," between alternatives, visibility (60, 1 = invisible) and XData
        ''' application (1001).</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim db As Database = Doc.Database
            ' Only model space is searched, unlike AutoCAD's SelectAll, which also finds entities
            ' in paper-space layouts; for the same reason the layout filter always tests "Model".
            Dim ms As BlockTableRecord = CType(CType(db.BlockTableId.Obj, BlockTable)(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            Dim ids As New List(Of ObjectId)
            For Each id As ObjectId In ms
                Dim ent As Entity = CType(id.Obj, Entity)
                If filter.Values.All(Function(tv) Passes(ent, tv)) Then ids.Add(id)
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray))
        End Function

        Private Shared Function Passes(ent As Entity, tv As TypedValue) As Boolean
            Select Case tv.TypeCode
                Case DxfCode.LayerName : Return Matches(ent.LayerName, tv.Value)
                Case DxfCode.LayoutName : Return Matches("Model", tv.Value)
                Case DxfCode.Visibility : Return CInt(tv.Value) = If(ent.Visible, 0, 1)
                Case DxfCode.ExtendedDataRegAppName
                    Return ent.XData IsNot Nothing AndAlso ent.XData.AsArray.Any(Function(x) x.TypeCode = DxfCode.ExtendedDataRegAppName AndAlso Matches(x.Value, tv.Value))
            End Select
            ' Filter codes other than these four throw here, whereas AutoCAD accepts any DXF group
            ' code in a selection filter.
            Throw New NotSupportedException("Filter code " & tv.TypeCode)
        End Function

        Private Shared Function Matches(name As String, pattern As String) As Boolean
            ' VB's Like stands in for AutoCAD's wildcard matching, so @, ., ~ and the backquote
            ' escape have no special meaning here.
            Return pattern.Split(","c).Any(Function(p) name.ToUpperInvariant Like p.Trim.ToUpperInvariant)
        End Function
    End Class
End Namespace

Namespace Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Interop.Common
    Public Interface AcadEntity
        ReadOnly Property Handle As String
    End Interface

    Public Interface AcadBlockReference
        Inherits AcadEntity
        Function Explode() As Object
    End Interface
End Namespace

Namespace Interop
    ''' <summary>The COM object behind Entity.AcadObject.</summary>
    Public Class AcadEntityObject
        Implements Common.AcadBlockReference
        Private ReadOnly Ent As Entity
        Friend Sub New(ent As Entity)
            Me.Ent = ent
        End Sub
        Public ReadOnly Property Handle As String Implements Common.AcadEntity.Handle
            Get
                Return Ent.Handle.ToString
            End Get
        End Property
        ''' <summary>Adds the pieces of the block reference to the space that holds it and returns
        ''' their COM objects.</summary>
        Public Function Explode() As Object Implements Common.AcadBlockReference.Explode
            Dim pieces As New DBObjectCollection
            Ent.Explode(pieces)
            For Each piece As Entity In pieces
                CType(Ent.Owner, BlockTableRecord).AppendEntity(piece)
            Next
            Return pieces.Select(Function(p) CObj(New AcadEntityObject(CType(p, Entity)))).ToArray
        End Function
    End Class
End Namespace
