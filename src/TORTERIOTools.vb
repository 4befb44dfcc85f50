Namespace TORTERIOTools
    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            Error_Default = 0
            Debug_Trace = 1
        End Enum

        Public Class MessageItem
            Public Property Text As String
            Public Property Source As String
            Public Property Exception As Exception
            Public Property MsgType As MsgTypes
            Public Property Tag As Object
        End Class

        ''' <summary>
        ''' Every message recorded since the start, oldest first.
        ''' </summary>
        Public Shared ReadOnly Messages As New List(Of MessageItem)

        ''' <summary>
        ''' Records a message. Error_Default messages also go to the AutoCAD command line,
        ''' Debug_Trace messages only to the debug trace.
        ''' </summary>
        Public Shared Function MessageAdd(ByVal Msg As String,
                                          ByVal Source As String,
                                          ByVal ex As Exception,
                                          ByVal MsgType As MsgTypes,
                                          ByVal ShowMsgBox As Boolean,
                                          ByVal Tag As Object) As Boolean
            ' Becomes True only after the message has been recorded and shown without error.
            MessageAdd = False
            Try
                Messages.Add(New MessageItem With {.Text = Msg, .Source = Source, .Exception = ex, .MsgType = MsgType, .Tag = Tag})
                ' Example: source "X.y", text "Fehler" and an exception whose message is "boom"
                ' give "X.y: Fehler (boom)".
                Dim MsgText As String = Source & ": " & Msg & If(ex Is Nothing, "", " (" & ex.Message & ")")
                Diagnostics.Debug.WriteLine(MsgText)
                If MsgType = MsgTypes.Error_Default Then
                    ' The leading vbCr and NewLineAfter True put the text on a line of its own.
                    ' AcSendMessage does not log, so it cannot loop back into MessageAdd.
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & MsgText, True, False, False)
                    ' The box appears only for Error_Default, so ShowMsgBox has no effect with
                    ' Debug_Trace.
                    If ShowMsgBox Then MsgBox(Msg, MsgBoxStyle.Exclamation, Source)
                End If
                MessageAdd = True
            Catch exMsg As Exception
                Diagnostics.Debug.WriteLine(exMsg.Message)
            End Try
        End Function

        ''' <summary>
        ''' Like MessageAdd, with the calling method as source.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Shared Function MessageAdd2(ByVal Msg As String,
                                           ByVal ex As Exception,
                                           ByVal MsgType As MsgTypes,
                                           ByVal ShowMsgBox As Boolean,
                                           ByVal Tag As Object) As Boolean
            ' Frame 0 is this method and frame 1 its caller. NoInlining keeps this method in a
            ' frame of its own, so index 1 holds. A call from TORTERIO_StringPart gives the
            ' caller's declaring type's full name followed by ".TORTERIO_StringPart".
            Dim Caller As Reflection.MethodBase = New Diagnostics.StackFrame(1).GetMethod
            MessageAdd2 = MessageAdd(Msg, Caller.DeclaringType.FullName & "." & Caller.Name, ex, MsgType, ShowMsgBox, Tag)
        End Function
    End Class

    Public Class TORTERIOString
        ''' <summary>
        ''' One part of Text split at Separator, counted from 0; -1 is the last part. Example:
        ''' ("C:\out\roads.shp", -1, "\") gives "roads.shp". An index past the parts gives "".
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String,
                                                   ByVal PartIndex As Integer,
                                                   ByVal Separator As String) As String
            ' "" is also the result of any failure.
            TORTERIO_StringPart = ""
            Try
                ' Split from Microsoft.VisualBasic gives one empty part for empty text, so index 0
                ' or -1 then returns "".
                Dim Parts As String() = Split(Text, Separator)
                ' A negative index counts from the end. With 3 parts, -1 becomes 2 and -2 becomes
                ' 1, while -4 becomes -1, which is out of range and gives "".
                If PartIndex < 0 Then PartIndex = Parts.Length + PartIndex
                If PartIndex >= 0 AndAlso PartIndex < Parts.Length Then TORTERIO_StringPart = Parts(PartIndex)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Textzerlegung", "TORTERIO.TORTERIOString.TORTERIO_StringPart",
                                             ex, TORTERIOMessaging.MsgTypes.Debug_Trace, False, Nothing)
            End Try
        End Function
    End Class
End Namespace
