''' <summary>
''' Selects the single list row whose 1-based number is entered in the spin box, returning its
''' 0-based index or -1 when that row is absent or already passed.
''' </summary>
Public Class UcFindNo
    Implements ISearchUnit

    Public Function ValidateInputs(ByRef message As String) _
        As Boolean Implements ISearchUnit.ValidateInputs
        If nudFindNo.Value < 1 Then
            message = "Index must be 1 or greater."
            Return False
        End If
        ' 数値NumericUpDownは数値のみを受け付けるため、
        ' 個別の数値チェックは不要です
        Return True
    End Function

    Public Function FindNext(lvw As ListView, startIndex As Integer,
                             Optional flgProg As Boolean = True) _
        As Integer Implements ISearchUnit.FindNext

        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then
            Return -1
        End If
        ' The entered number is 1-based, so a value of 3 becomes index 2.
        Dim n As Integer = Convert.ToInt32(nudFindNo.Value) - 1
        If n < 0 OrElse n >= lvw.Items.Count Then
            Return -1
        End If
        ' A row before startIndex counts as not found, so searching again past the chosen row
        ' returns -1.
        If n < startIndex Then
            Return -1
        End If
        Return n
    End Function

    Private Sub UcFindNo_Load(sender As Object, e As EventArgs) _
        Handles MyBase.Load
        nudFindNo.Minimum = 1
        ' A negative count from GetCount lifts the upper bound to Integer.MaxValue.
        nudFindNo.Maximum = If(LicenseManager.GetCount() < 0, Integer.MaxValue, LicenseManager.GetCount())
    End Sub
End Class
