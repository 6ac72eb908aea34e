' Owner-draws ListView column headers so that each header's text alignment can differ from its
' column's cell alignment, while rows and cells keep default drawing. AddColumnEx stores the cell
' alignment in TextAlign and the header alignment in the column's Tag. EnableCustomHeaderDraw
' switches the list to Details view with owner drawing and attaches the three draw handlers.
' Lvw_DrawColumnHeader reads the Tag back each time a header is painted, so columns can be added
' before or after enabling.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Public Module ListViewHeaderAlignHelper

    Public Sub EnableCustomHeaderDraw(lv As ListView)
        If lv Is Nothing Then Exit Sub
        lv.View = View.Details
        lv.OwnerDraw = True
        ' Removing the handlers before adding them keeps each one attached only once, even when
        ' this is called repeatedly on the same list.
        RemoveHandler lv.DrawColumnHeader, AddressOf Lvw_DrawColumnHeader
        RemoveHandler lv.DrawItem, AddressOf Lvw_DrawItem
        RemoveHandler lv.DrawSubItem, AddressOf Lvw_DrawSubItem
        AddHandler lv.DrawColumnHeader, AddressOf Lvw_DrawColumnHeader
        AddHandler lv.DrawItem, AddressOf Lvw_DrawItem
        AddHandler lv.DrawSubItem, AddressOf Lvw_DrawSubItem
    End Sub

    Public Function AddColumnEx(
            lv As ListView,
            text As String,
            width As Integer,
            cellAlign As HorizontalAlignment,
            Optional headerAlign As HorizontalAlignment = HorizontalAlignment.Center,
            Optional name As String = Nothing
        ) As ColumnHeader

        If lv Is Nothing Then Return Nothing

        Dim ch As New ColumnHeader()
        ch.Text = text
        ch.Width = width
        ' TextAlign still controls the cell text, which is drawn by default; the header ignores it
        ' and uses the Tag instead.
        ch.TextAlign = cellAlign

        If name IsNot Nothing Then ch.Name = name

        ' Store desired header alignment in Tag
        ch.Tag = headerAlign

        lv.Columns.Add(ch)
        Return ch

    End Function

    ' Use default drawing for items/subitems
    Private Sub Lvw_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        ' OwnerDraw applies to the whole control, so items and subitems hand painting back to the
        ' system and only the headers are custom.
        e.DrawDefault = True
    End Sub

    Private Sub Lvw_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        e.DrawDefault = True
    End Sub

    ' Owner-draw column header with Tag-based alignment
    Private Sub Lvw_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)

        '------------------------------------------------------------
        ' Background
        '------------------------------------------------------------
        If Application.RenderWithVisualStyles Then
            ' Uses the themed header background when visual styles define it, and otherwise falls
            ' back to the plain default background.
            Dim vsNormal = VisualStyles.VisualStyleElement.Header.Item.Normal
            If VisualStyles.VisualStyleRenderer.IsElementDefined(vsNormal) Then
                Dim hr As New VisualStyles.VisualStyleRenderer(vsNormal)
                hr.DrawBackground(e.Graphics, e.Bounds)
            Else
                e.DrawBackground()
            End If
        Else
            e.DrawBackground()
        End If

        '------------------------------------------------------------
        ' Determine header alignment (default: Center)
        '------------------------------------------------------------
        Dim hAlign As HorizontalAlignment = HorizontalAlignment.Center
        ' A column whose Tag is anything other than a HorizontalAlignment, such as one added
        ' without AddColumnEx, falls back to Center.
        If e.Header.Tag IsNot Nothing AndAlso TypeOf e.Header.Tag Is HorizontalAlignment Then
            hAlign = CType(e.Header.Tag, HorizontalAlignment)
        End If

        '------------------------------------------------------------
        ' Draw text (single pass)
        '------------------------------------------------------------
        Dim flags As TextFormatFlags =
            TextFormatFlags.EndEllipsis Or
            TextFormatFlags.NoPrefix Or
            TextFormatFlags.VerticalCenter Or
            TextFormatFlags.NoPadding

        Select Case hAlign
            Case HorizontalAlignment.Left
                ' TextFormatFlags.Default is zero, so left alignment is simply the absence of a
                ' horizontal flag.
                flags = flags Or TextFormatFlags.Default
            Case HorizontalAlignment.Center
                flags = flags Or TextFormatFlags.HorizontalCenter
            Case HorizontalAlignment.Right
                flags = flags Or TextFormatFlags.Right
        End Select

        ' NoPadding removes TextRenderer's own margin, so the rectangle is shrunk by 6 pixels on
        ' each side and 1 pixel top and bottom. A 100 by 24 header gives an 88 by 22 text area.
        Dim r As Rectangle = Rectangle.Inflate(e.Bounds, -6, -1)

        ' The text uses the system control text color in every header state.
        TextRenderer.DrawText(
            e.Graphics,
            e.Header.Text,
            e.Font,
            r,
            SystemColors.ControlText,
            flags
        )

    End Sub

End Module
