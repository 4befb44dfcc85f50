''' <summary>
''' Does the host's part: takes the active drawing, draws two adjacent squares as lines on layer
''' PARCELS and a point, calls QuavaVan and prints what it returns.
''' </summary>
Public Module Program
    Public Sub Main()
        Dim Doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Layers As LayerTable = tr.GetObject(Doc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            ' Creates layer PARCELS with default settings, so the entities below can be placed on
            ' it and later selected by that layer name.
            Layers.Add(New LayerTableRecord With {.Name = "PARCELS"})
            Dim ModSp As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Doc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            ' Each array holds x1, y1, x2, y2 of one line. The first four lines outline a 20 by 10
            ' rectangle from (0,0) to (20,10). The fifth splits it at x = 10 into two 10 by 10
            ' squares.
            For Each xy As Double() In New Double()() {New Double() {0, 0, 20, 0}, New Double() {20, 0, 20, 10}, New Double() {20, 10, 0, 10}, New Double() {0, 10, 0, 0}, New Double() {10, 0, 10, 10}}
                ModSp.AppendEntity(New Line(New Point3d(xy(0), xy(1), 0), New Point3d(xy(2), xy(3), 0)) With {.Layer = "PARCELS"})
            Next
            ' The point at (5,5) lies inside the left square.
            ModSp.AppendEntity(New DBPoint(New Point3d(5, 5, 0)) With {.Layer = "PARCELS"})
            ' Without Commit, disposing the transaction would take back the layer and all six
            ' entities.
            tr.Commit()
        End Using

        Dim Proj As Autodesk.Gis.Map.Project.ProjectModel = TORTERIO.QuavaVan.getMapProjActive()
        Console.WriteLine("getMapProjActive: " & If(Proj Is Nothing, "Nothing", Proj.GetType.Name))
        Console.WriteLine("disposeMapProjActiveExternal: " & TORTERIO.QuavaVan.disposeMapProjActiveExternal())

        ' The fifth argument, CLOSED, is the layer searched further down for the entity that gets
        ' object data.
        Console.WriteLine("createClosedPoly: " & TORTERIO.QuavaVan.createClosedPoly(Doc, "PARCELS", "EDGES", "TMP", "CLOSED", False))
        ' Only model space is searched, because ModelSpaceOnly is True. The result is Nothing when
        ' no entity lies on PARCELS.
        Dim SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Doc.Editor, "PARCELS", True, False, Nothing)
        Console.WriteLine("MapTopoCreate: " & TORTERIO.QuavaVan.MapTopoCreate(Doc, SelSet, Nothing, SelSet, "PARCELTOPO", False, 0))
        Dim Geoms As List(Of TORTERIO.TORTERIOGisGeom.GisGeomBase) = Nothing
        Dim Attributes As DataTable = Nothing
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' Geoms and Attributes come back filled through ByRef parameters. No Commit follows.
            TORTERIO.QuavaVan.getMapTopologyGeometry(tr, "PARCELTOPO", Geoms, Attributes)
        End Using
        For i As Integer = 0 To Geoms.Count - 1
            ' Every geometry is cast to GisPolygon, and row i of Attributes is read as belonging
            ' to geometry i. The outer ring's points are printed as x,y pairs.
            Dim Outer As TORTERIO.TORTERIOGisGeom.GisPolylineItem = CType(Geoms(i), TORTERIO.TORTERIOGisGeom.GisPolygon).OuterRing
            Console.WriteLine("  polygon " & Attributes.Rows(i)("ID") & ": " & String.Join(" ", Outer.Points.Cast(Of Point3d).Select(Function(p) p.X & "," & p.Y)))
        Next

        ' The name PARCELDATA is used again when a record is attached and when the shapefile is
        ' written. The column order NR, OWNER is the order of the values passed below.
        Dim Fields As New DataTable("PARCELDATA")
        Fields.Columns.Add("NR", GetType(Integer))
        Fields.Columns.Add("OWNER", GetType(String))
        Console.WriteLine("createMapODTable: " & TORTERIO.QuavaVan.createMapODTable(Fields, 10))
        ' GetObjectIds(0) takes the first entity found on layer CLOSED.
        Dim Closed As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Doc.Editor, "CLOSED", True, False, Nothing).GetObjectIds(0)
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = tr.GetObject(Closed, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            ' The values follow the column order of Fields: NR gets 1 and OWNER gets the text.
            Console.WriteLine("setMapODRecords2: " & TORTERIO.QuavaVan.setMapODRecords2(tr, Doc.Database, Ent, "PARCELDATA", {1, "Anna"}))
            For Each Row As DataRow In TORTERIO.QuavaVan.getMapODRecordsAllModSpEnts(tr, Doc, "OD").Rows
                Console.WriteLine("  " & String.Join(" | ", Row.ItemArray))
            Next
            tr.Commit()
        End Using

        ' The shapefile goes to the user's temp folder under a fixed name, so every run reuses the
        ' same path.
        Dim ShapeFile As String = IO.Path.Combine(IO.Path.GetTempPath, "torterio-example.shp")
        Console.WriteLine("createShape: " & TORTERIO.QuavaVan.createShape(ShapeFile, "CLOSED", 3, "PARCELDATA", 10, True))
        Console.WriteLine("importShape: " & TORTERIO.QuavaVan.importShape(ShapeFile, "IMPORTED", "PARCELS_IN"))
    End Sub
End Module
