Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIOAcadConn
    ''' <summary>
    ''' Shared helpers that work on a caller's Transaction and the drawing's Editor. None of them
    ''' keeps state. Each one that catches an exception reports it through TORTERIOMessaging and
    ''' returns its default value.
    ''' </summary>
    Public Class TORTERIOAcTools
        ''' <summary>
        ''' Returns the id of layer LayerName, creating it with the given settings when it is
        ''' missing. An existing layer keeps its settings.
        ''' </summary>
        Public Shared Function createLayer(ByRef TrAct As Transaction,
                                           ByRef AcadDocDB As Database,
                                           ByVal LayerName As String,
                                           ByVal ColorIndex As Short,
                                           ByVal LineWeight As Integer,
                                           ByVal Transparency As Integer,
                                           ByVal Description As String,
                                           ByVal IsPlottable As Boolean,
                                           ByVal IsOn As Boolean,
                                           ByVal IsLocked As Integer) As ObjectId
            ' Set first so the result is Null when anything below throws. The caller learns of a
            ' failure only from that Null and the logged message.
            createLayer = ObjectId.Null
            Try
                Dim LayerTB As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)
                ' An existing layer is returned as it is, so every setting passed in is ignored
                ' for it.
                If LayerTB.Has(LayerName) Then
                    createLayer = LayerTB(LayerName)
                Else
                    ' Any non-zero IsLocked locks the layer. IsOn is stored inverted, as IsOff.
                    Dim NewLayer As New LayerTableRecord With {.Name = LayerName,
                                                               .ColorIndex = ColorIndex,
                                                               .LineWeight = LineWeight,
                                                               .Transparency = Transparency,
                                                               .Description = Description,
                                                               .IsPlottable = IsPlottable,
                                                               .IsOff = Not IsOn,
                                                               .IsLocked = IsLocked <> 0}
                    ' Add puts the record into the layer table. AddNewlyCreatedDBObject then ties
                    ' it to TrAct, so the layer is kept only if the caller commits, and an aborted
                    ' transaction takes it back.
                    createLayer = LayerTB.Add(NewLayer)
                    TrAct.AddNewlyCreatedDBObject(NewLayer, True)
                End If
            Catch ex As Exception
                ' Error_Default also puts the text on the command line, through MessageAdd.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer '" & LayerName & "' konnte nicht erstellt werden",
                                                           "TORTERIO.TORTERIOAcTools.createLayer",
                                                           ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Selects the entities on the named layers (comma-separated names and wildcards),
        ''' optionally only of the given entity types. Gives Nothing when none are found.
        ''' </summary>
        Public Shared Function getSelectionSet(ByRef Ed As Autodesk.AutoCAD.EditorInput.Editor,
                                               ByVal LayerNames As String,
                                               ByVal ModelSpaceOnly As Boolean,
                                               ByVal PaperSpaceOnly As Boolean,
                                               ByVal EntityTypes As String) As Autodesk.AutoCAD.EditorInput.SelectionSet
            getSelectionSet = Nothing
            Try
                ' DXF group 8 filters by layer name. A value such as "ROADS,BLD*" matches either
                ' pattern.
                Dim Filter As New List(Of TypedValue) From {New TypedValue(8, LayerNames)}
                ' Group 67 is the space flag: 0 for model space, 1 for paper space. Filter items
                ' must all match, so with both flags True the two conditions exclude each other
                ' and nothing is selected.
                If ModelSpaceOnly Then Filter.Add(New TypedValue(67, 0))
                If PaperSpaceOnly Then Filter.Add(New TypedValue(67, 1))
                ' Group 0 takes entity type names, comma-separated like the layers, for example
                ' "LWPOLYLINE,LINE".
                If Not String.IsNullOrEmpty(EntityTypes) Then Filter.Add(New TypedValue(0, EntityTypes))
                ' SelectAll searches the drawing without prompting the user.
                Dim Result As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = Ed.SelectAll(New Autodesk.AutoCAD.EditorInput.SelectionFilter(Filter.ToArray))
                ' Any other status, including the one given when nothing matches, leaves the
                ' result Nothing, so callers must test for it.
                If Result.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then getSelectionSet = Result.Value
            Catch ex As Exception
                ' Logged as Debug_Trace, so a failed selection reaches only the debug output, not
                ' the command line.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Auswahl der Layer '" & LayerNames & "'",
                                                           "TORTERIO.TORTERIOAcTools.getSelectionSet",
                                                           ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
            End Try
        End Function

        ''' <summary>
        ''' There is no Try here, so a null or erased id makes GetObject throw straight to the
        ''' caller.
        ''' </summary>
        Public Shared Function getObjectByObjectID(ByRef TrAct As Transaction,
                                                   ByVal ObjId As ObjectId,
                                                   ByVal Mode As OpenMode) As DBObject
            getObjectByObjectID = TrAct.GetObject(ObjId, Mode)
        End Function

        Public Shared Function getModelSpace(ByRef TrAct As Transaction,
                                             ByRef AcadDocDB As Database,
                                             ByVal Mode As OpenMode) As BlockTableRecord
            ' Model space is found through SymbolUtilityServices, so no block table has to be
            ' opened first.
            getModelSpace = TrAct.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(AcadDocDB), Mode)
        End Function

        Public Shared Function SelectionSet_to_ObjectIDCollection(ByRef SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet) As ObjectIdCollection
            ' Starts empty, so a Nothing selection set gives an empty collection instead of an
            ' error. getSelectionSet returns Nothing when nothing matches.
            SelectionSet_to_ObjectIDCollection = New ObjectIdCollection
            If SelSet IsNot Nothing Then SelectionSet_to_ObjectIDCollection = New ObjectIdCollection(SelSet.GetObjectIds)
        End Function

        Public Shared Function getObjectByHandle(ByRef TrAct As Transaction,
                                                 ByRef AcadDocDB As Database,
                                                 ByVal EntHandle As Long,
                                                 ByVal Mode As OpenMode) As DBObject
            ' The Long is wrapped in a Handle and looked up with createIfNotFound False. Nothing
            ' here catches, so an unknown handle throws to the caller.
            getObjectByHandle = TrAct.GetObject(AcadDocDB.GetObjectId(False, New Handle(EntHandle), 0), Mode)
        End Function
    End Class

    Public Class TORTERIOAcConn
        ''' <summary>
        ''' Writes Msg to the command line of the active document.
        ''' </summary>
        Public Shared Function AcSendMessage(ByVal Msg As String,
                                             ByVal NewLineAfter As Boolean,
                                             ByVal NewLineBefore As Boolean,
                                             ByVal UpdateScreen As Boolean) As Boolean
            ' Stays False when no document is active, and then nothing is written.
            AcSendMessage = False
            Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDocument_Current()
            If AcadDoc IsNot Nothing Then
                ' vbLf before and after gives the requested line breaks. MessageAdd passes
                ' NewLineAfter True, so each logged message ends its own line.
                AcadDoc.Editor.WriteMessage(If(NewLineBefore, vbLf, "") & Msg & If(NewLineAfter, vbLf, ""))
                If UpdateScreen Then AcadDoc.Editor.UpdateScreen()
                AcSendMessage = True
            End If
        End Function

        ''' <summary>
        ''' Sends a command to the active document, as if typed.
        ''' </summary>
        Public Shared Function AcSendCommand(ByVal Command As String) As Boolean
            AcSendCommand = False
            Try
                ' The appended vbCr acts as Enter and ends the command. If getAcadDocCOM gives
                ' Nothing, the call on it throws, the Catch reports it, and the result stays
                ' False.
                AcadVersionSpecific.getAcadDocCOM(AcadDocument_Current, True).SendCommand(Command & vbCr)
                AcSendCommand = True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Befehl '" & Command & "' konnte nicht gesendet werden",
                                                           "TORTERIO.TORTERIOAcConn.AcSendCommand",
                                                           ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End Function

        Public Shared Function AcadDocument_Current() As Autodesk.AutoCAD.ApplicationServices.Document
            AcadDocument_Current = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        End Function
    End Class

    Public Class AcadVersionSpecific
        Public Const FormatName_SHAPE As String = "SHP"

        ''' <summary>
        ''' The COM object of the document, or Nothing when it cannot be had.
        ''' </summary>
        Public Shared Function getAcadDocCOM(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                             ByVal ReportErrors As Boolean) As Autodesk.AutoCAD.Interop.IAcadDocument
            getAcadDocCOM = Nothing
            Try
                ' AcadDocument is typed Object and converted late to IAcadDocument. A failed
                ' conversion lands in the Catch like any other error.
                getAcadDocCOM = AcadDoc.AcadDocument
            Catch ex As Exception
                ' With ReportErrors False a failure is silent, and only the Nothing result shows
                ' it.
                If ReportErrors Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("COM-Dokument nicht verfügbar",
                                                               "TORTERIO.AcadVersionSpecific.getAcadDocCOM",
                                                               ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Disposes each of the three that is not Nothing, in this order, and returns True in every
        ''' case. The ByRef variables still point at the disposed objects, so callers must not use
        ''' them afterwards.
        ''' </summary>
        Public Shared Function MapClean2_Dispose(ByRef TopoClean As Autodesk.Gis.Map.Topology.TopologyClean,
                                                 ByRef Var As Autodesk.Gis.Map.Topology.Variable,
                                                 ByRef VarSub As Autodesk.Gis.Map.Topology.Variable) As Boolean
            MapClean2_Dispose = True
            If TopoClean IsNot Nothing Then TopoClean.Dispose()
            If Var IsNot Nothing Then Var.Dispose()
            If VarSub IsNot Nothing Then VarSub.Dispose()
        End Function
    End Class

    Public Class TORTERIOAcadLisp
        ''' <summary>
        ''' Has AutoCAD evaluate a LISP expression, followed by ExtraInput, through the COM
        ''' application, synchronously like typed input.
        ''' </summary>
        Public Shared Function LispEval(ByVal AcadAppCOM As Object,
                                        ByVal LispExpression As String,
                                        ByVal ExtraInput As String) As Boolean
            LispEval = False
            Try
                ' AcadAppCOM is Object, so ActiveDocument and SendCommand are bound late. A
                ' missing member or a COM error ends in the Catch and gives False. The final vbCr
                ' acts as Enter.
                AcadAppCOM.ActiveDocument.SendCommand(LispExpression & ExtraInput & vbCr)
                LispEval = True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei LISP-Auswertung",
                                                           "TORTERIO.TORTERIOAcadLisp.LispEval",
                                                           ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End Function
    End Class

    Public Class TORTERIOCurveSegmented
        ''' <summary>
        ''' The curve's points in order: straight segments as their end points, arc segments
        ''' (polyline bulges) divided at every ArcParamStep of the parameter. Points closer than
        ''' PointTolerance to the one before are left out.
        ''' </summary>
        Public Shared Function CurveToPoints_SegArcsOnly(ByRef CurveAct As Curve,
                                                         ByVal ArcParamStep As Double,
                                                         ByVal PointTolerance As Double) As Autodesk.AutoCAD.Geometry.Point3dCollection
            ' Set to an empty collection first, and Pts is assigned only at the end. So an
            ' exception anywhere gives an empty result, never a partial one.
            CurveToPoints_SegArcsOnly = New Autodesk.AutoCAD.Geometry.Point3dCollection
            Try
                ' Only a Polyline has bulges. For any other curve the cast gives Nothing, and only
                ' whole-number parameters are used.
                Dim Pline As Polyline = TryCast(CurveAct, Polyline)
                Dim Params As New List(Of Double)
                ' For a polyline, parameter i is vertex i, so EndParam counts the segments: 4 for
                ' a closed polyline of 4 vertices, 3 for an open one. Each segment adds its start
                ' parameter.
                For SegNo As Integer = 0 To CInt(CurveAct.EndParam) - 1
                    Params.Add(SegNo)
                    If Pline IsNot Nothing AndAlso Pline.GetBulgeAt(SegNo) <> 0 Then
                        ' An arc segment also gets SegNo plus multiples of ArcParamStep. The bound
                        ' SegNo + 1 - ArcParamStep/2 stops rounding in the running sum from adding
                        ' SegNo + 1, which the next segment adds itself. Example with step 0.25 on
                        ' segment 2: the loop gives 2.25, 2.5 and 2.75, then stops, because 3.0
                        ' exceeds 2.875.
                        For ParamAct As Double = SegNo + ArcParamStep To SegNo + 1 - ArcParamStep / 2 Step ArcParamStep
                            Params.Add(ParamAct)
                        Next
                    End If
                Next
                ' A closed curve ends where it starts, so its end parameter is left out to avoid
                ' repeating the first point. An open curve needs it for its last vertex.
                If Not CurveAct.Closed Then Params.Add(CurveAct.EndParam)
                Dim Pts As New Autodesk.AutoCAD.Geometry.Point3dCollection
                For Each ParamAct As Double In Params
                    Dim Pt As Autodesk.AutoCAD.Geometry.Point3d = CurveAct.GetPointAtParameter(ParamAct)
                    ' Each point is compared only with the last point kept. With tolerance 0.0001,
                    ' a vertex repeated at the same place, as at a zero-length segment, is kept
                    ' once.
                    If Pts.Count = 0 OrElse Pt.DistanceTo(Pts(Pts.Count - 1)) >= PointTolerance Then Pts.Add(Pt)
                Next
                CurveToPoints_SegArcsOnly = Pts
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Kurvensegmentierung",
                                                           "TORTERIO.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly",
                                                           ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End Function
    End Class
End Namespace
