<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWalk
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWalk))
        Me.pnlCtrl = New System.Windows.Forms.Panel()
        Me.pnlSVparam = New System.Windows.Forms.Panel()
        Me.chkWalkSTVReverse = New System.Windows.Forms.CheckBox()
        Me.chkWalkBoost = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudWalkPhotoDelay = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblWalkNearSkip = New System.Windows.Forms.Label()
        Me.nudWalkFOV = New System.Windows.Forms.NumericUpDown()
        Me.nudWalkPitch = New System.Windows.Forms.NumericUpDown()
        Me.nudWalkInterval = New System.Windows.Forms.NumericUpDown()
        Me.nudWalkStep = New System.Windows.Forms.NumericUpDown()
        Me.nudWalkNearSkip = New System.Windows.Forms.NumericUpDown()
        Me.pnlSVControl = New System.Windows.Forms.Panel()
        Me.chkStreetView = New System.Windows.Forms.CheckBox()
        Me.chkPlayMan = New System.Windows.Forms.CheckBox()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.pnlView = New System.Windows.Forms.Panel()
        Me.pnlCtrl.SuspendLayout()
        Me.pnlSVparam.SuspendLayout()
        CType(Me.nudWalkPhotoDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWalkFOV, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWalkPitch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWalkInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWalkStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWalkNearSkip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSVControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlCtrl
        '
        Me.pnlCtrl.Controls.Add(Me.pnlSVparam)
        Me.pnlCtrl.Controls.Add(Me.pnlSVControl)
        Me.pnlCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCtrl.Location = New System.Drawing.Point(0, 0)
        Me.pnlCtrl.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlCtrl.Name = "pnlCtrl"
        Me.pnlCtrl.Size = New System.Drawing.Size(1461, 80)
        Me.pnlCtrl.TabIndex = 0
        '
        'pnlSVparam
        '
        Me.pnlSVparam.BackColor = System.Drawing.Color.White
        Me.pnlSVparam.Controls.Add(Me.chkWalkSTVReverse)
        Me.pnlSVparam.Controls.Add(Me.chkWalkBoost)
        Me.pnlSVparam.Controls.Add(Me.Label1)
        Me.pnlSVparam.Controls.Add(Me.nudWalkPhotoDelay)
        Me.pnlSVparam.Controls.Add(Me.Label5)
        Me.pnlSVparam.Controls.Add(Me.Label4)
        Me.pnlSVparam.Controls.Add(Me.Label3)
        Me.pnlSVparam.Controls.Add(Me.Label2)
        Me.pnlSVparam.Controls.Add(Me.lblWalkNearSkip)
        Me.pnlSVparam.Controls.Add(Me.nudWalkFOV)
        Me.pnlSVparam.Controls.Add(Me.nudWalkPitch)
        Me.pnlSVparam.Controls.Add(Me.nudWalkInterval)
        Me.pnlSVparam.Controls.Add(Me.nudWalkStep)
        Me.pnlSVparam.Controls.Add(Me.nudWalkNearSkip)
        Me.pnlSVparam.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSVparam.Location = New System.Drawing.Point(312, 0)
        Me.pnlSVparam.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlSVparam.Name = "pnlSVparam"
        Me.pnlSVparam.Size = New System.Drawing.Size(1149, 80)
        Me.pnlSVparam.TabIndex = 1
        '
        'chkWalkSTVReverse
        '
        Me.chkWalkSTVReverse.Location = New System.Drawing.Point(691, 28)
        Me.chkWalkSTVReverse.Name = "chkWalkSTVReverse"
        Me.chkWalkSTVReverse.Size = New System.Drawing.Size(185, 28)
        Me.chkWalkSTVReverse.TabIndex = 13
        Me.chkWalkSTVReverse.Text = "Reverse View"
        Me.chkWalkSTVReverse.UseVisualStyleBackColor = True
        '
        'chkWalkBoost
        '
        Me.chkWalkBoost.Location = New System.Drawing.Point(1026, 48)
        Me.chkWalkBoost.Margin = New System.Windows.Forms.Padding(4)
        Me.chkWalkBoost.Name = "chkWalkBoost"
        Me.chkWalkBoost.Size = New System.Drawing.Size(110, 28)
        Me.chkWalkBoost.TabIndex = 6
        Me.chkWalkBoost.Text = "Boost"
        Me.chkWalkBoost.UseVisualStyleBackColor = True
        Me.chkWalkBoost.Visible = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(556, 6)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 24)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Photo(s)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudWalkPhotoDelay
        '
        Me.nudWalkPhotoDelay.Location = New System.Drawing.Point(556, 32)
        Me.nudWalkPhotoDelay.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkPhotoDelay.Name = "nudWalkPhotoDelay"
        Me.nudWalkPhotoDelay.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkPhotoDelay.TabIndex = 4
        Me.nudWalkPhotoDelay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(420, 6)
        Me.Label5.Margin = New System.Windows.Forms.Padding(0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(125, 24)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "FOV(deg)"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(284, 6)
        Me.Label4.Margin = New System.Windows.Forms.Padding(0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(125, 24)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Pitch(deg)"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(150, 6)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(125, 24)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Interval(s)"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 6)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(125, 24)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Step"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWalkNearSkip
        '
        Me.lblWalkNearSkip.Location = New System.Drawing.Point(1012, 4)
        Me.lblWalkNearSkip.Margin = New System.Windows.Forms.Padding(0)
        Me.lblWalkNearSkip.Name = "lblWalkNearSkip"
        Me.lblWalkNearSkip.Size = New System.Drawing.Size(130, 24)
        Me.lblWalkNearSkip.TabIndex = 6
        Me.lblWalkNearSkip.Text = "Near(m)"
        '
        'nudWalkFOV
        '
        Me.nudWalkFOV.Location = New System.Drawing.Point(420, 32)
        Me.nudWalkFOV.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkFOV.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        Me.nudWalkFOV.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudWalkFOV.Name = "nudWalkFOV"
        Me.nudWalkFOV.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkFOV.TabIndex = 3
        Me.nudWalkFOV.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudWalkFOV.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'nudWalkPitch
        '
        Me.nudWalkPitch.Location = New System.Drawing.Point(284, 32)
        Me.nudWalkPitch.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkPitch.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.nudWalkPitch.Minimum = New Decimal(New Integer() {90, 0, 0, -2147483648})
        Me.nudWalkPitch.Name = "nudWalkPitch"
        Me.nudWalkPitch.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkPitch.TabIndex = 2
        Me.nudWalkPitch.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'nudWalkInterval
        '
        Me.nudWalkInterval.Location = New System.Drawing.Point(150, 32)
        Me.nudWalkInterval.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkInterval.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudWalkInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudWalkInterval.Name = "nudWalkInterval"
        Me.nudWalkInterval.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkInterval.TabIndex = 1
        Me.nudWalkInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudWalkInterval.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'nudWalkStep
        '
        Me.nudWalkStep.Location = New System.Drawing.Point(16, 32)
        Me.nudWalkStep.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkStep.Name = "nudWalkStep"
        Me.nudWalkStep.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkStep.TabIndex = 0
        Me.nudWalkStep.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudWalkStep.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudWalkNearSkip
        '
        Me.nudWalkNearSkip.Location = New System.Drawing.Point(1016, 32)
        Me.nudWalkNearSkip.Margin = New System.Windows.Forms.Padding(4)
        Me.nudWalkNearSkip.Name = "nudWalkNearSkip"
        Me.nudWalkNearSkip.Size = New System.Drawing.Size(120, 31)
        Me.nudWalkNearSkip.TabIndex = 0
        Me.nudWalkNearSkip.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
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
        Me.pnlSVControl.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlSVControl.Name = "pnlSVControl"
        Me.pnlSVControl.Size = New System.Drawing.Size(312, 80)
        Me.pnlSVControl.TabIndex = 0
        '
        'chkStreetView
        '
        Me.chkStreetView.Location = New System.Drawing.Point(144, 28)
        Me.chkStreetView.Margin = New System.Windows.Forms.Padding(4)
        Me.chkStreetView.Name = "chkStreetView"
        Me.chkStreetView.Size = New System.Drawing.Size(160, 28)
        Me.chkStreetView.TabIndex = 2
        Me.chkStreetView.Text = "Street View"
        Me.chkStreetView.UseVisualStyleBackColor = True
        '
        'chkPlayMan
        '
        Me.chkPlayMan.Location = New System.Drawing.Point(144, 10)
        Me.chkPlayMan.Margin = New System.Windows.Forms.Padding(4)
        Me.chkPlayMan.Name = "chkPlayMan"
        Me.chkPlayMan.Size = New System.Drawing.Size(111, 28)
        Me.chkPlayMan.TabIndex = 2
        Me.chkPlayMan.Text = "Manual"
        Me.chkPlayMan.UseVisualStyleBackColor = True
        Me.chkPlayMan.Visible = False
        '
        'btnPlay
        '
        Me.btnPlay.Image = CType(resources.GetObject("btnPlay.Image"), System.Drawing.Image)
        Me.btnPlay.Location = New System.Drawing.Point(16, 15)
        Me.btnPlay.Margin = New System.Windows.Forms.Padding(4)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(50, 50)
        Me.btnPlay.TabIndex = 0
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Image = CType(resources.GetObject("btnStop.Image"), System.Drawing.Image)
        Me.btnStop.Location = New System.Drawing.Point(80, 15)
        Me.btnStop.Margin = New System.Windows.Forms.Padding(4)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(50, 50)
        Me.btnStop.TabIndex = 1
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'pnlView
        '
        Me.pnlView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlView.Location = New System.Drawing.Point(0, 80)
        Me.pnlView.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlView.Name = "pnlView"
        Me.pnlView.Size = New System.Drawing.Size(1461, 641)
        Me.pnlView.TabIndex = 2
        '
        'frmWalk
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1461, 721)
        Me.Controls.Add(Me.pnlView)
        Me.Controls.Add(Me.pnlCtrl)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmWalk"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Walk"
        Me.pnlCtrl.ResumeLayout(False)
        Me.pnlSVparam.ResumeLayout(False)
        CType(Me.nudWalkPhotoDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWalkFOV, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWalkPitch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWalkInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWalkStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWalkNearSkip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSVControl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlCtrl As Panel
    Friend WithEvents pnlView As Panel
    Friend WithEvents nudWalkStep As NumericUpDown
    Friend WithEvents nudWalkFOV As NumericUpDown
    Friend WithEvents nudWalkPitch As NumericUpDown
    Friend WithEvents nudWalkInterval As NumericUpDown
    Friend WithEvents btnStop As Button
    Friend WithEvents btnPlay As Button
    Friend WithEvents nudWalkNearSkip As NumericUpDown
    Friend WithEvents pnlSVparam As Panel
    Friend WithEvents pnlSVControl As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents lblWalkNearSkip As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents chkStreetView As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents nudWalkPhotoDelay As NumericUpDown
    Friend WithEvents chkWalkBoost As CheckBox
    Friend WithEvents chkWalkSTVReverse As CheckBox
    Friend WithEvents chkPlayMan As CheckBox
End Class
