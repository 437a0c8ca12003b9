' Replaces the maker's library member set TORTERIO.TORTERIOAcadConn.TORTERIOAcConn for this project.
Imports Bricscad.ApplicationServices

Namespace TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcConn

        Public Shared Function AcadDocument_Current() As Document
            Return Application.DocumentManager.MdiActiveDocument
        End Function

        ' The three flags (newline/echo options of the host's command line) have no effect here.
        Public Shared Sub AcSendMessage(ByVal Text As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Boolean)
            Dim doc As Document = AcadDocument_Current()
            If doc IsNot Nothing Then doc.Editor.WriteMessage(Text)
        End Sub

        Public Shared Sub AcSendCommandSync(ByVal Commands As String)
            AcadDocument_Current.SendStringToExecute(Commands, True, False, False)
        End Sub

    End Class

End Namespace
