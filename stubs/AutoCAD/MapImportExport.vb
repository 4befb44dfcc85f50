' Stand-in for the AutoCAD Map 3D API (shapefile import and export), the files written and read by NetTopologySuite.IO.Esri.Shapefile.
Imports Autodesk.AutoCAD.DatabaseServices
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Namespace Autodesk.Gis.Map.ImportExport
    Public Enum GeometryType
        Point = 1
        Polyline = 2
        Polygon = 3
    End Enum
    Public Enum StorageType
        FileOneEntityType = 0
        SHAPE = 1
    End Enum
    Public Enum LayerNameType
        DefinedNames = 0
    End Enum
    Public Enum ImportDataMapping
        NoDataMapping = 0
        PojectSpecified = 1
    End Enum

    ''' <summary>Data mappings: an expression ":FIELD@TABLE" and the target column it fills.</summary>
    Public Class ExpressionTargetCollection
        Inherits List(Of KeyValuePair(Of String, String))
        Public Overloads Sub Add(expression As String, target As String)
            If Me.Any(Function(m) String.Equals(m.Value, target, StringComparison.OrdinalIgnoreCase)) Then Throw New MapException("Target '" & target & "' is mapped already")
            MyBase.Add(New KeyValuePair(Of String, String)(expression, target))
        End Sub
    End Class

    Public Class ExportResults
        Public Property EntitiesExported As Long
    End Class
    Public Class ImportResults
        Public Property EntitiesImported As Integer
    End Class

    Public Class Exporter
        Private Shared ReadOnly Factory As New GeometryFactory
        Private pFile As String
        Private pGeometry As GeometryType
        Private pMappings As New ExpressionTargetCollection
        ''' <summary>
        ''' ClosedPolylinesAsPolygons is never read, so Export chooses curves by the geometry type
        ''' alone; in Map this setting decides whether closed polylines are written as polygons.
        ''' </summary>
        Public Property ClosedPolylinesAsPolygons As Boolean
        Public Property LayerFilter As String = ""

        Public Sub Init(formatName As String, fileName As String)
            ' Only the format name SHP is accepted here, while Map's exporter also takes the names
            ' of other formats.
            If formatName <> "SHP" Then Throw New MapException("Format '" & formatName & "' is not supported")
            pFile = fileName
            pMappings = New ExpressionTargetCollection
            ClosedPolylinesAsPolygons = False
            LayerFilter = ""
        End Sub
        ''' <summary>
        ''' The storage type and the id name are ignored, so each export writes one file of the set
        ''' geometry type and adds no key field; in Map they decide how entities are split into
        ''' files and which field holds the id.
        ''' </summary>
        Public Sub SetStorageOptions(storage As StorageType, geometry As GeometryType, idName As String)
            pGeometry = geometry
        End Sub
        Public Function GetExportDataMappings() As ExpressionTargetCollection
            Return pMappings
        End Function
        Public Sub SetExportDataMappings(mappings As ExpressionTargetCollection)
            pMappings = mappings
        End Sub

        ''' <summary>Writes the model space entities of the geometry type on the filtered layers, one column per mapping.</summary>
        Public Function Export(useTransaction As Boolean) As ExportResults
            Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim ents As List(Of Entity) = db.ModelSpace.Cast(Of ObjectId).Select(Function(id) CType(id.Obj, Entity)).
                Where(Function(e) LayerFilter = "" OrElse Autodesk.AutoCAD.EditorInput.Editor.MatchesPattern(e.Layer, LayerFilter)).
                Where(Function(e) If(pGeometry = GeometryType.Point, TypeOf e Is DBPoint,
                                  If(pGeometry = GeometryType.Polygon, TypeOf e Is Curve AndAlso CType(e, Curve).Closed, TypeOf e Is Curve))).ToList
            Dim sources = pMappings.Select(Function(m) m.Key.TrimStart(":"c).Split("@"c)).ToList
            Dim fields As Dbf.Fields.DbfField() = pMappings.Select(Function(m, i)
                                                                        Dim fieldType As Constants.DataType = db.ODTables(sources(i)(1)).FieldDefinitions(db.ODTables(sources(i)(1)).FieldDefinitions.GetColumnIndex(sources(i)(0))).Type
                                                                        Return Dbf.Fields.DbfField.Create(m.Value, If(fieldType = Constants.DataType.map_int, GetType(Integer), If(fieldType = Constants.DataType.map_real, GetType(Double), GetType(String))))
                                                                    End Function).ToArray
            Dim shapeType As ShapeType = If(pGeometry = GeometryType.Point, ShapeType.Point, If(pGeometry = GeometryType.Polygon, ShapeType.Polygon, ShapeType.PolyLine))
            Using writer As Shapefiles.Writers.ShapefileWriter = Shapefile.OpenWrite(pFile, New Shapefiles.Writers.ShapefileWriterOptions(shapeType, fields))
                For Each ent As Entity In ents
                    If TypeOf ent Is DBPoint Then
                        writer.Geometry = Factory.CreatePoint(New Coordinate(CType(ent, DBPoint).Position.X, CType(ent, DBPoint).Position.Y))
                    ElseIf shapeType = ShapeType.Polygon Then
                        writer.Geometry = Factory.CreatePolygon(Topology.TopologyModel.ToLineString(CType(ent, Curve)).Coordinates)
                    Else
                        writer.Geometry = Factory.CreateMultiLineString({Topology.TopologyModel.ToLineString(CType(ent, Curve))})
                    End If
                    For i As Integer = 0 To fields.Length - 1
                        Dim rec As ObjectData.Record = ent.ODRecords.FirstOrDefault(Function(r) String.Equals(r.TableName, sources(i)(1), StringComparison.OrdinalIgnoreCase))
                        Dim value As Object = Nothing
                        If rec IsNot Nothing Then
                            Dim mapValue As Utilities.MapValue = rec(db.ODTables(sources(i)(1)).FieldDefinitions.GetColumnIndex(sources(i)(0)))
                            value = If(mapValue.Type = Constants.DataType.map_int, CObj(mapValue.Int32Value), If(mapValue.Type = Constants.DataType.map_real, CObj(mapValue.DoubleValue), mapValue.StrValue))
                        End If
                        writer.Fields(i).Value = value
                    Next
                    writer.Write()
                Next
            End Using
            Return New ExportResults With {.EntitiesExported = ents.Count}
        End Function
    End Class

    Public Class InputLayer
        Friend LayerName As String
        Friend TableName As String
        Public Sub SetLayerName(nameType As LayerNameType, name As String)
            LayerName = name
        End Sub
        Public Sub SetDataMapping(mapping As ImportDataMapping, tableName As String)
            Me.TableName = If(mapping = ImportDataMapping.PojectSpecified, tableName, Nothing)
        End Sub
    End Class

    Public Class Importer
        Implements IEnumerable
        Private pFile As String
        Private pLayer As InputLayer
        ''' <summary>
        ''' ImportPolygonsAsClosedPolylines is never read, so polygons always become closed
        ''' polylines, one per ring, whereas Map creates polygon objects when it is false.
        ''' </summary>
        Public Property ImportPolygonsAsClosedPolylines As Boolean

        ''' <summary>Opens the file's one input layer; a file that cannot be read throws.</summary>
        Public Sub Init(formatName As String, fileName As String)
            If formatName <> "SHP" Then Throw New MapException("Format '" & formatName & "' is not supported")
            Shapefile.OpenRead(fileName).Dispose()
            pFile = fileName
            pLayer = New InputLayer
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return {pLayer}.GetEnumerator
        End Function

        ''' <summary>Creates points, polylines and closed polylines on the layer, and with a data mapping defines the
        ''' OD table from the dbf fields and attaches each feature's values to its entities.</summary>
        Public Function Import(useTransaction As Boolean) As ImportResults
            Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim count As Integer = 0
            Using reader As Shapefiles.Readers.ShapefileReader = Shapefile.OpenRead(pFile)
                Dim table As ObjectData.Table = Nothing
                If pLayer.TableName IsNot Nothing Then
                    Dim defs As New ObjectData.FieldDefinitions
                    For Each field As Dbf.Fields.DbfField In reader.Fields
                        Dim fieldType As Constants.DataType = If(field.FieldType = Dbf.DbfType.Numeric AndAlso field.NumericScale = 0, Constants.DataType.map_int,
                                                              If(field.FieldType = Dbf.DbfType.Numeric OrElse field.FieldType = Dbf.DbfType.Float, Constants.DataType.map_real, Constants.DataType.map_char))
                        defs.Add(field.Name, field.Name, fieldType, defs.Count)
                    Next
                    db.ODTables.Add(pLayer.TableName, defs, pLayer.TableName, False)
                    table = db.ODTables(pLayer.TableName)
                End If
                Do While reader.Read()
                    Dim ents As New List(Of Entity)
                    For n As Integer = 0 To reader.Geometry.NumGeometries - 1
                        Dim part As Geometry = reader.Geometry.GetGeometryN(n)
                        If TypeOf part Is NetTopologySuite.Geometries.Point Then
                            ents.Add(New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(part.Coordinate.X, part.Coordinate.Y, 0)))
                        ElseIf TypeOf part Is NetTopologySuite.Geometries.Polygon Then
                            Dim poly As NetTopologySuite.Geometries.Polygon = part
                            ents.AddRange({poly.ExteriorRing}.Concat(poly.InteriorRings).Select(Function(r) Topology.TopologyModel.NewPolyline(r.Coordinates, True)))
                        Else
                            ents.Add(Topology.TopologyModel.NewPolyline(part.Coordinates, False))
                        End If
                    Next
                    For Each ent As Entity In ents
                        db.AppendToModelSpace(ent, pLayer.LayerName)
                        If table IsNot Nothing Then
                            Dim rec As ObjectData.Record = ObjectData.Record.Create
                            table.InitRecord(rec)
                            For i As Integer = 0 To reader.Fields.Count - 1
                                If reader.Fields(i).Value IsNot Nothing Then rec(i).Assign(reader.Fields(i).Value)
                            Next
                            table.AddRecord(rec, ent)
                        End If
                        count += 1
                    Next
                Loop
            End Using
            Return New ImportResults With {.EntitiesImported = count}
        End Function
    End Class
End Namespace
