''' <summary>
''' The frame reader of COMM_CHANNEL.
''' </summary>
Public Class FrameReaderTests

    <Fact>
    Public Sub Send_ReadsShortAndLongFrames_AndEcpAddresses_WithEveryByteValue()
        ' 300 characters are more than one length byte can count, so this reply needs the long
        ' frame form.
        Dim LONGdata As New String("x"c, 300)
        ' Four canned replies, one per SEND in call order: a short frame whose length byte 3
        ' covers "O", 0xE4 and "K"; a long frame led by 1 whose two length bytes 1 and 44 give 1 *
        ' 256 + 44 = 300; and two address-mode frames whose data starts with 0xE0 and then an
        ' address, 3 in the first and 5 in the second.
        Using PEER As New RawPeer(Chr(2) & Chr(3) & "O" & Chr(&HE4) & "K" & Chr(3),
                                  Chr(1) & Chr(44) & Chr(1) & LONGdata & Chr(3),
                                  Chr(2) & Chr(4) & Chr(&HE0) & Chr(3) & "hi" & Chr(3),
                                  Chr(2) & Chr(4) & Chr(&HE0) & Chr(5) & "hi" & Chr(3))
            Dim CH As COMM_CHANNEL = PEER.CHANNEL()
            Dim RESP As String = ""
            ' 0xFF goes out as is and 0xE4 comes back as is, as the bytes checked at the end
            ' confirm for the request.
            Assert.Equal(COMM_ERRORS.OK, CH.SEND("V" & Chr(&HFF), RESP, 100, 0))
            Assert.Equal("O" & Chr(&HE4) & "K", RESP)
            Assert.Equal(COMM_ERRORS.OK, CH.SEND("F", RESP, 100, 0))
            Assert.Equal(LONGdata, RESP)

            CH.ECPmode = True
            ' With ECPmode on, the last argument 3 is the address; the request carries it ahead of
            ' 0xE0 and the command, while the reply carries 0xE0 before its address.
            Assert.Equal(COMM_ERRORS.OK, CH.SEND("M" & Chr(0), RESP, 100, 3))
            Assert.Equal("hi", RESP)
            ' This reply names address 5 instead of 3, so the same call is refused.
            Assert.Equal(COMM_ERRORS.Wrong_Packet_Received, CH.SEND("M" & Chr(0), RESP, 100, 3))
            ' WAIT polls until the peer has every request: 5 + 4 bytes for the two plain frames
            ' (start, length, data, end) and 7 for each address-mode frame.
            Assert.True(PanelSession.WAIT(Function() PEER.RECEIVED.Count = 5 + 4 + 7 + 7))
            Assert.Equal(New Byte() {2, 2, &H56, &HFF, 3}, PEER.RECEIVED.Take(5))
            ' Skipping the two plain frames (9 bytes) lands on the first address-mode request,
            ' where length 4 counts address 3, 0xE0, "M" and the zero byte.
            Assert.Equal(New Byte() {2, 4, 3, &HE0, &H4D, 0, 3}, PEER.RECEIVED.Skip(9).Take(7))
        End Using
    End Sub

    <Fact>
    Public Sub Send_SkipsANoiseByte_WrongEndByteClosesTheLink_ATimeoutKeepsItOpen()
        ' The stray "x" before the start byte is passed over, and the frame after it still reads
        ' as "OK".
        Using PEER As New RawPeer("x" & Chr(2) & Chr(2) & "OK" & Chr(3))
            Dim RESP As String = ""
            Assert.Equal(COMM_ERRORS.OK, PEER.CHANNEL().SEND("V", RESP, 100, 0))
            Assert.Equal("OK", RESP)
        End Using
        Using PEER As New RawPeer(Chr(2) & Chr(2) & "AB" & Chr(4))
            Dim CH As COMM_CHANNEL = PEER.CHANNEL()
            Dim RESP As String = ""
            ' End byte 4 where 3 is expected fails the frame and leaves the channel in CLOSED_ERR.
            Assert.Equal(COMM_ERRORS.INVALID_FRAME_ETX_CHARACTER, CH.SEND("V", RESP, 100, 0))
            Assert.Equal(G_STATUS.CLOSED_ERR, CH.CONN_STATUS)
        End Using
        Using PEER As New RawPeer()
            Dim CH As COMM_CHANNEL = PEER.CHANNEL()
            Dim RESP As String = ""
            ' With nothing queued the read times out; unlike a bad end byte, this leaves the
            ' status OPEN.
            Assert.Equal(COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR, CH.SEND("V", RESP, 20, 0))
            Assert.Equal(G_STATUS.OPEN, CH.CONN_STATUS)
        End Using
    End Sub

    <Fact>
    Public Sub ScanBus_ReadsEachReplyByItsLength_AlsoBeyondTheAddressRange_AndWithoutData()
        ' Both replies arrive in one stream, so the reader must split them by length byte: 8
        ' covers 0xE0, 3, "Eins", 0x95 and 3, and 2 covers only 0xE0 and 5.
        Using PEER As New RawPeer(Chr(2) & Chr(8) & Chr(&HE0) & Chr(3) & "Eins" & Chr(&H95) & Chr(3) & Chr(3) &
                                  Chr(2) & Chr(2) & Chr(&HE0) & Chr(5) & Chr(3))
            Dim BUS As New _BUS_DEVICES_AVAILABLE
            Assert.Equal(COMM_ERRORS.OK, PEER.CHANNEL().SCANBUS(0, BUS))
            Assert.Equal({3, 5}, BUS.BUSADDRESS)
            ' The second reply has no bytes after its address, which yields an empty name and a
            ' product code of 0.
            Assert.Equal({"Eins", ""}, BUS.DEVICENAME)
            Assert.Equal({3, 0}, BUS.PRODUCT_CODE)
        End Using
    End Sub
End Class

''' <summary>
''' The status decoding of getallSTATUS.
''' </summary>
Public Class StatusTests

    <Fact>
    Public Sub GetAllStatus_DecodesPortsInputsValuesAndChannels_AndRejectsAShortReply()
        ' S(34) gives 35 characters, matching the length byte of the first reply; all start at
        ' zero so only the bytes set below carry bits.
        Dim S(34) As Char
        For I As Integer = 0 To S.Length - 1
            S(I) = Chr(0)
        Next
        ' Output bits are read high byte first: S(3) = 4 sets bit 2, giving output 2, and S(1) = 1
        ' sets bit 0 of the byte for outputs 16 to 23, giving output 16.
        S(1) = Chr(1) : S(3) = Chr(4)
        ' S(9) = 0x80 and S(12) = 1 set the outer ends of the bus inputs, 31 and 0; S(15) = 0x81
        ' sets bits 7 and 0, read back as inputs 0 and 7.
        S(9) = Chr(&H80) : S(12) = Chr(1)
        S(15) = Chr(&H81)
        ' S(16) and S(23) are the analog values of inputs 0 and 7.
        S(16) = Chr(11) : S(23) = Chr(18)
        ' Bytes 24 to 31 become the analog values of bus inputs 0, 1, 8, 9, 16, 17, 24 and 25 in
        ' that order, as checked below.
        For I As Integer = 0 To 7
            S(24 + I) = Chr(30 + I)
        Next
        ' DMX values start at byte 32, so channels 0 and 2 get 200 and 202 and channel 1 stays 0.
        S(32) = Chr(200) : S(34) = Chr(202)
        Dim STATUSreply As String = New String(S)
        ' The second reply keeps only the first 30 bytes, with a matching length byte.
        Using PEER As New RawPeer(Chr(2) & Chr(35) & STATUSreply & Chr(3), Chr(2) & Chr(30) & STATUSreply.Substring(0, 30) & Chr(3))
            Dim D As New clsDMXface
            D.INITIALIZE()
            D.myCOMM = PEER.CHANNEL()
            ' The decoder fills these arrays; sizing them here gives outputs 0 to 23 and inputs 0
            ' to 7 to check.
            ReDim D.OUTPORT(23)
            ReDim D.INPORT(7)
            Assert.Equal(COMM_ERRORS.OK, D.getallSTATUS(3))
            Assert.Equal({2, 16}, Enumerable.Range(0, 24).Where(Function(I) D.OUTPORT(I).DIGITAL = 1))
            Assert.Equal({0, 7}, Enumerable.Range(0, 8).Where(Function(I) D.INPORT(I).DIGITAL = 1))
            Assert.Equal({0, 31}, Enumerable.Range(0, 32).Where(Function(I) D.BUSINPORT(I).DIGITAL = 1))
            Assert.Equal({11, 18}, {D.INPORT(0).ANALOG, D.INPORT(7).ANALOG})
            Assert.Equal({30, 31, 32, 33, 34, 35, 36, 37}, {0, 1, 8, 9, 16, 17, 24, 25}.Select(Function(I) D.BUSINPORT(I).ANALOG))
            Assert.Equal({200, 0, 202}, D.DMX_Channels.Take(3).Select(Function(C) C.VALUE))

            ' The short reply is refused and nothing is overwritten: channel 0 still holds 200
            ' from the first call.
            Assert.Equal(COMM_ERRORS.Non_Expected_Data_Received, D.getallSTATUS(3))
            Assert.Equal(200, D.DMX_Channels(0).VALUE)
        End Using
    End Sub
