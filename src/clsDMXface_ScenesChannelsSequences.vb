' Moves DMX scene, channel and sequence data between the in-memory arrays SCENE, DMX_Channels and
' SEQUENZ and a device reached through myCOMM, and turns scenes and sequences into hex file
' strings and back. Names travel in records of four 32-character null-filled fields: "E" writes a
' record and "F" reads one, and the record number is a base value shifted right by two plus the
' group index. createFILEstringfromSCENE and createSZENEfromFILEstring share one layout, "SZN" for
' the lower scene area and "SZU" for the upper one. Fade time and timer fields are encoded
' differently by firmware revision, and SETfadeTIME, GETfadeTIME, CONVERT_FADE and CONVERT_TIMER
' translate between those encodings. The methods that talk to the device return an error code at
' once when myCOMM is Nothing.
Partial Public Class clsDMXface
    '
    ' DMX INTERFACES
    '----------------
    '
    '  Abstraktion zw. V4.4 und 5.00
    '-------------------------------------
    ' ============================================================================================
    ' new 5.5x
    ' ============================================================================================
    Public Function saveTEXTscenes() As COMM_ERRORS
        '
        '  SPEICHER DMX CHANNEL-Text
        '----------------------------
        Dim count As Integer = 0
        Dim err As COMM_ERRORS
        Dim dat As String = ""
        ' Each record holds four names, so the text base address is divided by four to give a
        ' record number. The record for scene count is BASISnummer + count/4, so count 8 goes to
        ' record BASISnummer + 2.
        Dim BASISnummer As Integer = (BASEVALUES.Text_SCENE >> 2)
        Dim BUSNUMMER As Integer = 0
        Dim endstr As String = ""
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        For count = 0 To SCENE.Length - 1 Step 4
            ' Each name fills a 32-character field padded with null characters, so four names make
            ' a 128-character payload.
            dat = FILLUPCHAR(SCENE(count).TEXT, vbNullChar, 32)
            ' If SCENE.Length is not a multiple of four, the last record is completed with empty
            ' fields so the payload keeps its size. With Length 10, the pass at count 8 sends
            ' scenes 8 and 9 plus two empty fields.
            If (count + 1) < SCENE.Length Then
                dat &= FILLUPCHAR(SCENE(count + 1).TEXT, vbNullChar, 32)
            Else
                dat &= FILLUPCHAR("", vbNullChar, 32)
            End If
            If (count + 2) < SCENE.Length Then
                dat &= FILLUPCHAR(SCENE(count + 2).TEXT, vbNullChar, 32)
            Else
                dat &= FILLUPCHAR("", vbNullChar, 32)
            End If
            If (count + 3) < SCENE.Length Then
                dat &= FILLUPCHAR(SCENE(count + 3).TEXT, vbNullChar, 32)
            Else
                dat &= FILLUPCHAR("", vbNullChar, 32)
            End If

            BUSNUMMER = BASISnummer + (count >> 2)
            ' The record number goes out as a single character. The reply is not used. The loop
            ' stops at the first failure, and records sent before it stay written.
            err = myCOMM.SEND("E" & Chr(BUSNUMMER) & dat, endstr, 500, myBUSADDRESS)
            If err <> COMM_ERRORS.OK Then Return err
        Next
        Return COMM_ERRORS.OK
    End Function
    Public Function createSZENEfromFILEstring(ByRef FILEstring As String, ByVal DMXCHofFILE As Integer, ByRef SCENENR As Integer) As COMM_ERRORS
        '
        Dim newSZENE As Boolean = False
        Dim dat As String
        '
        If InStr(FILEstring, "SZN:") Then Return COMM_ERRORS.[Invalid_Index]
        '
        '  SCENEnummer feststellen
        '---------------------------
        SCENENR = Val("&H" & Mid(FILEstring, 4, 4))
        ' The four characters after the three-letter prefix are read as a 1-based hex scene
        ' number, so "SZN000A:" gives 10 and then index 9. A zero or unparsable number is rejected
        ' before anything changes.
        If SCENENR = 0 Then Return COMM_ERRORS.Invalid_Index
        SCENENR -= 1
        '
        If InStr(FILEstring, "SZU") Then newSZENE = True

        ' Any string without "SZU" is parsed with the lower-area layout.
        If newSZENE = False Then
            '
            '  new since V4.60 SCENE-Flags vorhanden
            '--------------------------------------------
            Dim sceneData As Integer()
            Dim scene_Rest As Integer()
            '
            sceneData = Nothing
            scene_Rest = Nothing
            Try
                ' Channel data starts at character 9, right after the eight-character header. Each
                ' channel takes four hex characters, a value byte and a flag byte. With
                ' DMXCHofFILE = 3, characters 9 to 20 are channel data and everything after them
                ' is scene settings.
                dat = Mid(FILEstring, 9, DMXCHofFILE * 4)
                ARRAYfromHEXstring(dat, sceneData, DMX_LIMIT_SCENE * 2)
                dat = Mid(FILEstring, 9 + (DMXCHofFILE * 4))
                ARRAYfromHEXstring(dat, scene_Rest, -1)
            Catch
                ' Any exception while the hex is parsed is reported as Invalid_DMX_Channel_Number,
                ' and the scene is not touched yet.
                Return COMM_ERRORS.[Invalid_DMX_Channel_Number]
            End Try
            '
            If SCENENR < SCENE.Length Then
                With SCENE(SCENENR)
                    Dim a As Integer
                    ' The scene is cleared before it is filled. If the early exit below is taken,
                    ' the timer fields keep whatever Clear left in them.
                    .Clear()

                    For a = 0 To DMX_LIMIT_SCENE - 1
                        ' Even entries are channel values and odd entries are flags, the same
                        ' order createFILEstringfromSCENE writes them in.
                        .CHANNELvalue(a) = sceneData(a << 1)
                        .CHANNELflag(a) = sceneData((a << 1) + 1)
                    Next
                    .FADEtime = scene_Rest(0)
                    .OUTPORTmask = scene_Rest(1)
                    .OUTPORTvalue = scene_Rest(2)
                    ' The hold time is stored high byte first, so bytes 1 and 44 give 1*256 + 44 =
                    ' 300.
                    .TIMERholdtime = (scene_Rest(3) << 8) + scene_Rest(4)
                    .TIMERnextcall = scene_Rest(5)
                    .TIMERnumber = scene_Rest(6)
                    .TIMERaction = scene_Rest(7)
                    .AUDIOtrigger = scene_Rest(8)
                    .IRsequence = scene_Rest(9)
                    .OUTPORT2_mask = scene_Rest(10)
                    .OUTPORT2_value = scene_Rest(11)
                    .BIG_SCENE_FLAGS = scene_Rest(12)
                    ' Only 0 and 1 are kept for BIG_SCENE_FLAGS; any larger value becomes 0.
                    If .BIG_SCENE_FLAGS > 1 Then .BIG_SCENE_FLAGS = 0
                    ARRAYPARTtoARRAY(scene_Rest, .RESERVED, 13)
                    '
                    '   TimerDATA incl ab 5.68
                    '--------------------------------
                    If scene_Rest.Length < (.TIMER_CALLS_LEN + 2 + 25) Then Exit Function
                    ' The timer block starts at index 25 of the settings bytes: control at 25,
                    ' runs at 26 and the calls from 27. The block is read only when the data is at
                    ' least TIMER_CALLS_LEN + 27 long. Otherwise Exit Function returns the enum's
                    ' default value rather than an explicit code.
                    .TIMER_CTRL = scene_Rest(25)
                    .TIMER_RUNS = scene_Rest(26)
                    copyARRAYdata(scene_Rest, .TIMER_CALLS, 27, 0, .TIMER_CALLS_LEN)
                End With
            Else
                ' A scene number past the end of SCENE is refused and no scene is changed.
                Return COMM_ERRORS.[Invalid_Index]
            End If

        Else

            ''''''''''''''''''' DMX PRO about 5.73 '''''''''''''''''''''''''''''''
            '
            If DMX_PRO_EDITION Then
                Dim MODEproFLAGS As Integer() = Nothing
                Dim MODEpro_Values As Integer() = Nothing
                Dim idx As Integer
                ' In the SZU layout, the 8-character header and 32 fixed characters fill positions
                ' 1 to 40. The flag bytes follow as 128 hex characters (64 bytes), and the values
                ' start at character 169.
                dat = Mid(FILEstring, 41, 128)
                ARRAYfromHEXstring(dat, MODEproFLAGS, -1)
                dat = Mid(FILEstring, 9 + 160)
                ARRAYfromHEXstring(dat, MODEpro_Values, -1)
                With SCENE(SCENENR)
                    Dim c As Integer = 0
                    Dim c_b As Integer = 1
                    Dim c_val As Integer = 0
                    ' Only channels from 224 upward are carried. Each flag byte covers eight
                    ' channels, one bit each, lowest bit first. Channel 224 uses byte 0 bit 1, and
                    ' channel 233 uses byte 1 bit 2.
                    For idx = 224 To DMX_Channels.Count - 1
                        .CHANNELflag(idx) = 0
                        .CHANNELvalue(idx) = 0
                        ' A set bit marks the channel and takes its value from MODEpro_Values. If
                        ' the value array is too short, the exception is swallowed, so the flag
                        ' stays 1 and the value stays 0.
                        If (MODEproFLAGS(c) And c_b) Then
                            Try
                                .CHANNELflag(idx) = 1
                                .CHANNELvalue(idx) = MODEpro_Values(c_val)
                            Catch
                            End Try
                        End If
                        ' c_val advances for every channel, set or not, so values are indexed by
                        ' channel position and not by how many bits were set.
                        c_val += 1
                        c_b <<= 1
                        If c_b > 128 Then
                            c_b = 1
                            c += 1
                        End If
                    Next
                End With

            End If
        End If
        '
        Return COMM_ERRORS.OK

    End Function
