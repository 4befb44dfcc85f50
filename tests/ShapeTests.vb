''' <summary>
''' Tests shapefile export and import through QuavaVan against a drawing built by DrawParcels.
''' DrawParcels creates a PARCELS object-data table, attaches one record to each of two squares on
''' layer P and adds an open polyline. The export test reads the written files back with
''' NetTopologySuite and then imports them into a new layer and table. Each test instance gets its
''' own temporary directory from the field initializer, and Dispose deletes it recursively.
''' </summary>
Public Class ShapeTests
    Inherits DrawingTest
    Implements IDisposable

    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "torterio-" & Guid.NewGuid.ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Two closed squares with PARCELS records and an open line on layer P.</summary>
    Private Sub DrawParcels()
        Dim tb As New DataTable("PARCELS")
        tb.Columns.Add("PARCEL_NUMBER", GetType(Integer))
        tb.Columns.Add("OWNER", GetType(String))
        tb.Columns.Add("AREA", GetType(Double))
        ' The table must exist before setMapODRecords2 can attach records to it, and the call is
        ' expected to return the table name.
        Assert.Equal("PARCELS", TORTERIO.QuavaVan.createMapODTable(tb, 20))
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' The first two values are the square's x position and side length. The rest follow
            ' the column order, so the squares have areas 100 and 25 while AREA stores 100.5 and
            ' 25.
            For Each rec As Object() In {New Object() {0, 10, 1, "Anna", 100.5}, New Object() {20, 5, 2, "Bert", 25.0}}
                Dim ent As Entity = tr.GetObject(AddSquare("P", rec(0), 0, rec(1)), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                Assert.True(TORTERIO.QuavaVan.setMapODRecords2(tr, Doc.Database, ent, "PARCELS", rec.Skip(2).ToArray))
            Next
            ' Without Commit the records attached in this transaction would be discarded when it
            ' is disposed.
            tr.Commit()
        End Using
        AddPolyline("P", False, 0, 50, 10, 50)
    End Sub

    <Fact>
    Public Sub ExportPolygonsAndImportThemBack()
        DrawParcels()
        Dim file As String = IO.Path.Combine(Dir, "parcels")
        Assert.Equal(2, TORTERIO.QuavaVan.createShape(file, "P", 3, "PARCELS", 10, False))
        Assert.True({".shp", ".shx", ".dbf"}.All(Function(ext) IO.File.Exists(file & ext)))
        Dim features = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(file & ".shp")
        ' dBase field names hold at most ten characters, so PARCEL_NUMBER comes back as
        ' PARCEL_NUM.
        Assert.Equal({"PARCEL_NUM", "OWNER", "AREA"}, features(0).Attributes.GetNames)
        ' The stored AREA attribute and the computed geometry area are checked side by side, e.g.
        ' Anna gives 100.5 and 100. The invariant culture keeps the decimal point independent of
        ' the machine locale.
        Assert.Equal({"1 Anna 100.5 100", "2 Bert 25 25"}, features.Select(Function(f) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", f.Attributes("PARCEL_NUM"), f.Attributes("OWNER"), f.Attributes("AREA"), f.Geometry.Area)))

        Assert.Equal(2, TORTERIO.QuavaVan.importShape(file, "IMPORTED", "PARCELS_IN"))
        Dim imported As List(Of Entity) = Entities("IMPORTED")
        Assert.Equal({100.0, 25.0}, imported.Cast(Of Polyline).Select(Function(p) p.Area))
        ' The imported table keeps the truncated field names from the DBF, not the original column
        ' names.
        Assert.Equal({"PARCEL_NUM", "OWNER", "AREA"}, TORTERIO.QuavaVan.getMapODTableFieldNames("PARCELS_IN").Cast(Of String))
        Dim owners As Dictionary(Of ObjectId, Object) = TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "PARCELS_IN", "OWNER")
        Assert.Equal({"Anna", "Bert"}, imported.Select(Function(e) owners(e.ObjectId)))
    End Sub

    <Fact>
    Public Sub ExistingFilesMissingTableAndMissingFile()
        DrawParcels()
        Dim file As String = IO.Path.Combine(Dir, "parcels.shp")
        IO.File.WriteAllText(file, "old")
        IO.File.WriteAllText(IO.Path.ChangeExtension(file, ".prj"), "old")
        ' The files are stale and the overwrite flag is False, so the export returns -1 and leaves
        ' the existing .shp unchanged.
        Assert.Equal(-1, TORTERIO.QuavaVan.createShape(file, "P", 3, "PARCELS", 10, False))
        Assert.Equal("old", IO.File.ReadAllText(file))
        ' With overwrite on, export still writes both squares even though no table is given, and
        ' the stale .prj is removed.
        Assert.Equal(2, TORTERIO.QuavaVan.createShape(file, "P", 3, "", 10, True))
        Assert.False(IO.File.Exists(IO.Path.ChangeExtension(file, ".prj")))
        Assert.Equal(2, TORTERIO.QuavaVan.createShape(file, "P", 3, "NOPE", 10, True))
        ' With an empty layer argument and shape type 2 the count becomes three, matching the
        ' three entities DrawParcels draws.
        Assert.Equal(3, TORTERIO.QuavaVan.createShape(file, "", 2, "PARCELS", 10, True))
        Assert.Equal(-1, TORTERIO.QuavaVan.importShape(IO.Path.Combine(Dir, "missing"), "IMPORTED", "T"))
        Assert.StartsWith("Fehler bei Import von ShapeFile", LastMessage())
    End Sub
End Class
