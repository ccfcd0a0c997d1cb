Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.Geometry
Imports Example.Host
Imports TORTERIO.DralaTro
Imports Xunit

''' <summary>The rules and branches the export rests on, through cMain's own export.</summary>
Public Class RuleTests
    Private Shared ReadOnly ms As String = BlockTableRecord.ModelSpace

    ''' <summary>
    ''' Saves under a fresh intid and returns it, so each test's query sees only its own rows;
    ''' oracle picks OraConn with user FLTEST, otherwise SqlConn with sa.
    ''' </summary>
    Private Shared Function Save(db As Database, oracle As Boolean) As String
        Dim id As String = Guid.NewGuid.ToString
        Run(Sub() cMain.SaveElements2DB(Elements(db, id), If(oracle, OraConn, SqlConn), If(oracle, "FLTEST", "sa"), Pwd, False, "", "Regeln", True))
        Return id
    End Function

    <Fact>
    Public Sub EntitiesOnFrozenOffOrNonPlottableLayersAreSkipped()
        Dim db As Database = NewDrawing("Regeln.dwg")
        AddLayer(db, "Gefroren", 1).IsFrozen = True
        AddLayer(db, "Aus", 1).IsOff = True
        AddLayer(db, "NichtPlotten", 1).IsPlottable = False
        AddLayer(db, "Sichtbar", 1)
        ' Of the five model-space lines only the visible one on Sichtbar is expected back; the
        ' rest sit on a frozen, off or non-plottable layer, or are invisible.
        For Each lyr As String In {"Gefroren", "Aus", "NichtPlotten", "Sichtbar"}
            Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)) With {.Layer = lyr})
        Next
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)) With {.Layer = "Sichtbar", .Visible = False})
        ' Inside block Mix the circle on the frozen layer is expected to be skipped, while the
        ' point, with no layer set, comes out under the reference's layer Sichtbar.
        Dim blk As ObjectId = Append(db, "Mix", New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 1) With {.Layer = "Gefroren"}, New DBPoint(New Point3d(0, 0, 0)))
        Append(db, ms, New BlockReference(New Point3d(5, 5, 0), blk) With {.Layer = "Sichtbar"})
        Dim id As String = Save(db, False)

        Dim rows As List(Of DataRow) = Query(False, "select acadtype, layername from darstellung where intid='" & id & "' order by acadtype")
        Assert.Equal({"DBPoint", "Line"}, rows.Select(Function(r) r("acadtype")))
        Assert.All(rows, Sub(r) Assert.Equal("Sichtbar", r("layername")))
    End Sub

    <Fact>
    Public Sub OracleGeometry_TextHatchHolesAndZeroLengthLines()
        Dim db As Database = NewDrawing("Regeln.dwg")
        ' A line whose ends coincide has no length and is expected to give no row.
        Append(db, ms, New Line(New Point3d(3, 3, 0), New Point3d(3, 3, 0)),
               New DBText With {.TextString = "AB", .Height = 2.5, .Position = New Point3d(10, 20, 0)})
        ' Poly's second argument is the width, as the polywidth of 2 in the next test shows; the
        ' hatch gets a 10 by 10 square with a 2 by 2 hole.
        AddHatch(db, "0", "SOLID", Poly(True, 0, 0, 0, 10, 0, 10, 10, 0, 10), Poly(True, 0, 2, 2, 4, 2, 4, 4, 2, 4))
        Dim id As String = Save(db, True)

        Dim rows As List(Of DataRow) = Query(True, "select acadtype, value, textheight, geom from darstellung where intid='" & id & "' and acadtype<>'Polyline' order by acadtype")
        Assert.Equal({"DBText", "Hatch"}, rows.Select(Function(r) r("acadtype")))
        ' Text height 2.5 is stored as 2500, a factor of 1000.
        Assert.Equal({"AB", 2500D}, {rows(0)("value"), rows(0)("textheight")})
        Assert.Equal("SDO_GEOMETRY(2001, NULL, NULL, SDO_ELEM_INFO_ARRAY(1, 0, 6001, 8, 1, 1), SDO_ORDINATE_ARRAY(0, 1, 0, 0, 65536, 2, 16961, 12.5, 21.25))", rows(0)("geom"))
        ' 2003 is a 2D polygon; (1, 1003, 1) is the outer ring from ordinate 1 and (11, 2003, 1)
        ' the hole: the closed square takes five points, ten ordinates, so the hole starts at 11.
        Assert.Equal("SDO_GEOMETRY(2003, NULL, NULL, SDO_ELEM_INFO_ARRAY(1, 1003, 1, 11, 2003, 1), SDO_ORDINATE_ARRAY(0, 0, 10, 0, 10, 10, 0, 10, 0, 0, 2, 2, 4, 2, 4, 4, 2, 4, 2, 2))", rows(1)("geom"))
    End Sub

    <Fact>
    Public Sub WidePolylinesBecomeBandAndCentreline_NestedBlocksWithExtensionDictionariesAreExpanded()
        Dim db As Database = NewDrawing("Regeln.dwg")
        Dim inner As ObjectId = Append(db, "Innen", New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 1))
        Dim innerRef As New BlockReference(New Point3d(2, 0, 0), inner)
        Dim outer As ObjectId = Append(db, "Aussen", New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), innerRef, Poly(False, 1, 5, 5, 5, 5))
        Dim outerRef As New BlockReference(New Point3d(100, 0, 0), outer)
        Append(db, ms, Poly(False, 2, 0, 0, 10, 0), outerRef)
        ' Extension dictionaries without a spatial filter, and a wide polyline of no length whose
        ' band can't be built: the blocks are expanded as usual.
        innerRef.CreateExtensionDictionary()
        outerRef.CreateExtensionDictionary()
        Dim id As String = Save(db, False)

        Dim rows As List(Of DataRow) = Query(False, "select acadtype, polywidth, blockname, geom from darstellung where intid='" & id & "' order by acadtype")
        ' The wide model-space polyline gives a POLYWIDTH row with its centreline and a
        ' POLYWIDTH_EXP row with its band; circle and line come from the nested blocks, tagged
        ' with their own block names.
        Assert.Equal({"Circle", "Line", "POLYWIDTH", "POLYWIDTH_BLK", "POLYWIDTH_EXP"}, rows.Select(Function(r) r("acadtype")))
        Assert.Equal({"Innen", "Aussen"}, {rows(0)("blockname"), rows(1)("blockname")})
        Assert.Equal("LINESTRING (100 0, 101 0)", rows(1)("geom"))
        Assert.Equal({2D, "LINESTRING (0 0, 10 0)"}, {rows(2)("polywidth"), rows(2)("geom")})
        ' Width 2 gives half-width 1 on each side of the centreline 0 0 to 10 0, hence the band
        ' from y = 1 to y = -1.
        Assert.Equal("POLYGON ((0 1, 10 1, 10 -1, 0 -1, 0 1))", rows(4)("geom"))
    End Sub

    <Fact>
    Public Sub B0BlockWithSpatialFilterGivesOneBodenmarkMovedAndRotated()
        Dim db As Database = NewDrawing("Regeln.dwg")
        ' Block B0Flaeche holds only a reference to block Clip, and that reference gets the
        ' spatial filter below.
        Dim clipRef As New BlockReference(New Point3d(0, 0, 0), Append(db, "Clip", New Line(New Point3d(0, 0, 0), New Point3d(2, 1, 0))))
        Dim b0 As ObjectId = Append(db, "B0Flaeche", clipRef)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            clipRef.CreateExtensionDictionary()
            Dim filters As New DBDictionary
            CType(tr.GetObject(clipRef.ExtensionDictionary, OpenMode.ForWrite), DBDictionary).SetAt("ACAD_FILTER", filters)
            filters.SetAt("SPATIAL", New SpatialFilter With {.Definition = New SpatialFilterDefinition(New Point2dCollection(New Point2d(0, 0), New Point2d(2, 0), New Point2d(2, 1), New Point2d(0, 1)), Vector3d.ZAxis, 0, 0, 0, True)})
            tr.Commit()
        End Using
        Append(db, ms, New BlockReference(New Point3d(100, 50, 0), b0) With {.Rotation = Math.PI / 2})
        Dim id As String = Save(db, False)

        Dim rows As List(Of DataRow) = Query(False, "select acadtype, geom from darstellung where intid='" & id & "'")
        Assert.Equal(1, rows.Count)
        ' Only the clip boundary is exported: each corner turned by 90 degrees, x y to -y x, then
        ' moved by 100 50, so 2 1 becomes -1 2 and then 99 52.
        Assert.Equal({"BODENMARK", "POLYGON ((100 50, 100 52, 99 52, 99 50, 100 50))"}, rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub FailedConversionIsReportedOnTheCommandLine()
        Dim db As Database = NewDrawing("Regeln.dwg")
        Dim clipped As New BlockReference(New Point3d(0, 0, 0), Append(db, "Geschnitten", New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0))))
        Append(db, ms, clipped)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            clipped.CreateExtensionDictionary()
            ' Unlike plain extension dictionaries, an ACAD_FILTER dictionary with no SPATIAL entry
            ' is expected to make the conversion fail.
            CType(tr.GetObject(clipped.ExtensionDictionary, OpenMode.ForWrite), DBDictionary).SetAt("ACAD_FILTER", New DBDictionary)
            tr.Commit()
        End Using
        Dim commandLine As String = Nothing
        ' Run's second argument receives the command-line text, where the error is expected.
        Run(Sub() cMain.SaveElements2DB(Elements(db, "x"), SqlConn, "sa", Pwd, False, "", "Regeln", True), commandLine)

        Assert.Contains("Fehler beim Umwandeln der Elemente", commandLine)
    End Sub

    <Fact>
    Public Sub SaveElements2DB_SavesMoreThan1000ElementsInChunks()
        Dim db As Database = NewDrawing("Regeln.dwg")
        ' 1002 points, just over 1000, so the save has to go past one chunk.
        Append(db, ms, Enumerable.Range(0, 1002).Select(Function(i) New DBPoint(New Point3d(i, 0, 0))).ToArray)
        Dim id As String = Guid.NewGuid.ToString
        Dim shown As List(Of String) = Run(Sub() cMain.SaveElements2DB(Elements(db, id), SqlConn, "sa", Pwd, False, ""))

        Assert.Equal(1002L, Query(False, "select count(*) from darstellung where intid='" & id & "'")(0)(0))
        Assert.StartsWith("1002 Elemente mit DATEFROM=", shown.Last)
    End Sub

    <Fact>
    Public Sub FailedConnectionShowsItsErrorInsteadOfSaving()
        Dim db As Database = NewDrawing("Verbindung.dwg")
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)))
        ' The wrong password makes the connection fail; shown.Single requires its error to be the
        ' only message, and no row for the drawing may follow.
        Dim shown As List(Of String) = Run(Sub() cMain.saveDWG2SQL(SqlConn, "sa", "falsch", "*", ""))

        Assert.Contains("Keine Verbindung zur Datenbank.", shown.Single)
        Assert.Empty(Query(False, "select id from darstellung where dwgname='Verbindung'"))
    End Sub
End Class
