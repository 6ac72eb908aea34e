''' <summary>
''' Searches a ListView forward or backward from a start row for the nearest row whose tag is a
''' frmMain.T_GPX_LISTITEM with a positive MatchId whose bit is set in a caller-supplied mask.
''' LinkTypeToMask turns a type id into that bit, so callers build the mask by OR-ing the bits of
''' the wanted types. Each search opens a ProgressHub run, updates it per row and closes it on both
''' the found and the not-found exit, returning the row index or -1.
''' </summary>
Public Module PhotoLinkSearchModule
    Public Function LinkTypeToMask(typeId As Integer) As Integer
        ' Type id 1 maps to bit 1, 2 to 2 and 3 to 4, so a mask of 5 selects ids 1 and 3.
        Return 1 << (typeId - 1)
    End Function

    Private Function MaskIncludes(mask As Integer, typeId As Integer) As Boolean
        Return (mask And LinkTypeToMask(typeId)) <> 0
    End Function

    Public Function FindNextPhotoLinkRow(lvw As ListView, startIndex As Integer, mask As Integer) As Integer
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Return -1
        Dim itemCount As Integer = lvw.Items.Count

        Dim i As Integer = startIndex + 1
        If i > itemCount - 1 Then Return -1

        ' Rows scanned are i through itemCount-1; with 10 rows and startIndex 3 that is rows 4 to
        ' 9, six in all.
        Dim totalToScan As Integer = (itemCount - 1) - i + 1
        If totalToScan <= 0 Then Return -1

        Dim optMsg As String = "Searching next photo link"
        ProgressHub.PROGRESS_BEGIN(optMsg, False, "MAP", False)

        For k As Integer = i To itemCount - 1
            ProgressHub.PROGRESS_UPDATEEX(k - i + 1, totalToScan, optMsg, 5, False, "MAP", False, 100)

            Dim tag As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(k).Tag, frmMain.T_GPX_LISTITEM)
            ' A MatchId of 0 or less is skipped before the mask test.
            If tag IsNot Nothing AndAlso tag.MatchId > 0 AndAlso MaskIncludes(mask, tag.MatchId) Then
                ProgressHub.PROGRESS_END(optMsg, False, "MAP", False)
                Return k
            End If
        Next

        ProgressHub.PROGRESS_END(optMsg, False, "MAP", False)
        Return -1
    End Function

    Public Function FindPrevPhotoLinkRow(lvw As ListView, startIndex As Integer, mask As Integer) As Integer
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Return -1
        Dim itemCount As Integer = lvw.Items.Count

        Dim i As Integer = startIndex - 1
        If i < 0 Then Return -1
        ' A start past the end is clamped so the backward scan begins at the last row.
        If i > itemCount - 1 Then i = itemCount - 1

        Dim totalToScan As Integer = i + 1
        If totalToScan <= 0 Then Return -1

        Dim optMsg As String = "Searching prev photo link"
        ProgressHub.PROGRESS_BEGIN(optMsg, False, "MAP", False)

        For k As Integer = i To 0 Step -1
            ProgressHub.PROGRESS_UPDATEEX(i - k + 1, totalToScan, optMsg, 5, False, "MAP", False, 100)

            Dim tag As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(k).Tag, frmMain.T_GPX_LISTITEM)
            If tag IsNot Nothing AndAlso tag.MatchId > 0 AndAlso MaskIncludes(mask, tag.MatchId) Then
                ProgressHub.PROGRESS_END(optMsg, False, "MAP", False)
                Return k
            End If
        Next

        ProgressHub.PROGRESS_END(optMsg, False, "MAP", False)
        Return -1
    End Function

End Module
