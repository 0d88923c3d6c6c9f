<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCONNECTION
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCONNECTION))
        Me.tvCONNECTIONS = New System.Windows.Forms.TreeView()
        Me.lbINFO = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.txtIPADRESS = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPORT = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdCONNECT = New System.Windows.Forms.Button()
        Me.cmdSCAN = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'tvCONNECTIONS
        '
        Me.tvCONNECTIONS.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvCONNECTIONS.Location = New System.Drawing.Point(3, 18)
        Me.tvCONNECTIONS.Margin = New System.Windows.Forms.Padding(4)
        Me.tvCONNECTIONS.Name = "tvCONNECTIONS"
        Me.tvCONNECTIONS.Size = New System.Drawing.Size(341, 431)
        Me.tvCONNECTIONS.TabIndex = 38
        '
        'lbINFO
        '
        Me.lbINFO.AllowDrop = True
        Me.lbINFO.ForeColor = System.Drawing.Color.Yellow
        Me.lbINFO.Location = New System.Drawing.Point(-1, 2)
        Me.lbINFO.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbINFO.Name = "lbINFO"
        Me.lbINFO.Size = New System.Drawing.Size(185, 18)
        Me.lbINFO.TabIndex = 39
        Me.lbINFO.Text = "Available connections"
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'txtIPADRESS
        '
        Me.txtIPADRESS.Location = New System.Drawing.Point(353, 111)
        Me.txtIPADRESS.Margin = New System.Windows.Forms.Padding(4)
        Me.txtIPADRESS.Name = "txtIPADRESS"
        Me.txtIPADRESS.Size = New System.Drawing.Size(119, 22)
        Me.txtIPADRESS.TabIndex = 43
        '
        'Label4
        '
        Me.Label4.AllowDrop = True
        Me.Label4.ForeColor = System.Drawing.Color.Yellow
        Me.Label4.Location = New System.Drawing.Point(349, 94)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(117, 25)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "IP address"
        '
        'txtPORT
        '
        Me.txtPORT.Location = New System.Drawing.Point(353, 156)
        Me.txtPORT.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPORT.Name = "txtPORT"
        Me.txtPORT.Size = New System.Drawing.Size(119, 22)
        Me.txtPORT.TabIndex = 47
        '
        'Label6
        '
        Me.Label6.AllowDrop = True
        Me.Label6.ForeColor = System.Drawing.Color.Yellow
        Me.Label6.Location = New System.Drawing.Point(349, 139)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(117, 25)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "Port"
        '
        'cmdCONNECT
        '
        Me.cmdCONNECT.BackColor = System.Drawing.Color.Gray
        Me.cmdCONNECT.BackgroundImage = My.Resources.Resources.Button_Blau
        Me.cmdCONNECT.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdCONNECT.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCONNECT.FlatAppearance.BorderColor = System.Drawing.Color.DarkBlue
        Me.cmdCONNECT.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.cmdCONNECT.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCONNECT.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCONNECT.ForeColor = System.Drawing.Color.White
        Me.cmdCONNECT.Location = New System.Drawing.Point(353, 188)
        Me.cmdCONNECT.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdCONNECT.Name = "cmdCONNECT"
        Me.cmdCONNECT.Size = New System.Drawing.Size(120, 50)
        Me.cmdCONNECT.TabIndex = 46
        Me.cmdCONNECT.Text = "Direct connect IP"
        Me.cmdCONNECT.UseVisualStyleBackColor = False
        '
        'cmdSCAN
        '
        Me.cmdSCAN.BackColor = System.Drawing.Color.Gray
        Me.cmdSCAN.BackgroundImage = My.Resources.Resources.Button_Grün
        Me.cmdSCAN.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdSCAN.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdSCAN.FlatAppearance.BorderColor = System.Drawing.Color.DarkGreen
        Me.cmdSCAN.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.cmdSCAN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSCAN.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSCAN.ForeColor = System.Drawing.Color.White
        Me.cmdSCAN.Location = New System.Drawing.Point(353, 18)
        Me.cmdSCAN.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdSCAN.Name = "cmdSCAN"
        Me.cmdSCAN.Size = New System.Drawing.Size(120, 31)
        Me.cmdSCAN.TabIndex = 13
        Me.cmdSCAN.Text = "Scan connections"
        Me.cmdSCAN.UseVisualStyleBackColor = False
        '
        'frmCONNECTION
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.RoyalBlue
        Me.ClientSize = New System.Drawing.Size(484, 454)
        Me.Controls.Add(Me.txtPORT)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmdCONNECT)
        Me.Controls.Add(Me.txtIPADRESS)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tvCONNECTIONS)
        Me.Controls.Add(Me.cmdSCAN)
        Me.Controls.Add(Me.lbINFO)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCONNECTION"
        Me.Text = "Select Connection"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdSCAN As System.Windows.Forms.Button
    Friend WithEvents tvCONNECTIONS As System.Windows.Forms.TreeView
    Friend WithEvents lbINFO As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtIPADRESS As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdCONNECT As System.Windows.Forms.Button
    Friend WithEvents txtPORT As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
End Class
