<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMap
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mnuMap = New System.Windows.Forms.MenuStrip()
        Me.mnuMapTool = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMapToolLinkPhotoGo = New System.Windows.Forms.ToolStripMenuItem()
        Me.GMC = New GMap.NET.WindowsForms.GMapControl()
        Me.chtMap = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.pnlSide = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.lvwMap = New System.Windows.Forms.ListView()
        Me.dgvMapEdit = New System.Windows.Forms.DataGridView()
        Me.colMapEditValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnMapEditOK = New System.Windows.Forms.Button()
        Me.btnMapEditReset = New System.Windows.Forms.Button()
        Me.lblTrack = New System.Windows.Forms.Label()
        Me.cmbColorCoding = New System.Windows.Forms.ComboBox()
        Me.nudViewTrackWidth = New System.Windows.Forms.NumericUpDown()
        Me.chkMapViewHeadingUp = New System.Windows.Forms.CheckBox()
        Me.lblPins = New System.Windows.Forms.Label()
        Me.txtPinCursor = New System.Windows.Forms.TextBox()
        Me.txtPinStart = New System.Windows.Forms.TextBox()
        Me.txtPinEnd = New System.Windows.Forms.TextBox()
        Me.txtPinEdit = New System.Windows.Forms.TextBox()
        Me.txtPinPhoto = New System.Windows.Forms.TextBox()
        Me.lblGhost = New System.Windows.Forms.Label()
        Me.txtGhostFile = New System.Windows.Forms.TextBox()
        Me.txtGhostPin = New System.Windows.Forms.TextBox()
        Me.btnGhostGenerate = New System.Windows.Forms.Button()
        Me.chkGhostTrack = New System.Windows.Forms.CheckBox()
        Me.chkGhostMarker = New System.Windows.Forms.CheckBox()
        Me.chkGhostRaw = New System.Windows.Forms.CheckBox()
        Me.chkGhostCross = New System.Windows.Forms.CheckBox()
        Me.chkGhostOnChart = New System.Windows.Forms.CheckBox()
        Me.cmbGhostHUDPos = New System.Windows.Forms.ComboBox()
        Me.tbrGhostPin = New System.Windows.Forms.TrackBar()
        Me.pnlGhostStart = New System.Windows.Forms.Panel()
        Me.nudGhostStart = New System.Windows.Forms.NumericUpDown()
        Me.pnlGhostGoal = New System.Windows.Forms.Panel()
        Me.nudGhostGoal = New System.Windows.Forms.NumericUpDown()
        CType(Me.dgvMapEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudViewTrackWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbrGhostPin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudGhostStart, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudGhostGoal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuMap.SuspendLayout()
        Me.pnlSide.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMap
        '
        Me.mnuMap.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapTool})
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMapTool.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapToolLinkPhotoGo})
        Me.mnuMapTool.Name = "mnuMapTool"
        Me.mnuMapTool.Text = "&Tool"
        Me.mnuMapToolLinkPhotoGo.Name = "mnuMapToolLinkPhotoGo"
        Me.mnuMapToolLinkPhotoGo.Text = "&Link Photos..."
        '
        'GMC
        '
        Me.GMC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GMC.MinZoom = Global.Turbo_GPX.default_value.ZOOM_MINIMUM
        Me.GMC.MaxZoom = Global.Turbo_GPX.default_value.ZOOM_MAXIMUM
        Me.GMC.Name = "GMC"
        '
        'chtMap
        '
        Me.chtMap.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.chtMap.Name = "chtMap"
        Me.chtMap.Size = New System.Drawing.Size(800, 160)
        '
        'pnlSide (side panel: edit lists, colour coding, pins, ghost)
        '
        Me.pnlSide.AutoScroll = True
        Me.pnlSide.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlSide.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlSide.WrapContents = False
        Me.pnlSide.Name = "pnlSide"
        Me.pnlSide.Size = New System.Drawing.Size(310, 700)
        Me.pnlSide.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCount, Me.lvwMap, Me.dgvMapEdit, Me.btnMapEditOK, Me.btnMapEditReset, Me.lblTrack, Me.cmbColorCoding, Me.nudViewTrackWidth, Me.chkMapViewHeadingUp, Me.lblPins, Me.txtPinCursor, Me.txtPinStart, Me.txtPinEnd, Me.txtPinEdit, Me.txtPinPhoto, Me.lblGhost, Me.txtGhostFile, Me.txtGhostPin, Me.btnGhostGenerate, Me.chkGhostTrack, Me.chkGhostMarker, Me.chkGhostRaw, Me.chkGhostCross, Me.chkGhostOnChart, Me.cmbGhostHUDPos, Me.tbrGhostPin, Me.pnlGhostStart, Me.pnlGhostGoal})
        Me.lblCount.AutoSize = True
        Me.lblCount.Name = "lblCount"
        Me.lvwMap.FullRowSelect = True
        Me.lvwMap.HideSelection = False
        Me.lvwMap.Name = "lvwMap"
        Me.lvwMap.Size = New System.Drawing.Size(285, 220)
        Me.lvwMap.View = System.Windows.Forms.View.Details
        Me.dgvMapEdit.AllowUserToAddRows = False
        Me.dgvMapEdit.AllowUserToDeleteRows = False
        Me.dgvMapEdit.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colMapEditValue})
        Me.dgvMapEdit.Name = "dgvMapEdit"
        Me.dgvMapEdit.RowHeadersWidth = 100
        Me.dgvMapEdit.Size = New System.Drawing.Size(285, 110)
        Me.colMapEditValue.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colMapEditValue.HeaderText = "Value"
        Me.colMapEditValue.Name = "colMapEditValue"
        Me.btnMapEditOK.Name = "btnMapEditOK"
        Me.btnMapEditOK.Text = "OK"
        Me.btnMapEditReset.Name = "btnMapEditReset"
        Me.btnMapEditReset.Text = "Reset"
        Me.lblTrack.AutoSize = True
        Me.lblTrack.Name = "lblTrack"
        Me.lblTrack.Text = "Color coding / track width"
        Me.cmbColorCoding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbColorCoding.Name = "cmbColorCoding"
        Me.cmbColorCoding.Size = New System.Drawing.Size(285, 20)
        Me.nudViewTrackWidth.Minimum = 1
        Me.nudViewTrackWidth.Maximum = 20
        Me.nudViewTrackWidth.Value = Global.Turbo_GPX.default_value.DEFAULT_TRACK_WIDTH
        Me.nudViewTrackWidth.Name = "nudViewTrackWidth"
        Me.chkMapViewHeadingUp.AutoSize = True
        Me.chkMapViewHeadingUp.Name = "chkMapViewHeadingUp"
        Me.chkMapViewHeadingUp.Text = "Heading up"
        Me.lblPins.AutoSize = True
        Me.lblPins.Name = "lblPins"
        Me.lblPins.Text = "Pins: cursor folder / start / end / edit / photo"
        Me.txtPinCursor.Name = "txtPinCursor"
        Me.txtPinCursor.Size = New System.Drawing.Size(285, 19)
        Me.txtPinStart.Name = "txtPinStart"
        Me.txtPinStart.Size = New System.Drawing.Size(285, 19)
        Me.txtPinEnd.Name = "txtPinEnd"
        Me.txtPinEnd.Size = New System.Drawing.Size(285, 19)
        Me.txtPinEdit.Name = "txtPinEdit"
        Me.txtPinEdit.Size = New System.Drawing.Size(285, 19)
        Me.txtPinPhoto.Name = "txtPinPhoto"
        Me.txtPinPhoto.Size = New System.Drawing.Size(285, 19)
        Me.lblGhost.AutoSize = True
        Me.lblGhost.Name = "lblGhost"
        Me.lblGhost.Text = "Ghost: file / pin folder, start and goal rows"
        Me.txtGhostFile.Name = "txtGhostFile"
        Me.txtGhostFile.Size = New System.Drawing.Size(285, 19)
        Me.txtGhostPin.Name = "txtGhostPin"
        Me.txtGhostPin.Size = New System.Drawing.Size(285, 19)
        Me.btnGhostGenerate.Name = "btnGhostGenerate"
        Me.btnGhostGenerate.Text = "Generate"
        Me.chkGhostTrack.AutoSize = True
        Me.chkGhostTrack.Name = "chkGhostTrack"
        Me.chkGhostTrack.Text = "Ghost track"
        Me.chkGhostMarker.AutoSize = True
        Me.chkGhostMarker.Name = "chkGhostMarker"
        Me.chkGhostMarker.Text = "Ghost cursor"
        Me.chkGhostRaw.AutoSize = True
        Me.chkGhostRaw.Name = "chkGhostRaw"
        Me.chkGhostRaw.Text = "Raw start"
        Me.chkGhostCross.AutoSize = True
        Me.chkGhostCross.Name = "chkGhostCross"
        Me.chkGhostCross.Text = "Interpolate crossing"
        Me.chkGhostOnChart.AutoSize = True
        Me.chkGhostOnChart.Name = "chkGhostOnChart"
        Me.chkGhostOnChart.Text = "Ghost on chart"
        Me.cmbGhostHUDPos.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGhostHUDPos.Items.AddRange(New Object() {"Left Top", "Left Bottom", "Right Top", "Right Bottom"})
        Me.cmbGhostHUDPos.Name = "cmbGhostHUDPos"
        Me.tbrGhostPin.Maximum = 255
        Me.tbrGhostPin.TickFrequency = 32
        Me.tbrGhostPin.Name = "tbrGhostPin"
        Me.tbrGhostPin.Size = New System.Drawing.Size(285, 45)
        '
        'pnlGhostStart / pnlGhostGoal (their colour tells whether the line is set)
        '
        Me.pnlGhostStart.Controls.Add(Me.nudGhostStart)
        Me.pnlGhostStart.Name = "pnlGhostStart"
        Me.pnlGhostStart.Padding = New System.Windows.Forms.Padding(3)
        Me.pnlGhostStart.Size = New System.Drawing.Size(140, 28)
        Me.nudGhostStart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nudGhostStart.Maximum = 100000000
        Me.nudGhostStart.Name = "nudGhostStart"
        Me.pnlGhostGoal.Controls.Add(Me.nudGhostGoal)
        Me.pnlGhostGoal.Name = "pnlGhostGoal"
        Me.pnlGhostGoal.Padding = New System.Windows.Forms.Padding(3)
        Me.pnlGhostGoal.Size = New System.Drawing.Size(140, 28)
        Me.nudGhostGoal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nudGhostGoal.Maximum = 100000000
        Me.nudGhostGoal.Name = "nudGhostGoal"
        '
        'frmMap
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1100, 760)
        Me.Controls.Add(Me.GMC)
        Me.Controls.Add(Me.chtMap)
        Me.Controls.Add(Me.pnlSide)
        Me.Controls.Add(Me.mnuMap)
        Me.MainMenuStrip = Me.mnuMap
        Me.Name = "frmMap"
        Me.Text = "Map"
        CType(Me.dgvMapEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudViewTrackWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbrGhostPin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudGhostStart, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudGhostGoal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuMap.ResumeLayout(False)
        Me.mnuMap.PerformLayout()
        Me.pnlSide.ResumeLayout(False)
        Me.pnlSide.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents mnuMap As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuMapTool As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapToolLinkPhotoGo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GMC As GMap.NET.WindowsForms.GMapControl
    Friend WithEvents chtMap As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents pnlSide As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents lvwMap As System.Windows.Forms.ListView
    Friend WithEvents dgvMapEdit As System.Windows.Forms.DataGridView
    Friend WithEvents colMapEditValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnMapEditOK As System.Windows.Forms.Button
    Friend WithEvents btnMapEditReset As System.Windows.Forms.Button
    Friend WithEvents lblTrack As System.Windows.Forms.Label
    Friend WithEvents cmbColorCoding As System.Windows.Forms.ComboBox
    Friend WithEvents nudViewTrackWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkMapViewHeadingUp As System.Windows.Forms.CheckBox
    Friend WithEvents lblPins As System.Windows.Forms.Label
    Friend WithEvents txtPinCursor As System.Windows.Forms.TextBox
    Friend WithEvents txtPinStart As System.Windows.Forms.TextBox
    Friend WithEvents txtPinEnd As System.Windows.Forms.TextBox
    Friend WithEvents txtPinEdit As System.Windows.Forms.TextBox
    Friend WithEvents txtPinPhoto As System.Windows.Forms.TextBox
    Friend WithEvents lblGhost As System.Windows.Forms.Label
    Friend WithEvents txtGhostFile As System.Windows.Forms.TextBox
    Friend WithEvents txtGhostPin As System.Windows.Forms.TextBox
    Friend WithEvents btnGhostGenerate As System.Windows.Forms.Button
    Friend WithEvents chkGhostTrack As System.Windows.Forms.CheckBox
    Friend WithEvents chkGhostMarker As System.Windows.Forms.CheckBox
    Friend WithEvents chkGhostRaw As System.Windows.Forms.CheckBox
    Friend WithEvents chkGhostCross As System.Windows.Forms.CheckBox
    Friend WithEvents chkGhostOnChart As System.Windows.Forms.CheckBox
    Friend WithEvents cmbGhostHUDPos As System.Windows.Forms.ComboBox
    Friend WithEvents tbrGhostPin As System.Windows.Forms.TrackBar
    Friend WithEvents pnlGhostStart As System.Windows.Forms.Panel
    Friend WithEvents nudGhostStart As System.Windows.Forms.NumericUpDown
    Friend WithEvents pnlGhostGoal As System.Windows.Forms.Panel
    Friend WithEvents nudGhostGoal As System.Windows.Forms.NumericUpDown
End Class
