' Replaces the maker's library member set TORTERIO.TORTERIOTools.TORTERIOMessaging for this project.
' One numbered message list for the process; each message is also written to Console.Error.
' A message matches a type when (its type And type) <> 0, or type = All. Info is the bit that
' Import's Info log (_ImportAll.log) filters on: messages of type All (255) and CType(160, MsgTypes)
' (= Info Or Auto) carry it and go there too; every message goes to the All log (_ImportErr.log).
Imports System.Runtime.CompilerServices

Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes
            Undefined = 0
            Err = 1
            [Error] = Err
            Info = 32
            Auto = 128
            All = 255
        End Enum

        Private Class Message
            Public ID As Long
            Public Type As MsgTypes
            Public Source As String
            Public Text As String
            Public ExText As String
        End Class

        Private Shared ReadOnly pMessages As New List(Of Message)

        ' show/owner: a message box for the user in the host; no dialog here.
        Public Shared Sub MessageAdd(ByVal Text As String, ByVal Source As String, Optional ByVal ex As Exception = Nothing, Optional ByVal Type As MsgTypes = MsgTypes.Err, Optional ByVal Show As Boolean = False, Optional ByVal Owner As Object = Nothing)
            Dim msg As New Message With {.Type = Type, .Source = Source, .Text = Text.Replace(vbCrLf, " ").Replace(vbLf, " "), .ExText = ""}
            If ex IsNot Nothing Then msg.ExText = ex.GetType.Name & ": " & ex.Message
            SyncLock pMessages
                msg.ID = pMessages.Count + 1
                pMessages.Add(msg)
            End SyncLock
            Console.Error.WriteLine(formatMessage(msg, True))
        End Sub

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Sub MessageAdd2(ByVal Text As String, ByVal ex As Exception, ByVal Type As MsgTypes, ByVal Show As Boolean, ByVal Owner As Object)
            Dim caller As Reflection.MethodBase = New StackFrame(1).GetMethod
            MessageAdd(Text, caller.DeclaringType.FullName.Replace("+", ".") & "." & caller.Name, ex, Type, Show, Owner)
        End Sub

        Public Shared Function MessagesLastID(ByVal Type As MsgTypes) As Long
            SyncLock pMessages
                Return pMessages.Where(Function(m) matches(m, Type)).Select(Function(m) m.ID).DefaultIfEmpty(0).Max
            End SyncLock
        End Function

        ' Append: add to an existing file instead of replacing it. ShowFile: opens the file in the host; no effect here.
        ' WithDetails: also write id, type, source and exception text, not the text only.
        Public Shared Sub exportMessages(ByVal FileName As String, ByVal Type As MsgTypes, ByVal Append As Boolean, ByVal ShowFile As Boolean, ByVal WithDetails As Boolean, ByVal FromID As Long)
            Dim lines As List(Of String)
            SyncLock pMessages
                lines = pMessages.Where(Function(m) m.ID >= FromID AndAlso matches(m, Type)).Select(Function(m) formatMessage(m, WithDetails)).ToList
            End SyncLock
            If Append Then IO.File.AppendAllLines(FileName, lines) Else IO.File.WriteAllLines(FileName, lines)
        End Sub

        Private Shared Function matches(ByVal msg As Message, ByVal Type As MsgTypes) As Boolean
            Return Type = MsgTypes.All OrElse (msg.Type And Type) <> 0
        End Function

        Private Shared Function formatMessage(ByVal msg As Message, ByVal WithDetails As Boolean) As String
            If Not WithDetails Then Return msg.Text
            Return msg.ID & vbTab & msg.Type.ToString & vbTab & msg.Source & vbTab & msg.Text & If(msg.ExText = "", "", vbTab & msg.ExText)
        End Function

    End Class

End Namespace
