''' <summary>
''' Named timings for profiling, written to the debug log. SW_BEGIN starts a run, each SW_LAP logs
''' the time since the previous mark and since the start, SW_END logs the total. An SW_END without
''' SW_BEGIN (e.g. "BOOT") measures from process start.
''' </summary>
Public Module LapStopwatch

    Private ReadOnly sw As New Stopwatch()
    Private lastMs As Long = 0

    Public Sub SW_BEGIN(name As String)
        sw.Restart()
        lastMs = 0
        CM.DebOut($"[SW ][BGN][{name}]", CM.LVL_DEBUG)
    End Sub

    Public Sub SW_LAP(name As String)
        Dim nowMs As Long = sw.ElapsedMilliseconds
        CM.DebOut($"[SW ][LAP][{name}][{nowMs - lastMs}ms][TOTAL:{nowMs}ms]", CM.LVL_DEBUG)
        lastMs = nowMs
    End Sub

    Public Sub SW_END(name As String)
        Dim totalMs As Long
        If sw.IsRunning Then
            totalMs = sw.ElapsedMilliseconds
        Else
            totalMs = CLng((DateTime.Now - Process.GetCurrentProcess().StartTime).TotalMilliseconds)
        End If
        sw.Reset()
        CM.DebOut($"[SW ][END][{name}][TOTAL:{totalMs}ms]", CM.LVL_DEBUG)
    End Sub

End Module
