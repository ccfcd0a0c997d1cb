' Exports the entities of the active AutoCAD drawing into a DARSTELLUNG table in an Oracle or SQL
' Server spatial database. A command selects entities, wraps each ObjectId in a
' TORTERIODarstElement and passes batches to SaveElements2DB. SaveElements2DB splits each batch
' into chunks for SaveChunk2DB. Each chunk reopens its entities in a fresh transaction, and
' getDarstEntsFromList breaks blocks, hatches and wide polylines into TORTERIOAcadElementExp
' pieces. SaveGeomList then turns every piece into a geometry through GeomtoOraObj and inserts one
' parameterized row. The shared SpatialDB connection and the TOT_ counters live across all of
' these calls, so each command resets the counters before it starts.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

Imports TORTERIO_SpatialClasses
Imports TORTERIO_SpatialClasses.Geo

Imports TORTERIO.DralaTro.Tools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports System.IO

''' <summary>
''' Implements IExtensionApplication so AutoCAD can load the class. Every command and field here is
''' Shared, so all commands and batches in one session use the same connection, counters and
''' settings.
''' </summary>
Public Class cMain
    Implements IExtensionApplication

    ''' <summary>
    ''' Shared connection reused by every batch and by calls with the same connection string. It is
    ''' created lazily in SaveElements2DB or SaveChunk2DB.
    ''' </summary>
    Private Shared SpatialDB As TORTERIO_SpatialClasses.TORTERIOSpatialDB
    ''' <summary>
    ''' When True, many steps show message boxes with intermediate values such as entity types,
    ''' widths, point counts and exceptions. The export stops at each box until the user closes it.
    ''' </summary>
    Public Shared doDEBUG As Boolean = False
    ''' <summary>
    ''' Distance in drawing units below which two points count as the same. Poly2Hatch uses it to
    ''' decide whether an open polyline is really closed. GeomtoOraObj uses it to decide whether a
    ''' ring needs its first point repeated.
    ''' </summary>
    Public Shared Tolerance As Double = 0.001

    ''' <summary>
    ''' Path of the text file Logline appends to. It stays empty until SaveGeomList sets it to
    ''' Textheight.log in the temp folder, so Logline depends on SaveGeomList having run first.
    ''' </summary>
    Private Shared logfile As String = ""


    ''' <summary>
    ''' AutoCAD calls this when the assembly loads. No setup happens here; the database connection
    ''' is only created on the first save.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    ''' <summary>
    ''' Running totals shown by dwg2Oraclefast. SaveChunk2DB adds each chunk's element count to
    ''' TOT_ElementCnt. SaveGeomList adds one per written piece to TOT_GraphelCnt and that piece's
    ''' point count to TOT_PntCnt.
    ''' </summary>
    Private Shared TOT_PntCnt As Integer = 0
    Private Shared TOT_GraphelCnt As Integer = 0
    Private Shared TOT_ElementCnt As Integer = 0

    ''' <summary>
    ''' Decimal separator that dbl2StrOr puts in place of "." in formatted numbers.
    ''' CheckFordecimalSign only sets it back to ".".
    ''' </summary>
    Private Shared decimalSign As String = "."

    ''' <summary>
    ''' End-date stamp in the yyyyMMddHHmmss layout, written to DATEEND for rows that are current.
    ''' saveDWG2SQL deletes this drawing's rows carrying this stamp before it exports again.
    ''' </summary>
    Public Shared DateValid As String = "99991231235959"
    Public Shared DateTemp As String = "88881231235959"

