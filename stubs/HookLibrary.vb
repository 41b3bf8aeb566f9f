' Stand-in for HookLibrary, the engine's keyboard hook library: only the key stroke type that
' IModuleAPI.YSHotkeyAction takes. MailBeat reads none of its members.
Namespace HookLibrary
    Public Class KeyStroke
    End Class
End Namespace
