' Stand-in for the AutoCAD Map 3D API (shapefile import and export).
Imports Autodesk.AutoCAD.DatabaseServices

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

    Public Class ExpressionTargetCollection
        Inherits List(Of KeyValuePair(Of String, String))
        Public Overloads Sub Add(expression As String, target As String)
            Throw New NotSupportedException
        End Sub
    End Class

    Public Class ExportResults
        Public Property EntitiesExported As Long
    End Class
    Public Class ImportResults
        Public Property EntitiesImported As Integer
    End Class

    Public Class Exporter
        Public Property ClosedPolylinesAsPolygons As Boolean
        Public Property LayerFilter As String = ""
        Public Sub Init(formatName As String, fileName As String)
            Throw New NotSupportedException
        End Sub
        Public Sub SetStorageOptions(storage As StorageType, geometry As GeometryType, idName As String)
            Throw New NotSupportedException
        End Sub
        Public Function GetExportDataMappings() As ExpressionTargetCollection
            Throw New NotSupportedException
        End Function
        Public Sub SetExportDataMappings(mappings As ExpressionTargetCollection)
            Throw New NotSupportedException
        End Sub
        Public Function Export(useTransaction As Boolean) As ExportResults
            Throw New NotSupportedException
        End Function
    End Class

    Public Class InputLayer
        Public Sub SetLayerName(nameType As LayerNameType, name As String)
            Throw New NotSupportedException
        End Sub
        Public Sub SetDataMapping(mapping As ImportDataMapping, tableName As String)
            Throw New NotSupportedException
        End Sub
    End Class

    Public Class Importer
        Implements IEnumerable
        Public Property ImportPolygonsAsClosedPolylines As Boolean
        Public Sub Init(formatName As String, fileName As String)
            Throw New NotSupportedException
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotSupportedException
        End Function
        Public Function Import(useTransaction As Boolean) As ImportResults
            Throw New NotSupportedException
        End Function
    End Class
End Namespace