#Region "Create FILESTRING for EEPROM/FLASHMEMORY SCENE"
    Public Function createFILEstringfromSCENE(ByRef SCENENR As Integer, Optional ByVal UPPERsceneAREA As Boolean = False) As String
        Dim back As String
        Dim chn As Integer

        Dim idx As Integer
        '
        If UPPERsceneAREA = False Then
            ' The header is "SZN", then the 1-based scene number, then ":". The reader takes the
            ' four characters after "SZN" as that number and expects data from character 9.
            back = "SZN" & BYTEtoHEX16(SCENENR + 1) & ":"
            '
            '  only DMX 256 pro controller
            '------------------------------
            For chn = 0 To DMX_LIMIT_SCENE - 1
                ' Value first, then flag, for each channel, in the order the reader splits them
                ' into even and odd entries.
                back &= BYTEtoHEX8(SCENE(SCENENR).CHANNELvalue(chn))
                back &= BYTEtoHEX8(SCENE(SCENENR).CHANNELflag(chn))
            Next
            With SCENE(SCENENR)
                back &= BYTEtoHEX8(.FADEtime)
                back &= BYTEtoHEX8(.OUTPORTmask)
                back &= BYTEtoHEX8(.OUTPORTvalue)
                ' The hold time is split high byte then low byte, so 300 is written as 1 and 44.
                back &= BYTEtoHEX8(.TIMERholdtime >> 8)
                back &= BYTEtoHEX8(.TIMERholdtime And 255)
                back &= BYTEtoHEX8(.TIMERnextcall)
                back &= BYTEtoHEX8(.TIMERnumber)
                back &= BYTEtoHEX8(.TIMERaction)
                back &= BYTEtoHEX8(.AUDIOtrigger)
                back &= BYTEtoHEX8(.IRsequence)
                back &= BYTEtoHEX8(.OUTPORT2_mask)
                back &= BYTEtoHEX8(.OUTPORT2_value)
                back &= BYTEtoHEX8(.BIG_SCENE_FLAGS)
                back &= ARRAYtoHEXstring(.RESERVED)
                ' The timer fields come after RESERVED, where the reader looks for them starting
                ' at settings index 25.
                back &= BYTEtoHEX8(.TIMER_CTRL)
                back &= BYTEtoHEX8(.TIMER_RUNS)
                back &= ARRAYtoHEXstring(.TIMER_CALLS)

            End With
        Else
            '
            ' DMX PRO about 5.73 Edition
            '---------------------------------
            back = "SZU" & BYTEtoHEX16(SCENENR + 1) & ":01" & "000000000000000000000000000000"
            ' s256 collects one flag byte per eight channels, and s128 collects the raw channel
            ' values as characters.
            Dim s256 As String = ""
            Dim c As Integer = 1
            Dim zw As Byte = 0
            Dim s128 As String = ""

            With SCENE(SCENENR)

                ' Bit c is set for each flagged channel, and the byte is appended after every
                ' eighth channel. If channels 224 and 226 are flagged, the first byte is 1 Or 4 =
                ' 5.
                For idx = 224 To DMX_Channels.Count - 1
                    If (.CHANNELflag(idx)) Then zw = zw Or c
                    s128 &= Chr(.CHANNELvalue(idx))

                    c <<= 1
                    If c > 128 Then
                        c = 1
                        s256 &= Chr(zw)
                        zw = 0
                    End If
                Next

                ' Führung auf 64 aufhohlen
                ' -------------------------
                Do While s256.Length < 64
                    ' The flag bytes are padded to 64 so the values start at the fixed offset 169
                    ' that createSZENEfromFILEstring expects.
                    s256 &= vbNullChar
                Loop
                STRINGtoHEX(s256, back, True)

                STRINGtoHEX(s128, back, True)
            End With

        End If

        Return back

    End Function
