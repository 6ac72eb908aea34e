''' <summary>
''' Shows fixed yes/no prompts through CM.ConfirmMsg with an empty second argument, and each
''' function returns True only when the result equals DialogResult.Yes. ConfirmDelete returns True
''' without asking when flgSkip is set.
''' </summary>
Public Module ConfirmDialogs

    Public Function ConfirmClear() As Boolean
        Return CM.ConfirmMsg("Are you sure you want to clear?", "") = DialogResult.Yes
    End Function

    Public Function ConfirmDelete(Optional flgSkip As Boolean = False) As Boolean
        If flgSkip Then Return True
        Return CM.ConfirmMsg("Are you sure you want to delete?", "") = DialogResult.Yes
    End Function

    Public Function ConfirmClose() As Boolean
        Return CM.ConfirmMsg("Do you want to close this window?", "") = DialogResult.Yes
    End Function

    Public Function ConfirmExit() As Boolean
        Return CM.ConfirmMsg("Do you want to exit Turbo GPX?", "") = DialogResult.Yes
    End Function

End Module
