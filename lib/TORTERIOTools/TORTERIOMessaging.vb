Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Reports messages on the command line of the active document.
''' </summary>
Public Class TORTERIOMessaging
    Public Enum MsgTypes
        Excep
        info
        Debug
    End Enum

    ''' <summary>
    ''' Writes "[type] source: text", followed by the exception's message when there is one. show and
    ''' owner are not used by the command-line output.
    ''' </summary>
    Public Shared Sub MessageAdd(text As String, source As String, ex As Exception, type As MsgTypes, show As Boolean, owner As Object)
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        If doc Is Nothing Then Return
        doc.Editor.WriteMessage(vbLf & "[" & type.ToString & "] " & source & ": " & text & If(ex Is Nothing, "", " - " & ex.Message))
    End Sub
End Class
