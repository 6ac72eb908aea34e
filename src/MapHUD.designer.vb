<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MapHUD
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.pnlHUD = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'pnlHUD
        '
        Me.pnlHUD.Location = New System.Drawing.Point(31, 26)
        Me.pnlHUD.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlHUD.Name = "pnlHUD"
        Me.pnlHUD.Size = New System.Drawing.Size(112, 104)
        Me.pnlHUD.TabIndex = 0
        '
        'MapHUD
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.pnlHUD)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "MapHUD"
        Me.Size = New System.Drawing.Size(185, 172)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlHUD As Panel
End Class
