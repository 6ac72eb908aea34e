<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStatsExt
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStatsExt))
        Me.pnlStatsGroupHeader = New System.Windows.Forms.Panel()
        Me.lvwStats = New Turbo_GPX.StatsExtListView()
        Me.SuspendLayout()
        '
        'pnlStatsGroupHeader
        '
        Me.pnlStatsGroupHeader.BackColor = System.Drawing.Color.White
        Me.pnlStatsGroupHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStatsGroupHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlStatsGroupHeader.Name = "pnlStatsGroupHeader"
        Me.pnlStatsGroupHeader.Size = New System.Drawing.Size(800, 28)
        Me.pnlStatsGroupHeader.TabIndex = 0
        '
        'lvwStats
        '
        Me.lvwStats.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lvwStats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwStats.FullRowSelect = True
        Me.lvwStats.GridLines = True
        Me.lvwStats.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwStats.HideSelection = False
        Me.lvwStats.Location = New System.Drawing.Point(0, 28)
        Me.lvwStats.Name = "lvwStats"
        Me.lvwStats.OwnerDraw = True
        Me.lvwStats.Size = New System.Drawing.Size(800, 422)
        Me.lvwStats.TabIndex = 1
        Me.lvwStats.UseCompatibleStateImageBehavior = False
        Me.lvwStats.View = System.Windows.Forms.View.Details
        '
        'frmStatsExt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.lvwStats)
        Me.Controls.Add(Me.pnlStatsGroupHeader)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStatsExt"
        Me.Text = "Statistics"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlStatsGroupHeader As System.Windows.Forms.Panel
    Friend WithEvents lvwStats As StatsExtListView
End Class
