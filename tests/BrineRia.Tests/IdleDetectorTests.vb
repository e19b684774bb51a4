' Idle time as IdleDetector reads it; runs under xvfb-run, the input comes from xdotool.
Public Class IdleDetectorTests

    Private Shared Sub MovePointer(x As Integer, y As Integer)
        Using p = Process.Start(New ProcessStartInfo("xdotool", $"mousemove {x} {y}") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub IdleTimeGrowsWithoutInputAndDropsAfterInput()
        MovePointer(10, 10)
        Threading.Thread.Sleep(300)
        Dim first = IdleDetector.GetIdleTime()
        Dim watch = Stopwatch.StartNew()
        Threading.Thread.Sleep(1200)
        Dim second = IdleDetector.GetIdleTime()
        watch.Stop()
        ' Grows by the time that passed, in milliseconds like the tick count.
        Assert.InRange((second - first).TotalMilliseconds, watch.ElapsedMilliseconds - 100, watch.ElapsedMilliseconds + 100)
        Assert.False(IdleDetector.HadInteractionWithin(0))

        MovePointer(20, 20)
        Assert.InRange(IdleDetector.GetIdleTimeMs(), 0UI, 500UI)
        Assert.True(IdleDetector.HadInteractionWithin(1))
    End Sub

End Class