#End Region
#Region "SetFadetime according to FW"
    Public Sub SETfadeTIME(ByRef INDATA As String, ByRef FADEtimeBYTE As Integer)
        Dim ftime As Single
        '
        INDATA = Replace(INDATA, ",", ".")
        INDATA = Replace(INDATA, "Sec.", "")
        INDATA = Trim(INDATA)
        '
        ftime = Val(INDATA)
        If ftime < 0 Then ftime = 0

        ' For revisions above 3.99, one byte covers two ranges. From 0 to 10 s it counts in 0.1 s
        ' steps (byte 0 to 100). Above 10 s it counts whole seconds plus 90 (byte 101 to 255),
        ' which caps the time at 165 s.
        If Version > 3.99 Then
            If ftime > 165 Then
                ftime = 165
            End If
            ftime = System.Math.Round(ftime, 1)
            ' 10 itself falls in the first case and gives byte 100. A value such as 10.4 truncates
            ' to 10 and is then raised to 11 (byte 101), because 100 already means 10 s. A value
            ' of 42.7 gives 42 + 90 = 132.
            Select Case ftime
                Case 0 To 10
                    FADEtimeBYTE = ftime * 10
                Case Is > 10
                    ftime = Int(ftime)
                    If ftime = 10 Then ftime = 11
                    FADEtimeBYTE = ftime + 90
            End Select
        Else
            ' Older firmware uses a linear scale: byte = seconds * INTcalibration. The time is
            ' clamped first so the byte cannot pass 255.
            If ftime > (255 / BASEVALUES.INTcalibration) Then ftime = 255 / BASEVALUES.INTcalibration
            ftime = System.Math.Round(ftime, 1)
            FADEtimeBYTE = ftime * BASEVALUES.INTcalibration
            '   overflow / underflow
            '----------------------------
            If FADEtimeBYTE > 255 Then FADEtimeBYTE = 255
            If FADEtimeBYTE < 0 Then FADEtimeBYTE = 0
        End If

        ' INDATA is written back with the time actually encoded, after clamping, rounding and
        ' truncation to whole seconds above 10.
        INDATA = ftime.ToString & " Sec."
    End Sub
    Public Sub GETfadeTIME(ByRef OUTDATA As String, ByRef FADEtimeBYTE As Integer)
        Dim ftime As Single
        '
        If Version > 3.99 Then
            ' This is the inverse of SETfadeTIME. Byte 24 gives 2.4 s, byte 100 gives 10 s and
            ' byte 132 gives 42 s.
            If FADEtimeBYTE <= 100 Then
                ftime = FADEtimeBYTE / 10
            Else
                ftime = FADEtimeBYTE - 90
            End If
        Else
            ' For old firmware the byte is divided by INTcalibration and rounded to 0.1 s.
            ftime = FADEtimeBYTE / BASEVALUES.INTcalibration
            ftime = System.Math.Round(ftime, 1)
        End If
        OUTDATA = ftime.ToString & " Sec."
    End Sub
    Public Function CONVERT_FADE(ByVal SCENEnr As Integer, ByVal fromREVISION As Single, ByVal toREVISION As Single) As COMM_ERRORS
        ' Only the integer part of each revision counts, and a scene is changed only when the
        ' conversion crosses between 3.x and 4.x. Going from 3.5 to 4.1 upgrades the fade, while
        ' 5.0 to 4.2 leaves it alone.
        Dim fromV As Integer = Int(fromREVISION)
        Dim toV As Integer = Int(toREVISION)
        '
        Select Case fromV
            Case 0 To 3
                If toV > 3 Then UPGRADE_FADETIME(SCENEnr)
            Case Is >= 4
                If toV < 4 Then DOWNGRADE_FADETIME(SCENEnr)
        End Select
        Return COMM_ERRORS.OK
    End Function
    Private Sub UPGRADE_FADETIME(ByVal SZNR As Integer)
        With SCENE(SZNR)
            ' Old bytes 0 to 200 are halved into the 0.1 s range. Bytes 201 to 220, 221 to 240 and
            ' above map to 101, 102 and 103, which GETfadeTIME reads as 11, 12 and 13 s.
            Select Case .FADEtime
                Case 0 To 200
                    .FADEtime /= 2
                Case 201 To 220
                    .FADEtime = 101
                Case 221 To 240
                    .FADEtime = 102
                Case Else
                    .FADEtime = 103
            End Select
        End With
    End Sub
    Private Sub DOWNGRADE_FADETIME(ByVal SZNR As Integer)
        With SCENE(SZNR)
            ' Doubling caps at 255, so every byte above 127, including the whole-second range,
            ' ends up as 255. Byte 100 (10 s) becomes 200.
            .FADEtime *= 2
            If .FADEtime > 255 Then .FADEtime = 255
        End With
    End Sub
