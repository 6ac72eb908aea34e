<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVersion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVersion))
        Me.btnClose = New System.Windows.Forms.Button()
        Me.txtVersion = New System.Windows.Forms.TextBox()
        Me.pbxLogo = New System.Windows.Forms.PictureBox()
        Me.pbxTRIAL = New System.Windows.Forms.PictureBox()
        Me.txtLicense = New System.Windows.Forms.TextBox()
        Me.pbxBOOSTUP = New System.Windows.Forms.PictureBox()
        Me.pbxOVERBOOST = New System.Windows.Forms.PictureBox()
        Me.pbxNITRO = New System.Windows.Forms.PictureBox()
        Me.lblLine = New System.Windows.Forms.Label()
        CType(Me.pbxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxTRIAL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxBOOSTUP, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxOVERBOOST, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxNITRO, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(556, 20)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(150, 44)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'txtVersion
        '
        Me.txtVersion.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtVersion.Enabled = False
        Me.txtVersion.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!)
        Me.txtVersion.Location = New System.Drawing.Point(20, 230)
        Me.txtVersion.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.txtVersion.Multiline = True
        Me.txtVersion.Name = "txtVersion"
        Me.txtVersion.ReadOnly = True
        Me.txtVersion.Size = New System.Drawing.Size(698, 110)
        Me.txtVersion.TabIndex = 2
        '
        'pbxLogo
        '
        Me.pbxLogo.Image = CType(resources.GetObject("pbxLogo.Image"), System.Drawing.Image)
        Me.pbxLogo.Location = New System.Drawing.Point(0, 0)
        Me.pbxLogo.Margin = New System.Windows.Forms.Padding(4)
        Me.pbxLogo.Name = "pbxLogo"
        Me.pbxLogo.Size = New System.Drawing.Size(556, 216)
        Me.pbxLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxLogo.TabIndex = 7
        Me.pbxLogo.TabStop = False
        '
        'pbxTRIAL
        '
        Me.pbxTRIAL.BackgroundImage = CType(resources.GetObject("pbxTRIAL.BackgroundImage"), System.Drawing.Image)
        Me.pbxTRIAL.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbxTRIAL.Location = New System.Drawing.Point(556, 64)
        Me.pbxTRIAL.Margin = New System.Windows.Forms.Padding(4)
        Me.pbxTRIAL.Name = "pbxTRIAL"
        Me.pbxTRIAL.Size = New System.Drawing.Size(150, 150)
        Me.pbxTRIAL.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxTRIAL.TabIndex = 8
        Me.pbxTRIAL.TabStop = False
        Me.pbxTRIAL.Visible = False
        '
        'txtLicense
        '
        Me.txtLicense.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLicense.Enabled = False
        Me.txtLicense.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!)
        Me.txtLicense.Location = New System.Drawing.Point(20, 376)
        Me.txtLicense.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.txtLicense.Multiline = True
        Me.txtLicense.Name = "txtLicense"
        Me.txtLicense.ReadOnly = True
        Me.txtLicense.Size = New System.Drawing.Size(698, 142)
        Me.txtLicense.TabIndex = 9
        Me.txtLicense.Text = "Turbo GPX uses third-party software components." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Third-party license text" &
    "s and notices are available" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "in the installation directory under ""ThirdPartyNotices""."
        '
        'pbxBOOSTUP
        '
        Me.pbxBOOSTUP.BackgroundImage = CType(resources.GetObject("pbxBOOSTUP.BackgroundImage"), System.Drawing.Image)
        Me.pbxBOOSTUP.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbxBOOSTUP.ErrorImage = CType(resources.GetObject("pbxBOOSTUP.ErrorImage"), System.Drawing.Image)
        Me.pbxBOOSTUP.Location = New System.Drawing.Point(465, 64)
        Me.pbxBOOSTUP.Margin = New System.Windows.Forms.Padding(4)
        Me.pbxBOOSTUP.Name = "pbxBOOSTUP"
        Me.pbxBOOSTUP.Size = New System.Drawing.Size(150, 150)
        Me.pbxBOOSTUP.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbxBOOSTUP.TabIndex = 10
        Me.pbxBOOSTUP.TabStop = False
        Me.pbxBOOSTUP.Visible = False
        '
        'pbxOVERBOOST
        '
        Me.pbxOVERBOOST.BackgroundImage = CType(resources.GetObject("pbxOVERBOOST.BackgroundImage"), System.Drawing.Image)
        Me.pbxOVERBOOST.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbxOVERBOOST.Location = New System.Drawing.Point(374, 64)
        Me.pbxOVERBOOST.Margin = New System.Windows.Forms.Padding(4)
        Me.pbxOVERBOOST.Name = "pbxOVERBOOST"
        Me.pbxOVERBOOST.Size = New System.Drawing.Size(150, 150)
        Me.pbxOVERBOOST.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxOVERBOOST.TabIndex = 11
        Me.pbxOVERBOOST.TabStop = False
        Me.pbxOVERBOOST.Visible = False
        '
        'pbxNITRO
        '
        Me.pbxNITRO.BackgroundImage = CType(resources.GetObject("pbxNITRO.BackgroundImage"), System.Drawing.Image)
        Me.pbxNITRO.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbxNITRO.Location = New System.Drawing.Point(268, 66)
        Me.pbxNITRO.Margin = New System.Windows.Forms.Padding(4)
        Me.pbxNITRO.Name = "pbxNITRO"
        Me.pbxNITRO.Size = New System.Drawing.Size(150, 150)
        Me.pbxNITRO.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxNITRO.TabIndex = 12
        Me.pbxNITRO.TabStop = False
        Me.pbxNITRO.Visible = False
        '
        'lblLine
        '
        Me.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLine.Location = New System.Drawing.Point(26, 356)
        Me.lblLine.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLine.Name = "lblLine"
        Me.lblLine.Size = New System.Drawing.Size(208, 16)
        Me.lblLine.TabIndex = 13
        '
        'frmVersion
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(732, 510)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblLine)
        Me.Controls.Add(Me.pbxNITRO)
        Me.Controls.Add(Me.pbxOVERBOOST)
        Me.Controls.Add(Me.pbxBOOSTUP)
        Me.Controls.Add(Me.txtLicense)
        Me.Controls.Add(Me.pbxTRIAL)
        Me.Controls.Add(Me.txtVersion)
        Me.Controls.Add(Me.pbxLogo)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVersion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Version"
        CType(Me.pbxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxTRIAL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxBOOSTUP, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxOVERBOOST, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxNITRO, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnClose As Button
    Friend WithEvents txtVersion As TextBox
    Friend WithEvents pbxLogo As PictureBox
    Friend WithEvents pbxTRIAL As PictureBox
    Friend WithEvents txtLicense As TextBox
    Friend WithEvents pbxBOOSTUP As PictureBox
    Friend WithEvents pbxOVERBOOST As PictureBox
    Friend WithEvents pbxNITRO As PictureBox
    Friend WithEvents lblLine As Label
End Class
