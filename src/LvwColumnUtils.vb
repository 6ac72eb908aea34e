' LvwColumnUtils.vb
Imports System.Windows.Forms

Module LvwColumnUtils
    ''' <summary>
    ''' Resets column col in every row. Column 0 unchecks the item and blanks its first subitem. Any
    ''' other column takes the text from GetDefaultCellText for that column and row. An out-of-range
    ''' col does nothing, and rows with too few subitems are left unchanged.
    ''' </summary>
    Sub ClearListViewColumn(lv As ListView, col As Integer)
        If lv Is Nothing OrElse lv.Columns Is Nothing OrElse col < 0 OrElse col >= lv.Columns.Count Then Exit Sub

        ' Try/Finally makes sure EndUpdate runs and painting resumes even if a write throws
        ' partway.
        lv.BeginUpdate()
        Try
            For row As Integer = 0 To lv.Items.Count - 1
                Dim li = lv.Items(row)
                If col = 0 Then
                    ' column 0 is the checkbox/enable column
                    li.Checked = False
                    If li.SubItems.Count > 0 Then li.SubItems(0).Text = String.Empty
                Else
                    Dim def = GetDefaultCellText(col, row)
                    If li.SubItems.Count > col Then li.SubItems(col).Text = def
                End If
            Next
        Finally
            lv.EndUpdate()
        End Try
    End Sub

    Private Function GetDefaultCellText(col As Integer, rowIndex As Integer) As String
        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        Select Case col
            Case 1  'NO.
                ' The numbering is 1-based: row 0 gets "1" and row 4 gets "5".
                Return (rowIndex + 1).ToString(ci)
            Case 2  ' WPTNAME (blank by default)
                Return String.Empty

            Case 3  ' LAT
                ' InvariantCulture keeps the period as decimal separator on any locale, so "F10"
                ' yields "0.0000000000".
                Return (0.0).ToString("F10", ci)
            Case 4  ' LON
                Return (0.0).ToString("F10", ci)

            Case 5 To 9   ' Numeric blocks (LEN, WID, HGT, DEP, RAD …)
                ' With "F2", columns 5 through 9 reset to "0.00".
                Return (0.0).ToString("F2", ci)

            Case 10  ' EPOC  (blank)
                Return String.Empty

            Case 11 To 14  ' date/time blocks  (blank)
                Return String.Empty

            Case 15  'STAID  (Station)
                Return String.Empty

            Case 16  'DESC  (Description)
                Return String.Empty

            Case Else
                Return String.Empty
        End Select
    End Function

End Module
