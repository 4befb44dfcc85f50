' Stand-in for the AutoCAD Map 3D API (AutoCAD database, entities and geometry), plain and in memory.
Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((X - p.X) ^ 2 + (Y - p.Y) ^ 2)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((X - p.X) ^ 2 + (Y - p.Y) ^ 2 + (Z - p.Z) ^ 2)
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return Obj.Handle
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            MyBase.New(ids)
        End Sub
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly pValues As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            pValues = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return pValues
        End Function
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
    End Class

    Public Class Database
        Private pNextHandle As Long = 1
        Private ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Friend ReadOnly Transactions As New List(Of Transaction)
        Friend ReadOnly ModelSpace As BlockTableRecord
        Friend ReadOnly Layers As LayerTable
        Friend ReadOnly ODTables As New Autodesk.Gis.Map.ObjectData.Tables(Me)
        Friend ReadOnly Topologies As New Autodesk.Gis.Map.Topology.Topologies(Me)
        Friend Project As Autodesk.Gis.Map.Project.ProjectModel
        Public ReadOnly Property TransactionManager As New TransactionManager(Me)
        Public Property Clayer As ObjectId
        Public Event ObjectAppended(sender As Object, e As ObjectEventArgs)

        Public Sub New()
            ModelSpace = New BlockTableRecord With {.Name = "*Model_Space"}
            AddObject(ModelSpace)
            Layers = New LayerTable
            AddObject(Layers)
            Clayer = Layers.Add(New LayerTableRecord With {.Name = "0"})
        End Sub

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        Friend Sub AddObject(obj As DBObject)
            obj.Database = Me
            obj.Handle = New Handle(pNextHandle)
            pObjects(pNextHandle) = obj
            pNextHandle += 1
            If Transactions.Count > 0 Then Transactions(Transactions.Count - 1).Added.Add(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs)
        End Sub

        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, reserved As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            ' createIfNotFound and reserved are ignored. A missing handle throws a plain Exception
            ' carrying the error name, where AutoCAD throws its own Runtime.Exception.
            If Not pObjects.TryGetValue(objHandle.Value, obj) Then Throw New Exception("eUnknownHandle")
            Return obj.ObjectId
        End Function

        Friend Function LayerId(name As String) As ObjectId
            For Each id As ObjectId In Layers
                If String.Equals(CType(id.Obj, LayerTableRecord).Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>The id of the named layer, created with default settings when it is missing.</summary>
        Friend Function EnsureLayer(name As String) As ObjectId
            Dim id As ObjectId = LayerId(name)
            If Not id.IsValid Then id = Layers.Add(New LayerTableRecord With {.Name = name})
            Return id
        End Function

        ''' <summary>Appends a new entity to model space on the named layer, as Map does for what it creates.</summary>
        Friend Function AppendToModelSpace(ent As Entity, layerName As String) As ObjectId
            ent.Layer = If(String.IsNullOrEmpty(layerName), CType(Clayer.Obj, LayerTableRecord).Name, layerName)
            EnsureLayer(ent.Layer)
            Return ModelSpace.AppendEntity(ent)
        End Function
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Return db.ModelSpace.ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly pDb As Database
        Friend Sub New(db As Database)
            pDb = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(pDb)
            pDb.Transactions.Add(tr)
            Return tr
        End Function
    End Class

    ''' <summary>Objects live in the database at once; a transaction disposed without Commit takes back what it added and erased.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pDb As Database
        Private pDone As Boolean
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly Erased As New List(Of DBObject)
        Friend Sub New(db As Database)
            pDb = db
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        ''' <summary>
        ''' The mode is ignored and nothing is opened, so changing an object got ForRead works here,
        ''' while AutoCAD throws eNotOpenForWrite. Errors come as plain Exceptions rather than
        ''' AutoCAD's Runtime.Exception.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If Not id.IsValid Then Throw New Exception("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New Exception("eWasErased")
            Return id.Obj
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If Not Added.Contains(obj) Then Added.Add(obj)
        End Sub
        Public Sub Commit()
            pDone = True
            pDb.Transactions.Remove(Me)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If pDone Then Return
            pDone = True
            pDb.Transactions.Remove(Me)
            For Each obj As DBObject In Added
                obj.IsErased = True
            Next
            For Each obj As DBObject In Erased
                obj.IsErased = False
            Next
        End Sub
    End Class

    Public Class DBObject
        Implements IDisposable
        Public Property Database As Database
        Public Property Handle As Handle
        Public Property IsErased As Boolean
        Public Property XData As ResultBuffer
        Friend ODRecords As New List(Of Autodesk.Gis.Map.ObjectData.Record)
        Friend ExtDictionary As DBObject

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Database Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return If(ExtDictionary Is Nothing, ObjectId.Null, ExtDictionary.ObjectId)
            End Get
        End Property
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        Public Sub [Erase](doErase As Boolean)
            IsErased = doErase
            If Database IsNot Nothing AndAlso Database.Transactions.Count > 0 Then
                Database.Transactions(Database.Transactions.Count - 1).Erased.Add(Me)
            End If
        End Sub
        ''' <summary>A copy outside the database, without object data.</summary>
        Public Overridable Function Clone() As Object
            Dim copy As DBObject = CType(MemberwiseClone(), DBObject)
            copy.Database = Nothing
            copy.Handle = Nothing
            copy.IsErased = False
            copy.ODRecords = New List(Of Autodesk.Gis.Map.ObjectData.Record)
            copy.ExtDictionary = Nothing
            Return copy
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject
        ''' <summary>
        ''' Accepts any name, even one that has no layer, whereas AutoCAD throws eKeyNotFound for a
        ''' layer that does not exist.
        ''' </summary>
        Public Property Layer As String = "0"
        Public Property LayerId As ObjectId
            Get
                Return If(Database Is Nothing, ObjectId.Null, Database.LayerId(Layer))
            End Get
            Set(value As ObjectId)
                Layer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Autodesk.AutoCAD.Geometry.Point3d
        Public Sub New(position As Autodesk.AutoCAD.Geometry.Point3d)
            Me.Position = position
        End Sub
    End Class

    ''' <summary>A curve as vertices with bulges; parameter i is vertex i, so EndParam is the number of segments.</summary>
    Public MustInherit Class Curve
        Inherits Entity
        Friend MustOverride ReadOnly Property VertexCount As Integer
        Friend MustOverride Function Vertex(i As Integer) As Autodesk.AutoCAD.Geometry.Point2d
        Friend MustOverride Sub SetVertex(i As Integer, p As Autodesk.AutoCAD.Geometry.Point2d)
        Friend Overridable Function SegmentBulge(i As Integer) As Double
            Return 0
        End Function
        Public Overridable Property Closed As Boolean

        Public ReadOnly Property StartParam As Double
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' For a Line this gives 1. In AutoCAD a Line's parameter runs with the distance from its
        ''' start, so its EndParam is its length.
        ''' </summary>
        Public ReadOnly Property EndParam As Double
            Get
                Return If(Closed, VertexCount, VertexCount - 1)
            End Get
        End Property
        Public ReadOnly Property StartPoint As Autodesk.AutoCAD.Geometry.Point3d
            Get
                Return GetPointAtParameter(StartParam)
            End Get
        End Property
        Public ReadOnly Property EndPoint As Autodesk.AutoCAD.Geometry.Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property

        Private Function SegmentLength(i As Integer) As Double
            Dim p1 As Autodesk.AutoCAD.Geometry.Point2d = Vertex(i), p2 As Autodesk.AutoCAD.Geometry.Point2d = Vertex((i + 1) Mod VertexCount)
            Dim chord As Double = p1.GetDistanceTo(p2), b As Double = SegmentBulge(i)
            If b = 0 OrElse chord = 0 Then Return chord
            Dim angle As Double = 4 * Math.Atan(Math.Abs(b))
            Return angle * chord / (2 * Math.Sin(angle / 2))
        End Function

        Public Function GetPointAtParameter(param As Double) As Autodesk.AutoCAD.Geometry.Point3d
            ' There is no range check here. A parameter below the start gives the first vertex,
            ' and one beyond the end extrapolates along the last segment, while AutoCAD throws
            ' eInvalidInput.
            Dim seg As Integer = CInt(Math.Min(Math.Floor(param), EndParam - 1))
            If seg < 0 Then
                Dim p As Autodesk.AutoCAD.Geometry.Point2d = Vertex(0)
                Return New Autodesk.AutoCAD.Geometry.Point3d(p.X, p.Y, 0)
            End If
            Dim t As Double = param - seg
            Dim p1 As Autodesk.AutoCAD.Geometry.Point2d = Vertex(seg), p2 As Autodesk.AutoCAD.Geometry.Point2d = Vertex((seg + 1) Mod VertexCount)
            Dim b As Double = SegmentBulge(seg)
            If b = 0 Then Return New Autodesk.AutoCAD.Geometry.Point3d(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y), 0)
            ' The arc from p1 to p2 turns by 4*atan(bulge) (counter-clockwise when positive) around its centre.
            Dim angle As Double = 4 * Math.Atan(b)
            Dim mx As Double = (p1.X + p2.X) / 2, my As Double = (p1.Y + p2.Y) / 2
            Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
            Dim k As Double = 1 / (2 * Math.Tan(angle / 2))
            Dim cx As Double = mx - dy * k, cy As Double = my + dx * k
            Dim a As Double = angle * t
            Dim rx As Double = p1.X - cx, ry As Double = p1.Y - cy
            Return New Autodesk.AutoCAD.Geometry.Point3d(cx + rx * Math.Cos(a) - ry * Math.Sin(a), cy + rx * Math.Sin(a) + ry * Math.Cos(a), 0)
        End Function

        Public Function GetDistanceAtParameter(param As Double) As Double
            Dim dist As Double = 0
            Dim seg As Integer = 0
            Do While seg + 1 <= param AndAlso seg < EndParam
                dist += SegmentLength(seg)
                seg += 1
            Loop
            If seg < EndParam AndAlso param > seg Then dist += SegmentLength(seg) * (param - seg)
            Return dist
        End Function

        ''' <summary>The enclosed area (as if closed), always positive.</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim n As Integer = VertexCount, sum As Double = 0
                For i As Integer = 0 To n - 1
                    Dim p1 As Autodesk.AutoCAD.Geometry.Point2d = Vertex(i), p2 As Autodesk.AutoCAD.Geometry.Point2d = Vertex((i + 1) Mod n)
                    sum += (p1.X * p2.Y - p2.X * p1.Y) / 2
                    Dim b As Double = If(i < EndParam, SegmentBulge(i), 0)
                    If b <> 0 Then
                        Dim angle As Double = 4 * Math.Atan(Math.Abs(b)), chord As Double = p1.GetDistanceTo(p2)
                        Dim r As Double = chord / (2 * Math.Sin(angle / 2))
                        sum += Math.Sign(b) * r * r / 2 * (angle - Math.Sin(angle))
                    End If
                Next
                Return Math.Abs(sum)
            End Get
        End Property

        Public MustOverride Sub ReverseCurve()

        Public Overridable Sub JoinEntities(others As Entity())
            Throw New InvalidOperationException("eNotApplicable")
        End Sub
    End Class

    Public Class Line
        Inherits Curve
        Private pStart As Autodesk.AutoCAD.Geometry.Point3d, pEnd As Autodesk.AutoCAD.Geometry.Point3d
        Public Sub New(startPoint As Autodesk.AutoCAD.Geometry.Point3d, endPoint As Autodesk.AutoCAD.Geometry.Point3d)
            pStart = startPoint : pEnd = endPoint
        End Sub
        Friend Overrides ReadOnly Property VertexCount As Integer
            Get
                Return 2
            End Get
        End Property
        Friend Overrides Function Vertex(i As Integer) As Autodesk.AutoCAD.Geometry.Point2d
            Dim p As Autodesk.AutoCAD.Geometry.Point3d = If(i = 0, pStart, pEnd)
            Return New Autodesk.AutoCAD.Geometry.Point2d(p.X, p.Y)
        End Function
        Friend Overrides Sub SetVertex(i As Integer, p As Autodesk.AutoCAD.Geometry.Point2d)
            If i = 0 Then pStart = New Autodesk.AutoCAD.Geometry.Point3d(p.X, p.Y, pStart.Z) Else pEnd = New Autodesk.AutoCAD.Geometry.Point3d(p.X, p.Y, pEnd.Z)
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overrides Sub ReverseCurve()
            Dim p As Autodesk.AutoCAD.Geometry.Point3d = pStart
            pStart = pEnd : pEnd = p
        End Sub
    End Class

    Public Class Polyline
        Inherits Curve
        Private pPoints As New List(Of Autodesk.AutoCAD.Geometry.Point2d)
        Private pBulges As New List(Of Double)

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return pPoints.Count
            End Get
        End Property
        Friend Overrides ReadOnly Property VertexCount As Integer
            Get
                Return pPoints.Count
            End Get
        End Property
        Friend Overrides Function Vertex(i As Integer) As Autodesk.AutoCAD.Geometry.Point2d
            Return pPoints(i)
        End Function
        Friend Overrides Sub SetVertex(i As Integer, p As Autodesk.AutoCAD.Geometry.Point2d)
            pPoints(i) = p
        End Sub
        Friend Sub RemoveVertexAt(i As Integer)
            pPoints.RemoveAt(i)
            pBulges.RemoveAt(i)
        End Sub
        Friend Overrides Function SegmentBulge(i As Integer) As Double
            Return pBulges(i)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return pBulges(index)
        End Function
        ''' <summary>
        ''' The widths are ignored; AutoCAD stores them with the vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Autodesk.AutoCAD.Geometry.Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            pPoints.Insert(index, pt)
            pBulges.Insert(index, bulge)
        End Sub

        Public Overrides Function Clone() As Object
            Dim copy As Polyline = CType(MyBase.Clone(), Polyline)
            copy.pPoints = New List(Of Autodesk.AutoCAD.Geometry.Point2d)(pPoints)
            copy.pBulges = New List(Of Double)(pBulges)
            Return copy
        End Function

        Public Overrides Sub ReverseCurve()
            Dim n As Integer = pPoints.Count
            Dim bulges As New List(Of Double)
            For k As Integer = 0 To n - 1
                bulges.Add(-pBulges(((n - 2 - k) Mod n + n) Mod n))
            Next
            pPoints.Reverse()
            pBulges = bulges
        End Sub

        ''' <summary>Appends the curves that meet this one end to end, in either direction, until none is left that fits.</summary>
        Public Overrides Sub JoinEntities(others As Entity())
            Dim rest As New List(Of Curve)(others.OfType(Of Curve))
            Dim joined As Boolean = True
            Do While joined AndAlso rest.Count > 0
                joined = False
                For Each c As Curve In rest
                    Dim last As Autodesk.AutoCAD.Geometry.Point2d = pPoints(pPoints.Count - 1)
                    Dim reversed As Boolean
                    If c.Vertex(0).GetDistanceTo(last) < 0.000000001 Then
                        reversed = False
                    ElseIf c.Vertex(c.VertexCount - 1).GetDistanceTo(last) < 0.000000001 Then
                        reversed = True
                    Else
                        Continue For
                    End If
                    Dim n As Integer = c.VertexCount
                    For k As Integer = 1 To n - 1
                        Dim i As Integer = If(reversed, n - 1 - k, k)
                        pBulges(pBulges.Count - 1) = If(reversed, -c.SegmentBulge(i), c.SegmentBulge(i - 1))
                        pPoints.Add(c.Vertex(i))
                        pBulges.Add(0)
                    Next
                    rest.Remove(c)
                    joined = True
                    Exit For
                Next
            Loop
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable
        Public Property Name As String
        Private ReadOnly pEntities As New List(Of Entity)
        Public Function AppendEntity(ent As Entity) As ObjectId
            Database.AddObject(ent)
            pEntities.Add(ent)
            Return ent.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property ColorIndex As Short = 7
        Public Property LineWeight As Integer = -1
        Public Property Transparency As Integer
        Public Property Description As String = ""
        Public Property IsPlottable As Boolean = True
        Public Property IsFrozen As Boolean
        Public Property IsLocked As Boolean
        Public Property IsOff As Boolean
    End Class

    Public Class LayerTable
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly pLayers As New List(Of LayerTableRecord)
        ''' <summary>
        ''' A second layer with an existing name is accepted, whereas AutoCAD throws
        ''' eDuplicateRecordName.
        ''' </summary>
        Public Function Add(layer As LayerTableRecord) As ObjectId
            Database.AddObject(layer)
            pLayers.Add(layer)
            Return layer.ObjectId
        End Function
        Public Function Has(name As String) As Boolean
            Return Database.LayerId(name).IsValid
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Database.LayerId(name)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pLayers.Where(Function(l) Not l.IsErased).Select(Function(l) l.ObjectId).ToList.GetEnumerator
        End Function
    End Class
End Namespace
