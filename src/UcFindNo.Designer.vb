<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UcFindNo
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Label1 = New Label()
        nudFindNo = New NumericUpDown()
        CType(nudFindNo, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(20, 23)
        Label1.Name = "Label1"
        Label1.Size = New Size(37, 24)
        Label1.TabIndex = 0
        Label1.Text = "No"
        ' 
        ' nudFindNo
        ' 
        nudFindNo.Location = New Point(150, 20)
        nudFindNo.Name = "nudFindNo"
        nudFindNo.Size = New Size(120, 31)
        nudFindNo.TabIndex = 1
        ' 
        ' UcFindNo
        ' 
        AutoScaleDimensions = New SizeF(13F, 24F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(nudFindNo)
        Controls.Add(Label1)
        Name = "UcFindNo"
        Size = New Size(474, 354)
        CType(nudFindNo, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents nudFindNo As NumericUpDown

End Class
