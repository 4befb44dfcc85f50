Option Explicit On
Imports Autodesk
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData.Tables
Imports Autodesk.Gis.Map.Utilities
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.DatabaseServices
Partial Public Class QuavaVan
    ''' <summary>
    ''' Reset to False by MapTopoToClosedPoly before the LISP call and set to True by
    ''' EventHandler_PLinesCreated on the first object appended to the database. The LISP command
    ''' counts as successful only when this flag is True afterwards.
    ''' </summary>
    Private Shared pPlinesAdded As Boolean = False
    ''' <summary>
    ''' Reset by MapTopoToClosedPoly and set by EventHandler_CommandFailed whenever a command fails
    ''' while the handler is attached. A True value makes the closed-polyline conversion report
    ''' failure even if objects were appended.
    ''' </summary>
    Private Shared pCommandEndedWithError As Boolean = False

    ''' <summary>
    ''' Wraps the Map ActiveProject lookup so an exception becomes a Nothing result. Callers such as
    ''' getAttributes pass the result straight on, so a Nothing here surfaces as an exception in
    ''' their own Try blocks.
    ''' </summary>
    Public Shared Function getMapProjActive() As Autodesk.Gis.Map.Project.ProjectModel
        getMapProjActive = Nothing
        Try
            getMapProjActive = Gis.Map.HostMapApplicationServices.Application.ActiveProject
        Catch ex As Exception
            getMapProjActive = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the same project as getMapProjActive but typed as Object. The getMapODRecords2
    ''' overload that takes an Object TryCasts it back to ProjectModel, so the two are used as a
    ''' pair.
    ''' </summary>
    Public Shared Function getMapProjActiveExternal() As Object
        getMapProjActiveExternal = Nothing
        getMapProjActiveExternal = getMapProjActive()
    End Function
    ''' <summary>
    ''' Disposes the active project object whenever one is present and returns True in every case,
    ''' including when there was nothing to dispose.
    ''' </summary>
    Public Shared Function disposeMapProjActiveExternal() As Boolean
        disposeMapProjActiveExternal = True
        If Gis.Map.HostMapApplicationServices.Application.ActiveProject IsNot Nothing Then
            Gis.Map.HostMapApplicationServices.Application.ActiveProject.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Cleans copies instead of the selected entities. Each entity in SelSet is cloned onto
    ''' DestLayerName in model space, the copies are committed, and MapClean2 then cleans whatever
    ''' lies on that layer. Returns True only when at least the last copy succeeded and MapClean2
    ''' reported an error-free pass. Any earlier failure leaves the default False and writes a
    ''' message.
    ''' </summary>
    Public Shared Function MapClean(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                    ByRef SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                    ByVal DestLayerName As String,
                                    ByVal Tolerance As Double,
                                    ByVal MaxPassCount As Integer) As Boolean


        'prepare default return value
        MapClean = False

        ' Guards return before any lock or transaction is taken, so the Finally block below has
        ' nothing to release on these paths.
        If AcadDoc Is Nothing Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Aktuelles AutoCAD-Document nicht gültig",
                                              "QuavaVan.MapClean",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            Exit Function

        End If

        ' A SelSet with zero entries is treated like a missing one, because MapClean2 refuses to
        ' run on a layer without objects anyway.
        If SelSet Is Nothing OrElse SelSet.Count <= 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("keine Elemente zur Bereinigung übergeben",
                                              "QuavaVan.MapClean",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            Exit Function
        End If

        Dim ret As Boolean
        ' The layer name is both the copy target and the filter MapClean2 cleans, so an empty name
        ' would leave nothing to select.
        If String.IsNullOrEmpty(DestLayerName) Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("keine Layer für Bereinigung angegeben",
                                              "QuavaVan.MapClean",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            Exit Function
        End If

        ' Declared outside the Try so the Finally block can release both. The transaction is
        ' disposed before the lock, the reverse of the order in which they were taken.
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tr As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Try
            DocLock = AcadDoc.LockDocument
            tr = AcadDoc.Database.TransactionManager.StartTransaction

            ' Returns the id of DestLayerName inside the same transaction that later holds the
            ' erase and the copies. The check below shows the layer may already hold entities. An
            ' invalid id skips all work and ends in the 'Layer konnte nicht erstellt werden'
            ' message.
            Dim DestLayerId As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr,
                                                                            AcadDoc.Database,
                                                                            DestLayerName,
                                                                            7,
                                                                            -1,
                                                                            0,
                                                                            "",
                                                                            True,
                                                                            True,
                                                                            0)
            If DestLayerId.IsValid Then
                'create new Layer as working layer
                ret = True
                ' Selects everything already on the work layer. MapClean2 later cleans by layer
                ' name, so any entity left here would be cleaned together with the new copies.
                Dim SelSetCleanLayer As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, DestLayerName, True, False, Nothing)
                If SelSetCleanLayer IsNot Nothing AndAlso SelSetCleanLayer.Count > 0 Then
                    ' Answering No sets ret to False, so no copy is made and the transaction is
                    ' disposed uncommitted in Finally. MapClean then returns False without
                    ' touching the drawing.
                    If MsgBox("Es existieren bereits Elemente auf dem Bereinigungslayer, dieser Layer muss vor Bereinigung leer sein." & vbCrLf &
                              "Elemente löschen?", MsgBoxStyle.YesNo, "TORTERIOMap - Frage") = MsgBoxResult.Yes Then
                        For Each SelEnt As Autodesk.AutoCAD.EditorInput.SelectedObject In SelSetCleanLayer
                            ' The erase is only queued in the transaction. It becomes permanent
                            ' together with the copies at the Commit below, and is rolled back if
                            ' that Commit is never reached.
                            TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(tr, SelEnt.ObjectId, OpenMode.ForWrite).Erase(True)
                        Next
                    Else
                        ret = False
                    End If
                End If
                ' ret is reused from here on. It first means 'work layer ready' and is then reset
                ' to track the copy loop.
                If ret Then

                    'Copy to clean layer
                    '-------------------------------------------------------------
                    ret = False
                    ' Copies always go into model space opened for write, whatever space the
                    ' selected originals live in.
                    Dim SpaceDestCleanLayer As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr,
                                                                                                       AcadDoc.Database,
                                                                                                       OpenMode.ForWrite)

                    ' Each entity has its own Try, so one failing copy does not stop the loop. ret
                    ' ends up reflecting the last entity processed: with three entities where the
                    ' second fails and the third succeeds, ret is True.
                    For Each SelectedEnt As Autodesk.AutoCAD.EditorInput.SelectedObject In SelSet
                        Try
                            ' Erased ids are skipped without changing ret. A selection holding
                            ' only erased ids therefore leaves ret False and MapClean2 is never
                            ' called.
                            If Not SelectedEnt.ObjectId.IsErased Then
                                Dim SelectCopy As Entity
                                ' Clone yields a new object that is not yet in the database, which
                                ' is why it must be appended and registered below before the
                                ' transaction commits.
                                SelectCopy = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(tr, SelectedEnt.ObjectId, OpenMode.ForRead).Clone
                                If Not SelectCopy.XData Is Nothing AndAlso SelectCopy.XData.AsArray.GetUpperBound(0) > 0 Then
                                End If
                                'Fremdobjekt nach CleanLayer kopieren
                                SelectCopy.LayerId = DestLayerId
                                ' AppendEntity must come before AddNewlyCreatedDBObject. The
                                ' transaction can only take charge of an object that already has a
                                ' database owner.
                                SpaceDestCleanLayer.AppendEntity(SelectCopy)
                                tr.AddNewlyCreatedDBObject(SelectCopy, True)
                                ret = True
                            End If
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Kopieren eines Elements",
                                                             "QuavaVan.MapClean",
                                                             Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                            ' A failure on the last entity leaves ret False even though earlier
                            ' copies are kept by the Commit below, so MapClean2 is then skipped.
                            ret = False
                        End Try
                    Next
                    ' Committed before MapClean2 runs because MapClean2 opens its own transaction
                    ' and selects the work layer by name. Uncommitted copies would not be part of
                    ' that selection.
                    tr.Commit()

                End If

                ' The work layer is selected again after the commit; MapClean2 runs only if that
                ' new selection finds at least one entity.
                If ret Then
                    'reload selectionset
                    Dim SelSetCleaned As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, DestLayerName, True, False, Nothing)
                    If SelSetCleaned IsNot Nothing AndAlso SelSetCleaned.Count > 0 Then
                        ' MapClean2 is called while this method still holds its document lock and
                        ' passes PrintDebugInfo as True, so per-group statistics always appear
                        ' when cleaning starts from MapClean.
                        If MapClean2(AcadDoc, DestLayerName, Tolerance, True, MaxPassCount) Then
                            MapClean = True
                        End If
                    End If
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer konnte nicht erstellt werden",
                                                 "QuavaVan.MapClean",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Bereinigungsstart aufgetreten",
                                             "QuavaVan.MapClean",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        Finally
            ' A transaction still open here was never committed, so disposing it rolls back the
            ' queued erase and any copies. After the Commit above, disposing only releases it.
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Cleans every entity on the layers in LayerNames with the Map TopologyClean engine, in place.
    ''' It first makes the matching layers usable and checks that they hold objects, then runs
    ''' passes until two consecutive stages finish without errors or the pass budget runs out. The
    ''' result is True as soon as one pass reports zero errors and is never reset afterwards. In
    ''' every other case the function's default False is returned.
    ''' </summary>
    Public Shared Function MapClean2(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                     ByVal LayerNames As String,
                                     ByVal Tolerance As Double,
                                     ByVal PrintDebugInfo As Boolean,
                                     ByVal MaxPassCount As Integer) As Boolean

        ' The lock taken in the first Try is released only in the Finally of the second Try, so it
        ' spans both the layer check and the whole cleaning loop.
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tr As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        ' Only an exact 0 is replaced with the fallback below; a negative value is passed to the
        ' engine unchanged.
        Dim ToleranceAct As Double = Tolerance
        'default Tolerance in AutoCAD is 0.000001 meters
        If ToleranceAct = 0 Then ToleranceAct = 0.000001

        'check if layer(s) valid and vorhanden
        Dim DataOK As Boolean = True
        'check if valid Objects are in selected Layers
        Try
            DocLock = AcadDoc.LockDocument
            tr = AcadDoc.Database.TransactionManager.StartTransaction
            'Turning off layers can sweep some geometry
            Dim LayerFilter As String() = LayerNames.ToUpper.Replace(";", ",").Split(","c)
            ' The filter built above treats semicolons and commas alike and is uppercased, so
            ' 'road;bld*' becomes {'ROAD','BLD*'}. Each entry is used as a VB Like pattern against
            ' the uppercased layer name, so * and ? act as wildcards.
            Dim LayerTable As LayerTable = tr.GetObject(AcadDoc.Database.LayerTableId,
                                                        OpenMode.ForRead, False, True)
            ' Every valid, non-erased layer is opened for write, including layers that match no
            ' pattern.
            For Each LayerId As ObjectId In LayerTable
                If LayerId.IsValid AndAlso
                        Not LayerId.IsErased Then
                    Dim LayerTableRecord As LayerTableRecord = tr.GetObject(LayerId, OpenMode.ForWrite, False, True)
                    For i As Integer = LayerFilter.GetLowerBound(0) To LayerFilter.GetUpperBound(0)
                        ' Exit For stops at the first matching pattern, since one match is enough
                        ' to clear the frozen, locked and off flags.
                        If LayerTableRecord.Name.ToUpper Like LayerFilter(i) Then
                            If LayerTableRecord.IsFrozen Then LayerTableRecord.IsFrozen = False
                            If LayerTableRecord.IsLocked Then LayerTableRecord.IsLocked = False
                            If LayerTableRecord.IsOff Then LayerTableRecord.IsOff = False
                            Exit For
                        End If
                    Next
                    LayerTableRecord.Dispose()
                    LayerTableRecord = Nothing
                End If
            Next

            'adding test for layers without objects - Topologie gets messed up when zero objects are targeted
            Dim strSelection As String = LayerNames.Replace(";", ",")
            ' Unlike the uppercased filter above, this selection string keeps the original case
            ' and only turns semicolons into commas. It is passed to getSelectionSet to count the
            ' entities to be cleaned.
            Dim SelSetCleanLayer As Autodesk.AutoCAD.EditorInput.SelectionSet =
                TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, strSelection, True, False, "")
            ' An upper bound of 0 or more means at least one id. Zero ids cancel the function with
            ' a command-line message and a False result.
            If SelSetCleanLayer IsNot Nothing AndAlso SelSetCleanLayer.GetObjectIds IsNot Nothing AndAlso SelSetCleanLayer.GetObjectIds.GetUpperBound(0) >= 0 Then
                DataOK = True
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("No objects exist to cleanup, function cancelled.", True, False, True)
                DataOK = False
                MapClean2 = False
            End If
            ' The commit makes the thawed, unlocked and switched-on layer state permanent, so the
            ' layers stay that way after cleaning. It also runs when the selection turned out
            ' empty.
            tr.Commit()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Prüfung der Layer '" & LayerNames & "'",
                                             "TORTERIO.QuavaVan.MapClean2",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            ' Any exception in the layer check cancels cleaning. The transaction is disposed in
            ' the Finally below, but the document lock stays held until the outer Finally.
            DataOK = False
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
        End Try


        ' This Try has no Catch. An exception from the cleaning engine propagates to the caller
        ' after the Finally has released the lock.
        Try
        'Work only on layers with valid objects
        If DataOK Then
            ' The string constants are the TopologyClean variable names used in Var.Set. In the
            ' TypedValue pairs below, 70 carries a 16-bit integer, 40 a real and 1 a string,
            ' following the DXF group-code convention.
            Const CLEAN_TOL As String = "CLEAN_TOL"
            Const CONVERT As String = "CONVERT"
            Const ARC_TYPE As String = "ARC_TYPE"
            Const CIRCLE_TYPE As String = "CIRCLE_TYPE"
            Const LINE_TYPE As String = "LINE_TYPE"
            Const POLY3D_TYPE As String = "POLY3D_TYPE"
            Const INCLUDEOBJS_AUTOSELECT As String = "INCLUDEOBJS_AUTOSELECT"
            Const INCLUDEOBJS_LAYERS As String = "INCLUDEOBJS_LAYERS"
            Const MODE_2D As Integer = 1
            ' topoClean, Var and VarSub are built once on the first pass and reused for every
            ' later pass, so the action list keeps everything appended to it.
            Dim topoClean As Autodesk.Gis.Map.Topology.TopologyClean = Nothing
            Dim Var As Autodesk.Gis.Map.Topology.Variable = Nothing
            Dim VarSub As Autodesk.Gis.Map.Topology.Variable = Nothing
            Dim PassCount As Integer = 1
            ' False during the first stage. It is set after the first error-free pass and from
            ' then on adds the pseudo-node action and allows the loop to end on the next
            ' error-free pass.
            Dim Mode2DAdded As Boolean = False
            ' PassCount starts at 1 and the test is strict, so the first round runs at most
            ' MaxPassCount - 1 passes. With MaxPassCount = 5 that is passes 1 to 4. A MaxPassCount
            ' of 1 or less skips cleaning entirely and leaves MapClean2 False.
            Do While PassCount < MaxPassCount
                ' Sum of GroupErrorCount over all result groups of one pass. It decides whether
                ' the pass counts as error free.
                Dim PassErrors As Integer = 0
                If topoClean Is Nothing Then
                    'Initialisiere TopoCleaning
                    topoClean = New Autodesk.Gis.Map.Topology.TopologyClean
                    'Main Params
                    Var = New Autodesk.Gis.Map.Topology.Variable
                    ' Main options: 2D conversion mode, automatic object selection restricted to
                    ' the layers in INCLUDEOBJS_LAYERS, arcs, circles, lines and 3D polylines
                    ' enabled, and the effective tolerance.
                    Var.Set(CONVERT, New ResultBuffer(New TypedValue() {New TypedValue(70, MODE_2D)}))

                    Var.Set(INCLUDEOBJS_AUTOSELECT, New ResultBuffer(New TypedValue() {New TypedValue(70, 1)}))
                    ' Receives LayerNames exactly as passed in, with semicolons and original case,
                    ' unlike the comma-only string used for the selection check above.
                    Var.Set(INCLUDEOBJS_LAYERS, New ResultBuffer(New TypedValue() {New TypedValue(1, LayerNames)}))
                    Var.Set(ARC_TYPE, New ResultBuffer(New TypedValue() {New TypedValue(70, 1)}))
                    Var.Set(CIRCLE_TYPE, New ResultBuffer(New TypedValue() {New TypedValue(70, 1)}))
                    Var.Set(LINE_TYPE, New ResultBuffer(New TypedValue() {New TypedValue(70, 1)}))
                    Var.Set(POLY3D_TYPE, New ResultBuffer(New TypedValue() {New TypedValue(70, 1)}))
                    Var.Set(CLEAN_TOL, New ResultBuffer(New TypedValue() {New TypedValue(40, ToleranceAct)}))
                    'Sub Params
                    VarSub = New Autodesk.Gis.Map.Topology.Variable
                    ' Every action shares VarSub, so each action runs with the same tolerance and
                    ' 2D conversion mode as the main options.
                    VarSub.Set(CLEAN_TOL, New ResultBuffer(New TypedValue() {New TypedValue(40, ToleranceAct)}))
                    VarSub.Set(CONVERT, New ResultBuffer(New TypedValue() {New TypedValue(70, MODE_2D)}))
                    ' Actions are appended to the end of the list, -1 meaning end, and run in this
                    ' order. The action codes are the same values that come back as GroupType in
                    ' the statistics switch below.
                    Var.InsertActionToList(-1, 16, VarSub)    'Cluster
                    Var.InsertActionToList(-1, 2, VarSub)     'Cross
                    Var.InsertActionToList(-1, 4, VarSub)     'Undershoot
                    Var.InsertActionToList(-1, 1, VarSub)     'Short
                    Var.InsertActionToList(-1, 256, VarSub)   'Zero length
                    Var.InsertActionToList(-1, 8, VarSub)     'Duplicates
                End If
                ' Runs at the start of every pass once Mode2DAdded is True, appending action 32
                ' onto the reused Var each time.
                If Mode2DAdded Then Var.InsertActionToList(-1, 32, VarSub)   'Pseudo nodes
                'Start TopoCleaning
                '------------------------------------------------------------------
                topoClean.Init(Var, Nothing)
                ' Init hands the current option set to the engine and Start begins the pass. The
                ' result groups are then pulled one at a time with GroupNext.
                topoClean.Start()
                Dim Completed As Boolean = False
                'Start Loop through result-group
                Do While Not Completed

                    ' GroupNext is called before Completed is tested, so the call that reports
                    ' completion produces no group to process.
                    topoClean.GroupNext()
                    If topoClean.Completed Then
                        'check next Cleaning Pass
                        Completed = True
                    Else
                        'One group was processed, fix errors (if exist)
                        Dim GroupType As Integer = topoClean.GroupType
                        Dim GroupSubType As Integer = topoClean.GroupSubType
                        ' The error count of the current group feeds both the pass total and the
                        ' decision to mark and fix that group.
                        Dim GroupErrorCount As Integer = topoClean.GroupErrorCount

                        PassErrors += GroupErrorCount
                        'Print Statistic
                        If PrintDebugInfo Then

                            ' Stays empty for a group type or subtype the switch does not list, in
                            ' which case only the error count is printed.
                            Dim txtStat As String = ""
                            ' Labels are padded to a common width so the counts line up. For the
                            ' short action, subtype 1 is degenerate, 2 entities and 3 segments;
                            ' for undershoot, 4 is segment and 5 is vertex.
                            Select Case GroupType

                                Case 1              'Short, GroupSubType : SHORT_TYPE (ENTITIES, SEGMENTS, DEGENERATE)
                                    Select Case GroupSubType
                                        Case 1
                                            txtStat = "Short degenerate   "
                                        Case 2
                                            txtStat = "Short entities     "
                                        Case 3
                                            txtStat = "Short segments     "
                                    End Select

                                Case 2              'Cross, GroupSubType : not used
                                    txtStat = "Cross              "

                                Case 4              'Undershoot, GroupSubType : UNDERSHOOT_TYPE (VERTEX, SEGMENT)
                                    Select Case GroupSubType
                                        Case 4
                                            txtStat = "Undershoot segment "
                                        Case 5
                                            txtStat = "Undershoot vertex  "
                                    End Select

                                Case 8              'Duplicates, GroupSubType : not used
                                    txtStat = "Duplicates         "

                                Case 16             'Cluster, GroupSubType : not used
                                    txtStat = "Cluster            "

                                Case 32             'Pseudo nodes, GroupSubType : not used
                                    txtStat = "Pseudo nodes       "

                                Case 64             'Dangles, GroupSubType : not used
                                    txtStat = "Dangles            "

                                Case 128            'Simplify, GroupSubType : not used
                                    txtStat = "Simplify Objs      "

                                Case 256            'Zero length, GroupSubType : not used
                                    txtStat = "ZeroLength Objs    "

                                Case 512            'Apparent intersections, GroupSubType : not used
                                    txtStat = "Appearent Int      "

                                Case 1024           'Weed polylines, GroupSubType : not used
                                    txtStat = "Weed Polys         "

                            End Select
                            txtStat &= GroupErrorCount.ToString
                            ' The label and count are padded with spaces and cut to 79 characters.
                            ' 'Cross              ' (19 chars) with 3 errors gives 'Cross
                            ' 3' followed by 59 spaces, and the leading carriage return starts the
                            ' output at the line start.
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & Left(txtStat & Space(80), 79),
                                                                True, False, True)
                        End If
                        'Fix errors (if exist)
                        If GroupErrorCount > 0 Then
                            ' Groups without errors are neither marked nor fixed. Fixing changes
                            ' the drawing geometry in place, which is why later passes can find
                            ' new or fewer errors.
                            topoClean.GroupMark()
                            topoClean.GroupFix()
                        End If

                    End If
                Loop
                ' One summary per pass, printed whether or not PrintDebugInfo is set.
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Cleaning-Pass: " & PassCount.ToString & "   Summe behobener Fehler: " & PassErrors.ToString,
                                                    True, False, True)
                ' Incremented before the error check and the End call, so the failure message
                ' below shows the number of the next pass, not the one that failed.
                PassCount += 1

                'Check Cleaning state
                If PassErrors = 0 Then
                    ' Trace: pass 1 finds 12 errors; pass 2 finds 0, so the result becomes True
                    ' and Mode2DAdded is set; pass 3 adds pseudo nodes and finds 0, so the loop
                    ' exits. A pass with errors after this point does not clear the True.
                    MapClean2 = True
                    'Cleaning finished if Mode2D was done already
                    If Mode2DAdded = False Then
                        Mode2DAdded = True
                    Else
                        ' Exit Do leaves before topoClean.End for this last pass; the engine
                        ' objects are then handled by MapClean2_Dispose after the loop.
                        Exit Do
                    End If
                End If
                Try
                    ' Each pass is closed with End before the next Init. A failure here is
                    ' reported on the command line and the engine objects are handed to
                    ' MapClean2_Dispose, but the loop is not left.
                    topoClean.End()
                Catch ex As Exception
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Cleaning-Pass: " & PassCount.ToString & "   Fehler bei Bereinigung aufgetreten",
                                                        True, False, True)
                    AcadVersionSpecific.MapClean2_Dispose(topoClean, Var, VarSub)

                End Try
                ' The screen is refreshed after every pass so fixes made by GroupFix show up while
                ' further passes run.
                AcadDoc.Editor.UpdateScreen()
                ' The prompt appears only while the pseudo-node stage has not started. Once
                ' Mode2DAdded is set, the loop ends silently when PassCount reaches MaxPassCount,
                ' whether or not that last pass was error free.
                If Not Mode2DAdded AndAlso PassCount >= MaxPassCount Then
                    ' Reached only before any error-free pass, so answering No ends the loop with
                    ' the function still False.
                    Dim MsgResult As MsgBoxResult = MsgBox(
                        "Vorgegebene Anzahl an Bereinungsvorgängen wurde durchgeführt, es konnte noch nicht alles bereinigt werden" & vbCrLf &
                        "Weitere " & MaxPassCount.ToString & " Durchgänge ausführen?", MsgBoxStyle.YesNo)
                    If MsgResult = MsgBoxResult.Yes Then
                        ' Resetting to 0 instead of 1 gives every extra round the full
                        ' MaxPassCount passes. With MaxPassCount = 5, the first round runs 4
                        ' passes and each confirmed extension runs 5 more.
                        PassCount = 0
                    End If
                End If

            Loop
            ' Runs once after the loop, whether it ended by Exit Do or by the pass budget.
            AcadVersionSpecific.MapClean2_Dispose(topoClean, Var, VarSub)
        End If
        Finally
            ' Releases the lock taken before the layer check; the transaction of that phase was
            ' already disposed in the first Finally.
            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try
        AcadDoc.Editor.UpdateScreen()
        ' Regenerates through the COM ActiveDocument, which is AcadDoc only while AcadDoc is the
        ' active document. It runs after the lock is released.
        CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication).ActiveDocument.Regen(Autodesk.AutoCAD.Interop.Common.AcRegenType.acActiveViewport)
        ' The completion message appears only when the layer check passed, even if no pass
        ' finished without errors.
        If DataOK Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Geometry-cleaning finished", True, False, True)
    End Function

    ''' <summary>
    ''' Layer-name overload: selects all entities on SourceLayerName and delegates to the
    ''' selection-set overload. An empty selection or any exception, including one from the
    ''' delegate, yields False with no message from this method.
    ''' </summary>
    Public Shared Function createClosedPoly(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                            ByVal SourceLayerName As String,
                                            ByVal TopoLayer As String,
                                            ByVal TopoName As String,
                                            ByVal ClosedPolyLayer As String,
                                            ByVal IgnoreIncompleteAreas As Boolean) As Boolean


        createClosedPoly = False
        Try
            'Selectionset auslesen
            Dim SS As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, SourceLayerName, True, False, Nothing)
            If SS IsNot Nothing AndAlso SS.Count > 0 Then
                createClosedPoly = createClosedPoly(AcadDoc,
                                                    SS,
                                                    TopoLayer,
                                                    TopoName,
                                                    ClosedPolyLayer,
                                                    IgnoreIncompleteAreas)
            End If

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds a temporary polygon topology from SelSet, lets the Map command turn it into closed
    ''' polylines on ClosedPolyLayer, then deletes the topology but keeps its geometry. Returns True
    ''' only when both the topology and the conversion succeeded.
    ''' </summary>
    Public Shared Function createClosedPoly(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                            ByRef SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                            ByVal TopoLayer As String,
                                            ByVal TopoName As String,
                                            ByVal ClosedPolyLayer As String,
                                            ByVal IgnoreIncompleteAreas As Boolean) As Boolean

        Dim TransOK As Boolean

        createClosedPoly = False
        ' Checks happen before TransOK is set, so Nothing inputs leave the result False without
        ' any message.
        If AcadDoc Is Nothing Then Exit Function
        If SelSet Is Nothing OrElse SelSet.Count <= 0 Then Exit Function
        TransOK = True
        Try
            'Zuerst TEMP-TOPOLOGIE erzeugen (d.h. Elemente in topologie hinzufügen), damit man CLOSED-POLY-ERSATZ analysieren kann
            Dim TempTopoName As String = ""
            If TransOK Then
                ' MapTopoCreate returns the generated topology name, which differs from TopoName,
                ' or an empty string on failure. The returned name is what the later steps must
                ' use.
                TempTopoName = MapTopoCreate(AcadDoc,
                                             SelSet,
                                             TopoName,
                                             TopoLayer,
                                             IgnoreIncompleteAreas)
                TransOK = TempTopoName.Length > 0
            End If
            ' Skipped when the topology could not be created, so no LISP command runs on a missing
            ' topology.
            If TransOK Then TransOK = MapTopoToClosedPoly(AcadDoc, TempTopoName, ClosedPolyLayer)
            ' Runs on every path that reaches it, including failed ones. SendMessage False keeps
            ' it silent when no topology of that name exists, and DeleteGeometry False leaves the
            ' topology's entities in the drawing.
            MapTopoDelete(TempTopoName, False, False)
            'all OK
            If TransOK Then
                createClosedPoly = True
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung geschlossener Polylinien",
                                             "TORTERIO.QuavaVan.createClosedPoly",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Creates a polygon topology from SelSet under a unique, time-stamped name and returns that
    ''' name, or an empty string when the layer or the topology could not be created. The
    ''' destination layer is created and committed first, then made the current layer while Map
    ''' builds the topology, and the previous current layer is restored afterwards.
    ''' </summary>
    Private Shared Function MapTopoCreate(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                          ByRef SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                          ByVal TopoName As String,
                                          ByVal DestLayerName As String,
                                          ByVal IgnoreIncompleteAreas As Boolean) As String


        Dim retData As String = ""
        ' This overload only builds polygon topologies; the public MapTopoCreate overloads take
        ' the type as a parameter.
        Dim TopoType As Gis.Map.Topology.TopologyTypes = Gis.Map.Topology.TopologyTypes.Polygon
        Dim MapTopo As Gis.Map.Topology.TopologyModel = Nothing
        Dim MapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
        If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
            ' The lock covers layer creation, the current-layer switch and the topology creation,
            ' and is released in the Finally below.
            Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = AcadDoc.LockDocument
            Dim tr As Autodesk.AutoCAD.DatabaseServices.Transaction = AcadDoc.Database.TransactionManager.StartTransaction
            'Save Clayer
            Dim ClayerSave As ObjectId = AcadDoc.Database.Clayer
            Dim DestLayerId As ObjectId
            Try
            DestLayerId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, AcadDoc.Database, DestLayerName, 7, -1, 0, "",
                                                             True, True, 0)
            If DestLayerId.IsValid Then
                If Not tr Is Nothing Then
                    ' The transaction is committed and cleared before the topology is created, so
                    ' the new layer exists in the database and no transaction of this method stays
                    ' open while Map works. Setting tr to Nothing stops the Finally from disposing
                    ' it twice.
                    tr.Commit()
                    tr.Dispose()
                    tr = Nothing
                End If
                AcadDoc.Database.Clayer = DestLayerId
                Dim GeomIds As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(SelSet)
                Try
                    ' Appends a 10-digit time (12-hour hours, minutes, seconds, four fraction
                    ' digits) and keeps the last 16 characters. At 02:03:27.1234 with TopoName
                    ' 'TEMPTOPO' the result is 'MPTOPO0203271234', so at most six characters of
                    ' TopoName survive.
                    Dim TopoNameAct = Right(TopoName & Format(Now, "hhmmssffff"), 16)
                    If IgnoreIncompleteAreas Then
                        ' The same GeomIds collection is passed for all three id arguments.
                        ' IgnoreIncompleteAreas adds SplitAtCrossings to the undershoot option;
                        ' otherwise only the undershoot option is used.
                        MapApp.ActiveProject.Topologies.Create(TopoNameAct, GeomIds, GeomIds, GeomIds, TopoType,
                                                               Autodesk.Gis.Map.Topology.CreateOptions.UndershootThreshold +
                                                               Autodesk.Gis.Map.Topology.CreateOptions.SplitAtCrossings)
                    Else
                        MapApp.ActiveProject.Topologies.Create(TopoNameAct, GeomIds, GeomIds, GeomIds, TopoType,
                                                               Autodesk.Gis.Map.Topology.CreateOptions.UndershootThreshold)
                    End If

                    ' The lookup by name confirms the topology exists before its name is returned.
                    ' Only after this line succeeds does retData stop being an empty string.
                    MapTopo = MapApp.ActiveProject.Topologies.Item(TopoNameAct)
                    'Gib TempTopoHandle zurück
                    retData = TopoNameAct

                Catch exMap As Autodesk.Gis.Map.MapException
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieerstellung",
                                                     "TORTERIO.QuavaVan.MapTopoCreate",
                                                     exMap, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieerstellung",
                                                     "TORTERIO.QuavaVan.MapTopoCreate",
                                                     ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End Try
            Else
                ' The layer failure is reported on the command line, and the empty return value
                ' makes createClosedPoly stop.
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Layer '" & DestLayerName & "' konnte nicht erzeugt werden", True, False, True)
            End If


            'Restore Environment
            AcadDoc.Database.Clayer = ClayerSave
            Finally
                ' tr is Nothing once committed above. When the layer id was invalid, disposing the
                ' uncommitted transaction rolls back whatever createLayer did in it.
                If Not tr Is Nothing Then tr.Dispose()
                If Not DocLock Is Nothing Then
                    DocLock.Dispose()
                    DocLock = Nothing
                End If
            End Try
        Else
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("keine Geometrie für Topologiebildung vorhanden", True, False, True)
        End If
        MapTopoCreate = retData
    End Function

    ''' <summary>
    ''' Deletes a topology in the active Map project by name and returns True only when
    ''' Topologies.Delete did not throw. It works on the MDI active document, not on a document
    ''' passed in, and closes the topology first if it is open.
    ''' </summary>
    Public Shared Function MapTopoDelete(ByVal TopoName As String,
                                         ByVal SendMessage As Boolean,
                                         ByVal DeleteGeometry As Boolean) As Boolean
        MapTopoDelete = False
        Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = AcadDoc.LockDocument
        Dim MapAPP As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application

        ' The existence check is limited to the project scope. When no such topology exists the
        ' function returns False and, if SendMessage is set, says so.
        If MapAPP.ActiveProject.Topologies.Exists(TopoName, Autodesk.Gis.Map.Topology.TopologyScope.Project) Then
            Dim Topos As Autodesk.Gis.Map.Topology.Topologies = MapAPP.ActiveProject.Topologies
            Dim Topo As Autodesk.Gis.Map.Topology.TopologyModel = Topos.Item(TopoName)
            If Not Topo.Status = Autodesk.Gis.Map.Topology.Status.Closed Then Topo.Close()
            Try
                ' DeleteGeometry decides whether the topology's drawing entities are erased as
                ' well; createClosedPoly passes False to keep them.
                Topos.Delete(TopoName, DeleteGeometry)
                MapTopoDelete = True
            Catch ex As Exception
                If SendMessage Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Deleting temporary Topology ended up in error", True, False, True)
                MapTopoDelete = False
            End Try

            ' Sent after the Try, so with SendMessage set the 'finished' text follows the error
            ' text when Delete failed.
            If SendMessage Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Deleting temporary Topology finished", True, False, True)
        Else
            If SendMessage Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("No Topology found to delete ('" & TopoName & "')", True, False, True)
        End If
        ' Released only at the end of the normal path; the existence check and the Close call lie
        ' outside any Try.
        If DocLock IsNot Nothing Then
            DocLock.Dispose()
            DocLock = Nothing
        End If

    End Function
    ''' <summary>
    ''' Reports whether a topology of that name exists in the active project, using the one-argument
    ''' Exists. An exception is reported and answered with False.
    ''' </summary>
    Public Shared Function MapTopoExists(TopoName As String) As Boolean
        MapTopoExists = False
        Try
            Dim MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application
            MapTopoExists = MapApp.ActiveProject.Topologies.Exists(TopoName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Diagnose, ob Topologie '" & TopoName & "' bereits existiert",
                                             "TORTERIO.QuavaVan.MapTopoExists",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Selection-set overload: converts the selections to ObjectIdCollections and delegates to the
    ''' collection overload, returning its Boolean. At least the geometry or the node selection must
    ''' hold an entity; labels alone are not enough.
    ''' </summary>
    Public Shared Function MapTopoCreate(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                          ByRef SelSetGeometry As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                          ByRef SelSetNodes As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                          ByRef SelSetLables As Autodesk.AutoCAD.EditorInput.SelectionSet,
                                          ByVal TopoName As String,
                                          ByVal IgnoreIncompleteAreas As Boolean,
                                          ByVal TopoType As Integer) As Boolean

        Dim RV As Boolean = False
        'Check if geometly has to be added, check if at least one Geom-Object is valid
        If (SelSetGeometry IsNot Nothing AndAlso SelSetGeometry.Count > 0) OrElse
           (SelSetNodes IsNot Nothing AndAlso SelSetNodes.Count > 0) Then
            Dim GeomIds As New ObjectIdCollection
            If SelSetGeometry IsNot Nothing Then
                ' A Nothing selection keeps the empty collection created above, so the delegate
                ' always receives three non-Nothing collections.
                GeomIds = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(SelSetGeometry)
            End If
            Dim NodeIds As New ObjectIdCollection
            ' Node ids are kept only for TopoType 1 (linear) or 2 (point); for polygon topologies
            ' the node selection is ignored.
            If TopoType = 1 OrElse TopoType = 2 Then
                If SelSetNodes IsNot Nothing Then
                    NodeIds = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(SelSetNodes)
                End If
            End If
            Dim LableIDs As New ObjectIdCollection
            If SelSetLables IsNot Nothing Then
                LableIDs = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(SelSetLables)
            End If
            RV = MapTopoCreate(AcadDoc,
                               GeomIds,
                               NodeIds,
                               LableIDs,
                               TopoName,
                               IgnoreIncompleteAreas,
                               TopoType)
        Else
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("keine Geometrie für Topologiebildung vorhanden", True, False, True)
            RV = False
        End If
        MapTopoCreate = RV
    End Function

    ''' <summary>
    ''' Creates a topology of the given type from id collections and returns True when it can be
    ''' looked up by name afterwards. Unlike the private overload, the name is not time-stamped:
    ''' TopoName is only cut to its last 16 characters.
    ''' </summary>
    Public Shared Function MapTopoCreate(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                          ByRef GeometryIDs As ObjectIdCollection,
                                          ByRef NodeIDs As ObjectIdCollection,
                                          ByRef LableIDs As ObjectIdCollection,
                                          ByVal TopoName As String,
                                          ByVal IgnoreIncompleteAreas As Boolean,
                                          ByVal TopoType As Integer) As Boolean

        Dim RV As Boolean = False
        Dim MapTopo As Autodesk.Gis.Map.Topology.TopologyModel = Nothing

        Dim topoCreateType As Gis.Map.Topology.TopologyTypes

        ' 0 is polygon, 1 linear and 2 point. Any other value leaves topoCreateType at the default
        ' value of TopologyTypes.
        Select Case TopoType
            Case 0
                topoCreateType = Gis.Map.Topology.TopologyTypes.Polygon
            Case 1
                topoCreateType = Gis.Map.Topology.TopologyTypes.Linear
            Case 2
                topoCreateType = Gis.Map.Topology.TopologyTypes.Point
        End Select

        Dim MapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
        ' Same guard as the selection-set overload, repeated because this overload is also public
        ' and can be called directly.
        If (GeometryIDs IsNot Nothing AndAlso GeometryIDs.Count > 0) OrElse
           (NodeIDs IsNot Nothing AndAlso NodeIDs.Count > 0) Then
            Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = AcadDoc.LockDocument
            Dim GeomIds As New ObjectIdCollection
            If GeometryIDs IsNot Nothing Then
                GeomIds = GeometryIDs
            End If
            Dim NodeIdsAct As New ObjectIdCollection
            If TopoType = 1 OrElse TopoType = 2 Then
                If NodeIDs IsNot Nothing Then
                    NodeIdsAct = NodeIDs
                End If
            End If
            Dim LableIdsAct As New ObjectIdCollection
            If LableIDs IsNot Nothing Then
                LableIdsAct = LableIDs
            End If

            Try
                ' Names longer than 16 characters lose characters at the front:
                ' 'PARCELS_2_OVERLAY' (17 chars) becomes 'ARCELS_2_OVERLAY'. Callers that later
                ' look the topology up by TopoName must apply the same cut.
                Dim topoNameShort = Right(TopoName, 16)
                If IgnoreIncompleteAreas Then
                    ' Both branches pass the same fixed tolerance as the last argument.
                    ' IgnoreIncompleteAreas again adds SplitAtCrossings to the undershoot option.
                    MapApp.ActiveProject.Topologies.Create(topoNameShort, GeomIds, NodeIdsAct, LableIdsAct,
                                                           topoCreateType,
                                                           Autodesk.Gis.Map.Topology.CreateOptions.UndershootThreshold +
                                                            Autodesk.Gis.Map.Topology.CreateOptions.SplitAtCrossings, 0.00001)
                Else
                    MapApp.ActiveProject.Topologies.Create(topoNameShort, GeomIds, NodeIdsAct, LableIdsAct,
                                                           topoCreateType,
                                                           Autodesk.Gis.Map.Topology.CreateOptions.UndershootThreshold, 0.00001)
                End If

                MapTopo = MapApp.ActiveProject.Topologies.Item(topoNameShort)
                ' Success means only that the lookup returned a model; the model is not opened or
                ' checked further.
                RV = (MapTopo IsNot Nothing)


            Catch exMap As Autodesk.Gis.Map.MapException
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieerstellung",
                                                 "TORTERIO.QuavaVan.MapTopoCreate",
                                                 exMap, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                RV = False
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieerstellung",
                                                 "TORTERIO.QuavaVan.MapTopoCreate",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                RV = False
            End Try

            ' The lock is released after the Try because both Catch clauses handle every exception
            ' raised during creation.
            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        Else
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("keine Geometrie für Topologiebildung vorhanden", True, False, True)
            RV = False
        End If
        MapTopoCreate = RV
    End Function
    ''' <summary>
    ''' Runs an identity overlay of TopoName1 with TopoName2 into a new topology TopoNameResult.
    ''' Both inputs must exist, the result must not exist yet, and only the second input is required
    ''' to be a polygon topology. Returns True when the result topology exists afterwards. All three
    ''' topologies are closed and the lock released in Finally.
    ''' </summary>
    Public Shared Function MapTopoOverlayIdentity(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                  ByVal TopoName1 As String,
                                                  ByVal TopoName2 As String,
                                                  ByVal TopoNameResult As String) As Boolean


        MapTopoOverlayIdentity = False
        'This function starts an Identity overlay process taking TopoName1 and TopoName2 as inputs to create an TopoNameResult.

        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim mapTopo1 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopo2 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopoResult As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim mapTopos As Autodesk.Gis.Map.Topology.Topologies = mapApp.ActiveProject.Topologies


            ' Becomes True only when all three name checks pass; each failed check writes its own
            ' message and leaves it False.
            Dim StartOverlay As Boolean = False
            If mapTopos.Exists(TopoName1) Then
                If mapTopos.Exists(TopoName2) Then
                    If Not mapTopos.Exists(TopoNameResult) Then
                        StartOverlay = True
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("ErgebnisTopologie '" & TopoNameResult & "' existiert bereits",
                                                         "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                                         Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName2 & "' existiert nicht",
                                                     "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName1 & "' existiert nicht",
                                                 "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End If

            'Check TopoType2
            If StartOverlay Then
                mapTopo1 = mapTopos.Item(TopoName1)
                mapTopo2 = mapTopos.Item(TopoName2)
                ' The second topology is opened only long enough to read its type and is closed
                ' again below, so the later Open(Read) starts from a closed model.
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Opened Then mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)
                ' The type of the first topology is never checked; a non-polygon second topology
                ' stops the overlay with a message.
                If Not mapTopo2.IsPolygonType Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName2 & "' ist nicht vom Typ 'Polygon/Fläche', keine Verschneidung möglich",
                                                     "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    StartOverlay = False
                End If
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then mapTopo2.Close()
            End If
            'Start Overlaying
            If StartOverlay Then
                ' The document is locked only once the checks have passed, right before the
                ' overlay writes new entities and the result topology.
                DocLock = AcadDoc.LockDocument

                mapTopo1.Open(Gis.Map.Topology.OpenMode.Read)
                mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)

                Dim ptCreationSettings As Gis.Map.Topology.PointCreationSettings
                Dim edgeCreationSettings As Gis.Map.Topology.EntityCreationSettings
                Dim ODTableDef As Gis.Map.Topology.ObjectDataTable

                ' Both creation settings carry TopoNameResult, and the same objects go to both
                ' source topologies so nodes and edges from either side are created alike.
                ptCreationSettings = New Gis.Map.Topology.PointCreationSettings(TopoNameResult, 0, True, "ACAD_POINT")
                edgeCreationSettings = New Gis.Map.Topology.EntityCreationSettings(TopoNameResult, 0)

                'Set the creation settings for the output topology
                'Use the same settings for both the source topologies
                mapTopo1.SetNodeCreationSettings(ptCreationSettings)
                ' Edge settings are set right after node settings on each source; the overlay call
                ' below reads them from both.
                mapTopo1.SetEdgeCreationSettings(edgeCreationSettings)

                mapTopo2.SetNodeCreationSettings(ptCreationSettings)
                mapTopo2.SetEdgeCreationSettings(edgeCreationSettings)

                'Create a (dummy) ODTable structure for overlaying
                ODTableDef.ODTableName = TopoNameResult
                ' Name and description of the object-data table definition are both
                ' TopoNameResult; the structure is passed to the overlay call that follows.
                ODTableDef.ODTableDescription = TopoNameResult

                'Perform the overlay
                mapTopo1.Identity(mapTopo2, TopoNameResult, TopoNameResult, ODTableDef)

                'Valdiate if topo exists
                If MapTopoExists(TopoNameResult) Then
                    ' Opened only so the Finally block can close it; a result that cannot be found
                    ' leaves the function False without a message.
                    mapTopoResult = mapTopos.Item(TopoNameResult)
                    MapTopoOverlayIdentity = True
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieüberlagerung",
                                                "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                                ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            MapTopoOverlayIdentity = False

        Finally
            ' Closes each model that was fetched and is not already closed; a model still Nothing
            ' because an early check failed is skipped.
            If mapTopo1 IsNot Nothing AndAlso
                Not mapTopo1.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo1.Close()
            End If
            If mapTopo2 IsNot Nothing AndAlso
                Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo2.Close()
            End If
            If mapTopoResult IsNot Nothing AndAlso
                Not mapTopoResult.Status = Gis.Map.Topology.Status.Closed Then
                mapTopoResult.Close()
            End If


            ' Released last, after all topologies are closed.
            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Union counterpart of MapTopoOverlayIdentity, with the same checks, settings and clean-up;
    ''' only the overlay call differs.
    ''' </summary>
    Public Shared Function MapTopoOverlayUnion(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                               ByVal TopoName1 As String,
                                               ByVal TopoName2 As String,
                                               ByVal TopoNameResult As String) As Boolean
        'This function starts an Union overlay process taking TopoName1 and TopoName2 as inputs to create an TopoNameResult.
        MapTopoOverlayUnion = False
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim mapTopo1 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopo2 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopoResult As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim mapTopos As Autodesk.Gis.Map.Topology.Topologies = mapApp.ActiveProject.Topologies


            Dim StartOverlay As Boolean = False
            If mapTopos.Exists(TopoName1) Then
                If mapTopos.Exists(TopoName2) Then
                    If Not mapTopos.Exists(TopoNameResult) Then
                        StartOverlay = True
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("ErgebnisTopologie '" & TopoNameResult & "' existiert bereits",
                                                         "TORTERIO.QuavaVan.MapTopoOverlayUnion",
                                                         Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName2 & "' existiert nicht",
                                                     "TORTERIO.QuavaVan.MapTopoOverlayUnion",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName1 & "' existiert nicht",
                                                 "TORTERIO.QuavaVan.MapTopoOverlayUnion",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End If

            'Check TopoType2
            If StartOverlay Then
                ' As in the identity overlay, only the second topology is opened here, to check
                ' that it is a polygon topology.
                mapTopo1 = mapTopos.Item(TopoName1)
                mapTopo2 = mapTopos.Item(TopoName2)
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Opened Then mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)
                If Not mapTopo2.IsPolygonType Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Topologie '" & TopoName2 & "' ist nicht vom Typ 'Polygon/Fläche', keine Verschneidung möglich",
                                                     "TORTERIO.QuavaVan.MapTopoOverlayUnion",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    StartOverlay = False
                End If
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then mapTopo2.Close()
            End If
            'Start Overlaying
            If StartOverlay Then
                ' The lock is taken only after all checks passed and is released in Finally.
                DocLock = AcadDoc.LockDocument
                mapTopo1.Open(Gis.Map.Topology.OpenMode.Read)
                mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)

                Dim ptCreationSettings As Gis.Map.Topology.PointCreationSettings
                Dim edgeCreationSettings As Gis.Map.Topology.EntityCreationSettings
                Dim ODTableDef As Gis.Map.Topology.ObjectDataTable

                ptCreationSettings = New Gis.Map.Topology.PointCreationSettings(TopoNameResult, 0, True, "ACAD_POINT")
                edgeCreationSettings = New Gis.Map.Topology.EntityCreationSettings(TopoNameResult, 0)

                'Set the creation settings for the output topology
                'Use the same settings for both the source topologies
                mapTopo1.SetNodeCreationSettings(ptCreationSettings)
                mapTopo1.SetEdgeCreationSettings(edgeCreationSettings)

                mapTopo2.SetNodeCreationSettings(ptCreationSettings)
                mapTopo2.SetEdgeCreationSettings(edgeCreationSettings)

                'Create a (dummy) ODTable structure for overlaying
                ODTableDef.ODTableName = TopoNameResult
                ' Name and description for the table definition match the identity overlay, both
                ' TopoNameResult.
                ODTableDef.ODTableDescription = TopoNameResult

                'Perform the overlay
                mapTopo1.Union(mapTopo2, TopoNameResult, TopoNameResult, ODTableDef)

                'Valdiate if topo exists
                If MapTopoExists(TopoNameResult) Then
                    ' Success is judged by MapTopoExists on the result name, not by the return of
                    ' the Union call.
                    mapTopoResult = mapTopos.Item(TopoNameResult)
                    MapTopoOverlayUnion = True
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieüberlagerung",
                                             "TORTERIO.QuavaVan.MapTopoOverlayUnion",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            MapTopoOverlayUnion = False

        Finally
            If mapTopo1 IsNot Nothing AndAlso
                Not mapTopo1.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo1.Close()
            End If
            If mapTopo2 IsNot Nothing AndAlso
                Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo2.Close()
            End If
            If mapTopoResult IsNot Nothing AndAlso
                Not mapTopoResult.Status = Gis.Map.Topology.Status.Closed Then
                mapTopoResult.Close()
            End If


            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Clip counterpart of the other overlays, with the same order of checks, settings and
    ''' clean-up. Its precheck messages go through MessageAdd2 instead of MessageAdd.
    ''' </summary>
    Public Shared Function MapTopoOverlayClip(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                              ByVal TopoName1 As String,
                                              ByVal TopoName2 As String,
                                              ByVal TopoNameResult As String) As Boolean

        MapTopoOverlayClip = False
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim mapTopo1 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopo2 As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Dim mapTopoResult As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim mapTopos As Autodesk.Gis.Map.Topology.Topologies = mapApp.ActiveProject.Topologies


            Dim StartOverlay As Boolean = False
            If mapTopos.Exists(TopoName1) Then
                If mapTopos.Exists(TopoName2) Then
                    If Not mapTopos.Exists(TopoNameResult) Then
                        StartOverlay = True
                    Else
                        ' A result name that already exists stops the clip; an existing topology
                        ' is never overwritten.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("ErgebnisTopologie '" & TopoNameResult & "' existiert bereits",
                                                          Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topologie '" & TopoName2 & "' existiert nicht",
                                                      Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topologie '" & TopoName1 & "' existiert nicht",
                                                  Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End If

            'Check TopoType2
            If StartOverlay Then
                mapTopo1 = mapTopos.Item(TopoName1)
                mapTopo2 = mapTopos.Item(TopoName2)
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Opened Then mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)
                If Not mapTopo2.IsPolygonType Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topologie '" & TopoName2 & "' ist nicht vom Typ 'Polygon/Fläche', keine Verschneidung möglich",
                                                      Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    StartOverlay = False
                End If
                If Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then mapTopo2.Close()
            End If
            'Start Overlaying
            If StartOverlay Then
                DocLock = AcadDoc.LockDocument
                mapTopo1.Open(Gis.Map.Topology.OpenMode.Read)
                mapTopo2.Open(Gis.Map.Topology.OpenMode.Read)

                Dim ptCreationSettings As Gis.Map.Topology.PointCreationSettings
                Dim edgeCreationSettings As Gis.Map.Topology.EntityCreationSettings
                Dim ODTableDef As Gis.Map.Topology.ObjectDataTable

                ptCreationSettings = New Gis.Map.Topology.PointCreationSettings(TopoNameResult, 0, True, "ACAD_POINT")
                edgeCreationSettings = New Gis.Map.Topology.EntityCreationSettings(TopoNameResult, 0)

                'Set the creation settings for the output topology
                'Use the same settings for both the source topologies
                mapTopo1.SetNodeCreationSettings(ptCreationSettings)
                mapTopo1.SetEdgeCreationSettings(edgeCreationSettings)

                mapTopo2.SetNodeCreationSettings(ptCreationSettings)
                mapTopo2.SetEdgeCreationSettings(edgeCreationSettings)

                'Create a (dummy) ODTable structure for overlaying
                ODTableDef.ODTableName = TopoNameResult
                ODTableDef.ODTableDescription = TopoNameResult

                'Perform the overlay
                mapTopo1.Clip(mapTopo2, TopoNameResult, TopoNameResult, ODTableDef)

                'Valdiate if topo exists
                If MapTopoExists(TopoNameResult) Then
                    ' The result model is fetched only so Finally can close it.
                    mapTopoResult = mapTopos.Item(TopoNameResult)
                    MapTopoOverlayClip = True
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologieüberlagerung",
                                             "TORTERIO.QuavaVan.MapTopoOverlayIdentity",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            MapTopoOverlayClip = False

        Finally
            If mapTopo1 IsNot Nothing AndAlso
                Not mapTopo1.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo1.Close()
            End If
            If mapTopo2 IsNot Nothing AndAlso
                Not mapTopo2.Status = Gis.Map.Topology.Status.Closed Then
                mapTopo2.Close()
            End If
            If mapTopoResult IsNot Nothing AndAlso
                Not mapTopoResult.Status = Gis.Map.Topology.Status.Closed Then
                mapTopoResult.Close()
            End If


            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Converts a topology into closed polylines on DestLayerName by running the map_topoclose LISP
    ''' function, and judges success from database events, not from a return value. At least one
    ''' object must be appended while the LISP call runs, and no command may fail. The handlers are
    ''' attached before the call and detached afterwards.
    ''' </summary>
    Private Shared Function MapTopoToClosedPoly(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                ByVal TopoName As String,
                                                ByVal DestLayerName As String) As Boolean

        MapTopoToClosedPoly = False
        Try
            ' Both flags are reset before the handlers are attached, so values left from an
            ' earlier call cannot count as success.
            pPlinesAdded = False
            pCommandEndedWithError = False
            ' Attached to the database of AcadDoc; the handler detaches itself from the MDI active
            ' document's database on its first event.
            AddHandler AcadDoc.Database.ObjectAppended, AddressOf EventHandler_PLinesCreated
            AddHandler AcadDoc.CommandFailed, AddressOf EventHandler_CommandFailed

            'LISP for transformation Topo2ClosedPoly
            Dim acadDocCOM As Autodesk.AutoCAD.Interop.IAcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            ' Saved and set to 0 for the duration of the LISP call, then restored below on the
            ' normal path.
            Dim CmdDiaIniVal As Integer = CInt(acadDocCOM.GetVariable("CMDDIA"))
            acadDocCOM.SetVariable("CMDDIA", 0)

            ' Chr(34) wraps the names in double quotes, so TopoName 'T1' and layer 'POLY' produce
            ' (map_topoclose "T1" "POLY" 0 0 0). The three trailing zeros are passed through
            ' unchanged.
            TORTERIO.TORTERIOAcadConn.TORTERIOAcadLisp.LispEval(acadDocCOM.Application,
                                                "(map_topoclose " & Chr(34) & TopoName & Chr(34) &
            " " & Chr(34) & DestLayerName & Chr(34) & " 0 0 0)", "")


            acadDocCOM.SetVariable("CMDDIA", CmdDiaIniVal)
            ' When an object was appended, the handler has already detached itself, so it is
            ' removed here only if it never fired.
            If pPlinesAdded = False Then
                RemoveHandler AcadDoc.Database.ObjectAppended, AddressOf EventHandler_PLinesCreated
            End If
            ' The failure handler is always detached here, since it does not remove itself.
            RemoveHandler AcadDoc.CommandFailed, AddressOf EventHandler_CommandFailed

            'Return Value
            If pPlinesAdded = True AndAlso
                    pCommandEndedWithError = False Then

                ' Any appended object counts, because the handler does not look at the object's
                ' type.
                MapTopoToClosedPoly = True
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Creating closed Polylines OK", True, False, True)
            Else
                ' On failure, CANCELCMD is sent in case the LISP-driven command is still active.
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("CANCELCMD")
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Creating closed Polylines failed", True, False, True)
            End If

        Catch ex As Exception
            ' Both handlers are detached on the exception path as well, so no stale subscription
            ' survives a failed call.
            RemoveHandler AcadDoc.Database.ObjectAppended, AddressOf EventHandler_PLinesCreated
            RemoveHandler AcadDoc.CommandFailed, AddressOf EventHandler_CommandFailed
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung geschlossener Polylinien aus Temp-Topologie",
                                             "TORTERIO.QuavaVan.MapTopoToClosedPoly",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
        Return MapTopoToClosedPoly
    End Function

#Region "Objekt-Geometrie"
#End Region
#Region "Objekt-Daten"
    ''' <summary>
    ''' Derives topology names from object-data table names that start with TPMID_
    ''' (case-insensitive) by dropping that 6-character prefix. Returns Nothing when the table list
    ''' is Nothing or an exception occurs, and an empty list when tables exist but none match.
    ''' </summary>
    Public Shared Function getMapTopoNames() As ArrayList
        getMapTopoNames = Nothing
        Try
            Dim mapODTables As ArrayList = getMapODTableNames()
            If Not mapODTables Is Nothing Then
                Dim alTopoNames As New ArrayList
                For Each TB As String In mapODTables
                    ' Both sides are uppercase, so 'tpmid_Parcels' matches; the underscore is a
                    ' literal character in a Like pattern.
                    If TB.ToUpper Like "TPMID_*" Then
                        ' Removes exactly six characters: 'tpmid_Parcels' becomes 'Parcels',
                        ' keeping the original case of the rest.
                        alTopoNames.Add(Microsoft.VisualBasic.Right(TB, TB.Length - 6))
                    End If
                Next
                getMapTopoNames = alTopoNames
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologielistenabfrage",
                                             "TORTERIO.QuavaVan.getMapTopoNames",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Lists every table in the active project as an ArrayList. Nothing stands for both 'no tables'
    ''' and 'error', and errors are logged only at debug-trace level.
    ''' </summary>
    Public Shared Function getMapODTableNames() As ArrayList
        getMapODTableNames = Nothing
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim Result As System.Collections.Specialized.StringCollection
            ' AllTables asks for every table type; getMapTopoNames filters this list down to
            ' topology tables.
            Result = mapApp.ActiveProject.GetTableList(Gis.Map.Constants.TableType.AllTables)
            If Not Result Is Nothing AndAlso Result.Count > 0 Then
                getMapODTableNames = New ArrayList(Result)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Topologielistenabfrage",
                                             "TORTERIO.QuavaVan.getMapODTableNames",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
        End Try

    End Function
    Public Shared Function getMapODTableFieldNames(ByVal ODTableName As String) As ArrayList
        ' Starts as an empty list rather than Nothing, so callers always get a list. After an
        ' exception it holds the field names read up to that point.
        getMapODTableFieldNames = New ArrayList
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim mapFieldDefs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = mapApp.ActiveProject.ODTables.Item(ODTableName).FieldDefinitions
            ' Names are added in field-definition order, which is the column order of the
            ' object-data table.
            For i As Integer = 0 To mapFieldDefs.Count - 1
                Dim mapFieldDef As Autodesk.Gis.Map.ObjectData.FieldDefinition = mapFieldDefs.Item(i)
                getMapODTableFieldNames.Add(mapFieldDef.Name)
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenTabelle '" & ODTableName &
                                             "'",
                                             "TORTERIO.QuavaVan.getMapODTableNames",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function