#Region "saveall"

    ''' <summary>
    ''' Command that exports the selected entities of the current drawing through saveDWG2SQL. It
    ''' uses the connection string from the settings, a fixed login, the positive layer filter *
    ''' (matches every layer) and an empty negative filter.
    ''' </summary>
    <CommandMethod("TORTERIO_DWG2SQLTest")>
    Public Shared Sub TORTERIOSaveDB()
        saveDWG2SQL(My.Settings.as_SQLConnstr, "sa", "<password>", "*", "")
    End Sub

    ''' <summary>
    ''' Replaces this drawing's current rows in a SQL Server DARSTELLUNG table. The old rows are
    ''' deleted first, then entities that pass the layer filters are queued and written in batches
    ''' through SaveElements2DB. Both filters are ;-separated VB Like patterns, for example
    ''' "road*;rail*" for the positive filter and "*_old" for the negative one.
    ''' </summary>
    Public Shared Sub saveDWG2SQL(connstr As String, DB_User As String, DB_Pwd As String, LayerfilterPos As String, Layerfilterneg As String)
        'Beim exportieten von Daten nach Oracle immer die elemente speichern, ansonsten Fehler!
        TOT_GraphelCnt = 0
        TOT_ElementCnt = 0
        TOT_PntCnt = 0

        ' The transaction and the document lock are both disposed in Finally, whether the export
        ' succeeds or fails. The lock is held for the whole run while batches open and change
        ' entities.
        Dim tr As Transaction = Nothing
        Dim adlock As DocumentLock = Nothing
        Dim acaddoc As Document = Nothing

        Dim selSet As SelectionSet
        Dim ents As DBObjectCollection
        Dim entlist As List(Of TORTERIODarstElement)
        ' Counts every entity seen since the last batch, including those the layer filter drops. A
        ' batch is therefore written after each 10000 entities and can hold fewer than 10000
        ' elements.
        Dim collcnt As Integer = 0

        Try

            acaddoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            adlock = acaddoc.LockDocument

            tr = acaddoc.Database.TransactionManager.StartTransaction
            selSet = getSelectionSet(acaddoc.Editor, "*", True, False, "")
            ents = SelectionSet_to_DBObjectCollection(selSet, tr, OpenMode.ForWrite)
            entlist = New List(Of TORTERIODarstElement)
            collcnt = 0
            ' This transaction keeps the selected entities open while the loop below reads them and
            ' is ended in Finally. Each batch opens its own transaction and looks the entities up
            ' again by ObjectId.

            Dim fname As String = System.IO.Path.GetFileNameWithoutExtension(acaddoc.Name)

            Dim SpatialDB As New TORTERIO_SpatialClasses.ISHSQLDB(connstr, DB_User, DB_Pwd)
            ' Removes the still-current rows this drawing wrote on an earlier run, so an export
            ' does not add duplicates. Single quotes in the file name are doubled, e.g. a'b
            ' becomes a''b. A separate local ISHSQLDB connection is opened and closed just for
            ' this delete.
            SpatialDB.RunNonQuery("delete from darstellung where dwgname='" & Replace(fname, "'", "''") & "' and dateend='" & DateValid & "'")
            SpatialDB.close()

            ' Split always returns at least one item. An empty negative filter therefore becomes
            ' one empty pattern, which only matches an empty layer name.
            Dim LayerfilterPos_arr As String() = LayerfilterPos.Split(";")
            Dim LayerfilterNeg_arr As String() = Layerfilterneg.Split(";")

            ' One timestamp is taken for the whole run and passed to every batch. All rows of this
            ' export share one DATEFROM, so the count query in SaveElements2DB covers the earlier
            ' batches too.
            Dim Strnow As String = Now.ToString("yyyyMMddHHmmss")
            Dim prgFrm As New F_Progress
            prgFrm.Show()
            Dim ProgCntEnts As Integer = 0

            If ents IsNot Nothing Then
                ' The loop sets the progress value before incrementing, so the bar shows how many
                ' entities are already handled. DoEvents lets the form repaint during the long
                ' loop.
                prgFrm.prg_Prog.Maximum = ents.Count
                For Each ent As Entity In ents
                    prgFrm.prg_Prog.Value = ProgCntEnts
                    prgFrm.lbl_Cnt.Text = ProgCntEnts & " / " & ents.Count
                    System.Windows.Forms.Application.DoEvents()

                    ProgCntEnts += 1
                    collcnt += 1

                    ' Only the ObjectId is kept; each chunk opens the entity again in its own
                    ' transaction. The "XX" argument is passed as it stands.
                    Dim ishent As New TORTERIODarstElement("XX", ent.ObjectId, False, Nothing)

                    '2020-05-19 In Database filtrieren
                    If CheckLayer(ent.Layer, LayerfilterPos_arr, LayerfilterNeg_arr) Then
                        entlist.Add(ishent)
                    End If

                    ' Every 10000 entities, the queue is saved silently and restarted.
                    ' DoSetEndDate is False because this drawing's current rows were already
                    ' deleted above.
                    If collcnt >= 10000 Then
                        SaveElements2DB(entlist, connstr, DB_User, DB_Pwd, False, String.Empty, fname, True, Strnow)
                        collcnt = 0
                        entlist = New List(Of TORTERIODarstElement)
                    End If

                Next

                ' The last batch is saved with Silent False, so only this call can show the
                ' message box with the number of rows stamped with Strnow.
                If entlist.Count > 0 Then SaveElements2DB(entlist, connstr, DB_User, DB_Pwd, False, String.Empty, fname, False, Strnow)
            End If

            prgFrm.Close()

        Catch ex As Exception
            ' The exception text is shown to the user. Both objects are disposed again in Finally.
            MsgBox(ex.ToString)
            If tr IsNot Nothing Then tr.Dispose()
            If adlock IsNot Nothing Then adlock.Dispose()
        Finally
            If tr IsNot Nothing Then tr.Dispose()
            If adlock IsNot Nothing Then adlock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Decides with VB Like patterns whether a layer is exported. Any positive match sets the
    ''' result to True, then any negative match sets it back to False, so negative patterns win.
    ''' Both sides are lower-cased, so case is ignored. Example: layer "Road_Old" with positives
    ''' {"road*"} and negatives {"*_old"} becomes True, then False.
    ''' </summary>
    Private Shared Function CheckLayer(Layername As String, LayerfilterPos() As String, LayerfilterNeg() As String) As Boolean
        CheckLayer = False
        If LayerfilterPos IsNot Nothing AndAlso LayerfilterPos.Length > 0 Then
            For Each filterpos As String In LayerfilterPos
                If Layername.ToLower Like filterpos.ToLower() Then
                    CheckLayer = True
                End If
            Next
        End If

        If LayerfilterNeg IsNot Nothing AndAlso LayerfilterNeg.Length > 0 Then
            For Each filterNeg As String In LayerfilterNeg
                If Layername.ToLower Like filterNeg.ToLower() Then
                    CheckLayer = False
                End If
            Next
        End If

    End Function

#End Region

    ''' <summary>
    ''' Command that replaces the whole DARSTELLUNG table of a fixed Oracle data source with the
    ''' selected entities of the current drawing. When saving is done it shows the totals collected
    ''' during the save.
    ''' </summary>
    <CommandMethod("do")>
    Public Shared Sub dwg2Oraclefast()
        Dim DBType As String = "ORAC"
        Dim DB_Name As String = "FLTEST"
        Dim DB_Pwd As String = "<password>"

        TOT_GraphelCnt = 0
        TOT_ElementCnt = 0
        TOT_PntCnt = 0

        Dim tr As Transaction = Nothing

        Dim adlock As DocumentLock = Nothing
        Dim acaddoc As Document = Nothing

        Dim selSet As SelectionSet
        Dim ents As DBObjectCollection
        Dim entlist As List(Of TORTERIODarstElement)
        ' True only for the first SaveElements2DB call, so SetEndDate runs once and removes
        ' existing rows with the same INTIDs. It is set to False after the first batch is written.
        Dim Del As Boolean
        Dim CollCnt As Integer
        Dim prgFrm As F_Progress = Nothing

        Try

            acaddoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            'Entsperren geht immer solang kein neuer Transaction aufgemacht wurde.

            tr = acaddoc.Database.TransactionManager.StartTransaction

            selSet = getSelectionSet(acaddoc.Editor, "*", True, False, "")
            ents = SelectionSet_to_DBObjectCollection(selSet, tr, OpenMode.ForWrite)
            entlist = New List(Of TORTERIODarstElement)
            CollCnt = 0

            Del = True
            Dim fname As String = System.IO.Path.GetFileNameWithoutExtension(acaddoc.Name)

            Dim SpatialDB As New TORTERIO_SpatialClasses.TORTERIOOraDB("Data Source=" & DBType & ";User Id=%USER%;Password=%PWD%", DB_Name, DB_Pwd)
            ' Truncate empties the entire table, not just this drawing's rows, before anything is
            ' written.
            SpatialDB.RunNonQuery("Truncate Table darstellung")
            SpatialDB.close()

            prgFrm = New F_Progress
            prgFrm.Show()
            Dim ProgCntEnts As Integer = 0

            prgFrm.prg_Prog.Maximum = ents.Count
            For Each ent As Entity In ents
                prgFrm.prg_Prog.Value = ProgCntEnts
                prgFrm.lbl_Cnt.Text = ProgCntEnts & " / " & ents.Count
                System.Windows.Forms.Application.DoEvents()

                ProgCntEnts += 1
                CollCnt += 1

                Dim ishent As New TORTERIODarstElement("XX", ent.ObjectId, False, Nothing)
                entlist.Add(ishent)

                ' With this threshold, a drawing with fewer entities than that is never written
                ' inside the loop. The call after the loop hands over the whole list at once, and
                ' SaveElements2DB still splits it into chunks.
                If CollCnt >= 1000000000 Then
                    ' The connection string carries %USER% and %PWD% markers, while the user name
                    ' and password are passed as separate arguments.
                    SaveElements2DB(entlist, "Data Source=" & DBType & ";User Id=%USER%;Password=%PWD%", DB_Name, DB_Pwd, Del, String.Empty, fname, False, "")
                    CollCnt = 0
                    entlist = New List(Of TORTERIODarstElement)
                    Del = False
                End If
            Next

            If entlist.Count > 0 Then SaveElements2DB(entlist, "Data Source=" & DBType & ";User Id=%USER%;Password=%PWD%", DB_Name, DB_Pwd, Del, String.Empty, fname, False, "")
            prgFrm.Close()
            tr.Dispose()
            ' The totals are accumulated by SaveChunk2DB and SaveGeomList.
            MsgBox("Elemente: " & TOT_ElementCnt & vbCrLf & "Darstellungselemente: " & TOT_GraphelCnt & "Punkte: " & TOT_PntCnt)

        Catch ex As Exception
            MsgBox(ex.ToString)
            If prgFrm IsNot Nothing Then prgFrm.Close()
            If tr IsNot Nothing Then tr.Dispose()
            If adlock IsNot Nothing Then adlock.Dispose()
        End Try
    End Sub

    'Gibt die Darstellungsobjekte als lsite von Objekten zuruck die je Grafischesprimtiv ein einziges DB Objekt sind
    '  Polylines als solche
    '  Kreise als ander Primitive
    'Elemente die nicht unterstuetzt werden werden verworfen
    Private Function getSimpleEnts(ta As Transaction, doc As Document, Hatches2Explode As String) As DBObjectCollection
        ' Collects the entities the selection returns and skips any on frozen layers. Each block
        ' reference is replaced by its exploded pieces from GetSimpleEntsFromBlk. Any exception
        ' makes the result Nothing instead of a partial collection.
        Try
            'Get All entitys in Modelspace
            Dim selSet As SelectionSet = getSelectionSet(doc.Editor, "*", True, False, "")
            Dim Models As DBObjectCollection = SelectionSet_to_DBObjectCollection(selSet, ta, OpenMode.ForRead)

            Dim ret As New DBObjectCollection

            For Each model As Entity In Models

                ' Only frozen layers are left out here; unlike getDarstEntsFromList, layers that
                ' are off or not plottable are kept.
                Dim lyr As LayerTableRecord = ta.GetObject(model.LayerId, OpenMode.ForRead)
                If lyr.IsFrozen = False Then
                    If TypeOf (model) Is BlockReference Then
                        Dim ments As DBObjectCollection = GetSimpleEntsFromBlk(ta, doc, CType(model, BlockReference))
                        For Each ment As Entity In ments
                            ret.Add(ment)
                        Next
                    Else
                        ret.Add(model)
                    End If
                End If

            Next

            Return ret

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Liefert die Darstellungselemente von Blöcken als einzelelemente
    'Elemente die nicht unterstützt werden werden nicht übernommen!
    Private Function GetSimpleEntsFromBlk(ta As Transaction, doc As Document, blk As BlockReference) As DBObjectCollection
        ' The pieces come from BlockRefExplode2 and each is upgraded to write mode. Nested block
        ' references are flattened by recursion, so the returned collection contains no block
        ' references.
        Dim ret As New DBObjectCollection
        Dim blkelems As DBObjectCollection
        blkelems = BlockRefExplode2(ta, doc.Database, blk)
        For Each blkent As Entity In blkelems
            blkent.UpgradeOpen()

            Dim layer As LayerTableRecord = ta.GetObject(blkent.LayerId, OpenMode.ForRead)
            If layer.IsFrozen = False Then
                If TypeOf (blkent) Is BlockReference Then
                    Dim subelems As DBObjectCollection = GetSimpleEntsFromBlk(ta, doc, CType(blkent, BlockReference))
                    For Each subent As Entity In subelems
                        ret.Add(subent)
                    Next
                Else
                    ret.Add(blkent)
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Rebuilds a Polyline2d as a lightweight Polyline from its stretch points, then hands it to
    ''' the Polyline overload. Every vertex gets bulge 0 and the constant width at both ends, and
    ''' the layer and closed flag are copied.
    ''' </summary>
    Private Shared Function Poly2Hatch(acaddoc As Document, ta As Transaction, poly As Polyline2d) As Hatch
        Dim pset As New Point3dCollection
        poly.GetStretchPoints(pset)

        Dim NewPoly As New Polyline

        For vert As Integer = 0 To pset.Count - 1
            NewPoly.AddVertexAt(vert, New Point2d(pset(vert).X, pset(vert).Y), 0, poly.ConstantWidth, poly.ConstantWidth)
        Next

        NewPoly.Layer = poly.Layer
        NewPoly.Closed = poly.Closed

        Return Poly2Hatch(acaddoc, ta, NewPoly)
    End Function

    ''' <summary>
    ''' Turns a wide polyline into a SOLID hatch covering its band. The centre line is offset by
    ''' half the width to each side, and the offset curves become the hatch loops; for width 2 the
    ''' offset is 1 each way. The hatch itself is not added to the database here; callers append it.
    ''' </summary>
    Private Shared Function Poly2Hatch(acaddoc As Document, ta As Transaction, poly As Polyline) As Hatch
        Try

            ' Half of the start width at the first vertex is used for the whole length. Width
            ' changes along the polyline are not followed, so the band has one width throughout.
            Dim polyoffset As Double = poly.GetStartWidthAt(0) / 2
            Dim isClosed As Boolean = poly.Closed

            ' An open polyline whose end points lie within Tolerance counts as closed, e.g. a
            ' first vertex at (0,0) and a last vertex at (0,0.0005).
            If Not isClosed Then
                If mmath.GetDist2d(poly.GetPoint2dAt(0), poly.GetPoint2dAt(poly.NumberOfVertices - 1)) < Tolerance Then isClosed = True
            End If

            Dim Offset1PL As DBObjectCollection
            Dim Offset2PL As DBObjectCollection

            ' For a closed outline, each offset gives a separate curve collection, and both become
            ' loops of the same hatch.
            If isClosed Then
                Offset1PL = TORTERIOAcPLine.PolyOffset(acaddoc, poly, polyoffset, isClosed)
                Offset2PL = TORTERIOAcPLine.PolyOffset(acaddoc, poly, -polyoffset, isClosed)
            Else
                ' For an open polyline, the first curve of each offset is joined into one closed
                ' polygon. It takes the first offset's vertices in order, then the second offset's
                ' in reverse, e.g. A1,A2,A3 then B3,B2,B1, so the band outline is traced once.
                ' Bulges are set to 0, so any arcs in the offsets become straight segments.
                Dim Offset1CrvCol As DBObjectCollection
                Dim Offset2CrvCol As DBObjectCollection
                Offset1CrvCol = TORTERIOAcPLine.PolyOffset(acaddoc, poly, polyoffset, isClosed)
                Offset2CrvCol = TORTERIOAcPLine.PolyOffset(acaddoc, poly, -polyoffset, isClosed)
                Dim nPoly As New Polyline
                Dim Npl As Polyline = CType(Offset1CrvCol(0), Polyline)
                Dim Npl2 As Polyline = CType(Offset2CrvCol(0), Polyline)
                For i As Integer = 0 To Npl.NumberOfVertices - 1
                    nPoly.AddVertexAt(i, Npl.GetPoint2dAt(i), 0, 0, 0)
                Next
                For i As Integer = Npl2.NumberOfVertices - 1 To 0 Step -1
                    nPoly.AddVertexAt(nPoly.NumberOfVertices, Npl2.GetPoint2dAt(i), 0, 0, 0)
                Next
                nPoly.Closed = True
                Offset1PL = New DBObjectCollection
                Offset1PL.Add(nPoly)
                Offset2PL = Nothing
            End If
            Dim hat As New Hatch
            hat.Associative = False
            hat.HatchStyle = HatchStyle.Normal
            hat.HatchObjectType = HatchObjectType.HatchObject
            hat.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
            Dim colbounds As New ObjectIdCollection
            Dim colbounds2 As New ObjectIdCollection
            ' The boundary curves are appended to model space so they get ObjectIds, which is the
            ' form AppendLoop takes here.
            Dim bt As BlockTableRecord = getModelSpace(ta, acaddoc.Database, OpenMode.ForWrite)

            If Offset1PL IsNot Nothing Then
                Try
                    ' This loop runs exactly once: the first curve of Offset1PL becomes the
                    ' outermost loop. Any further curves of Offset1PL become one default loop
                    ' below.
                    For cb As Integer = 0 To 0
                        bt.AppendEntity(Offset1PL(cb))
                        ta.AddNewlyCreatedDBObject(Offset1PL(cb), True)
                        colbounds.Add(Offset1PL(cb).ObjectId)
                    Next
                    hat.AppendLoop(HatchLoopTypes.Outermost, colbounds)
                    For cb As Integer = 1 To Offset1PL.Count - 1
                        bt.AppendEntity(Offset1PL(cb))
                        ta.AddNewlyCreatedDBObject(Offset1PL(cb), True)
                        colbounds2.Add(Offset1PL(cb).ObjectId)
                    Next
                    If colbounds2 IsNot Nothing AndAlso colbounds2.Count > 0 Then
                        hat.AppendLoop(HatchLoopTypes.Default, colbounds2)
                    End If
                    colbounds2 = New ObjectIdCollection
                    If Offset2PL IsNot Nothing AndAlso Offset2PL.Count > 0 Then
                        ' A failure while adding the second offset as a loop is ignored. The hatch
                        ' is still returned with the loops added so far.
                        Try
                            For Each doff As DBObject In Offset2PL
                                bt.AppendEntity(DirectCast(doff, Entity))
                                ta.AddNewlyCreatedDBObject(doff, True)
                                colbounds2.Add(doff.ObjectId)
                            Next
                            hat.AppendLoop(HatchLoopTypes.Default, colbounds2)
                        Catch ex As Exception
                        End Try
                    End If
                    hat.Layer = poly.Layer
                    Return hat

                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            ' Reached when Offset1PL is Nothing. The failure paths also return Nothing, and
            ' callers check for Nothing before using the hatch.
            Return Nothing
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim umwandeln von Polybreite in Schraffur", "Poly2Hatch", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            Return Nothing
        End Try

    End Function

    'Wandelt eine Circle in ein oracle spatial Objekt um
    Private Shared Function circletoOraObj(ta As Transaction, tcircle As Circle) As TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        ' Builds an Oracle Spatial polygon (SDO_GTYPE 2003) with one element of interpretation 4,
        ' a circle given by three points on its circumference: the leftmost, bottom and top
        ' points. Example: centre (10,10) and radius 2 give (8,10), (10,8) and (10,12).
        Dim thisGeom As New TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        thisGeom.SDO_gtype = 2003
        thisGeom.ElemArray = {1, 1003, 4}
        Dim pLeft As New Point2d(tcircle.Center.X - tcircle.Radius, tcircle.Center.Y)
        Dim pBottom As New Point2d(tcircle.Center.X, tcircle.Center.Y - tcircle.Radius)
        Dim pTop As New Point2d(tcircle.Center.X, tcircle.Center.Y + tcircle.Radius)
        Dim ordlist As New List(Of Decimal)
        ordlist.Add(pLeft.X)
        ordlist.Add(pLeft.Y)
        ordlist.Add(pBottom.X)
        ordlist.Add(pBottom.Y)
        ordlist.Add(pTop.X)
        ordlist.Add(pTop.Y)
        thisGeom.OrdinatesArray = ordlist.ToArray
        Return thisGeom
    End Function

    'Wandelt einen Poly in ein oracle Polygon
    Private Shared Function PolytoOraObj(ta As Transaction, tPoly As Polyline, Type As String) As TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        ' Writes the polyline's vertices as one element of straight segments, repeating the first
        ' vertex when the polyline is Closed. Only the type text "BODEMARK" produces a polygon
        ' (2003); any other value gives a line string (2002). Coordinates pass through dbl2StrOr,
        ' so they are rounded to four decimals, e.g. 1.234567 becomes 1.2346.
        Dim thisGeom As New TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        Dim GeoType As Integer = 2002 'Poly
        If Type = "BODEMARK" Then GeoType = 2003 'Polygon
        thisGeom.SDO_gtype = GeoType
        thisGeom.ElemArray = {1, 2, 1}
        Dim ord As New List(Of Decimal)


        Dim extB As Autodesk.AutoCAD.DatabaseServices.Extents3d = tPoly.GeometricExtents
        Dim len As Double = mmath.GetDist2d(extB.MinPoint, extB.MaxPoint)

        For i As Integer = 0 To tPoly.NumberOfVertices - 1

            ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).X))
            ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).Y))
        Next
        If tPoly.Closed Then
            ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).X))
            ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).Y))
        End If

        thisGeom.OrdinatesArray = ord.ToArray
        Return thisGeom
    End Function

    'Wandelt einen Poly in ein oracle Polygon
    Private Shared Function HatchtoOraObj(ta As Transaction, tHatch As Hatch) As TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        'Jeden Kreis aus dem Hatch in eigenes Polygon umwandeln
        Dim outlins As DBObjectCollection = cHatchOutline.getHatchOutlines(ta, tHatch)

        ' Builds one polygon from the outlines returned by cHatchOutline.getHatchOutlines. Only
        ' Polyline outlines contribute; other outline types are skipped. The first outline gets
        ' the exterior-ring code 1003, later ones the interior-ring code 2003, and each is closed
        ' by repeating its first vertex.
        Dim thisGeom As New TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom

        ' Counts the ordinates written so far. An element's offset is this count plus one, because
        ' SDO offsets start at 1. A first outline of 4 vertices writes 10 ordinates (8 plus the
        ' repeated first point), so the next ring starts at 11.
        Dim sdo_e_info_pos As Integer = 0
        Dim ord As New List(Of Decimal)
        For i As Integer = 0 To outlins.Count - 1

            Dim curoutline As Entity = outlins(i)


            If TypeOf (curoutline) Is Polyline Then

                Dim tPoly As Polyline = CType(curoutline, Polyline)

                thisGeom.SDO_gtype = 2003

                If i = 0 Then
                    thisGeom.ElemArray = {sdo_e_info_pos + 1, 1003, 1}
                Else
                    thisGeom.ElemArray = {sdo_e_info_pos + 1, 2003, 1}
                End If


                Dim extB As Autodesk.AutoCAD.DatabaseServices.Extents3d = tPoly.GeometricExtents
                Dim len As Double = mmath.GetDist2d(extB.MinPoint, extB.MaxPoint)


                For v2 As Integer = 0 To tPoly.NumberOfVertices - 1

                    ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(v2).X))

                    ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(v2).Y))
                    sdo_e_info_pos += 2
                Next

                'Schließen
                ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).X))

                ord.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).Y))
                sdo_e_info_pos += 2

            End If

        Next

        thisGeom.OrdinatesArray = ord.ToArray
        Return thisGeom
    End Function

    ''' <summary>
    ''' Returns False as soon as an X,Y pair lies within 0.1 of the previous pair on both axes;
    ''' otherwise it returns True. The list alternates X and Y. Example: (0,0) then (0.05,0.08)
    ''' gives False, while (0,0) then (0.2,0) gives True. The first pair is compared with
    ''' Double.MinValue, so it never fails the test.
    ''' </summary>
    Private Shared Function checkords(ords As List(Of Decimal)) As Boolean
        Dim xp As Double = Double.MinValue
        Dim yp As Double = Double.MinValue
        For i As Integer = 0 To ords.Count - 2 Step 2
            Dim xc As Double = CDbl(ords(i).ToString().Replace(",", "."))
            Dim yc As Double = CDbl(ords(i + 1).ToString().Replace(",", "."))

            If Math.Abs(xp - xc) < 0.1 AndAlso Math.Abs(yp - yc) < 0.1 Then Return False

            xp = xc
            yp = yc
        Next
        Return True
    End Function


    ''' <summary>
    ''' Joins the items of a late-bound collection object from index 1 up to its size property, each
    ''' followed by a semicolon; items 3 and 5 give "3;5;". An object without size or default
    ''' indexing fails at run time.
    ''' </summary>
    Public Shared Function orAR2txt(ob As Object) As String
        Dim ret As String = ""
        For i As Integer = 1 To ob.size
            ret &= ob(i).ToString + ";"
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Works out the colour a piece is actually displayed with. A Color set on the piece itself is
    ''' checked first: ByLayer takes the layer colour, and ByBlock recurses into ParentBlock.
    ''' Otherwise the underlying entity's colour is resolved the same way, or used directly when it
    ''' is explicit. Any failure is logged and white is returned.
    ''' </summary>
    Public Shared Function GetDispColorFromEnt(ta As Transaction, ent As TORTERIOAcadElementExp) As Autodesk.AutoCAD.Colors.Color
        Try
            '1. SubEntities werden übernommen
            If ent.Color IsNot Nothing AndAlso ent.Color.ColorMethod = ColorMethod.ByLayer Then
                Dim tLyr As LayerTableRecord = ta.GetObject(ent.AcadObject.LayerId, OpenMode.ForRead)
                Return tLyr.Color
            End If

            '2. Der Color eines TORTERIOAcadElementExp enthaelt zu Element gesetzte Anzeigefarbe
            If ent.Color IsNot Nothing AndAlso ent.Color.ColorMethod = ColorMethod.ByBlock AndAlso ent.ParentBlock IsNot Nothing Then
                Return GetDispColorFromEnt(ta, ent.ParentBlock)
            End If

            '3. Das Element hat eine vom Layer oder Block geerbte Anzeigefarbe
            If ent.AcadObject.Color.ColorMethod = ColorMethod.ByLayer Then
                Dim tLyr As LayerTableRecord = ta.GetObject(ent.AcadObject.LayerId, OpenMode.ForRead)
                Return tLyr.Color
            ElseIf ent.AcadObject.Color.ColorMethod = ColorMethod.ByBlock Then
                Return GetDispColorFromEnt(ta, ent.ParentBlock)
            Else
                Return ent.AcadObject.Color
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Anzeigefarbe des Elements: " & ent.AcadObject.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispColorFromEnt", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            Return Autodesk.AutoCAD.Colors.Color.FromRgb(255, 255, 255)
        End Try

    End Function

    ''' <summary>
    ''' Only ByLayer is resolved through the layer. ByBlock, ByLineWeightDefault and explicit
    ''' weights are returned exactly as the entity stores them, and a failure returns
    ''' ByLineWeightDefault.
    ''' </summary>
    Public Shared Function GetDispLinewidthFromEnt(ta As Transaction, ent As Entity) As LineWeight
        Try
            If ent.LineWeight = LineWeight.ByLayer Then
                Dim tLyr As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                Return tLyr.LineWeight
            Else
                Return ent.LineWeight
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Liniestäre des Elements: " & ent.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispLineWidthFromEnt", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            Return LineWeight.ByLineWeightDefault
        End Try
    End Function

    ''' <summary>
    ''' Returns the linetype name to store. BYLAYER, in any letter case, is replaced by the name of
    ''' the layer's linetype, found through its LinetypeObjectId. Any other name, BYBLOCK included,
    ''' is returned unchanged. On failure the error is logged and the text -3 is returned through
    ''' implicit conversion.
    ''' </summary>
    Public Shared Function GetDispLinetypeFromEnt(ta As Transaction, ent As Entity) As String
        Try
            If ent.Linetype.ToUpper = "BYLAYER" Then 'Vom Layer erben
                Dim tLyr As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                Dim tLT As LinetypeTableRecord = ta.GetObject(tLyr.LinetypeObjectId, OpenMode.ForRead)
                Return tLT.Name
            Else
                Return ent.Linetype
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Liniestäre des Elements: " & ent.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispLinetypeFromEnt", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            Return -3
        End Try
    End Function

    'Gibt ein liste von TORTERIOAcadELementExpos aus der Liste von TORTERIODarstellungEnts aus
    Private Shared Function getDarstEntsFromList(ta As Transaction, doc As Document, entList As List(Of TORTERIODarstElement), Atts2Save() As String, PolyWidth2Hatch As Boolean, Hatches2Explode As String) As List(Of TORTERIOAcadElementExp)
        ' Turns the queued elements into exportable pieces. Only visible entities on thawed,
        ' switched-on, plottable layers are used, blocks and wide polylines are broken into parts,
        ' and any exception is reported on the command line and makes the whole chunk return
        ' Nothing.
        Dim ret As List(Of TORTERIOAcadElementExp)
        Try

            ret = New List(Of TORTERIOAcadElementExp)
            Dim tEntCnt As Integer = 0
            Dim tLayer As LayerTableRecord
            For Each ishe As TORTERIODarstElement In entList
                tEntCnt += 1
                Debug.Print("Darst: " & tEntCnt)
                'Ermitteln welche Attribute gespeichert werden sollen
                Dim tAtts As New Specialized.NameValueCollection
                ' Only the names listed in Atts2Save are copied, each with this element's value.
                ' SaveGeomList uses the same names as columns, so every piece of a chunk carries
                ' the same keys.
                If Atts2Save IsNot Nothing AndAlso Atts2Save.Length > 0 AndAlso ishe.Atts IsNot Nothing Then
                    For Each att As String In Atts2Save
                        tAtts.Add(att, ishe.Atts(att))
                    Next
                End If


                Dim tAcadEnt As Entity

                ' Elements flagged toDelete produce no pieces at all.
                If Not ishe.toDelete Then

                    ' Opened ForWrite because later steps can change the entity, such as a block's
                    ' scale or a text's alignment. SaveChunk2DB unlocked every layer beforehand,
                    ' so this open is not refused on a locked layer.
                    tAcadEnt = ta.GetObject(ishe.AcadObjID, OpenMode.ForWrite, False)
                    If doDEBUG Then
                        If TypeOf (tAcadEnt) Is Polyline Then MsgBox(CType(tAcadEnt, Polyline).HasWidth & vbCrLf & CType(tAcadEnt, Polyline).GetStartWidthAt(0))
                    End If
                    tLayer = ta.GetObject(tAcadEnt.LayerId, OpenMode.ForRead, False)
                    ' Entities on frozen, switched-off or non-plotting layers, and invisible
                    ' entities, produce no pieces.
                    If tLayer.IsFrozen = False AndAlso tLayer.IsPlottable AndAlso tLayer.IsOff = False AndAlso tAcadEnt.Visible = True Then
                        If TypeOf (tAcadEnt) Is BlockReference Then
                            'Daten aus einem Block auslesen
                            If Not tAcadEnt.ExtensionDictionary.IsNull AndAlso tAcadEnt.ExtensionDictionary.IsValid AndAlso CType(ta.GetObject(tAcadEnt.ExtensionDictionary, OpenMode.ForRead), DBDictionary).Contains("ACAD_FILTER") Then
                                Dim spfilterDict As DBDictionary = ta.GetObject(tAcadEnt.ExtensionDictionary, OpenMode.ForRead)
                                If spfilterDict.Contains("ACAD_FILTER") Then
                                    'Spatial Filter gefunden, soll auch so gespeichert werden
                                    Dim spfilterEED As TypedValue() = tAcadEnt.XData.AsArray
                                    Dim trSelSet As SelectionSet = getSelectionSet_ByEEDAppName(doc.Editor, spfilterEED(0).Value, False, "", False)
                                    If trSelSet IsNot Nothing Then
                                        If trSelSet.GetObjectIds.Length > 0 Then
                                            Dim bfeds As DBObjectCollection = SelectionSet_to_DBObjectCollection(trSelSet, ta, OpenMode.ForRead)
                                            Dim bcrvex As TORTERIOAcadElementExp = Nothing
                                            Dim brotation As Double
                                            ' A related block reference whose name contains
                                            ' "direction" supplies the rotation stored with the
                                            ' outline. If several match, the last one read wins.
                                            For Each bfed As Entity In bfeds
                                                If TypeOf (bfed) Is Polyline2d AndAlso CDbl((bfed.XData.AsArray()(2).Value).ToString()) = 2 AndAlso bfed.Visible = False Then
                                                    bcrvex = New TORTERIOAcadElementExp(tAcadEnt, TORTERIOAcadElementExp.GetPntsFromEnt(ta, bfed, True, True), Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing)
                                                    bcrvex.TYPE = "BODENMARK"
                                                ElseIf TypeOf (bfed) Is BlockReference Then
                                                    If CType(bfed, BlockReference).Name.ToLower.Contains("direction") Then
                                                        brotation = CType(bfed, BlockReference).Rotation
                                                    End If
                                                End If

                                            Next
                                            If bcrvex IsNot Nothing Then
                                                bcrvex.rotation = brotation
                                                ret.Add(bcrvex)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                'NEW: Everything Blockbased is done here, Spatialfilters -> Polyline from blk

                                Dim isProc As Boolean = False
                                ' Blocks named B0 followed by anything are exploded through the
                                ' COM interface, and each piece is found again by handle so its
                                ' extension dictionary can be read. A piece with a spatial filter
                                ' becomes a BODENMARK outline and sets isProc, which skips the
                                ' general explode below.
                                If CType(tAcadEnt, BlockReference).Name.ToUpper Like "B0*" Then
                                    Dim acblkref As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = tAcadEnt.AcadObject
                                    Dim collents As Object() = acblkref.Explode

                                    Dim Bex As TORTERIOAcadElementExp = Nothing
                                    Dim Brotation As Double

                                    For Each blkex As Autodesk.AutoCAD.Interop.Common.AcadEntity In collents
                                        Dim blkent As Autodesk.AutoCAD.DatabaseServices.Entity = getObjectByHandle(ta, doc.Database, blkex.Handle, OpenMode.ForRead)


                                        'Filter & Polylines copieren !!!!!

                                        If Not blkent.ExtensionDictionary.IsNull AndAlso blkent.ExtensionDictionary.IsValid Then
                                            Dim spfilterDict As DBDictionary = ta.GetObject(blkent.ExtensionDictionary, OpenMode.ForRead)
                                            If spfilterDict.Contains("ACAD_FILTER") Then
                                                isProc = True
                                                'SpatialFilter ->BodenbedeckungsFlächen
                                                Dim spblkRef As BlockReference = blkent

                                                Dim spfilterDictSp As DBDictionary = ta.GetObject(spfilterDict.GetAt("ACAD_FILTER"), OpenMode.ForRead)
                                                Dim spfilter As Filters.SpatialFilter = ta.GetObject(spfilterDictSp.GetAt("SPATIAL"), OpenMode.ForRead)

                                                Dim trnewPnts As New Point3dCollection
                                                ' The clip boundary points are offsets from the
                                                ' insertion point and are rotated about it by the
                                                ' block's rotation. Example: position (100,50),
                                                ' rotation 90 degrees and boundary point (10,0) give
                                                ' (110,50), which rotates to (100,60).
                                                Dim tMat As Matrix3d = Matrix3d.Rotation(spblkRef.Rotation, Vector3d.ZAxis, spblkRef.Position)
                                                For Each pnt As Point2d In spfilter.Definition.GetPoints
                                                    Dim trpnt As Point3d = New Point3d(spblkRef.Position.X + pnt.X, spblkRef.Position.Y + pnt.Y, 0)
                                                    trnewPnts.Add(trpnt.TransformBy(tMat))
                                                Next
                                                'Wenn die Fläche noch nicht geschlossen ist
                                                If mmath.GetDist2d(trnewPnts(0), trnewPnts(trnewPnts.Count - 1)) > 0.01 Then
                                                    trnewPnts.Add(New Point3d(trnewPnts(0).X, trnewPnts(0).Y, 0))
                                                End If

                                                Bex = New TORTERIOAcadElementExp(tAcadEnt, trnewPnts, Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing)
                                                Bex.TYPE = "BODENMARK"

                                            End If
                                        Else
                                            If TypeOf (blkent) Is BlockReference Then
                                                If CType(blkent, BlockReference).Name.ToLower.Contains("direction") Then
                                                    Brotation = CType(blkent, BlockReference).Rotation
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' Only the last spatial-filter piece found is kept. It is
                                    ' stored with the direction rotation found among the same
                                    ' pieces.
                                    If Bex IsNot Nothing Then
                                        Bex.rotation = Brotation
                                        ret.Add(Bex)
                                    End If
                                End If

                                ' Blocks not handled above go through the recursive explode,
                                ' including B0 blocks without a spatial-filter piece. Blocks from
                                ' external references produce no pieces at all.
                                If Not isProc Then

                                    Dim tBlkRef As BlockTableRecord = CType(ta.GetObject(CType(tAcadEnt, BlockReference).BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                                    'ReferencedBlks will not be exploded
                                    If Not tBlkRef.IsFromExternalReference Then

                                        'Multiattributs
                                        Dim BlkEnts As List(Of TORTERIOAcadElementExp) = GetSimpleEntsFromBlk(ta, doc, New TORTERIOAcadElementExp(tAcadEnt), ishe.IntID, tAcadEnt.Layer, tAtts, PolyWidth2Hatch, Hatches2Explode)
                                        ' Attribute definitions and texts with an empty string are
                                        ' dropped from the block's pieces, just as for top-level
                                        ' entities below.
                                        For Each torterioExp As TORTERIOAcadElementExp In BlkEnts
                                            If TypeOf (torterioExp.AcadObject) Is AttributeDefinition Then
                                            ElseIf TypeOf (torterioExp.AcadObject) Is DBText AndAlso CType(torterioExp.AcadObject, DBText).TextString = String.Empty Then
                                            Else
                                                ret.Add(torterioExp)
                                            End If
                                        Next

                                    End If
                                End If

                            End If
                        ElseIf TypeOf (tAcadEnt) Is Hatch Then
                            ' Hatches2Explode is tested as a substring: "ANSI31;SOLID" matches the
                            ' pattern SOLID. SaveChunk2DB passes an empty string, so from
                            ' there hatches always take the boundary branch.
                            If Hatches2Explode <> String.Empty AndAlso Hatches2Explode.ToUpper.Contains(CType(tAcadEnt, Hatch).PatternName.ToUpper) Then
                                Dim ents As New DBObjectCollection
                                CType(tAcadEnt, Hatch).Explode(ents)
                                For Each ent As Entity In ents
                                    Dim newEnts As TORTERIOAcadElementExp
                                    Dim pnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, tAcadEnt, False, False)
                                    newEnts = New TORTERIOAcadElementExp(ent, pnts, Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing)
                                    newEnts.acadType = "HATCHEXP"
                                    ret.Add(newEnts)
                                Next
                            Else

                                ' Each hatch boundary becomes its own piece. Boundaries with three
                                ' points or fewer are dropped.
                                Dim bounds As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, tAcadEnt, ishe.IntID, tAcadEnt.Layer, tAtts)
                                For Each bound As TORTERIOAcadElementExp In bounds
                                    If bound.pnts.Count > 3 Then ret.Add(bound)
                                Next
                            End If
                        ElseIf TypeOf (tAcadEnt) Is Polyline AndAlso CType(tAcadEnt, Polyline).HasWidth AndAlso CType(tAcadEnt, Polyline).Length > 0 Then
                            ' A wide polyline is written twice. First, a SOLID hatch is built from
                            ' it, and its boundaries become POLYWIDTH_EXP pieces coloured like the
                            ' polyline. Second, the centre line is written as POLYWIDTH. The hatch
                            ' is added to model space inside this transaction, which SaveChunk2DB
                            ' disposes without committing.
                            Dim breadhat As Autodesk.AutoCAD.DatabaseServices.Hatch = Poly2Hatch(doc, ta, CType(tAcadEnt, Polyline))

                            If breadhat IsNot Nothing Then
                                Dim bt As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)

                                bt.AppendEntity(breadhat)
                                ta.AddNewlyCreatedDBObject(breadhat, True)
                                Dim bandBounds As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, breadhat, ishe.IntID, tAcadEnt.Layer, tAtts)
                                If doDEBUG Then MsgBox("POLYWIDTH :" & bandBounds.Count)
                                For Each bandBound As TORTERIOAcadElementExp In bandBounds
                                    If doDEBUG Then MsgBox("Punkte: " & bandBound.pnts.Count)
                                    bandBound.AcadObject.Color = tAcadEnt.Color
                                    ' A band outline needs more than two points in this branch,
                                    ' but more than three in the Polyline2d branch below.
                                    If bandBound.pnts.Count > 2 Then
                                        bandBound.acadType = "POLYWIDTH_EXP"
                                        ret.Add(bandBound)
                                    End If

                                Next

                            End If

                            Dim tpnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, tAcadEnt, False, False)
                            If tpnts IsNot Nothing AndAlso tpnts.Count > 0 Then
                                Dim ishex As New TORTERIOAcadElementExp(tAcadEnt, tpnts, Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing)
                                ishex.acadType = "POLYWIDTH"
                                ret.Add(ishex)
                            End If

                        ElseIf TypeOf (tAcadEnt) Is Polyline2d AndAlso CType(tAcadEnt, Polyline2d).ConstantWidth > 0 AndAlso CType(tAcadEnt, Polyline2d).Length > 0 Then

                            ' A closed Polyline2d with zero area gets no band, only the
                            ' centre-line piece below.
                            If Not (CType(tAcadEnt, Polyline2d).Closed = True AndAlso CType(tAcadEnt, Curve).Area = 0) Then


                                Dim breadhat As Autodesk.AutoCAD.DatabaseServices.Hatch = Poly2Hatch(doc, ta, CType(tAcadEnt, Polyline2d))

                                If breadhat IsNot Nothing Then
                                    Dim bt As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
                                    bt.AppendEntity(breadhat)
                                    ta.AddNewlyCreatedDBObject(breadhat, True)
                                    Dim bandBounds As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, breadhat, ishe.IntID, tAcadEnt.Layer, tAtts)
                                    If doDEBUG Then MsgBox("POLYWIDTH :" & bandBounds.Count)
                                    For Each bandBound As TORTERIOAcadElementExp In bandBounds
                                        If doDEBUG Then MsgBox("Punkte: " & bandBound.pnts.Count)
                                        bandBound.AcadObject.Color = tAcadEnt.Color
                                        If bandBound.pnts.Count > 3 Then
                                            bandBound.acadType = "POLYWIDTH_EXP"
                                            ret.Add(bandBound)
                                        End If

                                    Next

                                End If

                            End If

                            Dim tpnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, tAcadEnt, False, False)
                            If tpnts IsNot Nothing AndAlso tpnts.Count > 0 Then
                                Dim ishex As New TORTERIOAcadElementExp(tAcadEnt, tpnts, Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing)
                                ishex.acadType = "POLYWIDTH"
                                ret.Add(ishex)
                            End If
                        Else
                            ' Attribute definitions and empty texts have nothing to draw and are
                            ' skipped. Every other entity type is passed on with its points, and
                            ' an entity for which GetPntsFromEnt returns no points is dropped.
                            If TypeOf (tAcadEnt) Is AttributeDefinition Then
                                Continue For
                            ElseIf TypeOf (tAcadEnt) Is DBText AndAlso CType(tAcadEnt, DBText).TextString = String.Empty Then
                                Continue For
                            Else
                                Dim pnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, tAcadEnt, False, False)
                                If pnts IsNot Nothing AndAlso pnts.Count > 0 Then
                                    ret.Add(New TORTERIOAcadElementExp(tAcadEnt, pnts, Nothing, ishe.IntID, tAcadEnt.Layer, tAtts, Nothing))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Return ret

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Umwandeln der Elemente, diese Gruppe wird nicht gespeichert.", "cMain-->getDarstEntsFromList", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            ret = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Orders pieces so that hatches at the front appear in falling area. The first piece stays
    ''' first and is removed from the passed list. Each later hatch goes in front of the first entry
    ''' that is not a hatch with a larger area; all other pieces are appended. Trace: H100, then H50
    ''' gives [H100,H50]; a line L is appended; H200 goes to index 0; H75 stops at H50, giving
    ''' [H200,H100,H75,H50,L].
    ''' </summary>
    Private Shared Function SortDarstEnts(ents As List(Of TORTERIOAcadElementExp)) As List(Of TORTERIOAcadElementExp)
        Dim ret As New List(Of TORTERIOAcadElementExp)
        If ents IsNot Nothing AndAlso ents.Count > 0 Then
            ret.Add(ents(0))
            ents.RemoveAt(0)
            For Each dex As TORTERIOAcadElementExp In ents
                If TypeOf (dex.AcadObject) Is Hatch Then
                    Dim ind As Integer = 0
                    While ind <= ret.Count - 1 AndAlso TypeOf (ret(ind).AcadObject) Is Hatch AndAlso ret(ind).Area > dex.Area
                        ind += 1
                    End While
                    If ind > ret.Count - 1 Then
                        ret.Add(dex)
                    Else
                        ret.Insert(ind, dex)
                    End If
                Else
                    ret.Add(dex)
                End If
            Next
            Return ret
        Else
            Return New List(Of TORTERIOAcadElementExp)
        End If

    End Function

    'Holt alle Objekte eines Blockes und liefert diese als Liste von Einzelobjekten die keine Nested-Blocks enthaelt
    Private Shared Function GetSimpleEntsFromBlk(ta As Transaction, doc As Document, blk As TORTERIOAcadElementExp, IntID As String, layer As String, saveatts As Specialized.NameValueCollection, PolyWidth2Hatch As Boolean, Hatches2Explode As String) As List(Of TORTERIOAcadElementExp)
        ' Flattens one block reference into exportable pieces, recursing into nested blocks. Each
        ' piece is tagged with the outer element's IntID and attributes. Hatch boundaries and
        ' wide-polyline pieces also get blk as ParentBlock, so GetDispColorFromEnt can resolve
        ' ByBlock colours and SaveGeomList can store the block name.
        Dim ret As New List(Of TORTERIOAcadElementExp)

        Dim tblk As BlockReference = CType(blk.AcadObject, BlockReference)
        Dim biggestare As Double = 0
        Dim biggestcoll As TORTERIOAcadElementExp = Nothing

        ' When the X and Y scales agree within 0.01, a differing Z scale is set to X before
        ' exploding. Example: (2,2,1) becomes (2,2,2), while (2,3,1) stays as it is.
        If Math.Abs(tblk.ScaleFactors.X - tblk.ScaleFactors.Y) < 0.01 Then
            If Not tblk.ScaleFactors.X = tblk.ScaleFactors.Z Then tblk.ScaleFactors = New Scale3d(tblk.ScaleFactors.X, tblk.ScaleFactors.X, tblk.ScaleFactors.X)
        End If
        ' Each piece from BlockRefExplode2 is upgraded to write mode in the loop. New hatches are
        ' appended to model space through this transaction.
        Dim coll As DBObjectCollection = BlockRefExplode2(ta, doc.Database, tblk)
        Dim btrec As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
        For Each ent As Entity In coll
            ent.UpgradeOpen()
            If doDEBUG Then
                MsgBox(ent.ToString)
                If TypeOf (ent) Is Polyline Then MsgBox(CType(ent, Polyline).HasWidth & vbCrLf & CType(ent, Polyline).GetStartWidthAt(0))
            End If

            Dim tlyr As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)

            ' Uses the same layer test as the top level, but the pieces' own Visible flag is not
            ' checked.
            If tlyr.IsFrozen = False AndAlso Not tlyr.IsOff AndAlso tlyr.IsPlottable = True Then
                If TypeOf (ent) Is BlockReference Then

                    If Not ent.ExtensionDictionary.IsNull AndAlso ent.ExtensionDictionary.IsValid AndAlso CType(ta.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary).Contains("ACAD_FILTER") Then
                        Dim spfilterDict As DBDictionary = ta.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                        If spfilterDict.Contains("ACAD_FILTER") Then
                            'Spatial Filter gefunden, soll auch so gespeichert werden
                            Dim spfilterEED As TypedValue() = ent.XData.AsArray
                            Dim trSelSet As SelectionSet = getSelectionSet_ByEEDAppName(doc.Editor, spfilterEED(0).Value, False, "", False)
                            If trSelSet IsNot Nothing Then
                                If trSelSet.GetObjectIds.Length > 0 Then
                                    Dim bfeds As DBObjectCollection = SelectionSet_to_DBObjectCollection(trSelSet, ta, OpenMode.ForRead)
                                    Dim bcrvex As TORTERIOAcadElementExp = Nothing
                                    Dim brotation As Double
                                    For Each bfed As Entity In bfeds
                                        ' The same XData rule as at the top level: a hidden
                                        ' Polyline2d whose third XData value is 2 gives the
                                        ' outline. The outline keeps blk as parent.
                                        If TypeOf (bfed) Is Polyline2d AndAlso CDbl((bfed.XData.AsArray()(2).Value).ToString()) = 2 AndAlso bfed.Visible = False Then
                                            bcrvex = New TORTERIOAcadElementExp(ent, TORTERIOAcadElementExp.GetPntsFromEnt(ta, bfed, True, True), Nothing, IntID, layer, saveatts, blk)
                                            bcrvex.TYPE = "BODENMARK"
                                        ElseIf TypeOf (bfed) Is BlockReference Then
                                            If CType(bfed, BlockReference).Name.ToLower.Contains("direction") Then
                                                brotation = CType(bfed, BlockReference).Rotation
                                            End If
                                        End If
                                    Next
                                    If bcrvex IsNot Nothing Then
                                        bcrvex.rotation = brotation
                                        ret.Add(bcrvex)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A nested block is exploded by recursion unless it comes from an external
                        ' reference. Its pieces are added without the attribute-definition and
                        ' empty-text filtering used at the top level.
                        Dim tBlkRef As BlockTableRecord = CType(ta.GetObject(CType(ent, BlockReference).BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                        'ReferencedBlks will not be exploded
                        If Not tBlkRef.IsFromExternalReference Then
                            Dim BlkEnts As List(Of TORTERIOAcadElementExp) = GetSimpleEntsFromBlk(ta, doc, New TORTERIOAcadElementExp(ent), IntID, layer, saveatts, PolyWidth2Hatch, Hatches2Explode)
                            For Each torterioExp As TORTERIOAcadElementExp In BlkEnts
                                ret.Add(torterioExp)
                            Next
                        End If
                    End If
                ElseIf TypeOf (ent) Is Hatch Then
                    If Hatches2Explode <> String.Empty AndAlso Hatches2Explode.ToUpper.Contains(CType(ent, Hatch).PatternName.ToUpper) Then
                        Dim ents As New DBObjectCollection
                        CType(ent, Hatch).Explode(ents)
                    Else
                        ' Each boundary of a hatch inside the block becomes a piece whose
                        ' ParentBlock is this block.
                        Dim colents As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, CType(ent, Hatch), IntID, layer, saveatts)
                        Dim hatchare As Double = mmath.CalcArea(colents(0).pnts)
                        If hatchare > biggestare Then
                            biggestare = hatchare
                            biggestcoll = colents(0)
                        End If
                        For Each bounds As TORTERIOAcadElementExp In colents
                            bounds.ParentBlock = blk
                            ret.Add(bounds)
                        Next
                    End If

                ElseIf TypeOf (ent) Is Polyline AndAlso CType(ent, Polyline).HasWidth Then
                    ' Gives the same two outputs as a top-level wide polyline: band outlines typed
                    ' POLYWIDTH_EXP_BLK and the centre line typed POLYWIDTH_BLK. The helper hatch
                    ' goes to the model space of the active document.
                    Dim bhatch As Hatch = Poly2Hatch(doc, ta, CType(ent, Polyline))
                    If bhatch IsNot Nothing Then
                        Dim currdoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                        Dim btrec2 As BlockTableRecord = getModelSpace(ta, currdoc.Database, OpenMode.ForWrite)
                        btrec2.AppendEntity(bhatch)
                        ta.AddNewlyCreatedDBObject(bhatch, True)
                        Dim colents As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, bhatch, IntID, layer, saveatts)
                        If colents IsNot Nothing AndAlso colents.Count > 0 Then
                            Dim hatchare As Double = mmath.CalcArea(colents(0).pnts)
                            If hatchare > biggestare Then
                                biggestare = hatchare
                                biggestcoll = colents(0)
                            End If
                            For Each bounds As TORTERIOAcadElementExp In colents
                                If bounds.pnts.Count > 3 Then
                                    bounds.Color = ent.Color
                                    bounds.ParentBlock = blk
                                    bounds.acadType = "POLYWIDTH_EXP_BLK"
                                    ret.Add(bounds)
                                End If
                            Next
                        End If
                    End If
                    Dim tpnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    If tpnts IsNot Nothing AndAlso tpnts.Count > 0 Then
                        Dim ishex As New TORTERIOAcadElementExp(ent, tpnts, Nothing, IntID, ent.Layer, saveatts, Nothing)
                        ishex.acadType = "POLYWIDTH_BLK"
                        ishex.Color = ent.Color
                        ishex.ParentBlock = blk
                        ret.Add(ishex)
                    End If
                ElseIf TypeOf (ent) Is Polyline2d AndAlso CType(ent, Polyline2d).ConstantWidth > 0 Then
                    Dim bhatch As Hatch = Poly2Hatch(doc, ta, CType(ent, Polyline2d))
                    If bhatch IsNot Nothing Then
                        Dim currdoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                        Dim btrec2 As BlockTableRecord = getModelSpace(ta, currdoc.Database, OpenMode.ForWrite)
                        btrec2.AppendEntity(bhatch)
                        ta.AddNewlyCreatedDBObject(bhatch, True)
                        Dim colents As List(Of TORTERIOAcadElementExp) = GetBoundsFromHatch(ta, doc, bhatch, IntID, layer, saveatts)
                        If colents IsNot Nothing AndAlso colents.Count > 0 Then
                            Dim hatchare As Double = mmath.CalcArea(colents(0).pnts)
                            If hatchare > biggestare Then
                                biggestare = hatchare
                                biggestcoll = colents(0)
                            End If
                            For Each bounds As TORTERIOAcadElementExp In colents
                                If bounds.pnts.Count > 3 Then
                                    bounds.acadType = "POLYWIDTH_EXP_BLK"
                                    bounds.ParentBlock = blk
                                    ret.Add(bounds)
                                End If
                            Next
                        End If
                    End If
                    Dim tpnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    If tpnts IsNot Nothing AndAlso tpnts.Count > 0 Then
                        Dim ishex As New TORTERIOAcadElementExp(ent, tpnts, Nothing, IntID, ent.Layer, saveatts, Nothing)
                        ishex.acadType = "POLYWIDTH_BLK"
                        ret.Add(ishex)
                    End If
                Else
                    Dim pnts As Point3dCollection = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    ' Other pieces keep the block's layer name, blk.layer, while the wide-polyline
                    ' centre lines above keep their own ent.Layer.
                    If pnts.Count > 0 Then ret.Add(New TORTERIOAcadElementExp(ent, pnts, Nothing, IntID, blk.layer, saveatts, blk))
                End If
            End If
        Next
        If biggestcoll IsNot Nothing AndAlso False Then
            'Behandlung für Ortho stuff
            'PrÜfung ob eine Schraffur mit nur MultipointLineing enthalten ist

            Dim redcol As TORTERIOAcadElementExp = New TORTERIOAcadElementExp(biggestcoll.AcadObject, biggestcoll.pnts, Nothing, IntID,
                                                                    My.Settings.as_InfoLayer,
                                                                    saveatts, blk)
            ret.Add(redcol)
        End If
        Return ret
    End Function

    'Liefert die grenzfäche einer Schraffur als liste von AcadEntities
    Private Shared Function GetBoundsFromHatch(ta As Transaction, doc As Document, thatch As Hatch, IntID As String, layer As String, saveatts As Specialized.NameValueCollection) As List(Of TORTERIOAcadElementExp)
        ' Turns each outer border of a hatch into one piece, with its child borders attached as
        ' hole point lists. Borders are segmented with a step of 1% of the hatch's extents
        ' diagonal; extents (0,0) to (30,40) give a diagonal of 50 and a step of 0.5. Any failure
        ' returns Nothing.
        Try
            'Get the HatchOutline
            Dim coll As New List(Of TORTERIOAcadElementExp)
            Dim thexp As TORTERIOAcadElementExp

            Dim hatchextents As Autodesk.AutoCAD.DatabaseServices.Extents3d = thatch.GeometricExtents
            Dim hatchdiagonal As Double = mmath.GetDist2d(hatchextents.MinPoint, hatchextents.MaxPoint)
            Dim hatchOutLines As DBObjectCollection = cHatchOutline.getHatchBordersSegmented(ta, thatch, hatchdiagonal * 0.01)
            ' SortOutlines returns borders, each with optional childs. GeomtoOraObj later writes
            ' those childs as interior rings.
            Dim sortHatchOutlines As List(Of ishborder) = cHatchOutline.SortOutlines(hatchOutLines)

            Dim holePnts As List(Of Point3dCollection) = Nothing
            For Each border As ishborder In sortHatchOutlines
                holePnts = Nothing
                If border.childs IsNot Nothing AndAlso border.childs.Count > 0 Then
                    holePnts = New List(Of Point3dCollection)
                    For i As Integer = 0 To border.childs.Count - 1
                        holePnts.Add(TORTERIOAcadElementExp.GetPntsFromEnt(ta, border.childs(i), False, True))
                    Next
                End If
                thexp = New TORTERIOAcadElementExp(thatch, TORTERIOAcadElementExp.GetPntsFromEnt(ta, border.acadElement, False, True), holePnts, IntID, layer, saveatts, Nothing)
                coll.Add(thexp)
            Next
            Return coll
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes a list of queued elements in chunks through SaveChunk2DB and can first delete older
    ''' rows with the same INTIDs. Afterwards it reports how many rows carry this save's DATEFROM.
    ''' Errors are logged, not thrown, and the elapsed minutes are always logged.
    ''' </summary>
    Public Shared Function SaveElements2DB(elements As List(Of TORTERIODarstElement), Connstring As String, UserName As String, Password As String, DoSetEndDate As Boolean, SetKommentar As String, Optional dwgname As String = "", Optional Silent As Boolean = False, Optional saveDate As String = "") As Boolean
        Dim Startzeit As DateTime = Now
        Try
            If elements IsNot Nothing AndAlso elements.Count > 0 Then
                ' The default stamp is the current time. saveDWG2SQL passes its own stamp so that
                ' all its batches share one.
                If saveDate = String.Empty Then saveDate = Now.ToString("yyyyMMddHHmmss")
                ' SpatialDB is a shared field that is reused across calls and batches. A new
                ' connection is created when none exists, its connection string is blank or another
                ' one is asked for (the old one is closed), and its type follows the connection
                ' string (Oracle or SQL Server).
                If SpatialDB Is Nothing OrElse String.IsNullOrWhiteSpace(SpatialDB.Connectionstring) OrElse SpatialDB.Connectionstring <> Connstring Then
                    If SpatialDB IsNot Nothing Then SpatialDB.close()

                    If TORTERIOSpatialDB.DBTypeFromConnstr(Connstring) = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.Oracle Then
                        SpatialDB = New TORTERIO_SpatialClasses.TORTERIOOraDB(Connstring, UserName, Password)
                    Else
                        SpatialDB = New TORTERIO_SpatialClasses.ISHSQLDB(Connstring, UserName, Password)
                    End If
                End If


                If DoSetEndDate Then
                    ' SetEndDate runs before any chunk of this call is written, so it removes only
                    ' rows that already existed with matching INTIDs.
                    SetEndDate(elements, DateValid, saveDate)
                End If

                Dim tElems As New List(Of TORTERIODarstElement)
                ' Splits the elements into chunks for SaveChunk2DB. A flush happens at i =
                ' 1000, 2000, and so on, so the first chunk holds 1001 elements and later ones
                ' 1000. For example, 2500 elements give chunks of 1001, 1000 and 499.
                For i As Integer = 0 To elements.Count - 1
                    Debug.Print(i)
                    tElems.Add(elements(i))
                    If (i > 0) AndAlso i Mod 1000 = 0 Then
                        Debug.Print(i)
                        SaveChunk2DB(tElems, Connstring, UserName, Password, saveDate, SetKommentar, True, dwgname)
                        tElems = New List(Of TORTERIODarstElement)
                    End If
                Next
                If tElems.Count > 0 Then SaveChunk2DB(tElems, Connstring, UserName, Password, saveDate, SetKommentar, True, dwgname)

                ' An explicit Commit statement is sent only to Oracle, after all chunks. SQL
                ' Server gets none here.
                If SpatialDB.GetDBType = TORTERIOSpatialDB.eDBType.Oracle Then SpatialDB.RunNonQuery("Commit")

                ' Counts every row stamped with this DATEFROM, so for saveDWG2SQL it also includes
                ' rows from earlier batches of the same run.
                Dim cntElements As Integer = CType(SpatialDB.RunQuerySkalar("SELECT COUNT(ACADTYPE) from DARSTELLUNG WHERE DATEFROM='" & Replace(saveDate, "'", "''") & "'"), Integer)

                If SetKommentar = String.Empty AndAlso Not Silent Then MsgBox(cntElements & " Elemente mit DATEFROM=" & saveDate & " -- (neu gespeicherte Elemente")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Elemente zum speichern übergeben.", "TORTERIO_Dwg2Oracle-->cMain", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
            End If

        Catch ex As Exception
            If doDEBUG Then MsgBox(ex.ToString)
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern der VKZ Objekte.", "SaveElements2Oracle", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)

        End Try
        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Benötigte Zeit: " & DateDiff(DateInterval.Minute, Startzeit, Now), "SaveElements2Oracle", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)

    End Function

    ''' <summary>
    ''' Converts one chunk of queued elements into pieces and inserts them. It opens a transaction,
    ''' unlocks every layer, makes sure a connection exists, picks the attribute columns, then calls
    ''' getDarstEntsFromList and SaveGeomList. Failures are logged and the transaction is disposed.
    ''' </summary>
    Private Shared Function SaveChunk2DB(elements As List(Of TORTERIODarstElement), Connstring As String, UserName As String, Password As String, saveDate As String, setKommentar As String, PolyWidth2Hatch As Boolean, dwgname As String) As Boolean
        Dim ta As Transaction = Nothing
        Dim acaddoc As Document = Nothing
        Try
            acaddoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

            ' Each chunk gets its own transaction. The entities are looked up again by the
            ' ObjectId stored in each TORTERIODarstElement, so no open object is carried from one
            ' chunk to the next.
            ta = acaddoc.Database.TransactionManager.StartTransaction
            TOT_ElementCnt += elements.Count

            ' Every layer is unlocked so that getDarstEntsFromList can open entities ForWrite;
            ' AutoCAD refuses that on locked layers.
            Dim lyrTable As LayerTable = ta.GetObject(acaddoc.Database.LayerTableId, OpenMode.ForWrite)
            For Each lyrTableEntry As ObjectId In lyrTable
                Dim lyrTableEntryRec As LayerTableRecord = ta.GetObject(lyrTableEntry, OpenMode.ForWrite)
                lyrTableEntryRec.IsLocked = False
            Next

            ' Takes the text after the first "=" of the first ;-separated part, e.g. "Data
            ' Source=ORCL;User Id=x" gives "ORCL". It is used only in the debug message below.
            Dim Server As String = Connstring.Split(";")(0)
            Server = Server.Substring(Server.IndexOf("=") + 1)

            ' Creates the connection when SaveElements2DB has not, choosing Oracle or SQL Server
            ' from the connection string.
            If SpatialDB Is Nothing Then
                If TORTERIOSpatialDB.DBTypeFromConnstr(Connstring) = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.Oracle Then
                    SpatialDB = New TORTERIO_SpatialClasses.TORTERIOOraDB(Connstring, UserName, Password)
                Else
                    SpatialDB = New TORTERIO_SpatialClasses.ISHSQLDB(Connstring, UserName, Password)
                End If
            End If

            If SpatialDB IsNot Nothing AndAlso SpatialDB.Connected Then
                ' The attribute columns for the whole chunk are chosen from the first element's
                ' attribute names only.
                Dim tAtts2Save() As String = GetAtts2Save(SpatialDB, elements(0).Atts)
                Dim ents As List(Of TORTERIOAcadElementExp) = getDarstEntsFromList(ta, acaddoc, elements, tAtts2Save, True, "")
                If ents IsNot Nothing AndAlso ents.Count > 0 Then SaveGeomList(ta, ents, DateValid, saveDate, tAtts2Save, setKommentar, dwgname)

            Else
                If doDEBUG Then MsgBox("Keine Verbindung zu Oracle" & Server & "/" & UserName & "/" & Password)
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Verbindung zu Oracle hergestellt", "TORTERIO_Dwg2Oracle-->cMain", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)


            End If

            ' Disposed without Commit, which aborts the transaction. The unlocked layers, the
            ' helper hatches and any entity changes made during conversion are rolled back.
            ta.Dispose()
        Catch ex As Exception
            If doDEBUG Then MsgBox(ex.ToString)
            If ta IsNot Nothing Then ta.Dispose()
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern der VKZ Objekte.", "SaveElements2Oracle", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the attribute names for which the table has a column named prefix + name, for example
    ''' ["A"] when only prefix + "A" exists. If no name matches, the result is Nothing.
    ''' </summary>
    Private Shared Function GetAtts2Save(db As TORTERIO_SpatialClasses.TORTERIOSpatialDB, atts As Specialized.NameValueCollection) As String()
        Dim ret As String = ""
        If atts IsNot Nothing AndAlso atts.Count > 0 Then
            For Each key As String In atts.Keys
                Dim tfnam As String = My.Settings.as_AttFieldPref & key
                If db.CheckField(tfnam) Then ret &= key & ";"
            Next
            ' A trailing semicolon is removed, e.g. "A;B;" becomes "A;B", which splits into two
            ' names.
            ret = ret.Trim
            If ret.EndsWith(";") Then ret = ret.Substring(0, ret.Length - 1)
            Return If(ret = "", Nothing, ret.Split(";"))
        Else
            Return Nothing
        End If
    End Function

    'Löscht alle aktuellen Darstellungselemente mit den IntIDs der übergebenen Elemente
    Private Shared Function SetEndDate(elements As List(Of TORTERIODarstElement), oldEndDate As String, newEndDate As String) As Boolean
        ' Deletes every DARSTELLUNG row whose INTID matches an INTID among the given elements. It
        ' sends one DELETE per 500 distinct IDs plus one for the remainder. Quotes inside IDs are
        ' doubled, and False is returned when a statement fails.
        Try
            Dim sql As String
            Dim tlst As String = ""
            Dim Rcnt As Integer = 0
            For Each delent As TORTERIODarstElement In elements
                Dim tid As String = Replace(delent.IntID, "'", "''")
                ' A duplicate is detected by searching the pending list with commas around the
                ' quoted ID. Because tlst is cleared after each DELETE, an ID repeated across two
                ' batches is sent twice.
                If Not ("," & tlst).Contains(",'" & tid & "',") Then
                    tlst &= "'" & tid & "',"
                    Rcnt += 1
                    If Rcnt Mod 500 = 0 Then
                        ' Removes the last two characters and lets the statement add them back
                        ' with the closing parenthesis. Example: "'a','b'," becomes "'a','b",
                        ' which gives IN ('a','b').
                        tlst = tlst.Substring(0, tlst.Length - 2)

                        sql = "delete from Darstellung " & _
                                "  where INTID IN (" & tlst & "')"
                        tlst = ""


                        SpatialDB.RunNonQuery(sql)

                    End If
                End If
            Next


            If tlst.Length > 0 Then
                tlst = tlst.Substring(0, tlst.Length - 2)

                sql = "delete from Darstellung " & _
                        "  where INTID IN (" & tlst & "')"


                SpatialDB.RunNonQuery(sql)
            End If
        Catch ex As Exception
            ' Any database error stops the remaining deletes without logging.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tests Oracle login data by opening a connection with the TNS name as Data Source, reading
    ''' Connected, and closing the connection again.
    ''' </summary>
    Public Shared Function testConndata(TNSName As String, UserName As String, Password As String) As Boolean
        Dim testDB As New TORTERIO_SpatialClasses.TORTERIOOraDB("Data Source=" & TNSName & ";User Id=%USER%;Password=%PWD%", UserName, Password)
        testConndata = testDB.Connected
        testDB.close()
    End Function

    'Speichert die Geoms nach Oracle
    Private Shared Function SaveGeomList(ta As Transaction, geoms As List(Of TORTERIOAcadElementExp), DateEnd As String, DateFrom As String, atts2Save() As String, SetKommentar As String, DWGNAME As String) As Boolean


        ' Inserts one DARSTELLUNG row per piece. The INSERT statement is built once per call with
        ' ":" parameters for Oracle or "@" parameters for SQL Server. For each piece, display
        ' values are resolved, the geometry is built through GeomtoOraObj, and the row is saved.
        ' Pieces whose geometry is Nothing are skipped, and any error ends the rest of the list
        ' with one logged message.
        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("StartSaving Geoms", "SAVEGeoms", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.info, False, Nothing)

        Dim GraphCnt As Integer
        Dim sql As String

        Try
            logfile = System.IO.Path.Combine(Path.GetTempPath(), "Textheight.log")
            GraphCnt = geoms.Count
            If doDEBUG Then MsgBox("GraphCnt: " & GraphCnt)

            If GraphCnt > 0 Then

                Dim secpart As String = "INSERT INTO DARSTELLUNG (GEOM, ACADTYPE, Color_R, Color_G, Color_B, DateEND, DateFrom, Value, LINETYPE, LINEWEIGHT, POLYWIDTH, HATCHTYPE, HATCHSCALE, TEXTHEIGHT, ROTATION, TEXTWIDTH, ALIGNMENT, INTID, DRAWORDER, LAYERNAME, KOMMENTAR, BLOCKNAME, DWGNAME "

                Dim Syntaxvalues As String

                If SpatialDB.GetDBType = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.Oracle Then
                    Syntaxvalues = "VALUES(:PARAM_GEOM, :PARAM_ACADTYPE, :PARAM_COLOR_R, :PARAM_COLOR_G, :PARAM_COLOR_B, :PARAM_DATEEND, :PARAM_DATEFROM, :PARAM_VALUE, :PARAM_LINETYPE, :PARAM_LINEWEIGHT, :PARAM_POLYWIDTH, :PARAM_HATCHTYPE, :PARAM_HATCHSCALE, :PARAM_TEXTHEIGHT, :PARAM_ROTATION, :PARAM_TEXTWIDTH, :PARAM_ALIGNMENT, :PARAM_INTID, :PARAM_DRAWORDER, :PARAM_LAYERNAME, :PARAM_KOMMENTAR, :PARAM_Blockname, :PARAM_DwgName"
                End If
                If SpatialDB.GetDBType = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.SQLServer Then
                    Syntaxvalues = "VALUES(@PARAM_GEOM, @PARAM_ACADTYPE, @PARAM_COLOR_R, @PARAM_COLOR_G, @PARAM_COLOR_B, @PARAM_DATEEND, @PARAM_DATEFROM, @PARAM_VALUE, @PARAM_LINETYPE, @PARAM_LINEWEIGHT, @PARAM_POLYWIDTH, @PARAM_HATCHTYPE, @PARAM_HATCHSCALE, @PARAM_TEXTHEIGHT, @PARAM_ROTATION, @PARAM_TEXTWIDTH, @PARAM_ALIGNMENT, @PARAM_INTID, @PARAM_DRAWORDER, @PARAM_LAYERNAME, @PARAM_KOMMENTAR, @PARAM_Blockname, @PARAM_DwgName"
                End If

                ' Each attribute adds a column named My.Settings.as_AttFieldPref plus the name,
                ' and a matching parameter. With the prefix ATT_ and the name Nr this gives the
                ' column ATT_Nr and the parameter PARAM_Nr.
                If atts2Save IsNot Nothing AndAlso atts2Save.Length > 0 Then
                    For Each attname As String In atts2Save
                        secpart &= ", " & My.Settings.as_AttFieldPref & attname
                        If SpatialDB.GetDBType = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.Oracle Then Syntaxvalues &= ", :PARAM_" & attname
                        If SpatialDB.GetDBType = TORTERIO_SpatialClasses.TORTERIOSpatialDB.eDBType.SQLServer Then Syntaxvalues &= ", @PARAM_" & attname
                    Next
                End If
                secpart &= ")"
                Syntaxvalues &= ")"
                sql = secpart & " " & Syntaxvalues

                Dim EntCnt As Integer = GetNextFreeID()

                For i As Integer = 0 To geoms.Count - 1

                    TOT_GraphelCnt += 1
                    TOT_PntCnt += geoms(i).pnts.Count

                    Dim th As Entity = geoms(i).AcadObject
                    Dim langle As Double = 0
                    Dim lLinewidth As Double = 0
                    Dim lPolyWidth As Double = 0
                    Dim ltextheight As Double = 0
                    Dim htextwidth As Double = 1
                    Dim lAlign As Double = 0
                    Dim lblkname As String = ""
                    Dim hvalue As String = ""
                    Dim htype As String = ""
                    Dim hscale As Double = 1
                    Dim ldraworder As Integer = 0
                    Dim lLinetype As String
                    Dim lAcadType As String = ""
                    ' A set TYPE, such as BODENMARK, overrides acadType. Otherwise the namespace
                    ' is stripped, so "Autodesk.AutoCAD.DatabaseServices.Polyline" becomes
                    ' "Polyline", and a value like "POLYWIDTH" stays unchanged.
                    If Not geoms(i).TYPE = String.Empty Then
                        lAcadType = geoms(i).TYPE
                    Else
                        lAcadType = geoms(i).acadType.ToString.Replace("Autodesk.AutoCAD.DatabaseServices.", "")

                    End If
                    Dim tcolor As Autodesk.AutoCAD.Colors.Color = GetDispColorFromEnt(ta, geoms(i))
                    Dim tline As Autodesk.AutoCAD.DatabaseServices.LineWeight = GetDispLinewidthFromEnt(ta, th)

                    ' A polyline width is stored only for lightweight polylines that have width;
                    ' every other piece stores 0.
                    If TypeOf (th) Is Polyline AndAlso CType(th, Polyline).HasWidth = True Then
                        lPolyWidth = dbl2StrOr(getPolywidth(CType(th, Polyline)))
                    End If

                    lLinewidth = dbl2StrOr(Val(tline))
                    ' The block name comes from the piece's ParentBlock. Top-level pieces have
                    ' none and store an empty string.
                    If geoms(i).ParentBlock IsNot Nothing Then lblkname = CType(geoms(i).ParentBlock.AcadObject, BlockReference).Name
                    lLinetype = GetDispLinetypeFromEnt(ta, th)
                    If TypeOf (th) Is DBText Then

                        Dim txt As Autodesk.AutoCAD.DatabaseServices.DBText = th
                        txt.List()
                        hvalue = txt.TextString
                        ' The text height is stored times 1000, e.g. 2.5 becomes 2500. Text rows
                        ' also store rotation, width factor and the string itself.
                        ltextheight = txt.Height * 1000
                        lAlign = 0 'Bei Text setzen wir die Drehung, nicht die Text-Alignement
                        langle = dbl2StrOr(txt.Rotation)
                        htextwidth = dbl2StrOr(txt.WidthFactor)
                    ElseIf TypeOf (th) Is Hatch Then
                        Dim hat As Hatch = th
                        htype = hat.PatternName
                        hscale = hat.PatternScale
                        ' The draw order for hatches is the whole part of the outline area, e.g.
                        ' 1234.9 gives 1234, so larger areas get higher values.
                        ldraworder = Int(mmath.CalcArea(geoms(i).pnts))
                        langle = hat.PatternAngle
                    Else
                        ' For spatial-filter outlines, the rotation found on the direction block
                        ' is stored.
                        If geoms(i).TYPE = "BODENMARK" Then
                            langle = geoms(i).rotation
                        End If
                    End If

                    Dim params As New List(Of TORTERIO_SpatialClasses.TORTERIOParameter)
                    ' GeomtoOraObj returns Nothing for a zero-length line, and no row is written
                    ' for it.
                    Dim tgeom As TORTERIOSpatialGeom = GeomtoOraObj(ta, geoms(i))

                    If tgeom IsNot Nothing Then

                        params.Add(New TORTERIOParameter("PARAM_GEOM", tgeom))
                        params.Add(New TORTERIOParameter("PARAM_ACADTYPE", lAcadType))

                        ' A colour channel of 255 is stored as 254, so pure white (255,255,255) is
                        ' written as (254,254,254).
                        params.Add(New TORTERIOParameter("PARAM_COLOR_R", If(Not tcolor.ColorValue.R = 255, tcolor.ColorValue.R, 254)))
                        params.Add(New TORTERIOParameter("PARAM_COLOR_G", If(Not tcolor.ColorValue.G = 255, tcolor.ColorValue.G, 254)))
                        params.Add(New TORTERIOParameter("PARAM_COLOR_B", If(Not tcolor.ColorValue.B = 255, tcolor.ColorValue.B, 254)))

                        params.Add(New TORTERIOParameter("PARAM_DATEEND", DateEnd))
                        params.Add(New TORTERIOParameter("PARAM_DATEFROM", DateFrom))

                        params.Add(New TORTERIOParameter("PARAM_VALUE", hvalue))
                        params.Add(New TORTERIOParameter("PARAM_LINETYPE", lLinetype))
                        params.Add(New TORTERIOParameter("PARAM_LINEWEIGHT", lLinewidth))
                        params.Add(New TORTERIOParameter("PARAM_POLYWIDTH", lPolyWidth))
                        params.Add(New TORTERIOParameter("PARAM_HATCHTYPE", htype))
                        params.Add(New TORTERIOParameter("PARAM_HATCHScale", hscale))
                        params.Add(New TORTERIOParameter("PARAM_TEXTHEIGHT", ltextheight))

                        params.Add(New TORTERIOParameter("PARAM_ROTATION", langle))

                        params.Add(New TORTERIOParameter("PARAM_TEXTWIDTH", htextwidth))
                        params.Add(New TORTERIOParameter("PARAM_ALIGNMENT", lAlign))

                        params.Add(New TORTERIOParameter("PARAM_INTID", geoms(i).ID))
                        params.Add(New TORTERIOParameter("PARAM_DRAWORDER", ldraworder))
                        params.Add(New TORTERIOParameter("PARAM_LAYERNAME", geoms(i).layer))
                        params.Add(New TORTERIOParameter("PARAM_KOMMENTAR", SetKommentar))
                        params.Add(New TORTERIOParameter("PARAM_BLOCKNAME", lblkname))
                        params.Add(New TORTERIOParameter("PARAM_DWGNAME", DWGNAME))

                        If atts2Save IsNot Nothing AndAlso atts2Save.Length > 0 Then
                            For Each attname As String In atts2Save
                                ' Each attribute value is read from the piece's Atts2Save under
                                ' the same name used for the column.
                                params.Add(New TORTERIOParameter("PARAM_" & attname, geoms(i).Atts2Save.Item(attname)))
                            Next
                        End If

                        SpatialDB.SaveGeom(sql, params)

                        Debug.Print(i & " Geoms done")
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei schreiben der Geometrien.", "cMain-->OOCSaveGeoms", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Appends one line to logfile, which SaveGeomList sets; an empty path makes the write fail.
    ''' </summary>
    Private Shared Sub Logline(log As String)
        System.IO.File.AppendAllText(logfile, log & vbCrLf)
    End Sub

    'Holt in der Oracledatenbank mittels Max(ID) die höchste vergebene ID
    Private Shared Function GetNextFreeID() As Integer
        ' Returns the highest existing ID from DARSTELLUNG. It returns 1 when the table is empty
        ' (MAX gives NULL) or when the query fails.
        Try
            Dim tret As Object = SpatialDB.RunQuerySkalar("SELECT MAX(ID)+0 as MAXID from DARSTELLUNG")
            If IsDBNull(tret) Then
                Return 1
            Else
                Return CInt(tret)
            End If
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stopping inside this method. An exception when
    ''' reading the area gives 0.
    ''' </summary>
    <DebuggerHidden>
    Private Shared Function getAreaFromHatch(hatch As Hatch) As Double
        Try
            Return hatch.Area
        Catch ex As Exception
            Return 0
        End Try
    End Function

