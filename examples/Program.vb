''' <summary>
''' Does the host's part: takes the active drawing, draws two adjacent squares as lines on layer
''' PARCELS and a point, calls QuavaVan and prints what it returns.
''' </summary>
Public Module Program
    Public Sub Main()
        Dim Doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Layers As LayerTable = tr.GetObject(Doc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            Layers.Add(New LayerTableRecord With {.Name = "PARCELS"})
            Dim ModSp As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Doc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            For Each xy As Double() In New Double()() {New Double() {0, 0, 20, 0}, New Double() {20, 0, 20, 10}, New Double() {20, 10, 0, 10}, New Double() {0, 10, 0, 0}, New Double() {10, 0, 10, 10}}
                ModSp.AppendEntity(New Line(New Point3d(xy(0), xy(1), 0), New Point3d(xy(2), xy(3), 0)) With {.Layer = "PARCELS"})
            Next
            ModSp.AppendEntity(New DBPoint(New Point3d(5, 5, 0)) With {.Layer = "PARCELS"})
            tr.Commit()
        End Using

        Dim Proj As Autodesk.Gis.Map.Project.ProjectModel = TORTERIO.QuavaVan.getMapProjActive()
        Console.WriteLine("getMapProjActive: " & If(Proj Is Nothing, "Nothing", Proj.GetType.Name))
        Console.WriteLine("disposeMapProjActiveExternal: " & TORTERIO.QuavaVan.disposeMapProjActiveExternal())
    End Sub
End Module