#Region "Topo-Geometrie"
    ''' <summary>
    ''' Reads a topology into RetGisGeom and one attribute row per geometry into RetAttributiveData,
    ''' using the caller's transaction to open entities for read. Points and linear features come
    ''' from the topology's entity ids, polygons from their boundary rings. Existing list and table
    ''' contents are kept and new entries are appended. Returns False for a missing topology, an
    ''' unknown type or an exception, but stays True when single polygons fail.
    ''' </summary>
    Public Shared Function getMapTopologyGeometry(ByRef TrAct As Transaction,
                                                  ByVal TopoName As String,
                                                  ByRef RetGisGeom As List(Of TORTERIOGisGeom.GisGeomBase),
                                                  ByRef RetAttributiveData As DataTable) As Boolean
        getMapTopologyGeometry = True
        ' Nothing arguments are replaced by new objects, and since both are ByRef the caller
        ' receives them.
        If RetGisGeom Is Nothing Then RetGisGeom = New List(Of TORTERIOGisGeom.GisGeomBase)
        If RetAttributiveData Is Nothing Then RetAttributiveData = New DataTable
        Dim MapTopo As Autodesk.Gis.Map.Topology.TopologyModel = Nothing
        Try
            ' The name is checked first so a missing topology gives a message and False without
            ' any Open call.
            If MapTopoExists(TopoName) Then
                Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                MapTopo = mapApp.ActiveProject.Topologies.Item(TopoName)
                ' Opened for read and closed at the end of the normal path or in the Catch, so the
                ' model is not left open on either path.
                MapTopo.Open(Gis.Map.Topology.OpenMode.Read)
                If MapTopo.IsPointType Then

                    Dim TopoEntIds As ObjectIdCollection = MapTopo.GetEntityIds

                    If TopoEntIds IsNot Nothing AndAlso TopoEntIds.Count > 0 Then
                        For Each TopoEntId As ObjectId In TopoEntIds
                            ' Each id is opened through the caller's transaction, which must still
                            ' be active while this method runs.
                            Dim GeomObj As Entity = TrAct.GetObject(TopoEntId, OpenMode.ForRead)
                            Dim GeomResult As New TORTERIOGisGeom.GisPoint(GeomObj)
                            If GeomResult IsNot Nothing Then
                                RetGisGeom.Add(GeomResult)
                                ' The attribute row is appended right after the geometry, keeping
                                ' rows and geometries in the same order as long as getAttributes
                                ' succeeds.
                                getAttributes(TrAct, GeomObj, RetAttributiveData)
                            End If
                        Next
                    End If
                ElseIf MapTopo.IsLinearType Then

                    Dim TopoEntIds As ObjectIdCollection = MapTopo.GetEntityIds
                    If TopoEntIds IsNot Nothing AndAlso TopoEntIds.Count > 0 Then
                        For Each TopoEntId As ObjectId In TopoEntIds
                            ' The assignment converts to Curve at run time; a non-curve entity
                            ' throws and ends the whole read through the outer Catch with False.
                            Dim GeomObj As Curve = TrAct.GetObject(TopoEntId, OpenMode.ForRead)
                            Dim GeomResult As New TORTERIOGisGeom.GisPolyline(GeomObj)
                            If GeomResult IsNot Nothing Then
                                RetGisGeom.Add(GeomResult)
                                getAttributes(TrAct, GeomObj, RetAttributiveData)
                            End If
                        Next
                    End If

                ElseIf MapTopo.IsPolygonType Then

                    ' Polygon topologies yield one GisPolygon per topology polygon, built from its
                    ' boundary rings, not from entity ids.
                    Dim TopoPolygonCollect As Gis.Map.Topology.PolygonCollection = MapTopo.GetPolygons
                    If TopoPolygonCollect IsNot Nothing AndAlso TopoPolygonCollect.Count > 0 Then
                        For Each CurPolygon As Gis.Map.Topology.Polygon In TopoPolygonCollect
                            Try
                                ' Each polygon has its own Try, so one bad boundary is reported
                                ' with the polygon entity's handle and the loop goes on.
                                Dim CurPolyRingCollect As Gis.Map.Topology.RingCollection = CurPolygon.GetBoundary
                                Dim GeomOuterRing As TORTERIOGisGeom.GisPolylineItem = Nothing
                                Dim GeomInnerRingList As New List(Of TORTERIOGisGeom.GisPolylineItem)
                                'lese CurvenPolyelements aus
                                For Each CurPolyRing As Autodesk.Gis.Map.Topology.Ring In CurPolyRingCollect
                                    If CurPolyRing.IsExterior Then
                                        ' If several rings report IsExterior, the last one read
                                        ' becomes the outer ring.
                                        GeomOuterRing = getGisPolylineItemFromRing(TrAct, CurPolyRing)
                                    Else
                                        ' Inner rings that come back as Nothing are dropped
                                        ' instead of being passed to GisPolygon.
                                        Dim GeomInnerRing As TORTERIOGisGeom.GisPolylineItem = getGisPolylineItemFromRing(TrAct, CurPolyRing)
                                        '-- fehlerkorrektur da bei null einträgen abbruch erfolgt
                                        If GeomInnerRing IsNot Nothing Then
                                            GeomInnerRingList.Add(GeomInnerRing)
                                        End If
                                    End If
                                Next
                                Dim GeomResult As New TORTERIOGisGeom.GisPolygon(GeomOuterRing, GeomInnerRingList)

                                If GeomResult IsNot Nothing Then
                                    RetGisGeom.Add(GeomResult)
                                    ' Attributes are read from the entity the topology polygon
                                    ' reports, not from the ring edges.
                                    Dim GeomObj As Entity = TrAct.GetObject(CurPolygon.Entity, OpenMode.ForRead)

                                    getAttributes(TrAct, GeomObj, RetAttributiveData)
                                End If

                            Catch ex As Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evalualting Topology, unknown or invalid boundary '" & TopoName & "' ... Handle &h" & Hex(CurPolygon.Entity.Handle.Value),
                                                             Nothing,
                                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)

                            End Try
                        Next
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evalualting Topology, unknown topology-type '" & TopoName & "'.",
                                                      Nothing,
                                                      TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    getMapTopologyGeometry = False
                End If
                ' The normal path closes the model here; the Catch below closes it only when it is
                ' still open.
                MapTopo.Close()
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topology does not exist '" & TopoName & "'.",
                                                  Nothing,
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                getMapTopologyGeometry = False
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evalualting Topology '" & TopoName & "'.",
                                              Nothing,
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            If MapTopo IsNot Nothing AndAlso Not MapTopo.Status = Gis.Map.Topology.Status.Closed Then MapTopo.Close()
            getMapTopologyGeometry = False
        End Try
    End Function
    ''' <summary>
    ''' Adds one row to AttributiveData for Ent: its handle (hex) and the values of its OD records,
    ''' one column per field, added the first time the field is met.
    ''' </summary>
    Private Shared Function getAttributes(ByRef TrAct As Transaction,
                                          ByRef Ent As Entity,
                                          ByRef AttributiveData As DataTable) As Boolean
        ' Fails with a message and adds no row when any step throws, so the caller's table then
        ' has one row fewer than geometries.
        getAttributes = False
        Try
            ' The handle is stored as hex without prefix, e.g. 2A3F, in the first key, so
            ' EntHandle becomes the first column the first time the table is filled.
            Dim RowValues As New Dictionary(Of String, String) From {{"EntHandle", Hex(Ent.Handle.Value)}}
            Dim MapProj As Autodesk.Gis.Map.Project.ProjectModel = getMapProjActive()
            ' Nothing when the entity has no records, in which case the row contains only the
            ' handle.
            Dim EntMapODRecords As Autodesk.Gis.Map.ObjectData.Records = getMapODRecords(MapProj, Ent)
            If EntMapODRecords IsNot Nothing Then
                For Each ODRec As Autodesk.Gis.Map.ObjectData.Record In EntMapODRecords
                    ' Field names come from each record's own table definition and are matched to
                    ' record values by position.
                    Dim ODFlDefs As ObjectData.FieldDefinitions = MapProj.ODTables.Item(ODRec.TableName).FieldDefinitions
                    For i As Integer = 0 To ODRec.Count - 1
                        ' Assignment through the indexer overwrites: if two tables both have a
                        ' field ID, only the value of the record read last is kept.
                        RowValues(ODFlDefs.Item(i).Name) = ODRec.Item(i).StrValue
                    Next
                Next
            End If
            For Each ColName As String In RowValues.Keys
                ' Columns are added as String the first time a field name appears; rows added
                ' before that hold DBNull in the new column.
                If Not AttributiveData.Columns.Contains(ColName) Then AttributiveData.Columns.Add(ColName, GetType(String))
            Next
            Dim AttrRow As DataRow = AttributiveData.NewRow
            For Each ColName As String In RowValues.Keys
                AttrRow(ColName) = RowValues(ColName)
            Next
            ' Exactly one row per call on success, whatever the number of records.
            AttributiveData.Rows.Add(AttrRow)
            getAttributes = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading attributes, Handle &h" & Hex(Ent.Handle.Value),
                                              ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Turns one topology ring into a single GisPolylineItem. Each half-edge's entity is cloned,
    ''' arcs are split into points, and each edge becomes a 2D polyline. The first polyline then
    ''' absorbs the others with JoinEntities. All helper polylines are disposed after the item is
    ''' built; none of them is added to the database.
    ''' </summary>
    Private Shared Function getGisPolylineItemFromRing(ByRef TrAct As Transaction,
                                                       ByRef Ring As Autodesk.Gis.Map.Topology.Ring) As TORTERIOGisGeom.GisPolylineItem
        getGisPolylineItemFromRing = Nothing
        Dim RetPline As Curve = Nothing
        ' Starts empty with an upper bound of -1, so the first ReDim Preserve below gives it one
        ' element.
        Dim CurveArray As Curve() = {}
        'add segments to polylineCurve
        'assambling of a single GisPolylineItem
        'transforming Arcs to Polyline-Segments

        For Each MapHalfEdge As Autodesk.Gis.Map.Topology.HalfEdge In Ring.GetEdges
            ' The edge entity is cloned so the segmentation and joining below never modify the
            ' topology's own entity.
            Dim RetCurve As Curve = TrAct.GetObject(MapHalfEdge.FullEdge.Entity, OpenMode.ForRead).Clone

            'make clean Polyline from ArcCircleCurve
            Dim CurveDivPts As Autodesk.AutoCAD.Geometry.Point3dCollection = TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(RetCurve, 0.01, 0.0001)

            ' Vertices are added at increasing indexes with zero bulge and width, so every segment
            ' is straight and arcs survive only as their point sequence.
            Dim RetPolyline As New Polyline
            Dim RetPolyline_No As Integer = 0
            For Each Pt As Autodesk.AutoCAD.Geometry.Point3d In CurveDivPts
                ' Only X and Y are kept, so any Z value of the edge is dropped.
                RetPolyline.AddVertexAt(RetPolyline_No, New Autodesk.AutoCAD.Geometry.Point2d(Pt.X, Pt.Y), 0, 0, 0)
                RetPolyline_No += 1
            Next
            ' A closed source curve, such as a ring made of a single closed edge, keeps its closed
            ' flag on the polyline.
            If RetCurve.Closed Then RetPolyline.Closed = True


            ' The first edge's polyline is the base that the others are joined into; every later
            ' one goes into CurveArray.
            If RetPline Is Nothing Then
                RetPline = RetPolyline
            Else
                ' The array grows by one per edge: a ring with three edges gives a base polyline
                ' and a CurveArray of length 2.
                ReDim Preserve CurveArray(CurveArray.GetUpperBound(0) + 1)

                CurveArray(CurveArray.GetUpperBound(0)) = RetPolyline

            End If
        Next
        If CurveArray.GetLength(0) > 0 Then
            ' Joining happens only when there is more than one edge; a single-edge ring is used as
            ' it is.
            RetPline.JoinEntities(CurveArray)

            ' A negative Area triggers ReverseCurve, so the joined ring ends with the orientation
            ' the code treats as positive.
            If RetPline.Area < 0 Then RetPline.ReverseCurve()

        End If
        ' The item is built before RetPline is disposed on the next line.
        getGisPolylineItemFromRing = New TORTERIOGisGeom.GisPolylineItem(RetPline)
        RetPline.Dispose()

        If CurveArray.GetLength(0) > 0 Then
            For i As Integer = CurveArray.GetLowerBound(0) To CurveArray.GetUpperBound(0)
                CurveArray(i).Dispose()
            Next
        End If

    End Function
#End Region

    ''' <summary>
    ''' Builds a long-format table with one row per object-data field value for every entity in
    ''' model space. TableName only names the DataTable; each row carries the object-data table of
    ''' its own record. Any exception discards the result and returns Nothing without a message.
    ''' </summary>
    Public Shared Function getMapODRecordsAllModSpEnts(ByRef TrAct As Transaction,
                                                       ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                       ByVal TableName As String) As DataTable
        getMapODRecordsAllModSpEnts = Nothing
        Try
            Dim MapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            ' The same table is passed to every getMapODRecords call, so rows from all entities
            ' accumulate in it.
            Dim Result As DataTable = createMapODRecordsTB_OOC(TableName)
            'Loop all enities in ModSpace and display Object-Data
            For Each ObjId As ObjectId In TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)
                ' Each model-space id is opened for read through the caller's transaction and
                ' passed on; entities without records add no rows.
                getMapODRecords(MapApp.ActiveProject,
                                TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjId, OpenMode.ForRead), Result, TableName)
            Next
            ' Reached only when the whole loop ran without an exception.
            getMapODRecordsAllModSpEnts = Result
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Creates the long-format table used by getMapODRecords: entity handle, table name, field
    ''' name, value as string and type as string, all typed String.
    ''' </summary>
    Private Shared Function createMapODRecordsTB_OOC(ByVal TableName As String) As DataTable
        createMapODRecordsTB_OOC = Nothing
        Try
            Dim retDT As New DataTable(TableName)
            ' The column order matters: getMapODRecords adds rows as plain string arrays in
            ' exactly this order.
            retDT.Columns.Add(New DataColumn("EntHandle", GetType(String), ""))
            retDT.Columns.Add(New DataColumn("ODTableName", GetType(String), ""))
            retDT.Columns.Add(New DataColumn("ODFieldName", GetType(String), ""))
            retDT.Columns.Add(New DataColumn("ODFieldValStr", GetType(String), ""))
            retDT.Columns.Add(New DataColumn("ODFieldTypeStr", GetType(String), ""))
            createMapODRecordsTB_OOC = retDT
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung DataTable für Datenaustausch von MAP-Objektdaten",
                                             "TORTERIO.QuavaVan.createMapODRecordsTB",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Ensures DS has a wide-format table named ODTableName: seven fixed entity columns followed by
    ''' one column per object-data field. An existing table of that name is reused unchanged.
    ''' Returns False only when building a new table throws.
    ''' </summary>
    Private Shared Function createMapODRecords_OOCDSTable(ByRef MapProj As Autodesk.Gis.Map.Project.ProjectModel,
                                                          ByRef DS As DataSet,
                                                          ByVal ODTableName As String) As Boolean
        createMapODRecords_OOCDSTable = False
        Try
            ' Reuse is decided by name alone; a table already in DS is not checked against the
            ' current field definitions.
            If DS.Tables.Contains(ODTableName) Then
                createMapODRecords_OOCDSTable = True
            Else
                Try
                    ' A field named like one of the fixed columns, e.g. EntHandle, makes
                    ' Columns.Add throw, so the table is not built and the function returns False.
                    Dim retDT As New DataTable(ODTableName)
                    retDT.Columns.Add(New DataColumn("EntHandle", GetType(String), ""))
                    retDT.Columns.Add(New DataColumn("EntLen", GetType(Double), ""))
                    retDT.Columns.Add(New DataColumn("EntArea", GetType(Double), ""))
                    retDT.Columns.Add(New DataColumn("EntIsIsland", GetType(Boolean), ""))
                    retDT.Columns.Add(New DataColumn("ShapeName", GetType(String), ""))
                    retDT.Columns.Add(New DataColumn("OOCObjectID", GetType(Integer), ""))
                    retDT.Columns.Add(New DataColumn("OOCDrawFuncID", GetType(Integer), ""))
                    ' The field definitions of the object-data table decide which extra columns
                    ' exist and their types.
                    Dim MapTable As ObjectData.Table = MapProj.ODTables.Item(ODTableName)
                    For i As Integer = 0 To MapTable.FieldDefinitions.Count - 1
                        Dim FlDef As ObjectData.FieldDefinition = MapTable.FieldDefinitions.Item(i)
                        ' Char and untyped fields become String, integer fields Integer, real
                        ' fields Double; point fields and any type not listed get no column.
                        Select Case FlDef.Type
                            Case Gis.Map.Constants.DataType.map_char
                                retDT.Columns.Add(New DataColumn(FlDef.Name, GetType(String), ""))
                            Case Gis.Map.Constants.DataType.map_int
                                retDT.Columns.Add(New DataColumn(FlDef.Name, GetType(Integer), ""))
                            Case Gis.Map.Constants.DataType.map_point
                            Case Gis.Map.Constants.DataType.map_real
                                retDT.Columns.Add(New DataColumn(FlDef.Name, GetType(Double), ""))
                            Case Gis.Map.Constants.DataType.map_no_type
                                retDT.Columns.Add(New DataColumn(FlDef.Name, GetType(String), ""))
                        End Select
                    Next
                    ' The table is added to DS only past this column count; the function still
                    ' returns True when it is not added.
                    If retDT.Columns.Count > 1 Then
                        DS.Tables.Add(retDT)
                    End If
                    createMapODRecords_OOCDSTable = True
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataSet.TableCreate",
                                                     "TORTERIO.QuavaVan.createMapODRecordsTB_OOC2",
                                                     ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    createMapODRecords_OOCDSTable = False
                End Try

            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung DataTable für Datenaustausch von MAP-Objektdaten",
                                             "TORTERIO.QuavaVan.createMapODRecordsTB",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Adds one wide-format row to DSTable for a single object-data record. Fixed columns are
    ''' filled from the entity, every other column from the record field of the same name. Returns
    ''' False without adding a row when any argument check fails, and False after a message when
    ''' filling throws.
    ''' </summary>
    Private Shared Function createMapODRecords_OOCDSRecord(ByRef Ent As Entity,
                                                           ByRef DSTable As DataTable,
                                                           ByRef ODTable As ObjectData.Table,
                                                           ByRef ODRec As ObjectData.Record) As Boolean
        createMapODRecords_OOCDSRecord = False
        Try
            ' ODTable is not part of this check even though the Case Else branch uses it.
            If (Not Ent Is Nothing) AndAlso
                    (DSTable IsNot Nothing) AndAlso
                    (Not ODRec Is Nothing) Then
                Dim DSDataRow As DataRow = DSTable.NewRow
                ' Nothing for entities that are not curves, in which case length and area stay
                ' empty.
                Dim EntCur As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(Ent, Autodesk.AutoCAD.DatabaseServices.Curve)
                For Each DCol As DataColumn In DSTable.Columns
                    Select Case DCol.ColumnName
                        Case "EntHandle"
                            DSDataRow.Item(DCol.ColumnName) = Hex(Ent.Handle.Value)
                        Case "EntLen"
                            ' Length is measured from the curve's start to its end parameter: a
                            ' line from (0,0) to (3,4) gives 5.
                            If Not EntCur Is Nothing Then DSDataRow.Item("EntLen") = EntCur.GetDistanceAtParameter(EntCur.EndParam)
                        Case "EntArea"
                            If Not EntCur Is Nothing Then

                                If EntCur.Closed Then
                                    ' Area is filled only for closed curves; open curves leave the
                                    ' cell DBNull.
                                    DSDataRow.Item("EntArea") = EntCur.Area
                                End If
                            End If
                        Case "EntIsIsland"
                            ' Always written as False here; nothing in this method sets it to
                            ' True.
                            DSDataRow.Item("EntIsIsland") = False
                        ' These names are matched on purpose and left empty, so they never fall
                        ' into the object-data lookup below.
                        Case "ShapeName"
                        Case "OOCDrawFuncID"
                        Case "FeatId"
                        Case Else
                            ' Columns not matched above, including OOCObjectID, are looked up
                            ' among the object-data fields; a name with no field (index below 0)
                            ' stays DBNull.
                            Dim ColIdx As Integer = ODTable.FieldDefinitions.GetColumnIndex(DCol.ColumnName)
                            If ColIdx >= 0 Then
                                ' The read method follows the column's .NET type, so an integer
                                ' field is read with Int32Value, a real with DoubleValue and
                                ' anything else as a string.
                                Select Case DCol.DataType.FullName
                                    Case "System.Int32", "System.Int16", "System.Integer"
                                        DSDataRow.Item(DCol.ColumnName) = ODRec.Item(ColIdx).Int32Value
                                    Case "System.Double"
                                        DSDataRow.Item(DCol.ColumnName) = ODRec.Item(ColIdx).DoubleValue
                                    Case "System.String", "System.Char"
                                        DSDataRow.Item(DCol.ColumnName) = ODRec.Item(ColIdx).StrValue
                                    Case Else
                                        DSDataRow.Item(DCol.ColumnName) = ODRec.Item(ColIdx).StrValue
                                End Select
                            End If


                    End Select
                Next
                ' Added even when some cells stayed empty, so each call on valid arguments adds
                ' exactly one row.
                DSTable.Rows.Add(DSDataRow)
                createMapODRecords_OOCDSRecord = True
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung von DSDataRow aus OD-Record",
                                             "TORTERIO.QuavaVan.createMapODRecords_OOCDSRecord",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Variant of createMapODRecords_OOCDSTable where each group of fixed columns is optional:
    ''' handle, curve length, curve area and a 3-column insertion point. The object-data fields
    ''' follow with the same type mapping, and an existing table of the same name is reused
    ''' unchanged.
    ''' </summary>
    Private Shared Function createMapODRecords_Table(ByRef MapProj As Autodesk.Gis.Map.Project.ProjectModel,
                                                     ByRef DS As DataSet,
                                                     ByVal ODTableName As String,
                                                     ByVal addHandle As Boolean,
                                                     ByVal addCurveLength As Boolean,
                                                     ByVal addCurveArea As Boolean,
                                                     ByVal addInsPnt As Boolean) As Boolean
        createMapODRecords_Table = False
        Try
            ' As in the wide-format builder, reuse is decided by the table name only.
            If DS.Tables.Contains(ODTableName) Then
                createMapODRecords_Table = True
            Else
                Try
                    Dim DSTable As New DataTable(ODTableName)
                    If addHandle Then DSTable.Columns.Add(New DataColumn("EntHandle", GetType(String), ""))
                    If addCurveLength Then DSTable.Columns.Add(New DataColumn("EntLen", GetType(Double), ""))
                    If addCurveArea Then DSTable.Columns.Add(New DataColumn("EntArea", GetType(Double), ""))
                    ' The insertion point always adds all three coordinate columns together.
                    If addInsPnt Then
                        DSTable.Columns.Add(New DataColumn("EntPntX", GetType(Double), ""))
                        DSTable.Columns.Add(New DataColumn("EntPntY", GetType(Double), ""))
                        DSTable.Columns.Add(New DataColumn("EntPntZ", GetType(Double), ""))
                    End If
                    Dim MapTable As ObjectData.Table = MapProj.ODTables.Item(ODTableName)
                    For i As Integer = 0 To MapTable.FieldDefinitions.Count - 1
                        Dim FlDef As ObjectData.FieldDefinition = MapTable.FieldDefinitions.Item(i)
                        ' Point fields and unlisted types get no column, so the column count can
                        ' be lower than the field count.
                        Select Case FlDef.Type
                            Case Gis.Map.Constants.DataType.map_char
                                DSTable.Columns.Add(New DataColumn(FlDef.Name, GetType(String), ""))
                            Case Gis.Map.Constants.DataType.map_int
                                DSTable.Columns.Add(New DataColumn(FlDef.Name, GetType(Integer), ""))
                            Case Gis.Map.Constants.DataType.map_point
                            Case Gis.Map.Constants.DataType.map_real
                                DSTable.Columns.Add(New DataColumn(FlDef.Name, GetType(Double), ""))
                            Case Gis.Map.Constants.DataType.map_no_type
                                DSTable.Columns.Add(New DataColumn(FlDef.Name, GetType(String), ""))
                        End Select
                    Next
                    ' With every flag False and a single object-data field the count is 1, so the
                    ' table is not added while the function still returns True.
                    If DSTable.Columns.Count > 1 Then
                        DS.Tables.Add(DSTable)
                    End If
                    createMapODRecords_Table = True
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataSet.TableCreate", "TORTERIO.QuavaVan.createMapODRecords_Table",
                                                     ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    createMapODRecords_Table = False
                End Try

            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Erstellung DataTable für Datenaustausch von MAP-Objektdaten",
                                             "TORTERIO.QuavaVan.createMapODRecords_Table",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes one object-data record per DataTable row into the object-data table named like TB and
    ''' attaches it to the entity whose handle is in HandleFieldName. Matching columns are found by
    ''' name after cutting them to FieldNameLenMax. Returns False when the table is missing, a field
    ''' assignment fails or an exception stops the loop.
    ''' </summary>
    Public Shared Function setMapODRecords(ByRef TrAct As Transaction,
                                           ByRef AcadDocDB As Database,
                                           ByRef TB As DataTable,
                                           ByVal HandleFieldName As String,
                                           ByVal FieldNameLenMax As Integer) As Boolean

        ' Starts True and is only ever set to False; a single failed field makes the whole call
        ' report False.
        setMapODRecords = True
        Try
            Dim MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application
            Dim MapProj As Autodesk.Gis.Map.Project.ProjectModel = MapApp.ActiveProject
            ' The DataTable's TableName must equal an existing object-data table name.
            Dim MapODTable As Autodesk.Gis.Map.ObjectData.Table = MapProj.ODTables.Item(TB.TableName)
            If Not MapODTable Is Nothing Then
                For Each Row As DataRow In TB.Rows
                    ' A new record per row, initialised from the table's field definitions, so
                    ' fields not set below keep their initial values.
                    Dim MapODRecord As ObjectData.Record = ObjectData.Record.Create
                    MapODTable.InitRecord(MapODRecord)
                    For Each CurCol As DataColumn In TB.Columns
                        ' DBNull cells are skipped and leave the initial value of that field.
                        If Not IsDBNull(Row.Item(CurCol.Ordinal)) Then
                            Try
                                ' Cut to the same length used when the table was created: with
                                ' FieldNameLenMax 10, STREETNAME_LONG becomes STREETNAME.
                                Dim ColName As String = Left(CurCol.ColumnName, FieldNameLenMax)
                                ' Columns without a matching field, such as the handle column in
                                ' most tables, give an index below 0 and are skipped.
                                Dim CIdx As Integer = MapODTable.FieldDefinitions.GetColumnIndex(ColName)
                                If CIdx >= 0 Then
                                    MapODRecord.Item(CIdx).Assign(Row.Item(CurCol.Ordinal))

                                End If
                            Catch ex As Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zuweisung an Feld '" & CurCol.ColumnName & "'",
                                                                 "TORTERIO.QuavaVan.setMapODRecords",
                                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                                ' A failed assignment is reported and remembered, but the record
                                ' is still added with the remaining values.
                                setMapODRecords = False
                            End Try
                        End If
                    Next
                    ' The handle cell goes through CLng, so it must hold a number or a string CLng
                    ' accepts. The entity is opened for write through the caller's transaction.
                    MapODTable.AddRecord(MapODRecord, TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, AcadDocDB, CLng(Row.Item(HandleFieldName)),
                                                                        OpenMode.ForWrite))

                Next
            Else
                setMapODRecords = False
            End If
        Catch ex As Exception
            ' An exception here stops all remaining rows; records added before it stay attached.
            setMapODRecords = False
        End Try
    End Function
    ''' <summary>
    ''' Adds one object-data record to Ent, taking values from RecData by position: element 0 goes
    ''' to field 0 and so on. Each value is converted according to the field's type. Returns True
    ''' once the record has been added.
    ''' </summary>
    Public Shared Function setMapODRecords2(ByRef TrAct As Transaction,
                                            ByRef AcadDocDB As Database,
                                            ByRef Ent As Entity,
                                            ByVal ODTableName As String,
                                            ByVal RecData As Object()) As Boolean

        setMapODRecords2 = False
        Try
            Dim MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application
            Dim MapProj As Autodesk.Gis.Map.Project.ProjectModel = MapApp.ActiveProject
            Dim MapODTable As Autodesk.Gis.Map.ObjectData.Table = MapProj.ODTables.Item(ODTableName)
            If Not MapODTable Is Nothing Then
                ' Created and initialised from the table's definition, so fields with no value in
                ' RecData keep their initial values.
                Dim MapODRecord As ObjectData.Record = ObjectData.Record.Create
                MapODTable.InitRecord(MapODRecord)
                For idx As Integer = 0 To RecData.GetUpperBound(0)
                    ' Nothing entries are skipped, which lets a caller set only some fields by
                    ' position.
                    If Not RecData(idx) Is Nothing Then
                        ' Boolean and untyped fields have no assignment, so any value given for
                        ' them is ignored.
                        Select Case MapODRecord.Item(idx).Type
                            Case Autodesk.Gis.Map.Constants.DataType.map_char
                                MapODRecord.Item(idx).Assign(RecData(idx).ToString)
                            Case Autodesk.Gis.Map.Constants.DataType.map_int
                                ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                                MapODRecord.Item(idx).Assign(CInt(RecData(idx)))
                            Case Autodesk.Gis.Map.Constants.DataType.map_bol
                            Case Autodesk.Gis.Map.Constants.DataType.map_real
                                ' Commas become dots before Val, so '12,5' gives 12.5. Val stops
                                ' at the first character it cannot use: '1.234,5' becomes
                                ' '1.234.5' and gives 1.234.
                                MapODRecord.Item(idx).Assign(Val(RecData(idx).ToString.Replace(",", ".")))
                            Case Autodesk.Gis.Map.Constants.DataType.map_no_type

                        End Select
                    End If

                Next
                ' The record is added only after all values are set; an exception anywhere above
                ' means no record is added and the result stays False.
                MapODTable.AddRecord(MapODRecord, Ent)
                setMapODRecords2 = True
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error writing Map-ObjectData (Table: '" & ODTableName & "')",
                                             "QuavaVan.setMapODRecords2",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)

        End Try
    End Function
    ''' <summary>
    ''' Appends one long-format row per field of every object-data record on Ent to TB, creating TB
    ''' when it is Nothing. Returns True on normal completion even when Ent has no records and TB
    ''' stays Nothing.
    ''' </summary>
    Public Shared Function getMapODRecords(ByRef MapProj As Autodesk.Gis.Map.Project.ProjectModel,
                                           ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity,
                                           ByRef TB As DataTable,
                                           ByVal TableName As String) As Boolean
        getMapODRecords = False
        Try
            ' Entities without an extension dictionary are skipped without a lookup, giving True
            ' and no rows.
            If Ent.ExtensionDictionary.IsValid Then
                Dim EntMapODRecords As Autodesk.Gis.Map.ObjectData.Records = getMapODRecords(MapProj, Ent)
                If Not EntMapODRecords Is Nothing AndAlso EntMapODRecords.Count > 0 Then
                    ' TB is ByRef, so a table created here is returned to the caller, named
                    ' TableName.
                    If TB Is Nothing Then TB = createMapODRecordsTB_OOC(TableName)
                    If Not TB Is Nothing Then
                        For Each ODRec As Autodesk.Gis.Map.ObjectData.Record In EntMapODRecords
                            Dim ODFlDefs As ObjectData.FieldDefinitions = MapProj.ODTables.Item(ODRec.TableName).FieldDefinitions
                            ' Each field has its own Try, and failures are skipped silently, so a
                            ' row is missing for any field that could not be read.
                            For i As Integer = 0 To ODRec.Count - 1
                                Try
                                    Dim FlDef As Autodesk.Gis.Map.ObjectData.FieldDefinition = ODFlDefs.Item(i)
                                    Dim FlVal As Autodesk.Gis.Map.Utilities.MapValue = ODRec.Item(i)
                                    TB.Rows.Add(New String() {Hex(Ent.Handle.Value), ODRec.TableName, FlDef.Name, FlVal.StrValue, FlVal.Type.ToString})

                                Catch ex As Exception

                                End Try
                            Next
                        Next
                    End If
                End If
            End If
            ' Reached after any number of skipped fields; only an exception outside the per-field
            ' Try makes the result False.
            getMapODRecords = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenRecords, Handle: '" & Hex(Ent.Handle.Value) &
                                             "'", "TORTERIO.QuavaVan.getMapODRecords",
                                             ex,
                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Returns every object-data record of Ent across all tables, or Nothing when the project has
    ''' no tables, the entity has none or the lookup throws. It never returns an empty collection.
    ''' </summary>
    Public Shared Function getMapODRecords(ByRef MapProj As Autodesk.Gis.Map.Project.ProjectModel,
                                           ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As Autodesk.Gis.Map.ObjectData.Records
        getMapODRecords = Nothing
        Try
            ' The record query runs only when the project defines at least one table.
            If MapProj.ODTables.TablesCount > 0 Then
                ' Records are opened with OpenForNotify; the remaining arguments are passed
                ' through unchanged.
                Dim EntMapODRecords As Autodesk.Gis.Map.ObjectData.Records = MapProj.ODTables.GetObjectRecords(0, Ent, Autodesk.Gis.Map.Constants.OpenMode.OpenForNotify, False)

                If Not EntMapODRecords Is Nothing AndAlso
                        EntMapODRecords.Count > 0 Then
                    getMapODRecords = EntMapODRecords
                End If

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenRecords, Handle: '" & Hex(Ent.Handle.Value) &
                                             "'", "TORTERIO.QuavaVan.getMapODRecords",
                                             ex,
                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Adds one wide-format row per object-data record of Ent to DS.Tables(TableName), creating
    ''' that table from the object-data table TableName when needed. Returns True on normal
    ''' completion, including when Ent has no records.
    ''' </summary>
    Public Shared Function getMapODRecords2(ByRef MapProj As Gis.Map.Project.ProjectModel,
                                            ByRef Ent As Entity,
                                            ByRef DS As DataSet,
                                            ByVal TableName As String) As Boolean
        getMapODRecords2 = False
        Try
            If Ent.ExtensionDictionary.IsValid Then
                Dim EntMapODRecords As Gis.Map.ObjectData.Records = getMapODRecords(MapProj, Ent)
                If Not EntMapODRecords Is Nothing AndAlso EntMapODRecords.Count > 0 Then
                    ' Rows are added only when the table exists or could be built; a failure to
                    ' build it leaves DS unchanged while the result still becomes True.
                    If createMapODRecords_OOCDSTable(MapProj, DS, TableName) Then
                        Dim TB As DataTable = DS.Tables(TableName)
                        Dim MapTable As Gis.Map.ObjectData.Table = MapProj.ODTables(TableName)
                        For Each ODRec As Gis.Map.ObjectData.Record In EntMapODRecords
                            ' The return value of each row write is not checked; a failed row only
                            ' leaves its own message.
                            createMapODRecords_OOCDSRecord(Ent, TB, MapTable, ODRec)
                        Next
                    End If
                End If
            End If
            getMapODRecords2 = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenRecords, Handle: '" & Hex(Ent.Handle.Value) & "'",
                                             "TORTERIO.QuavaVan.getMapODRecords",
                                             ex,
                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Object-typed entry point paired with getMapProjActiveExternal. A project that is not a
    ''' ProjectModel, or any exception, gives False without a message.
    ''' </summary>
    Public Shared Function getMapODRecords2(ByRef MapProj As Object,
                                            ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity,
                                            ByRef DS As DataSet,
                                            ByVal TableName As String) As Boolean
        getMapODRecords2 = False
        If Not MapProj Is Nothing Then
            Try
                ' TryCast gives Nothing instead of throwing for a non-ProjectModel object.
                Dim MapProj2 As Autodesk.Gis.Map.Project.ProjectModel = TryCast(MapProj, Autodesk.Gis.Map.Project.ProjectModel)
                If Not MapProj2 Is Nothing Then
                    getMapODRecords2 = getMapODRecords2(MapProj2, Ent, DS, TableName)
                End If
            Catch ex As Exception

            End Try
        End If
    End Function


    ''' <summary>
    ''' Reads one field of one object-data table for every model-space entity and returns the values
    ''' keyed by entity id. Only the first record of each entity is used. The value type follows the
    ''' field type, and Nothing is returned when no entity yielded a value or the table or field is
    ''' missing.
    ''' </summary>
    Public Shared Function getMapODRecordsValue(ByRef ModSp As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord,
                                                ByVal ODTableName As String,
                                                ByVal ODFieldName As String) As Dictionary(Of ObjectId, Object)
        Dim retData As New Dictionary(Of ObjectId, Object)
        Try
            Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
            Dim mapProj As Gis.Map.Project.ProjectModel = mapApp.ActiveProject
            ' An unknown table name gives a message and leaves the dictionary empty, which turns
            ' into Nothing at the end.
            If mapProj.ODTables.IsTableDefined(ODTableName) Then
                Dim mapODTable As Gis.Map.ObjectData.Table = mapProj.ODTables.Item(ODTableName)
                ' The column index is looked up again on the next line once this check confirms
                ' the field exists.
                If mapODTable.FieldDefinitions.GetColumnIndex(ODFieldName) >= 0 Then

                    Dim ColIndex As Integer = mapODTable.FieldDefinitions.GetColumnIndex(ODFieldName)
                    Dim DataType As Gis.Map.Constants.DataType = mapODTable.FieldDefinitions.Item(ColIndex).Type
                    ' Iterating the BlockTableRecord gives each model-space id once, so Add never
                    ' sees a duplicate key.
                    For Each SpEntId As ObjectId In ModSp
                        If SpEntId.IsValid AndAlso
                            Not SpEntId.IsErased Then
                            'Read ObjectData
                            Dim EntMapODRecords As Gis.Map.ObjectData.Records = mapODTable.GetObjectTableRecords(0, SpEntId, Gis.Map.Constants.OpenMode.OpenForNotify, False)
                            ' Entities without a record in this table add no entry.
                            If Not EntMapODRecords Is Nothing AndAlso EntMapODRecords.Count > 0 Then

                                ' Only the first record is used when an entity has several records
                                ' in the table.
                                Dim ODRec As Gis.Map.ObjectData.Record = EntMapODRecords(0)
                                Dim FlVal As Gis.Map.Utilities.MapValue = ODRec.Item(ColIndex)

                                ' Char, boolean and untyped fields are stored as strings, integers
                                ' as Integer and reals as Double; point fields add no entry at
                                ' all.
                                Select Case DataType
                                    Case Gis.Map.Constants.DataType.map_char
                                        retData.Add(SpEntId, FlVal.StrValue)
                                    Case Gis.Map.Constants.DataType.map_int
                                        retData.Add(SpEntId, FlVal.Int32Value)
                                    Case Gis.Map.Constants.DataType.map_bol
                                        retData.Add(SpEntId, FlVal.StrValue)
                                    Case Gis.Map.Constants.DataType.map_real
                                        retData.Add(SpEntId, FlVal.DoubleValue)
                                    Case Gis.Map.Constants.DataType.map_no_type
                                        retData.Add(SpEntId, FlVal.StrValue)
                                End Select
                                ' The record and the collection are disposed every iteration, so
                                ' no handle is kept outside the loop.
                                ODRec.Dispose()

                            End If
                            If Not EntMapODRecords Is Nothing Then EntMapODRecords.Dispose()
                        End If
                    Next

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenTabelle '" & ODTableName &
                                                     "', Field '" & ODFieldName &
                                                     "' nicht definiert!",
                                                     "TORTERIO.QuavaVan.getMapODRecordsValue",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenTabelle '" & ODTableName &
                                                 "', scheint nicht definiert zu sein!",
                                                 "TORTERIO.QuavaVan.getMapODRecordsValue",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End If


        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf ObjektDatenRecords",
                                             "TORTERIO.QuavaVan.getMapODRecordsValue",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
        End Try
        ' An empty result is turned into Nothing, so callers cannot tell 'no values' from 'table
        ' or field missing' by the return value.
        If retData.Count = 0 Then retData = Nothing
        getMapODRecordsValue = retData
    End Function
