' Stand-in for the AutoCAD Map 3D API (topologies and overlays), computed with NetTopologySuite.
Imports Autodesk.AutoCAD.DatabaseServices
Imports NetTopologySuite.Geometries

Namespace Autodesk.Gis.Map.Topology
    Public Enum TopologyTypes
        Point = 1
        Linear = 2
        Polygon = 4
    End Enum
    Public Enum CreateOptions
        None = 0
        UndershootThreshold = 1
        SplitAtCrossings = 2
    End Enum
    Public Enum Status
        Closed = 0
        Opened = 1
    End Enum
    Public Enum OpenMode
        Read = 0
        Write = 1
    End Enum
    Public Enum TopologyScope
        Drawing = 0
        Project = 1
    End Enum

    Public Class PointCreationSettings
        Friend ReadOnly Layer As String
        ''' <summary>
        ''' Only the layer is kept, and colour, the create-points flag and the block name are
        ''' ignored, so every created node is a plain point; in Map these settings choose its colour
        ''' and whether a block is inserted.
        ''' </summary>
        Public Sub New(layer As String, color As Integer, createPoints As Boolean, blockName As String)
            Me.Layer = layer
        End Sub
    End Class
    Public Class EntityCreationSettings
        Friend ReadOnly Layer As String
        ''' <summary>
        ''' Only the layer is kept and the colour is ignored, whereas in Map it sets the colour of
        ''' the created edges.
        ''' </summary>
        Public Sub New(layer As String, color As Integer)
            Me.Layer = layer
        End Sub
    End Class
    Public Structure ObjectDataTable
        Public ODTableName As String
        Public ODTableDescription As String
    End Structure

    Public Class Edge
        Public ReadOnly Property Entity As ObjectId
        Friend Sub New(entity As ObjectId)
            Me.Entity = entity
        End Sub
    End Class
    Public Class HalfEdge
        Public ReadOnly Property FullEdge As Edge
        Friend Sub New(edge As Edge)
            FullEdge = edge
        End Sub
    End Class
    Public Class Ring
        Public ReadOnly Property IsExterior As Boolean
        Private ReadOnly pEdges As List(Of HalfEdge)
        Friend Sub New(isExterior As Boolean, edges As List(Of HalfEdge))
            Me.IsExterior = isExterior : pEdges = edges
        End Sub
        Public Function GetEdges() As List(Of HalfEdge)
            Return pEdges
        End Function
    End Class
    Public Class RingCollection
        Inherits List(Of Ring)
    End Class
    Public Class Polygon
        Public ReadOnly Property Entity As ObjectId
        Friend ReadOnly Geometry As NetTopologySuite.Geometries.Polygon
        Private ReadOnly pRings As RingCollection
        Friend Sub New(entity As ObjectId, geometry As NetTopologySuite.Geometries.Polygon, rings As RingCollection)
            Me.Entity = entity : Me.Geometry = geometry : pRings = rings
        End Sub
        Public Function GetBoundary() As RingCollection
            Return pRings
        End Function
    End Class
    Public Class PolygonCollection
        Inherits List(Of Polygon)
    End Class

    Public Class Topologies
        Private ReadOnly pDb As Database
        Private ReadOnly pTopologies As New Dictionary(Of String, TopologyModel)(StringComparer.OrdinalIgnoreCase)
        Friend Sub New(db As Database)
            pDb = db
        End Sub

        Public Sub Create(name As String, geometryIds As ObjectIdCollection, nodeIds As ObjectIdCollection, labelIds As ObjectIdCollection,
                          type As TopologyTypes, options As CreateOptions)
            Create(name, geometryIds, nodeIds, labelIds, type, options, 0)
        End Sub
        ''' <summary>Polygon: the curves noded and polygonized; linear: the curves; point: the node points.</summary>
        Public Sub Create(name As String, geometryIds As ObjectIdCollection, nodeIds As ObjectIdCollection, labelIds As ObjectIdCollection,
                          type As TopologyTypes, options As CreateOptions, tolerance As Double)
            If Exists(name) Then Throw New MapException("Topology '" & name & "' exists")
            Dim topo As New TopologyModel(pDb, name, type)
            Select Case type
                Case TopologyTypes.Polygon
                    Dim lines As List(Of Geometry) = geometryIds.Select(Function(id) id.Obj).OfType(Of Curve).Select(Function(c) CType(TopologyModel.ToLineString(c), Geometry)).ToList
                    Dim labels As List(Of DBPoint) = labelIds.Select(Function(id) id.Obj).OfType(Of DBPoint).ToList
                    topo.BuildPolygons(lines, labels, CType(pDb.Clayer.Obj, LayerTableRecord).Name, Nothing)
                Case TopologyTypes.Linear
                    topo.Entities.AddRange(geometryIds.Where(Function(id) TypeOf id.Obj Is Curve))
                Case TopologyTypes.Point
                    topo.Entities.AddRange(nodeIds.Where(Function(id) TypeOf id.Obj Is DBPoint))
            End Select
            If topo.Polygons.Count = 0 AndAlso topo.Entities.Count = 0 Then Throw New MapException("No topology can be formed from the objects given")
            Add(topo)
        End Sub

        ''' <summary>Registers the topology and, as Map does, defines its TPMID_ table with the element numbers.</summary>
        Friend Sub Add(topo As TopologyModel)
            pTopologies(topo.Name) = topo
            topo.WriteElementTable("TPMID_" & topo.Name, {"ID"}, Function(i) {i + 1})
        End Sub

        Public Function Exists(name As String) As Boolean
            Return pTopologies.ContainsKey(name)
        End Function
        ''' <summary>
        ''' The scope is ignored and only this drawing's topologies are searched, while in Map the
        ''' scope chooses where the name is looked for.
        ''' </summary>
        Public Function Exists(name As String, scope As TopologyScope) As Boolean
            Return Exists(name)
        End Function
        Public Function Item(name As String) As TopologyModel
            If Not Exists(name) Then Throw New MapException("Topology '" & name & "' does not exist")
            Return pTopologies(name)
        End Function
        Public Sub Delete(name As String, deleteGeometry As Boolean)
            Dim topo As TopologyModel = Item(name)
            pTopologies.Remove(name)
            If pDb.ODTables.IsTableDefined("TPMID_" & name) Then pDb.ODTables.RemoveTable("TPMID_" & name)
            If deleteGeometry Then topo.Created.ForEach(Sub(id) id.Obj.Erase(True))
        End Sub
    End Class

    Public Class TopologyModel
        Private Shared ReadOnly Factory As New GeometryFactory
        Private ReadOnly pDb As Database
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As TopologyTypes
        Public Property Status As Status = Status.Closed
        Friend ReadOnly Polygons As New PolygonCollection
        Friend ReadOnly Entities As New ObjectIdCollection
        Friend ReadOnly Created As New List(Of ObjectId)
        Private pNodeLayer As String
        Private pEdgeLayer As String

        Friend Sub New(db As Database, name As String, type As TopologyTypes)
            pDb = db : Me.Name = name : Me.Type = type
        End Sub

        Public Sub Open(mode As OpenMode)
            Status = Status.Opened
        End Sub
        Public Sub Close()
            Status = Status.Closed
        End Sub
        Public ReadOnly Property IsPolygonType As Boolean
            Get
                Return Type = TopologyTypes.Polygon
            End Get
        End Property
        Public ReadOnly Property IsLinearType As Boolean
            Get
                Return Type = TopologyTypes.Linear
            End Get
        End Property
        Public ReadOnly Property IsPointType As Boolean
            Get
                Return Type = TopologyTypes.Point
            End Get
        End Property
        Public Function GetEntityIds() As ObjectIdCollection
            Return If(IsPolygonType, New ObjectIdCollection(Polygons.Select(Function(p) p.Entity).ToArray), Entities)
        End Function
        Public Function GetPolygons() As PolygonCollection
            Return Polygons
        End Function
        Public Sub SetNodeCreationSettings(settings As PointCreationSettings)
            pNodeLayer = settings.Layer
        End Sub
        Public Sub SetEdgeCreationSettings(settings As EntityCreationSettings)
            pEdgeLayer = settings.Layer
        End Sub

        Friend Shared Function ToLineString(c As Curve) As LineString
            Dim coords As New List(Of Coordinate)
            For seg As Integer = 0 To CInt(c.EndParam) - 1
                Dim steps As Integer = If(c.SegmentBulge(seg) = 0, 1, 16)
                For k As Integer = 0 To steps - 1
                    Dim p As Autodesk.AutoCAD.Geometry.Point3d = c.GetPointAtParameter(seg + k / steps)
                    coords.Add(New Coordinate(p.X, p.Y))
                Next
            Next
            coords.Add(New Coordinate(c.EndPoint.X, c.EndPoint.Y))
            Return Factory.CreateLineString(coords.ToArray)
        End Function

        Friend Shared Function NewPolyline(coords As Coordinate(), closed As Boolean) As Polyline
            NewPolyline = New Polyline
            For i As Integer = 0 To coords.Length - If(closed, 2, 1)
                NewPolyline.AddVertexAt(NewPolyline.NumberOfVertices, New Autodesk.AutoCAD.Geometry.Point2d(coords(i).X, coords(i).Y), 0, 0, 0)
            Next
            NewPolyline.Closed = closed
        End Function

        Private Shared Function SegmentKey(a As Coordinate, b As Coordinate) As String
            Return a.X.ToString("R") & "|" & a.Y.ToString("R") & "|" & b.X.ToString("R") & "|" & b.Y.ToString("R")
        End Function

        ''' <summary>Nodes the lines, creates an edge entity for each noded piece and polygonizes them; each polygon's
        ''' entity is a label point inside it or a point created there.</summary>
        Friend Sub BuildPolygons(lines As List(Of Geometry), labels As List(Of DBPoint), edgeLayer As String, nodeLayer As String)
            Dim noded As Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lines)
            Dim pieces As List(Of LineString) = NetTopologySuite.Geometries.Utilities.LinearComponentExtracter.GetLines(noded).OfType(Of LineString).ToList
            Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer
            polygonizer.Add(pieces.Cast(Of Geometry).ToList)
            Dim faces As List(Of NetTopologySuite.Geometries.Polygon) = polygonizer.GetPolygons.OfType(Of NetTopologySuite.Geometries.Polygon).ToList
            If faces.Count = 0 Then Return
            Dim edgeByKey As New Dictionary(Of String, Edge)
            Dim lengthByKey As New Dictionary(Of String, Integer)
            For Each piece As LineString In pieces
                Dim c As Coordinate() = piece.Coordinates
                Dim edgeId As ObjectId = pDb.AppendToModelSpace(NewPolyline(c, False), edgeLayer)
                Created.Add(edgeId)
                Dim pieceEdge As New Edge(edgeId)
                edgeByKey(SegmentKey(c(0), c(1))) = pieceEdge
                edgeByKey(SegmentKey(c(c.Length - 1), c(c.Length - 2))) = pieceEdge
                lengthByKey(SegmentKey(c(0), c(1))) = c.Length - 1
                lengthByKey(SegmentKey(c(c.Length - 1), c(c.Length - 2))) = c.Length - 1
            Next
            For Each face As NetTopologySuite.Geometries.Polygon In faces
                Dim rings As New RingCollection
                For Each ringGeom As LineString In {face.ExteriorRing}.Concat(face.InteriorRings)
                    Dim c As Coordinate() = ringGeom.Coordinates
                    Dim halfEdges As New List(Of HalfEdge)
                    Dim k As Integer = 0
                    Do While k < c.Length - 1
                        Dim key As String = SegmentKey(c(k), c(k + 1))
                        halfEdges.Add(New HalfEdge(edgeByKey(key)))
                        k += lengthByKey(key)
                    Loop
                    rings.Add(New Ring(ringGeom Is face.ExteriorRing, halfEdges))
                Next
                Dim label As DBPoint = labels.FirstOrDefault(Function(p) face.Contains(Factory.CreatePoint(New Coordinate(p.Position.X, p.Position.Y))))
                Dim entityId As ObjectId
                If label IsNot Nothing Then
                    entityId = label.ObjectId
                Else
                    Dim inner As Coordinate = face.InteriorPoint.Coordinate
                    entityId = pDb.AppendToModelSpace(New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(inner.X, inner.Y, 0)), nodeLayer)
                    Created.Add(entityId)
                End If
                Polygons.Add(New Polygon(entityId, face, rings))
            Next
        End Sub

        ''' <summary>Defines the OD table (replacing one of that name) with integer fields and gives element i the values of fill(i).</summary>
        Friend Sub WriteElementTable(tableName As String, fields As String(), fill As Func(Of Integer, Integer()))
            If pDb.ODTables.IsTableDefined(tableName) Then pDb.ODTables.RemoveTable(tableName)
            Dim defs As New ObjectData.FieldDefinitions
            For Each fieldName As String In fields
                defs.Add(fieldName, fieldName, Constants.DataType.map_int, defs.Count)
            Next
            pDb.ODTables.Add(tableName, defs, tableName, False)
            Dim table As ObjectData.Table = pDb.ODTables.Item(tableName)
            Dim ids As ObjectIdCollection = GetEntityIds()
            For i As Integer = 0 To ids.Count - 1
                Dim rec As ObjectData.Record = ObjectData.Record.Create
                table.InitRecord(rec)
                Dim values As Integer() = fill(i)
                For f As Integer = 0 To values.Length - 1
                    rec(f).Assign(values(f))
                Next
                table.AddRecord(rec, ids(i))
            Next
        End Sub

        ''' <summary>The elements as geometries, numbered from 1 in the order of the topology.</summary>
        Private Function ElementGeometries() As List(Of Geometry)
            If IsPolygonType Then Return Polygons.Select(Function(p) CType(p.Geometry, Geometry)).ToList
            Return Entities.Select(Function(id) If(TypeOf id.Obj Is DBPoint,
                CType(Factory.CreatePoint(New Coordinate(CType(id.Obj, DBPoint).Position.X, CType(id.Obj, DBPoint).Position.Y)), Geometry),
                ToLineString(CType(id.Obj, Curve)))).ToList
        End Function

        ''' <summary>
        ''' The description is not stored on the result here, unlike Map, which keeps it with the
        ''' new topology, and the result's OD table is described by its own name rather than by
        ''' ODTableDescription.
        ''' </summary>
        Public Sub Identity(topo2 As TopologyModel, name As String, description As String, table As ObjectDataTable)
            Overlay(topo2, name, table, True, False)
        End Sub
        Public Sub Union(topo2 As TopologyModel, name As String, description As String, table As ObjectDataTable)
            If Not IsPolygonType Then Throw New MapException("Union needs two polygon topologies")
            Overlay(topo2, name, table, True, True)
        End Sub
        Public Sub Clip(topo2 As TopologyModel, name As String, description As String, table As ObjectDataTable)
            Overlay(topo2, name, table, False, False)
        End Sub

        ''' <summary>Pieces of this topology inside topology 2's polygons, and with keepOutside those outside, and with
        ''' addOther the pieces of topology 2 outside this one; each piece carries the numbers of its source elements.</summary>
        Private Sub Overlay(topo2 As TopologyModel, name As String, table As ObjectDataTable, keepOutside As Boolean, addOther As Boolean)
            If Not topo2.IsPolygonType Then Throw New MapException("Topology '" & topo2.Name & "' is not a polygon topology")
            If pDb.Topologies.Exists(name) Then Throw New MapException("Topology '" & name & "' exists")
            Dim mine As List(Of Geometry) = ElementGeometries(), others As List(Of Geometry) = topo2.ElementGeometries()
            If mine.Count = 0 OrElse others.Count = 0 Then Throw New MapException("The overlay gives no result")
            Dim pieces As New List(Of Tuple(Of Geometry, Integer, Integer))
            Dim addPieces = Sub(g As Geometry, id1 As Integer, id2 As Integer)
                                For n As Integer = 0 To g.NumGeometries - 1
                                    If Not g.GetGeometryN(n).IsEmpty AndAlso g.GetGeometryN(n).Dimension = mine(0).Dimension Then pieces.Add(Tuple.Create(g.GetGeometryN(n), id1, id2))
                                Next
                            End Sub
            For i As Integer = 0 To mine.Count - 1
                For j As Integer = 0 To others.Count - 1
                    addPieces(mine(i).Intersection(others(j)), i + 1, j + 1)
                Next
                If keepOutside Then addPieces(mine(i).Difference(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(others)), i + 1, 0)
            Next
            If addOther Then
                For j As Integer = 0 To others.Count - 1
                    addPieces(others(j).Difference(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(mine)), 0, j + 1)
                Next
            End If
            Dim result As New TopologyModel(pDb, name, Type)
            Dim sources As New List(Of Integer())
            If IsPolygonType Then
                result.BuildPolygons(pieces.Select(Function(p) p.Item1.Boundary).ToList, New List(Of DBPoint), pEdgeLayer, pNodeLayer)
                For Each face As Polygon In result.Polygons
                    Dim source = pieces.FirstOrDefault(Function(p) p.Item1.Contains(face.Geometry.InteriorPoint))
                    sources.Add(If(source Is Nothing, {0, 0}, {source.Item2, source.Item3}))
                Next
            Else
                For Each piece In pieces
                    Dim part As Geometry = piece.Item1
                    Dim ent As Entity = If(IsPointType, New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(part.Coordinate.X, part.Coordinate.Y, 0)),
                                               CType(NewPolyline(part.Coordinates, False), Entity))
                    result.Entities.Add(pDb.AppendToModelSpace(ent, If(IsPointType, pNodeLayer, pEdgeLayer)))
                    sources.Add({piece.Item2, piece.Item3})
                Next
                result.Created.AddRange(result.Entities)
            End If
            If result.Polygons.Count = 0 AndAlso result.Entities.Count = 0 Then Throw New MapException("The overlay gives no result")
            pDb.Topologies.Add(result)
            result.WriteElementTable(table.ODTableName, {Me.Name, topo2.Name}, Function(i) sources(i))
        End Sub

        ''' <summary>map_topoclose: a closed polyline for each ring of each polygon, on the given layer.</summary>
        Friend Sub CreateClosedPolylines(layer As String)
            If Not IsPolygonType Then Throw New MapException("Topology '" & Name & "' is not a polygon topology")
            For Each face As Polygon In Polygons
                For Each ringGeom As LineString In {face.Geometry.ExteriorRing}.Concat(face.Geometry.InteriorRings)
                    pDb.AppendToModelSpace(NewPolyline(ringGeom.Coordinates, True), layer)
                Next
            Next
        End Sub
    End Class
End Namespace
