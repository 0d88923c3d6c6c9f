''' <summary>
''' The start, with and without a saved connection.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_WithoutSavedConnection_OpensTheWindowUnconnected()
        PanelSession.RUN(Sub()
                             ' SAVED.NONE starts with no stored connection, so the window opens
                             ' but stays offline on USB and loads no content.
                             Using P As New PanelSession(PanelSession.SAVED.NONE)
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "OFFLINE (USB)"))
                                 Assert.True(P.FORM.Visible)
                                 Assert.False(DMXfaceCONTENT.CONTENTloaded)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Start_WithSavedConnection_BuildsOneNamedRowPerElement()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT)
                                 ' The DIRECT connection gives 16 rows; the name label is checked
                                 ' on the first and last, 0 and 15.
                                 Assert.Equal(16, P.ROWS())
                                 Assert.Equal("Dimmer Bühne", P.ROWcontrol(Of Label)(0, P.FORM.dlbZUSATZ).Text)
                                 Assert.Equal("Wecker", P.ROWcontrol(Of Label)(15, P.FORM.dlbZUSATZ).Text)
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbONLINE.Text = "ONLINE"))
                                 Assert.False(P.FORM.lbERROR.Visible)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub Start_WithoutReleasedElements_ShowsTheErrorWithTheBusName()
        PanelSession.RUN(Sub()
                             ' The second argument changes C before the start; with page 239
                             ' removed, the window shows an error ending in the bus name.
                             Using P As New PanelSession(PanelSession.SAVED.DIRECT, Sub(C) C.PAGES.Remove(239))
                                 Assert.True(PanelSession.WAIT(Function() P.FORM.lbERROR.Visible))
                                 Assert.EndsWith("auf der Steuerung Wohnzimmer", P.FORM.lbERROR.Text)
                             End Using
                         End Sub)
    End Sub
End Class