#End Region

#Region "SHAPE-Direkt"
    ''' <summary>
    ''' Exports the current drawing to a SHP file through the Map Exporter and returns the number of
    ''' exported entities, or -1 on any exception. With OverwriteExisting the whole file set of the
    ''' same base name is deleted first. Without it an existing file is left alone and the function
    ''' returns -1 with a message.
    ''' </summary>
    Public Shared Function createShape(ByVal FileName As String,
                                       ByVal LayerFilter As String,
                                       ByVal GeomType As Integer,
                                       ByVal ODTableName As String,
                                       ByVal FieldNameLenMax As Integer,
                                       ByVal OverwriteExisting As Boolean) As Integer
        createShape = -1
        Try
            ' The extension test is case-insensitive: 'roads' becomes 'roads.shp', while
            ' 'roads.SHP' is kept as it is.
            If Not FileName.ToUpper.EndsWith(".SHP") Then FileName = FileName & ".shp"
            ' Only the part after the last backslash is used, and only in the command-line
            ' messages.
            Dim FileNameShort As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FileName, -1, "\")
            If FileIO.FileSystem.FileExists(FileName) AndAlso
                    OverwriteExisting Then
                ' The last four characters are the extension guaranteed above, so
                ' 'C:\out\roads.shp' gives 'C:\out\roads'.
                Dim fnBase As String = Left(FileName, FileName.Length - 4)
                Try
                    ' Each sidecar is deleted only if present; the first failing delete skips the
                    ' rest and is reported, but the export is still attempted.
                    If FileIO.FileSystem.FileExists(fnBase & ".shp") Then My.Computer.FileSystem.DeleteFile(fnBase & ".shp")
                    If FileIO.FileSystem.FileExists(fnBase & ".dbf") Then My.Computer.FileSystem.DeleteFile(fnBase & ".dbf")
                    If FileIO.FileSystem.FileExists(fnBase & ".shx") Then My.Computer.FileSystem.DeleteFile(fnBase & ".shx")
                    If FileIO.FileSystem.FileExists(fnBase & ".sbx") Then My.Computer.FileSystem.DeleteFile(fnBase & ".sbx")
                    If FileIO.FileSystem.FileExists(fnBase & ".idx") Then My.Computer.FileSystem.DeleteFile(fnBase & ".idx")
                    If FileIO.FileSystem.FileExists(fnBase & ".prj") Then My.Computer.FileSystem.DeleteFile(fnBase & ".prj")
                    If FileIO.FileSystem.FileExists(fnBase & ".cpg") Then My.Computer.FileSystem.DeleteFile(fnBase & ".cpg")
                    'metadata Files
                    If FileIO.FileSystem.FileExists(fnBase & ".xml") Then My.Computer.FileSystem.DeleteFile(fnBase & ".xml")
                    If FileIO.FileSystem.FileExists(fnBase & ".shp.xml") Then My.Computer.FileSystem.DeleteFile(fnBase & ".shp.xml")
                    'index-files
                    If FileIO.FileSystem.FileExists(fnBase & ".qix") Then My.Computer.FileSystem.DeleteFile(fnBase & ".qix")
                    If FileIO.FileSystem.FileExists(fnBase & ".aih") Then My.Computer.FileSystem.DeleteFile(fnBase & ".aih")
                    If FileIO.FileSystem.FileExists(fnBase & ".ain") Then My.Computer.FileSystem.DeleteFile(fnBase & ".ain")
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not delete SHP-dataset'" & fnBase & "'.", ex,
                                                      TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End Try
            End If
            ' The export runs when overwriting or when the file is absent, so without overwrite an
            ' existing file is never touched.
            If OverwriteExisting OrElse
                Not FileIO.FileSystem.FileExists(FileName) Then
                Dim mapApp As Autodesk.Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim mapProj As Autodesk.Gis.Map.Project.ProjectModel = mapApp.ActiveProject
                Dim mapExp As Autodesk.Gis.Map.ImportExport.Exporter = mapApp.Exporter
                If Not FileName.ToUpper.EndsWith(".SHP") Then FileName = FileName & ".shp"
                ' The format name comes from AcadVersionSpecific.FormatName_SHAPE.
                mapExp.Init(AcadVersionSpecific.FormatName_SHAPE, FileName)
                Dim GeoType As Gis.Map.ImportExport.GeometryType
                ' 1 exports points, 2 polylines, 3 polygons with closed polylines exported as
                ' polygons; any other value falls back to points.
                Select Case GeomType
                    Case 1 'Punktfeature
                        GeoType = Autodesk.Gis.Map.ImportExport.GeometryType.Point
                    Case 2 'Polygonfeature aus Polylines
                        GeoType = Autodesk.Gis.Map.ImportExport.GeometryType.Polyline
                    Case 3 'Polygonfeature aus ClosedPlylines
                        GeoType = Autodesk.Gis.Map.ImportExport.GeometryType.Polygon
                        mapExp.ClosedPolylinesAsPolygons = True
                    Case Else
                        GeoType = Autodesk.Gis.Map.ImportExport.GeometryType.Point
                End Select
                ' Storage type and geometry type are set together; the last argument is passed
                ' through unchanged.
                mapExp.SetStorageOptions(Autodesk.Gis.Map.ImportExport.StorageType.SHAPE, GeoType, "AA")

                'Set filter of layers to export.(optional).
                'This property accepts an empty string or a string having one or separated by comma(,) layer names.
                If Not LayerFilter Is Nothing AndAlso LayerFilter.Length > 0 Then
                    ' An empty or Nothing filter leaves the Exporter's own layer filter in place.
                    mapExp.LayerFilter = LayerFilter
                End If
                'Set Data for Export from ODTable
                If Not ODTableName Is Nothing AndAlso ODTableName.Length > 0 Then
                    ' The existing mappings are fetched and cleared, so only the fields of the
                    ' given object-data table are exported.
                    Dim mapDefColl As Autodesk.Gis.Map.ImportExport.ExpressionTargetCollection = mapExp.GetExportDataMappings
                    mapDefColl.Clear()
                    ' Mappings are applied only when getODStrucForExport reached the end without
                    ' an outer exception.
                    If getODStrucForExport(mapProj, ODTableName, mapDefColl, FieldNameLenMax) Then
                        mapExp.SetExportDataMappings(mapDefColl)
                    End If
                End If
                ' The exported entity count is converted to Integer and also reported on the
                ' command line.
                createShape = CType(mapExp.Export(False).EntitiesExported, Integer)
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Datei '" & FileNameShort & "': " & createShape.ToString & " Elemente exportiert",
                                                        True, False, True)
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Datei '" & FileNameShort & "' existiert bereits",
                                                        True, False, True)
            End If
        Catch ex As Exception
            ' Any exception gives -1 without a message, the same value used when the file already
            ' exists without overwrite.
            createShape = -1
        End Try
    End Function
    ''' <summary>
    ''' Adds one export mapping per object-data field, from the field selector to a target column
    ''' name cut to FieldNameLenMax. Returns False only when the table or its definitions cannot be
    ''' read.
    ''' </summary>
    Private Shared Function getODStrucForExport(ByRef MapProj As Gis.Map.Project.ProjectModel,
                                                ByVal ODTableName As String,
                                                ByRef DataMapping As Gis.Map.ImportExport.ExpressionTargetCollection,
                                                ByVal FieldNameLenMax As Integer) As Boolean
        'Add object based specified data mapping to datamapping collection
        ':TXTFIELD@TABLESPECIFIC
        getODStrucForExport = True
        ' A failing single mapping is reported and skipped inside the loop; only errors outside it
        ' make the result False.
        Try
            Dim MapTable As Autodesk.Gis.Map.ObjectData.Table = MapProj.ODTables.Item(ODTableName)
            Dim MapColDefs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = MapTable.FieldDefinitions
            For i As Integer = 0 To MapColDefs.Count - 1
                Dim FlDef As Gis.Map.ObjectData.FieldDefinition = MapColDefs.Item(i)
                Dim FlName As String = Nothing
                Dim FlSel As String = Nothing
                ' For field OWNERNAME in table Parcels the selector is ':OWNERNAME@Parcels'.
                FlSel = ":" & FlDef.Name & "@" & ODTableName
                ' With FieldNameLenMax 5, OWNERNAME becomes OWNER; OWNER_A and OWNER_B would both
                ' become OWNER.
                FlName = Left(FlDef.Name, FieldNameLenMax)
                Try
                    ' Each Add has its own Try, so one rejected mapping does not stop the others.
                    DataMapping.Add(FlSel, FlName)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataMapping-Definition ('" & FlName & "')",
                                                     "TORTERIO.QuavaVan.getODStrucForExport",
                                                     ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End Try
            Next
        Catch ex As Exception
            getODStrucForExport = False
        End Try

    End Function
    ''' <summary>
    ''' Imports a SHP file through the Map Importer and returns the number of imported entities, or
    ''' -1 on failure. Every input layer goes to LayerName, or to the current layer when no name is
    ''' given. When OdTableName is set, an existing object-data table of that name is removed before
    ''' the data is mapped into it.
    ''' </summary>
    Public Shared Function importShape(ByVal FullFileName As String,
                                       ByVal LayerName As String,
                                       ByVal OdTableName As String) As Integer
        ' -1 stays the result on every failing path; both Catch blocks set it again after their
        ' messages.
        importShape = -1
        Dim mapApp As Autodesk.Gis.Map.MapApplication = Nothing
        Dim mapProj As Gis.Map.Project.ProjectModel = Nothing
        Try
            mapApp = Gis.Map.HostMapApplicationServices.Application
            mapProj = mapApp.ActiveProject
            Dim mapImp As Gis.Map.ImportExport.Importer = mapApp.Importer
            If Not FullFileName.ToUpper.EndsWith(".SHP") Then FullFileName = FullFileName & ".shp"
            Try
                ' Uses the same format name as createShape, so import and export address the same
                ' driver.
                mapImp.Init(AcadVersionSpecific.FormatName_SHAPE, FullFileName)
                ' False keeps SHP polygons from being imported as closed polylines.
                mapImp.ImportPolygonsAsClosedPolylines = False
                ' The Importer is enumerated as its input layers, so every layer in the file
                ' receives the same target layer and data mapping.
                For Each NewLayer As Autodesk.Gis.Map.ImportExport.InputLayer In mapImp
                    If Not LayerName Is Nothing AndAlso LayerName.Length > 0 Then
                        NewLayer.SetLayerName(Autodesk.Gis.Map.ImportExport.LayerNameType.DefinedNames, LayerName)
                    Else
                        ' Without a layer name, the target is the active layer of the current
                        ' document, read through COM.
                        NewLayer.SetLayerName(
                            Autodesk.Gis.Map.ImportExport.LayerNameType.DefinedNames,
                            TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current, False).ActiveLayer.Name)
                    End If

                    If Not OdTableName Is Nothing AndAlso OdTableName.Length > 0 Then
                        If mapProj.ODTables.IsTableDefined(OdTableName) Then
                            ' Removing the table drops its definition, so the import starts from
                            ' an empty table of that name.
                            mapProj.ODTables.RemoveTable(OdTableName)
                        End If
                        ' The mapping type is passed as the enum member PojectSpecified, with the
                        ' table name as its target.
                        NewLayer.SetDataMapping(Autodesk.Gis.Map.ImportExport.ImportDataMapping.PojectSpecified, OdTableName)
                    End If
                Next
                ' Import(False) runs the import; the result's EntitiesImported count is returned.
                importShape = mapImp.Import(False).EntitiesImported
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Import von ShapeFile '" & FullFileName & "' (1)",
                                                 "TORTERIO.QuavaVan.importShape",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                importShape = -1
            Finally
            End Try
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Import von ShapeFile (0)",
                                             "TORTERIO.QuavaVan.importShape",
                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            importShape = -1
        Finally
            ' The project object fetched at the start is disposed on every path, including
            ' failures.
            If Not mapProj Is Nothing Then
                mapProj.Dispose()
                mapProj = Nothing
            End If
        End Try
    End Function
#End Region
#Region "MapODTable aus DataTable erstellen und DT-Values an OD-Records übergeben/erstellen"
    ''' <summary>
    ''' Creates an object-data table from a DataTable's columns and returns its name, or an empty
    ''' string when no field could be defined or an exception occurred. An existing table of the
    ''' same name is removed first, so its definition is replaced.
    ''' </summary>
    Public Shared Function createMapODTable(ByRef TB As DataTable, ByVal FieldNameLenMax As Integer) As String
        createMapODTable = ""
        If Not TB Is Nothing Then
            Try
                Dim MapApp As Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim MapProj As Gis.Map.Project.ProjectModel = MapApp.ActiveProject
                ' Removal comes first because the later Add uses the same name.
                If MapProj.ODTables.IsTableDefined(TB.TableName) Then
                    MapProj.ODTables.RemoveTable(TB.TableName)
                End If
                ' Field definitions are collected in a fresh container and added to the project in
                ' one step at the end.
                Dim MapFlDefs As Gis.Map.ObjectData.FieldDefinitions = MapProj.MapUtility.NewODFieldDefinitions
                Dim MapFlType As Gis.Map.Constants.DataType = Gis.Map.Constants.DataType.map_no_type
                For Each TCol As DataColumn In TB.Columns
                    ' Integer and Long columns become integer fields, Double columns real fields,
                    ' and every other type, including Single and Decimal, becomes a character
                    ' field.
                    Select Case TCol.DataType.ToString
                        Case GetType(Integer).ToString, GetType(Long).ToString
                            MapFlType = Gis.Map.Constants.DataType.map_int
                        Case GetType(Double).ToString
                            MapFlType = Gis.Map.Constants.DataType.map_real
                        Case Else
                            MapFlType = Gis.Map.Constants.DataType.map_char
                    End Select
                    Try
                        Dim FlName As String = ""
                        Dim FlDesc As String = TCol.ColumnName
                        ' Every column whose name starts with OOCSubObj|||| maps to the same field
                        ' SubObjTEXT, which the duplicate check below adds only once.
                        If TCol.ColumnName.StartsWith("OOCSubObj||||") Then
                            FlName = "SubObjTEXT"
                            MapFlType = Gis.Map.Constants.DataType.map_char
                            FlDesc = "SubObjTEXT"
                        Else
                            ' Pipes become underscores before the name is cut: with
                            ' FieldNameLenMax 8, 'ADDR|NO' becomes 'ADDR_NO'.
                            FlName = Left(TCol.ColumnName.Replace("|", "_"), FieldNameLenMax)
                        End If
                        ' Only the first of several columns that cut to the same name gets a
                        ' field: ADDRESS_1 and ADDRESS_2 with length 8 both give 'ADDRESS_', so
                        ' the second is dropped.
                        If MapFlDefs.GetColumnIndex(FlName) < 0 Then
                            ' Passing the current count as position appends each field in column
                            ' order.
                            MapFlDefs.Add(FlName,
                                          FlDesc,
                                          MapFlType,
                                          MapFlDefs.Count)
                        End If

                    Catch ex As Exception

                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataField-Erstellung ('" & TCol.ColumnName & "')",
                                                         "TORTERIO.QuavaVan.createMapODTable",
                                                         ex,
                                                         TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
                    End Try
                Next
                ' The table is created only when at least one field was defined; otherwise an
                ' error message explains the empty result.
                If MapFlDefs.Count > 0 Then
                    MapProj.ODTables.Add(TB.TableName, MapFlDefs, TB.TableName, False)
                    createMapODTable = TB.TableName
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-Erstellung (keine Fields)",
                                                     "TORTERIO.QuavaVan.createMapODTable",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-Erstellung",
                                                 "TORTERIO.QuavaVan.createMapODTable",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates an object-data table from a DataTable that describes fields as rows: column 0 holds
    ''' the field name and column 1 a type name. Rows are processed in the order of the column named
    ''' by DbFieldNames(3). Returns the new table name or an empty string.
    ''' </summary>
    Public Shared Function createMapODTable2(ByRef TB As DataTable,
                                             ByVal FieldNameLenMax As Integer,
                                             ByVal DbFieldNames() As String) As String
        createMapODTable2 = ""
        ' A table without rows gives an empty string with no message, since there is nothing to
        ' define.
        If Not TB Is Nothing AndAlso
                Not TB.Rows Is Nothing AndAlso
                TB.Rows.Count > 0 Then
            Try
                Dim MapApp As Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim MapProj As Gis.Map.Project.ProjectModel = MapApp.ActiveProject
                If MapProj.ODTables.IsTableDefined(TB.TableName) Then
                    MapProj.ODTables.RemoveTable(TB.TableName)
                End If
                Dim MapFlDefs As Gis.Map.ObjectData.FieldDefinitions = MapProj.MapUtility.NewODFieldDefinitions
                Dim MapFlType As Gis.Map.Constants.DataType = Gis.Map.Constants.DataType.map_no_type
                Dim TableInfo As New DataView(TB)
                ' DbFieldNames must have at least four entries; its fourth entry names the sort
                ' column.
                TableInfo.Sort = DbFieldNames(3)
                For Each TInfo As DataRowView In TableInfo
                    Try
                        ' Names are cut to FieldNameLenMax, and the duplicate check below keeps
                        ' only the first row in sort order for names that cut the same.
                        Dim FlName As String = Left(TInfo(0).ToString, FieldNameLenMax)
                        If MapFlDefs.GetColumnIndex(FlName) < 0 Then
                            ' Only the part after the last dot of the type name counts,
                            ' uppercased: 'System.Int32' gives INT32 and an integer field,
                            ' 'System.Double' a real field, anything else a character field.
                            Select Case TORTERIOTools.TORTERIOString.TORTERIO_StringPart(TInfo(1).ToString, -1, ".").ToUpper
                                Case "Integer".ToUpper, "Long".ToUpper, "Int32".ToUpper
                                    MapFlType = Gis.Map.Constants.DataType.map_int
                                Case "Double".ToUpper
                                    MapFlType = Gis.Map.Constants.DataType.map_real
                                Case Else
                                    MapFlType = Gis.Map.Constants.DataType.map_char
                            End Select
                            ' The uncut name from the row becomes the field description.
                            MapFlDefs.Add(FlName,
                                          TInfo(0).ToString,
                                          MapFlType,
                                          MapFlDefs.Count)
                        End If

                    Catch ex As Exception

                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataField-Erstellung ('" & TInfo(0).ToString & "')",
                                                         "TORTERIO.QuavaVan.createMapODTable",
                                                         ex,
                                                         TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
                    End Try
                Next
                ' As in createMapODTable, nothing is created when no row gave a usable field.
                If MapFlDefs.Count > 0 Then
                    MapProj.ODTables.Add(TB.TableName, MapFlDefs, TB.TableName, False)
                    createMapODTable2 = TB.TableName
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-Erstellung (keine Fields)",
                                                     "TORTERIO.QuavaVan.createMapODTable",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-Erstellung",
                                                 "TORTERIO.QuavaVan.createMapODTable",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Copies the field definitions of one object-data table into a new table, without copying any
    ''' records. Returns True only when the source exists, the destination could be freed or did not
    ''' exist, and every field was copied.
    ''' </summary>
    Public Shared Function copyTableStructure(ByVal SourceTableName As String,
                                              ByVal DestTableName As String,
                                              ByVal overwriteExistingTable As Boolean) As Boolean
        copyTableStructure = False
        ' Nothing or empty names are rejected before the project is touched.
        If Not SourceTableName Is Nothing AndAlso SourceTableName.Length > 0 AndAlso
            Not DestTableName Is Nothing AndAlso DestTableName.Length > 0 Then

            Try
                Dim MapApp As Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim MapProj As Gis.Map.Project.ProjectModel = MapApp.ActiveProject
                Dim IsOk As Boolean = True
                'check if source table exists
                If IsOk AndAlso Not MapProj.ODTables.IsTableDefined(SourceTableName) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Tabelle '" & SourceTableName & "' existiert nicht",
                                                     "TORTERIO.QuavaVan.copyTableStructure",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    IsOk = False
                End If
                'remove dest table
                If IsOk AndAlso MapProj.ODTables.IsTableDefined(DestTableName) Then
                    ' Without overwrite, an existing destination makes the result False without a
                    ' message.
                    If overwriteExistingTable Then
                        MapProj.ODTables.RemoveTable(DestTableName)
                    Else
                        IsOk = False
                    End If
                End If
                'copy table structure
                If IsOk Then
                    ' Fields keep name, description, type and position, so records from the source
                    ' can later be copied field by field by index.
                    Dim MapFlDefs As Gis.Map.ObjectData.FieldDefinitions = MapProj.MapUtility.NewODFieldDefinitions
                    Dim MapSourceTable As Gis.Map.ObjectData.Table = MapProj.ODTables.Item(SourceTableName)
                    For i As Integer = 0 To MapSourceTable.FieldDefinitions.Count - 1
                        Dim MapSourceFlDef As Gis.Map.ObjectData.FieldDefinition = MapSourceTable.FieldDefinitions.Item(i)
                        ' The loop index i is also the target position, which keeps the field
                        ' order of the source.
                        MapFlDefs.Add(MapSourceFlDef.Name, MapSourceFlDef.Description, MapSourceFlDef.Type, i)
                    Next
                    'check if copy successful
                    If MapFlDefs.Count = MapSourceTable.FieldDefinitions.Count Then
                        ' The description is the source description with ' Kopie' appended; Trim
                        ' removes the leading space when the source description is empty.
                        MapProj.ODTables.Add(DestTableName, MapFlDefs, Trim(MapSourceTable.Description & " Kopie"), False)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Nicht alle Spalten kopiert, Abbruch",
                                                         "TORTERIO.QuavaVan.copyTableStructure",
                                                         Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                        IsOk = False
                    End If

                End If
                ' IsOk carries every check above into the result.
                copyTableStructure = IsOk
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-Erstellung",
                                                 "TORTERIO.QuavaVan.copyTableStructure",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Ungültige Parameter bei Funktionsaufruf",
                                             "TORTERIO.QuavaVan.copyTableStructure",
                                             Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            copyTableStructure = False
        End If
    End Function


    ''' <summary>
    ''' Copies object-data records from the source table to the destination table for every
    ''' model-space entity that has exactly one source record. Values are copied by field position,
    ''' so the destination must have at least the source's fields in the same order, as
    ''' copyTableStructure creates them. Source records stay in place.
    ''' </summary>
    Public Shared Function copyTableContent(ByRef AcadDocDB As Database,
                                            ByVal SourceTableName As String,
                                            ByVal DestTableName As String) As Boolean
        copyTableContent = False
        ' Checks run before any project access, so invalid arguments only produce a message and
        ' False.
        If Not AcadDocDB Is Nothing AndAlso
            Not SourceTableName Is Nothing AndAlso SourceTableName.Length > 0 AndAlso
            Not DestTableName Is Nothing AndAlso DestTableName.Length > 0 Then
            Try
                Dim MapApp As Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim MapProj As Gis.Map.Project.ProjectModel = MapApp.ActiveProject
                Dim IsOk As Boolean = True
                'check if source table exists
                If IsOk AndAlso Not MapProj.ODTables.IsTableDefined(SourceTableName) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Quell-Tabelle '" & SourceTableName & "' existiert nicht",
                                                     "TORTERIO.QuavaVan.copyTableContent",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    IsOk = False
                End If
                'check if dest table exists
                If IsOk AndAlso Not MapProj.ODTables.IsTableDefined(DestTableName) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Ziel-Tabelle '" & DestTableName & "' existiert nicht",
                                                     "TORTERIO.QuavaVan.copyTableContent",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                    IsOk = False
                End If
                If IsOk Then
                    Dim tr As Transaction = Nothing
                    Try
                        ' All records are added inside one transaction, committed after the loop;
                        ' an exception rolls back every record added so far.
                        tr = AcadDocDB.TransactionManager.StartTransaction

                        Dim MapSourceTable As Gis.Map.ObjectData.Table = MapProj.ODTables.Item(SourceTableName)
                        Dim MapDestTable As Gis.Map.ObjectData.Table = MapProj.ODTables.Item(DestTableName)
                        Dim ModSpBTR As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, AcadDocDB, OpenMode.ForRead)
                        ' Only model space is scanned; entities in other blocks or layouts keep
                        ' their records uncopied.
                        For Each ObjId As ObjectId In ModSpBTR
                            If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                                Dim EntCur As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(tr, ObjId, OpenMode.ForRead)
                                ' Entities without an extension dictionary are skipped without a
                                ' record lookup.
                                If EntCur.ExtensionDictionary.IsValid Then
                                    ' The lookup is made on the source table itself, so records of
                                    ' other tables on the same entity are not returned.
                                    Dim ODRecs As Gis.Map.ObjectData.Records = MapSourceTable.GetObjectTableRecords(0, EntCur, Autodesk.Gis.Map.Constants.OpenMode.OpenForNotify, False)
                                    If Not ODRecs Is Nothing AndAlso ODRecs.Count > 0 Then
                                        ' Only the single-record case is copied; entities with
                                        ' several source records are reported and skipped.
                                        If ODRecs.Count = 1 Then
                                            Dim ODRec As Gis.Map.ObjectData.Record = ODRecs(0)
                                            Dim ODRecCopy As Gis.Map.ObjectData.Record = Gis.Map.ObjectData.Record.Create
                                            MapDestTable.InitRecord(ODRecCopy)
                                            ' Loops over the source field count and assigns each
                                            ' value to the destination field at the same index.
                                            For i As Integer = 0 To MapSourceTable.FieldDefinitions.Count - 1
                                                ODRecCopy.Item(i).Assign(ODRec.Item(i))
                                            Next
                                            ' The copy is attached to the same entity id, next to
                                            ' the source record.
                                            MapDestTable.AddRecord(ODRecCopy, ObjId)
                                        ElseIf ODRecs.Count > 1 Then
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Element &h" & Hex(ObjId.Handle.Value) & "' hat mehr als einen Objektdatenrecord",
                                                                             "TORTERIO.QuavaVan.copyTableContent",
                                                                             Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        tr.Commit()
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Objektdaten-Kopieerstellung (1)",
                                                         "TORTERIO.QuavaVan.copyTableContent",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
                        ' Set after the exception is reported, so the result is False even when
                        ' part of the loop had succeeded before the rollback.
                        IsOk = False
                    Finally
                        ' Disposing after Commit only releases the transaction; disposing without
                        ' Commit rolls it back.
                        If tr IsNot Nothing Then
                            tr.Dispose()
                            tr = Nothing
                        End If
                    End Try
                End If
                ' False when a check failed or the copy loop threw.
                copyTableContent = IsOk
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Objektdaten-Kopieerstellung (2)",
                                                 "TORTERIO.QuavaVan.copyTableContent",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Ungültige Parameter bei Funktionsaufruf",
                                             "TORTERIO.QuavaVan.copyTableContent",
                                             Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            copyTableContent = False
        End If
    End Function

    ''' <summary>
    ''' Removes an object-data table from the active project and returns True when it is gone
    ''' afterwards. An empty name or a missing table counts as success with nothing done, while a
    ''' table still defined after removal or an exception gives False.
    ''' </summary>
    Public Shared Function removeMapODTable(ByVal OdTableName As String) As Boolean
        ' Starts True, so the 'nothing to remove' cases succeed without any work.
        removeMapODTable = True
        Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        ' Whitespace-only names are treated like empty ones and nothing is removed.
        If Not OdTableName Is Nothing AndAlso
                OdTableName.Trim.Length > 0 Then
            Try
                Dim MapApp As Gis.Map.MapApplication = Gis.Map.HostMapApplicationServices.Application
                Dim MapProj As Gis.Map.Project.ProjectModel = MapApp.ActiveProject
                If MapProj.ODTables.IsTableDefined(OdTableName) Then
                    ' The MDI active document is locked only when a removal will actually happen.
                    DocLock = AcadDoc.LockDocument
                    MapProj.ODTables.RemoveTable(OdTableName)
                    ' Checked again after RemoveTable so the result reflects the project state,
                    ' not only the absence of an exception.
                    If MapProj.ODTables.IsTableDefined(OdTableName) Then
                        removeMapODTable = False
                    End If
                End If
            Catch ex As Exception
                removeMapODTable = False
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei DataTable-LÖSCHEN",
                                                 "TORTERIO.QuavaVan.removeMapODTable",
                                                 ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_Default, False, Nothing)
            Finally
                If DocLock IsNot Nothing Then
                    DocLock.Dispose()
                    DocLock = Nothing
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Signals that the LISP command created something. It detaches itself on the first event, so
    ''' only one append is counted per call of MapTopoToClosedPoly.
    ''' </summary>
    Private Shared Sub EventHandler_PLinesCreated(sender As Object,
                                                  e As ObjectEventArgs)
        ' Detaches from the MDI active document's database, which must be the database it was
        ' attached to in MapTopoToClosedPoly for the removal to take effect.
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.ObjectAppended, AddressOf EventHandler_PLinesCreated
        pPlinesAdded = True
    End Sub
    ''' <summary>
    ''' Stays attached until MapTopoToClosedPoly removes it, so every failed command during the LISP
    ''' call sets the flag.
    ''' </summary>
    Private Shared Sub EventHandler_CommandFailed(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        pCommandEndedWithError = True
    End Sub
#End Region
End Class
