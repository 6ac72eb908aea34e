<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFindGPX
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFindGPX))
        Me.pnl = New System.Windows.Forms.Panel()
        Me.pnlFindParam = New System.Windows.Forms.Panel()
        Me.pnlComboBox = New System.Windows.Forms.Panel()
        Me.cmbKind = New System.Windows.Forms.ComboBox()
        Me.pnlButton = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.pnl.SuspendLayout()
        Me.pnlComboBox.SuspendLayout()
        Me.pnlButton.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnl
        '
        Me.pnl.Controls.Add(Me.pnlFindParam)
        Me.pnl.Controls.Add(Me.pnlComboBox)
        Me.pnl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl.Location = New System.Drawing.Point(0, 0)
        Me.pnl.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnl.Name = "pnl"
        Me.pnl.Size = New System.Drawing.Size(237, 214)
        Me.pnl.TabIndex = 0
        '
        'pnlFindParam
        '
        Me.pnlFindParam.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFindParam.Location = New System.Drawing.Point(0, 28)
        Me.pnlFindParam.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlFindParam.Name = "pnlFindParam"
        Me.pnlFindParam.Size = New System.Drawing.Size(237, 186)
        Me.pnlFindParam.TabIndex = 7
        '
        'pnlComboBox
        '
        Me.pnlComboBox.Controls.Add(Me.cmbKind)
        Me.pnlComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlComboBox.Location = New System.Drawing.Point(0, 0)
        Me.pnlComboBox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlComboBox.Name = "pnlComboBox"
        Me.pnlComboBox.Size = New System.Drawing.Size(237, 28)
        Me.pnlComboBox.TabIndex = 6
        '
        'cmbKind
        '
        Me.cmbKind.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKind.FormattingEnabled = True
        Me.cmbKind.IntegralHeight = False
        Me.cmbKind.Items.AddRange(New Object() {"Distance", "Day Change"})
        Me.cmbKind.Location = New System.Drawing.Point(10, 10)
        Me.cmbKind.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cmbKind.Name = "cmbKind"
        Me.cmbKind.Size = New System.Drawing.Size(220, 20)
        Me.cmbKind.TabIndex = 0
        '
        'pnlButton
        '
        Me.pnlButton.Controls.Add(Me.btnCancel)
        Me.pnlButton.Controls.Add(Me.btnFind)
        Me.pnlButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButton.Location = New System.Drawing.Point(0, 170)
        Me.pnlButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pnlButton.Name = "pnlButton"
        Me.pnlButton.Size = New System.Drawing.Size(237, 44)
        Me.pnlButton.TabIndex = 2
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(152, 12)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(76, 20)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(67, 12)
        Me.btnFind.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(75, 20)
        Me.btnFind.TabIndex = 0
        Me.btnFind.Text = "Find"
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'frmFindGPX
        '
        Me.AcceptButton = Me.btnFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(237, 214)
        Me.Controls.Add(Me.pnlButton)
        Me.Controls.Add(Me.pnl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFindGPX"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Find GPX"
        Me.pnl.ResumeLayout(False)
        Me.pnlComboBox.ResumeLayout(False)
        Me.pnlButton.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


    Friend WithEvents pnl As System.Windows.Forms.Panel
    Friend WithEvents pnlButton As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents pnlFindParam As System.Windows.Forms.Panel
    Friend WithEvents pnlComboBox As System.Windows.Forms.Panel
    Friend WithEvents cmbKind As System.Windows.Forms.ComboBox
End Class
