''' <summary>
''' Lets the user pick a device connection and saves it for later use. A scan lists the USB and LAN
''' channels found by COMM as tree nodes named "IDX" plus the channel index, and Timer1 then polls
''' four times for LAN channels that answer late. Clicking an IDX node whose text names a DMXface
''' connects at once; any other IDX node is scanned for bus devices, which appear as child "ADR"
''' nodes, and clicking one of those connects at that bus address. Each chosen connection is opened,
''' written to the connection file, attached and announced through NEWconnectionSELECTED, and then
''' the form hides; closing the form also only hides it.
''' </summary>
Public Class frmCONNECTION

    ''' <summary>
    ''' Ticks left before the LAN poll stops; each scan sets it to 4.
    ''' </summary>
    Private TIMERruns As Integer
    ''' <summary>
    ''' Number of COMM channels already shown as nodes, so each tick adds only channels with a
    ''' higher index.
    ''' </summary>
    Private CONNdisplayed As Integer

    ''' <summary>
    ''' Raised after a chosen connection has been opened, saved and attached, just before the form
    ''' hides.
    ''' </summary>
    Event NEWconnectionSELECTED()

    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Private Sub frmCONNECTION_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Prefills the manual LAN fields with the last address and port kept in the user settings.
        txtIPADRESS.Text = My.Settings.lastIPADR
        txtPORT.Text = My.Settings.lastPORT

    End Sub
    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Private Sub cmdSCAN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSCAN.Click
        SCAN_CONNECTIONS()
    End Sub
    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Sub SCAN_CONNECTIONS()
        Dim N As TreeNode
        Dim idx As Integer = 0
        lbINFO.Text = "Scanning"
        ' The timer is stopped and all channels are closed before devices are searched again,
        ' because channel indexes become the node names used later.
        endTIMER()
        COMM.CLOSE_ALL()
        tvCONNECTIONS.Nodes.Clear()
        COMM.UDPsearchNAME = ""
        DMXface.LCD_SEND_SHUTUP(20)
        DMXface.LCD_SEND_SHUTUP(20)

        COMM.GET_DEVICES(CONNECTION_TYPE.GET_USBandLAN)
        If COMM.countALL > 0 Then
            For idx = 0 To COMM.countALL - 1
                ' The node name, "IDX" plus the channel index, is how the select handler finds
                ' this channel again.
                N = tvCONNECTIONS.Nodes.Add(COMM.CHANNEL(idx).genPORTNAME(False))
                N.Name = "IDX" & idx.ToString
            Next
        End If
        '------------------------------------
        '------------------------------------
        '------------------------------------
        TIMERruns = 4
        ' After the loop idx equals countALL, and it stays 0 when nothing was found, so the timer
        ' starts after the last listed channel.
        CONNdisplayed = idx                     'the channels listed above
        Timer1.Enabled = True

    End Sub
    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim N As TreeNode
        Dim cnt As Integer     ' Count detected UsB devices
        Dim idx As Integer = 0
        cnt = COMM.countALL
        '-------------------------
        For idx = CONNdisplayed To cnt - 1
            Select Case COMM.CHANNEL(idx).DEVICEtype
                '----------
                Case DEVICE_TYPES.LAN_PORT
                    N = tvCONNECTIONS.Nodes.Add(COMM.CHANNEL(idx).genPORTNAME(False))
                    N.Name = "IDX" & idx.ToString
            End Select

        Next
        '-------------------------
        CONNdisplayed = cnt
        ' After four ticks the poll ends and the label reports the outcome.
        TIMERruns -= 1
        If TIMERruns = 0 Then
            Timer1.Enabled = False
            If COMM.countALL = 0 Then
                lbINFO.Text = "No connections found"
            Else
                lbINFO.Text = "Available connections"
            End If
        End If

    End Sub
    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Private Sub tvCONNECTIONS_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvCONNECTIONS.AfterSelect

        Dim BA As Integer
        Dim IDX As Integer
        ' Selections made in code, such as the clearing just below, are undone and ignored, so
        ' only a mouse click can connect.
        If e.Action.ToString.ToUpper <> "BYMOUSE" Then
            tvCONNECTIONS.SelectedNode = Nothing
            Exit Sub   ' Stopps the double call -> by propergramm and by the user clicking
        End If
        IDX = toINTEGER(e.Node.Name, False)
        ' The first three letters of the node name choose the case. Nodes added by cmdCONNECT are
        ' named with the bare index and match neither case, so only their ADR children can be
        ' chosen.
        Select Case Mid(e.Node.Name, 1, 3)

            Case "IDX"
                '-----------------------------------------------------
                '-----------------------------------------------------
                '-----------------------------------------------------
                If InStr(e.Node.Text.ToUpper, "USB:DMXFACE") <> 0 Then
                    COMM.CHANNEL(IDX).SINGLEconnectMODE = False
                    COMM.CHANNEL(IDX).ECPmode = False
                    COMM.CHANNEL(IDX).devOPEN()
                    COMM.CHANNEL(IDX).READconnectionDATA(CONNdata)
                    CONNdata.COMMchannel = COMM.CHANNEL(IDX)
                    CONNdata.BUSaddress = 0
                    ' The connection is written to the connection file before the device is
                    ' attached and listeners are told.
                    COMM.SAVEconnection(CONNdata, DATAPATH & CONN_FILE_NAME)
                    attachDMXface()
                    RaiseEvent NEWconnectionSELECTED()
                    Me.Hide()
                    Application.DoEvents()
                    Exit Sub
                End If
                If InStr(e.Node.Text.ToUpper, "LAN:DMXFACE") <> 0 Then
                    COMM.CHANNEL(IDX).SINGLEconnectMODE = False
                    COMM.CHANNEL(IDX).ECPmode = False
                    COMM.CHANNEL(IDX).devOPEN()
                    COMM.CHANNEL(IDX).READconnectionDATA(CONNdata)
                    CONNdata.COMMchannel = COMM.CHANNEL(IDX)
                    CONNdata.BUSaddress = 0
                    COMM.SAVEconnection(CONNdata, DATAPATH & CONN_FILE_NAME)
                    attachDMXface()
                    RaiseEvent NEWconnectionSELECTED()
                    Me.Hide()
                    Application.DoEvents()
                    Exit Sub
                End If

                SCAN_BUS(e.Node, IDX)
                '-----------------------------------------------------
                '-----------------------------------------------------
                '-----------------------------------------------------
            Case "ADR"
                '-----------------------------------------------------
                '-----------------------------------------------------
                '-----------------------------------------------------
                BA = toINTEGER(e.Node.Parent.Name, False)
                COMM.CHANNEL(BA).SINGLEconnectMODE = False
                COMM.CHANNEL(BA).ECPmode = True

                COMM.CHANNEL(BA).devOPEN()
                COMM.CHANNEL(BA).READconnectionDATA(CONNdata)
                CONNdata.COMMchannel = COMM.CHANNEL(BA)
                CONNdata.BUSaddress = IDX
                COMM.SAVEconnection(CONNdata, DATAPATH & CONN_FILE_NAME)
                attachDMXface()
                RaiseEvent NEWconnectionSELECTED()
                Me.Hide()
                Application.DoEvents()
                Exit Sub
                '-----------------------------------------------------
                '-----------------------------------------------------
                '-----------------------------------------------------
        End Select

    End Sub
    '--------------------------------------------------------------------
    '--------------------------------------------------------------------
    Private Sub SCAN_BUS(ByVal PARENTnode As TreeNode, ByVal IDX As Integer)
        Dim N As TreeNode
        Dim idx2 As Integer = 0

        Dim ERR As COMM_ERRORS
        Dim BUSarr As _BUS_DEVICES_AVAILABLE

        ' Old children are dropped so that scanning a node again does not add duplicate entries.
        ' All channels are closed so that only this one is open during the scan.
        PARENTnode.Nodes.Clear()
        COMM.CLOSE_ALL()

        '------------------------------------
        '------------------------------------
        '------------------------------------
        ERR = COMM.CHANNEL(IDX).devOPEN()
        COMM.CHANNEL(IDX).thWAIT_COMPLETE()
        If ERR <> COMM_ERRORS.OK Then
            ' A failed open is shown as a child node instead of a message box.
            N = PARENTnode.Nodes.Add("Error:" & COMM.CHANNEL(IDX).STATUStoTEXT(ERR))
            Exit Sub
        End If

        '------------------------------------
        '------------------------------------
        '------------------------------------

        BUSarr = Nothing
        ' SCANBUS fills BUSarr with COUNT entries, each an address and a device name.
        ERR = COMM.CHANNEL(IDX).SCANBUS(20, BUSarr)
        If ERR <> COMM_ERRORS.OK Then
            N = PARENTnode.Nodes.Add(COMM.CHANNEL(IDX).STATUStoTEXT(ERR))
        Else
            '------------------------------------
            '------------------------------------
            '------------------------------------
            For idx2 = 0 To BUSarr.COUNT - 1
                N = PARENTnode.Nodes.Add("Bus Adress:" & BUSarr.BUSADDRESS(idx2) & "  " & BUSarr.DEVICENAME(idx2))
                ' Naming the node "ADR" plus the bus address lets the select handler connect to
                ' it.
                N.Name = "ADR" & BUSarr.BUSADDRESS(idx2)
            Next
        End If
        '------------------------------------
        '------------------------------------
        '------------------------------------
        PARENTnode.Expand()
        ' The channel is closed again; when a device is chosen, the select handler reopens it.
        COMM.CLOSE_ALL()

    End Sub
    ''' <summary>
    ''' Closing is cancelled, so the same form instance can be shown again. The device is
    ''' reattached, and startTIMER balances the endTIMER called by a scan.
    ''' </summary>
    Private Sub frmCONNECTION_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.Hide()
        Call attachDMXface()
        Call startTIMER()
        e.Cancel = True
    End Sub

    Private Sub cmdCONNECT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCONNECT.Click

        Dim IDX As Integer
        Dim ERR As COMM_ERRORS
        Dim N As TreeNode

        ' Both fields must be filled; otherwise the click does nothing.
        If txtIPADRESS.Text = "" Then Exit Sub
        If txtPORT.Text = "" Then Exit Sub

        ' Port text without digits gives port 0, whose connect error SCAN_BUS lists under the node.
        IDX = COMM.addIPADDRESS(txtIPADRESS.Text, toINTEGER(txtPORT.Text))
        ' addIPADDRESS returns the index of the channel for this address. If the open fails, a
        ' message box reports it and no node is added.
        ERR = COMM.CHANNEL(IDX).devOPEN
        DMXface.LCD_SEND_SHUTUP(20)
        DMXface.LCD_SEND_SHUTUP(20)
        If ERR <> COMM_ERRORS.OK Then
            MsgBox("Connect:" & COMM.CHANNEL(IDX).STATUStoTEXT(ERR))
            Exit Sub
        End If
        N = tvCONNECTIONS.Nodes.Add("IP Adress: " & txtIPADRESS.Text & " Port:" & txtPORT.Text)
        N.Name = IDX.ToString
        ' On success the bus is scanned at once, so its devices appear under the new node.
        SCAN_BUS(N, IDX)

    End Sub


End Class
