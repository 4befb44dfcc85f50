' Stand-in for the AutoCAD Map 3D API (application, documents, editor and COM interop), plain and in memory.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property AcadApplication As Object = New Autodesk.AutoCAD.Interop.AcadApplication
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared ReadOnly Property DocumentManager As DocumentCollection
                Get
                    Return ApplicationServices.Application.DocumentManager
                End Get
            End Property
        End Class
    End Namespace

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document = New Document
        ''' <summary>
        ''' The template name is ignored, and the new document is neither added to the collection
        ''' nor made active. AutoCAD opens a new drawing from the template.
        ''' </summary>
        Public Function Add(templateFileName As String) As Document
            Return New Document
        End Function
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As Autodesk.AutoCAD.EditorInput.Editor
        Public ReadOnly Property AcadDocument As Object
        Public Event CommandFailed(sender As Object, e As CommandEventArgs)
        Public Sub New()
            Editor = New Autodesk.AutoCAD.EditorInput.Editor(Me)
            AcadDocument = New Autodesk.AutoCAD.Interop.AcadDocument(Me)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
        Friend Sub OnCommandFailed()
            RaiseEvent CommandFailed(Me, New CommandEventArgs)
        End Sub
    End Class

    Public Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' Does nothing here, whereas AutoCAD releases the document lock.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        OK = 5100
        [Error] = -5001
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(value As SelectionSet)
            Me.Value = value
            Status = If(value Is Nothing, PromptStatus.Error, PromptStatus.OK)
        End Sub
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly pIds As ObjectId()
        Private Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pIds.Select(Function(id) New SelectedObject(id)).GetEnumerator
        End Function
    End Class

    Public Class Editor
        Private ReadOnly pDoc As Autodesk.AutoCAD.ApplicationServices.Document
        Friend Sub New(doc As Autodesk.AutoCAD.ApplicationServices.Document)
            pDoc = doc
        End Sub
        ''' <summary>
        ''' Writes to the console, not to a command line.
        ''' </summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
        Public Sub UpdateScreen()
        End Sub
        ''' <summary>The model space entities that pass every filter value: 0 entity type, 8 layer (comma-separated names and wildcards), 67 space (0 model space).</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            For Each id As ObjectId In pDoc.Database.ModelSpace
                Dim ent As Entity = CType(id.Obj, Entity)
                Dim ok As Boolean = True
                For Each tv As TypedValue In If(filter Is Nothing, {}, filter.Values)
                    Select Case tv.TypeCode
                        Case 0 : ok = ok AndAlso MatchesPattern(ent.GetType.Name.Replace("DBPoint", "Point").Replace("Polyline", "LWPolyline"), tv.Value)
                        Case 8 : ok = ok AndAlso MatchesPattern(ent.Layer, tv.Value)
                        ' Only model space is searched, and any value other than 0 rejects every
                        ' entity, so a paper space filter selects nothing. AutoCAD also selects
                        ' paper space entities.
                        Case 67 : ok = ok AndAlso CInt(tv.Value) = 0
                    End Select
                Next
                If ok Then ids.Add(id)
            Next
            Return New PromptSelectionResult(If(ids.Count = 0, Nothing, SelectionSet.FromObjectIds(ids.ToArray)))
        End Function
        Friend Shared Function MatchesPattern(name As String, patterns As String) As Boolean
            For Each pattern As String In patterns.Split(","c)
                If name.ToUpper Like pattern.Trim.ToUpper Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop
    Namespace Common
        Public Enum AcRegenType
            acActiveViewport = 0
            acAllViewports = 1
        End Enum
        Public Interface IAcadLayer
            ReadOnly Property Name As String
        End Interface
        Public Class AcadLayer
            Implements IAcadLayer
            Public ReadOnly Property Name As String Implements IAcadLayer.Name
            Friend Sub New(name As String)
                Me.Name = name
            End Sub
        End Class
    End Namespace

    Public Interface IAcadDocument
        Function GetVariable(name As String) As Object
        Sub SetVariable(name As String, value As Object)
        ReadOnly Property Application As Object
        ReadOnly Property ActiveLayer As Common.AcadLayer
        Sub SendCommand(command As String)
        Sub Regen(whichViewports As Common.AcRegenType)
    End Interface

    Public Class AcadApplication
        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Return CType(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.AcadDocument, AcadDocument)
            End Get
        End Property
    End Class

    Public Class AcadDocument
        Implements IAcadDocument
        Private ReadOnly pDoc As Autodesk.AutoCAD.ApplicationServices.Document
        Private ReadOnly pVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"CMDDIA", 1}}
        Friend Sub New(doc As Autodesk.AutoCAD.ApplicationServices.Document)
            pDoc = doc
        End Sub
        Public Function GetVariable(name As String) As Object Implements IAcadDocument.GetVariable
            Return pVariables(name)
        End Function
        Public Sub SetVariable(name As String, value As Object) Implements IAcadDocument.SetVariable
            pVariables(name) = value
        End Sub
        Public ReadOnly Property Application As Object Implements IAcadDocument.Application
            Get
                Return Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
            End Get
        End Property
        Public ReadOnly Property ActiveLayer As Common.AcadLayer Implements IAcadDocument.ActiveLayer
            Get
                Return New Common.AcadLayer(CType(pDoc.Database.Clayer.Obj, LayerTableRecord).Name)
            End Get
        End Property
        ''' <summary>Runs a command or LISP expression at once; what fails raises the document's CommandFailed.</summary>
        Public Sub SendCommand(command As String) Implements IAcadDocument.SendCommand
            Dim cmd As String = command.Trim
            If cmd.ToUpper = "CANCELCMD" Then Return
            Dim m As System.Text.RegularExpressions.Match =
                System.Text.RegularExpressions.Regex.Match(cmd, "^\(map_topoclose\s+""([^""]*)""\s+""([^""]*)""[^)]*\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Try
                ' Only a (map_topoclose "a" "b" ...) expression and CANCELCMD are understood. Any
                ' other command runs nothing and raises CommandFailed, unlike AutoCAD, which runs
                ' any command or LISP expression.
                If Not m.Success Then Throw New Autodesk.Gis.Map.MapException("Unknown command")
                pDoc.Database.Topologies.Item(m.Groups(1).Value).CreateClosedPolylines(m.Groups(2).Value)
            Catch ex As Autodesk.Gis.Map.MapException
                pDoc.OnCommandFailed()
            End Try
        End Sub
        Public Sub Regen(whichViewports As Common.AcRegenType) Implements IAcadDocument.Regen
        End Sub
    End Class
End Namespace
