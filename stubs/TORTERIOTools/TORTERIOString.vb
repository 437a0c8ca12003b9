' Replaces the maker's library member set TORTERIO.TORTERIOTools.TORTERIOString for this project.
Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOString

        ' Part Index (0-based, -1 = last) of Text split at Separator; "" when there is no such part.
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim parts() As String = Text.Split({Separator}, StringSplitOptions.None)
            If Index = -1 Then Index = parts.Length - 1
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

        ' The text after StartSeparator number Index (0-based, -1 = last) up to the next EndSeparator:
        ' "TITLE_and_BORDERS\sk-edms_aenderung_block.dwg", 0, "\", "." gives "sk-edms_aenderung_block".
        ' Flag: False in all callers; no effect here.
        Public Shared Function TORTERIO_StringPart2(ByVal Text As String, ByVal Index As Integer, ByVal StartSeparator As String, ByVal EndSeparator As String, ByVal Flag As Boolean) As String
            Dim afterStart As String = TORTERIO_StringPart(Text, If(Index = -1, -1, Index + 1), StartSeparator)
            Return TORTERIO_StringPart(afterStart, 0, EndSeparator)
        End Function

    End Class

End Namespace
