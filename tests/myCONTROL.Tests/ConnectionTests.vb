''' <summary>
''' Connecting from the scan and by IP address and port.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub Scan_ListsBothModules_TheBusModuleItsDevice_AndTheDirectOneConnects()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.NONE)
                                 Dim DIALOG As frmCONNECTION = P.SCAN()
                                 Dim NODES As TreeNodeCollection = DIALOG.tvCONNECTIONS.Nodes
                                 Assert.Equal({"LAN:DMXface 127.0.0.1:" & P.HOST.PORTS(0) & " (ready)", "LAN:NET Modul 127.0.0.1:" & P.HOST.PORTS(1)}, NODES.Cast(Of TreeNode).Select(Function(N) N.Text))

                                 ' Picking the NET module node fills it with the devices on its
                                 ' bus, and the Wohnzimmer device at bus address 3 must be its
                                 ' first child.
                                 PanelSession.PICK(NODES(1))
                                 Assert.Equal("Bus Adress:3  Wohnzimmer", NODES(1).Nodes(0).Text)

                                 ' Picking the DMXface node connects directly. The dialog must
                                 ' hide, ROWS waits until the content has loaded and row 0 exists,
                                 ' and the saved connection file must name DMXFACE and the first
                                 ' port.
                                 PanelSession.PICK(NODES(0))
                                 Assert.False(DIALOG.Visible)
                                 Assert.Equal(16, P.ROWS())
                                 Dim SAVEDfile As String = File.ReadAllText(P.CONNECTIONfile)
                                 Assert.Contains("DMXFACE", SAVEDfile)
                                 Assert.Contains("PORTADR:" & P.HOST.PORTS(0), SAVEDfile)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub DirectConnect_ListsTheBusDevices_AndPickingOneConnectsThroughTheBus()
        PanelSession.RUN(Sub()
                             Using P As New PanelSession(PanelSession.SAVED.NONE)
                                 Dim DIALOG As frmCONNECTION = P.SCAN()
                                 ' An empty address with a valid port must add no node, so the
                                 ' tree still holds only the two scanned modules.
                                 DIALOG.txtIPADRESS.Text = ""
                                 DIALOG.txtPORT.Text = P.HOST.PORTS(1).ToString
                                 DIALOG.cmdCONNECT.PerformClick()
                                 Assert.Equal(2, DIALOG.tvCONNECTIONS.Nodes.Count)

                                 DIALOG.txtIPADRESS.Text = "127.0.0.1"
                                 ' A port that is not a number still adds a node whose text echoes
                                 ' the raw port. Single demands that this node has exactly one
                                 ' child, and that child's Name must be empty.
                                 DIALOG.txtPORT.Text = "abc"
                                 DIALOG.cmdCONNECT.PerformClick()
                                 Assert.Equal("IP Adress: 127.0.0.1 Port:abc", DIALOG.tvCONNECTIONS.Nodes(2).Text)
                                 Assert.Equal("", DIALOG.tvCONNECTIONS.Nodes(2).Nodes.Cast(Of TreeNode).Single.Name)

                                 DIALOG.txtPORT.Text = P.HOST.PORTS(1).ToString
                                 DIALOG.cmdCONNECT.PerformClick()
                                 ' The index is 3 because the node for port abc took index 2.
                                 Dim MODULE_NODE As TreeNode = DIALOG.tvCONNECTIONS.Nodes(3)
                                 Assert.Equal("IP Adress: 127.0.0.1 Port:" & P.HOST.PORTS(1), MODULE_NODE.Text)
                                 Assert.Equal("Bus Adress:3  Wohnzimmer", MODULE_NODE.Nodes(0).Text)

                                 ' Picking a bus device, not its module, connects through the bus.
                                 ' ECPmode must then be on, and the saved file must carry bus
                                 ' address 3 with the NET module's port.
                                 PanelSession.PICK(MODULE_NODE.Nodes(0))
                                 Assert.Equal(16, P.ROWS())
                                 Assert.True(CONNdata.COMMchannel.ECPmode)
                                 Dim SAVEDfile As String = File.ReadAllText(P.CONNECTIONfile)
                                 Assert.Contains("BUS_ADR:3", SAVEDfile)
                                 Assert.Contains("PORTADR:" & P.HOST.PORTS(1), SAVEDfile)
                             End Using
                         End Sub)
    End Sub
End Class