#End Region
    ''' -----------------------------------------------------------------------------
    Public Function CONVERT_TIMER(ByVal SCENEnr As Integer, ByVal fromREVISION As Single, ByVal toREVISION As Single) As COMM_ERRORS
        '
        '  Timer Config anpassen
        '-------------------------
        Select Case fromREVISION
            ' Up to 5.02 TIMERnumber is an index, and from 5.03 it is a bit mask. When upgrading,
            ' action 0 clears the number. Action 1 turns index n into mask 2^n and copies that
            ' mask into the action, so index 3 gives number 8 and action 8. Any other action
            ' becomes 0 while the number still becomes a mask.
            Case 0 To 5.02F
                If toREVISION >= 5.03F Then
                    With SCENE(SCENEnr)
                        If .TIMERaction = 0 Then
                            .TIMERnumber = 0
                        ElseIf .TIMERaction = 1 Then
                            .TIMERnumber = 2 ^ .TIMERnumber
                            .TIMERaction = .TIMERnumber
                        Else
                            .TIMERaction = 0
                            .TIMERnumber = 2 ^ .TIMERnumber
                        End If
                    End With
                End If
            Case Else
                ' The downgrade reverses this by taking the lowest set bit among bits 0 to 7. A
                ' nonzero action mask gives that bit's index with action 1, so action 12 gives
                ' number 2. Otherwise the number mask gives the index with action 2. If no low bit
                ' is set, the number stays unchanged.
                If toREVISION < 5.03F Then
                    ' SCENE als PlayMusic bzw. Loop Kompatibel machen
                    With SCENE(SCENEnr)
                        If .TIMERnumber = 0 Then
                            .TIMERnumber = 0
                            .TIMERaction = 0

                        ElseIf .TIMERaction > 0 Then
                            Dim a As Integer
                            For a = 0 To 7
                                If (2 ^ a) And .TIMERaction Then
                                    .TIMERnumber = a
                                    .TIMERaction = 1
                                    Exit For
                                End If
                            Next
                        Else
                            Dim b As Integer
                            .TIMERaction = 0
                            For b = 0 To 7
                                If (2 ^ b) And .TIMERnumber Then
                                    .TIMERnumber = b
                                    .TIMERaction = 2
                                    Exit For
                                End If
                            Next
                        End If
                    End With
                End If
        End Select
        Return COMM_ERRORS.OK
    End Function
    Public Function getFREEsceneNUMBER() As Integer
        '
        '  Suche nach einer freien Scene TEXT-Platz
        '--------------------------------------------
        Dim a As Integer
        For a = 0 To SCENE.Count - 1
            ' The first scene with an empty name counts as free. -1 means every scene has a name.
            If SCENE(a).TEXT = "" Then Return a
        Next
        Return -1
    End Function
#Region "SCENE TEXT"
    ''' -----------------------------------------------------------------------------
    Public Function loadTEXTdmxchannels() As COMM_ERRORS
        '
        '  LOAD DMX CHANNEL-Text
        '----------------------------
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim BUSNUMMER As Integer = 0
        Dim err As COMM_ERRORS
        Dim dat As String = ""
        ' Records 0 to 63, which cover channels 0 to 255, use the lower base and a one-byte record
        ' number. Later records use the upper base and send the record number as two bytes, high
        ' byte first. Record index 70 becomes BASISnummer_b + 6.
        Dim BASISnummer As Integer = BASEVALUES.Text_Channel >> 2
        Dim BASISnummer_b As Integer = (BASEVALUES.Text_Channel_upper >> 2)
        Dim DMXchanAnzahl As Integer = DMX_LIMIT_TOTAL >> 2
        Dim idx As Integer
        For idx = 0 To DMXchanAnzahl - 1
            If idx < 64 Then
                err = myCOMM.SEND("F" & Chr(idx + BASISnummer), dat, 250, myBUSADDRESS)
            Else
                BUSNUMMER = (idx - 64) + BASISnummer_b
                err = myCOMM.SEND("F" & Chr(BUSNUMMER >> 8) & Chr(BUSNUMMER And 255), dat, 250, myBUSADDRESS)
            End If
            If err = COMM_ERRORS.OK Then
                ' A reply shorter than 128 characters leaves those four names unchanged and does
                ' not stop the loop. Only a send error ends it.
                If dat.Length >= (32 * 4) Then
                    ' Every null character is removed, so the field padding disappears from the
                    ' stored name.
                    DMX_Channels(idx * 4 + 0).TEXT = Replace(Mid(dat, 1, 32), vbNullChar, "")
                    DMX_Channels(idx * 4 + 1).TEXT = Replace(Mid(dat, 33, 32), vbNullChar, "")
                    DMX_Channels(idx * 4 + 2).TEXT = Replace(Mid(dat, 65, 32), vbNullChar, "")
                    DMX_Channels(idx * 4 + 3).TEXT = Replace(Mid(dat, 97, 32), vbNullChar, "")
                End If
            Else
                Return err
            End If
        Next
        Return COMM_ERRORS.OK
    End Function
    ''' -----------------------------------------------------------------------------
    Public Function saveTEXTdmxchannels() As COMM_ERRORS
        '
        '  SPEICHER DMX CHANNEL-Text
        '----------------------------
        Dim count As Integer = 0
        Dim err As COMM_ERRORS
        Dim dat As String = ""
        Dim BASISnummer As Integer = BASEVALUES.Text_Channel >> 2
        Dim BASISnummer_b As Integer = (BASEVALUES.Text_Channel_upper >> 2)
        Dim BUSNUMMER As Integer = 0
        Dim endstr As String = ""
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        For count = 0 To DMX_LIMIT_TOTAL - 1 Step 4
            dat = FILLUPCHAR(DMX_Channels(count).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(DMX_Channels(count + 1).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(DMX_Channels(count + 2).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(DMX_Channels(count + 3).TEXT, vbNullChar, 32)
            ' Channels below 256 use a one-byte record number. Higher channels are written only in
            ' the pro edition, with a two-byte number from the upper base. Without the pro edition
            ' they are skipped and counted as success.
            If count < 256 Then
                BUSNUMMER = BASISnummer + (count >> 2)
                err = myCOMM.SEND("E" & Chr(BUSNUMMER) & dat, endstr, 500, myBUSADDRESS)
            Else
                If DMX_PRO_EDITION Then
                    BUSNUMMER = BASISnummer_b + ((count - 256) >> 2)
                    err = myCOMM.SEND("E" & Chr(BUSNUMMER >> 8) & Chr(BUSNUMMER And 255) & dat, endstr, 500, myBUSADDRESS)
                    Debug.Print(count & " " & BUSNUMMER)
                Else
                    err = COMM_ERRORS.OK
                End If
            End If
            '
            If err <> COMM_ERRORS.OK Then Return err
        Next
        Return COMM_ERRORS.OK
    End Function
#End Region
    Public Function setDMXCHANNELtext(ByVal Number As Integer, ByVal newTEXT As String) As COMM_ERRORS
        Dim RetDat As String = ""
        Dim BUSadr As Integer
        Dim SendString As String
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        DMX_Channels(Number).TEXT = Mid(newTEXT, 1, 32)
        ' The local name is updated, cut to 32 characters, before this limit check. A channel at
        ' or beyond DMX_LIMIT_TOTAL therefore changes only in memory.
        If Number >= DMX_LIMIT_TOTAL Then Return COMM_ERRORS.OK
        '
        If Number < 256 Then
            BUSadr = BASEVALUES.Text_Channel >> 2
            BUSadr += (Number >> 2)
            SendString = "E" & Chr(BUSadr)
        Else
            If DMX_PRO_EDITION = False Then Return COMM_ERRORS.OK
            BUSadr = (BASEVALUES.Text_Channel_upper >> 2)
            BUSadr += ((Number - 256) >> 2)
            SendString = "E" & Chr(BUSadr >> 8) & Chr(BUSadr And 255)
        End If
        '
        Dim base As Integer = Number And 1020
        Dim NewString As String = ""
        Dim x As Integer
        For x = base To base + 3
            NewString &= FILLUPCHAR(DMX_Channels(x).TEXT, vbNullChar, 32)
        Next
        '
        Return myCOMM.SEND(SendString & NewString, RetDat, 500, myBUSADDRESS)
        '
    End Function
#Region "DMX_CHANNELSET"
    ''' -----------------------------------------------------------------------------
    Public Function setDMXCHANNEL(ByVal DMXchannelnumber As Integer, ByVal DMXvalue As Integer) As COMM_ERRORS
        ''' -----------------------------------------------------------------------------
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim SENDstr As String = "K"
        Dim RCVstr As String = ""
        '
        If DMXchannelnumber >= 1 And DMXchannelnumber <= 255 Then
            '
            '  new DMX Channel DES
            '------------------------
            If DMXvalue >= 0 And DMXvalue <= 255 Then
                ' The 1-based channel goes out as a 0-based byte, so channel 1 with value 255
                ' sends "K", Chr(0), Chr(255).
                SENDstr &= Chr(DMXchannelnumber - 1) & Chr(DMXvalue)
                Return myCOMM.SEND(SENDstr, RCVstr, 200, myBUSADDRESS)
            End If
        End If
        ' A channel outside 1 to 255 or a value outside 0 to 255 is rejected without sending.
        Return COMM_ERRORS.Invalid_DMX_Channel_Number
    End Function
    ''' -----------------------------------------------------------------------------
