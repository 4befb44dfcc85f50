<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts on a fresh drawing made active in the stand-in's DocumentManager.
''' </summary>
Public MustInherit Class DrawingTest
    Protected ReadOnly Doc As Autodesk.AutoCAD.ApplicationServices.Document

    ''' <summary>
    ''' The new document is made active so that code going through the active document reaches the
    ''' same drawing as Doc. The message list is cleared so LastMessage sees only this test's
    ''' messages.
    ''' </summary>
    Protected Sub New()
        Doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument = Doc
        TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Clear()
    End Sub

    ''' <summary>
    ''' The layer record is created first, so the layer name given to the entity already exists when
    ''' the entity is appended to model space. AddNewlyCreatedDBObject registers the entity with the
    ''' transaction before the commit, and the new ObjectId is returned through the function name.
    ''' </summary>
    Protected Function AddEntity(ent As Entity, layer As String) As ObjectId
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim layers As LayerTable = tr.GetObject(Doc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            If Not layers.Has(layer) Then layers.Add(New LayerTableRecord With {.Name = layer})
            ent.Layer = layer
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Doc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            AddEntity = ms.AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
        End Using
    End Function

    ''' <summary>
    ''' Reads xy as x,y pairs, so it needs an even count. Each vertex is appended at index
    ''' NumberOfVertices with zero bulge and widths, which gives straight segments.
    ''' </summary>
    Protected Function AddPolyline(layer As String, closed As Boolean, ParamArray xy As Double()) As ObjectId
        Dim pl As New Polyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        pl.Closed = closed
        Return AddEntity(pl, layer)
    End Function

    ''' <summary>
    ''' Vertices run counterclockwise from (x,y). With size 10 the square has perimeter 40 and area
    ''' 100, which Records2IntoDataSetTable checks.
    ''' </summary>
    Protected Function AddSquare(layer As String, x As Double, y As Double, size As Double) As ObjectId
        Return AddPolyline(layer, True, x, y, x + size, y, x + size, y + size, x, y + size)
    End Function

    Protected Function Entities(layer As String) As List(Of Entity)
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Doc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            ' The list is built while the transaction is open and keeps model space order.
            Entities = ms.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Entity)).Where(Function(e) e.Layer = layer).ToList
            tr.Commit()
        End Using
    End Function

    Protected Function ModelSpace() As BlockTableRecord
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Return tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Doc.Database), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        End Using
    End Function

    Protected Function LastMessage() As String
        Return TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Last.Text
    End Function
End Class
