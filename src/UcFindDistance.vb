''' <summary>
''' Searches ListView rows for the first item whose tagged gap value falls within a minimum (A)
''' and/or maximum (B) taken from two numeric up-downs. ValidateInputs and FindNext share the same
''' helpers to decide which bounds are active. FindNext reads the bounds fresh on each call and
''' scans forward from a start row. It can report progress through ProgressHub while scanning. Rows
''' without a usable gap are skipped and never match.
''' </summary>
Public Class UcFindDistance
    Implements ISearchUnit

    Public Function ValidateInputs(ByRef message As String) As Boolean Implements ISearchUnit.ValidateInputs
        ' Using the same helpers as FindNext keeps validation and search in agreement on which
        ' bounds count.
        Dim inA As Boolean = IsSpecifiedA()
        Dim inB As Boolean = IsSpecifiedB()
        If Not inA AndAlso Not inB Then
            message = "Specify Min (A) and/or Max (B)."
            Return False
        End If
        Return True
    End Function

    ' 指定された startIndex 以降で一致する Index を返す（見つからなければ -1）
    Public Function FindNext(lvw As ListView, startIndex As Integer, Optional flgProg As Boolean = True) As Integer Implements ISearchUnit.FindNext
        Dim ixFind As Integer = -1
        Dim caption = "Searching"
        If lvw IsNot Nothing Then
            Dim itemCount As Integer = lvw.Items.Count
            If itemCount <> 0 Then
                ' A negative start is treated as 0. A start at or past the item count returns -1
                ' without scanning.
                If startIndex < 0 Then startIndex = 0
                If startIndex < itemCount Then
                    Dim inA As Boolean = IsSpecifiedA()
                    Dim inB As Boolean = IsSpecifiedB()
                    If inA OrElse inB Then
                        Dim valA As Double = Convert.ToDouble(nudDistA.Value)
                        Dim valB As Double = Convert.ToDouble(nudDistB.Value)
                        ' The swap happens only when both bounds are active. For example, A=50 and
                        ' B=10 becomes the range 10..50. With one bound, the other value is
                        ' ignored.
                        If inA AndAlso inB Then
                            If valA > valB Then
                                Dim t = valA
                                valA = valB
                                valB = t
                            End If
                        End If
                        If flgProg Then ProgressHub.PROGRESS_BEGIN(caption, False, "MAIN", False)
                        For i As Integer = startIndex To itemCount - 1
                            Dim gap As Double = Double.NaN
                            If TryGetGapFromTag(lvw.Items(i), gap) Then
                                Dim ok As Boolean = False
                                ' Bounds are inclusive. A alone tests gap >= A, B alone tests gap
                                ' <= B, and both test A <= gap <= B.
                                If inA AndAlso Not inB Then
                                    ok = (gap >= valA)
                                ElseIf Not inA AndAlso inB Then
                                    ok = (gap <= valB)
                                Else
                                    ok = (gap >= valA AndAlso gap <= valB)
                                End If
                                If ok Then
                                    ixFind = i
                                    ' Stopping at the first match also skips the progress update
                                    ' for that row.
                                    Exit For
                                End If
                            End If
                            ' Progress counts rows as one-based, so row index 4 of 10 reports
                            ' 5/10.
                            If flgProg Then ProgressHub.PROGRESS_UPDATEEX(i + 1, itemCount, caption, 5, False, "MAIN", False, 100)
                        Next
                    End If
                End If
            End If
        End If
        If flgProg Then ProgressHub.PROGRESS_END(caption, False, "MAIN", False)
        Return ixFind
    End Function

    Private Function IsSpecifiedA() As Boolean
        ' A checkbox named "chkA" anywhere among the child controls decides the result. Without
        ' one, A counts only when the up-down is enabled and above zero, so a bound of exactly 0
        ' cannot be chosen.
        Dim chkA As CheckBox = TryCast(Me.Controls.Find("chkA", True).FirstOrDefault(), CheckBox)
        If chkA IsNot Nothing Then Return chkA.Checked
        Return nudDistA.Enabled AndAlso nudDistA.Value > 0D
    End Function

    Private Function IsSpecifiedB() As Boolean
        Dim chkB As CheckBox = TryCast(Me.Controls.Find("chkB", True).FirstOrDefault(), CheckBox)
        If chkB IsNot Nothing Then Return chkB.Checked
        Return nudDistB.Enabled AndAlso nudDistB.Value > 0D
    End Function

    ''' <summary>
    ''' Returns False and leaves gap as NaN for a null item, a tag of another type, or a NaN gap.
    ''' </summary>
    Private Shared Function TryGetGapFromTag(it As ListViewItem, ByRef gap As Double) As Boolean
        gap = Double.NaN
        If it Is Nothing Then Return False
        Dim info = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If info Is Nothing Then Return False
        gap = info.Gap
        Return Not Double.IsNaN(gap)
    End Function

End Class
