Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' An entity queued for export: the owner ID written as INTID, the entity's ObjectId, whether it is
''' only to be deleted, and its attributes by name.
''' </summary>
Public Class TORTERIODarstElement
    Public IntID As String
    Public AcadObjID As ObjectId
    Public toDelete As Boolean
    Public Atts As NameValueCollection

    Public Sub New(IntID As String, AcadObjID As ObjectId, toDelete As Boolean, Atts As NameValueCollection)
        Me.IntID = IntID
        Me.AcadObjID = AcadObjID
        Me.toDelete = toDelete
        Me.Atts = Atts
    End Sub
End Class
