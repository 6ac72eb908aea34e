''' <summary>
''' Progress of long work, shown on the main window's status strip. tgt names the window the work
''' belongs to: "MAIN" is frmMain; "MAP" (the map window has no status strip of its own) is shown
''' on frmMain's strip too. noProgress True reports nothing. flgDoEvents lets the UI repaint.
''' </summary>
Public Module ProgressHub

    ''' <summary>
    ''' Last percent reported by PROGRESS_UPDATEEX, so a run reports only every stepPct percent.
    ''' </summary>
    Private lastPct As Integer = -1

    Public Sub PROGRESS_BEGIN(title As String, Optional flgDoEvents As Boolean = False, Optional tgt As String = "MAIN", Optional noProgress As Boolean = False)
        lastPct = 0
        Report(0, title, flgDoEvents, tgt, noProgress)
    End Sub

    Public Sub PROGRESS_UPDATE(percent As Integer, title As String, Optional flgDoEvents As Boolean = False, Optional tgt As String = "MAIN", Optional noProgress As Boolean = False)
        lastPct = percent
        Report(percent, title, flgDoEvents, tgt, noProgress)
    End Sub

    ''' <summary>
    ''' cur of total is scaled to 0..maxPct. Example: 50 of 200 with maxPct 100 gives 25. The
    ''' display changes only when the percent has moved by stepPct or reached maxPct.
    ''' </summary>
    Public Sub PROGRESS_UPDATEEX(cur As Integer, total As Integer, title As String, Optional stepPct As Integer = 1, Optional flgDoEvents As Boolean = False, Optional tgt As String = "MAIN", Optional noProgress As Boolean = False, Optional maxPct As Integer = 100)
        If total <= 0 Then Exit Sub
        Dim pct As Integer = CInt(Math.Max(0L, Math.Min(CLng(maxPct), CLng(cur) * maxPct \ total)))
        If pct < lastPct OrElse pct - lastPct >= Math.Max(1, stepPct) OrElse (pct = maxPct AndAlso pct <> lastPct) Then
            lastPct = pct
            Report(pct, title, flgDoEvents, tgt, noProgress)
        End If
    End Sub

    ''' <summary>
    ''' Clears the bar and the message.
    ''' </summary>
    Public Sub PROGRESS_END(title As String, Optional flgDoEvents As Boolean = False, Optional tgt As String = "MAIN", Optional noProgress As Boolean = False)
        lastPct = -1
        Report(0, "", flgDoEvents, tgt, noProgress)
    End Sub

    Private Sub Report(percent As Integer, message As String, flgDoEvents As Boolean, tgt As String, noProgress As Boolean)
        If noProgress Then Exit Sub
        Dim main As frmMain = Application.OpenForms.OfType(Of frmMain)().FirstOrDefault()
        If main Is Nothing OrElse main.IsDisposed Then Exit Sub
        ' OnProgressChanged shows only "MAIN" and posts calls from other threads to the UI thread.
        main.OnProgressChanged(percent, message, flgDoEvents, "MAIN")
    End Sub

End Module
