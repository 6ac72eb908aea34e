<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapToolPanel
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MapToolPanel))
        Me.btnMCP_Up = New System.Windows.Forms.Button()
        Me.btnMCP_Down = New System.Windows.Forms.Button()
        Me.lblMCP_Zoom = New System.Windows.Forms.Label()
        Me.btnMCP_Adjust = New System.Windows.Forms.Button()
        Me.btnMCP_Refresh = New System.Windows.Forms.Button()
        Me.btnMCP_Ceneter = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnMCP_Up
        '
        Me.btnMCP_Up.Image = CType(resources.GetObject("btnMCP_Up.Image"), System.Drawing.Image)
        Me.btnMCP_Up.Location = New System.Drawing.Point(4, 4)
        Me.btnMCP_Up.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMCP_Up.Name = "btnMCP_Up"
        Me.btnMCP_Up.Size = New System.Drawing.Size(40, 40)
        Me.btnMCP_Up.TabIndex = 0
        Me.btnMCP_Up.TabStop = False
        Me.btnMCP_Up.UseVisualStyleBackColor = True
        '
        'btnMCP_Down
        '
        Me.btnMCP_Down.Image = CType(resources.GetObject("btnMCP_Down.Image"), System.Drawing.Image)
        Me.btnMCP_Down.Location = New System.Drawing.Point(4, 50)
        Me.btnMCP_Down.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMCP_Down.Name = "btnMCP_Down"
        Me.btnMCP_Down.Size = New System.Drawing.Size(40, 40)
        Me.btnMCP_Down.TabIndex = 1
        Me.btnMCP_Down.TabStop = False
        Me.btnMCP_Down.UseVisualStyleBackColor = True
        '
        'lblMCP_Zoom
        '
        Me.lblMCP_Zoom.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMCP_Zoom.Location = New System.Drawing.Point(4, 96)
        Me.lblMCP_Zoom.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMCP_Zoom.Name = "lblMCP_Zoom"
        Me.lblMCP_Zoom.Size = New System.Drawing.Size(40, 40)
        Me.lblMCP_Zoom.TabIndex = 2
        Me.lblMCP_Zoom.Text = "00"
        Me.lblMCP_Zoom.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnMCP_Adjust
        '
        Me.btnMCP_Adjust.Image = CType(resources.GetObject("btnMCP_Adjust.Image"), System.Drawing.Image)
        Me.btnMCP_Adjust.Location = New System.Drawing.Point(4, 200)
        Me.btnMCP_Adjust.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMCP_Adjust.Name = "btnMCP_Adjust"
        Me.btnMCP_Adjust.Size = New System.Drawing.Size(40, 40)
        Me.btnMCP_Adjust.TabIndex = 3
        Me.btnMCP_Adjust.UseVisualStyleBackColor = True
        '
        'btnMCP_Refresh
        '
        Me.btnMCP_Refresh.Image = CType(resources.GetObject("btnMCP_Refresh.Image"), System.Drawing.Image)
        Me.btnMCP_Refresh.Location = New System.Drawing.Point(4, 244)
        Me.btnMCP_Refresh.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMCP_Refresh.Name = "btnMCP_Refresh"
        Me.btnMCP_Refresh.Size = New System.Drawing.Size(40, 40)
        Me.btnMCP_Refresh.TabIndex = 4
        Me.btnMCP_Refresh.UseVisualStyleBackColor = True
        '
        'btnMCP_Ceneter
        '
        Me.btnMCP_Ceneter.Image = CType(resources.GetObject("btnMCP_Ceneter.Image"), System.Drawing.Image)
        Me.btnMCP_Ceneter.Location = New System.Drawing.Point(4, 156)
        Me.btnMCP_Ceneter.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMCP_Ceneter.Name = "btnMCP_Ceneter"
        Me.btnMCP_Ceneter.Size = New System.Drawing.Size(40, 40)
        Me.btnMCP_Ceneter.TabIndex = 2
        Me.btnMCP_Ceneter.UseVisualStyleBackColor = True
        '
        'MapToolPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Controls.Add(Me.btnMCP_Ceneter)
        Me.Controls.Add(Me.btnMCP_Refresh)
        Me.Controls.Add(Me.btnMCP_Adjust)
        Me.Controls.Add(Me.lblMCP_Zoom)
        Me.Controls.Add(Me.btnMCP_Down)
        Me.Controls.Add(Me.btnMCP_Up)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Location = New System.Drawing.Point(0, 10)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "MapToolPanel"
        Me.Size = New System.Drawing.Size(52, 296)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnMCP_Up As Button
    Friend WithEvents btnMCP_Down As Button
    Friend WithEvents lblMCP_Zoom As Label
    Friend WithEvents btnMCP_Adjust As Button
    Friend WithEvents btnMCP_Refresh As Button
    Friend WithEvents btnMCP_Ceneter As Button
End Class
