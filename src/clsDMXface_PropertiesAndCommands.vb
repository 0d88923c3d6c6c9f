' Talks to a DMXface device through myCOMM. Each public method sends a short command string (a
' command letter followed by argument characters) with a timeout and the bus address, then decodes
' the reply into shared state such as STATUS, SETUP, the port arrays, scenes and programs.
' GETPROPERTIES parses the identification reply and sizes every array and sets the feature flags
' from it. It must therefore run before LOADSETUP, whose XRGB, DALI and MIDI branches depend on
' those flags, and before setOUTPORTbyNUMBER, which checks against OUTPORT's length.
' applyRXtoSTATUS unpacks a polled status reply into the port bits and status fields.
Imports System.Runtime.InteropServices
Partial Public Class clsDMXface

#Region "VALUES"


    'property edition:

#End Region

    ''' <summary>
    ''' Decodes a 10 to 14 character status reply by character index. Shorter or longer replies
    ''' change nothing. Optional tail bytes are read only when the length reaches them.
    ''' </summary>
    Private Sub applyRXtoSTATUS(ByVal myresp As String)

        Dim byteVALUE As Integer = 0
        'extract TRIGGER STATUS DIGITALAUS
        If myresp.Length >= 10 And myresp.Length <= 14 Then
            ' Input bits form a 24-bit value: char 1 is the low byte, char 9 the middle byte and
            ' char 8 the high byte. For example, char 1 = 5 and char 9 = 1 give 5 + 256 = 261,
            ' which sets inputs 0, 2 and 8.
            byteVALUE = Asc(myresp(1))
            byteVALUE += Asc(myresp(9)) << 8
            byteVALUE += Asc(myresp(8)) << 16

            For i As Integer = 0 To INPORT.Length - 1
                ' Each port receives its own masked bit value (for example 4 for port 2), so a set
                ' bit is nonzero rather than 1. Only as many bits as INPORT has entries are read.
                INPORT(i).DIGITAL = (2 ^ i) And byteVALUE
            Next

            ' Output bits use char 2 as the low byte. Char 10 supplies the high byte only when the
            ' reply has 11 or more characters.
            byteVALUE = Asc(myresp(2))
            If myresp.Length >= 11 Then
                byteVALUE += Asc(myresp(10)) << 8
            End If

            If myresp.Length > 13 Then
                STATUS.DMX_MASTER = Asc(myresp(11))
            Else
                ' Replies of 13 characters or fewer carry no master level, so full level is
                ' assumed.
                STATUS.DMX_MASTER = 255 ' set full power (255)
            End If

            For i As Integer = 0 To OUTPORT.Length - 1
                OUTPORT(i).DIGITAL = (2 ^ i) And byteVALUE
            Next

            'extract MISC. values
            byteVALUE = Asc(myresp(4))
            STATUS.TIMERblock = (byteVALUE And 1)
            STATUS.ERRinnerLOOP = (byteVALUE And &H80)
            STATUS.ERRflashWRITE = (byteVALUE And &H40)   'Flash Write Error 
            STATUS.TIMER_STATUS = Asc(myresp(3))

            STATUS.LAST_SCENE_TRIG = Asc(myresp(0))
            STATUS.LAST_SCENE_TMR = Asc(myresp(6))
            STATUS.LAST_SCENE_PG = Asc(myresp(7))

            byteVALUE = Asc(myresp(5))
            STATUS.DMXreadMODE = (byteVALUE And 1)
            STATUS.DMXreadNOTavailable = (byteVALUE And &H80)
        End If

    End Sub

    ''' <summary>
    ''' Fetches the identification string with "V" and extracts counts that follow the markers
    ''' "Ch:", "Sz:", "Tg:", "In:", "Out:", "Pg:" and "Seq:", plus the version after "Ver:". It then
    ''' reallocates the channel, scene, trigger, port, program and sequence arrays to those sizes,
    ''' and sets feature flags from keyword presence. An empty reply returns
    ''' RECEIVE_TIMOUT_FRAME_ERROR. Any exception while parsing returns Wrong_Packet_Received.
    ''' </summary>
    Public Function GETPROPERTIES() As COMM_ERRORS
        ' Cleared first, so a failed or partial read leaves the loaded flag false.
        DMXface_PROPERTYS_LOADED = False

        If IsNothing(myCOMM) = True Then

            Return COMM_ERRORS.Invalid_Index
        End If
        Dim RESULTAT As String = ""

        Dim devnr As Integer = 0

        Try
            Dim result As COMM_ERRORS = myCOMM.SEND("V", RESULTAT, 500, myBUSADDRESS)

            If result <> 0 Then
                Return result

            End If

            If Not RESULTAT = "" Then
                Kennung = RESULTAT
                'Legacy.....
                XEDITION = True  'XEDITION
                If InStr(Kennung.ToUpper, "DMXFACEXH") <> 0 Then Modell = "DMXfaceXH"
                If InStr(Kennung.ToUpper, "DMXFACEXE") <> 0 Then Modell = "DMXfaceXE"

                ' Both port arrays are emptied before parsing, so code that loops over their
                ' lengths sees no ports until the "In:" and "Out:" counts are reached.
                ReDim INPORT(-1)   '=> alle leeren
                ReDim OUTPORT(-1)   '=> alle leeren

                Dim sprungMARK As Integer

                sprungMARK = InStr(Kennung, "Ch:")
                DMX_LIMIT_TOTAL = toINTEGER(Mid(Kennung, sprungMARK + 3, 3), False)
                ' More than 224 channels selects the larger layout. For example, "Ch:512" gives
                ' 224 scene channels, an 8-bit limit of 255, 32 LCD pages and the pro edition
                ' flag. "Ch:128" caps the scene and 8-bit limits at 128 and uses 16 LCD pages.
                If DMX_LIMIT_TOTAL > 224 Then
                    DMX_LIMIT_SCENE = 224
                    DMX_LIMIT_8BIT = 255
                    TEXTPAGE_LAST_USED = 327
                    LCD_MAX_PAGES = 32
                    DMX_PRO_EDITION = True
                Else
                    DMX_LIMIT_SCENE = DMX_LIMIT_TOTAL
                    DMX_LIMIT_8BIT = DMX_LIMIT_TOTAL
                    TEXTPAGE_LAST_USED = 255
                    LCD_MAX_PAGES = 16
                    DMX_PRO_EDITION = False
                End If
                LCD_DATA = Nothing
                LCD_DATA = New clsLCD_DATA(LCD_MAX_PAGES)

                ReDim DMX_Channels(DMX_LIMIT_TOTAL - 1)

                For devnr = 0 To DMX_Channels.Length - 1
                    DMX_Channels(devnr).INITIALIZE()
                Next

                BASEVALUES.INITIALIZE(DMX_LIMIT_SCENE)


                sprungMARK = InStr(Kennung, "Sz:")
                sprungMARK = toINTEGER(Mid(Kennung, sprungMARK + 3, 3), False)
                ' A count of 0 gives an empty array, because ReDim to -1 is allowed.
                ReDim SCENE(sprungMARK - 1)
                For devnr = 0 To SCENE.Length - 1
                    SCENE(devnr).Initialize(DMX_LIMIT_TOTAL)
                Next
                currentSCENE.Initialize(DMX_LIMIT_TOTAL)

                sprungMARK = InStr(Kennung, "Ver:")

                ' Val reads the four characters after "Ver:", so "5.12" becomes 5.12.
                Version = Val(Mid(Kennung, sprungMARK + 4, 4))
                REMOVE_CMD_REFLECT(Kennung)


                sprungMARK = InStr(Kennung, "Tg:")
                sprungMARK = toINTEGER(Mid(Kennung, sprungMARK + 3, 3), False)
                ReDim TRIGGER(sprungMARK - 1)
                For devnr = 0 To TRIGGER.Length - 1
                    TRIGGER(devnr) = New _TRIGGER_DATA()
                    TRIGGER(devnr).Initialize()
                Next

                sprungMARK = InStr(Kennung, "In:")
                sprungMARK = toINTEGER(Mid(Kennung, sprungMARK + 3, 2), False)
                ReDim INPORT(sprungMARK - 1)

                sprungMARK = InStr(Kennung, "Out:")
                sprungMARK = toINTEGER(Mid(Kennung, sprungMARK + 4, 2), False)
                ReDim OUTPORT(sprungMARK - 1)
                'abfrage gibt schon edition und sonstige - flags 
                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                sprungMARK = InStr(Kennung, "Pg:")
                sprungMARK = toINTEGER(Mid(Kennung, sprungMARK + 3, 2), False)

                ReDim PROGRAM(sprungMARK - 1)

                ' The program record size is chosen from the Version held by smartCONNECT.DMXface.
                ' Exactly 5.11 gives 4 bytes by 6 lines, 5.12 or later gives 8 by 6, and anything
                ' else gives 4 by 4. Every PROGRAM entry is then initialised with that shape.
                Select Case smartCONNECT.DMXface.Version
                    Case 5.11F
                        BASEVALUES.PROGRAM_BYTES = 4
                        BASEVALUES.PROGRAM_LINES = 6

                    Case Is >= 5.12F
                        BASEVALUES.PROGRAM_BYTES = 8
                        BASEVALUES.PROGRAM_LINES = 6
                    Case Else
                        BASEVALUES.PROGRAM_BYTES = 4
                        BASEVALUES.PROGRAM_LINES = 4

                End Select

                For devnr = 0 To PROGRAM.Length - 1
                    PROGRAM(devnr).Initialize(BASEVALUES.PROGRAM_LINES, BASEVALUES.PROGRAM_BYTES)

                Next

                If InStr(Kennung, "MIDI") <> 0 Then
                    MIDI = 1
                Else
                    MIDI = 0
                End If

                If InStr(Kennung, "DALI") <> 0 Then
                    DALI = 1
                Else
                    DALI = 0
                End If

                If InStr(Kennung, "RS232") <> 0 Then
                    RS232 = 1
                Else
                    RS232 = 0
                End If

                If InStr(Kennung, "XPWM") <> 0 Then
                    XPWM = 1
                    ' With the XPWM feature, the per-output PWM channel setup is read immediately.
                    ' An 18 character reply holds eight 16-bit words with the high byte first:
                    ' chars 1 and 44 give 256 + 44 = 300. Otherwise, 8 or more characters give one
                    ' byte per output.
                    If myCOMM.SEND("p" + vbNullChar, RESULTAT, 100, myBUSADDRESS) = 0 Then

                        If RESULTAT.Length = 18 Then
                            For devnr = 0 To 7
                                SETUP.OUTPORTpwmCHANNEL(devnr) = (Asc(RESULTAT(devnr * 2)) << 8) + Asc(RESULTAT(devnr * 2 + 1))
                            Next
                        Else
                            If RESULTAT.Length >= 8 Then
                                For devnr = 0 To 7
                                    SETUP.OUTPORTpwmCHANNEL(devnr) = STRtoBYTE(RESULTAT, devnr + 1)
                                Next
                            End If
                        End If

                    End If

                End If

                If InStr(Kennung, "XRGB") <> 0 Then
                    XRGB = True
                Else
                    XRGB = False
                End If

                If InStr(Kennung, "ADTG") <> 0 Then
                    AUDIOtrigger = 1
                Else
                    AUDIOtrigger = 0
                End If

                ' "Seq:" is optional. Without it the sequence array becomes empty.
                sprungMARK = InStr(Kennung, "Seq:")
                If sprungMARK <> 0 Then
                    sprungMARK = Val(Mid(Kennung, sprungMARK + 4, 2))

                Else
                    sprungMARK = 0
                End If
                ReDim SEQUENZ(sprungMARK - 1)


                RELAIS = 0
                If InStr(Kennung, "R2X") <> 0 Then RELAIS = 3
                If InStr(Kennung, "RTC") > 0 Then
                    REALTIME = 1
                Else
                    REALTIME = 0
                End If

                If InStr(Kennung, "LANMOD") <> 0 Then
                    LAN_MODUL = 1
                Else
                    LAN_MODUL = 0
                End If


                Name = ""
                Try
                    ' A failure while reading the name is swallowed, so the device name stays
                    ' empty but the properties still load.
                    If myCOMM.SEND("M" + vbNullChar, RESULTAT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
                        Name = Trim(RESULTAT)
                        REMOVE_CMD_REFLECT(Name)
                    End If
                Catch ex As Exception

                End Try


                ' Set before the serial number step, so the arrays and flags count as loaded
                ' whatever that step returns.
                DMXface_PROPERTYS_LOADED = True

                If myCOMM.SEND("N" + vbNullChar, SerienNummer, 200, myBUSADDRESS) = COMM_ERRORS.OK Then
                    REMOVE_CMD_REFLECT(SerienNummer)

                    If SerienNummer.Length > 0 Then
                        ' A first character of 0 or 255 marks an unprogrammed serial number.
                        ' Outside ECP mode, the connection's own serial number is adopted and
                        ' written back padded with NULs to 10 characters. For example, "AB12" is
                        ' sent with six trailing NULs.
                        If Asc(SerienNummer(0)) = 255 Or Asc(SerienNummer(0)) = 0 Then
                            If myCOMM.ECPmode = False Then
                                If myCOMM.SERIALnumber <> "" Then
                                    SerienNummer = myCOMM.SERIALnumber

                                    Dim s As String = myCOMM.SERIALnumber
                                    While s.Length < 10 : s = s & vbNullChar : End While
                                    myCOMM.SEND("N" + Chr(1) + s, RESULTAT, 200, myBUSADDRESS)
                                    SerienNummer_programmed = True
                                End If
                            End If
                        Else
                            ' A programmed number is kept with its NUL padding stripped.
                            SerienNummer = Replace(SerienNummer, vbNullChar, "")
                        End If
                    End If

                End If
            Else
                Return COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR
            End If
        Catch
            Return COMM_ERRORS.Wrong_Packet_Received
        End Try
        Return COMM_ERRORS.OK
    End Function

    Public Function SERIENnummer_READ() As COMM_ERRORS
        Dim myresp As String = ""
        Dim result As COMM_ERRORS = myCOMM.SEND("N" + vbNullChar, myresp, 100, myBUSADDRESS)
        If result = COMM_ERRORS.OK Then
            REMOVE_CMD_REFLECT(myresp)
            SerienNummer = myresp
        End If
        Return result

    End Function

    ''' <summary>
    ''' Both fields are reset before the send, so a failed read leaves them empty and zero.
    ''' </summary>
    Public Function HARDWARESTATUS_READ() As COMM_ERRORS
        Dim myresp As String = ""
        Dim result As COMM_ERRORS = myCOMM.SEND("s", myresp, 100, myBUSADDRESS)
        HARDWARE_STATUS = ""
        FLASH_WRITES = 0
        If result = COMM_ERRORS.OK Then
            If myresp.Length > 3 Then
                ' Needs at least 4 characters. The status text joins the BYTEtoHEX8 output for
                ' positions 1 to 3.
                HARDWARE_STATUS = BYTEtoHEX8(STRtoBYTE(myresp, 1)) + BYTEtoHEX8(STRtoBYTE(myresp, 2)) + BYTEtoHEX8(STRtoBYTE(myresp, 3))
            End If

            If myresp.Length >= 6 Then
                ' The weights are 65536 and 256, so bytes 1, 2 and 3 give 65536 + 512 + 3 = 66051.
                FLASH_WRITES = STRtoBYTE(myresp, 4) * &H10000 + STRtoBYTE(myresp, 5) * &H100 + STRtoBYTE(myresp, 6)
            ElseIf myresp.Length >= 5 Then
                ' A 5 character reply has no low byte, so positions 4 and 5 only supply the upper
                ' 16 bits. Values 1 and 2 give 65536 + 512 = 66048.
                FLASH_WRITES = STRtoBYTE(myresp, 4) * &H10000 + STRtoBYTE(myresp, 5) * &H100
            End If
        End If
        Return result


    End Function

    ''' <summary>
    ''' Sends control character 22 followed by the trigger number as one character.
    ''' </summary>
    Public Function TEST_TRIGGER(ByVal TRIGGERNR As Integer) As COMM_ERRORS
        Dim myresp As String = ""
        Return myCOMM.SEND(Chr(22) + Chr(TRIGGERNR), myresp, 100, myBUSADDRESS)
    End Function

    Public Function TIMER_BLOCK_ON() As COMM_ERRORS
        Dim myresp As String = ""
        ' The local flag changes before the send and is not rolled back if the send fails. The
        ' same holds for the other three toggles below.
        STATUS.TIMERblock = True
        Return myCOMM.SEND("B", myresp, 100, myBUSADDRESS)
    End Function

    Public Function TIMER_BLOCK_OFF() As COMM_ERRORS
        Dim myresp As String = ""
        STATUS.TIMERblock = False
        Return myCOMM.SEND("R", myresp, 100, myBUSADDRESS)
    End Function

    Public Function DMX_READMODE_ON() As COMM_ERRORS
        Dim myresp As String = ""
        STATUS.DMXreadMODE = True
        Return myCOMM.SEND("X" + Chr(1), myresp, 100, myBUSADDRESS)
    End Function

    Public Function DMX_READMODE_OFF() As COMM_ERRORS
        Dim myresp As String = ""
        STATUS.DMXreadMODE = False
        Return myCOMM.SEND("X" + vbNullChar, myresp, 100, myBUSADDRESS)
    End Function

    ''' <summary>
    ''' Sends "1" to clear the inner-loop error and "4" to clear the flash write error, but only for
    ''' flags that are set. Each flag is cleared locally regardless of the send result, and the
    ''' result of the last send made is returned.
    ''' </summary>
    Public Function RESET_ERRORS() As COMM_ERRORS
        Dim myresp As String = ""
        Dim result As COMM_ERRORS

        If STATUS.ERRinnerLOOP Then
            result = myCOMM.SEND("1", myresp, 100, myBUSADDRESS)
            STATUS.ERRinnerLOOP = False
        End If

        If STATUS.ERRflashWRITE Then
            result = myCOMM.SEND("4", myresp, 100, myBUSADDRESS)
            STATUS.ERRflashWRITE = False
        End If

        Return result
    End Function


    ''' <summary>
    ''' Packs the low 16 bits of the mask into two bytes, low byte first. Bits 16 to 31 are dropped.
    ''' For example, mask &amp;H0105 with ONOFF 3 sends state 1 followed by bytes 5 and 1.
    ''' </summary>
    Public Function setOUTPORTbyBITMASK(ByVal ONOFF As Integer, ByVal BITMASK As UInt32) As COMM_ERRORS

        Dim myresp As String = ""

        ONOFF = ONOFF And 1
        Dim AND1 As Int64 = &HFF And BITMASK
        Dim AND2 As Int64 = (&HFF00 And BITMASK) >> 8
        Return myCOMM.SEND("u" + Chr(ONOFF) + Chr(AND1) + Chr(AND2), myresp, 100, myBUSADDRESS)


    End Function


    Public Function setOUTPORTbyNUMBER(ByVal ONOFF As Integer, ByVal OUTPORTnr As Integer) As COMM_ERRORS

        Dim myresp As String = ""

        ' Only bit 0 counts, so 2 switches the output off and 3 switches it on.
        ONOFF = ONOFF And 1

        ' Only the device's outputs are accepted. OUTPORT is updated only on a successful send.
        If OUTPORTnr < 0 Or OUTPORTnr > OUTPORT.Length - 1 Then Return COMM_ERRORS.Invalid_Index
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("v" + Chr(OUTPORTnr) + Chr(ONOFF), myresp, 100, myBUSADDRESS)

        If RESULT = COMM_ERRORS.OK Then
            OUTPORT(OUTPORTnr).DIGITAL = ONOFF
        End If

        Return RESULT


    End Function

    Public Function CALLSZENEorPG(ByVal SZENEN_PGNR As Integer) As COMM_ERRORS

        ' Numbers wrap into one byte, so 257 calls 1.
        SZENEN_PGNR = SZENEN_PGNR And 255
        Dim myresp As String = ""
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("P" + Chr(SZENEN_PGNR), myresp, 100, myBUSADDRESS)

        If RESULT = COMM_ERRORS.OK Then

            ' Records the call in the STATUS of smartCONNECT.DMXface, not through this instance's
            ' own STATUS field.
            smartCONNECT.DMXface.STATUS.LAST_SCENE_TRIG = SZENEN_PGNR

        End If
        '> 128 = PG
        Return RESULT

    End Function

    Public Function RS232_getLASTdata(ByRef SERIALDATA As String, Optional ByVal SERIALPORT As Integer = 0) As COMM_ERRORS
        Dim resp As String = ""
        Dim serialPORTnr As Integer = 2

        ' Port 1 uses sub-command 18. Port 0, and any other value, uses sub-command 2.
        If SERIALPORT = 1 Then serialPORTnr = 18

        Dim myresult As COMM_ERRORS = myCOMM.SEND("w" + Chr(serialPORTnr), resp, 100, myBUSADDRESS)
        If myresult = COMM_ERRORS.OK Then

            ' An empty reply or a leading zero byte means no data. Otherwise the first character
            ' is a header and is dropped.
            If resp = "" Then
                SERIALDATA = ""
            ElseIf Asc(resp(0)) = 0 Then
                SERIALDATA = ""
            Else
                SERIALDATA = Mid(resp, 2)
            End If
        End If
        ' When the send fails, SERIALDATA keeps the caller's value and is still passed through
        ' REMOVE_CMD_REFLECT.
        REMOVE_CMD_REFLECT(SERIALDATA)
        Return myresult

    End Function

    Public Function DALIgetLASTDATA(ByRef DALIDATA As String) As COMM_ERRORS

        Dim myresult As COMM_ERRORS = myCOMM.SEND("2" + Chr(2), DALIDATA, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(DALIDATA)
        Return myresult

    End Function


    Public Function RTCtimeREAD() As COMM_ERRORS

        SETUP.RTC_DATESTRING = ""
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("ZG", SETUP.RTC_DATESTRING, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(SETUP.RTC_DATESTRING)
        Return RESULT

    End Function

    Public Function RTCtimeWRITE() As COMM_ERRORS
        Dim myresp As String = ""
        ' Refuses an empty date string. Any other string is appended verbatim to "ZS", so it must
        ' already be in the device's format.
        If SETUP.RTC_DATESTRING = "" Then
            Return COMM_ERRORS.INVALID_ARGS
        Else
            Return myCOMM.SEND("ZS" + SETUP.RTC_DATESTRING, myresp, 100, myBUSADDRESS)

        End If

    End Function

    Public Function IRcaptureDATA(ByRef IRDATA As String) As COMM_ERRORS
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("I" + vbNullChar, IRDATA, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(IRDATA)
        Return RESULT

    End Function

    Public Function IRcaptureRESET() As COMM_ERRORS
        Dim resp As String = ""
        Return myCOMM.SEND("I" + Chr(1), resp, 100, myBUSADDRESS)

    End Function

    Public Function IRseqSTATUS(ByRef IRSTATUS As Byte) As COMM_ERRORS
        Dim resp As String = ""
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("i" + Chr(2), resp, 100, myBUSADDRESS)
        If RESULT = COMM_ERRORS.OK Then
            ' An OK send with an empty reply is reported as unexpected data, and IRSTATUS keeps
            ' its previous value.
            If resp = "" Then Return COMM_ERRORS.Non_Expected_Data_Received
            IRSTATUS = Asc(resp(0))
        End If
        Return RESULT

    End Function

    Public Function IRseqGETDATA(ByRef IRSEQUENZDATA As String) As COMM_ERRORS
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("i" + Chr(3), IRSEQUENZDATA, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(IRSEQUENZDATA)
        Return RESULT
    End Function

    Public Function IRseqCAPTUREenable() As COMM_ERRORS
        Dim resp As String = ""
        Return myCOMM.SEND("i" + Chr(1), resp, 100, myBUSADDRESS)
    End Function

    Public Function MIDIgetLASTevent(ByRef MIDIDATA As String) As COMM_ERRORS
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("m", MIDIDATA, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(MIDIDATA)
        Return RESULT
    End Function

    Public Function SEQUENCEplay(SEQUENZnr As Integer) As COMM_ERRORS
        Dim resp As String = ""
        Return myCOMM.SEND("j" + Chr(2) + Chr(SEQUENZnr), resp, 100, myBUSADDRESS)
    End Function


    Public Function TIMERgetSTATUS(ByRef TIMERstatus As String) As COMM_ERRORS
        Dim RESULT As COMM_ERRORS = myCOMM.SEND("b", TIMERstatus, 100, myBUSADDRESS)
        REMOVE_CMD_REFLECT(TIMERstatus)
        Return RESULT
    End Function

    Public Function CHARbufferREAD(ByVal CHARBUFFERnr As Integer) As COMM_ERRORS
        ' Buffers 0 to 7 map to second command bytes 225 to 232.
        If CHARBUFFERnr < 0 Or CHARBUFFERnr > 7 Then Return COMM_ERRORS.INVALID_ARGS
        Dim resp As String = ""
        Dim RESULT As COMM_ERRORS = myCOMM.SEND(Chr(27) + Chr(CHARBUFFERnr + 225), resp, 100, myBUSADDRESS)
        If RESULT <> COMM_ERRORS.OK Then Return RESULT
        ' The first character gives the text length and the second is skipped. For example, a
        ' length of 3, any character, then "HELLO" stores "HEL". Replies shorter than 2 characters
        ' clear the buffer.
        If resp.Length >= 2 Then
            Dim t_length As Integer = Asc(resp(0))
            CHARbuffer(CHARBUFFERnr) = Mid(resp, 3)
            CHARbuffer(CHARBUFFERnr) = Mid(CHARbuffer(CHARBUFFERnr), 1, t_length)

        Else
            CHARbuffer(CHARBUFFERnr) = ""
        End If
        Return RESULT
    End Function

    ''' <summary>
    ''' Clears SETUP, then runs a fixed series of independent queries. Each query fills its fields
    ''' only when its send succeeds and the reply is long enough; otherwise those fields keep their
    ''' cleared values. Once myCOMM exists, setupLOADED is set and OK is returned whichever queries
    ''' failed.
    ''' </summary>
    Public Function LOADSETUP() As COMM_ERRORS

        If IsNothing(myCOMM) = True Then
            Return COMM_ERRORS.Invalid_Index
        End If

        Dim COUNT As Integer = 0


        SETUP.SET_EMPTY()
        Dim RESULT As String = ""

        If myCOMM.SEND("H" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 2 Then
                SETUP.STARTSCENE = STRtoBYTE(RESULT, 2)
            End If
        End If

        If myCOMM.SEND("p" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then

            If RESULT.Length = 10 Then
                ' Ten character replies below version 5.12 carry one plain channel byte per
                ' output.
                If smartCONNECT.DMXface.Version < 5.12F Then
                    For COUNT = 0 To 7
                        SETUP.OUTPORTpwmCHANNEL(COUNT) = STRtoBYTE(RESULT, COUNT + 1)
                    Next
                Else
                    For COUNT = 0 To 7

                        Dim FUNCTION_and_INVERT_and_LOWBYTE As Integer = Asc(RESULT(COUNT))
                        ' From 5.12 on, the low 7 bits hold the channel and bit 7 adds the 32768
                        ' flag, but only for a nonzero channel. For example, &H85 gives 5 + 32768
                        ' = 32773, while &H80 gives 0.
                        SETUP.OUTPORTpwmCHANNEL(COUNT) = FUNCTION_and_INVERT_and_LOWBYTE And 127
                        If SETUP.OUTPORTpwmCHANNEL(COUNT) > 0 Then
                            If (FUNCTION_and_INVERT_and_LOWBYTE And &H80) <> 0 Then
                                SETUP.OUTPORTpwmCHANNEL(COUNT) += 1 << 15
                            End If
                        End If


                    Next
                End If
            End If
            If RESULT.Length = 18 Then
                For COUNT = 0 To 7
                    Dim FUNCTION_and_INVERT_and_LOWBYTE As Integer = (Asc(RESULT(COUNT * 2)) << 8) + Asc(RESULT(COUNT * 2 + 1))
                    ' Eighteen character replies hold 16-bit words with the high byte first,
                    ' masked to keep bit 15 and the low 10 bits. For example, &HFC2A becomes
                    ' &H802A.
                    SETUP.OUTPORTpwmCHANNEL(COUNT) = FUNCTION_and_INVERT_and_LOWBYTE And &H83FF ' &b1000001111111111

                Next
            End If


        End If

        If myCOMM.SEND("t" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 1 Then
                SETUP.INPORTmeasure = Asc(RESULT)
            End If
        End If

        'RGB Channel
        If XRGB Then
            If myCOMM.SEND("r" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
                If RESULT.Length > 0 Then SETUP.RGBstartCHANNEL = STRtoBYTE(RESULT, 1)
                If RESULT.Length > 1 Then SETUP.RGBclkDIVIDER = STRtoWORD(RESULT, 2)
                If RESULT.Length = 6 Then
                    ' A 6 character reply supplies a high byte for the start channel. A start byte
                    ' of 10 with char 3 = 1 gives 266.
                    SETUP.RGBstartCHANNEL += Asc(RESULT(3)) * &H100S
                End If
            End If
        End If


        If myCOMM.SEND("l" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 2 Then
                SETUP.LEDgreen = STRtoBYTE(RESULT, 1)
                SETUP.LEDorange = STRtoBYTE(RESULT, 2)
            End If
            If RESULT.Length >= 3 Then
                SETUP.LEDblue = STRtoBYTE(RESULT, 3)
            End If
        End If

        If myCOMM.SEND("M" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            Name = RESULT
            REMOVE_CMD_REFLECT(Name)
        End If

        If myCOMM.SEND("J" + vbNullChar, RESULT, 200, myBUSADDRESS) = COMM_ERRORS.OK Then
            ' This reply has no length check, and it uses a longer 200 ms timeout.
            SETUP.BUSaddress = STRtoBYTE(RESULT, 1)
        End If


        If myCOMM.SEND("w" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 2 Then
                ' Two characters give only parity and baud. The mode, DMX start and window are
                ' reset so that values from an older reply cannot persist.
                SETUP.SerialPort1_PARITY = Asc(RESULT(0))
                SETUP.SerialPort1_BAUD = Asc(RESULT(1))
                SETUP.SerialPort1_DMXSTART = 0
                SETUP.SerialPort1_MODE = 0
                SETUP.SerialPort1_DMX_WINDOW = 0

                'wurde nach langem (endlich) funktioniert mit neuer firmware ab r5.08


            End If
            If RESULT.Length >= 5 Then
                SETUP.SerialPort1_MODE = Asc(RESULT(2))
                SETUP.SerialPort1_DMXSTART = Asc(RESULT(3))
                SETUP.SerialPort1_DMX_WINDOW = Asc(RESULT(4))
            End If

            If RESULT.Length = 8 Then
                ' An 8 character reply adds char 5 as the high byte of the DMX start. Start 10
                ' with char 5 = 2 gives 522.
                SETUP.SerialPort1_DMXSTART += Asc(RESULT(5)) * &H100S
            End If

        End If

        If myCOMM.SEND("w" + Chr(16), RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 5 Then

                SETUP.SerialPort2_PARITY = Asc(RESULT(0))
                SETUP.SerialPort2_BAUD = Asc(RESULT(1))
                SETUP.SerialPort2_MODE = Asc(RESULT(2))
                SETUP.SerialPort2_DMXSTART = Asc(RESULT(3))
                SETUP.SerialPort2_DMX_WINDOW = Asc(RESULT(4))


            End If

            If RESULT.Length = 8 Then
                SETUP.SerialPort2_DMXSTART += Asc(RESULT(5)) * &H100S
            End If


        Else

            ' If port 2 cannot be queried, its settings are derived from the DALI or MIDI feature
            ' flags set by GETPROPERTIES. DALI is checked first.
            If DALI = 1 Then
                If myCOMM.SEND("2" + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK AndAlso RESULT.Length >= 2 Then
                    SETUP.SerialPort2_PARITY = 0
                    SETUP.SerialPort2_BAUD = 0
                    ' The DALI reply stores the start one lower, hence the + 1. Its second byte
                    ' holds the window in the low 7 bits and a mode bit in bit 7. For example,
                    ' &H83 gives window 3 and mode 41, and &H03 gives mode 40.
                    SETUP.SerialPort2_DMXSTART = Asc(RESULT(0)) + 1
                    SETUP.SerialPort2_DMX_WINDOW = Asc(RESULT(1)) And 127
                    If (Asc(RESULT(1)) And 128) <> 0 Then
                        SETUP.SerialPort2_MODE = 41 'boole!!
                    Else
                        SETUP.SerialPort2_MODE = 40 'mischbetrieb unmöglich!
                    End If

                End If
            ElseIf MIDI = 1 Then
                SETUP.SerialPort2_MODE = 30
                SETUP.SerialPort2_PARITY = 0
                SETUP.SerialPort2_BAUD = 0
                SETUP.SerialPort2_DMXSTART = 0
                SETUP.SerialPort2_DMX_WINDOW = 0


            End If

        End If

        ' Reads the active send settings from the first three reply characters. Shorter replies
        ' leave them cleared.
        If myCOMM.SEND(Chr(24) + vbNullChar, RESULT, 100, myBUSADDRESS) = COMM_ERRORS.OK Then
            If RESULT.Length >= 3 Then
                SETUP.ACTIVE_SEND_MODE = Asc(RESULT(0))
                SETUP.ACTIVE_SEND_ITEM = Asc(RESULT(1))
                SETUP.ACTIVE_SEND_ADR = Asc(RESULT(2))
            End If

        End If

        SETUP.setupLOADED = True
        Return COMM_ERRORS.OK

    End Function


End Class
