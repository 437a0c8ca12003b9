' Stand-in for the CAD host's .NET API (Bricscad.ApplicationServices, Bricscad.EditorInput): one active document; command
' text and messages go to the console (no CAD command runs); SelectAll filters the working database's model space by
' DXF codes 0 (type), 2 (block name) and 8 (layer) with wildcards (VB Like, case-insensitive, "," between
' alternatives); other codes are ignored.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Private mActive As Document

        ' Like the host, it starts with an empty drawing.
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                If mActive Is Nothing Then mActive = New Document(New Database(True, False))
                Return mActive
            End Get
        End Property

        ' Reads the drawing and makes it the active document and working database.
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            mActive = New Document(db)
            HostApplicationServices.WorkingDatabase = db
            Return mActive
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New EditorInput.Editor

        Friend Sub New(db As Database)
            Database = db
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Console.Out.Write(command)
        End Sub
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(value As TypedValue())
            Values = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly mIds As ObjectId()

        Friend Sub New(ids As ObjectId())
            mIds = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return mIds
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(ids As ObjectId())
            If ids.Length > 0 Then Status = PromptStatus.OK : Value = New SelectionSet(ids) Else Status = PromptStatus.Error
        End Sub
    End Class

    Public Class Editor

        Public Sub WriteMessage(message As String)
            Console.Out.Write(message)
        End Sub

        ' Like the host, an empty selection gives Status Error and no Value.
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ents As List(Of Entity) = HostApplicationServices.WorkingDatabase.Ms.Live
            Return New PromptSelectionResult(ents.Where(Function(e) filter.Values.All(Function(v) Matches(e, v))).Select(Function(e) e.ObjectId).ToArray)
        End Function

        Private Shared Function Matches(e As Entity, v As TypedValue) As Boolean
            Dim s As String
            Select Case v.TypeCode
                Case 0 : s = e.DxfName
                Case 2 : s = If(TryCast(e, BlockReference)?.Name, "")
                Case 8 : s = e.Layer
                Case Else : Return True
            End Select
            Return CStr(v.Value).Split(","c).Any(Function(p) s.ToUpper Like p.Trim.ToUpper)
        End Function
    End Class

End Namespace
