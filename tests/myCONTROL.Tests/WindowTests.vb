''' <summary>
''' The clock, the status line and the window itself.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub Clock_SetsTheControllerToThePCsTime_AndShowsWhatItReports()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 P.ROWS()
                                 ' The device clock is put 400 days behind, so only an actual
                                 ' clock set can bring it within five seconds of now.
                                 P.HOST.DEVICE.CLOCKoffset = TimeSpan.FromDays(-400)
                                 ' CLOSEmessage returns the text of the message the click shows.
                                 Dim MESSAGE As String = PanelSession.CLOSEmessage(Sub() PanelSession.CLICK(P.FORM.lbUHRZEIT))
                                 Assert.InRange((P.HOST.DEVICE.CLOCK - Now).TotalSeconds, -5, 5)
                                 ' DayOfWeek counts from Sunday as 0, matching the order of the
                                 ' German names.
                                 Dim WEEKDAY As String = {"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}(Now.DayOfWeek)
                                 ' The backslashes make the dots literal, so the pattern expects
                                 ' dots whatever the culture's date separator is.
                                 Assert.Matches("^Uhrzeit wurde auf " & Now.ToString("dd\.MM\.yy") & " " & WEEKDAY & " \d\d:\d\d:\d\d eingestellt\.$", MESSAGE)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub StatusLine_OnlineOfflineAndBackAfterTheErrorTime_SleepOnABusLink()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "ONLINE"))
                                 P.HOST.STOP()
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "OFFLINE (127.0.0.1)"))
                                 Dim OFFLINE As Date = Now
                                 P.HOST.START()
                                 ' Reconnecting takes at least 4 seconds after the drop and comes
                                 ' within the 15 allowed to WAIT.
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "ONLINE", 15))
                                 Assert.InRange((Now - OFFLINE).TotalSeconds, 4, 15)
                             End Using
                             Using P As New PanelSession(PanelSession.SAVED.BUS)
                                 Assert.Equal(16, P.ROWS())
                                 ' On the BUS connection the status turns to SLEEP and sets the
                                 ' shared SLEEPmode flag.
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "SLEEP", 8))
                                 Assert.True(SLEEPmode)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Window_FitsTheScreen_ScrollsByDragging_AndClosingStopsTheLink()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 Assert.Equal(16, P.ROWS())
                                 PanelSession.CLICK(P.FORM.lbANPASSEN)
                                 Assert.Equal(New Point(0, 0), P.FORM.Location)
                                 ' lbANPASSEN moves the form to the top left corner and stretches
                                 ' it to the first screen's working height.
                                 Assert.Equal(Screen.AllScreens(0).WorkingArea.Height, P.FORM.Height)

                                 Dim MOUSE = Sub(NAME As String, Y As Integer)
                                                 ' OnMouseDown and the other mouse handlers are
                                                 ' protected on Control, so reflection calls them on
                                                 ' the panel with a left button at x 300.
                                                 GetType(Control).GetMethod(NAME, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(P.FORM.PANEL, {New MouseEventArgs(MouseButtons.Left, 1, 300, Y, 0)})
                                             End Sub
                                 MOUSE("OnMouseDown", 500)
                                 MOUSE("OnMouseMove", 450)
                                 MOUSE("OnMouseMove", 400)
                                 MOUSE("OnMouseUp", 400)
                                 ' Dragging up 100 pixels, from 500 to 400, scrolls the content
                                 ' down 100; AutoScrollPosition reports that as a negative Y.
                                 Assert.Equal(-100, P.FORM.PANEL.AutoScrollPosition.Y)

                                 P.FORM.Close()
                                 ' Closing the form stops the comm thread and closes the channel.
                                 Assert.True(PanelSession.WAIT(Function() COMM_THREAD_STATUS = _COMM_THREAD_CONTROL.STOP_EXIT))
                                 Assert.False(CONNdata.COMMchannel.devISOPEN)
                             End Using
                         End Sub)
    End Sub
End Class