End Class

''' <summary>
''' The command strings the send thread takes from SENDstack.
''' </summary>
Public Class SendStackTests

    <Fact>
    Public Sub Channels_GoOutAsK_OrAsUOnAProController_LastValueWins_AndTheListEmpties()
        ' _DATASEND reads the shared DMXface for the edition flag, so a new one is set up; the K
        ' result shows the flag is off after INITIALIZE.
        DMXface = New clsDMXface
        DMXface.INITIALIZE()
        Dim STACK As New _DATASEND
        Dim OUT As String = ""
        ' Channel 1 is added twice and only the later value 7 is sent, so 300 never reaches the
        ' output.
        STACK.addDMXOUTchannel(1, 300)
        STACK.addDMXOUTchannel(20, 9)
        STACK.addDMXOUTchannel(1, 7)
        Assert.True(STACK.getDMXsendDATA(OUT))
        ' Each pair is the channel less one and its value: 1 becomes 0 with 7, and 20 becomes 19
        ' with 9.
        Assert.Equal("K" & Chr(0) & Chr(7) & Chr(19) & Chr(9), OUT)
        ' Taking the data empties the list, so a second call has nothing to send.
        Assert.False(STACK.getDMXsendDATA(OUT))

        DMXface.DMX_PRO_EDITION = True
        STACK.addDMXOUTchannel(300, -4)
        Assert.True(STACK.getDMXsendDATA(OUT))
        ' On the other edition the command letter becomes U, and the negative value goes out as a
        ' zero byte.
        Assert.Equal("U" & Chr(2) & Chr(1) & Chr(44) & Chr(0), OUT)
    End Sub

    <Fact>
    Public Sub OutputsScenesProgramsAndTriggers_BuildTheirCommands()
        DMXface = New clsDMXface
        DMXface.INITIALIZE()
        ' PROGRAM gets indices 0 to 39, so program 33 below has an entry.
        ReDim DMXface.PROGRAM(39)
        Dim STACK As New _DATASEND
        Dim OUT As String = ""
        STACK.addOUTPORT(3, 5)
        STACK.addOUTPORT(1, 0)
        ' Output 3 is set twice; only its last value, 0, is sent.
        STACK.addOUTPORT(3, 0)
        Assert.True(STACK.getOUTPORTsendDATA(OUT))
        Assert.Equal("v" & Chr(2) & Chr(0) & Chr(0) & Chr(0), OUT)

        STACK.addSZENE(4)
        STACK.addPROGRAM(1)
        ' Scene 4 is added twice but appears once in the command.
        STACK.addSZENE(4)
        STACK.addPROGRAM(33)
        Assert.True(STACK.getSZENEsendDATA(OUT))
        Assert.Equal("P" & Chr(4) & Chr(224) & Chr(200), OUT)

        STACK.addTRIGGER(2)
        STACK.addTRIGGER(2)
        Assert.True(STACK.getTRIGGERsendDATA(OUT))
        ' Trigger 2, added twice, comes out as a single two-byte command.
        Assert.Equal(Chr(22) & Chr(1), OUT)
        ' Or, unlike OrElse, calls all three getters, so each list is checked for being emptied by
        ' the calls above.
        Assert.False(STACK.getSZENEsendDATA(OUT) Or STACK.getOUTPORTsendDATA(OUT) Or STACK.getTRIGGERsendDATA(OUT))
    End Sub
End Class

''' <summary>
''' The trigger timer conversion of _TIMER_DATA.
''' </summary>
Public Class TimerTests

    <Fact>
    Public Sub Time_IsClampedAndStoredAsFlaggedBcd_AndReadBack()
        Dim T As New _TIMER_DATA
        T.INITIALIZE()
        T.tmrACTIVE = True
        T.tmrTIME = "25:3"
        T.tmrDAYS = "sumo"
        ' REGISTERStoDATA also rewrites tmrTIME into its clamped form, which is what the next
        ' check reads.
        T.tmrDATA = T.REGISTERStoDATA
        ' The hour 25 is held to 23, the minute is padded to two digits, and the seconds are set
        ' to 00.
        Assert.Equal("23:03:00", T.tmrTIME)
        ' Each time part is a BCD byte with the top bit set: 23 becomes 0x23 + 0x80 = 0xA3, 3
        ' minutes becomes 0x83, and zero becomes 0x80.
        Assert.Equal(Chr(&H80) & Chr(&H80) & Chr(&H83) & Chr(&HA3) & Chr(&HC1) & Chr(0) & Chr(0) & Chr(0), T.tmrDATA)

        Dim BACK As New _TIMER_DATA
        BACK.INITIALIZE()
        BACK.tmrDATA = T.tmrDATA
        ' Reading back decodes the same eight bytes; the weekdays return in upper case as MO then
        ' SU, whatever case and order were typed.
        BACK.DATAtoREGISTERS()
        Assert.True(BACK.tmrACTIVE)
        Assert.Equal("23:03:00", BACK.tmrTIME)
        Assert.Equal("MOSU", BACK.tmrDAYS)
        ' No date was set, so none comes back.
        Assert.Equal("", BACK.tmrDATE)

        ' An hour too large to fit gives 00 rather than the clamp to 23.
        T.tmrTIME = "99999999999:5"
        T.REGISTERStoDATA()
        Assert.Equal("00:05:00", T.tmrTIME)
    End Sub

    <Fact>
    Public Sub Date_IsClamped_AndACompleteDateClearsTheWeekdays()
        Dim T As New _TIMER_DATA
        T.INITIALIZE()
        T.tmrACTIVE = True
        ' A bare hour gets minutes and seconds of 00.
        T.tmrTIME = "6"
        T.tmrDATE = "7.13.95"
        T.tmrDAYS = "MOTU"
        Dim DATA As String = T.REGISTERStoDATA
        Assert.Equal("06:00:00", T.tmrTIME)
        ' Month 13 is held to 12 and year 95 to 79.
        Assert.Equal("07.12.79", T.tmrDATE)
        ' From byte 4: a zero weekday byte, since a full date clears MOTU, then day, month and
        ' year as flagged BCD, 0x87, 0x92 and 0xF9.
        Assert.Equal(Chr(0) & Chr(&H87) & Chr(&H92) & Chr(&HF9), DATA.Substring(4))
    End Sub
