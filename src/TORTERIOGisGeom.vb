Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIOGisGeom
    ''' <summary>
    ''' A common base, so one list can hold points, polylines and polygons. Callers cast each item
    ''' back to its real type, as the example does with GisPolygon.
    ''' </summary>
    Public MustInherit Class GisGeomBase
    End Class

    Public Class GisPoint
        Inherits GisGeomBase
        Public Property Point As Autodesk.AutoCAD.Geometry.Point3d
        Public Sub New(ByVal Ent As Entity)
            ' Any entity that is not a DBPoint makes this cast throw InvalidCastException.
            Point = CType(Ent, DBPoint).Position
        End Sub
    End Class

    ''' <summary>
    ''' The points of one curve, arcs divided into points, and whether it is closed.
    ''' </summary>
    Public Class GisPolylineItem
        Public Property Points As Autodesk.AutoCAD.Geometry.Point3dCollection
        Public Property Closed As Boolean
        Public Sub New(ByVal CurveAct As Curve)
            ' A step of 0.01 turns each arc segment into 100 points: its start plus 99 inner ones.
            ' Consecutive points nearer than 0.0001 are dropped.
            Points = TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(CurveAct, 0.01, 0.0001)
            ' A closed curve's Points do not repeat the first point at the end, so readers need
            ' Closed to know that the ring closes.
            Closed = CurveAct.Closed
        End Sub
    End Class

    Public Class GisPolyline
        Inherits GisGeomBase
        Public Property Line As GisPolylineItem
        Public Sub New(ByVal CurveAct As Curve)
            Line = New GisPolylineItem(CurveAct)
        End Sub
    End Class

    Public Class GisPolygon
        Inherits GisGeomBase
        Public Property OuterRing As GisPolylineItem
        Public Property InnerRings As List(Of GisPolylineItem)
        ''' <summary>
        ''' Stores the ring and the list exactly as passed, without copying or checking them.
        ''' </summary>
        Public Sub New(ByVal OuterRing As GisPolylineItem, ByVal InnerRings As List(Of GisPolylineItem))
            Me.OuterRing = OuterRing
            Me.InnerRings = InnerRings
        End Sub
    End Class
End Namespace
