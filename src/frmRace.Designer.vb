<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRace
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRace))
        Me.pnlBack = New System.Windows.Forms.Panel()
        Me.pnlCtrl = New System.Windows.Forms.Panel()
        Me.pnlSVparam = New System.Windows.Forms.Panel()
        Me.cmbStartHeading = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudStartLon = New System.Windows.Forms.NumericUpDown()
        Me.nudStartLat = New System.Windows.Forms.NumericUpDown()
        Me.pnlSVControl = New System.Windows.Forms.Panel()
        Me.chkStreetView = New System.Windows.Forms.CheckBox()
        Me.chkPlayMan = New System.Windows.Forms.CheckBox()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.pnlCtrl.SuspendLayout()
        Me.pnlSVparam.SuspendLayout()
        CType(Me.nudStartLon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudStartLat, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSVControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBack
        '
        Me.pnlBack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBack.Location = New System.Drawing.Point(0, 78)
        Me.pnlBack.Name = "pnlBack"
        Me.pnlBack.Size = New System.Drawing.Size(1205, 770)
        Me.pnlBack.TabIndex = 0
        '
        'pnlCtrl
        '
        Me.pnlCtrl.Controls.Add(Me.pnlSVparam)
        Me.pnlCtrl.Controls.Add(Me.pnlSVControl)
        Me.pnlCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCtrl.Location = New System.Drawing.Point(0, 0)
        Me.pnlCtrl.Name = "pnlCtrl"
        Me.pnlCtrl.Size = New System.Drawing.Size(1205, 78)
        Me.pnlCtrl.TabIndex = 1
        '
        'pnlSVparam
        '
        Me.pnlSVparam.BackColor = System.Drawing.Color.White
        Me.pnlSVparam.Controls.Add(Me.cmbStartHeading)
        Me.pnlSVparam.Controls.Add(Me.Label3)
        Me.pnlSVparam.Controls.Add(Me.Label2)
        Me.pnlSVparam.Controls.Add(Me.Label1)
        Me.pnlSVparam.Controls.Add(Me.nudStartLon)
        Me.pnlSVparam.Controls.Add(Me.nudStartLat)
        Me.pnlSVparam.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSVparam.Location = New System.Drawing.Point(312, 0)
        Me.pnlSVparam.Name = "pnlSVparam"
        Me.pnlSVparam.Size = New System.Drawing.Size(893, 78)
        Me.pnlSVparam.TabIndex = 1
        '
        'cmbStartHeading
        '
        Me.cmbStartHeading.FormattingEnabled = True
        Me.cmbStartHeading.Location = New System.Drawing.Point(285, 33)
        Me.cmbStartHeading.Name = "cmbStartHeading"
        Me.cmbStartHeading.Size = New System.Drawing.Size(150, 32)
        Me.cmbStartHeading.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(285, 6)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(130, 24)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Heading"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(150, 6)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(130, 24)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Lon"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(15, 6)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(130, 24)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Lat"
        '
        'nudStartLon
        '
        Me.nudStartLon.Location = New System.Drawing.Point(150, 33)
        Me.nudStartLon.Name = "nudStartLon"
        Me.nudStartLon.Size = New System.Drawing.Size(120, 31)
        Me.nudStartLon.TabIndex = 1
        Me.nudStartLon.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudStartLon.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudStartLat
        '
        Me.nudStartLat.Location = New System.Drawing.Point(15, 33)
        Me.nudStartLat.Name = "nudStartLat"
        Me.nudStartLat.Size = New System.Drawing.Size(120, 31)
        Me.nudStartLat.TabIndex = 0
        Me.nudStartLat.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'pnlSVControl
        '
        Me.pnlSVControl.BackColor = System.Drawing.Color.White
        Me.pnlSVControl.Controls.Add(Me.chkStreetView)
        Me.pnlSVControl.Controls.Add(Me.chkPlayMan)
        Me.pnlSVControl.Controls.Add(Me.btnPlay)
        Me.pnlSVControl.Controls.Add(Me.btnStop)
        Me.pnlSVControl.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSVControl.Location = New System.Drawing.Point(0, 0)
        Me.pnlSVControl.Name = "pnlSVControl"
        Me.pnlSVControl.Size = New System.Drawing.Size(312, 78)
        Me.pnlSVControl.TabIndex = 0
        '
        'chkStreetView
        '
        Me.chkStreetView.AutoSize = True
        Me.chkStreetView.Location = New System.Drawing.Point(145, 42)
        Me.chkStreetView.Name = "chkStreetView"
        Me.chkStreetView.Size = New System.Drawing.Size(152, 28)
        Me.chkStreetView.TabIndex = 3
        Me.chkStreetView.Text = "StreetView"
        Me.chkStreetView.UseVisualStyleBackColor = True
        '
        'chkPlayMan
        '
        Me.chkPlayMan.AutoSize = True
        Me.chkPlayMan.Location = New System.Drawing.Point(145, 10)
        Me.chkPlayMan.Name = "chkPlayMan"
        Me.chkPlayMan.Size = New System.Drawing.Size(111, 28)
        Me.chkPlayMan.TabIndex = 2
        Me.chkPlayMan.Text = "Manual"
        Me.chkPlayMan.UseVisualStyleBackColor = True
        '
        'btnPlay
        '
        Me.btnPlay.Image = CType(resources.GetObject("btnPlay.Image"), System.Drawing.Image)
        Me.btnPlay.Location = New System.Drawing.Point(15, 14)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(50, 50)
        Me.btnPlay.TabIndex = 0
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Image = CType(resources.GetObject("btnStop.Image"), System.Drawing.Image)
        Me.btnStop.Location = New System.Drawing.Point(80, 14)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(50, 50)
        Me.btnStop.TabIndex = 1
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'frmRace
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1205, 848)
        Me.Controls.Add(Me.pnlBack)
        Me.Controls.Add(Me.pnlCtrl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRace"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Race"
        Me.pnlCtrl.ResumeLayout(False)
        Me.pnlSVparam.ResumeLayout(False)
        CType(Me.nudStartLon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudStartLat, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSVControl.ResumeLayout(False)
        Me.pnlSVControl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBack As Panel
    Friend WithEvents pnlCtrl As Panel
    Friend WithEvents pnlSVparam As Panel
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents nudStartLon As NumericUpDown
    Friend WithEvents nudStartLat As NumericUpDown
    Friend WithEvents pnlSVControl As Panel
    Friend WithEvents chkStreetView As CheckBox
    Friend WithEvents chkPlayMan As CheckBox
    Friend WithEvents btnPlay As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents cmbStartHeading As ComboBox
End Class
