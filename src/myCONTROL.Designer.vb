<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class myCONTROL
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(myCONTROL))
        Me.PANEL = New System.Windows.Forms.Panel
        Me.lbERROR = New System.Windows.Forms.Label
        Me.dcmdOFF = New System.Windows.Forms.Button
        Me.dcmdDOWN = New System.Windows.Forms.Button
        Me.dcmdUP = New System.Windows.Forms.Button
        Me.dtxtWERT = New System.Windows.Forms.TextBox
        Me.dFADER = New PerpetuumSoft.Widgets.AdvancedSlider
        Me.dcmdON = New System.Windows.Forms.Button
        Me.dlbWERT = New System.Windows.Forms.Label
        Me.dlbZUSATZ = New System.Windows.Forms.Label
        Me.tmrREFRESH = New System.Windows.Forms.Timer(Me.components)
        Me.tmrSYSTEM = New System.Windows.Forms.Timer(Me.components)
        Me.lbCONNECTION = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lbANPASSEN = New System.Windows.Forms.Label
        Me.lbUHRZEIT = New System.Windows.Forms.Label
        Me.lbConnect = New System.Windows.Forms.Label
        Me.lbONLINE = New System.Windows.Forms.Label
        Me.PANEL.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PANEL
        '
        Me.PANEL.AutoScroll = True
        Me.PANEL.BackColor = System.Drawing.Color.Black
        Me.PANEL.Controls.Add(Me.lbERROR)
        Me.PANEL.Controls.Add(Me.dcmdOFF)
        Me.PANEL.Controls.Add(Me.dcmdDOWN)
        Me.PANEL.Controls.Add(Me.dcmdUP)
        Me.PANEL.Controls.Add(Me.dtxtWERT)
        Me.PANEL.Controls.Add(Me.dFADER)
        Me.PANEL.Controls.Add(Me.dcmdON)
        Me.PANEL.Controls.Add(Me.dlbWERT)
        Me.PANEL.Controls.Add(Me.dlbZUSATZ)
        Me.PANEL.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.PANEL.Location = New System.Drawing.Point(0, 40)
        Me.PANEL.Name = "PANEL"
        Me.PANEL.Size = New System.Drawing.Size(421, 600)
        Me.PANEL.TabIndex = 4
        '
        'lbERROR
        '
        Me.lbERROR.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbERROR.ForeColor = System.Drawing.Color.Red
        Me.lbERROR.Location = New System.Drawing.Point(3, 406)
        Me.lbERROR.Name = "lbERROR"
        Me.lbERROR.Size = New System.Drawing.Size(410, 79)
        Me.lbERROR.TabIndex = 11
        Me.lbERROR.Text = "lbERROR"
        Me.lbERROR.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbERROR.Visible = False
        '
        'dcmdOFF
        '
        Me.dcmdOFF.BackColor = System.Drawing.Color.Gray
        Me.dcmdOFF.BackgroundImage = My.Resources.Resources.Button_Rot1
        Me.dcmdOFF.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.dcmdOFF.FlatAppearance.BorderColor = System.Drawing.Color.DarkRed
        Me.dcmdOFF.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dcmdOFF.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dcmdOFF.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.dcmdOFF.Location = New System.Drawing.Point(312, 69)
        Me.dcmdOFF.Name = "dcmdOFF"
        Me.dcmdOFF.Size = New System.Drawing.Size(71, 28)
        Me.dcmdOFF.TabIndex = 10
        Me.dcmdOFF.Text = "Aus"
        Me.dcmdOFF.UseVisualStyleBackColor = False
        '
        'dcmdDOWN
        '
        Me.dcmdDOWN.BackColor = System.Drawing.Color.Gray
        Me.dcmdDOWN.BackgroundImage = My.Resources.Resources.Button_Blau_RUND_DOWN1
        Me.dcmdDOWN.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.dcmdDOWN.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
        Me.dcmdDOWN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dcmdDOWN.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.dcmdDOWN.Location = New System.Drawing.Point(190, 65)
        Me.dcmdDOWN.Name = "dcmdDOWN"
        Me.dcmdDOWN.Size = New System.Drawing.Size(60, 35)
        Me.dcmdDOWN.TabIndex = 9
        Me.dcmdDOWN.UseVisualStyleBackColor = False
        '
        'dcmdUP
        '
        Me.dcmdUP.BackColor = System.Drawing.Color.Gray
        Me.dcmdUP.BackgroundImage = My.Resources.Resources.Button_Blau_RUND_UP
        Me.dcmdUP.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.dcmdUP.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
        Me.dcmdUP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dcmdUP.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.dcmdUP.Location = New System.Drawing.Point(251, 65)
        Me.dcmdUP.Name = "dcmdUP"
        Me.dcmdUP.Size = New System.Drawing.Size(60, 35)
        Me.dcmdUP.TabIndex = 8
        Me.dcmdUP.UseVisualStyleBackColor = False
        '
        'dtxtWERT
        '
        Me.dtxtWERT.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtxtWERT.Location = New System.Drawing.Point(221, 117)
        Me.dtxtWERT.Name = "dtxtWERT"
        Me.dtxtWERT.Size = New System.Drawing.Size(85, 26)
        Me.dtxtWERT.TabIndex = 5
        Me.dtxtWERT.Text = "00:00:00"
        Me.dtxtWERT.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'dFADER
        '
        Me.dFADER.BackColor = System.Drawing.Color.Black
        Me.dFADER.Bevel.Style = CType(0, PerpetuumSoft.Widgets.BevelStyle)
        Me.dFADER.ForeColor = System.Drawing.Color.RoyalBlue
        Me.dFADER.Labels = New String(-1) {}
        Me.dFADER.Location = New System.Drawing.Point(104, 3)
        Me.dFADER.Maximum = 255
        Me.dFADER.Name = "dFADER"
        Me.dFADER.Size = New System.Drawing.Size(279, 47)
        Me.dFADER.SliderHotImage = My.Resources.Resources.Fader_Knopf_weiss_hor_Klein1
        Me.dFADER.SliderImage = My.Resources.Resources.Fader_Knopf_weiss_hor_Klein1
        Me.dFADER.SliderSize = New System.Drawing.Size(20, 20)
        Me.dFADER.SliderStyle = CType(2, PerpetuumSoft.Widgets.SliderStyle)
        Me.dFADER.StringRegKey = "{REGISTRATION-KEY-PLACEHOLDER}"
        Me.dFADER.TabIndex = 3
        Me.dFADER.Text = "AdvancedSlider1"
        Me.dFADER.TicksPosition = CType(4, PerpetuumSoft.Widgets.SliderElementsPosition)
        '
        'dcmdON
        '
        Me.dcmdON.BackColor = System.Drawing.Color.Gray
        Me.dcmdON.BackgroundImage = My.Resources.Resources.Button_Blau
        Me.dcmdON.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.dcmdON.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
        Me.dcmdON.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dcmdON.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.dcmdON.Location = New System.Drawing.Point(104, 65)
        Me.dcmdON.Margin = New System.Windows.Forms.Padding(1)
        Me.dcmdON.Name = "dcmdON"
        Me.dcmdON.Size = New System.Drawing.Size(85, 35)
        Me.dcmdON.TabIndex = 4
        Me.dcmdON.Text = "Button1"
        Me.dcmdON.UseVisualStyleBackColor = False
        '
        'dlbWERT
        '
        Me.dlbWERT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dlbWERT.ForeColor = System.Drawing.Color.Yellow
        Me.dlbWERT.Location = New System.Drawing.Point(101, 159)
        Me.dlbWERT.Name = "dlbWERT"
        Me.dlbWERT.Size = New System.Drawing.Size(135, 24)
        Me.dlbWERT.TabIndex = 2
        Me.dlbWERT.Text = "lbWERT"
        Me.dlbWERT.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dlbZUSATZ
        '
        Me.dlbZUSATZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dlbZUSATZ.ForeColor = System.Drawing.Color.White
        Me.dlbZUSATZ.Location = New System.Drawing.Point(4, 9)
        Me.dlbZUSATZ.Name = "dlbZUSATZ"
        Me.dlbZUSATZ.Size = New System.Drawing.Size(94, 41)
        Me.dlbZUSATZ.TabIndex = 1
        Me.dlbZUSATZ.Text = "lbZUSATZ ein langer Text als Bezeichner"
        Me.dlbZUSATZ.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrREFRESH
        '
        Me.tmrREFRESH.Interval = 250
        '
        'tmrSYSTEM
        '
        Me.tmrSYSTEM.Interval = 250
        '
        'lbCONNECTION
        '
        Me.lbCONNECTION.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbCONNECTION.AutoSize = True
        Me.lbCONNECTION.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lbCONNECTION.Location = New System.Drawing.Point(4, 643)
        Me.lbCONNECTION.Name = "lbCONNECTION"
        Me.lbCONNECTION.Size = New System.Drawing.Size(61, 13)
        Me.lbCONNECTION.TabIndex = 6
        Me.lbCONNECTION.Text = "Connection"
        '
        'Panel1
        '
        Me.Panel1.BackgroundImage = My.Resources.Resources.Hintergrund_PANEL
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel1.Controls.Add(Me.lbANPASSEN)
        Me.Panel1.Controls.Add(Me.lbUHRZEIT)
        Me.Panel1.Controls.Add(Me.lbConnect)
        Me.Panel1.Controls.Add(Me.lbONLINE)
        Me.Panel1.Location = New System.Drawing.Point(0, 1)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(424, 39)
        Me.Panel1.TabIndex = 7
        '
        'lbANPASSEN
        '
        Me.lbANPASSEN.BackColor = System.Drawing.Color.Transparent
        Me.lbANPASSEN.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbANPASSEN.ForeColor = System.Drawing.Color.White
        Me.lbANPASSEN.Location = New System.Drawing.Point(207, 1)
        Me.lbANPASSEN.Name = "lbANPASSEN"
        Me.lbANPASSEN.Size = New System.Drawing.Size(101, 35)
        Me.lbANPASSEN.TabIndex = 7
        Me.lbANPASSEN.Text = "Anpassen"
        Me.lbANPASSEN.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbUHRZEIT
        '
        Me.lbUHRZEIT.BackColor = System.Drawing.Color.Transparent
        Me.lbUHRZEIT.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbUHRZEIT.ForeColor = System.Drawing.Color.White
        Me.lbUHRZEIT.Location = New System.Drawing.Point(111, 1)
        Me.lbUHRZEIT.Name = "lbUHRZEIT"
        Me.lbUHRZEIT.Size = New System.Drawing.Size(90, 35)
        Me.lbUHRZEIT.TabIndex = 6
        Me.lbUHRZEIT.Text = "Uhrzeit einstellen"
        Me.lbUHRZEIT.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbConnect
        '
        Me.lbConnect.BackColor = System.Drawing.Color.Transparent
        Me.lbConnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbConnect.ForeColor = System.Drawing.Color.White
        Me.lbConnect.Location = New System.Drawing.Point(3, 1)
        Me.lbConnect.Name = "lbConnect"
        Me.lbConnect.Size = New System.Drawing.Size(90, 35)
        Me.lbConnect.TabIndex = 3
        Me.lbConnect.Text = "Verbinden"
        Me.lbConnect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbONLINE
        '
        Me.lbONLINE.BackColor = System.Drawing.Color.Transparent
        Me.lbONLINE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbONLINE.ForeColor = System.Drawing.Color.LimeGreen
        Me.lbONLINE.Location = New System.Drawing.Point(314, 0)
        Me.lbONLINE.Name = "lbONLINE"
        Me.lbONLINE.Size = New System.Drawing.Size(99, 35)
        Me.lbONLINE.TabIndex = 1
        Me.lbONLINE.Text = "Online"
        Me.lbONLINE.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'myCONTROL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(423, 658)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lbCONNECTION)
        Me.Controls.Add(Me.PANEL)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "myCONTROL"
        Me.Text = "myCONTROL V.1.5"
        Me.PANEL.ResumeLayout(False)
        Me.PANEL.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbONLINE As System.Windows.Forms.Label
    Friend WithEvents lbConnect As System.Windows.Forms.Label
    Friend WithEvents PANEL As System.Windows.Forms.Panel
    Friend WithEvents tmrREFRESH As System.Windows.Forms.Timer
    Friend WithEvents dlbZUSATZ As System.Windows.Forms.Label
    Friend WithEvents dlbWERT As System.Windows.Forms.Label
    Friend WithEvents dcmdON As System.Windows.Forms.Button
    Friend WithEvents dFADER As PerpetuumSoft.Widgets.AdvancedSlider
    Friend WithEvents tmrSYSTEM As System.Windows.Forms.Timer
    Friend WithEvents lbCONNECTION As System.Windows.Forms.Label
    Friend WithEvents dtxtWERT As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbUHRZEIT As System.Windows.Forms.Label
    Friend WithEvents dcmdUP As System.Windows.Forms.Button
    Friend WithEvents dcmdOFF As System.Windows.Forms.Button
    Friend WithEvents dcmdDOWN As System.Windows.Forms.Button
    Friend WithEvents lbERROR As System.Windows.Forms.Label
    Friend WithEvents lbANPASSEN As System.Windows.Forms.Label

End Class