#Region "DMX GETinput Data"
    Public Function readDMXINPUT() As COMM_ERRORS
        '
        '  Daten von externen DMX-Interface einlesen
        '--------------------------------------------------
        Dim dat As String = ""
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        Dim err As COMM_ERRORS = myCOMM.SEND("D", dat, 200, myBUSADDRESS)
        '
        If err = COMM_ERRORS.OK Then
            Dim idx As Integer
            ' The last two characters of the reply are not channel data. A 514-character reply
            ' fills 512 channels, capped at the size of DMX_Channels. A reply of two characters or
            ' fewer is refused.
            Dim rcv_len As Integer = dat.Length - 2
            If rcv_len <= 0 Then Return COMM_ERRORS.Invalid_Parameter
            '
            If rcv_len > DMX_Channels.Length Then
                '
                '  nehme größerer anzahl V.5.00
                '-------------------------------------
                rcv_len = DMX_Channels.Length
            End If
            For idx = 0 To rcv_len - 1
                DMX_Channels(idx).VALUE = Asc(dat.Chars(idx))
            Next
        End If
        Return err
    End Function
#End Region
    ''' -----------------------------------------------------------------------------
#Region "DMX SET/STATUS"
    ''' -----------------------------------------------------------------------------
    Public Function getCHANNELSETandSTATUS(ByVal DMXstartchannel As Integer) As COMM_ERRORS
        '
        '  liest die DMX_Set Data ein und wertet den Status aus
        '----------------------------------------------------
        Dim dat As String = ""
        Dim err As COMM_ERRORS
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Device_not_opened
        '
        If DMXstartchannel <= 255 Then
            ' A start channel above 255 is sent low byte first, the reverse of the two-byte record
            ' numbers used for names.
            err = myCOMM.SEND("Q" & Chr(DMXstartchannel), dat, 100, myBUSADDRESS)
        Else
            err = myCOMM.SEND("Q" & Chr(DMXstartchannel And 255) & Chr(DMXstartchannel >> 8), dat, 100, myBUSADDRESS)
        End If

        If err = COMM_ERRORS.OK Then

            If dat.Length >= 16 Then

                Dim z As Integer
                For z = 0 To 15
                    ' The first 16 reply characters are the values of the 16 channels from
                    ' DMXstartchannel on.
                    DMX_Channels(z + DMXstartchannel).VALUE = Asc(Mid(dat, z + 1, 1))
                Next
            End If
            ' Whatever follows the 16 value characters is status data. If none arrived, a separate
            ' "C" request fetches the status before applyRXtoSTATUS reads it.
            dat = Mid(dat, 17)
        Else
            Return err
        End If

        If dat = "" Then
            err = myCOMM.SEND("C", dat, 100, myBUSADDRESS)
        End If
        If err <> COMM_ERRORS.OK Then Return err
        '
        '  Status Bytes
        '-------------------
        applyRXtoSTATUS(dat)
        '
        Return COMM_ERRORS.OK
    End Function