#Region " Helperfunctions "
    Private Shared Sub CheckFordecimalSign()
        decimalSign = "."
    End Sub

    ''' <summary>
    ''' Formats with at most four decimals and then swaps "." for decimalSign, e.g. 3.14159 gives
    ''' "3.1416" and 2.5 gives "2.5". Callers add the text to Decimal lists, so coordinates end up
    ''' rounded to four decimals.
    ''' </summary>
    Private Shared Function dbl2StrOr(val As Double) As String
        Return val.ToString("0.####").Replace(".", decimalSign)
    End Function


    ''' <summary>
    ''' Returns ConstantWidth. If reading it throws, the start width of the first segment is
    ''' returned instead; both results are returned as text.
    ''' </summary>
    <DebuggerHidden>
    Private Shared Function getPolywidth(poly As Polyline) As String
        Try
            Return poly.ConstantWidth
        Catch ex As Exception
            Return poly.GetStartWidthAt(0)
        End Try
    End Function

#End Region

#Region " Helper_Oracle_DATA "
    'Wandelt einen ACADENTITY in das Oracle Object um
    Private Shared Function GeomtoOraObj(ta As Transaction, tTORTERIOGeom As TORTERIOAcadElementExp) As TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        ' Builds the spatial geometry for one piece, choosing the layout by entity type. Lines,
        ' curves and solids become line strings or polygons from the piece's points, and hatches
        ' become polygons with holes. Points and texts become single points, with texts carrying
        ' extra header values before the centre. Besides the ordinates, pnts and ChildPnts are
        ' filled with the same coordinates as SpatialPoint lists.
        Dim thisGeom As New TORTERIO_SpatialClasses.Geo.TORTERIOSpatialGeom
        Dim ordlist As New List(Of Decimal)
        Dim isFFGeom As Boolean = False

        Dim tent As Entity = tTORTERIOGeom.AcadObject

        If TypeOf (tent) Is Autodesk.AutoCAD.DatabaseServices.Line Then

            'Einfachste Übertragung, keine Splines, Bögen, 3d verglasung

            Dim tLine As Line = CType(tent, Line)

            thisGeom.SDO_gtype = 2002
            thisGeom.ElemArray = {1, 2, 1}
            Dim pnts As New List(Of SpatialPoint)
            'Startpunkt
            ordlist.Add(tLine.StartPoint.X)
            ordlist.Add(tLine.StartPoint.Y)
            pnts.Add(New SpatialPoint(tLine.StartPoint.X, tLine.StartPoint.Y))

            ordlist.Add(tLine.EndPoint.X)
            ordlist.Add(tLine.EndPoint.Y)
            pnts.Add(New SpatialPoint(tLine.EndPoint.X, tLine.EndPoint.Y))

            thisGeom.pnts = pnts
            ' A line whose start equals its end returns Nothing, so SaveGeomList writes no row for
            ' it.
            If mmath.GetDist2d(tLine.StartPoint, tLine.EndPoint) = 0 Then Return Nothing

        ElseIf TypeOf (tent) Is BlockReference AndAlso tTORTERIOGeom.TYPE = "BODENMARK" Then
            thisGeom.SDO_gtype = 2003
            thisGeom.ElemArray = {1, 1003, 1}

            Dim e3d As Extents3d = tent.GeometricExtents

            Dim Bdiagonal As Double = mmath.GetDist2d(e3d.MinPoint, e3d.MaxPoint)
            Dim i As Integer

            Dim pnts As New List(Of SpatialPoint)
            For i = 0 To tTORTERIOGeom.pnts.Count - 1
                ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).X))
                ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).Y))
                pnts.Add(New SpatialPoint(tTORTERIOGeom.pnts(i).X, tTORTERIOGeom.pnts(i).Y))
            Next

            thisGeom.pnts = pnts
        ElseIf TypeOf (tent) Is Autodesk.AutoCAD.DatabaseServices.Polyline AndAlso isFFGeom Then
            Return PolytoOraObj(ta, CType(tent, Polyline), tTORTERIOGeom.TYPE)
        ElseIf TypeOf (tent) Is Autodesk.AutoCAD.DatabaseServices.Circle AndAlso isFFGeom Then
            Return circletoOraObj(ta, CType(tent, Circle))

        ElseIf TypeOf (tent) Is Autodesk.AutoCAD.DatabaseServices.Hatch Then
            If isFFGeom = True Then
                Return HatchtoOraObj(ta, CType(tent, Hatch))
            Else
                Dim e3d As Extents3d = tent.GeometricExtents

                Dim Bdiagonal As Double = mmath.GetDist2d(e3d.MinPoint, e3d.MaxPoint)
                thisGeom.SDO_gtype = 2003
                thisGeom.ElemArray = {1, 1003, 1}
                Dim pntCnt As Integer = 0

                Dim pntpos As New List(Of SpatialPoint)
                Dim listChilds As New List(Of List(Of SpatialPoint))

                For i As Integer = 0 To tTORTERIOGeom.pnts.Count - 1
                    pntCnt += 1
                    ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).X))
                    pntpos.Add(New SpatialPoint(tTORTERIOGeom.pnts(i).X, tTORTERIOGeom.pnts(i).Y))

                    ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).Y))
                Next

                Dim o3 As Long
                ' o3 is the 1-based offset where the next ring starts. For 4 outer points it
                ' starts at 9, and becomes 11 if the closing point is added because the first and
                ' last points differ by more than Tolerance.
                o3 = 2 * pntCnt + 1
                'Schließen
                If (mmath.GetDist2d(tTORTERIOGeom.pnts(0), tTORTERIOGeom.pnts(tTORTERIOGeom.pnts.Count - 1)) > Tolerance) Then
                    ordlist.Add(tTORTERIOGeom.pnts(0).X)
                    ordlist.Add(tTORTERIOGeom.pnts(0).Y)
                    o3 += 2
                End If

                ' Each hole adds a triple (offset, 2003, 1) and its ordinates. The offset then
                ' moves on by two per hole point, plus two more if the hole had to be closed.
                If tTORTERIOGeom.ChildPnts IsNot Nothing AndAlso tTORTERIOGeom.ChildPnts.Count > 0 Then

                    Dim thisGeomElemarry As New List(Of Decimal)
                    thisGeomElemarry.Add(1)
                    thisGeomElemarry.Add(1003)
                    thisGeomElemarry.Add(1)
                    For i As Integer = 0 To tTORTERIOGeom.ChildPnts.Count - 1
                        Dim cpntpos As New List(Of SpatialPoint)
                        'Löchergruppe
                        Dim tcpnts As Point3dCollection = tTORTERIOGeom.ChildPnts(i)
                        thisGeom.SDO_gtype = 2003
                        thisGeomElemarry.Add(o3)
                        thisGeomElemarry.Add(2003)
                        thisGeomElemarry.Add(1)
                        o3 += tcpnts.Count * 2

                        For t As Integer = 0 To tcpnts.Count - 1
                            ordlist.Add(dbl2StrOr(tcpnts(t).X))
                            cpntpos.Add(New SpatialPoint(tcpnts(t).X, tcpnts(t).Y))

                            ordlist.Add(dbl2StrOr(tcpnts(t).Y))
                        Next

                        listChilds.Add(cpntpos)
                        If mmath.GetDist2d(tcpnts(0), tcpnts(tcpnts.Count - 1)) > Tolerance Then
                            ordlist.Add(tcpnts(0).X)
                            ordlist.Add(tcpnts(0).Y)
                            o3 += 2
                        End If
                    Next
                    thisGeom.ElemArray = thisGeomElemarry.ToArray
                End If

                thisGeom.pnts = pntpos
                thisGeom.ChildPnts = listChilds
            End If
        ElseIf TypeOf (tent) Is Solid Then
            ' Solids become a polygon from the collected points as they are; no closing point is
            ' added here.
            Dim pntpos As New List(Of SpatialPoint)

            thisGeom.SDO_gtype = 2003
            thisGeom.ElemArray = {1, 1003, 1}
            For i As Integer = 0 To tTORTERIOGeom.pnts.Count - 1
                ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).X))
                pntpos.Add(New SpatialPoint(tTORTERIOGeom.pnts(i).X, tTORTERIOGeom.pnts(i).Y))
                ordlist.Add(dbl2StrOr(tTORTERIOGeom.pnts(i).Y))
            Next
            thisGeom.pnts = pntpos

        ElseIf TypeOf tent Is Autodesk.AutoCAD.DatabaseServices.Curve Then
            ' Every other curve, closed or open, becomes a line string (2002) of its collected
            ' points. A closed ring appears only if those points already repeat the start.
            Dim lc As Autodesk.AutoCAD.DatabaseServices.Curve = CType(tent, Autodesk.AutoCAD.DatabaseServices.Curve)
            Dim pntpos As New List(Of SpatialPoint)

            If lc.Closed AndAlso tTORTERIOGeom.pnts.Count > 2 Then
                thisGeom.SDO_gtype = 2002
                thisGeom.ElemArray = {1, 2, 1}
            Else
                thisGeom.SDO_gtype = 2002
                thisGeom.ElemArray = {1, 2, 1}
            End If

            Dim e3d As Extents3d = tent.GeometricExtents

            Dim Bdiagonal As Double = mmath.GetDist2d(e3d.MinPoint, e3d.MaxPoint)

            Dim tcol As Point3dCollection = tTORTERIOGeom.pnts

            For i As Integer = 0 To tcol.Count - 1
                ordlist.Add(dbl2StrOr(tcol(i).X))
                pntpos.Add(New SpatialPoint(tTORTERIOGeom.pnts(i).X, tTORTERIOGeom.pnts(i).Y))
                ordlist.Add(dbl2StrOr(tcol.Item(i).Y))
            Next

            thisGeom.pnts = pntpos


        ElseIf TypeOf (tent) Is Autodesk.AutoCAD.DatabaseServices.DBPoint Then


            Dim tpnt As Autodesk.AutoCAD.DatabaseServices.DBPoint = CType(tent, Autodesk.AutoCAD.DatabaseServices.DBPoint)

            ' Points become a single 2D point, SDO_GTYPE 2001.
            thisGeom.SDO_gtype = 2001
            thisGeom.ElemArray = {1, 1, 1}

            ordlist.Add(dbl2StrOr(tpnt.Position.X))
            ordlist.Add(dbl2StrOr(tpnt.Position.Y))

            thisGeom.pnts = New List(Of SpatialPoint)
            thisGeom.pnts.Add(New SpatialPoint(tpnt.Position.X, tpnt.Position.Y))


        ElseIf TypeOf (tent) Is AttributeReference Then

        ElseIf TypeOf (tent) Is DBText Then
            ' Texts become a point-type geometry whose ordinates start with header values. First
            ' come the rotation in whole degrees and fixed values, then the character count, then
            ' the characters packed four per number, and finally the centre of the text.
            Dim tDBText As DBText = CType(tent, DBText)

            thisGeom.SDO_gtype = 2001
            thisGeom.ElemArray = {1, 0, 6001, 7 + Math.Ceiling(tDBText.TextString.Length / 4), 1, 1}
            '2. Zeile: Angle, KOK = 1, Zeichenanzahl, frei, ausrichtung, frei 
            ordlist.Add(CInt(tDBText.Rotation * 180 / Math.PI))
            ordlist.Add(1) ' Koordinatenart KOK=1 Punkt
            ordlist.Add(0) 'Anzahl zeichn
            ordlist.Add(0) 'Frei
            ordlist.Add(65536) 'Starten mit Größe Fett?
            Dim bytarray() As Char = tDBText.TextString.ToCharArray
            ordlist.Add(bytarray.Length)

            ' Each group of up to four characters is packed into one number as c1 + c2*256 +
            ' c3*256^2 + c4*256^3. Example: "AB" gives 65 + 66*256 = 16961.
            For i As Integer = 0 To bytarray.Length - 1 Step 4
                Dim thisval As String = Asc(bytarray(i))
                If bytarray.Length > i + 1 Then thisval = CLng(thisval) + Asc(bytarray(i + 1)) * 256L
                If bytarray.Length > i + 2 Then thisval = CLng(thisval) + Asc(bytarray(i + 2)) * 256L * 256L
                If bytarray.Length > i + 3 Then thisval = CLng(thisval) + Asc(bytarray(i + 3)) * 256L * 256L * 256L
                ordlist.Add(thisval)

            Next


            ' The alignment is recalculated for every mode except Fit, so the geometric extents
            ' match the alignment settings before the centre is read.
            If Not tDBText.HorizontalMode = TextHorizontalMode.TextFit Then
                tDBText.AdjustAlignment(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database)
            End If

            ' The stored position is the centre of the text's extents, e.g. extents (0,0) to
            ' (10,2) give (5,1).
            Dim pos2 As New Point2d((tDBText.GeometricExtents.MinPoint.X + tDBText.GeometricExtents.MaxPoint.X) / 2, (tDBText.GeometricExtents.MinPoint.Y + tDBText.GeometricExtents.MaxPoint.Y) / 2)
            ordlist.Add(dbl2StrOr(pos2.X))
            ordlist.Add(dbl2StrOr(pos2.Y))
            thisGeom.pnts = New List(Of SpatialPoint)
            thisGeom.pnts.Add(New SpatialPoint(pos2.X, pos2.Y))
        End If
        thisGeom.OrdinatesArray = ordlist.ToArray

        Return thisGeom

    End Function

#End Region

End Class
