Imports System.IO
Imports System.Text

Public Module ListViewCsvExporter

    ''' <summary>
    ''' Writes list rows as CSV lines ending in CRLF. mode 0: rows whose No (column 1) lies in
    ''' startNo..endNo, every row when endNo is negative; mode 1: the selected rows. header adds
    ''' a line of column texts. quote True quotes every field; False quotes only fields holding
    ''' the separator, a quote or a line break (quotes are doubled either way). encName is an
    ''' Encoding name such as "utf-8"; bom writes its preamble. columns lists the column indices;
    ''' Nothing means No..Description (LVW_COL_OFS..LVW_LAST).
    ''' </summary>
    Public Sub SaveListViewToCsv(lvw As ListView, filePath As String, mode As Integer, header As Boolean,
                                 sep As Char, quote As Boolean, encName As String, bom As Boolean,
                                 startNo As Integer, endNo As Integer, columns As IList(Of Integer))
        If lvw Is Nothing OrElse String.IsNullOrWhiteSpace(filePath) Then Exit Sub

        If columns Is Nothing Then
            Dim cols As New List(Of Integer)
            For c As Integer = Globals.LVW_COL_OFS To Math.Min(Globals.LVW_LAST, lvw.Columns.Count - 1)
                cols.Add(c)
            Next
            columns = cols
        End If

        Dim items As New List(Of ListViewItem)
        If mode = 1 Then
            items.AddRange(lvw.SelectedItems.Cast(Of ListViewItem)())
        ElseIf mode = 0 Then
            For Each it As ListViewItem In lvw.Items
                Dim no As Integer
                If endNo < 0 OrElse (Integer.TryParse(it.SubItems(Globals.LVW_NO).Text, no) AndAlso no >= startNo AndAlso no <= endNo) Then
                    items.Add(it)
                End If
            Next
        End If

        Dim sb As New StringBuilder()
        If header Then
            sb.Append(String.Join(sep.ToString(), columns.Select(Function(c) CsvField(lvw.Columns(c).Text, sep, quote)))).Append(vbCrLf)
        End If
        For Each it As ListViewItem In items
            sb.Append(String.Join(sep.ToString(), columns.Select(Function(c) CsvField(If(c < it.SubItems.Count, it.SubItems(c).Text, ""), sep, quote)))).Append(vbCrLf)
        Next

        Try
            Dim enc As Encoding = Encoding.GetEncoding(encName)
            Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                If bom Then
                    Dim pre() As Byte = enc.GetPreamble()
                    fs.Write(pre, 0, pre.Length)
                End If
                Dim body() As Byte = enc.GetBytes(sb.ToString())
                fs.Write(body, 0, body.Length)
            End Using
            CM.DebOut($"[CSV][SAV][Rows:{items.Count}][Path:{filePath}]", 1 << 30)
        Catch ex As Exception
            CM.ErrMsg("Failed to save CSV file:" & vbCrLf & filePath & vbCrLf & ex.Message, "")
        End Try
    End Sub

    Private Function CsvField(text As String, sep As Char, quote As Boolean) As String
        If text Is Nothing Then text = ""
        If quote OrElse text.IndexOf(sep) >= 0 OrElse text.IndexOfAny({""""c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & text.Replace("""", """""") & """"
        End If
        Return text
    End Function

End Module
