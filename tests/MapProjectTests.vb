''' <summary>
''' Checks that getMapProjActive and getMapProjActiveExternal return the same project. After
''' disposeMapProjActiveExternal, the old project throws ObjectDisposedException and
''' getMapProjActive builds a new project that has no tables.
''' </summary>
Public Class MapProjectTests
    Inherits DrawingTest

    <Fact>
    Public Sub ActiveProjectFollowsTheDrawingAndIsDisposed()
        Dim proj As Autodesk.Gis.Map.Project.ProjectModel = TORTERIO.QuavaVan.getMapProjActive()
        Assert.NotNull(proj)
        Assert.Same(proj, TORTERIO.QuavaVan.getMapProjActiveExternal())
        Assert.True(TORTERIO.QuavaVan.disposeMapProjActiveExternal())
        Assert.Throws(Of ObjectDisposedException)(Function() proj.ODTables)
        Dim proj2 As Autodesk.Gis.Map.Project.ProjectModel = TORTERIO.QuavaVan.getMapProjActive()
        Assert.NotSame(proj, proj2)
        Assert.Equal(0, proj2.ODTables.TablesCount)
    End Sub
End Class
