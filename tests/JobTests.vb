Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Example.Host
Imports TORTERIO.DralaTro
Imports TORTERIO.TORTERIOAcadConn
Imports Xunit

''' <summary>One test for each job the plug-in offers.</summary>
Public Class JobTests
    ''' <summary>
    ''' The block name Append takes for entities that go straight into model space; other calls name
    ''' a block definition instead.
    ''' </summary>
    Private Shared ReadOnly ms As String = BlockTableRecord.ModelSpace

    <Fact>
    Public Sub DWG2SQLTest_ReplacesThisDrawingsRows()
        Dim db As Database = NewDrawing("Strassen.dwg")
        AddLayer(db, "Strassen", 1)
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)) With {.Layer = "Strassen"}, New DBPoint(New Point3d(5, 5, 0)))
        ' The command runs twice on one drawing and only the second run's messages are kept; two
        ' open rows are still expected, so the second export must not add to the first one's rows.
        Run(Sub() RunCommand("TORTERIO_DWG2SQLTest"))
        Dim shown As List(Of String) = Run(Sub() RunCommand("TORTERIO_DWG2SQLTest"))

        ' Rows with dateend 99991231235959 are the current ones; ordering by acadtype puts DBPoint
        ' first, so rows(1) is the line.
        Dim rows As List(Of DataRow) = Query(False, "select acadtype, color_r, color_g, color_b, geom from darstellung where dwgname='Strassen' and dateend='99991231235959' order by acadtype")
        Assert.Equal(2, rows.Count)
        Assert.Equal({"DBPoint", "Line"}, rows.Select(Function(r) r("acadtype")))
        ' The line's layer has color index 1, for which the test expects the channels 254, 0, 0.
        Assert.Equal({254D, 0D, 0D}, {rows(1)("color_r"), rows(1)("color_g"), rows(1)("color_b")})
        Assert.Equal("LINESTRING (0 0, 10 0)", rows(1)("geom"))
        Assert.Contains("F_Progress: 1 / 2", shown)
        Assert.Matches("^2 Elemente mit DATEFROM=\d{14} ", shown.Last)
    End Sub

    <Fact>
    Public Sub saveDWG2SQL_FiltersLayersByPatterns()
        Dim db As Database = NewDrawing("Layerfilter.dwg")
        For Each lyr As String In {"Road_Axis", "Road_Edge", "River", "Rail"}
            AddLayer(db, lyr, 7)
            Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0)) With {.Layer = lyr})
        Next
        ' The test expects "road*;RIVER" to match without regard to case and the exclude pattern
        ' "*axis" to win: Road_Axis matches both and is dropped, Road_Edge and River stay, and
        ' Rail matches neither.
        Run(Sub() cMain.saveDWG2SQL(SqlConn, "sa", Pwd, "road*;RIVER", "*axis"))

        Dim rows As List(Of DataRow) = Query(False, "select layername from darstellung where dwgname='Layerfilter' and dateend='99991231235959' order by layername")
        Assert.Equal({"River", "Road_Edge"}, rows.Select(Function(r) r("layername")))
    End Sub

    <Fact>
    Public Sub do_EmptiesTableAndSavesToOracle_AfterASaveToSQLServer()
        ' Query(True, ...) works on the Oracle-side table; this row must be gone after "do", so
        ' that command empties the table before writing.
        Query(True, "insert into darstellung (acadtype) values ('alt')")
        Dim db As Database = NewDrawing("Schnell.dwg")
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), New Circle(New Point3d(0, 0, 0), Vector3d.ZAxis, 1))
        Dim shown As List(Of String) = Run(Sub()
                                               RunCommand("TORTERIO_DWG2SQLTest")
                                               RunCommand("do")
                                           End Sub)

        Dim rows As List(Of DataRow) = Query(True, "select acadtype, geom, dwgname from darstellung order by acadtype")
        Assert.Equal({"Circle", "Line"}, rows.Select(Function(r) r("acadtype")))
        ' 2002 is a 2D line string, and element info (1, 2, 1) is one line of straight segments
        ' whose ordinates start at position 1: the line's 0 0 and 10 0.
        Assert.Equal("SDO_GEOMETRY(2002, NULL, NULL, SDO_ELEM_INFO_ARRAY(1, 2, 1), SDO_ORDINATE_ARRAY(0, 0, 10, 0))", rows(1)("geom"))
        Assert.Equal("Schnell", rows(1)("dwgname"))
        Assert.Matches("^Elemente: 2\r\nDarstellungselemente: 2Punkte: \d+$", shown.Last)
    End Sub

    <Fact>
    Public Sub SaveElements2DB_ReplacesRowsOfTheIntIDsWithAttributesAndComment()
        ' "if not exists" lets the test run again against the same database.
        Query(False, "alter table darstellung add column if not exists ATT_Strasse varchar")
        Dim db As Database = NewDrawing("Attribute.dwg")
        Append(db, ms, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)))
        Dim id As String = Guid.NewGuid.ToString
        Run(Sub() cMain.SaveElements2DB(Elements(db, id, New NameValueCollection From {{"Strasse", "Hauptweg"}, {"Ohne", "x"}}), SqlConn, "sa", Pwd, False, "erster"))
        Dim first As List(Of DataRow) = Query(False, "select kommentar, att_strasse from darstellung where intid='" & id & "'")
        ' This call passes True where the first passed False and carries only Ohne; one row
        ' remains for the id, with the new comment and a null att_strasse, so the earlier row was
        ' replaced.
        Run(Sub() cMain.SaveElements2DB(Elements(db, id, New NameValueCollection From {{"Ohne", "x"}}), SqlConn, "sa", Pwd, True, "zweiter"))

        Dim rows As List(Of DataRow) = Query(False, "select kommentar, att_strasse from darstellung where intid='" & id & "'")
        Assert.Equal({"erster", "Hauptweg"}, first(0).ItemArray)
        Assert.Equal(1, rows.Count)
        Assert.Equal({"zweiter", DBNull.Value}, rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub DisplayPropertiesResolveByLayerAndByBlock()
        Dim db As Database = NewDrawing("Anzeige.dwg")
        Dim lyr As LayerTableRecord = AddLayer(db, "Rot", 1)
        lyr.LineWeight = LineWeight.LineWeight050
        Using tr As Transaction = db.TransactionManager.StartTransaction
            lyr.LinetypeObjectId = CType(tr.GetObject(db.LinetypeTableId, OpenMode.ForWrite), LinetypeTable).Add(New LinetypeTableRecord With {.Name = "DASHED"})
            tr.Commit()
        End Using
        Dim byLayer As New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)) With {.Layer = "Rot"}
        Dim byBlock As New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)) With {.Color = Color.FromColorIndex(ColorMethod.ByBlock, 0), .LineWeight = LineWeight.LineWeight025, .Linetype = "Continuous"}
        Dim blk As New BlockReference(New Point3d(0, 0, 0), Append(db, "B", New DBPoint(New Point3d(0, 0, 0)))) With {.Color = Color.FromRgb(0, 0, 255)}
        Append(db, ms, byLayer, byBlock, blk)

        Using tr As Transaction = db.TransactionManager.StartTransaction
            Assert.Equal(1, cMain.GetDispColorFromEnt(tr, New TORTERIOAcadElementExp(byLayer)).ColorIndex)
            ' This line lies in model space, not in block B; its enclosing reference comes only
            ' from the last constructor argument, and its ByBlock color is expected to resolve to
            ' that reference's blue.
            Dim piece As New TORTERIOAcadElementExp(byBlock, Nothing, Nothing, "", "", Nothing, New TORTERIOAcadElementExp(blk))
            Assert.Equal(255, cMain.GetDispColorFromEnt(tr, piece).ColorValue.B)
            Assert.Equal(LineWeight.LineWeight050, cMain.GetDispLinewidthFromEnt(tr, byLayer))
            Assert.Equal(LineWeight.LineWeight025, cMain.GetDispLinewidthFromEnt(tr, byBlock))
            Assert.Equal("DASHED", cMain.GetDispLinetypeFromEnt(tr, byLayer))
            Assert.Equal("Continuous", cMain.GetDispLinetypeFromEnt(tr, byBlock))
        End Using
    End Sub

    ''' <summary>A 1-based array as COM hands it out, with size and an indexer.</summary>
    Public Class OneBasedArray
        Public ReadOnly Property size As Integer = 2
        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return i + 2
            End Get
        End Property
    End Class

    <Fact>
    Public Sub orAR2txt_JoinsOneBasedValues()
        Assert.Equal("3;4;", cMain.orAR2txt(New OneBasedArray))
    End Sub

    <Fact>
    Public Sub testConndata_ChecksTheCredentials()
        ' ORAC is the data source and FLTEST the user; only the password differs between the two
        ' calls.
        NewDrawing("Verbindung.dwg")
        Assert.True(cMain.testConndata("ORAC", "FLTEST", Pwd))
        Assert.False(cMain.testConndata("ORAC", "FLTEST", "falsch"))
    End Sub
End Class
