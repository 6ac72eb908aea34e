' Shows a URL as a QR code in a modal, borderless, screen-centred popup. ShowQrPopup asks
' MakeQrCustom for a size-by-size bitmap and puts it in a zooming PictureBox that fills the form.
' ShowDialog then blocks until Escape or a click closes the popup. MakeQrCustom draws the ZXing
' code and may stamp either a text label or the program's associated icon over its centre, and a
' non-empty label wins over the icon.
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Windows.Forms
Imports ZXing
Imports ZXing.Common
Public Module QrPopupModule

    Public Sub ShowQrPopup(url As String, size As Integer, Optional iconMode As Integer = 0, Optional centerText As String = "")
        Dim qrImage As Image = MakeQrCustom(url, size, iconMode, centerText)

        Dim qrForm As New Form()
        qrForm.FormBorderStyle = FormBorderStyle.None
        qrForm.StartPosition = FormStartPosition.CenterScreen
        qrForm.BackColor = Color.Black
        qrForm.Size = New Size(size, size)
        ' KeyPreview lets the form see Escape even when a child control has focus.
        qrForm.KeyPreview = True
        AddHandler qrForm.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                       If e.KeyCode = Keys.Escape Then qrForm.Close()
                                   End Sub

        Dim picBox As New PictureBox()
        picBox.Dock = DockStyle.Fill
        picBox.SizeMode = PictureBoxSizeMode.Zoom
        picBox.Image = qrImage

        AddHandler picBox.Click, Sub(s As Object, e As EventArgs) qrForm.Close()

        qrForm.Controls.Add(picBox)
        ' ShowDialog blocks until close and does not dispose the form, so both are released here;
        ' the image goes last because the PictureBox still refers to it.
        qrForm.ShowDialog()
        qrForm.Dispose()
        qrImage.Dispose()
    End Sub

    Private Function MakeQrCustom(text As String, size As Integer, iconMode As Integer, centerText As String) As Image
        ' ZXing.Netを使いQRコード画像を作成
        Dim writer As New BarcodeWriter()
        writer.Format = BarcodeFormat.QR_CODE
        writer.Options = New EncodingOptions() With {
            .Width = size,
            .Height = size,
            .Margin = 1
        }
        Dim barcodeBitmap As Bitmap = writer.Write(text)
        Using g As Graphics = Graphics.FromImage(barcodeBitmap)
            If centerText <> "" Then
                ' 任意文字を中央に描画
                Dim fontSize As Single = CSng(size * 0.05)
                Dim font As New Font("Arial", fontSize, FontStyle.Bold)
                Dim textSize As SizeF = g.MeasureString(centerText, font)
                Dim w As Integer = CInt(Math.Floor(textSize.Width))
                Dim h As Integer = CInt(Math.Floor(textSize.Height))
                ' Integer division centres the measured text, e.g. size 400 and width 121 give x =
                ' 139.
                Dim x As Integer = (size - w) \ 2
                Dim y As Integer = (size - h) \ 2
                ' 白背景を描いてからテキスト
                g.FillRectangle(Brushes.White, CSng(x - 4), CSng(y - 4), textSize.Width + 8.0F, textSize.Height + 8.0F)
                g.DrawString(centerText, font, Brushes.Black, CSng(x), CSng(y))
                font.Dispose()
                ' Returning inside Using still disposes g first.
                Return barcodeBitmap
            ElseIf iconMode = 1 Then
                ' アプリアイコンを中央に描画
                Dim assocIcon As Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                Dim appIcon As Image = assocIcon.ToBitmap()
                ' Size 400 gives a 100-pixel icon at (150,150) on a 108-pixel white square.
                Dim iconSize As Integer = CInt(size * 0.25)
                Dim x As Integer = (size - iconSize) \ 2
                Dim y As Integer = (size - iconSize) \ 2
                g.FillRectangle(Brushes.White, x - 4, y - 4, iconSize + 8, iconSize + 8)
                g.DrawImage(appIcon, x, y, iconSize, iconSize)
                appIcon.Dispose()
                assocIcon.Dispose()
            End If
        End Using
        Return barcodeBitmap
    End Function
End Module
