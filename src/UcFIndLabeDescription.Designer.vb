<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UcFindLabeDescription
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFindLabel = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtFindDescription = New System.Windows.Forms.TextBox()
        Me.chkExactLabel = New System.Windows.Forms.CheckBox()
        Me.chkExactDescription = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Label"
        '
        'txtFindLabel
        '
        Me.txtFindLabel.Location = New System.Drawing.Point(150, 20)
        Me.txtFindLabel.Name = "txtFindLabel"
        Me.txtFindLabel.Size = New System.Drawing.Size(309, 31)
        Me.txtFindLabel.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 127)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(123, 24)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Description"
        '
        'txtFindDescription
        '
        Me.txtFindDescription.Location = New System.Drawing.Point(150, 124)
        Me.txtFindDescription.Name = "txtFindDescription"
        Me.txtFindDescription.Size = New System.Drawing.Size(309, 31)
        Me.txtFindDescription.TabIndex = 3
        '
        'chkExactLabel
        '
        Me.chkExactLabel.AutoSize = True
        Me.chkExactLabel.Location = New System.Drawing.Point(150, 66)
        Me.chkExactLabel.Name = "chkExactLabel"
        Me.chkExactLabel.Size = New System.Drawing.Size(166, 28)
        Me.chkExactLabel.TabIndex = 4
        Me.chkExactLabel.Text = "Exact match"
        Me.chkExactLabel.UseVisualStyleBackColor = True
        '
        'chkExactDescription
        '
        Me.chkExactDescription.AutoSize = True
        Me.chkExactDescription.Location = New System.Drawing.Point(150, 170)
        Me.chkExactDescription.Name = "chkExactDescription"
        Me.chkExactDescription.Size = New System.Drawing.Size(166, 28)
        Me.chkExactDescription.TabIndex = 5
        Me.chkExactDescription.Text = "Exact match"
        Me.chkExactDescription.UseVisualStyleBackColor = True
        '
        'UcFindLabeDescription
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkExactDescription)
        Me.Controls.Add(Me.chkExactLabel)
        Me.Controls.Add(Me.txtFindDescription)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtFindLabel)
        Me.Controls.Add(Me.Label1)
        Me.Name = "UcFindLabeDescription"
        Me.Size = New System.Drawing.Size(474, 354)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFindLabel As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtFindDescription As TextBox
    Friend WithEvents chkExactLabel As CheckBox
    Friend WithEvents chkExactDescription As CheckBox
End Class