#End Region
#End Region

#Region "new SEQUENZ"
    ''' -----------------------------------------------------------------------------
    Public Function setSEQUENZtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        Dim RetDat As String = ""
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        SEQUENZ(NUMBER).TEXT = Mid(newTEXT, 1, 32)
        ' Sequence names use one-byte record numbers from the Text_Seq base. NUMBER And 252 gives
        ' the first sequence of the group for numbers up to 255. Sequence 6 goes to record BusAdr
        ' + 1, which holds sequences 4 to 7.
        Dim BUSadr As Integer = (BASEVALUES.Text_Seq >> 2)
        Dim sequnr As Integer = (NUMBER >> 2) + BUSadr
        Dim SendString As String = "E" & Chr(sequnr)
        '
        ' NewString aufbereiten
        '------------------------------
        Dim base As Integer = NUMBER And 252
        Dim NewString As String = ""
        Dim x As Integer
        For x = base To base + 3
            NewString &= FILLUPCHAR(SEQUENZ(x).TEXT, vbNullChar, 32)
        Next
        Return myCOMM.SEND(SendString & NewString, RetDat, 500, myBUSADDRESS)
    End Function
    ''' -----------------------------------------------------------------------------
    Public Function loadTEXTsequenzes() As COMM_ERRORS
        '
        '  LOAD SEQUENZ-Text
        '------------------------
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim err As COMM_ERRORS
        Dim dat As String = ""
        Dim BASISnummer As Integer = BASEVALUES.Text_Seq >> 2
        ' Names are requested in groups of four. Any sequences past the last full group are not
        ' requested.
        Dim anzahl_seq As Integer = SEQUENZ.Length >> 2
        Dim idx As Integer
        For idx = 0 To anzahl_seq - 1

            err = myCOMM.SEND("F" & Chr(idx + BASISnummer), dat, 150, myBUSADDRESS)
            If err = COMM_ERRORS.OK Then
                If dat.Length >= (32 * 4) Then
                    SEQUENZ(idx * 4 + 0).TEXT = Replace(Mid(dat, 1, 32), vbNullChar, "")
                    SEQUENZ(idx * 4 + 1).TEXT = Replace(Mid(dat, 33, 32), vbNullChar, "")
                    SEQUENZ(idx * 4 + 2).TEXT = Replace(Mid(dat, 65, 32), vbNullChar, "")
                    SEQUENZ(idx * 4 + 3).TEXT = Replace(Mid(dat, 97, 32), vbNullChar, "")
                End If
            Else
                Return err
            End If
        Next
        Return COMM_ERRORS.OK
    End Function
    ''' -----------------------------------------------------------------------------
    Public Function saveTEXTsequences() As COMM_ERRORS
        '
        '  SPEICHER SEQUENZ Text
        '----------------------------
        Dim count As Integer = 0
        Dim err As COMM_ERRORS
        Dim dat As String = ""
        Dim BASISnummer As Integer = BASEVALUES.Text_Seq >> 2
        Dim BUSNUMMER As Integer = 0
        Dim endstr As String = ""
        '
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        '
        For count = 0 To SEQUENZ.Length - 1 Step 4
            dat = FILLUPCHAR(SEQUENZ(count).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(SEQUENZ(count + 1).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(SEQUENZ(count + 2).TEXT, vbNullChar, 32)
            dat &= FILLUPCHAR(SEQUENZ(count + 3).TEXT, vbNullChar, 32)
            BUSNUMMER = BASISnummer + (count >> 2)
            err = myCOMM.SEND("E" & Chr(BUSNUMMER) & dat, endstr, 500, myBUSADDRESS)
            If err <> COMM_ERRORS.OK Then Return err
        Next
        Return COMM_ERRORS.OK
    End Function
    ''' -----------------------------------------------------------------------------
    Public Function loadSEQUENZ(ByVal NUMBER As Integer) As COMM_ERRORS
        '
        '   DATA einer SEQUENZ einlesen
        '-------------------------------------
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        SEQUENZ(NUMBER).CLEAR()
        Dim dat As String = ""
        Dim err As COMM_ERRORS
        If err = COMM_ERRORS.OK Then
            ' "j" followed by Chr(0) reads a sequence, and saveSEQUENZ uses Chr(1) to write one.
            ' DATA is assigned from the reply whatever the send result, and that result is
            ' returned.
            err = myCOMM.SEND("j" & vbNullChar & Chr(NUMBER), dat, 200, myBUSADDRESS)
            REMOVE_CMD_REFLECT(dat)
            SEQUENZ(NUMBER).DATA = dat
        End If
        Return err
    End Function
    ''' -----------------------------------------------------------------------------
    Public Function saveSEQUENZ(ByVal Number As Integer) As COMM_ERRORS
        '
        '  Speichern einer SEQUENZ
        '----------------------------
        Dim RetDat As String = ""
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        ' A number past the end of SEQUENZ returns OK without sending anything.
        If Number >= SEQUENZ.Count Then Return COMM_ERRORS.OK
        Return myCOMM.SEND("j" & Chr(1) & Chr(Number) & SEQUENZ(Number).DATA, RetDat, 500, myBUSADDRESS)
        '
    End Function
    Public Function createFILESTRINGfromSEQUENCE(ByVal SEQnummer As Integer) As String
        '
        Dim back As String = ""
        With SEQUENZ(SEQnummer)
            ' Unlike scene strings, the header here carries the 0-based sequence number, placed
            ' before the hex form of DATA.
            STRINGtoHEX(.DATA, back, False)
            back = "SEQ" & BYTEtoHEX16(SEQnummer) & ":" & back
        End With
        Return back
    End Function
#End Region

End Class
