''' <summary>
''' The rows of the window, driven through their own controls, checked in the stand-in's state or
''' on the row after the next status poll.
''' </summary>
Public Class RowTests

    <Fact>
    Public Sub ChannelFader_SendsItsMove_AndTheTableSetsRangeAndText()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 ' ROWof first waits for the rows, then takes the element's index
                                 ' in the loaded content. Without a template, ROWcontrol returns
                                 ' the first fader of that row that stands outside the name
                                 ' column.
                                 Dim FADER As dFADERhorizontal = P.ROWcontrol(Of dFADERhorizontal)(P.ROWof("Dimmer Bühne"))
                                 Assert.True(PanelSession.WAIT(Function() FADER.Text = "50 %"))
                                 ' The test name credits the table with range and text. Note that
                                 ' 160 lies at 150 of 190 within 10..200, about 79 %, so the 75 %
                                 ' expected below is not derived from Minimum and Maximum.
                                 Assert.Equal(10, FADER.Minimum)
                                 Assert.Equal(200, FADER.Maximum)

                                 FADER.Value = 160
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.CHANNEL(0) = 160))
                                 Assert.True(PanelSession.WAIT(Function() FADER.Text = "75 %"))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub ChannelOnOff_SwitchesBetweenTheLimits_AndPlusMinusStepsWithinThem()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 ' With a template, ROWcontrol picks the row's button that stands
                                 ' in the template's column, here the dcmdON column.
                                 Dim LAMP As Button = P.ROWcontrol(Of Button)(P.ROWof("Lampe"), P.FORM.dcmdON)
                                 Assert.True(PanelSession.WAIT(Function() LAMP.Text = "Einschalten"))
                                 LAMP.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.CHANNEL(1) = 255 AndAlso LAMP.Text = "Abschalten"))
                                 LAMP.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.CHANNEL(1) = 0 AndAlso LAMP.Text = "Einschalten"))

                                 Dim SPOT As Integer = P.ROWof("Spot")
                                 Dim STEPto = Sub(BUTTON As Button, VALUE As Integer)
                                                  P.ROWcontrol(Of Button)(SPOT, BUTTON).PerformClick()
                                                  Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.CHANNEL(2) = VALUE AndAlso DMXface.DMX_Channels(2).VALUE = VALUE))
                                              End Sub
                                 ' Trace from 0: up gives 1, up gives 2, down gives 1, on gives
                                 ' 255, up stays at 255 because that is the top limit, off gives
                                 ' 0, and down stays at 0 because that is the bottom limit.
                                 STEPto(P.FORM.dcmdUP, 1)
                                 STEPto(P.FORM.dcmdUP, 2)
                                 STEPto(P.FORM.dcmdDOWN, 1)
                                 STEPto(P.FORM.dcmdON, 255)
                                 STEPto(P.FORM.dcmdUP, 255)
                                 STEPto(P.FORM.dcmdOFF, 0)
                                 STEPto(P.FORM.dcmdDOWN, 0)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub ChannelDisplays_FollowTheController()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Dim VALUE As Label = P.ROWcontrol(Of Label)(P.ROWof("Anzeige Kanal"), P.FORM.dlbWERT)
                                 Dim STATE As Button = P.ROWcontrol(Of Button)(P.ROWof("Status Kanal"), P.FORM.dcmdON)
                                 Assert.True(PanelSession.WAIT(Function() VALUE.Text = "Wert: 42" AndAlso STATE.Text = "Abgeschaltet"))
                                 P.HOST.DEVICE.CHANNEL(3) = 99
                                 P.HOST.DEVICE.CHANNEL(4) = 1
                                 Assert.True(PanelSession.WAIT(Function() VALUE.Text = "Wert: 99" AndAlso STATE.Text = "Eingeschaltet"))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Scenes_CallSetsTheirChannelsAndOutputs_AndSaveStoresTheCurrentValues()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 P.ROWcontrol(Of Button)(P.ROWof("Szene Hell"), P.FORM.dcmdON).PerformClick()
                                 Dim C As Controller.Controller = P.HOST.DEVICE
                                 Assert.True(PanelSession.WAIT(Function() C.CHANNEL(0) = 200 AndAlso C.CHANNEL(1) = 255 AndAlso C.CHANNEL(2) = 100 AndAlso C.OUTPUT(0) = 1))

                                 C.CHANNEL(4) = 77
                                 ' The save button stands in the dcmdOFF column of the Szene
                                 ' Merker row.
                                 Dim SAVE As Button = P.ROWcontrol(Of Button)(P.ROWof("Szene Merker"), P.FORM.dcmdOFF)
                                 Assert.Equal("Speichern", SAVE.Text)
                                 ' PerformClick blocks while the confirmation box is open, so
                                 ' CLOSEmessage closes the box from a timer and returns its text.
                                 Assert.Equal("Wurde gespeichert", PanelSession.CLOSEmessage(Sub() SAVE.PerformClick()))
                                 ' Scene 2 stores channel n at index n + 1. Index 1 holds channel
                                 ' 0, which is still 200 from Szene Hell, and index 5 holds
                                 ' channel 4, which is the 77 set just before.
                                 Assert.Equal(200, C.SCENES(2)(1))
                                 Assert.Equal(77, C.SCENES(2)(5))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Program_RunsTheProgram()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Dim RUNbutton As Button = P.ROWcontrol(Of Button)(P.ROWof("Lauflicht"), P.FORM.dcmdON)
                                 Assert.Equal("Ausführen", RUNbutton.Text)
                                 RUNbutton.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.PROGRAMcalls.Contains(1)))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Outputs_OnOffRowSwitches_DisplayRowOnlyShows()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Dim SWITCH As Button = P.ROWcontrol(Of Button)(P.ROWof("Ausgang Licht"), P.FORM.dcmdON)
                                 Assert.True(PanelSession.WAIT(Function() SWITCH.Text = "Einschalten"))
                                 SWITCH.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.OUTPUT(0) = 1 AndAlso SWITCH.Text = "Abschalten"))
                                 SWITCH.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.OUTPUT(0) = 0 AndAlso SWITCH.Text = "Einschalten"))

                                 Dim SHOWN As Button = P.ROWcontrol(Of Button)(P.ROWof("Ausgang Anzeige"), P.FORM.dcmdON)
                                 Assert.True(PanelSession.WAIT(Function() SHOWN.Text = "Eingeschaltet"))
                                 SHOWN.PerformClick()
                                 ' A display row must not switch. This wait never succeeds, so it
                                 ' pumps messages for a full second, long enough for any send to
                                 ' arrive, and output 1 must still read 1 afterwards.
                                 PanelSession.WAIT(Function() False, 1)
                                 Assert.Equal(1, P.HOST.DEVICE.OUTPUT(1))
                                 P.HOST.DEVICE.OUTPUT(1) = 0
                                 Assert.True(PanelSession.WAIT(Function() SHOWN.Text = "Abgeschaltet"))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Inputs_ShowStateAndValue_AlsoOfBusInputs()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Dim KEY As Button = P.ROWcontrol(Of Button)(P.ROWof("Taster"), P.FORM.dcmdON)
                                 Dim TEMPERATURE As Label = P.ROWcontrol(Of Label)(P.ROWof("Temperatur"))
                                 Dim BUSKEY As Button = P.ROWcontrol(Of Button)(P.ROWof("Bus Taster"), P.FORM.dcmdON)
                                 Dim BUSVALUE As Label = P.ROWcontrol(Of Label)(P.ROWof("Bus Sensor"))
                                 ' Local and bus inputs are checked together. The bus sensor shows
                                 ' the bare number, while Temperatur shows a percent.
                                 Assert.True(PanelSession.WAIT(Function() KEY.Text = "Eingeschaltet" AndAlso TEMPERATURE.Text = "25 %" AndAlso BUSKEY.Text = "Eingeschaltet" AndAlso BUSVALUE.Text = "77"))

                                 ' As the second wait shows, inputs 1 and 2 feed the local rows
                                 ' and inputs 25 and 26 feed the bus rows.
                                 P.HOST.DEVICE.SETinput(1, 0, 0)
                                 P.HOST.DEVICE.SETinput(2, 0, 110)
                                 P.HOST.DEVICE.SETinput(25, 0, 0)
                                 P.HOST.DEVICE.SETinput(26, 0, 120)
                                 Assert.True(PanelSession.WAIT(Function() KEY.Text = "Abgeschaltet" AndAlso TEMPERATURE.Text = "50 %" AndAlso BUSKEY.Text = "Abgeschaltet" AndAlso BUSVALUE.Text = "120"))
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Triggers_CallFiresTheTrigger_AdjustTimeTogglesAndSavesTheTime()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT, Sub(C) C.TRIGGERS(1) = C.TRIGGERS(1).Substring(0, 45))
                                 P.ROWcontrol(Of Button)(P.ROWof("Abendlicht"), P.FORM.dcmdON).PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.TRIGGERcalls.Contains(0) AndAlso P.HOST.DEVICE.SCENEcalls.Contains(1)))

                                 Dim ALARM As Integer = P.ROWof("Wecker")
                                 Dim ACTIVE As Button = P.ROWcontrol(Of Button)(ALARM, P.FORM.dcmdON)
                                 Dim TIME As TextBox = P.ROWcontrol(Of TextBox)(ALARM)
                                 Assert.True(PanelSession.WAIT(Function() ACTIVE.Text = "Aktiv"))
                                 ' The time is shown with seconds and with two-digit fields.
                                 Assert.Equal("06:30:00", TIME.Text)
                                 ACTIVE.PerformClick()
                                 Assert.True(PanelSession.WAIT(Function() ACTIVE.Text = "Deaktiviert"))

                                 ' The save click itself pads the short entry 7:5 to 07:05:00
                                 ' before any reply arrives, so the next assert needs no wait.
                                 TIME.Text = "7:5"
                                 P.ROWcontrol(Of Button)(ALARM, P.FORM.dcmdOFF).PerformClick()
                                 Assert.Equal("07:05:00", TIME.Text)
                                 Assert.True(PanelSession.WAIT(Function() P.HOST.DEVICE.TRIGGERS(1).Substring(24, 4) = Chr(0) & Chr(&H80) & Chr(&H85) & Chr(&H87)))
                                 Assert.Equal(New String(Chr(0), 17), P.HOST.DEVICE.TRIGGERS(1).Substring(32))

                                 ' NEWconnectionAVAILABLE rebuilds all rows. Waiting until the old
                                 ' text box is gone and 16 rows exist again means the next checks
                                 ' read new controls filled from the controller, so the time and
                                 ' the deactivated state must have been stored there.
                                 P.FORM.NEWconnectionAVAILABLE()
                                 Assert.True(PanelSession.WAIT(Function() Not P.FORM.PANEL.Controls.Contains(TIME) AndAlso P.ROWS() = 16))
                                 Assert.Equal("07:05:00", P.ROWcontrol(Of TextBox)(ALARM).Text)
                                 Assert.True(PanelSession.WAIT(Function() P.ROWcontrol(Of Button)(ALARM, P.FORM.dcmdON).Text = "Deaktiviert"))
                             End Using
                         End Sub)
    End Sub
End Class
