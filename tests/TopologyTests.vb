''' <summary>
''' Tests topology functions of QuavaVan: building closed polylines from lines, creating, listing
''' and deleting named topologies, reading their geometry and attributes, and overlaying two polygon
''' topologies. The helpers feed each other. DrawTwoSquares or PolygonTopology draw input, and
''' Selection picks it by layer for MapTopoCreate. Geometry then reads a topology back inside a
''' transaction that is never committed. Area recomputes ring areas independently, so results are
''' checked against plain numbers rather than against the library's own area values.
''' </summary>
Public Class TopologyTests
    Inherits DrawingTest

    ''' <summary>Two adjacent 10 x 10 squares drawn as seven lines on layer L.</summary>
    Private Sub DrawTwoSquares()
        ' The outer edges are split at x = 10, so the shared middle edge meets them at nodes. The
        ' seven lines then enclose two 10 x 10 faces.
        For Each xy As Double() In {New Double() {0, 0, 10, 0}, New Double() {10, 0, 20, 0}, New Double() {20, 0, 20, 10}, New Double() {20, 10, 10, 10},
                                    New Double() {10, 10, 0, 10}, New Double() {0, 10, 0, 0}, New Double() {10, 0, 10, 10}}
            AddEntity(New Line(New Point3d(xy(0), xy(1), 0), New Point3d(xy(2), xy(3), 0)), "L")
        Next
    End Sub

    Private Function Selection(layer As String) As Autodesk.AutoCAD.EditorInput.SelectionSet
        Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Doc.Editor, layer, True, False, Nothing)
    End Function

    Private Function PolygonTopology(name As String, layer As String, ParamArray squares As Double()()) As Boolean
        For Each sq As Double() In squares
            AddSquare(layer, sq(0), sq(1), sq(2))
        Next
        ' The final argument 0 builds a polygon topology. Elsewhere 1 with lines yields one
        ' polyline per line, and 2 yields point geometry.
        Return TORTERIO.QuavaVan.MapTopoCreate(Doc, Selection(layer), Nothing, Nothing, name, False, 0)
    End Function

    Private Shared Function Area(ring As TORTERIO.TORTERIOGisGeom.GisPolylineItem) As Double
        Dim pts As List(Of Point3d) = ring.Points.ToList
        ' Uses the shoelace formula, wrapping the last vertex to the first with Mod; the absolute
        ' value makes ring orientation irrelevant. For example (0,0),(30,0),(30,30),(0,30) gives
        ' terms 0+900+900+0 = 1800, halved to 900. A repeated closing vertex adds a zero term.
        Return Math.Abs(Enumerable.Range(0, pts.Count).Sum(Function(i) pts(i).X * pts((i + 1) Mod pts.Count).Y - pts((i + 1) Mod pts.Count).X * pts(i).Y) / 2)
    End Function

    Private Function Geometry(name As String, ByRef attributes As DataTable) As List(Of TORTERIO.TORTERIOGisGeom.GisGeomBase)
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' The function's own return variable is handed to the call to be filled along with
            ' attributes, and that result is what Geometry returns.
            Assert.True(TORTERIO.QuavaVan.getMapTopologyGeometry(tr, name, Geometry, attributes))
        End Using
    End Function

    <Fact>
    Public Sub CreateClosedPolyByLayerAndBySelection()
        DrawTwoSquares()
        Assert.True(TORTERIO.QuavaVan.createClosedPoly(Doc, "L", "TOPOEDGES", "TMP", "CLOSED", False))
        Dim closed As List(Of Entity) = Entities("CLOSED")
        Assert.Equal({100.0, 100.0}, closed.Cast(Of Polyline).Select(Function(p) Math.Round(p.Area, 6)))
        Assert.True(closed.Cast(Of Polyline).All(Function(p) p.Closed))
        ' No topology names remain afterwards, so the intermediate topology named by the helper
        ' arguments does not outlive the call.
        Assert.Null(TORTERIO.QuavaVan.getMapTopoNames())
        Assert.True(TORTERIO.QuavaVan.createClosedPoly(Doc, Selection("L"), "TOPOEDGES", "TMP", "CLOSED2", True))
        Assert.Equal(2, Entities("CLOSED2").Count)
        ' A layer with no entities makes the call return False.
        Assert.False(TORTERIO.QuavaVan.createClosedPoly(Doc, "EMPTY", "TOPOEDGES", "TMP", "CLOSED3", False))
    End Sub

    <Fact>
    Public Sub CreateExistsNamesAndDelete()
        DrawTwoSquares()
        ' The point at (5,5) lies inside the left square and is passed as a label selection.
        Dim label As ObjectId = AddEntity(New DBPoint(New Point3d(5, 5, 0)), "LABEL")
        Assert.True(TORTERIO.QuavaVan.MapTopoCreate(Doc, Selection("L"), Nothing, Selection("LABEL"), "PARCELS", True, 0))
        Dim ids As New ObjectIdCollection(Selection("L").GetObjectIds)
        ' The 22-character name is stored as its last 16 characters, _LONG_NAME_ROADS, which is
        ' why the full name is not found below.
        Assert.True(TORTERIO.QuavaVan.MapTopoCreate(Doc, ids, Nothing, Nothing, "A_VERY_LONG_NAME_ROADS", False, 1))
        Assert.True(TORTERIO.QuavaVan.MapTopoExists("PARCELS"))
        Assert.True(TORTERIO.QuavaVan.MapTopoExists("_LONG_NAME_ROADS"))
        Assert.False(TORTERIO.QuavaVan.MapTopoExists("A_VERY_LONG_NAME_ROADS"))
        Assert.Equal({"PARCELS", "_LONG_NAME_ROADS"}, TORTERIO.QuavaVan.getMapTopoNames().Cast(Of String))
        Dim attributes As DataTable = Nothing
        Assert.Equal(7, Geometry("_LONG_NAME_ROADS", attributes).OfType(Of TORTERIO.TORTERIOGisGeom.GisPolyline).Count)
        ' The label point's ObjectId appears as a key in the TPMID_PARCELS table's ID values.
        Assert.Contains(label, TORTERIO.QuavaVan.getMapODRecordsValue(ModelSpace(), "TPMID_PARCELS", "ID").Keys)
        Dim created As Integer = Entities("0").Count
        Assert.True(TORTERIO.QuavaVan.MapTopoDelete("PARCELS", True, True))
        Assert.False(TORTERIO.QuavaVan.MapTopoExists("PARCELS"))
        ' Deleting PARCELS with both flags removes eight entities from layer 0, while the source
        ' lines and the label stay. A second delete of the same name returns False.
        Assert.Equal(created - 8, Entities("0").Count)
        Assert.Single(Entities("LABEL"))
        Assert.Equal(7, Entities("L").Count)
        Assert.False(TORTERIO.QuavaVan.MapTopoDelete("PARCELS", True, True))
        Assert.False(TORTERIO.QuavaVan.MapTopoCreate(Doc, New ObjectIdCollection, Nothing, Nothing, "NONE", False, 0))
    End Sub

    <Fact>
    Public Sub PolygonGeometryWithHoleAndPointGeometry()
        ' The 10 x 10 square sits entirely inside the 30 x 30 square. This yields two polygons,
        ' one of them an outer ring of area 900 with a single hole of area 100.
        Assert.True(PolygonTopology("HOLE", "H", {0, 0, 30}, {10, 10, 10}))
        Dim attributes As DataTable = Nothing
        Dim polygons As List(Of TORTERIO.TORTERIOGisGeom.GisPolygon) = Geometry("HOLE", attributes).Cast(Of TORTERIO.TORTERIOGisGeom.GisPolygon).ToList
        Dim outer As TORTERIO.TORTERIOGisGeom.GisPolygon = polygons.Single(Function(p) p.InnerRings.Count = 1)
        Assert.Equal(900, Area(outer.OuterRing), 6)
        Assert.Equal(100, Area(outer.InnerRings(0)), 6)
        Assert.Equal(2, attributes.Rows.Count)
        Assert.Equal({"1", "2"}, attributes.Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
        AddEntity(New DBPoint(New Point3d(1, 2, 0)), "PT")
        AddEntity(New DBPoint(New Point3d(3, 4, 0)), "PT")
        Assert.True(TORTERIO.QuavaVan.MapTopoCreate(Doc, Nothing, Selection("PT"), Nothing, "POINTS", False, 2))
        attributes = Nothing
        Dim last As Point3d = Geometry("POINTS", attributes).Cast(Of TORTERIO.TORTERIOGisGeom.GisPoint).Last.Point
        ' The last point returned is the last one drawn, (3,4), so point order follows creation
        ' order.
        Assert.Equal({3.0, 4.0}, {last.X, last.Y})
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Assert.False(TORTERIO.QuavaVan.getMapTopologyGeometry(tr, "MISSING", Nothing, Nothing))
        End Using
        Assert.Equal("Topology does not exist 'MISSING'.", LastMessage())
    End Sub

    <Fact>
    Public Sub OverlaysOfTwoPolygonTopologies()
        Assert.True(PolygonTopology("A", "LA", {0, 0, 10}))
        Assert.True(PolygonTopology("B", "LB", {5, 5, 10}))
        ' A covers (0,0)-(10,10) and B covers (5,5)-(15,15), so they overlap in 5 x 5 = 25 and
        ' each keeps 75 of its own. Each entry is area:A/B with 1 where that input covers the
        ' piece and 0 where it does not. CLIP keeps only the shared piece, while UNION also keeps
        ' B's remainder.
        Dim expected As New Dictionary(Of String, String) From {{"IDENTITY", "25:1/1 75:1/0"}, {"UNION", "25:1/1 75:0/1 75:1/0"}, {"CLIP", "25:1/1"}}
        Assert.True(TORTERIO.QuavaVan.MapTopoOverlayIdentity(Doc, "A", "B", "IDENTITY"))
        Assert.True(TORTERIO.QuavaVan.MapTopoOverlayUnion(Doc, "A", "B", "UNION"))
        Assert.True(TORTERIO.QuavaVan.MapTopoOverlayClip(Doc, "A", "B", "CLIP"))
        For Each result As String In expected.Keys
            Dim attributes As DataTable = Nothing
            Dim polygons As List(Of TORTERIO.TORTERIOGisGeom.GisPolygon) = Geometry(result, attributes).Cast(Of TORTERIO.TORTERIOGisGeom.GisPolygon).ToList
            ' Polygon i is paired with attribute row i, and the strings are sorted, so only the
            ' pairing matters and not the order of pieces.
            Dim found As String = String.Join(" ", Enumerable.Range(0, polygons.Count).Select(Function(i) Math.Round(Area(polygons(i).OuterRing)) & ":" & attributes.Rows(i)("A") & "/" & attributes.Rows(i)("B")).OrderBy(Function(s) s))
            Assert.Equal(expected(result), found)
            Assert.NotEmpty(Entities(result))
        Next
    End Sub

    <Fact>
    Public Sub OverlayRefusals()
        Assert.True(PolygonTopology("A", "LA", {0, 0, 10}))
        Dim ids As New ObjectIdCollection(Selection("LA").GetObjectIds)
        Assert.True(TORTERIO.QuavaVan.MapTopoCreate(Doc, ids, Nothing, Nothing, "LINES", False, 1))
        ' A result name equal to an existing topology is refused before any overlay is computed.
        Assert.False(TORTERIO.QuavaVan.MapTopoOverlayIdentity(Doc, "A", "A", "A"))
        Assert.Equal("ErgebnisTopologie 'A' existiert bereits", LastMessage())
        Assert.False(TORTERIO.QuavaVan.MapTopoOverlayUnion(Doc, "A", "NOPE", "R"))
        Assert.Equal("Topologie 'NOPE' existiert nicht", LastMessage())
        Assert.False(TORTERIO.QuavaVan.MapTopoOverlayClip(Doc, "NOPE", "A", "R"))
        Assert.Equal("Topologie 'NOPE' existiert nicht", LastMessage())
        ' A line topology is refused as the second input but accepted as the first, as the next
        ' call shows.
        Assert.False(TORTERIO.QuavaVan.MapTopoOverlayClip(Doc, "A", "LINES", "R"))
        Assert.Contains("ist nicht vom Typ 'Polygon/Fläche'", LastMessage())
        Assert.True(TORTERIO.QuavaVan.MapTopoOverlayClip(Doc, "LINES", "A", "R"))
        Assert.False(TORTERIO.QuavaVan.MapTopoExists("B"))
    End Sub
End Class