End Class

''' <summary>
''' The text of a conversion table.
''' </summary>
Public Class ConversionTableTests

    ''' <summary>
    ''' Builds a table with five points whose text is half the point value, then returns a copy
    ''' parsed from its own string form, so every check also covers TABLEtoSTRING and
    ''' CREATEbySTRING.
    ''' </summary>
    Private Shared Function TABLE(ByVal FUNKTION As Byte, ParamArray POINTS() As Integer) As clsKONVERSIONS_TABELLE
        Dim T As New clsKONVERSIONS_TABELLE With {.FUNKTION = FUNKTION, .UNIT = "°C", .KOMMAS = 1, .lowRESPONSE = "kalt", .highRESPONSE = "heiss", .TEXT = "Temperatur"}
        For I As Integer = 0 To 4
            T.TABELLE(I).WERT = POINTS(I)
            T.TABELLE(I).TEXT = (POINTS(I) \ 2).ToString
        Next
        Dim READ As New clsKONVERSIONS_TABELLE
        READ.CREATEbySTRING(T.TABLEtoSTRING)
        Return READ
    End Function

    <Fact>
    Public Sub Interpolation_BetweenPoints_AtPoints_AndOutsideTheRange()
        Dim T As clsKONVERSIONS_TABELLE = TABLE(1, 10, 60, 110, 160, 300)
        Assert.Equal("Temperatur", T.TEXT)
        ' Values below the first point or above the last give the low or high text instead of a
        ' number.
        Assert.Equal("kalt", T.getTEXTfromVALUE(9))
        Assert.Equal("heiss", T.getTEXTfromVALUE(301))
        Assert.Equal("55.0 °C", T.getTEXTfromVALUE(110))
        ' 85 lies between 60 (text 30) and 110 (text 55): 30 + 25 / 50 * 25 = 42.5, shown with one
        ' decimal since KOMMAS is 1.
        Assert.Equal("42.5 °C", T.getTEXTfromVALUE(85))
        ' 235 lies between 160 (text 80) and 300 (text 150): 80 + 75 / 140 * 70 = 117.5.
        Assert.Equal("117.5 °C", T.getTEXTfromVALUE(235))
    End Sub

    <Fact>
    Public Sub NearestText_TakesTheCloserPoint_AnUnknownFunctionShowsTheValue()
        Dim T As clsKONVERSIONS_TABELLE = TABLE(2, 10, 20, 30, 40, 50)
        Assert.Equal("5 °C", T.getTEXTfromVALUE(14))
        ' 15 is as close to 10 as to 20; the tie picks 20, whose text is 10.
        Assert.Equal("10 °C", T.getTEXTfromVALUE(15))
        Dim UNKNOWN As clsKONVERSIONS_TABELLE = TABLE(3, 10, 20, 30, 40, 50)
        ' Function 3 is read back as 0, and such a table prints the raw value and a space but no
        ' unit.
        Assert.Equal(0, UNKNOWN.FUNKTION)
        Assert.Equal("21 ", UNKNOWN.getTEXTfromVALUE(21))
    End Sub

    <Fact>
    Public Sub ChannelReferences_BindChannelsInputsAndBusInputs_AndDropInput24OnAControllerWithFewerInputs()
        Dim D As New clsDMXface
        D.INITIALIZE()
        D.DMX_LIMIT_8BIT = 16
        ReDim D.INPORT(7)
        ' Reference pairs: D 1, I 2, I 24 and I 25.
        Dim T As New clsKONVERSIONS_TABELLE With {.CHANNELS = "D" & Chr(1) & "I" & Chr(2) & "I" & Chr(24) & "I" & Chr(25)}
        T.SETchannelREFERENCES(D)
        ' D 1 binds DMX channel 0 and I 2 binds input 1; I 25 binds bus input 0, so bus inputs are
        ' numbered on from 25.
        Assert.Same(T, D.DMX_Channels(0).PLUGIN)
        Assert.Same(T, D.INPORT(1).PLUGIN)
        Assert.Same(T, D.BUSINPORT(0).PLUGIN)
        ' Input 24 has no slot among the eight inputs, so its pair is removed from CHANNELS.
        Assert.Equal("D" & Chr(1) & "I" & Chr(2) & "I" & Chr(25), T.CHANNELS)
    End Sub
