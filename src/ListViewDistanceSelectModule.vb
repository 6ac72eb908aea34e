' Selects a contiguous run of ListView rows that reaches forward or backward from a base row until
' a distance read from each row's Tag reaches a range the user enters. Both public entry points
' differ only in direction, and both go through SelectByDistanceCore. That method resolves the
' base row, reads its distance, prompts for the range, builds the target list and then replaces
' the selection, in that order. Reading the Tag and reading the dialog result both use reflection
' helpers that look up public instance members by name. Any Tag type exposing a Distance property
' or field therefore works, and the dialog result's type is never named.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms

Public Module ListViewDistanceSelectModule

    ''' <summary>
    ''' Direction sign passed to BuildTargetItems; only DIR_FORWARD is tested there, so any other
    ''' value walks backward.
    ''' </summary>
    Private Const DIR_FORWARD As Integer = 1
    Private Const DIR_BACKWARD As Integer = -1
    Private Const INPUT_TITLE As String = "Select By Distance"
    Private Const INPUT_MESSAGE As String = "Enter distance from current row"

    '==================================================
    ' Public API
    '==================================================

    Public Sub SelectForwardByDistance(lv As ListView, baseItem As ListViewItem)
        SelectByDistanceCore(lv, baseItem, DIR_FORWARD)
    End Sub

    Public Sub SelectBackwardByDistance(lv As ListView, baseItem As ListViewItem)
        SelectByDistanceCore(lv, baseItem, DIR_BACKWARD)
    End Sub

    '==================================================
    ' Core
    '==================================================

    Private Sub SelectByDistanceCore(lv As ListView, baseItem As ListViewItem, dir As Integer)

        ' An empty or missing list returns silently, before any prompt is shown.
        If lv Is Nothing OrElse lv.Items.Count = 0 Then Exit Sub

        ' The base row is resolved before prompting, so a missing row is reported without opening
        ' the input dialog.
        Dim currentItem As ListViewItem = ResolveBaseItem(lv, baseItem)
        If currentItem Is Nothing Then
            MessageBox.Show("Current row was not found.", INPUT_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim currentDistance As Decimal
        ' The base row must carry a readable distance, because every range check in
        ' BuildTargetItems is measured from it.
        If Not TryGetDistanceFromItemTag(currentItem, currentDistance) Then
            MessageBox.Show("Distance could not be read from the current row.", INPUT_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim inputDistance As Decimal
        ' Cancel, or a dialog result whose acceptance or value can't be read, ends the command
        ' without touching the selection.
        If Not PromptDistance(inputDistance) Then Exit Sub

        Dim targetItems As List(Of ListViewItem) = BuildTargetItems(lv, currentItem.Index, currentDistance, inputDistance, dir)

        ' BuildTargetItems always includes the base row when its index is valid, so this only
        ' triggers for an out-of-range index; the base row is still selected then.
        If targetItems.Count = 0 Then targetItems.Add(currentItem)

        ApplySelection(lv, targetItems, currentItem)

    End Sub

    '==================================================
    ' UI
    '==================================================

    Private Function PromptDistance(ByRef value As Decimal) As Boolean

        ' The result is handled as an untyped object and inspected by member name below, so its
        ' type only needs an acceptance member and a value member under one of the recognised
        ' names.
        Dim result = frmInput.InputDecimal(
            INPUT_TITLE,
            INPUT_MESSAGE,
            0D,
            1000000D,
            2,
            1000D,
            10D,
            "m"
        )

        If Not TryGetDialogAccepted(result) Then Return False
        If Not TryGetDialogValue(result, value) Then Return False

        ' Negative entries are clamped to zero, which BuildTargetItems treats as selecting only
        ' the base row.
        If value < 0D Then value = 0D

        Return True

    End Function

    '==================================================
    ' Base item
    '==================================================

    Private Function ResolveBaseItem(lv As ListView, baseItem As ListViewItem) As ListViewItem

        ' The priority is the passed row if it belongs to this list, then the focused row, then
        ' the first selected row; a row owned by another ListView is ignored.
        If baseItem IsNot Nothing AndAlso ReferenceEquals(baseItem.ListView, lv) Then Return baseItem
        If lv.FocusedItem IsNot Nothing Then Return lv.FocusedItem
        If lv.SelectedItems.Count > 0 Then Return lv.SelectedItems(0)

        Return Nothing

    End Function

    '==================================================
    ' Target items
    '==================================================

    Private Function BuildTargetItems(
            lv As ListView,
            baseIndex As Integer,
            baseDistance As Decimal,
            rangeDistance As Decimal,
            dir As Integer
        ) As List(Of ListViewItem)

        Dim result As New List(Of ListViewItem)

        If baseIndex < 0 OrElse baseIndex >= lv.Items.Count Then Return result

        ' The base row is added first, and backward rows are inserted before it, so the result is
        ' in display order in both directions.
        result.Add(lv.Items(baseIndex))
        If rangeDistance <= 0D Then Return result

        Dim i As Integer
        Dim currentDistance As Decimal

        If dir = DIR_FORWARD Then
            ' Each following row is included until one lies at least rangeDistance beyond the
            ' base, and that row is included too. Example: with base 100, range 50 and following
            ' rows at 120, 140 and 160, all three are added, stopping after 160 because 160 - 100
            ' = 60 >= 50.
            For i = baseIndex + 1 To lv.Items.Count - 1
                ' A row whose distance can't be read ends the run and is itself left out.
                If Not TryGetDistanceFromItemTag(lv.Items(i), currentDistance) Then Exit For
                result.Add(lv.Items(i))
                If currentDistance - baseDistance >= rangeDistance Then Exit For
            Next
        Else
            For i = baseIndex - 1 To 0 Step -1
                If Not TryGetDistanceFromItemTag(lv.Items(i), currentDistance) Then Exit For
                ' Inserting at the front keeps top-to-bottom order while the loop walks upward.
                result.Insert(0, lv.Items(i))
                If baseDistance - currentDistance >= rangeDistance Then Exit For
            Next
        End If

        Return result

    End Function

    '==================================================
    ' Selection
    '==================================================

    Private Sub ApplySelection(
            lv As ListView,
            items As List(Of ListViewItem),
            baseItem As ListViewItem
        )

        If lv Is Nothing OrElse items Is Nothing OrElse baseItem Is Nothing Then Exit Sub

        lv.BeginUpdate()
        ' Clearing first makes the new set replace the previous selection instead of adding to it.
        lv.SelectedIndices.Clear()

        Dim i As Integer
        For i = 0 To items.Count - 1
            If items(i) IsNot Nothing Then items(i).Selected = True
        Next

        ' Focus stays on the base row rather than moving to either end of the run, so FocusedItem
        ' resolves the same base next time no row is passed.
        baseItem.Focused = True

        lv.EndUpdate()
        lv.Focus()

        ' Scrolls to the base row, not to the far end of the selected run.
        baseItem.EnsureVisible()

    End Sub

    '==================================================
    ' Distance from ListViewItem.Tag
    '==================================================

    Private Function TryGetDistanceFromItemTag(item As ListViewItem, ByRef value As Decimal) As Boolean

        If item Is Nothing Then Return False
        If item.Tag Is Nothing Then Return False

        Dim objDistance As Object = Nothing

        ' Distance may be a property or a field, matched case-insensitively, and its value may be
        ' any type whose text TryConvertToDecimal can parse.
        If Not TryGetMemberObject(item.Tag, "Distance", objDistance) Then Return False

        Return TryConvertToDecimal(objDistance, value)

    End Function

    '==================================================
    ' Dialog result helpers
    '==================================================

    Private Function TryGetDialogAccepted(result As Object) As Boolean

        Dim accepted As Boolean
        Dim dialogResult As DialogResult

        ' The first recognised name holding a boolean decides the answer. Positive flags are
        ' checked before cancel flags, which are inverted. A result with none of these names
        ' counts as not accepted.
        If TryGetBooleanMember(result, "OK", accepted) Then Return accepted
        If TryGetBooleanMember(result, "IsOK", accepted) Then Return accepted
        If TryGetBooleanMember(result, "IsOk", accepted) Then Return accepted
        If TryGetBooleanMember(result, "Accepted", accepted) Then Return accepted

        If TryGetBooleanMember(result, "Canceled", accepted) Then Return Not accepted
        If TryGetBooleanMember(result, "Cancelled", accepted) Then Return Not accepted
        If TryGetBooleanMember(result, "Cancel", accepted) Then Return Not accepted
        If TryGetBooleanMember(result, "IsCancel", accepted) Then Return Not accepted

        ' This is the last resort: a DialogResult-style member counts as accepted only when it
        ' equals OK.
        If TryGetDialogResultMember(result, "DialogResult", dialogResult) Then
            Return dialogResult = DialogResult.OK
        End If

        Return False

    End Function

    Private Function TryGetDialogValue(result As Object, ByRef value As Decimal) As Boolean

        Dim objTmp As Object = Nothing

        ' The first of these names that exists decides the outcome; if its value fails to convert,
        ' later names are not tried.
        If TryGetMemberObject(result, "Value", objTmp) Then Return TryConvertToDecimal(objTmp, value)
        If TryGetMemberObject(result, "DecimalValue", objTmp) Then Return TryConvertToDecimal(objTmp, value)
        If TryGetMemberObject(result, "InputValue", objTmp) Then Return TryConvertToDecimal(objTmp, value)

        Return False

    End Function

    '==================================================
    ' Reflection helpers
    '==================================================

    Private Function TryGetBooleanMember(src As Object, memberName As String, ByRef value As Boolean) As Boolean

        Dim objTmp As Object = Nothing

        If Not TryGetMemberObject(src, memberName, objTmp) Then Return False

        ' Non-boolean values count only when their invariant text is True or False in any letter
        ' case; anything else returns False, so the caller moves on to its next name.
        If TypeOf objTmp Is Boolean Then
            value = CBool(objTmp)
            Return True
        End If

        Dim strTmp As String = Convert.ToString(objTmp, CultureInfo.InvariantCulture)
        If String.Equals(strTmp, "True", StringComparison.OrdinalIgnoreCase) Then
            value = True
            Return True
        End If

        If String.Equals(strTmp, "False", StringComparison.OrdinalIgnoreCase) Then
            value = False
            Return True
        End If

        Return False

    End Function

    Private Function TryGetDialogResultMember(src As Object, memberName As String, ByRef value As DialogResult) As Boolean

        Dim objTmp As Object = Nothing

        If Not TryGetMemberObject(src, memberName, objTmp) Then Return False

        If TypeOf objTmp Is DialogResult Then
            value = CType(CInt(objTmp), DialogResult)
            Return True
        End If

        Dim intTmp As Integer
        Dim strTmp As String = Convert.ToString(objTmp, CultureInfo.InvariantCulture)

        ' A numeric string is cast straight to DialogResult; otherwise the text is parsed as an
        ' enum name, ignoring case.
        If Integer.TryParse(strTmp, intTmp) Then
            value = CType(intTmp, DialogResult)
            Return True
        End If

        If [Enum].TryParse(Of DialogResult)(strTmp, True, value) Then Return True

        Return False

    End Function

    Private Function TryGetMemberObject(src As Object, memberName As String, ByRef value As Object) As Boolean

        If src Is Nothing Then Return False
        If memberName = "" Then Return False

        ' Only public instance members are searched, and IgnoreCase makes names such as IsOK and
        ' IsOk resolve to the same member.
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase

        Dim tp As Type = src.GetType()

        ' A property takes precedence over a field of the same name.
        Dim propInfo As PropertyInfo = tp.GetProperty(memberName, flags)
        If propInfo IsNot Nothing Then
            value = propInfo.GetValue(src, Nothing)
            Return True
        End If

        Dim fldInfo As FieldInfo = tp.GetField(memberName, flags)
        If fldInfo IsNot Nothing Then
            value = fldInfo.GetValue(src)
            Return True
        End If

        Return False

    End Function

    Private Function TryConvertToDecimal(src As Object, ByRef value As Decimal) As Boolean

        If src Is Nothing Then Return False

        ' Invariant culture without group separators is tried first, then current culture, then
        ' invariant culture with group separators. AllowExponent lets "1e3" parse as 1000.
        Dim strTmp As String = Convert.ToString(src, CultureInfo.InvariantCulture)
        ' Null values and blank text are rejected before any parse is attempted.
        If String.IsNullOrWhiteSpace(strTmp) Then Return False

        ' NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding white
        ' space, but no group separators, so invariant text such as 12.5 from a boxed Decimal
        ' parses here.
        If Decimal.TryParse(strTmp, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return True

        ' Example: a Tag string 12,5 fails the invariant parse because the comma isn't allowed,
        ' and parses here as 12.5 when the current culture uses a comma as its decimal separator.
        If Decimal.TryParse(
            strTmp,
            NumberStyles.AllowLeadingWhite Or
            NumberStyles.AllowTrailingWhite Or
            NumberStyles.AllowLeadingSign Or
            NumberStyles.AllowDecimalPoint Or
            NumberStyles.AllowThousands Or
            NumberStyles.AllowExponent,
            CultureInfo.CurrentCulture,
            value
        ) Then
            Return True
        End If

        If Decimal.TryParse(
            strTmp,
            NumberStyles.AllowLeadingWhite Or
            NumberStyles.AllowTrailingWhite Or
            NumberStyles.AllowLeadingSign Or
            NumberStyles.AllowDecimalPoint Or
            NumberStyles.AllowThousands Or
            NumberStyles.AllowExponent,
            CultureInfo.InvariantCulture,
            value
        ) Then
            Return True
        End If

        Return False

    End Function

End Module
