' Builds a control screen for the elements listed in DMXfaceCONTENT.ELEMENT and keeps it in step
' with the shared DMXface state. CREATE_SCREEN lays out one row per element by copying style from
' hidden template controls (dFADER, dlbWERT, dcmdON and the others). Once content is loaded,
' tmrREFRESH rebuilds the rows whenever SCREENupTOdate is False and then copies channel, port and
' trigger values into them on each tick. Clicks and fader moves find their row through the
' control's Name, which holds the row index, and then change DMXface values or queue outputs on
' DMXface.SENDstack. tmrSYSTEM counts idle and error time and shows the connection state, and
' dragging on PANEL scrolls it by hand.
Imports PerpetuumSoft
Imports PerpetuumSoft.Widgets

''' <summary>
''' Owns the generated row controls. It reads and writes the module-level DMXface, DMXfaceCONTENT
''' and CONNdata objects rather than holding its own copy of the device data.
''' </summary>
Public Class myCONTROL

    ''' <summary>
    ''' These eight arrays run in parallel and are indexed by position in DMXfaceCONTENT.ELEMENT. A
    ''' slot stays Nothing when that element type creates no such control; for example, a SCENE row
    ''' fills cmdON, and fills cmdOFF only for CALL_AND_SAVE.
    ''' </summary>
    Private lbZUSATZ() As Label
    Private ctrlFADER() As dFADERhorizontal
    Private lbWERT() As Label
    Private txtWERT() As TextBox
    Private cmdOFF() As Button
    Private cmdUP() As Button
    Private cmdDOWN() As Button
    Private cmdON() As Button

    ''' <summary>
    ''' False makes the next tmrREFRESH tick call CREATE_SCREEN. It is set True only at the end of a
    ''' complete build and cleared again by NEWconnectionAVAILABLE.
    ''' </summary>
    Private SCREENupTOdate As Boolean = False

    Private colorON As System.Drawing.Color = System.Drawing.Color.LimeGreen
    Private colorOFF As System.Drawing.Color = System.Drawing.Color.Gray
    Private colorNON As System.Drawing.Color = System.Drawing.Color.Gray

    ''' <summary>
    ''' Created on first use in lbConnect_Click. It is declared WithEvents so that its
    ''' NEWconnectionSELECTED event reaches NEWconnectionAVAILABLE.
    ''' </summary>
    Private WithEvents frmCONNECT As frmCONNECTION
    ''' <summary>
    ''' Set in the Shown handler; FORM_ANPASSEN does nothing until it is True.
    ''' </summary>
    Private isSHOWN As Boolean = False

    ''' <summary>
    ''' True only between MouseDown and MouseUp on PANEL. MOUSEdownPOINT is overwritten on every
    ''' move, so each move scrolls by the distance since the previous move, not since the press.
    ''' </summary>
    Private SCROLLON As Boolean = False
    Private MOUSEdownPOINT As Drawing.Point
    Private MOUSEupPOINT As Drawing.Point
    Private MOUSEdragPOINT As Drawing.Point

    ''' <summary>
    ''' Runs once when the form loads. It fits the window to the primary screen, hides the templates
    ''' and starts both timers.
    ''' </summary>
    Private Sub myCONTROL_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only shrinks the form. PANEL is kept 90 px shorter than the form, the same margin
        ' FORM_ANPASSEN uses.
        If Me.Height > Screen.AllScreens(0).WorkingArea.Height Then '<=== grössere Auflösung als Fenster-Grösse
            Me.Height = Screen.AllScreens(0).WorkingArea.Height
            PANEL.Height = Me.Height - 90
        End If

        INIT_COMMUNICATION()

        ' The design-time templates stay hidden on the form; CREATE_SCREEN only reads their size,
        ' font, colours, images and positions.
        dFADER.Visible = False
        dlbZUSATZ.Visible = False
        dlbWERT.Visible = False
        tmrREFRESH.Enabled = True
        dtxtWERT.Visible = False
        tmrSYSTEM.Enabled = True

        dcmdOFF.Visible = False
        dcmdDOWN.Visible = False
        dcmdUP.Visible = False
        dcmdON.Visible = False

        ' Double buffering cuts flicker while the refresh timer rewrites images and texts on many
        ' controls.
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Needs CONTENTloaded to be True. It removes any earlier rows first, so a rebuild after a
    ''' reconnect does not stack new controls on top of the old ones.
    ''' </summary>
    Private Sub CREATE_SCREEN()
        If DMXfaceCONTENT.CONTENTloaded = False Then Exit Sub
        REMOVE_ELEMENTS()
        ' With no usable content it shows the error text and returns before SCREENupTOdate is set.
        ' Every refresh tick therefore tries again, until elements arrive.
        If DMXfaceCONTENT.IS_AVAILABLE = False Or DMXfaceCONTENT.ELEMENT.Count = 0 Then
            lbERROR.Location = New Point(0, 3)
            lbERROR.Visible = True
            lbERROR.Text = "Es gibt keine für myCONTROL freigegebenen Inhalte auf der Steuerung " & DMXfaceCONTENT.BUS_NAME
            Exit Sub
        Else
            lbERROR.Visible = False
        End If
        ' Reset here and then raised to the highest ELEM_NR among the DMX_CHANNEL rows; channel
        ' rows 3, 12 and 7 leave it at 12.
        DMXface.SENDstack.lastUSEDdmx = 0
        Dim I As Integer
        ' Every array gets one slot per element; with 5 elements the indices run 0..4.
        Dim MAXindex1 As Integer = DMXfaceCONTENT.ELEMENT.Count - 1
        ReDim lbZUSATZ(MAXindex1)
        ReDim lbWERT(MAXindex1)
        ReDim ctrlFADER(MAXindex1)
        ReDim txtWERT(MAXindex1)
        ReDim cmdON(MAXindex1)
        ReDim cmdOFF(MAXindex1)
        ReDim cmdUP(MAXindex1)
        ReDim cmdDOWN(MAXindex1)
        Dim YOFFST As Integer = 50
        For I = 0 To DMXfaceCONTENT.ELEMENT.Count - 1
            lbZUSATZ(I) = New Label
            lbZUSATZ(I).Parent = PANEL
            PANEL.Controls.Add(lbZUSATZ(I))
            With lbZUSATZ(I)
                .Font = dlbZUSATZ.Font
                .Size = dlbZUSATZ.Size
                .AutoSize = dlbZUSATZ.AutoSize
                ' The row index stored as text. The click and ValueChanged handlers turn it back
                ' into the index with Val(sender.Name), so every control in a row carries the same
                ' Name.
                .Name = I.ToString
                .BackColor = dlbZUSATZ.BackColor
                .ForeColor = dlbZUSATZ.ForeColor
                .Location = New System.Drawing.Point(dlbZUSATZ.Location.X, I * YOFFST + 15)
                .TextAlign = dlbZUSATZ.TextAlign
                .Visible = True
                ' .Text is passed to a ByRef parameter. VB copies the property in and writes the
                ' changed value back, so the label receives the cleaned-up name.
                getELEMENTtext(I, .Text)
            End With

            ' The element type decides which controls the row gets; the display mode is applied
            ' later by tmrREFRESH for most types.
            Select Case DMXfaceCONTENT.ELEMENT(I).ELEM_TYPE
                Case _ELEMENT_TYPES.DMX_CHANNEL
                    ' Keeps the running maximum of channel numbers used on this screen.
                    If DMXface.SENDstack.lastUSEDdmx < DMXfaceCONTENT.ELEMENT(I).ELEM_NR Then DMXface.SENDstack.lastUSEDdmx = DMXfaceCONTENT.ELEMENT(I).ELEM_NR
                    ctrlFADER(I) = New dFADERhorizontal(I)
                    PANEL.Controls.Add(ctrlFADER(I))
                    With ctrlFADER(I)
                        .Size = dFADER.Size
                        .BackColor = dFADER.BackColor
                        .ForeColor = dFADER.ForeColor
                        .Location = New System.Drawing.Point(dFADER.Location.X, I * YOFFST + 10)
                        .Name = I.ToString
                        .SliderHotImage = dFADER.SliderHotImage
                        .SliderImage = dFADER.SliderImage
                        .SliderStyle = CType(2, PerpetuumSoft.Widgets.SliderStyle)
                        .Maximum = dFADER.Maximum
                        .Minimum = dFADER.Minimum
                        .BarIndent = 30
                        ' Generated faders share the handler of the template dFADER; the handler
                        ' tells them apart by Name.
                        AddHandler .ValueChanged, AddressOf dFADER_ValueChanged
                    End With

                    ' A DMX channel row always gets a fader, a value label and four buttons.
                    ' tmrREFRESH hides the ones its ELEM_DISP mode does not use, so switching
                    ' modes needs no rebuild.
                    lbWERT(I) = New Label
                    lbWERT(I).Parent = PANEL
                    PANEL.Controls.Add(lbWERT(I))
                    With lbWERT(I)
                        .Font = dlbWERT.Font
                        .Size = dlbWERT.Size
                        .AutoSize = dlbWERT.AutoSize
                        .BackColor = dlbWERT.BackColor
                        .ForeColor = dlbWERT.ForeColor
                        .Name = I.ToString
                        .Location = New System.Drawing.Point(dlbWERT.Location.X, I * YOFFST + 23)
                        .Visible = True
                        .TextAlign = dlbWERT.TextAlign
                        .Text = ""
                    End With

                    cmdOFF(I) = New Button
                    PANEL.Controls.Add(cmdOFF(I))
                    With cmdOFF(I)
                        .Size = New Size(dcmdOFF.Size.Width, dcmdON.Size.Height)
                        .FlatStyle = dcmdOFF.FlatStyle
                        .FlatAppearance.BorderSize = dcmdOFF.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdOFF.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .BackgroundImage = dcmdOFF.BackgroundImage
                        .Text = dcmdOFF.Text
                        .Font = dcmdOFF.Font
                        .BackColor = dcmdOFF.BackColor
                        .ForeColor = dcmdOFF.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdOFF.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdOFF_Click
                    End With

                    cmdON(I) = New Button
                    PANEL.Controls.Add(cmdON(I))
                    With cmdON(I)
                        .Size = dcmdON.Size
                        .FlatStyle = dcmdON.FlatStyle
                        .FlatAppearance.BorderSize = dcmdON.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdON.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .BackgroundImage = dcmdON.BackgroundImage
                        .Text = dcmdON.Text
                        .Font = dcmdON.Font
                        .BackColor = dcmdON.BackColor
                        .ForeColor = dcmdON.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdON.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdON_Click
                    End With

                    cmdUP(I) = New Button
                    PANEL.Controls.Add(cmdUP(I))
                    With cmdUP(I)
                        .Size = dcmdUP.Size
                        .FlatStyle = dcmdUP.FlatStyle
                        .FlatAppearance.BorderSize = dcmdUP.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdUP.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .BackgroundImage = dcmdUP.BackgroundImage
                        .Text = dcmdUP.Text
                        .Font = dcmdUP.Font
                        .BackColor = dcmdUP.BackColor
                        .ForeColor = dcmdUP.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdUP.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdUP_Click
                    End With

                    cmdDOWN(I) = New Button
                    PANEL.Controls.Add(cmdDOWN(I))
                    With cmdDOWN(I)
                        .Size = dcmdDOWN.Size
                        .FlatStyle = dcmdDOWN.FlatStyle
                        .FlatAppearance.BorderSize = dcmdDOWN.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdDOWN.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .BackgroundImage = dcmdDOWN.BackgroundImage
                        .Text = dcmdDOWN.Text
                        .Font = dcmdDOWN.Font
                        .BackColor = dcmdDOWN.BackColor
                        .ForeColor = dcmdDOWN.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdDOWN.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdDOWN_Click
                    End With

                ' PROGRAM and OUTPORT rows get a single button; its image and caption are set
                ' below by type, and tmrREFRESH later overwrites them for OUTPORT.
                Case _ELEMENT_TYPES.PROGRAM, _ELEMENT_TYPES.OUTPORT
                    cmdON(I) = New Button
                    PANEL.Controls.Add(cmdON(I))
                    With cmdON(I)
                        .Size = dcmdON.Size
                        .FlatStyle = dcmdON.FlatStyle
                        .FlatAppearance.BorderSize = dcmdON.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdON.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Font = dcmdON.Font
                        .BackColor = dcmdON.BackColor
                        .ForeColor = dcmdON.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdON.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdON_Click
                    End With
                    Select Case DMXfaceCONTENT.ELEMENT(I).ELEM_TYPE
                        Case _ELEMENT_TYPES.PROGRAM
                            cmdON(I).BackgroundImage = My.Resources.Button_Gelb
                            cmdON(I).Text = "Ausführen"
                        Case _ELEMENT_TYPES.OUTPORT
                            cmdON(I).Text = "Schalten"
                            cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                    End Select
                ' A scene row always has a call button; the second "Speichern" button, wired to
                ' dcmdOFF_Click, exists only for CALL_AND_SAVE.
                Case _ELEMENT_TYPES.SCENE
                    cmdON(I) = New Button
                    PANEL.Controls.Add(cmdON(I))
                    With cmdON(I)
                        .Size = dcmdON.Size
                        .FlatStyle = dcmdON.FlatStyle
                        .FlatAppearance.BorderSize = dcmdON.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdON.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Font = dcmdON.Font
                        .BackColor = dcmdON.BackColor
                        .ForeColor = dcmdON.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdON.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdON_Click
                        .BackgroundImage = My.Resources.Button_Blau
                        .Text = "Abruf"
                    End With
                    If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.CALL_AND_SAVE Then
                        cmdOFF(I) = New Button
                        PANEL.Controls.Add(cmdOFF(I))
                        With cmdOFF(I)
                            .Size = dcmdOFF.Size
                            .FlatStyle = dcmdOFF.FlatStyle
                            .FlatAppearance.BorderSize = dcmdOFF.FlatAppearance.BorderSize
                            .FlatAppearance.BorderColor = dcmdOFF.FlatAppearance.BorderColor
                            .BackgroundImageLayout = ImageLayout.Stretch
                            .BackgroundImage = dcmdOFF.BackgroundImage
                            .Text = "Speichern"
                            .Font = dcmdOFF.Font
                            .BackColor = dcmdOFF.BackColor
                            .ForeColor = dcmdOFF.ForeColor
                            .Name = I.ToString
                            .Location = New Point(dcmdOFF.Location.X, I * YOFFST + 24)
                            AddHandler .Click, AddressOf dcmdOFF_Click
                        End With
                    End If
                ' An input row has a button for digital state and a label for an analog value;
                ' tmrREFRESH hides whichever one its display mode does not use.
                Case _ELEMENT_TYPES.INPORT
                    cmdON(I) = New Button
                    PANEL.Controls.Add(cmdON(I))
                    With cmdON(I)
                        .Size = dcmdON.Size
                        .FlatStyle = dcmdON.FlatStyle
                        .FlatAppearance.BorderSize = dcmdON.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdON.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Font = dcmdON.Font
                        .BackColor = dcmdON.BackColor
                        .ForeColor = dcmdON.ForeColor
                        .Name = I.ToString
                        .Location = New Point(dcmdON.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdON_Click
                        .Text = ""
                        .BackgroundImage = My.Resources.Button_Blau_off_blau
                    End With


                    lbWERT(I) = New Label
                    lbWERT(I).Parent = PANEL
                    PANEL.Controls.Add(lbWERT(I))
                    With lbWERT(I)
                        .Font = dlbWERT.Font
                        .Size = dlbWERT.Size
                        .AutoSize = dlbWERT.AutoSize
                        .BackColor = dlbWERT.BackColor
                        .ForeColor = dlbWERT.ForeColor
                        .Name = I.ToString
                        .Location = New System.Drawing.Point(dlbWERT.Location.X, I * YOFFST + 25)
                        .Visible = True
                        .TextAlign = dlbWERT.TextAlign
                        .Text = ""
                    End With

                ' A trigger row gets a button. With ADJUST_TIME it also gets a text box prefilled
                ' from the trigger's tmrTIME and a save button.
                Case _ELEMENT_TYPES.TRIGGER
                    cmdON(I) = New Button
                    PANEL.Controls.Add(cmdON(I))
                    With cmdON(I)
                        .FlatStyle = dcmdON.FlatStyle
                        .FlatAppearance.BorderSize = dcmdON.FlatAppearance.BorderSize
                        .FlatAppearance.BorderColor = dcmdON.FlatAppearance.BorderColor
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Font = dcmdON.Font
                        .BackColor = dcmdON.BackColor
                        .ForeColor = dcmdON.ForeColor
                        .Name = I.ToString
                        .Size = dcmdON.Size
                        .BackColor = colorOFF
                        .Text = "Abrufen"
                        .BackgroundImage = My.Resources.Button_Blau
                        .Location = New Point(dcmdON.Location.X, I * YOFFST + 20)
                        AddHandler .Click, AddressOf dcmdON_Click
                    End With
                    If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.ADJUST_TIME Then
                        txtWERT(I) = New TextBox
                        PANEL.Controls.Add(txtWERT(I))
                        With txtWERT(I)
                            .Size = dtxtWERT.Size
                            .Font = dtxtWERT.Font
                            .TextAlign = dtxtWERT.TextAlign
                            .BackColor = dtxtWERT.BackColor
                            .ForeColor = dtxtWERT.ForeColor
                            .Name = I.ToString
                            ' ELEM_NR counts from 1, so element number 1 reads DMXface.TRIGGER(0).
                            .Text = DMXface.TRIGGER(DMXfaceCONTENT.ELEMENT(I).ELEM_NR - 1).TIMER.tmrTIME
                            .Location = New Point(dtxtWERT.Location.X, I * YOFFST + 25)
                        End With

                        cmdOFF(I) = New Button
                        PANEL.Controls.Add(cmdOFF(I))
                        With cmdOFF(I)
                            .Size = dcmdOFF.Size
                            .FlatStyle = dcmdOFF.FlatStyle
                            .FlatAppearance.BorderSize = dcmdOFF.FlatAppearance.BorderSize
                            .FlatAppearance.BorderColor = dcmdOFF.FlatAppearance.BorderColor
                            .BackgroundImageLayout = ImageLayout.Stretch
                            .BackgroundImage = dcmdOFF.BackgroundImage
                            .Text = "Speichern"
                            .Font = dcmdOFF.Font
                            .BackColor = dcmdOFF.BackColor
                            .ForeColor = dcmdOFF.ForeColor
                            .Name = I.ToString
                            .Location = New Point(dcmdOFF.Location.X, I * YOFFST + 24)
                            AddHandler .Click, AddressOf dcmdOFF_Click
                        End With
                    End If

            End Select
        Next

        ' Reached only after all rows exist, which stops further rebuilds until something clears
        ' the flag.
        SCREENupTOdate = True
    End Sub

    ''' <summary>
    ''' Shows the device name and port on every tick. Past that it works only when content is
    ''' loaded: it builds the screen if needed and copies current values into each row.
    ''' </summary>
    Private Sub tmrREFRESH_Tick(sender As Object, e As EventArgs) Handles tmrREFRESH.Tick
        lbCONNECTION.Text = DMXface.Name & "  " & CONNdata.COMMchannel.genPORTNAME(False)
        If DMXfaceCONTENT.CONTENTloaded = False Then Exit Sub
        If SCREENupTOdate = False Then CREATE_SCREEN()
        ' lbZUSATZ stays Nothing until a build has sized the arrays, for example while the error
        ' text is shown.
        If IsNothing(lbZUSATZ) = True Then Exit Sub
        ' Any exception in this pass is swallowed. The rows after the failing one keep their old
        ' state until a later tick gets through.
        Try
            Dim I As Integer

            ' lbZUSATZ has one slot per element, so its count bounds all the parallel arrays.
            For I = 0 To lbZUSATZ.Count - 1
                ' ELEM_NR is 1-based; each lookup below subtracts one for DMX_Channels, INPORT,
                ' OUTPORT and TRIGGER.
                Dim ELEMnr As Integer = DMXfaceCONTENT.ELEMENT(I).ELEM_NR

                Select Case DMXfaceCONTENT.ELEMENT(I).ELEM_TYPE
                    Case _ELEMENT_TYPES.DMX_CHANNEL
                        Select Case DMXfaceCONTENT.ELEMENT(I).ELEM_DISP
                            ' FADER mode hides the other controls once, keying on whether lbWERT
                            ' is still visible.
                            Case _ELEMENT_DISPLAY.FADER
                                If lbWERT(I).Visible = True Then
                                    lbWERT(I).Visible = False
                                    cmdOFF(I).Visible = False
                                    cmdON(I).Visible = False
                                    cmdUP(I).Visible = False
                                    cmdDOWN(I).Visible = False
                                End If
                                ' The flag is set before the value is changed from code.
                                ' dFADER_ValueChanged sees it, clears it and skips sending, so a
                                ' value read from the device is not queued back to it.
                                If ctrlFADER(I).Value <> DMXface.DMX_Channels(ELEMnr - 1).VALUE Then
                                    ctrlFADER(I).wasSENTtoVALUE = True
                                    ctrlFADER(I).Value = DMXface.DMX_Channels(ELEMnr - 1).VALUE
                                End If

                                ' A plugin supplies the fader range from TABELLE(0).WERT and
                                ' TABELLE(4).WERT and a text for the value; without a plugin the
                                ' range is 0..255 and the raw number is shown.
                                If IsNothing(DMXface.DMX_Channels(ELEMnr - 1).PLUGIN) = False Then
                                    ctrlFADER(I).Minimum = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.TABELLE(0).WERT
                                    ctrlFADER(I).Maximum = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.TABELLE(4).WERT
                                    ctrlFADER(I).Text = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.getTEXTfromVALUE(DMXface.DMX_Channels(ELEMnr - 1).VALUE)
                                Else
                                    ctrlFADER(I).Minimum = 0
                                    ctrlFADER(I).Maximum = 255
                                    ctrlFADER(I).Text = "Wert:" & DMXface.DMX_Channels(ELEMnr - 1).VALUE
                                End If

                            ' Status-only mode. The channel counts as on when its value is above
                            ' limitOFF; with a plugin whose TABELLE(0).WERT is 10, a value of 10
                            ' shows "Abgeschaltet" and 11 shows "Eingeschaltet".
                            Case _ELEMENT_DISPLAY.DISPLAY_OFF_ON
                                If ctrlFADER(I).Visible = True Then
                                    ctrlFADER(I).Visible = False
                                    lbWERT(I).Visible = False
                                    cmdOFF(I).Visible = False
                                    cmdUP(I).Visible = False
                                    cmdDOWN(I).Visible = False
                                End If
                                Dim limitOFF As Integer = 0
                                If IsNothing(DMXface.DMX_Channels(ELEMnr - 1).PLUGIN) = False Then limitOFF = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.TABELLE(0).WERT
                                If DMXface.DMX_Channels(ELEMnr - 1).VALUE > limitOFF Then
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                    cmdON(I).Text = "Eingeschaltet"
                                Else
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                    cmdON(I).Text = "Abgeschaltet"
                                End If
                            ' Same on/off test, but the caption names the action a click will take
                            ' ("Abschalten" while on) instead of the state, which matches the
                            ' toggle in dcmdON_Click.
                            Case _ELEMENT_DISPLAY.OFF_ON
                                ctrlFADER(I).Visible = False
                                lbWERT(I).Visible = False
                                cmdOFF(I).Visible = False
                                cmdUP(I).Visible = False
                                cmdDOWN(I).Visible = False
                                Dim limitOFF As Integer = 0
                                If IsNothing(DMXface.DMX_Channels(ELEMnr - 1).PLUGIN) = False Then limitOFF = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.TABELLE(0).WERT
                                If DMXface.DMX_Channels(ELEMnr - 1).VALUE > limitOFF Then
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                    cmdON(I).Text = "Abschalten"
                                Else
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                    cmdON(I).Text = "Einschalten"
                                End If
                            ' Only the value label stays visible; it shows the plugin text if the
                            ' channel has a plugin.
                            Case _ELEMENT_DISPLAY.DISPLAY_VALUE
                                ctrlFADER(I).Visible = False
                                cmdOFF(I).Visible = False
                                cmdON(I).Visible = False
                                cmdUP(I).Visible = False
                                cmdDOWN(I).Visible = False
                                If IsNothing(DMXface.DMX_Channels(ELEMnr - 1).PLUGIN) = True Then
                                    lbWERT(I).Text = "Wert: " & DMXface.DMX_Channels(ELEMnr - 1).VALUE
                                Else
                                    lbWERT(I).Text = "Wert: " & DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.getTEXTfromVALUE(DMXface.DMX_Channels(ELEMnr - 1).VALUE)
                                End If

                            ' All four buttons stay visible. Only cmdON's image follows the on/off
                            ' state; its caption stays fixed, because in this mode dcmdON_Click
                            ' always sends the upper limit.
                            Case _ELEMENT_DISPLAY.OFF_ON_PLUS_MINUS
                                ctrlFADER(I).Visible = False
                                lbWERT(I).Visible = False
                                cmdOFF(I).Visible = True
                                cmdON(I).Visible = True
                                cmdUP(I).Visible = True
                                cmdDOWN(I).Visible = True
                                Dim limitOFF As Integer = 0
                                If IsNothing(DMXface.DMX_Channels(ELEMnr - 1).PLUGIN) = False Then limitOFF = DMXface.DMX_Channels(ELEMnr - 1).PLUGIN.TABELLE(0).WERT
                                cmdON(I).Text = "Einschalten"
                                If DMXface.DMX_Channels(ELEMnr - 1).VALUE > limitOFF Then
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                Else
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                End If
                        End Select
                    Case _ELEMENT_TYPES.INPORT
                        ' Element numbers from 25 up read DMXface.BUSINPORT with an offset of 25,
                        ' so 25 reads BUSINPORT(0) and 30 reads BUSINPORT(5); lower numbers read
                        ' INPORT(ELEMnr - 1).
                        If ELEMnr >= 25 Then
                            If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.DISPLAY_OFF_ON Then
                                lbWERT(I).Visible = False
                                If DMXface.BUSINPORT(ELEMnr - 25).DIGITAL > 0 Then
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                    cmdON(I).Text = "Eingeschaltet"
                                Else
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                    cmdON(I).Text = "Abgeschaltet"
                                End If
                            Else
                                ' For an analog bus input the button is hidden and the label moves
                                ' to the button's X position, taking its place in the row.
                                cmdON(I).Visible = False
                                lbWERT(I).Location = New Point(cmdON(I).Location.X, lbWERT(I).Location.Y)

                                If IsNothing(DMXface.BUSINPORT(ELEMnr - 25).PLUGIN) = True Then
                                    lbWERT(I).Text = DMXface.BUSINPORT(ELEMnr - 25).ANALOG
                                Else
                                    lbWERT(I).Text = DMXface.BUSINPORT(ELEMnr - 25).PLUGIN.getTEXTfromVALUE(DMXface.BUSINPORT(ELEMnr - 25).ANALOG)
                                End If
                            End If

                        Else
                            If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.DISPLAY_OFF_ON Then
                                lbWERT(I).Visible = False
                                If DMXface.INPORT(ELEMnr - 1).DIGITAL > 0 Then
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                    cmdON(I).Text = "Eingeschaltet"
                                Else
                                    cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                    cmdON(I).Text = "Abgeschaltet"
                                End If
                            Else
                                cmdON(I).Visible = False
                                If IsNothing(DMXface.INPORT(ELEMnr - 1).PLUGIN) = True Then
                                    lbWERT(I).Text = DMXface.INPORT(ELEMnr - 1).ANALOG.ToString
                                Else
                                    lbWERT(I).Text = DMXface.INPORT(ELEMnr - 1).PLUGIN.getTEXTfromVALUE(DMXface.INPORT(ELEMnr - 1).ANALOG)
                                End If
                            End If
                        End If

                    ' A DIGITAL value above zero counts as on. DISPLAY_OFF_ON captions name the
                    ' state; other modes name the action a click would take.
                    Case _ELEMENT_TYPES.OUTPORT
                        If DMXface.OUTPORT(ELEMnr - 1).DIGITAL > 0 Then
                            cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                            If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.DISPLAY_OFF_ON Then
                                cmdON(I).Text = "Eingeschaltet"
                            Else
                                cmdON(I).Text = "Abschalten"
                            End If
                        Else
                            cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                            If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.DISPLAY_OFF_ON Then
                                cmdON(I).Text = "Abgeschaltet"
                            Else
                                cmdON(I).Text = "Einschalten"
                            End If
                        End If

                    ' In ADJUST_TIME mode the button shows the local tmrACTIVE flag, which
                    ' dcmdON_Click toggles.
                    Case _ELEMENT_TYPES.TRIGGER
                        If DMXfaceCONTENT.ELEMENT(I).ELEM_DISP = _ELEMENT_DISPLAY.ADJUST_TIME Then
                            If DMXface.TRIGGER(ELEMnr - 1).TIMER.tmrACTIVE = True Then
                                cmdON(I).BackgroundImage = My.Resources.Button_Blau_on_grün
                                cmdON(I).Text = "Aktiv"
                            Else
                                cmdON(I).BackgroundImage = My.Resources.Button_Blau_off_blau
                                cmdON(I).Text = "Deaktiviert"
                            End If
                        Else
                            cmdON(I).Text = "Abrufen"
                        End If

                End Select
            Next

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The connection form is created once and reused; it is shown before SCAN_CONNECTIONS is
    ''' called.
    ''' </summary>
    Private Sub lbConnect_Click(sender As Object, e As EventArgs) Handles lbConnect.Click
        ResetActivityTimer()
        If IsNothing(frmCONNECT) = True Then frmCONNECT = New frmCONNECTION
        frmCONNECT.Show()
        frmCONNECT.SCAN_CONNECTIONS()
    End Sub
    ''' <summary>
    ''' Marks the content as unloaded and in need of reload and re-initialises DMXface. It also
    ''' clears SCREENupTOdate, so the screen is rebuilt once new content is loaded.
    ''' </summary>
    Public Sub NEWconnectionAVAILABLE() Handles frmCONNECT.NEWconnectionSELECTED
        DMXfaceCONTENT.CONTENTloaded = False
        DMXfaceCONTENT.RELOADcontent = True
        DMXface.INITIALIZE()
        SCREENupTOdate = False
        startTIMER()
    End Sub

    ''' <summary>
    ''' Stops the communication thread, closes all channels and the interface, then ends the whole
    ''' process with End.
    ''' </summary>
    Private Sub lbONLINE_Click(sender As Object, e As EventArgs) Handles lbONLINE.Click
        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.STOP_EXIT
        COMM.CLOSE_ALL()
        COMM.END_INTERFACE()
        End
    End Sub

    ''' <summary>
    ''' Pads the number on the left with zeros up to LÄNGE characters; (7, 3) gives "007" and (1234,
    ''' 3) stays "1234", since nothing is cut.
    ''' </summary>
    Private Function fixeLÄNGE(ByVal INDATA As Integer, ByVal LÄNGE As Integer) As String
        Dim OUTDATAstring As String = INDATA.ToString
        Do While OUTDATAstring.Length < LÄNGE
            OUTDATAstring = "0" & OUTDATAstring
        Loop
        Return OUTDATAstring
    End Function

    ''' <summary>
    ''' Handles the template and every generated fader. sender is late-bound, so Name,
    ''' wasSENTtoVALUE and Value are looked up at run time.
    ''' </summary>
    Private Sub dFADER_ValueChanged(sender As Object, e As EventArgs) Handles dFADER.ValueChanged
        Dim ELEMENTnr_INDEX As Integer = Val(sender.name)
        ' A change made by tmrREFRESH is consumed here and not sent.
        If sender.wassenttovalue = True Then
            sender.wassenttovalue = False
            Exit Sub
        End If
        ResetActivityTimer()
        Dim INDEX As Integer = DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_NR
        ' The local model is updated before queuing; without this the next refresh tick would move
        ' the fader back to the old value.
        DMXface.DMX_Channels(INDEX - 1).VALUE = sender.value
        DMXface.SENDstack.addDMXOUTchannel(INDEX, sender.value)
    End Sub

    ''' <summary>
    ''' Closing the form stops the communication thread and closes the channels, but does not call
    ''' END_INTERFACE as lbONLINE_Click does.
    ''' </summary>
    Private Sub myCONTROL_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.STOP_EXIT
        COMM.CLOSE_ALL()
    End Sub

    ''' <summary>
    ''' Returns the element's display name without one leading "*"; "*Licht" becomes "Licht". An
    ''' empty name is left as is, and any exception is swallowed.
    ''' </summary>
    Private Sub getELEMENTtext(ByVal Element_Index As Integer, ByRef textOUTPUT As String)
        Try
            textOUTPUT = DMXfaceCONTENT.ELEMENT(Element_Index).ELEM_NAME
            If textOUTPUT.Length > 0 Then
                If textOUTPUT(0) = "*" Then
                    ' Mid is 1-based, so starting at 2 drops only the first character.
                    textOUTPUT = Mid(textOUTPUT, 2)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Detaches every existing row control from PANEL and clears its slot. The arrays keep their
    ''' old length until CREATE_SCREEN re-sizes them; a Nothing lbZUSATZ means there is nothing to
    ''' remove.
    ''' </summary>
    Private Sub REMOVE_ELEMENTS()
        If IsNothing(lbZUSATZ) = True Then Exit Sub
        Dim cnt As Integer = lbZUSATZ.Count - 1
        For index As Integer = 0 To cnt
            If IsNothing(lbZUSATZ(index)) = False Then
                PANEL.Controls.Remove(lbZUSATZ(index))
                lbZUSATZ(index) = Nothing
            End If
            If IsNothing(lbWERT(index)) = False Then
                PANEL.Controls.Remove(lbWERT(index))
                lbWERT(index) = Nothing
            End If
            If IsNothing(ctrlFADER(index)) = False Then
                PANEL.Controls.Remove(ctrlFADER(index))
                ctrlFADER(index) = Nothing
            End If
            If IsNothing(txtWERT(index)) = False Then
                PANEL.Controls.Remove(txtWERT(index))
                txtWERT(index) = Nothing
            End If
            If IsNothing(cmdON(index)) = False Then
                PANEL.Controls.Remove(cmdON(index))
                cmdON(index) = Nothing
            End If
            If IsNothing(cmdOFF(index)) = False Then
                PANEL.Controls.Remove(cmdOFF(index))
                cmdOFF(index) = Nothing
            End If
            If IsNothing(cmdUP(index)) = False Then
                PANEL.Controls.Remove(cmdUP(index))
                cmdUP(index) = Nothing
            End If
            If IsNothing(cmdDOWN(index)) = False Then
                PANEL.Controls.Remove(cmdDOWN(index))
                cmdDOWN(index) = Nothing
            End If
            If IsNothing(txtWERT(index)) = False Then
                PANEL.Controls.Remove(txtWERT(index))
                txtWERT(index) = Nothing
            End If
        Next
    End Sub



    ''' <summary>
    ''' Adds the timer interval to the idle counter, capped once it passes 15*1024*1024 = 15,728,640
    ''' ms. The error counter grows only while the channel is in CLOSED_ERR, capped near 16,777,215
    ''' ms. The label then shows the connection state.
    ''' </summary>
    Private Sub tmrSYSTEM_Tick(sender As Object, e As EventArgs) Handles tmrSYSTEM.Tick
        If TIME_NO_ACTIVITY < 15 * 1024 * 1024 Then TIME_NO_ACTIVITY += tmrSYSTEM.Interval

        ' Without a communication channel only the orange notice is shown, and the reconnect and
        ' sleep logic is skipped.
        If IsNothing(CONNdata.COMMchannel) = True Then
            lbONLINE.BackColor = System.Drawing.Color.Orange
            lbONLINE.ForeColor = System.Drawing.Color.Black
            lbONLINE.Text = "Verbindung nicht vorhanden"
        Else
            If CONNdata.COMMchannel.CONN_STATUS = G_STATUS.CLOSED_ERR Then
                If TIME_COMM_HAS_ERROR < 16 * 1024 * 1024 - 1 Then TIME_COMM_HAS_ERROR += tmrSYSTEM.Interval
            End If
            ' Once enough error time has built up, the device is closed, the counter reset and
            ' "Verbinden" shown. The method returns so that this text is not overwritten on the
            ' same tick.
            If TIME_COMM_HAS_ERROR >= INTERVALL_SYSTEM_RECONNECT_AT_COMM_ERROR Then
                CONNdata.COMMchannel.devCLOSE()
                TIME_COMM_HAS_ERROR = 0
                lbONLINE.BackColor = System.Drawing.Color.Transparent
                lbONLINE.ForeColor = System.Drawing.Color.Lime
                lbONLINE.Text = "Verbinden"
                Exit Sub
            End If

            If IsNothing(CONNdata.COMMchannel) = False Then
                ' Sleep is requested only in multi-connection mode, after the idle time passes its
                ' limit, and never for a local USB DMXface.
                If CONNdata.COMMchannel.SINGLEconnectMODE = False Then
                    If TIME_NO_ACTIVITY > INTERVALL_CONNECTION_GOES_SLEEP Then
                        If DMXface.LOKALUSB = False Then SLEEPmode = True
                    End If
                End If
            End If

            Dim NetworkAvailable As Boolean = System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
            ' The network check applies only to non-USB connections; while no network is up, the
            ' red notice replaces the status text.
            If CONNdata.localUSBdevice = False Then
                If NetworkAvailable = False Then
                    lbONLINE.BackColor = System.Drawing.Color.Red
                    lbONLINE.ForeColor = System.Drawing.Color.Black
                    lbONLINE.Text = "Netzwerk / WLAN nicht verfügbar"
                    Exit Sub
                End If
            End If

            lbONLINE.BackColor = System.Drawing.Color.Transparent
            ' CLOSED_ERR shows OFFLINE with the IP address, or "USB" when that address is empty;
            ' CLOSED is shown as SLEEP, and any other status as ONLINE.
            If CONNdata.COMMchannel.CONN_STATUS = G_STATUS.CLOSED_ERR Then
                Dim tcpIP As String = CONNdata.COMMchannel.IPADDRESS
                If tcpIP = "" Then tcpIP = "USB"
                lbONLINE.ForeColor = System.Drawing.Color.Yellow
                lbONLINE.BackColor = System.Drawing.Color.Transparent
                lbONLINE.Text = "OFFLINE (" & tcpIP & ")"
            ElseIf CONNdata.COMMchannel.CONN_STATUS = G_STATUS.CONNECTING Then
                lbONLINE.ForeColor = System.Drawing.Color.Lime
                lbONLINE.BackColor = System.Drawing.Color.Transparent
                lbONLINE.Text = "CONNECTING"
            ElseIf CONNdata.COMMchannel.CONN_STATUS = G_STATUS.CLOSED Then
                lbONLINE.ForeColor = System.Drawing.Color.Lime
                lbONLINE.BackColor = System.Drawing.Color.Transparent
                lbONLINE.Text = "SLEEP"
            Else
                lbONLINE.ForeColor = System.Drawing.Color.Lime
                lbONLINE.BackColor = System.Drawing.Color.Transparent
                lbONLINE.Text = "ONLINE"
                ' While online and still without content, RELOADcontent is raised again on each
                ' tick.
                If DMXfaceCONTENT.CONTENTloaded = False Then DMXfaceCONTENT.RELOADcontent = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any pointer activity over the panel counts as use and restarts the idle time.
    ''' </summary>
    Private Sub PANEL_MouseHover(sender As Object, e As EventArgs) Handles PANEL.MouseHover
        ResetActivityTimer()
    End Sub

    ''' <summary>
    ''' Pauses tmrREFRESH while dragging, so the rows are not rewritten mid-scroll; MouseUp turns it
    ''' back on.
    ''' </summary>
    Private Sub PANEL_MouseDown(sender As Object, e As MouseEventArgs) Handles PANEL.MouseDown
        tmrREFRESH.Enabled = False
        ResetActivityTimer()
        SCROLLON = True
        MOUSEdownPOINT = e.Location
    End Sub

    Private Sub PANEL_MouseUp(sender As Object, e As MouseEventArgs) Handles PANEL.MouseUp
        tmrREFRESH.Enabled = True
        ResetActivityTimer()
        SCROLLON = False
    End Sub

    ''' <summary>
    ''' AutoScrollPosition returns negative offsets but takes positive ones, hence the sign flip. At
    ''' offset 100, a 20 px drag downward sets 100 - 20 = 80, which pulls the content down.
    ''' </summary>
    Private Sub PANEL_MouseMove(sender As Object, e As MouseEventArgs) Handles PANEL.MouseMove
        ResetActivityTimer()
        If SCROLLON = False Then Exit Sub
        Dim DiffY As Integer = e.Location.Y - MOUSEdownPOINT.Y
        MOUSEdownPOINT = e.Location
        PANEL.AutoScrollPosition = New Drawing.Point(PANEL.AutoScrollPosition.X, PANEL.AutoScrollPosition.Y * -1 - DiffY)
    End Sub


    ''' <summary>
    ''' Sends the date and time to all devices, waits 250 ms and reads the clock back. On success it
    ''' shows bytes 4, 5 and 6 joined by dots, a weekday name for byte 3, then bytes 2, 1 and 0
    ''' joined by colons, each formatted by BYTEtoHEX8.
    ''' </summary>
    Private Sub lbUHRZEIT_Click(sender As Object, e As EventArgs) Handles lbUHRZEIT.Click
        DMXface.setDATETIMEtoALL()
        Threading.Thread.Sleep(250)
        ' Requires at least 8 characters, although only indices 0 to 6 are read.
        If DMXface.RTCtimeREAD() = COMM_ERRORS.OK And DMXface.SETUP.RTC_DATESTRING.Length > 7 Then
            Dim erg As String = ""

            erg = DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(4)))
            erg &= "."
            erg &= DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(5)))
            erg &= "."
            erg &= DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(6)))
            ' Only values 1 to 7 add a weekday name; any other value leaves that part out.
            Select Case Asc(DMXface.SETUP.RTC_DATESTRING(3))
                Case 1
                    erg &= " Montag "
                Case 2
                    erg &= " Dienstag "
                Case 3
                    erg &= " Mittwoch "
                Case 4
                    erg &= " Donnerstag "
                Case 5
                    erg &= " Freitag "
                Case 6
                    erg &= " Samstag "
                Case 7
                    erg &= " Sonntag "
            End Select
            erg &= DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(2)))
            erg &= ":"
            erg &= DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(1)))
            erg &= ":"
            erg &= DMXface.BYTEtoHEX8(Asc(DMXface.SETUP.RTC_DATESTRING(0)))
            MsgBox("Uhrzeit wurde auf " & erg & " eingestellt.")
        End If
    End Sub

    ''' <summary>
    ''' Second-button action, chosen by element type. OUTPORT and PROGRAM rows do nothing. A scene
    ''' row saves the current DMX values into that scene, and an ADJUST_TIME trigger stores its
    ''' edited time. A DMX row queues the channel's off value.
    ''' </summary>
    Private Sub dcmdOFF_Click(sender As Object, e As EventArgs) Handles dcmdOFF.Click
        ResetActivityTimer()
        Dim ELEMENTnr_INDEX As Integer = Val(sender.name)

        Dim INDEX As Integer = DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_NR
        Select Case DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_TYPE
            Case _ELEMENT_TYPES.OUTPORT
            Case _ELEMENT_TYPES.SCENE
                If DMXface.saveDMXtoSCENE(INDEX) = COMM_ERRORS.OK Then
                    MsgBox("Wurde gespeichert", MsgBoxStyle.Information)
                End If
            Case _ELEMENT_TYPES.PROGRAM
            Case _ELEMENT_TYPES.TRIGGER
                If DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_DISP = _ELEMENT_DISPLAY.ADJUST_TIME Then
                    ' The typed text is written into the timer and turned into its data form. The
                    ' text box is then refilled from tmrTIME before the trigger is saved.
                    DMXface.TRIGGER(INDEX - 1).TIMER.tmrTIME = txtWERT(ELEMENTnr_INDEX).Text
                    DMXface.TRIGGER(INDEX - 1).TIMER.tmrDATA = DMXface.TRIGGER(INDEX - 1).TIMER.REGISTERStoDATA
                    txtWERT(ELEMENTnr_INDEX).Text = DMXface.TRIGGER(INDEX - 1).TIMER.tmrTIME
                    DMXface.saveTRIGGER(INDEX - 1)
                End If
            Case _ELEMENT_TYPES.DMX_CHANNEL
                ' "Off" means TABLE(0).WERT of the plugin, or 0 without one; unlike DOWN and UP,
                ' this path does not change the local DMX_Channels value.
                Dim limitOFF As Integer = 0
                If IsNothing(DMXface.DMX_Channels(INDEX - 1).PLUGIN) = False Then limitOFF = DMXface.DMX_Channels(INDEX - 1).PLUGIN.TABELLE(0).WERT
                DMXface.SENDstack.addDMXOUTchannel(INDEX, limitOFF)
        End Select
    End Sub

    ''' <summary>
    ''' Lowers the channel by one step and never below limitOFF, updating the local value before
    ''' queuing it; at value 0 without a plugin nothing happens.
    ''' </summary>
    Private Sub dcmdDOWN_Click(sender As Object, e As EventArgs) Handles dcmdDOWN.Click
        ResetActivityTimer()
        Dim ELEMENTnr_INDEX As Integer = Val(sender.name)

        Dim INDEX As Integer = DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_NR
        Select Case DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_TYPE
            Case _ELEMENT_TYPES.DMX_CHANNEL
                Dim limitOFF As Integer = 0
                If IsNothing(DMXface.DMX_Channels(INDEX - 1).PLUGIN) = False Then limitOFF = DMXface.DMX_Channels(INDEX - 1).PLUGIN.TABELLE(0).WERT
                If DMXface.DMX_Channels(INDEX - 1).VALUE > limitOFF Then
                    DMXface.DMX_Channels(INDEX - 1).VALUE -= 1
                    DMXface.SENDstack.addDMXOUTchannel(INDEX, DMXface.DMX_Channels(INDEX - 1).VALUE)
                End If
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Raises the channel by one up to LIMIThigh, 255 or the plugin's TABELLE(4).WERT; 254 becomes
    ''' 255 and is queued, while 255 stays put. No type check is done here, because only DMX rows
    ''' get an UP button.
    ''' </summary>
    Private Sub dcmdUP_Click(sender As Object, e As EventArgs) Handles dcmdUP.Click
        ResetActivityTimer()
        Dim ELEMENTnr_INDEX As Integer = Val(sender.name)
        Dim INDEX As Integer = DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_NR
        Dim LIMIThigh As Integer = 255
        If IsNothing(DMXface.DMX_Channels(INDEX - 1).PLUGIN) = False Then LIMIThigh = DMXface.DMX_Channels(INDEX - 1).PLUGIN.TABELLE(4).WERT
        If DMXface.DMX_Channels(INDEX - 1).VALUE < LIMIThigh Then
            DMXface.DMX_Channels(INDEX - 1).VALUE += 1
            DMXface.SENDstack.addDMXOUTchannel(INDEX, DMXface.DMX_Channels(INDEX - 1).VALUE)
        End If
    End Sub

    ''' <summary>
    ''' Not bound with Handles; only buttons created in CREATE_SCREEN reach it through AddHandler.
    ''' It carries out the main action of the row's element type.
    ''' </summary>
    Private Sub dcmdON_Click(sender As Object, e As EventArgs)
        ResetActivityTimer()
        Dim ELEMENTnr_INDEX As Integer = Val(sender.name)
        Dim INDEX As Integer = DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_NR

        Select Case DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_TYPE
            Case _ELEMENT_TYPES.OUTPORT
                ' Output ports toggle only in OFF_ON mode, so clicks in DISPLAY_OFF_ON mode do
                ' nothing.
                If DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_DISP = _ELEMENT_DISPLAY.OFF_ON Then
                    If DMXface.OUTPORT(INDEX - 1).DIGITAL = 0 Then
                        DMXface.SENDstack.addOUTPORT(INDEX, 1)
                    Else
                        DMXface.SENDstack.addOUTPORT(INDEX, 0)
                    End If
                End If
            Case _ELEMENT_TYPES.SCENE
                DMXface.SENDstack.addSZENE(INDEX)
            Case _ELEMENT_TYPES.PROGRAM
                DMXface.SENDstack.addPROGRAM(INDEX)
            Case _ELEMENT_TYPES.TRIGGER
                ' In ADJUST_TIME mode only the local active flag is flipped, and it is written to
                ' the device only through the save button; otherwise the trigger is queued.
                If DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_DISP = _ELEMENT_DISPLAY.ADJUST_TIME Then
                    DMXface.TRIGGER(INDEX - 1).TIMER.tmrACTIVE = Not DMXface.TRIGGER(INDEX - 1).TIMER.tmrACTIVE
                Else
                    DMXface.SENDstack.addTRIGGER(INDEX)
                End If
            Case _ELEMENT_TYPES.DMX_CHANNEL
                Dim limitOFF As Integer = 0
                Dim LIMIThigh As Integer = 255
                If IsNothing(DMXface.DMX_Channels(INDEX - 1).PLUGIN) = False Then
                    limitOFF = DMXface.DMX_Channels(INDEX - 1).PLUGIN.TABELLE(0).WERT
                    LIMIThigh = DMXface.DMX_Channels(INDEX - 1).PLUGIN.TABELLE(4).WERT
                End If
                ' OFF_ON toggles between limitOFF and LIMIThigh; without a plugin, value 0 queues
                ' 255 and value 40 queues 0. OFF_ON_PLUS_MINUS always sends LIMIThigh, and other
                ' modes do nothing.
                If DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_DISP = _ELEMENT_DISPLAY.OFF_ON Then
                    If DMXface.DMX_Channels(INDEX - 1).VALUE <= limitOFF Then
                        DMXface.SENDstack.addDMXOUTchannel(INDEX, LIMIThigh)
                    Else
                        DMXface.SENDstack.addDMXOUTchannel(INDEX, limitOFF)
                    End If
                ElseIf DMXfaceCONTENT.ELEMENT(ELEMENTnr_INDEX).ELEM_DISP = _ELEMENT_DISPLAY.OFF_ON_PLUS_MINUS Then
                    DMXface.SENDstack.addDMXOUTchannel(INDEX, LIMIThigh)
                End If


            Case Else
        End Select
    End Sub

    Private Sub lbANPASSEN_Click(sender As Object, e As EventArgs) Handles lbANPASSEN.Click
        FORM_ANPASSEN()
    End Sub

    ''' <summary>
    ''' Moves the form to the top-left corner and stretches it to the screen's working area. It acts
    ''' only after the form is shown and while it is not minimised.
    ''' </summary>
    Private Sub FORM_ANPASSEN()
        If isSHOWN = False Then Exit Sub
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        Dim HOEHERalsBREIT As Boolean = False
        If Screen.AllScreens(0).WorkingArea.Height > Screen.AllScreens(0).WorkingArea.Width Then HOEHERalsBREIT = True
        Dim FaktorY As Double = 1
        Dim oldHoehe As Integer = 0
        Dim FaktorX As Double = 1
        Me.Location = New Drawing.Point(0, 0)
        ' On a wide screen the height is fitted and the width and controls scaled by the same
        ' factor; a form 600 px high on a 900 px area gives FaktorY 1.5, so a width of 400 becomes
        ' 600.
        If HOEHERalsBREIT = False Then
            oldHoehe = Me.Height
            Me.Height = Screen.AllScreens(0).WorkingArea.Height
            FaktorY = Me.Height / oldHoehe
            PANEL.Height = Me.Height - 90
            ' No scaling is needed when the height already matched, but PANEL has been resized by
            ' this point.
            If FaktorY = 1 Then Exit Sub
            Me.Width = Me.Width * FaktorY
            SCALE_FORM(Me, FaktorY, 1, True)
        Else
            oldHoehe = Me.Height
            Me.Height = Screen.AllScreens(0).WorkingArea.Height
            FaktorY = Me.Height / oldHoehe

            PANEL.Height = Me.Height - 90

            ' oldHoehe is reused here to hold the old width for FaktorX.
            oldHoehe = Me.Width
            Me.Width = Screen.AllScreens(0).WorkingArea.Width
            FaktorX = Me.Width / oldHoehe

            Me.Width = Screen.AllScreens(0).WorkingArea.Width
            SCALE_FORM(Me, FaktorY, FaktorX, True)
        End If
    End Sub

    ''' <summary>
    ''' Allows FORM_ANPASSEN to act now that the form is visible.
    ''' </summary>
    Private Sub myCONTROL_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        isSHOWN = True
    End Sub


End Class
