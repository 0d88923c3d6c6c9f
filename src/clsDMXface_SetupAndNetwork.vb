' Reads and writes a DMXface device's configuration over the shared myCOMM link, and turns it into
' text. Each device call builds a command string (a command character, then a subcommand byte
' where 0 reads and 1 writes), sends it with myCOMM.SEND to the current myBUSADDRESS, and parses
' the reply into SETUP or NETWORK_SETUP. SEND returns zero on success; SAVESETUP turns each
' failure into a bit of its result, and the other methods return the first error.
' NW_COMMON_UPtoDATE and NW_SOCKET_UPtoDATE let NETWORK_SETUPtoSTRING load from the device only
' the parts not yet read or saved. Methods that set the bus address also change myBUSADDRESS, so
' every later call goes to the new address.
Partial Public Class clsDMXface

    ''' <summary>
    ''' Returns 26 with no connection, otherwise a bitmask of the failed steps: bit 0 start scene, 1
    ''' PWM, 2 input measure, 3 RGB, 4 LEDs, 5 name, 6 either serial port, 9 active send, 10 bus
    ''' address. Zero means every step that was sent succeeded.
    ''' </summary>
    Public Function SAVESETUP() As Integer ' save setup to connected DMXface
        If IsNothing(myCOMM) Then Return 26
        Dim RET As String = ""
        Dim ERRC As Integer
        Dim STR_T As String = ""
        Dim ECHECK As Integer
        ERRC = 0
        Dim OK As Boolean = True

        With SETUP

            If .STARTSCENE >= 0 Then If myCOMM.SEND("H" & Chr(&H1) & Chr(&H1) & Chr(.STARTSCENE), RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 0)

            STR_T = ""
            ' PWM encoding depends on firmware. Below 5.12 it sends one byte per channel, the low
            ' 8 bits. From 5.14 it sends two bytes, the high byte masked to &H83, then the low
            ' byte. Versions in between send the low 7 bits, plus 128 when bit 15 is set and those
            ' bits are non-zero. For example, &H8005 gives 133, while &H8000 gives 0.
            For i As Integer = 0 To 7
                Select Case DMXface.Version
                    Case < 5.12F
                        STR_T += Chr(.OUTPORTpwmCHANNEL(i) And &HFF)
                    Case >= 5.14F
                        STR_T += Chr((.OUTPORTpwmCHANNEL(i) >> 8) And &H83)
                        STR_T += Chr(.OUTPORTpwmCHANNEL(i) And &HFF)
                    Case Else
                        Dim VALUE As Integer
                        VALUE = .OUTPORTpwmCHANNEL(i) And &H7F
                        If VALUE > 0 Then If .OUTPORTpwmCHANNEL(i) And &H8000 Then VALUE += 128
                        STR_T += Chr(VALUE)
                End Select
            Next i

            ' Reads the current PWM block first and writes only when the reply does not start with
            ' the new bytes, so an unchanged block is not rewritten. If the read fails, the block
            ' is skipped and bit 1 stays clear.
            If myCOMM.SEND("p" & Chr(&H0), RET, 100, myBUSADDRESS) = 0 Then
                If Mid(RET, 1, Len(STR_T)) <> STR_T Then If myCOMM.SEND("p" & Chr(&H1) & STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 1)
            End If

            If .INPORTmeasure >= 0 Then If myCOMM.SEND("t" & Chr(&H1) & Chr(.INPORTmeasure), RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 2)

            If XRGB Then
                ' The RGB start channel is split around the 16-bit clock divider: low byte,
                ' divider, then high byte. createFILESTRINGfromSETUP's RGB line uses the same
                ' order.
                STR_T = "r" & Chr(&H1)
                STR_T += Chr(.RGBstartCHANNEL And &HFF)
                STR_T += WORDtoSTRING(.RGBclkDIVIDER)
                STR_T += Chr((.RGBstartCHANNEL >> 8))
                If myCOMM.SEND(STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 3)
            End If

            STR_T = ""
            If .LEDgreen >= 0 Then STR_T = Chr(.LEDgreen)
            If .LEDorange >= 0 Then STR_T += Chr(.LEDorange)
            If .LEDblue >= 0 Then STR_T += Chr(.LEDblue)
            ' Sent only when at least two of the three LED values are non-negative. The bytes are
            ' appended in the order green, orange, blue, skipping negative ones.
            If Len(STR_T) >= 2 Then If myCOMM.SEND("l" & Chr(&H1) & STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 4)

            If myCOMM.SEND("M" & Chr(&H1) & Name, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 5)

            ' Both serial ports use the same six-byte layout: parity, baud, mode, DMX start low
            ' byte, window, DMX start high byte. Subcommand byte 1 selects port 1 and 17 selects
            ' port 2.
            STR_T = Chr(.SerialPort1_PARITY) & Chr(.SerialPort1_BAUD)
            STR_T += Chr(.SerialPort1_MODE)
            STR_T += Chr(.SerialPort1_DMXSTART And &HFF)
            STR_T += Chr(.SerialPort1_DMX_WINDOW)
            STR_T += Chr(.SerialPort1_DMXSTART >> 8)
            ECHECK = 1
            If myCOMM.SEND("w" & Chr(ECHECK) & STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 6)
            STR_T = Chr(.SerialPort2_PARITY) & Chr(.SerialPort2_BAUD)
            STR_T += Chr(.SerialPort2_MODE)
            STR_T += Chr(.SerialPort2_DMXSTART And &HFF)
            STR_T += Chr(.SerialPort2_DMX_WINDOW)
            STR_T += Chr(.SerialPort2_DMXSTART >> 8)
            ECHECK = 17
            If myCOMM.SEND("w" & Chr(ECHECK) & STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 6)

            If .ACTIVE_SEND_MODE >= 0 Then
                STR_T = Chr(&H18) & Chr(&H1) & Chr(.ACTIVE_SEND_MODE) & Chr(.ACTIVE_SEND_ITEM) & Chr(.ACTIVE_SEND_ADR)
                If myCOMM.SEND(STR_T, RET, 200, myBUSADDRESS) Then ERRC = ERRC Or (1 << 9)
            End If

            ' Sent last because the command still goes to the old address. Only after it succeeds
            ' is myBUSADDRESS switched, so any command placed after this would reach the new
            ' address.
            If .BUSaddress >= 0 Then
                If myCOMM.SEND("J" & Chr(1) & Chr(.BUSaddress), RET, 200, myBUSADDRESS) Then
                    ERRC = ERRC Or (1 << 10)
                Else
                    myBUSADDRESS = .BUSaddress
                End If
            End If
            ' Set even when some steps failed.
            .setupLOADED = True
        End With

        If ERRC > 0 Then Return ERRC Else Return 0
    End Function

    Public Function TASKPROload() As COMM_ERRORS
        Dim RES As COMM_ERRORS
        Dim ret As String = ""

        ' Task times are stored in milliseconds, and the device counts them in units of FACTOR.
        ' For example, a byte of 4 reads back as 200 ms below 5.14, or 100 ms from 5.14 on.
        Dim FACTOR As Integer = 50
        If Version >= 5.14F Then FACTOR = 25

        RES = myCOMM.SEND(Chr(&H33) & Chr(0), ret, 100, myBUSADDRESS)
        ' A 10-byte reply holds four one-byte time and program pairs, and a 14-byte reply holds
        ' four three-byte groups of a 16-bit time and a program byte. Any other length leaves
        ' SETUP unchanged but still returns the SEND result.
        If ret.Length = 10 Then
            With SETUP
                .TASK_TIME(0) = STRtoBYTE(ret, 1) * FACTOR
                .TASK_PROG(0) = STRtoBYTE(ret, 2)
                .TASK_TIME(1) = STRtoBYTE(ret, 3) * FACTOR
                .TASK_PROG(1) = STRtoBYTE(ret, 4)
                .TASK_TIME(2) = STRtoBYTE(ret, 5) * FACTOR
                .TASK_PROG(2) = STRtoBYTE(ret, 6)
                .TASK_TIME(3) = STRtoBYTE(ret, 7) * FACTOR
                .TASK_PROG(3) = STRtoBYTE(ret, 8)
            End With
        ElseIf ret.Length = 14 Then
            With SETUP
                .TASK_TIME(0) = STRtoWORD(ret, 1) * FACTOR
                .TASK_PROG(0) = STRtoBYTE(ret, 3)
                .TASK_TIME(1) = STRtoWORD(ret, 4) * FACTOR
                .TASK_PROG(1) = STRtoBYTE(ret, 6)
                .TASK_TIME(2) = STRtoWORD(ret, 7) * FACTOR
                .TASK_PROG(2) = STRtoBYTE(ret, 9)
                .TASK_TIME(3) = STRtoWORD(ret, 10) * FACTOR
                .TASK_PROG(3) = STRtoBYTE(ret, 12)
            End With
        End If
        Return RES
    End Function
    Public Function TASKPROsave() As COMM_ERRORS
        Dim STR_T As String = ""

        Dim FACTOR As Integer = 50
        If Version >= 5.14F Then FACTOR = 25
        Dim RET As String

        For i As Integer = 0 To 3
            ' A task with no program also has its time cleared, so a disabled slot is always sent
            ' as zero, zero.
            If SETUP.TASK_TIME(i) < 0 Then SETUP.TASK_TIME(i) = 0
            If SETUP.TASK_PROG(i) <= 0 Then
                SETUP.TASK_PROG(i) = 0
                SETUP.TASK_TIME(i) = 0
            End If
            If Version < 5.14F Then
                ' The time is divided by FACTOR and rounded when converted. From 5.14 it is sent
                ' high byte first, so 1000 ms becomes 40, sent as bytes 0 and 40. Times that are
                ' not multiples of FACTOR read back slightly different.
                STR_T += Chr(SETUP.TASK_TIME(i) / FACTOR)
                STR_T += Chr(SETUP.TASK_PROG(i))
            Else
                STR_T += Chr((SETUP.TASK_TIME(i) / FACTOR) >> 8)
                STR_T += Chr((SETUP.TASK_TIME(i) / FACTOR) And &HFF)
                STR_T += Chr(SETUP.TASK_PROG(i))
            End If
        Next i
        RET = ""
        Return myCOMM.SEND(Chr(&H33) & Chr(1) & STR_T, RET, 200, myBUSADDRESS)
    End Function
    Public Sub TASKPROclear()
        ' Assumes TASK_PROG is at least as long as TASK_TIME, since both are indexed by the same
        ' i.
        For i As Integer = 0 To SETUP.TASK_TIME.Length - 1
            SETUP.TASK_TIME(i) = 0
            SETUP.TASK_PROG(i) = 0
        Next i
    End Sub
    ''' <summary>
    ''' Appends to OUTD rather than replacing it, and never talks to the device, so it always
    ''' returns OK. Each line is a three-letter tag, a colon and hex fields.
    ''' </summary>
    Public Function createFILESTRINGfromSETUP(ByRef OUTD As String) As COMM_ERRORS

        OUTD += "********** VERSION INFO" & vbCrLf
        ' Commas are replaced so the version is written with a dot regardless of culture.
        OUTD += "VER:" & Replace(Version.ToString, ",", ".") & vbCrLf
        OUTD += "CHN:" & DMXface.DMX_LIMIT_SCENE & vbCrLf
        OUTD += "SZC:" & SCENE.Length.ToString & vbCrLf
        OUTD += "TGN:" & TRIGGER.Length.ToString & vbCrLf
        OUTD += "PGC:" & PROGRAM.Length.ToString & vbCrLf
        OUTD += "SQC:" & SEQUENZ.Length.ToString & vbCrLf

        With SETUP
            OUTD += "********** BASIC SETUP DATA ****" & vbCrLf
            OUTD += "STM:01" & BYTEtoHEX8(.STARTSCENE) & vbCrLf
            If XRGB Then
                OUTD += "RGB:" & BYTEtoHEX8(.RGBstartCHANNEL And &HFF)
                OUTD += BYTEtoHEX16(.RGBclkDIVIDER)
                OUTD += BYTEtoHEX8(.RGBstartCHANNEL >> 8)
                OUTD += vbCrLf
            End If
            OUTD += "PWM:"
            For i As Integer = 0 To 7
                ' Each channel is written as 16-bit hex whatever the firmware version, unlike the
                ' version-dependent bytes SAVESETUP sends.
                OUTD += BYTEtoHEX16(.OUTPORTpwmCHANNEL(i))
            Next i
            OUTD += vbCrLf
            OUTD += "TTS:" & BYTEtoHEX8(.INPORTmeasure) & vbCrLf
            OUTD += "SYN:" & Name & vbCrLf
            OUTD += "SYA:" & BYTEtoHEX8(.BUSaddress) & vbCrLf
            OUTD += "RS2:" & BYTEtoHEX8(.SerialPort1_PARITY) & BYTEtoHEX8(.SerialPort1_BAUD)
            OUTD += BYTEtoHEX8(.SerialPort1_MODE)
            OUTD += BYTEtoHEX8(.SerialPort1_DMXSTART And &HFF) & BYTEtoHEX8(.SerialPort1_DMX_WINDOW And &HFF)
            OUTD += BYTEtoHEX8((.SerialPort1_DMXSTART >> 8) And &HFF)
            OUTD += vbCrLf
            OUTD += "SP2:" & BYTEtoHEX8(.SerialPort2_PARITY) & BYTEtoHEX8(.SerialPort2_BAUD)
            OUTD += BYTEtoHEX8(.SerialPort2_MODE)
            OUTD += BYTEtoHEX8(.SerialPort2_DMXSTART And &HFF) & BYTEtoHEX8(.SerialPort2_DMX_WINDOW And &HFF)
            OUTD += BYTEtoHEX8((.SerialPort2_DMXSTART >> 8) And &HFF)
            OUTD += vbCrLf
            OUTD += "ACS:" & BYTEtoHEX8(.ACTIVE_SEND_MODE) & BYTEtoHEX8(.ACTIVE_SEND_ITEM) & BYTEtoHEX8(.ACTIVE_SEND_ADR)
            OUTD += vbCrLf
            OUTD += "TPR:"
            ' Times are written in raw milliseconds as three bytes, most significant first,
            ' followed by the program byte. They are not divided by FACTOR.
            For i As Integer = 0 To 3
                OUTD += BYTEtoHEX8((.TASK_TIME(i) >> 16) And &HFF)
                OUTD += BYTEtoHEX8((.TASK_TIME(i) >> 8) And &HFF)
                OUTD += BYTEtoHEX8((.TASK_TIME(i)) And &HFF)
                OUTD += BYTEtoHEX8(.TASK_PROG(i))
            Next i
            OUTD += vbCrLf
            OUTD += "LED:"
            OUTD += BYTEtoHEX8(.LEDgreen)
            OUTD += BYTEtoHEX8(.LEDorange)
            ' Green and orange are always written, and blue only when set.
            If SETUP.LEDblue >= 0 Then OUTD += BYTEtoHEX8(.LEDblue)
            OUTD += vbCrLf
        End With
        Return COMM_ERRORS.OK
    End Function

    Public Function LOAD_NETWORK_SETUP() As COMM_ERRORS
        Dim TXstring As String = Chr(&H6B) & Chr(0)
        Dim RXstring As String = ""
        Dim ERR As COMM_ERRORS
        ' The reply holds the IP address at bytes 0 to 3, the gateway at 4 to 7, the subnet at 8
        ' to 11 and the MAC at 12 to 17. A field is updated only if the reply reaches it. The
        ' common setup is marked up to date even after a short reply.
        ERR = myCOMM.SEND(TXstring, RXstring, 200, myBUSADDRESS)
        If ERR Then Return ERR
        If RXstring.Length >= 4 Then NETWORK_SETUP.NW_IPADRESS = GET_IP_FROM_STRING(RXstring, 0)
        If RXstring.Length >= 8 Then NETWORK_SETUP.NW_GATEWAY = GET_IP_FROM_STRING(RXstring, 4)
        If RXstring.Length >= 12 Then NETWORK_SETUP.NW_SUBNET = GET_IP_FROM_STRING(RXstring, 8)
        ' The six MAC bytes are formatted as two-digit hex pairs joined by dots.
        If RXstring.Length >= 18 Then NETWORK_SETUP.NW_MACADR = String.Concat(BYTEtoHEX8(Asc(RXstring(12))), ".", BYTEtoHEX8(Asc(RXstring(13))), ".", BYTEtoHEX8(Asc(RXstring(14))), ".", BYTEtoHEX8(Asc(RXstring(15))), ".", BYTEtoHEX8(Asc(RXstring(16))), ".", BYTEtoHEX8(Asc(RXstring(17))))

        NETWORK_SETUP.NW_COMMON_UPtoDATE = True
        Return COMM_ERRORS.OK
    End Function
    Public Function SAVE_NETWORK_SETUP() As COMM_ERRORS
        Dim TXstring As String = Chr(&H6B) & Chr(&H1)
        Dim RXstring As String = ""
        Dim ERR As COMM_ERRORS
        Dim IPOK As Boolean
        Dim TARRAY() As Byte = Nothing
        ' All three addresses are validated before anything is sent; one invalid address returns
        ' INVALID_ARGS and sends nothing. The MAC is not part of the write.
        IPOK = CHECK_IP_STRING(NETWORK_SETUP.NW_IPADRESS, TARRAY)
        If IPOK = False Then Return COMM_ERRORS.INVALID_ARGS
        For i As Integer = 0 To 3
            TXstring += Chr(TARRAY(i))
        Next i
        IPOK = CHECK_IP_STRING(NETWORK_SETUP.NW_GATEWAY, TARRAY)
        If IPOK = False Then Return COMM_ERRORS.INVALID_ARGS
        For i As Integer = 0 To 3
            TXstring += Chr(TARRAY(i))
        Next i
        IPOK = CHECK_IP_STRING(NETWORK_SETUP.NW_SUBNET, TARRAY)
        If IPOK = False Then Return COMM_ERRORS.INVALID_ARGS
        For i As Integer = 0 To 3
            TXstring += Chr(TARRAY(i))
        Next i
        ERR = myCOMM.SEND(TXstring, RXstring, 200, myBUSADDRESS)
        If ERR = COMM_ERRORS.OK Then NETWORK_SETUP.NW_COMMON_UPtoDATE = True
        Return ERR
    End Function
    Public Function GET_NETWORK_STATUS() As COMM_ERRORS
        Dim TXstring As String = Chr(&H6B) & Chr(&H2)
        Dim RXstring As String = ""
        Dim ERR As COMM_ERRORS
        ERR = myCOMM.SEND(TXstring, RXstring, 200, myBUSADDRESS)
        If ERR Then Return ERR
        ' A reply shorter than 51 bytes is ignored and still reported as OK.
        If RXstring.Length < 51 Then Return COMM_ERRORS.OK

        NETWORK_SETUP.NW_GSTATUS = Asc(RXstring(0))

        Dim index As Integer = 1
        ' After the status byte, each socket takes 6 bytes: 4 IP bytes, a status byte and one
        ' unused byte. Socket 2, for example, starts at index 13 and has its status at 17.
        For i As Integer = 0 To 7
            NETWORK_SETUP.NW_SOCKET_IP(i) = GET_IP_FROM_STRING(RXstring, index)
            NETWORK_SETUP.NW_SOCKET_STATUS(i) = Asc(RXstring(index + 4))
            index += 6
        Next i

        Return COMM_ERRORS.OK
    End Function
    Public Function LOAD_NETWORK_SOCKET(SOCKET_NR As Integer) As COMM_ERRORS
        If SOCKET_NR < 0 Or SOCKET_NR > 7 Then Return COMM_ERRORS.INVALID_ARGS
        Dim TXstring As String = Chr(&H6B) & Chr(&H3) & Chr(SOCKET_NR)
        Dim RXstring As String = ""
        Dim ERR As COMM_ERRORS
        ERR = myCOMM.SEND(TXstring, RXstring, 200, myBUSADDRESS)
        If ERR Then Return ERR
        ' In an 18-byte reply the port is big-endian at bytes 12 and 13, so &H1F,&H90 gives 8080.
        ' Any other length leaves the socket unchanged but still marks it up to date.
        If RXstring.Length = 18 Then
            NETWORK_SETUP.NW_SOCKET_MODE(SOCKET_NR) = Asc(RXstring(0))
            NETWORK_SETUP.NW_SOCKET_DATADEST(SOCKET_NR) = Asc(RXstring(1))
            NETWORK_SETUP.NW_SOCKET_IP(SOCKET_NR) = GET_IP_FROM_STRING(RXstring, 4)
            NETWORK_SETUP.NW_SOCKET_PORT(SOCKET_NR) = (Asc(RXstring(12)) << 8) + Asc(RXstring(13))
        End If
        NETWORK_SETUP.NW_SOCKET_UPtoDATE(SOCKET_NR) = True
        Return COMM_ERRORS.OK
    End Function
    Public Function SAVE_NETWORK_SOCKET(SOCKET_NR As Integer) As COMM_ERRORS
        If SOCKET_NR < 0 Or SOCKET_NR > 7 Then Return COMM_ERRORS.INVALID_ARGS
        Dim TXstring As String = Chr(&H6B) & Chr(&H4) & Chr(SOCKET_NR)
        Dim RXstring As String = ""
        ' The payload mirrors the 18-byte read layout for the first 16 bytes: mode, destination,
        ' two zeros, IP at offsets 4 to 7, four zeros, port high and low at 12 and 13, then two
        ' zeros.
        TXstring += Chr(NETWORK_SETUP.NW_SOCKET_MODE(SOCKET_NR))
        TXstring += Chr(NETWORK_SETUP.NW_SOCKET_DATADEST(SOCKET_NR))
        TXstring += Chr(0)
        TXstring += Chr(0)
        Dim ERR As COMM_ERRORS
        Dim IPOK As Boolean
        Dim TARRAY() As Byte = Nothing
        IPOK = CHECK_IP_STRING(NETWORK_SETUP.NW_SOCKET_IP(SOCKET_NR), TARRAY)
        If IPOK = False Then Return COMM_ERRORS.INVALID_ARGS
        For i As Integer = 0 To 3
            TXstring += Chr(TARRAY(i))
        Next i
        TXstring += Chr(0)
        TXstring += Chr(0)
        TXstring += Chr(0)
        TXstring += Chr(0)
        TXstring += Chr(NETWORK_SETUP.NW_SOCKET_PORT(SOCKET_NR) >> 8)
        TXstring += Chr(NETWORK_SETUP.NW_SOCKET_PORT(SOCKET_NR) And &HFF)
        TXstring += Chr(0)
        TXstring += Chr(0)
        ERR = myCOMM.SEND(TXstring, RXstring, 200, myBUSADDRESS)
        If ERR = COMM_ERRORS.OK Then NETWORK_SETUP.NW_SOCKET_UPtoDATE(SOCKET_NR) = True
        Return ERR
    End Function


    ''' <summary>
    ''' Missing data is loaded from the device first; any load error returns at once and leaves
    ''' SETUPstring untouched. Only sockets 0 to 6 are included.
    ''' </summary>
    Public Function NETWORK_SETUPtoSTRING(ByRef SETUPstring As String) As COMM_ERRORS
        Dim RES As COMM_ERRORS = COMM_ERRORS.OK
        If NETWORK_SETUP.NW_COMMON_UPtoDATE = False Then
            RES = LOAD_NETWORK_SETUP()
            If RES Then Return RES
        End If

        ' The field count must match NETWORK_SETUPfromSTRING. The prefix, three addresses and 8
        ' zeros make 12 fields, and each socket adds a label, 4 values and 8 zeros, 13 fields.
        ' Seven sockets give 12 + 91 = 103.
        Dim T_STRING As String = "NWS:,"
        T_STRING += NETWORK_SETUP.NW_IPADRESS & ","
        T_STRING += NETWORK_SETUP.NW_GATEWAY & ","
        T_STRING += NETWORK_SETUP.NW_SUBNET & ","
        T_STRING += "0,0,0,0,0,0,0,0"
        For i As Integer = 0 To 6
            If NETWORK_SETUP.NW_SOCKET_UPtoDATE(i) = False Then
                RES = LOAD_NETWORK_SOCKET(i)
                If RES Then Return RES
            End If
            T_STRING += ","
            T_STRING += "SOCK" & i & ","
            T_STRING += CStr(NETWORK_SETUP.NW_SOCKET_MODE(i)) & ","
            T_STRING += CStr(NETWORK_SETUP.NW_SOCKET_DATADEST(i)) & ","
            T_STRING += NETWORK_SETUP.NW_SOCKET_IP(i) & ","
            T_STRING += CStr(NETWORK_SETUP.NW_SOCKET_PORT(i)) & ","
            T_STRING += "0,0,0,0,0,0,0,0"
        Next i
        SETUPstring = T_STRING
        Return RES
    End Function
    Public Function NETWORK_SETUPfromSTRING(ByVal indata As String, ByRef DESTsetup As _NETWORK_SETUP) As COMM_ERRORS
        ' DESTsetup is replaced by a fresh initialized setup before validation, so a rejected
        ' string still leaves the caller with default values.
        DESTsetup = New _NETWORK_SETUP
        DESTsetup.INITIALIZE()
        Dim STRP() As String
        STRP = indata.Split(",")
        ' 103 is the field count that NETWORK_SETUPtoSTRING writes. An address containing a comma
        ' would change the count.
        If STRP.Count <> 103 Then Return COMM_ERRORS.Invalid_Parameter

        With DESTsetup
            .NW_IPADRESS = STRP(1)
            .NW_GATEWAY = STRP(2)
            .NW_SUBNET = STRP(3)

            For i As Integer = 0 To 6
                ' Socket blocks start at field 12, after the common part; a label is followed by
                ' its four fields.
                For n As Integer = 12 To STRP.Length - 5
                    If STRP(n) = "SOCK" & i Then
                        .NW_SOCKET_MODE(i) = Val(STRP(n + 1))
                        .NW_SOCKET_DATADEST(i) = Val(STRP(n + 2))
                        .NW_SOCKET_IP(i) = STRP(n + 3)
                        .NW_SOCKET_PORT(i) = Val(STRP(n + 4))
                        Exit For
                    End If
                Next n
            Next i
        End With

        Return COMM_ERRORS.OK
    End Function

    Public Function getIPorUSB() As String
        Return myCOMM.genPORTNAME(True)
    End Function

    ''' <summary>
    ''' Returns the device name followed by "local USB" or "Network:" and the IP. RS485 mode also
    ''' adds the bus address and baud rate. Without a connection it returns an empty string.
    ''' </summary>
    Public Function GETconnectionSTRING() As String
        If IsNothing(myCOMM) Then Return ""
        Dim CONNstring As String
        If myCOMM.DEVICEtype = DEVICE_TYPES.USB Then
            CONNstring = "local USB"
        Else
            CONNstring = "Network:" & myCOMM.IPADDRESS
        End If
        If myCOMM.ECPmode Then
            CONNstring += " - RS485"
            CONNstring += " Busadress:" & myBUSADDRESS
            CONNstring += " Baud:" & myCOMM.comBAUDRATE
        End If
        Return Name & " at " & CONNstring
    End Function

    ''' <summary>
    ''' Sends a raw command to the current bus address with the caller's timeout.
    ''' </summary>
    Public Function SAY(ByRef TXdata As String, ByRef RXdata As String, TIMEout As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Return myCOMM.SEND(TXdata, RXdata, TIMEout, myBUSADDRESS)
    End Function

    Public Property LOKALUSB As Boolean
        Get
            If IsNothing(myCOMM) Then Return False
            ' True means not in ECP (RS485 bus) mode. Setting it flips ECPmode; without a
            ' connection the getter returns False and the setter does nothing.
            Return Not myCOMM.ECPmode
        End Get
        Set(value As Boolean)
            If Not IsNothing(myCOMM) Then myCOMM.ECPmode = Not value
        End Set
    End Property

    Public Function changeBUSadress(newADRESS As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim RET As String = ""
        ' Addressed to the old bus address, with a longer timeout than the other commands. Both
        ' myBUSADDRESS and SETUP.BUSaddress change only on success, so a later SAVESETUP resends
        ' the same address.
        Dim RES As COMM_ERRORS = myCOMM.SEND("J" & Chr(1) & Chr(newADRESS), RET, 500, myBUSADDRESS)
        If RES = COMM_ERRORS.OK Then
            myBUSADDRESS = newADRESS
            SETUP.BUSaddress = newADRESS
            Return COMM_ERRORS.OK
        Else
            Return RES
        End If
    End Function
End Class
