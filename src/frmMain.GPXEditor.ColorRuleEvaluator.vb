' Assigns each row of a ListView a color bin index under a color rule. The rule's target column
' name is matched against five numeric columns. For each row, that column's value is read from the
' row's Tag data, not the shown text, and rounded to two decimals. The first bin whose inclusive
' range holds the value wins. Rows with no readable value, or whose value fits no bin, get the
' rule's fallback index. The result is parallel to the ListView items, and an empty array means no
' per-point indexes were computed.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Windows.Forms

Public Module ColorRuleEvaluator

    Public Function BuildColorIndexPerPoint(ByVal rule As ColorRuleJsonIO.ColorRule,
                                            ByVal lvw As ListView) As Integer()

        ' A null rule or list, an empty list, or an unsupported column all give an empty array,
        ' not an array of fallback indexes.
        If rule Is Nothing OrElse lvw Is Nothing Then
            Return Array.Empty(Of Integer)()
        End If

        Dim total As Integer = lvw.Items.Count
        If total <= 0 Then
            Return Array.Empty(Of Integer)()
        End If

        Dim targetColIndex As Integer = ResolveSupportedTargetColumnIndex(rule.TargetColumn)
        If targetColIndex < 0 Then
            Return Array.Empty(Of Integer)()
        End If

        Dim bins As List(Of ColorRuleJsonIO.ColorBin) = rule.Bins
        ' Missing bins are treated as no bins, so every row gets FallbackIndex.
        If bins Is Nothing Then bins = New List(Of ColorRuleJsonIO.ColorBin)()

        Dim result(total - 1) As Integer
        For i As Integer = 0 To total - 1
            Dim item As ListViewItem = lvw.Items(i)

            Dim v As Double = 0
            Dim ok As Boolean = TryGetValueFromTag(item, targetColIndex, v)

            ' FallbackIndex is used as is, with no check against the bin count.
            Dim idx As Integer = rule.FallbackIndex
            If ok Then
                ' Rounding comes before the comparison, so 9.996 becomes 10.00 and falls into a
                ' bin whose Min is 10.
                v = RoundColorRuleValue(targetColIndex, v)
                If bins.Count > 0 Then
                    For j As Integer = 0 To bins.Count - 1
                        Dim bn As ColorRuleJsonIO.ColorBin = bins(j)
                        ' Both ends are inclusive and bins are tried in list order, so with bins
                        ' [0,10] and [10,20] a value of 10 gets index 0.
                        If v >= bn.Min AndAlso v <= bn.Max Then
                            idx = j
                            Exit For
                        End If
                    Next
                End If
            End If
            result(i) = idx
        Next

        Return result
    End Function

    Private Function ResolveSupportedTargetColumnIndex(ByVal targetColumnName As String) As Integer

        ' A blank name matches no column.
        If String.IsNullOrWhiteSpace(targetColumnName) Then Return -1

        Dim candidates() As Integer = {
            CInt(frmMain.LvwColumn.maxz),
            CInt(frmMain.LvwColumn.speed),
            CInt(frmMain.LvwColumn.dist),
            CInt(frmMain.LvwColumn.atmp),
            CInt(frmMain.LvwColumn.slp)
        }

        For Each colIdx As Integer In candidates
            ' Indexes outside LVW_COL_NAMES are skipped, not treated as errors.
            If colIdx < 0 OrElse colIdx >= LVW_COL_NAMES.Length Then Continue For

            Dim colName As String = LVW_COL_NAMES(colIdx)
            If String.IsNullOrEmpty(colName) Then Continue For

            If String.Equals(targetColumnName, colName, StringComparison.OrdinalIgnoreCase) Then
                Return colIdx
            End If

            ' A header such as "X(unit)" also matches "X". The condition p > 0 ignores a "(" in
            ' the first position.
            Dim p As Integer = colName.IndexOf("("c)
            If p > 0 Then
                Dim trimmed As String = colName.Substring(0, p)
                If String.Equals(targetColumnName, trimmed, StringComparison.OrdinalIgnoreCase) Then
                    Return colIdx
                End If
            End If
        Next

        Return -1
    End Function

    Private Function TryGetValueFromTag(ByVal item As ListViewItem,
                                        ByVal targetColumnIndex As Integer,
                                        ByRef value As Double) As Boolean

        value = 0

        If item Is Nothing Then Return False
        If item.Tag Is Nothing Then Return False
        ' Only T_GPX_LISTITEM tags are read, and any other tag counts as no value.
        If Not TypeOf item.Tag Is frmMain.T_GPX_LISTITEM Then Return False

        Dim data As frmMain.T_GPX_LISTITEM =
            CType(item.Tag, frmMain.T_GPX_LISTITEM)

        ' These cases mirror the candidate list in ResolveSupportedTargetColumnIndex. A column
        ' resolved there but missing here would always fall back.
        Select Case targetColumnIndex

            Case CInt(frmMain.LvwColumn.maxz)
                value = data.Elevation
                Return True

            Case CInt(frmMain.LvwColumn.speed)
                value = data.Speed
                Return True

            Case CInt(frmMain.LvwColumn.dist)
                value = data.Distance
                Return True

            Case CInt(frmMain.LvwColumn.atmp)
                value = data.AirTemp
                Return True

            Case CInt(frmMain.LvwColumn.slp)
                value = data.Slope
                Return True

        End Select

        Return False
    End Function

    Private Function RoundColorRuleValue(ByVal targetColumnIndex As Integer,
                                         ByVal value As Double) As Double

        Dim formatString As String = ""

        Select Case targetColumnIndex

            Case CInt(frmMain.LvwColumn.maxz)
                formatString = "F2"

            Case CInt(frmMain.LvwColumn.speed)
                formatString = "F2"

            Case CInt(frmMain.LvwColumn.dist)
                formatString = "F2"

            Case CInt(frmMain.LvwColumn.atmp)
                formatString = "F2"

            Case CInt(frmMain.LvwColumn.slp)
                formatString = "F2"

            ' Columns without a format are returned unrounded.
            Case Else
                Return value
        End Select

        If String.IsNullOrEmpty(formatString) Then Return value

        ' Rounding goes through invariant-culture text, so the result does not depend on the
        ' user's locale: 3.14159 becomes "3.14" and then 3.14. If the parse fails, the original
        ' value is kept.
        Dim s As String = value.ToString(formatString, CultureInfo.InvariantCulture)

        Dim rounded As Double = 0
        If Double.TryParse(s, Globalization.NumberStyles.Any,
                           CultureInfo.InvariantCulture,
                           rounded) Then
            Return rounded
        Else
            Return value
        End If

    End Function

End Module
