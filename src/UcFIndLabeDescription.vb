''' <summary>
''' A user control that searches a ListView for the first item whose tagged label and/or description
''' matches text typed into two boxes. ValidateInputs gates the search by requiring at least one
''' non-blank field. FindNext then scans forward, reading each item's data through
''' TryGetLabelDescFromTag and testing it with ExactEquals or SafeContains, as chosen by two
''' checkboxes. The two filters combine with AND, and a blank filter matches everything.
''' </summary>
Public Class UcFindLabeDescription
    Implements ISearchUnit
    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Succeeds when either box holds non-whitespace text; a missing textbox counts as empty. msg
    ''' is written only on failure, so a passing call leaves the caller's value unchanged.
    ''' </summary>
    Public Function ValidateInputs(ByRef msg As String) As Boolean Implements ISearchUnit.ValidateInputs
        Dim ok As Boolean = False
        Dim lab As String = If(txtFindLabel Is Nothing, "", txtFindLabel.Text)
        Dim des As String = If(txtFindDescription Is Nothing, "", txtFindDescription.Text)
        If String.IsNullOrEmpty(lab) = False AndAlso lab.Trim().Length > 0 Then
            ok = True
        End If
        If String.IsNullOrEmpty(des) = False AndAlso des.Trim().Length > 0 Then
            ok = True
        End If
        If Not ok Then
            msg = "Enter label and/or description."
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' A null ListView, an empty list, a startIndex at or past Count, or two blank fields all
    ''' return -1. A negative startIndex is clamped to 0. The scan includes startIndex itself, so
    ''' passing back the previous result finds the same item again.
    ''' </summary>
    Public Function FindNext(lvw As ListView, startIndex As Integer, Optional flgProg As Boolean = True) As Integer Implements ISearchUnit.FindNext
        ' /ListView-based search
        ' Args: lvw, start index, progress flag.
        ' Returns: matching item index, -1 if no match found

        Dim foundAt As Integer = -1
        Dim cnt As Integer
        Dim lab As String = ""
        Dim des As String = ""
        Dim exactLabel As Boolean = False
        Dim exactDescription As Boolean = False
        Dim progMsg As String = "Searching"

        If lvw IsNot Nothing Then
            cnt = lvw.Items.Count
            If cnt <> 0 Then
                If startIndex < 0 Then startIndex = 0
                If startIndex < cnt Then

                    ' Get search texts
                    If txtFindLabel IsNot Nothing Then lab = txtFindLabel.Text.Trim()
                    If txtFindDescription IsNot Nothing Then des = txtFindDescription.Text.Trim()

                    Dim flgLabel As Boolean = (lab.Length > 0)
                    Dim flgDesc As Boolean = (des.Length > 0)
                    If flgLabel OrElse flgDesc Then
                        ' The checkboxes are looked up by name, including nested controls; if
                        ' either is not found, that field falls back to substring matching.
                        Dim exactLabelBox As CheckBox = TryCast(Me.Controls.Find("chkExactLabel", True).FirstOrDefault(), CheckBox)
                        Dim exactDescBox As CheckBox = TryCast(Me.Controls.Find("chkExactDescription", True).FirstOrDefault(), CheckBox)
                        If exactLabelBox IsNot Nothing Then exactLabel = exactLabelBox.Checked
                        If exactDescBox IsNot Nothing Then exactDescription = exactDescBox.Checked
                        If flgProg Then
                            ProgressHub.PROGRESS_BEGIN(progMsg, False, "MAIN", False)
                        End If

                        For i As Integer = startIndex To cnt - 1
                            Dim itemLab As String = ""
                            Dim itemDesc As String = ""

                            ' Items whose Tag does not hold the expected list-item type are
                            ' skipped, but they still advance the progress count below.
                            If TryGetLabelDescFromTag(lvw.Items(i), itemLab, itemDesc) Then
                                Dim MatchesLabel As Boolean
                                Dim MatchesDescription As Boolean
                                If flgLabel Then
                                    If exactLabel Then
                                        MatchesLabel = ExactEquals(itemLab, lab)
                                    Else
                                        MatchesLabel = SafeContains(itemLab, lab)
                                    End If
                                Else
                                    ' A blank filter is treated as matched, so only the filled
                                    ' field constrains the result. For example, with label "Camp"
                                    ' and a blank description, any item whose label contains
                                    ' "Camp" matches.
                                    MatchesLabel = True
                                End If
                                If flgDesc Then
                                    If exactDescription Then
                                        MatchesDescription = ExactEquals(itemDesc, des)
                                    Else
                                        MatchesDescription = SafeContains(itemDesc, des)
                                    End If
                                Else
                                    MatchesDescription = True
                                End If

                                If (MatchesLabel AndAlso MatchesDescription) Then
                                    foundAt = i
                                    Exit For
                                End If
                            End If
                            If flgProg Then
                                ' Progress is reported as i + 1 of cnt, not relative to
                                ' startIndex. With cnt = 200 and startIndex = 50, the first update
                                ' is 51/200.
                                ProgressHub.PROGRESS_UPDATEEX(i + 1, cnt, progMsg, 5, False, "MAIN", False, 100)
                            End If
                        Next i
                    End If
                End If
            End If
        End If
        If flgProg Then
            ProgressHub.PROGRESS_END(progMsg, False, "MAIN", False)
        End If
        Return foundAt
    End Function
    Private Shared Function TryGetLabelDescFromTag(it As ListViewItem, ByRef lab As String,
                                               ByRef des As String) As Boolean
        lab = ""
        des = ""
        If it Is Nothing Then Return False
        ' Null Label or Description values are turned into "" so the comparers never receive
        ' Nothing from here.
        Dim g As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If g Is Nothing Then Return False
        lab = If(g.Label, "")
        des = If(g.Description, "")
        Return True
    End Function
    ''' <summary>
    ''' Both strings are normalized to form C, so a composed "é" and an "e" followed by a combining
    ''' accent compare equal. The ordinal comparison keeps the test case-sensitive. An empty key
    ''' returns False, although FindNext only passes non-empty trimmed text.
    ''' </summary>
    Private Shared Function SafeContains(src As String, key As String) As Boolean
        ' / Normalization to reduce mismatch (Shift-JIS cases etc.)

        If String.IsNullOrEmpty(key) Then Return False
        If src Is Nothing Then src = ""
        Dim s As String = src.Normalize(System.Text.NormalizationForm.FormC)
        Dim k As String = key.Normalize(System.Text.NormalizationForm.FormC)

        Return (s.IndexOf(k, StringComparison.Ordinal) >= 0)
    End Function

    Private Shared Function ExactEquals(src As String, key As String) As Boolean
        ' /Exact match version
        ' Returns: true if src and key match exactly

        If src Is Nothing Then src = ""
        If key Is Nothing Then key = ""
        ' Unlike SafeContains, no normalization is applied, so composed and decomposed forms
        ' differ here. The search text was trimmed but the item text was not, so an item labelled
        ' "Home " does not equal "Home".
        Return (String.Compare(src, key, StringComparison.Ordinal) = 0)
    End Function
End Class