End Class

''' <summary>
''' The saved connection file.
''' </summary>
Public Class ConnectionFileTests

    <Fact>
    Public Sub SaveAndLoad_KeepEveryField_AMissingFileIsNoConnection()
        ' GetTempFileName creates an empty file, which SAVEconnection then writes to.
        Dim FILENAME As String = Path.GetTempFileName
        Dim ITEMS As New INTERFACES
        Dim SAVED As New STARTupCONNECTION
        SAVED.INITIALIZE()
        SAVED.CONNtype = "LAN_PORT"
        SAVED.localUSBdevice = True
        SAVED.BUSaddress = 3
        SAVED.IPaddress = "127.0.0.1"
        SAVED.PORT = "50010"
        SAVED.SERIAL = "A1"
        Assert.Equal(0, ITEMS.SAVEconnection(SAVED, FILENAME))

        Dim LOADED As New STARTupCONNECTION
        Assert.Equal(0, ITEMS.LOADconnection(LOADED, FILENAME))
        Assert.True(LOADED.Valid)
        ' Each field is compared as text, including the flag and the bus address.
        Assert.Equal({"LAN_PORT", "True", "3", "127.0.0.1", "50010", "A1"}, {LOADED.CONNtype, LOADED.localUSBdevice.ToString, LOADED.BUSaddress.ToString, LOADED.IPaddress, LOADED.PORT, LOADED.SERIAL})

        File.Delete(FILENAME)
        ' With the file gone the load returns -1 and resets Valid, even though the same object
        ' loaded fine before.
        Assert.Equal(-1, ITEMS.LOADconnection(LOADED, FILENAME))
        Assert.False(LOADED.Valid)
        ITEMS.END_INTERFACE()
    End Sub
End Class
