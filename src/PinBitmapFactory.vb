' Builds cursor pin bitmaps and tooltip text. CreateBigPinXBitmap draws a filled circle with a
' downward pointer and, when a heading is given, a white arrow glyph inside the circle rotated to
' that heading. PickArrowFontFamily supplies the glyph's font by trying a list of symbol fonts and
' falling back to the generic sans-serif family.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Module PinBitmapFactory

    Public Function MakeMarkerTips(index As Integer, Lat As Double, Lon As Double) As String
        ' The index is shown 1-based (index 0 becomes "No.1"), and coordinates use ten decimals in
        ' the current culture.
        Return $"No.{index + 1} Lat {Lat.ToString("F10")} Lng {Lon.ToString("F10")}"
    End Function

    ' 共通: 丸＋矢印の複合ピンを作る
    Public Function CreateBigPinXBitmap(diameter As Integer,
                                    lineWidth As Single,
                                    color As Color,
                                    Optional headingDeg As Double = Double.NaN) As Bitmap
        ' 円がメイン。矢印は台形（丸いトップ）に
        Dim arrowLen As Integer = CInt(diameter * 0.9)   ' 矢印の縦サイズ（長め）
        ' Size example for diameter 36: arrowLen = CInt(32.4) = 32, width = 40, height = 36 + 32 +
        ' 4 = 72. The circle spans y 2..38 and the pointer tip lands at y 70, 2 px above the
        ' bottom edge.
        Dim margin As Integer = 2                        ' 余白
        Dim width As Integer = diameter + margin * 2
        Dim height As Integer = diameter + arrowLen + margin * 2

        ' The premultiplied ARGB surface keeps untouched pixels transparent. The caller owns the
        ' returned Bitmap and disposes of it.
        Dim bmp As New Bitmap(width, height, PixelFormat.Format32bppPArgb)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

            ' --- 外円用の矩形 ---
            Dim cx As Single = width / 2.0F
            Dim circleTop As Single = margin
            Dim circleRect As New RectangleF(
            cx - diameter / 2.0F,
            circleTop,
            diameter,
            diameter
        )

            ' 塗りつぶし（外円）
            Using br As New SolidBrush(color)
                g.FillEllipse(br, circleRect)
            End Using

            ' ふちどり（黒）
            Using pen As New Pen(Color.Black, lineWidth)
                pen.LineJoin = LineJoin.Round
                g.DrawEllipse(pen, circleRect)
            End Using


            ' --- 矢印（台形・丸トップ風三角） ---
            Dim tip As New PointF(cx, circleRect.Bottom + arrowLen)

            ' 円の下あたりから広げてくる感じにする
            Dim bl As New PointF(cx - diameter / 3.0F, circleRect.Bottom - 2)
            ' The pointer base sits 2 px above the circle's bottom and diameter/3 to either side
            ' of centre (cx ± 12 for 36), so the triangle overlaps the circle and leaves no gap.
            Dim br2 As New PointF(cx + diameter / 3.0F, circleRect.Bottom - 2)

            Dim arrowPts As PointF() = {tip, bl, br2}

            Using br As New SolidBrush(color)
                g.FillPolygon(br, arrowPts)
            End Using

            Using pen As New Pen(Color.Black, lineWidth)
                pen.LineJoin = LineJoin.Round
                g.DrawPolygon(pen, arrowPts)
            End Using
            ' --- 方角矢印（heading 指定時だけ） ---
            If Not Double.IsNaN(headingDeg) Then
                ' 使えるフォントを選ぶ（フォールバック付き）
                Dim fam As FontFamily = PinBitmapFactory.PickArrowFontFamily()

                ' パス生成: 「➜」を満たして描く
                Using gp As New System.Drawing.Drawing2D.GraphicsPath()
                    ' The glyph is laid out at a fixed 100 em size; only its bounds matter,
                    ' because it is rescaled to fit below.
                    Dim emSize As Single = 100.0F
                    Dim sf As StringFormat = StringFormat.GenericTypographic()
                    gp.AddString("➜", fam, System.Drawing.FontStyle.Regular, emSize, New Point(0, 0), sf)
                    sf.Dispose()

                    ' バウンディング
                    Dim gb As RectangleF = gp.GetBounds()

                    ' パス自体を正規化（左上を原点に）
                    Dim tM As New Matrix()
                    ' The Append calls run in order: move the glyph centre to the origin, rotate,
                    ' scale, then move to the circle centre, so rotation and scaling both happen
                    ' about the glyph's centre. The glyph points east, so subtracting 90 turns
                    ' heading 0 upward; with GDI+'s y-down axis positive angles turn clockwise, so
                    ' heading 90 points right.
                    tM.Translate(-(gb.Left + gb.Width / 2.0F), -(gb.Top + gb.Height / 2.0F), MatrixOrder.Append)

                    ' 進行方向に向ける（North=0° 想定なら -90°）
                    tM.Rotate(CSng(headingDeg - 90.0), MatrixOrder.Append)

                    ' アイコンのターゲットサイズ（例：外円径の70%）
                    Dim targetW As Single = diameter * 0.7F
                    Dim targetH As Single = diameter * 0.7F

                    ' 等倍スケール
                    Dim sx As Single = targetW / gb.Width
                    ' The glyph is fitted into a square of 0.7 × diameter (25.2 px for 36) using
                    ' its unrotated bounds; the smaller ratio keeps its proportions.
                    Dim sy As Single = targetH / gb.Height
                    Dim s As Single = System.Math.Min(sx, sy)  ' 等倍スケール
                    tM.Scale(s, s, MatrixOrder.Append)

                    ' 配置：円の中心へ移動
                    Dim centerX As Single = cx                  ' cx は既に定義済み
                    Dim centerY As Single = circleRect.Top + diameter / 2.0F  ' 円の中心Y
                    tM.Translate(centerX, centerY, MatrixOrder.Append)

                    ' 変換を適用してから描画
                    gp.Transform(tM)
                    tM.Dispose()

                    ' The stroke is drawn before the fill, so the white fill covers the inner half
                    ' of the black stroke and leaves a dark rim. The stroke width is at least 1.
                    Using strk As New Pen(Color.Black, Math.Max(1.0F, lineWidth + 1.0F))
                        strk.LineJoin = LineJoin.Round
                        g.DrawPath(strk, gp)
                    End Using
                    Using fill As New SolidBrush(Color.White)
                        g.FillPath(fill, gp)
                    End Using
                End Using
            End If
            ' --- 方角矢印ここまで ---
        End Using

        Return bmp
    End Function

    ' “使える”矢印フォントを選ぶ
    Public Function PickArrowFontFamily() As FontFamily
        ' 優先候補（インストール済みの可能性が高い順）
        Dim candidates As String() = {
        "Segoe UI Symbol",   ' Windows 標準
        "Noto Sans Symbols", ' Noto 利用環境なら
        "Noto Sans Symbols 2",
        "DejaVu Sans",
        "Arial Unicode MS"
    }
        ' Returns the first candidate that can be constructed and can add the arrow to a
        ' GraphicsPath. Constructing a FontFamily for a font that is not installed throws
        ' ArgumentException, which moves the loop on to the next name.
        For i As Integer = 0 To candidates.Length - 1
            Try
                Dim fam As New FontFamily(candidates(i))
                ' 軽いテスト描画（GraphicsPath で要求文字を解決できるか）
                Using bmp As New Bitmap(1, 1)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        Using p As New GraphicsPath()
                            p.AddString("➜", fam, FontStyle.Regular, 20.0F, New Point(0, 0), StringFormat.GenericTypographic())
                            ' 例外が出なければOKとおく
                        End Using
                    End Using
                End Using
                Return fam
            Catch
                ' 次候補へ
            End Try
        Next
        ' 最後の砦
        Return FontFamily.GenericSansSerif
    End Function

End Module
