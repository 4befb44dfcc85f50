' Stand-in for the AutoCAD Map 3D API (drawing cleanup).
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.Gis.Map.Topology
    Public Class Variable
        Implements IDisposable
        Public Sub [Set](name As String, value As ResultBuffer)
            Throw New NotSupportedException
        End Sub
        Public Sub InsertActionToList(index As Integer, action As Integer, settings As Variable)
            Throw New NotSupportedException
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TopologyClean
        Implements IDisposable
        Public Sub Init(settings As Variable, reserved As Object)
            Throw New NotSupportedException
        End Sub
        Public Sub Start()
            Throw New NotSupportedException
        End Sub
        Public Sub GroupNext()
            Throw New NotSupportedException
        End Sub
        Public ReadOnly Property Completed As Boolean
        Public ReadOnly Property GroupType As Integer
        Public ReadOnly Property GroupSubType As Integer
        Public ReadOnly Property GroupErrorCount As Integer
        Public Sub GroupMark()
            Throw New NotSupportedException
        End Sub
        Public Sub GroupFix()
            Throw New NotSupportedException
        End Sub
        Public Sub [End]()
            Throw New NotSupportedException
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
