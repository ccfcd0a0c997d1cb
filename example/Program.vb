' The start: AutoCAD can't run here, so this program does AutoCAD's part and no more. It opens a
' small drawing built with the stand-in API, loads the plug-in as AutoCAD does (Initialize, then
' Terminate at the end) and runs each command named on its command line through its CommandMethod
' attribute. The tests use the same host.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Module Host
    Private ReadOnly Plugin As Assembly = GetType(TORTERIO.DralaTro.cMain).Assembly

    Public Function Main(args As String()) As Integer
        BuildExampleDrawing()
        Dim apps As List(Of IExtensionApplication) = LoadPlugin()
        For Each name As String In args
            RunCommand(name)
        Next
        apps.ForEach(Sub(a) a.Terminate())
        Return 0
    End Function

    ''' <summary>Creates and initializes the plug-in's IExtensionApplication classes.</summary>
    Public Function LoadPlugin() As List(Of IExtensionApplication)
        Dim apps As List(Of IExtensionApplication) = Plugin.GetTypes.Where(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t)).
            Select(Function(t) CType(Activator.CreateInstance(t), IExtensionApplication)).ToList
        apps.ForEach(Sub(a) a.Initialize())
        Return apps
    End Function

    ''' <summary>Runs the method whose CommandMethod has that name, as typed at AutoCAD's prompt.</summary>
    Public Sub RunCommand(name As String)
        Dim cmd As MethodInfo = Plugin.GetTypes.SelectMany(Function(t) t.GetMethods).FirstOrDefault(
            Function(m) m.GetCustomAttributes(Of CommandMethodAttribute).Any(Function(a) a.GlobalName.Equals(name, StringComparison.OrdinalIgnoreCase)))
        If cmd Is Nothing Then Throw New ArgumentException("Unknown command: " & name)
        cmd.Invoke(If(cmd.IsStatic, Nothing, Activator.CreateInstance(cmd.DeclaringType)), Nothing)
    End Sub

    ''' <summary>A new empty drawing, made the active document.</summary>
    Public Function NewDrawing(name As String) As Database
        Return Core.Application.DocumentManager.Add(name).Database
    End Function

    Public Function AddLayer(db As Database, name As String, aci As Short) As LayerTableRecord
        Dim lyr As New LayerTableRecord With {.Name = name, .Color = Color.FromColorIndex(ColorMethod.ByAci, aci)}
        Using tr As Transaction = db.TransactionManager.StartTransaction
            CType(tr.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable).Add(lyr)
            tr.Commit()
        End Using
        Return lyr
    End Function

    ''' <summary>Appends the entities to model space, or to the block definition blockName.</summary>
    Public Function Append(db As Database, blockName As String, ParamArray ents() As Entity) As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            If Not bt.Has(blockName) Then bt.Add(New BlockTableRecord With {.Name = blockName})
            Dim btr As BlockTableRecord = tr.GetObject(bt(blockName), OpenMode.ForWrite)
            For Each ent As Entity In ents
                btr.AppendEntity(ent)
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            Append = btr.ObjectId
            tr.Commit()
        End Using
    End Function

    ''' <summary>A polyline through the points given as x1, y1, x2, y2, ...</summary>
    Public Function Poly(closed As Boolean, width As Double, ParamArray xy() As Double) As Polyline
        Dim pl As New Polyline With {.Closed = closed}
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddVertexAt(i \ 2, New Point2d(xy(i), xy(i + 1)), 0, width, width)
        Next
        Return pl
    End Function

    ''' <summary>A non-associative hatch on the layer whose loops are the given closed polylines
    ''' (the first outermost), which are appended to model space first.</summary>
    Public Function AddHatch(db As Database, layer As String, pattern As String, ParamArray loops() As Polyline) As Hatch
        Dim hat As New Hatch With {.Layer = layer}
        hat.SetHatchPattern(HatchPatternType.PreDefined, pattern)
        For Each pl As Polyline In loops
            pl.Layer = layer
            Append(db, BlockTableRecord.ModelSpace, pl)
            hat.AppendLoop(If(pl Is loops(0), HatchLoopTypes.Outermost, HatchLoopTypes.Default), New ObjectIdCollection From {pl.ObjectId})
        Next
        Append(db, BlockTableRecord.ModelSpace, hat)
        Return hat
    End Function

    ''' <summary>Roads, a building with a courtyard, a text, a survey point, a solid and two trees
    ''' of the block "Baum" (a ByBlock circle).</summary>
    Private Sub BuildExampleDrawing()
        Dim db As Database = NewDrawing("Beispiel.dwg")
        AddLayer(db, "Strassen", 1).LineWeight = LineWeight.LineWeight050
        AddLayer(db, "Gebaeude", 3)
        AddLayer(db, "Baeume", 2)
        AddLayer(db, "Beschriftung", 7)
        Const ms As String = BlockTableRecord.ModelSpace
        Dim road As Polyline = Poly(False, 2, 0, 10, 100, 10, 100, 50)
        road.Layer = "Strassen"
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(100, 0, 0)) With {.Layer = "Strassen"}, road,
               New DBText With {.TextString = "Hauptstrasse", .Position = New Point3d(20, 2, 0), .Height = 2.5, .Layer = "Beschriftung"},
               New DBPoint(New Point3d(50, 60, 0)) With {.Layer = "Beschriftung"},
               New Solid(New Point3d(60, 20, 0), New Point3d(70, 20, 0), New Point3d(60, 30, 0), New Point3d(70, 30, 0)) With {.Layer = "Gebaeude"})
        AddHatch(db, "Gebaeude", "SOLID", Poly(True, 0, 10, 20, 40, 20, 40, 40, 10, 40), Poly(True, 0, 20, 25, 30, 25, 30, 35, 20, 35))
        Dim baum As ObjectId = Append(db, "Baum", New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 1.5) With {.Color = Color.FromColorIndex(ColorMethod.ByBlock, 0)})
        Append(db, ms, New BlockReference(New Point3d(80, 20, 0), baum) With {.Layer = "Baeume"},
               New BlockReference(New Point3d(85, 25, 0), baum) With {.Layer = "Baeume", .Color = Color.FromRgb(0, 128, 0)})
    End Sub

End Module
