' Stand-in for SmarTeam's message translation (SmarTeam.Std.Nls and NlsUtility in
' SmarTeam.Std.Foundation): no translated resource sets ship, so Translator finds no message
' (its callers fall back to their own text) and NlsUtility gives back the caller's default text.

Namespace SmarTeam.Std.Nls

    Partial Public Class Translator
        Public Property Language As String

        Public Sub Init(ByVal language As String)
            Me.Language = language
        End Sub

        Public Function GetMessage(ByVal resource As String, ByVal key As String, ByVal section As String, ByVal version As String) As String
            Return Nothing
        End Function
    End Class

End Namespace

Namespace SmarTeam.Std.Foundation

    Partial Public Class NlsUtility
        Public Shared Function GetTranslatedMessage(ByVal resourceSet As String, ByVal key As String, ByVal defaultText As String) As String
            Return defaultText
        End Function
    End Class

End Namespace
