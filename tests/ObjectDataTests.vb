''' <summary>
''' Tests the QuavaVan object data calls. Tables are defined from DataTables and records are
''' attached to squares on layer P. Records are then read back as Records, as rows or as values per
''' entity, and tables are copied and removed. Records are written inside explicit transactions that
''' commit before values are read back through ModelSpace.
''' </summary>
Public Class ObjectDataTests
    Inherits DrawingTest

    ''' <summary>
    ''' A new DataTable is built on each call because the tests add columns and rows to it. Its
    ''' name, PARCELS, becomes the object data table name that createMapODTable returns.
    ''' </summary>
    Private Function ParcelTable() As DataTable
        ParcelTable = New DataTable("PARCELS")
        ParcelTable.Columns.Add("ID", GetType(Integer))
        ParcelTable.Columns.Add("NAME", GetType(String))
        ParcelTable.Columns.Add("AREA", GetType(Double))
    End Function

    Private Function Project() As Autodesk.Gis.Map.Project.ProjectModel
        Return TORTERIO.QuavaVan.getMapProjActive()
    End Function

    ''' <summary>Defines PARCELS and attaches (id, name, area) to a new square for each row given.</summary>
    Private Function ParcelsWithRecords(ParamArray rows As Object()()) As List(Of ObjectId)
        Assert.Equal("PARCELS", TORTERIO.QuavaVan.createMapODTable(ParcelTable(), 10))
        ParcelsWithRecords = New List(Of ObjectId)
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            For Each row As Object() In rows
                ' Size-10 squares are placed side by side at x = 0, 10, 20 and so on. All records
                ' share one transaction, which commits only after every row is written.
                Dim id As ObjectId = AddSquare("P", ParcelsWithRecords.Count * 10, 0, 10)
                Assert.True(TORTERIO.QuavaVan.setMapODRecords2(tr, Doc.Database, tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), "PARCELS", row))
                ParcelsWithRecords.Add(id)
            Next
            tr.Commit()
        End Using
    End Function

    <Fact>
    Public Sub TableAndFieldNames()
        Assert.Null(TORTERIO.QuavaVan.getMapODTableNames())
        TORTERIO.QuavaVan.createMapODTable(ParcelTable(), 10)
        Assert.Equal({"PARCELS"}, TORTERIO.QuavaVan.getMapODTableNames().Cast(Of String))
        Assert.Equal({"ID", "NAME", "AREA"}, TORTERIO.QuavaVan.getMapODTableFieldNames("PARCELS").Cast(Of String))
        Assert.Empty(TORTERIO.QuavaVan.getMapODTableFieldNames("NOPE"))
    End Sub

    <Fact>
    Public Sub SetRecords2AndReadThemBackAsRows()
        ' AREA is given as the string "3,75" and read back as the double 3.75. The second row
        ' leaves NAME and AREA as Nothing.
        Dim ids As List(Of ObjectId) = ParcelsWithRecords({7, "North", "3,75"}, {8, Nothing, Nothing})
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim records As Autodesk.Gis.Map.ObjectData.Records = TORTERIO.QuavaVan.getMapODRecords(Project(), tr.GetObject(ids(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead))
            Assert.Equal(1, records.Count)
            Assert.Equal(7, records(0)(0).Int32Value)
            Assert.Equal("North", records(0)(1).StrValue)
            Assert.Equal(3.75, records(0)(2).DoubleValue)
            ' There is one row per entity and field, so two entities with three fields give six
            ' rows. Row 3 is the second entity's ID field: handle in hex, table, field, value text
            ' and field type.
            Dim all As DataTable = TORTERIO.QuavaVan.getMapODRecordsAllModSpEnts(tr, Doc, "OD")
            Assert.Equal(6, all.Rows.Count)
            Assert.Equal({Hex(ids(1).Handle.Value), "PARCELS", "ID", "8", "map_int"}, all.Rows(3).ItemArray.Cast(Of String))
            ' A field set to Nothing reads back as an empty string.
            Assert.Equal("", all.Rows(4)("ODFieldValStr"))
            Dim oneEnt As DataTable = Nothing
            ' This overload fills the ByRef table with one row per field of the entity, which is
            ' three here. A square without records gives Nothing.
            Assert.True(TORTERIO.QuavaVan.getMapODRecords(Project(), tr.GetObject(ids(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), oneEnt, "ONE"))
            Assert.Equal(3, oneEnt.Rows.Count)
            Assert.Null(TORTERIO.QuavaVan.getMapODRecords(Project(), tr.GetObject(AddSquare("P", 50, 0, 1), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)))
        End Using
    End Sub

    <Fact>
    Public Sub SetRecordsFromDataTableRows()
        TORTERIO.QuavaVan.createMapODTable(ParcelTable(), 10)
        Dim id As ObjectId = AddSquare("P", 0, 0, 10)
        Dim rows As DataTable = ParcelTable()
        ' HANDLE is not an object data field. It is passed to setMapODRecords as the key column
        ' that names the target entity by handle.
        rows.Columns.Add("HANDLE", GetType(String))
        rows.Rows.Add(3, "South", 12.5, "&H" & Hex(id.Handle.Value))
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Assert.True(TORTERIO.QuavaVan.setMapODRecords(tr, Doc.Database, rows, "HANDLE", 10))
            rows.Rows(0)("HANDLE") = Hex(id.Handle.Value) & "X"
            Assert.False(TORTERIO.QuavaVan.setMapODRecords(tr, Doc.Database, rows, "HANDLE", 10))
            tr.Commit()
        End Using
        ' Values are keyed by ObjectId. A missing field or table gives Nothing rather than an
        ' empty dictionary.
        Dim values As Dictionary(Of ObjectId, Object) = TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "PARCELS", "AREA")
        Assert.Equal(12.5, values(id))
        Assert.Equal("South", TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "PARCELS", "NAME")(id))
        Assert.Null(TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "PARCELS", "NOFIELD"))
        Assert.Null(TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "NOTABLE", "AREA"))
    End Sub

    <Fact>
    Public Sub Records2IntoDataSetTable()
        Dim ids As List(Of ObjectId) = ParcelsWithRecords({1, "A", 2.5})
        Dim ds As New DataSet
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim ent As Entity = tr.GetObject(ids(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            ' Each successful call appends one row to the DataSet's PARCELS table, so two calls
            ' give two rows. A plain string given in place of a project is refused.
            Assert.True(TORTERIO.QuavaVan.getMapODRecords2(Project(), ent, ds, "PARCELS"))
            Assert.True(TORTERIO.QuavaVan.getMapODRecords2(TORTERIO.QuavaVan.getMapProjActiveExternal(), ent, ds, "PARCELS"))
            Assert.False(TORTERIO.QuavaVan.getMapODRecords2(CObj("not a project"), ent, ds, "PARCELS"))
        End Using
        Dim row As DataRow = ds.Tables("PARCELS").Rows(1)
        Assert.Equal(2, ds.Tables("PARCELS").Rows.Count)
        ' Entity data comes before the fields: perimeter 40 and area 100 from the 10 by 10 square,
        ' and not an island. The values are compared as invariant-culture text.
        Assert.Equal({Hex(ids(0).Handle.Value), "40", "100", "False", "1", "A", "2.5"},
                     {row("EntHandle"), row("EntLen"), row("EntArea"), row("EntIsIsland"), row("ID"), row("NAME"), row("AREA")}.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub CreateTableMapsColumnsToFields()
        Dim tb As New DataTable("T")
        tb.Columns.Add("COUNT", GetType(Long))
        tb.Columns.Add("ROAD|NAME", GetType(String))
        tb.Columns.Add("LENGTH", GetType(Double))
        tb.Columns.Add("BUILT", GetType(Date))
        tb.Columns.Add("OOCSubObj||||1", GetType(Integer))
        tb.Columns.Add("OOCSubObj||||2", GetType(Integer))
        tb.Columns.Add("ROAD|NAME2", GetType(String))
        Dim old As New DataTable("T")
        old.Columns.Add("OLD", GetType(String))
        TORTERIO.QuavaVan.createMapODTable(old, 8)
        Assert.Equal("T", TORTERIO.QuavaVan.createMapODTable(tb, 8))
        Dim defs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = Project().ODTables("T").FieldDefinitions
        ' Fields keep column order, "|" becomes "_" and names are cut to 8 characters. Long maps
        ' to map_int, Double to map_real, and String and Date to map_char. The two OOCSubObj
        ' columns become one SubObjTEXT field, and ROAD|NAME2, which would also shorten to
        ' ROAD_NAM, is left out. The field OLD from the earlier T is absent.
        Assert.Equal({"COUNT:map_int", "ROAD_NAM:map_char", "LENGTH:map_real", "BUILT:map_char", "SubObjTEXT:map_char"},
                     Enumerable.Range(0, defs.Count).Select(Function(i) defs(i).Name & ":" & defs(i).Type.ToString))
        ' A table without columns gives an empty name, and T is no longer defined afterwards.
        Assert.Equal("", TORTERIO.QuavaVan.createMapODTable(New DataTable("T"), 8))
        Assert.False(Project().ODTables.IsTableDefined("T"))
    End Sub

    <Fact>
    Public Sub CreateTable2FromFieldRows()
        Dim names As String() = {"NAME", "TYPE", "LEN", "POS"}
        Dim tb As New DataTable("F")
        For Each n As String In names
            tb.Columns.Add(n, If(n = "POS", GetType(Integer), GetType(String)))
        Next
        tb.Rows.Add("WIDTH", "System.Double", "8", 3)
        tb.Rows.Add("LANES", "System.Int32", "4", 2)
        tb.Rows.Add("NAME", "String", "30", 1)
        tb.Rows.Add("COST", "System.Decimal", "8", 4)
        tb.Rows.Add("DESCRIPTION_LONG", "String", "50", 5)
        tb.Rows.Add("DESCRIPTION_SHORT", "String", "20", 6)
        ' Each row of tb describes one field, and names gives the columns holding name, type,
        ' length and position. Fields are ordered by POS and cut to 10 characters, so
        ' DESCRIPTION_SHORT collides with DESCRIPTIO and is left out. Decimal maps to map_char.
        Assert.Equal("F", TORTERIO.QuavaVan.createMapODTable2(tb, 10, names))
        Dim defs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = Project().ODTables("F").FieldDefinitions
        Assert.Equal({"NAME:map_char", "LANES:map_int", "WIDTH:map_real", "COST:map_char", "DESCRIPTIO:map_char"},
                     Enumerable.Range(0, defs.Count).Select(Function(i) defs(i).Name & ":" & defs(i).Type.ToString))
        ' A clone has no rows, so no fields are defined and the name is empty.
        Assert.Equal("", TORTERIO.QuavaVan.createMapODTable2(tb.Clone, 10, names))
    End Sub

    <Fact>
    Public Sub CopyTableStructureAndContent()
        Dim ids As List(Of ObjectId) = ParcelsWithRecords({1, "A", 1.5}, {2, "B", 2.5})
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' The second square gets a second PARCELS record, so it now has two records.
            TORTERIO.QuavaVan.setMapODRecords2(tr, Doc.Database, tr.GetObject(ids(1), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), "PARCELS", {3, "C", 0})
            tr.Commit()
        End Using
        ' Without the overwrite flag an existing target is refused, and with the flag the copy
        ' succeeds. An unknown source fails even with the flag.
        Assert.True(TORTERIO.QuavaVan.copyTableStructure("PARCELS", "COPY", False))
        Assert.Equal("PARCELS Kopie", Project().ODTables("COPY").Description)
        Assert.False(TORTERIO.QuavaVan.copyTableStructure("PARCELS", "COPY", False))
        Assert.True(TORTERIO.QuavaVan.copyTableStructure("PARCELS", "COPY", True))
        Assert.False(TORTERIO.QuavaVan.copyTableStructure("NOPE", "COPY2", True))
        ' Only the first square lands in COPY. The square with two records is skipped, with the
        ' message checked below.
        Assert.True(TORTERIO.QuavaVan.copyTableContent(Doc.Database, "PARCELS", "COPY"))
        Dim copied As Dictionary(Of ObjectId, Object) = TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "COPY", "NAME")
        Assert.Equal({ids(0)}, copied.Keys)
        Assert.Equal("A", copied(ids(0)))
        Assert.Contains("mehr als einen Objektdatenrecord", LastMessage())
        Assert.False(TORTERIO.QuavaVan.copyTableContent(Doc.Database, "PARCELS", "NOPE"))
    End Sub

    <Fact>
    Public Sub RemoveTable()
        Dim ids As List(Of ObjectId) = ParcelsWithRecords({1, "A", 1.5})
        ' After removal the names list is Nothing and the square has no records. Removing the
        ' missing table again still returns True.
        Assert.True(TORTERIO.QuavaVan.removeMapODTable("PARCELS"))
        Assert.Null(TORTERIO.QuavaVan.getMapODTableNames())
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Assert.Null(TORTERIO.QuavaVan.getMapODRecords(Project(), tr.GetObject(ids(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)))
        End Using
        Assert.True(TORTERIO.QuavaVan.removeMapODTable("PARCELS"))
    End Sub
End Class
