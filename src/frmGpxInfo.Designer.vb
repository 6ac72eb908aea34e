<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGpxInfo
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGpxInfo))
        Me.pnlButton = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtGpxCheckNG = New System.Windows.Forms.TextBox()
        Me.txtGpxCheckOK = New System.Windows.Forms.TextBox()
        Me.txtGpxCheckCount = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnGpxCheck = New System.Windows.Forms.Button()
        Me.grpGpxInfo = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtGpxTitle = New System.Windows.Forms.TextBox()
        Me.txtGpxDesc = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlButton.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpGpxInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButton
        '
        Me.pnlButton.Controls.Add(Me.btnCancel)
        Me.pnlButton.Controls.Add(Me.btnOK)
        Me.pnlButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButton.Location = New System.Drawing.Point(0, 330)
        Me.pnlButton.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlButton.Name = "pnlButton"
        Me.pnlButton.Size = New System.Drawing.Size(702, 88)
        Me.pnlButton.TabIndex = 3
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(532, 21)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(152, 44)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(362, 21)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(150, 44)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.GroupBox1)
        Me.pnlMain.Controls.Add(Me.grpGpxInfo)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 0)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(702, 418)
        Me.pnlMain.TabIndex = 2
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtGpxCheckNG)
        Me.GroupBox1.Controls.Add(Me.txtGpxCheckOK)
        Me.GroupBox1.Controls.Add(Me.txtGpxCheckCount)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.btnGpxCheck)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 152)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(662, 164)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Data Check"
        '
        'txtGpxCheckNG
        '
        Me.txtGpxCheckNG.BackColor = System.Drawing.Color.White
        Me.txtGpxCheckNG.Location = New System.Drawing.Point(312, 116)
        Me.txtGpxCheckNG.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGpxCheckNG.Name = "txtGpxCheckNG"
        Me.txtGpxCheckNG.ReadOnly = True
        Me.txtGpxCheckNG.Size = New System.Drawing.Size(100, 31)
        Me.txtGpxCheckNG.TabIndex = 7
        Me.txtGpxCheckNG.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtGpxCheckOK
        '
        Me.txtGpxCheckOK.BackColor = System.Drawing.Color.White
        Me.txtGpxCheckOK.Location = New System.Drawing.Point(312, 76)
        Me.txtGpxCheckOK.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGpxCheckOK.Name = "txtGpxCheckOK"
        Me.txtGpxCheckOK.ReadOnly = True
        Me.txtGpxCheckOK.Size = New System.Drawing.Size(100, 31)
        Me.txtGpxCheckOK.TabIndex = 6
        Me.txtGpxCheckOK.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtGpxCheckCount
        '
        Me.txtGpxCheckCount.BackColor = System.Drawing.Color.White
        Me.txtGpxCheckCount.Location = New System.Drawing.Point(312, 36)
        Me.txtGpxCheckCount.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGpxCheckCount.Name = "txtGpxCheckCount"
        Me.txtGpxCheckCount.ReadOnly = True
        Me.txtGpxCheckCount.Size = New System.Drawing.Size(100, 31)
        Me.txtGpxCheckCount.TabIndex = 5
        Me.txtGpxCheckCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(220, 120)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 24)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "NG"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(220, 80)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 24)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "OK"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(220, 38)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 24)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Points"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnGpxCheck
        '
        Me.btnGpxCheck.Location = New System.Drawing.Point(20, 36)
        Me.btnGpxCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.btnGpxCheck.Name = "btnGpxCheck"
        Me.btnGpxCheck.Size = New System.Drawing.Size(150, 40)
        Me.btnGpxCheck.TabIndex = 1
        Me.btnGpxCheck.Text = "Check"
        Me.btnGpxCheck.UseVisualStyleBackColor = True
        '
        'grpGpxInfo
        '
        Me.grpGpxInfo.Controls.Add(Me.Label6)
        Me.grpGpxInfo.Controls.Add(Me.txtGpxTitle)
        Me.grpGpxInfo.Controls.Add(Me.txtGpxDesc)
        Me.grpGpxInfo.Controls.Add(Me.Label7)
        Me.grpGpxInfo.Location = New System.Drawing.Point(20, 20)
        Me.grpGpxInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.grpGpxInfo.Name = "grpGpxInfo"
        Me.grpGpxInfo.Padding = New System.Windows.Forms.Padding(4)
        Me.grpGpxInfo.Size = New System.Drawing.Size(662, 122)
        Me.grpGpxInfo.TabIndex = 0
        Me.grpGpxInfo.TabStop = False
        Me.grpGpxInfo.Text = "Title && Description"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(20, 80)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(135, 24)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Description"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtGpxTitle
        '
        Me.txtGpxTitle.Location = New System.Drawing.Point(164, 36)
        Me.txtGpxTitle.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGpxTitle.Name = "txtGpxTitle"
        Me.txtGpxTitle.Size = New System.Drawing.Size(480, 31)
        Me.txtGpxTitle.TabIndex = 5
        '
        'txtGpxDesc
        '
        Me.txtGpxDesc.Location = New System.Drawing.Point(164, 76)
        Me.txtGpxDesc.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGpxDesc.Name = "txtGpxDesc"
        Me.txtGpxDesc.Size = New System.Drawing.Size(480, 31)
        Me.txtGpxDesc.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(20, 38)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(135, 24)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Title"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmGpxInfo
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(702, 418)
        Me.Controls.Add(Me.pnlButton)
        Me.Controls.Add(Me.pnlMain)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGpxInfo"
        Me.Text = "GPX Information"
        Me.pnlButton.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpGpxInfo.ResumeLayout(False)
        Me.grpGpxInfo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButton As Panel
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents pnlMain As Panel
    Friend WithEvents Label7 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtGpxDesc As TextBox
    Friend WithEvents txtGpxTitle As TextBox
    Friend WithEvents grpGpxInfo As GroupBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnGpxCheck As Button
    Friend WithEvents txtGpxCheckNG As TextBox
    Friend WithEvents txtGpxCheckOK As TextBox
    Friend WithEvents txtGpxCheckCount As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
End Class
