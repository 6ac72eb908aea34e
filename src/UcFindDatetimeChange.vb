Public Class UcFindDatetimeChange
    Implements ISearchUnit

    ''' <summary>
    ''' At least one bound must be active; reversed bounds are swapped by FindNext.
    ''' </summary>
    Public Function ValidateInputs(ByRef message As String) As Boolean Implements ISearchUnit.ValidateInputs
        If Not IsSpecifiedA() AndAlso Not IsSpecifiedB() Then
            message = "Specify Min (A) and/or Max (B) seconds."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the first row at or after startIndex whose time differs from the previous row's by
    ''' Min (A) seconds or more and/or Max (B) seconds or less (both inclusive), or -1. Rows
    ''' without a time, and the first row, never match.
    ''' </summary>
    Public Function FindNext(lvw As ListView, startIndex As Integer, Optional flgProg As Boolean = True) As Integer Implements ISearchUnit.FindNext
        Dim ixFind As Integer = -1
        Dim caption = "Searching"
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Return -1
        Dim itemCount As Integer = lvw.Items.Count
        Dim inA As Boolean = IsSpecifiedA()
        Dim inB As Boolean = IsSpecifiedB()
        If Not inA AndAlso Not inB Then Return -1
        Dim valA As Double = Convert.ToDouble(nudSecA.Value)
        Dim valB As Double = Convert.ToDouble(nudSecB.Value)
        If inA AndAlso inB AndAlso valA > valB Then
            Dim t = valA
            valA = valB
            valB = t
        End If

        If flgProg Then ProgressHub.PROGRESS_BEGIN(caption, False, "MAIN", False)
        For i As Integer = Math.Max(1, startIndex) To itemCount - 1
            Dim sec As Double
            If TryGetTimeChange(lvw.Items(i - 1), lvw.Items(i), sec) Then
                Dim ok As Boolean = (Not inA OrElse sec >= valA) AndAlso (Not inB OrElse sec <= valB)
                If ok Then
                    ixFind = i
                    Exit For
                End If
            End If
            If flgProg Then ProgressHub.PROGRESS_UPDATEEX(i + 1, itemCount, caption, 5, False, "MAIN", False, 100)
        Next
        If flgProg Then ProgressHub.PROGRESS_END(caption, False, "MAIN", False)
        Return ixFind
    End Function

    ' A value of 0 counts as unset, as in UcFindDistance.
    Private Function IsSpecifiedA() As Boolean
        Return nudSecA.Enabled AndAlso nudSecA.Value > 0D
    End Function

    Private Function IsSpecifiedB() As Boolean
        Return nudSecB.Enabled AndAlso nudSecB.Value > 0D
    End Function

    Private Shared Function TryGetTimeChange(prev As ListViewItem, it As ListViewItem, ByRef sec As Double) As Boolean
        sec = Double.NaN
        Dim a = TryCast(prev?.Tag, frmMain.T_GPX_LISTITEM)
        Dim b = TryCast(it?.Tag, frmMain.T_GPX_LISTITEM)
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.TimeUtc = DateTime.MinValue OrElse b.TimeUtc = DateTime.MinValue Then Return False
        sec = (b.TimeUtc - a.TimeUtc).TotalSeconds
        Return True
    End Function

End Class
