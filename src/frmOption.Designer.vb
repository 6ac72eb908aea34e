<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOption
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkStreetView = New System.Windows.Forms.CheckBox()
        Me.lblTimeZone = New System.Windows.Forms.Label()
        Me.cmbTimeZone = New System.Windows.Forms.ComboBox()
        Me.grpSlope = New System.Windows.Forms.GroupBox()
        Me.lblSlope = New System.Windows.Forms.Label()
        Me.cmbSlope = New System.Windows.Forms.ComboBox()
        Me.lblWinSize = New System.Windows.Forms.Label()
        Me.nudWinSize = New System.Windows.Forms.NumericUpDown()
        Me.lblGap = New System.Windows.Forms.Label()
        Me.nudGap = New System.Windows.Forms.NumericUpDown()
        Me.lblDistance = New System.Windows.Forms.Label()
        Me.nudDistance = New System.Windows.Forms.NumericUpDown()
        Me.lblMap = New System.Windows.Forms.Label()
        Me.cmb_MAP = New System.Windows.Forms.ComboBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpSlope.SuspendLayout()
        CType(Me.nudWinSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudGap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDistance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkStreetView
        '
        Me.chkStreetView.Location = New System.Drawing.Point(12, 12)
        Me.chkStreetView.Name = "chkStreetView"
        Me.chkStreetView.Size = New System.Drawing.Size(400, 20)
        Me.chkStreetView.TabIndex = 0
        Me.chkStreetView.Text = "Street View in the walk window"
        '
        'lblTimeZone
        '
        Me.lblTimeZone.Location = New System.Drawing.Point(12, 44)
        Me.lblTimeZone.Name = "lblTimeZone"
        Me.lblTimeZone.Size = New System.Drawing.Size(90, 20)
        Me.lblTimeZone.Text = "Time zone"
        '
        'cmbTimeZone
        '
        Me.cmbTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeZone.Location = New System.Drawing.Point(110, 40)
        Me.cmbTimeZone.Name = "cmbTimeZone"
        Me.cmbTimeZone.Size = New System.Drawing.Size(302, 21)
        Me.cmbTimeZone.TabIndex = 1
        '
        'grpSlope
        '
        Me.grpSlope.Controls.Add(Me.lblSlope)
        Me.grpSlope.Controls.Add(Me.cmbSlope)
        Me.grpSlope.Controls.Add(Me.lblWinSize)
        Me.grpSlope.Controls.Add(Me.nudWinSize)
        Me.grpSlope.Controls.Add(Me.lblGap)
        Me.grpSlope.Controls.Add(Me.nudGap)
        Me.grpSlope.Controls.Add(Me.lblDistance)
        Me.grpSlope.Controls.Add(Me.nudDistance)
        Me.grpSlope.Location = New System.Drawing.Point(12, 76)
        Me.grpSlope.Name = "grpSlope"
        Me.grpSlope.Size = New System.Drawing.Size(400, 140)
        Me.grpSlope.TabIndex = 2
        Me.grpSlope.TabStop = False
        Me.grpSlope.Text = "Slope"
        '
        'lblSlope
        '
        Me.lblSlope.Location = New System.Drawing.Point(10, 24)
        Me.lblSlope.Name = "lblSlope"
        Me.lblSlope.Size = New System.Drawing.Size(88, 20)
        Me.lblSlope.Text = "Method"
        '
        'cmbSlope
        '
        Me.cmbSlope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSlope.Location = New System.Drawing.Point(98, 20)
        Me.cmbSlope.Name = "cmbSlope"
        Me.cmbSlope.Size = New System.Drawing.Size(290, 21)
        Me.cmbSlope.TabIndex = 0
        '
        'lblWinSize
        '
        Me.lblWinSize.Location = New System.Drawing.Point(10, 54)
        Me.lblWinSize.Name = "lblWinSize"
        Me.lblWinSize.Size = New System.Drawing.Size(88, 20)
        Me.lblWinSize.Text = "Window size"
        '
        'nudWinSize
        '
        Me.nudWinSize.Location = New System.Drawing.Point(98, 50)
        Me.nudWinSize.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudWinSize.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.nudWinSize.Name = "nudWinSize"
        Me.nudWinSize.Size = New System.Drawing.Size(100, 20)
        Me.nudWinSize.TabIndex = 1
        Me.nudWinSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nudWinSize.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lblGap
        '
        Me.lblGap.Location = New System.Drawing.Point(10, 82)
        Me.lblGap.Name = "lblGap"
        Me.lblGap.Size = New System.Drawing.Size(88, 20)
        Me.lblGap.Text = "Rest gap (m)"
        '
        'nudGap
        '
        Me.nudGap.DecimalPlaces = 1
        Me.nudGap.Location = New System.Drawing.Point(98, 78)
        Me.nudGap.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudGap.Name = "nudGap"
        Me.nudGap.Size = New System.Drawing.Size(100, 20)
        Me.nudGap.TabIndex = 2
        Me.nudGap.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblDistance
        '
        Me.lblDistance.Location = New System.Drawing.Point(10, 110)
        Me.lblDistance.Name = "lblDistance"
        Me.lblDistance.Size = New System.Drawing.Size(88, 20)
        Me.lblDistance.Text = "Distance (m)"
        '
        'nudDistance
        '
        Me.nudDistance.DecimalPlaces = 1
        Me.nudDistance.Location = New System.Drawing.Point(98, 106)
        Me.nudDistance.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudDistance.Name = "nudDistance"
        Me.nudDistance.Size = New System.Drawing.Size(100, 20)
        Me.nudDistance.TabIndex = 3
        Me.nudDistance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMap
        '
        Me.lblMap.Location = New System.Drawing.Point(12, 232)
        Me.lblMap.Name = "lblMap"
        Me.lblMap.Size = New System.Drawing.Size(90, 20)
        Me.lblMap.Text = "Map source"
        '
        'cmb_MAP
        '
        Me.cmb_MAP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_MAP.Location = New System.Drawing.Point(110, 228)
        Me.cmb_MAP.Name = "cmb_MAP"
        Me.cmb_MAP.Size = New System.Drawing.Size(302, 21)
        Me.cmb_MAP.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(236, 260)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(85, 28)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(327, 260)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(85, 28)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmOption
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(424, 300)
        Me.Controls.Add(Me.chkStreetView)
        Me.Controls.Add(Me.lblTimeZone)
        Me.Controls.Add(Me.cmbTimeZone)
        Me.Controls.Add(Me.grpSlope)
        Me.Controls.Add(Me.lblMap)
        Me.Controls.Add(Me.cmb_MAP)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOption"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Option"
        Me.grpSlope.ResumeLayout(False)
        CType(Me.nudWinSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudGap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDistance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkStreetView As System.Windows.Forms.CheckBox
    Friend WithEvents lblTimeZone As System.Windows.Forms.Label
    Friend WithEvents cmbTimeZone As System.Windows.Forms.ComboBox
    Friend WithEvents grpSlope As System.Windows.Forms.GroupBox
    Friend WithEvents lblSlope As System.Windows.Forms.Label
    Friend WithEvents cmbSlope As System.Windows.Forms.ComboBox
    Friend WithEvents lblWinSize As System.Windows.Forms.Label
    Friend WithEvents nudWinSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblGap As System.Windows.Forms.Label
    Friend WithEvents nudGap As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDistance As System.Windows.Forms.Label
    Friend WithEvents nudDistance As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMap As System.Windows.Forms.Label
    Friend WithEvents cmb_MAP As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
