''' <summary>
''' Tests the two QuavaVan map cleanup calls on seven dirty lines drawn on layer RAW. MapClean takes
''' a selection set and writes cleaned copies to a target layer. MapClean2 takes a
''' semicolon-separated layer list, cleans those layers in place and prints a total for each pass to
''' the console. Results are compared as one sorted string of start-end coordinates, so entity order
''' does not matter but line direction does.
''' </summary>
Public Class CleanTests
    Inherits DrawingTest

    ''' <summary>Two crossing lines, a duplicate pair (one reversed), a zero-length line and two lines meeting end to end.</summary>
    Private Sub DrawDirtyLines(layer As String)
        For Each xy As Double() In {New Double() {0, 0, 10, 10}, New Double() {0, 10, 10, 0}, New Double() {20, 0, 30, 0}, New Double() {30, 0, 20, 0},
                                    New Double() {50, 50, 50, 50}, New Double() {0, 20, 10, 20}, New Double() {10, 20, 20, 20}}
            AddEntity(New Line(New Point3d(xy(0), xy(1), 0), New Point3d(xy(2), xy(3), 0)), layer)
        Next
    End Sub

    ''' <summary>
    ''' Writes each curve as "x,y-x,y" from its start and end points and joins the texts in sorted
    ''' order; for example, the first dirty line gives "0,0-10,10". The cast to Curve means only
    ''' curve entities may be passed.
    ''' </summary>
    Private Shared Function Shape(ents As List(Of Entity)) As String
        Return String.Join(" ", ents.Cast(Of Curve).Select(Function(c) $"{c.StartPoint.X},{c.StartPoint.Y}-{c.EndPoint.X},{c.EndPoint.Y}").OrderBy(Function(s) s))
    End Function

    Private Const Cleaned As String = "0,0-5,5 0,10-5,5 0,20-20,20 20,0-30,0 5,5-10,0 5,5-10,10"

    <Fact>
    Public Sub MapCleanCleansCopiesOnTheCleanLayer()
        DrawDirtyLines("RAW")
        Dim before As String = Shape(Entities("RAW"))
        Dim sel As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Doc.Editor, "RAW", True, False, Nothing)
        Assert.True(TORTERIO.QuavaVan.MapClean(Doc, sel, "CLEAN", 0.01, 5))
        Assert.Equal(Cleaned, Shape(Entities("CLEAN")))
        Assert.Equal(before, Shape(Entities("RAW")))
        Assert.Equal(7, Entities("RAW").Count)
    End Sub

    <Fact>
    Public Sub MapClean2PassesUntilNoErrorAndOpensTheLayers()
        DrawDirtyLines("RAW")
        Dim layer As LayerTableRecord = Nothing
        Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            layer = CType(tr.GetObject(Doc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), LayerTable).Cast(Of ObjectId).
                Select(Function(id) CType(tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), LayerTableRecord)).Single(Function(l) l.Name = "RAW")
            ' RAW is frozen, locked and off before cleaning, and the assertion after MapClean2
            ' expects all three states to be turned back.
            layer.IsFrozen = True : layer.IsLocked = True : layer.IsOff = True
            tr.Commit()
        End Using
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        ' The lowercase "raw" still matches layer RAW, and the unknown name NONE in the list does
        ' not make the call fail.
        Assert.True(TORTERIO.QuavaVan.MapClean2(Doc, "raw;NONE", 0.01, True, 5))
        Console.SetOut(New IO.StreamWriter(Console.OpenStandardOutput) With {.AutoFlush = True})
        Assert.Equal(Cleaned, Shape(Entities("RAW")))
        Assert.False(layer.IsFrozen OrElse layer.IsLocked OrElse layer.IsOff)
        Dim text As String = output.ToString
        ' Pass 1 fixes three errors and pass 2 fixes none, yet the passes go on to a fourth with
        ' no fifth. One pseudo node is reported for the two lines meeting at (10,20).
        Assert.Contains("Cleaning-Pass: 1   Summe behobener Fehler: 3", text)
        Assert.Contains("Cleaning-Pass: 2   Summe behobener Fehler: 0", text)
        Assert.Contains("Pseudo nodes       1", text)
        Assert.Contains("Cleaning-Pass: 4   Summe behobener Fehler: 0", text)
        Assert.DoesNotContain("Cleaning-Pass: 5", text)
    End Sub

    <Fact>
    Public Sub RefusalsAndLimits()
        DrawDirtyLines("RAW")
        Dim before As String = Shape(Entities("RAW"))
        Dim sel As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Doc.Editor, "RAW", True, False, Nothing)
        Assert.False(TORTERIO.QuavaVan.MapClean(Nothing, sel, "CLEAN", 0.01, 5))
        Assert.Equal("Aktuelles AutoCAD-Document nicht gültig", LastMessage())
        Assert.False(TORTERIO.QuavaVan.MapClean(Doc, Nothing, "CLEAN", 0.01, 5))
        Assert.Equal("keine Elemente zur Bereinigung übergeben", LastMessage())
        Assert.False(TORTERIO.QuavaVan.MapClean(Doc, sel, "", 0.01, 5))
        Assert.Equal("keine Layer für Bereinigung angegeben", LastMessage())
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        ' An empty layer, a final argument of 1 and a layer list starting with "[" each make
        ' MapClean2 return False. The message checked next is the last one recorded.
        Assert.False(TORTERIO.QuavaVan.MapClean2(Doc, "EMPTY", 0.01, False, 5))
        Assert.False(TORTERIO.QuavaVan.MapClean2(Doc, "RAW", 0.01, False, 1))
        Assert.False(TORTERIO.QuavaVan.MapClean2(Doc, "[RAW", 0.01, False, 5))
        Assert.StartsWith("Fehler bei Prüfung der Layer", LastMessage())
        Console.SetOut(New IO.StreamWriter(Console.OpenStandardOutput) With {.AutoFlush = True})
        Assert.Contains("No objects exist to cleanup, function cancelled.", output.ToString)
        Assert.Equal(before, Shape(Entities("RAW")))
    End Sub
End Class
