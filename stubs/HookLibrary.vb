' Stand-in for HookLibrary, the suite's keyboard hook: only the KeyStroke type that
' IModuleAPI.YSHotkeyAction takes; the module offers no hotkey.
Namespace HookLibrary

    Public Class KeyStroke
    End Class

End Namespace
