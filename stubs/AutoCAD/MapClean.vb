' Stand-in for the AutoCAD Map 3D API (drawing cleanup), plain 2D on the vertices of the curves.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.Gis.Map.Topology
    Public Class Variable
        Implements IDisposable
        Friend ReadOnly Options As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Actions As New List(Of Tuple(Of Integer, Variable))
        Public Sub [Set](name As String, value As ResultBuffer)
            Options(name) = value.AsArray()(0).Value
        End Sub
        ''' <summary>Adds a clean action with its own settings at index; -1 adds it at the end.</summary>
        Public Sub InsertActionToList(index As Integer, action As Integer, settings As Variable)
            Actions.Insert(If(index < 0 OrElse index > Actions.Count, Actions.Count, index), Tuple.Create(action, settings))
        End Sub
        ''' <summary>
        ''' Dispose does nothing in this stub, whereas the real Map 3D wrapper classes hold native
        ''' data that Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Runs the actions of a Variable as groups, in list order, on the curves of the INCLUDEOBJS_LAYERS layers:
    ''' 16 cluster, 2 cross, 4 undershoot (subtypes 4 segment, 5 vertex), 1 short (subtypes 1 degenerate,
    ''' 2 entities, 3 segments), 256 zero length, 8 duplicates, 32 pseudo nodes.
    ''' </summary>
    Public Class TopologyClean
        Implements IDisposable
        Private Const Exact As Double = 0.000000001
        Private pVar As Variable
        Private pDb As Database
        Private pCurves As List(Of Curve)
        Private pGroups As List(Of Tuple(Of Integer, Integer, Double))
        Private pIndex As Integer
        Private pMarked As Boolean
        Public ReadOnly Property Completed As Boolean
        Public ReadOnly Property GroupErrorCount As Integer

        Public Sub Init(settings As Variable, reserved As Object)
            pVar = settings
        End Sub

        Public Sub Start()
            pDb = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Dim layers As String = CStr(pVar.Options("INCLUDEOBJS_LAYERS")).Replace(";", ",")
            pCurves = pDb.ModelSpace.Cast(Of ObjectId).Select(Function(id) id.Obj).OfType(Of Curve).
                Where(Function(c) Autodesk.AutoCAD.EditorInput.Editor.MatchesPattern(c.Layer, layers)).ToList
            pGroups = New List(Of Tuple(Of Integer, Integer, Double))
            For Each action As Tuple(Of Integer, Variable) In pVar.Actions
                Dim settings As Variable = If(action.Item2 IsNot Nothing AndAlso action.Item2.Options.ContainsKey("CLEAN_TOL"), action.Item2, pVar)
                Dim tol As Double = If(settings.Options.ContainsKey("CLEAN_TOL"), CDbl(settings.Options("CLEAN_TOL")), 0.000001)
                For Each subType As Integer In If(action.Item1 = 4, {4, 5}, If(action.Item1 = 1, {1, 2, 3}, {0}))
                    pGroups.Add(Tuple.Create(action.Item1, subType, tol))
                Next
            Next
            pIndex = -1
            _Completed = False
        End Sub

        Public ReadOnly Property GroupType As Integer
            Get
                Return pGroups(pIndex).Item1
            End Get
        End Property
        Public ReadOnly Property GroupSubType As Integer
            Get
                Return pGroups(pIndex).Item2
            End Get
        End Property

        Public Sub GroupNext()
            pIndex += 1
            pMarked = False
            _Completed = pIndex >= pGroups.Count
            _GroupErrorCount = If(Completed, 0, FindErrors().Count)
        End Sub
        Public Sub GroupMark()
            pMarked = True
        End Sub
        ''' <summary>Repairs the marked group's errors one at a time, each found anew on the drawing as it then is.</summary>
        Public Sub GroupFix()
            If Not pMarked Then Return
            For n As Integer = 1 To GroupErrorCount
                Dim errors As List(Of Object()) = FindErrors()
                If errors.Count = 0 Then Exit For
                FixError(errors(0))
            Next
        End Sub
        Public Sub [End]()
            pCurves = Nothing
        End Sub
        ''' <summary>
        ''' Dispose is empty in this stub, so it frees nothing, unlike the real cleanup object,
        ''' which releases its native data when disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function Live() As List(Of Curve)
            Return pCurves.Where(Function(c) Not c.IsErased).ToList
        End Function
        Private Shared Function Points(c As Curve) As List(Of Point2d)
            Return Enumerable.Range(0, c.VertexCount).Select(Function(i) c.Vertex(i)).ToList
        End Function
        Private Shared Function Segments(c As Curve) As IEnumerable(Of Integer)
            Return Enumerable.Range(0, CInt(c.EndParam))
        End Function
        Private Shared Function Length(c As Curve) As Double
            Return c.GetDistanceAtParameter(c.EndParam)
        End Function

        ''' <summary>The point of segment a-b nearest to p.</summary>
        Private Shared Function Nearest(p As Point2d, a As Point2d, b As Point2d) As Point2d
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y, len2 As Double = dx * dx + dy * dy
            Dim t As Double = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2)))
            Return New Point2d(a.X + t * dx, a.Y + t * dy)
        End Function

        ''' <summary>Where segments a-b and c-d cross inside both, away from their end points; Nothing otherwise.</summary>
        Private Shared Function Crossing(a As Point2d, b As Point2d, c As Point2d, d As Point2d) As Point2d?
            Dim den As Double = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X)
            If Math.Abs(den) < Exact Then Return Nothing
            Dim t As Double = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den
            Dim u As Double = ((c.X - a.X) * (b.Y - a.Y) - (c.Y - a.Y) * (b.X - a.X)) / den
            If t <= 0 OrElse t >= 1 OrElse u <= 0 OrElse u >= 1 Then Return Nothing
            Dim p As New Point2d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y))
            If {a, b, c, d}.Any(Function(v) v.GetDistanceTo(p) < Exact) Then Return Nothing
            Return p
        End Function

        Private Function FindErrors() As List(Of Object())
            Dim curves As List(Of Curve) = Live()
            Dim tol As Double = pGroups(pIndex).Item3
            FindErrors = New List(Of Object())
            Select Case GroupType
                Case 16
                    Dim verts = curves.SelectMany(Function(c) Enumerable.Range(0, c.VertexCount).Select(Function(i) Tuple.Create(c, i))).ToList
                    Dim cluster(verts.Count - 1) As Integer
                    For i As Integer = 0 To verts.Count - 1
                        cluster(i) = i
                        For j As Integer = 0 To i - 1
                            If verts(i).Item1 IsNot verts(j).Item1 AndAlso verts(i).Item1.Vertex(verts(i).Item2).GetDistanceTo(verts(j).Item1.Vertex(verts(j).Item2)) < tol Then
                                Dim old As Integer = cluster(i), target As Integer = cluster(j)
                                For k As Integer = 0 To i
                                    If cluster(k) = old Then cluster(k) = target
                                Next
                            End If
                        Next
                    Next
                    For Each grp In Enumerable.Range(0, verts.Count).GroupBy(Function(i) cluster(i))
                        Dim members As Object() = grp.Select(Function(i) CObj(verts(i))).ToArray
                        Dim first As Point2d = verts(grp.First).Item1.Vertex(verts(grp.First).Item2)
                        If grp.Any(Function(i) verts(i).Item1.Vertex(verts(i).Item2).GetDistanceTo(first) > 0) Then FindErrors.Add(members)
                    Next
                Case 2
                    For i As Integer = 0 To curves.Count - 1
                        For j As Integer = i + 1 To curves.Count - 1
                            For Each s1 As Integer In Segments(curves(i))
                                For Each s2 As Integer In Segments(curves(j))
                                    Dim p As Point2d? = Crossing(curves(i).Vertex(s1), curves(i).Vertex((s1 + 1) Mod curves(i).VertexCount),
                                                                 curves(j).Vertex(s2), curves(j).Vertex((s2 + 1) Mod curves(j).VertexCount))
                                    If p.HasValue Then FindErrors.Add({curves(i), s1, curves(j), s2, p.Value})
                                Next
                            Next
                        Next
                    Next
                Case 4
                    For Each c As Curve In curves.Where(Function(x) Not x.Closed)
                        For Each endIndex As Integer In {0, c.VertexCount - 1}
                            Dim p As Point2d = c.Vertex(endIndex)
                            Dim best As Point2d = p, bestDist As Double = Double.MaxValue, bestIsVertex As Boolean = False
                            For Each other As Curve In curves.Where(Function(x) x IsNot c)
                                For Each s As Integer In Segments(other)
                                    Dim q As Point2d = Nearest(p, other.Vertex(s), other.Vertex((s + 1) Mod other.VertexCount))
                                    If p.GetDistanceTo(q) < bestDist Then
                                        best = q : bestDist = p.GetDistanceTo(q)
                                        bestIsVertex = q.GetDistanceTo(other.Vertex(s)) < Exact OrElse q.GetDistanceTo(other.Vertex((s + 1) Mod other.VertexCount)) < Exact
                                    End If
                                Next
                            Next
                            If bestDist >= Exact AndAlso bestDist < tol AndAlso GroupSubType = If(bestIsVertex, 5, 4) Then FindErrors.Add({c, endIndex, best})
                        Next
                    Next
                Case 1
                    For Each c As Curve In curves.Where(Function(x) Length(x) > 0)
                        If GroupSubType = 1 AndAlso c.Closed AndAlso c.Area < tol * tol Then FindErrors.Add({c})
                        If GroupSubType = 2 AndAlso Not c.Closed AndAlso Length(c) < tol Then FindErrors.Add({c})
                        If GroupSubType = 3 AndAlso TypeOf c Is Polyline AndAlso c.VertexCount > 2 AndAlso Length(c) >= tol Then
                            For Each s As Integer In Segments(c)
                                Dim segLength As Double = c.GetDistanceAtParameter(s + 1) - c.GetDistanceAtParameter(s)
                                If segLength > 0 AndAlso segLength < tol Then FindErrors.Add({c, s})
                            Next
                        End If
                    Next
                Case 256
                    FindErrors.AddRange(curves.Where(Function(c) Length(c) = 0).Select(Function(c) New Object() {c}))
                Case 8
                    Dim same = Function(a As List(Of Point2d), b As List(Of Point2d)) a.Count = b.Count AndAlso Enumerable.Range(0, a.Count).All(Function(k) a(k).GetDistanceTo(b(k)) < tol)
                    Dim done As New List(Of Curve)
                    For Each c As Curve In curves
                        If done.Contains(c) Then Continue For
                        Dim pts As List(Of Point2d) = Points(c), reversed As List(Of Point2d) = Enumerable.Reverse(Points(c)).ToList
                        Dim dups As List(Of Curve) = curves.Where(Function(o) o.Closed = c.Closed AndAlso (same(Points(o), pts) OrElse same(Points(o), reversed))).ToList
                        done.AddRange(dups)
                        If dups.Count > 1 Then FindErrors.Add(dups.Cast(Of Object).ToArray)
                    Next
                Case 32
                    Dim ends = curves.Where(Function(c) Not c.Closed).SelectMany(Function(c) {Tuple.Create(c, 0), Tuple.Create(c, c.VertexCount - 1)}).ToList
                    For Each e In ends
                        Dim p As Point2d = e.Item1.Vertex(e.Item2)
                        Dim atP = ends.Where(Function(x) x.Item1.Vertex(x.Item2).GetDistanceTo(p) < Exact).ToList
                        Dim touching As Boolean = curves.Any(Function(c) atP.All(Function(x) x.Item1 IsNot c) AndAlso
                                                                 Segments(c).Any(Function(s) Nearest(p, c.Vertex(s), c.Vertex((s + 1) Mod c.VertexCount)).GetDistanceTo(p) < Exact))
                        If atP.Count = 2 AndAlso atP(0).Item1 IsNot atP(1).Item1 AndAlso atP(0) Is e AndAlso Not touching Then FindErrors.Add({atP(0), atP(1)})
                    Next
            End Select
        End Function

        ''' <summary>A new curve of the given points on the layer of source, added to the drawing and to the curves cleaned.</summary>
        Private Sub AddCurve(source As Curve, pts As List(Of Point2d))
            Dim c As Curve
            If TypeOf source Is Line AndAlso pts.Count = 2 Then
                c = New Line(New Point3d(pts(0).X, pts(0).Y, 0), New Point3d(pts(1).X, pts(1).Y, 0))
            Else
                Dim pl As New Polyline
                For Each p As Point2d In pts
                    pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
                Next
                c = pl
            End If
            c.Layer = source.Layer
            pDb.ModelSpace.AppendEntity(c)
            pCurves.Add(c)
        End Sub

        ''' <summary>Breaks the curve at p on segment seg: an open curve into two, a closed one opened there.</summary>
        Private Sub BreakAt(c As Curve, seg As Integer, p As Point2d)
            Dim pts As List(Of Point2d) = Points(c)
            If c.Closed Then
                AddCurve(c, {p}.Concat(pts.Skip(seg + 1)).Concat(pts.Take(seg + 1)).Concat({p}).ToList)
            Else
                AddCurve(c, pts.Take(seg + 1).Concat({p}).ToList)
                AddCurve(c, {p}.Concat(pts.Skip(seg + 1)).ToList)
            End If
            c.Erase(True)
        End Sub

        Private Sub FixError(err As Object())
            Select Case GroupType
                Case 16
                    Dim first = CType(err(0), Tuple(Of Curve, Integer))
                    Dim target As Point2d = first.Item1.Vertex(first.Item2)
                    For Each v As Tuple(Of Curve, Integer) In err
                        v.Item1.SetVertex(v.Item2, target)
                    Next
                Case 2
                    BreakAt(err(0), err(1), err(4))
                    BreakAt(err(2), err(3), err(4))
                Case 4
                    CType(err(0), Curve).SetVertex(err(1), err(2))
                Case 1
                    If GroupSubType = 3 Then
                        Dim pl As Polyline = err(0)
                        pl.RemoveVertexAt(If(CInt(err(1)) + 1 < pl.NumberOfVertices AndAlso (pl.Closed OrElse CInt(err(1)) + 1 < pl.NumberOfVertices - 1), CInt(err(1)) + 1, CInt(err(1))))
                    Else
                        CType(err(0), Curve).Erase(True)
                    End If
                Case 256
                    CType(err(0), Curve).Erase(True)
                Case 8
                    For Each dup As Curve In err.Skip(1)
                        dup.Erase(True)
                    Next
                Case 32
                    Dim e1 = CType(err(0), Tuple(Of Curve, Integer)), e2 = CType(err(1), Tuple(Of Curve, Integer))
                    Dim pts1 As List(Of Point2d) = Points(e1.Item1), pts2 As List(Of Point2d) = Points(e2.Item1)
                    If e1.Item2 = 0 Then pts1.Reverse()
                    If e2.Item2 <> 0 Then pts2.Reverse()
                    AddCurve(e1.Item1, pts1.Concat(pts2.Skip(1)).ToList)
                    e1.Item1.Erase(True)
                    e2.Item1.Erase(True)
            End Select
        End Sub
    End Class
End Namespace
