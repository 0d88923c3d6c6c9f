' Keeps the DMXface device and this class's local arrays in step for text pages, stored programs
' and input/output status, sending every request through myCOMM.SEND to myBUSADDRESS. Texts are
' stored four 32-character slots to a 128-byte page, written with "E" and read with "F". Programs
' are sent with "Y", read with "W", and converted to and from hex file strings. Status comes from
' "C" or from command 20. Most routines return Invalid_Index when myCOMM is Nothing. Defining
' DEBUG here keeps the Debug.Print calls compiled in.
#Const DEBUG = True

Partial Public Class clsDMXface

#Region "Global DMXface settings may found here"

    ''' <summary>
    ''' Writes an empty page to every text page and then to the LCD pages, then clears each local
    ''' TEXT field. It returns only the result of the last SAVE_TEXT_PAGE call, so earlier failures
    ''' show up only in the debug output.
    ''' </summary>
    Public Function clearALLtexts() As COMM_ERRORS
        Dim error_count As Integer
        Dim i As Integer
        Dim x As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        ' 128 nulls fill a whole text page, so SAVE_TEXT_PAGE has nothing to pad.
        Dim empty As String = New String(vbNullChar, 128)
        Dim tb As Double = Now.TimeOfDay.TotalMilliseconds
        ' clear each text-page
        For i = 0 To DMXface.TEXTPAGE_LAST_USED
            ' tb is reset for each page, so the printed time covers only that one write.
            tb = Now.TimeOfDay.TotalMilliseconds
            x = SAVE_TEXT_PAGE(i, empty)

            If x <> COMM_ERRORS.OK Then
                Debug.Print("clearALLtexts: Err:" & x.ToString & " at INDEX:" & i & "  TIME:" & Now.TimeOfDay.TotalMilliseconds - tb)
                error_count = error_count + 1
                ' The loop stops on the eleventh failure and leaves the remaining pages unwritten.
                If error_count > 10 Then
                    Debug.Print("clearALLtexts exit more than 10 ERRORS")
                    Exit For
                End If
            End If
        Next
        ' addiritonal clear LCD-Pages
        If Version >= 5.14F Then
            ' Each page holds four LCD texts, so the LCD texts take 32 consecutive pages starting
            ' at Text_LCD_PAGE/4. These results overwrite x but are not counted as errors.
            Dim X1 As Integer = CInt(BASEVALUES.Text_LCD_PAGE / 4)
            Dim x2 As Integer = CInt(BASEVALUES.Text_LCD_PAGE / 4 + 31)
            For i = X1 To x2
                x = SAVE_TEXT_PAGE(i, empty)
            Next
        End If


        ' Local texts are cleared even when device writes failed or the loop stopped early.
        For i = 0 To DMX_Channels.Length - 1
            DMX_Channels(i).TEXT = ""
        Next
        For i = 0 To SCENE.Length - 1
            SCENE(i).TEXT = ""
        Next
        For i = 0 To TRIGGER.Length - 1
            TRIGGER(i).TEXT = ""
        Next
        For i = 0 To INPORT.Length - 1
            INPORT(i).TEXT = ""
        Next
        For i = 0 To BUSINPORT.Length - 1
            BUSINPORT(i).TEXT = ""
        Next
        For i = 0 To OUTPORT.Length - 1
            OUTPORT(i).TEXT = ""
        Next
        For i = 0 To PROGRAM.Length - 1
            PROGRAM(i).TEXT = ""
        Next
        For i = 0 To SEQUENZ.Length - 1
            SEQUENZ(i).TEXT = ""
        Next
        For i = 0 To LCD_DATA.LCD.Count - 1
            LCD_DATA.LCD(i).TEXT = ""
        Next

        Return x
    End Function
    ''' <summary>
    ''' Sends a global text number to its owning entry by subtracting the base of the matching
    ''' range. The first matching Case wins, and a number outside every range is ignored.
    ''' </summary>
    Public Sub applyTEXTbyNR(ByVal TextNummer As Integer, ByVal newTEXT As String)
        Select Case TextNummer
            ' Text_Channel+5 goes to DMX_Channels(5). Exceptions are swallowed.
            Case BASEVALUES.Text_Channel To BASEVALUES.Text_Channel + DMX_LIMIT_SCENE - 1
                Try
                    DMX_Channels(TextNummer - BASEVALUES.Text_Channel).TEXT = newTEXT
                Catch
                End Try
            ' Upper channel texts map from channel 256 up: Text_Channel_upper+3 sets channel 259.
            ' This applies only to the pro edition.
            Case BASEVALUES.Text_Channel_upper To 1311
                If DMX_PRO_EDITION Then
                    Try
                        Dim ch As Integer = TextNummer - BASEVALUES.Text_Channel_upper + 256
                        DMX_Channels(ch).TEXT = newTEXT
                    Catch
                        Debug.Print("applyTEXTbyNR: " & Err.Description)
                    End Try
                End If
            Case BASEVALUES.Text_SCENE To BASEVALUES.Text_SCENE + SCENE.Length - 1
                SCENE(TextNummer - BASEVALUES.Text_SCENE).TEXT = newTEXT
            Case BASEVALUES.Text_Trigger To BASEVALUES.Text_Trigger + TRIGGER.Length - 1
                TRIGGER(TextNummer - BASEVALUES.Text_Trigger).TEXT = newTEXT
            Case BASEVALUES.Text_Inport To BASEVALUES.Text_Inport + INPORT.Length - 1
                INPORT(TextNummer - BASEVALUES.Text_Inport).TEXT = newTEXT
            ' Bus inputs start 24 numbers after Text_Inport. If the INPORT range were longer than
            ' 24, the case above would match first.
            Case BASEVALUES.Text_Inport + 24 To BASEVALUES.Text_Inport + 24 + BUSINPORT.Length - 1
                BUSINPORT(TextNummer - (24 + BASEVALUES.Text_Inport)).TEXT = newTEXT
            Case BASEVALUES.Text_Outport To BASEVALUES.Text_Outport + OUTPORT.Length - 1
                OUTPORT(TextNummer - BASEVALUES.Text_Outport).TEXT = newTEXT
            Case BASEVALUES.Text_Program To BASEVALUES.Text_Program + PROGRAM.Length - 1
                PROGRAM(TextNummer - BASEVALUES.Text_Program).TEXT = newTEXT
            Case BASEVALUES.Text_Seq To BASEVALUES.Text_Seq + SEQUENZ.Length - 1
                SEQUENZ(TextNummer - BASEVALUES.Text_Seq).TEXT = newTEXT
            Case BASEVALUES.Text_LCD_PAGE To BASEVALUES.Text_LCD_PAGE + LCD_DATA.LCD.Count - 1
                LCD_DATA.LCD(TextNummer - BASEVALUES.Text_LCD_PAGE).TEXT = newTEXT
            Case Else ' Textnumber wrong
        End Select
    End Sub

#End Region

#Region "Global TEXT STORE / LOAD via scenememory"
    Public Function LOAD_TEXT_PAGE(ByVal PAGEnr As Integer, ByRef TEXTDATA As String) As COMM_ERRORS
        If PAGEnr < 0 Then Return COMM_ERRORS.INVALID_ARGS
        If PAGEnr > TEXTPAGE_HIGHEST_NUMBER Then Return COMM_ERRORS.INVALID_ARGS
        Dim Rxtext As String = ""
        ' Pages up to 255 take one byte. Higher pages take two bytes, high byte first, so page 300
        ' is sent as Chr(1) & Chr(44).
        If PAGEnr <= 255 Then
            LOAD_TEXT_PAGE = myCOMM.SEND("F" & Chr(PAGEnr), Rxtext, 100, myBUSADDRESS)
        Else
            LOAD_TEXT_PAGE = myCOMM.SEND("F" & Chr(PAGEnr >> 8) & Chr(PAGEnr And 255), Rxtext, 100, myBUSADDRESS)
        End If
        ' On a communication error TEXTDATA is left unchanged and the error is returned.
        If LOAD_TEXT_PAGE <> COMM_ERRORS.OK Then Exit Function
        ' An empty reply, or one that starts with 255, counts as an unwritten page and gives empty
        ' text. Any other reply goes through REMOVE_CMD_REFLECT; in a single-line If, that call
        ' after the colon belongs to Else.
        If Rxtext = "" OrElse Rxtext.Chars(0) = Chr(255) Then TEXTDATA = "" Else TEXTDATA = Rxtext : REMOVE_CMD_REFLECT(TEXTDATA)
        Return COMM_ERRORS.OK
    End Function
    ''' <summary>
    ''' The device reply is ignored and SEND's result is returned. TEXTDATA is never modified, even
    ''' though it is passed ByRef.
    ''' </summary>
    Public Function SAVE_TEXT_PAGE(ByVal PAGEnr As Integer, ByRef TEXTDATA As String) As COMM_ERRORS
        If PAGEnr < 0 Then Return COMM_ERRORS.INVALID_ARGS
        If PAGEnr > TEXTPAGE_HIGHEST_NUMBER Then Return COMM_ERRORS.INVALID_ARGS
        Dim Rxtext As String = ""
        ' The text is cut to 128 characters and padded with nulls, so "ABC" is sent as ABC
        ' followed by 125 nulls.
        Dim s As String = Mid(TEXTDATA, 1, 128)
        s = s & New String(vbNullChar, 128 - Len(s))
        If PAGEnr <= 255 Then
            SAVE_TEXT_PAGE = myCOMM.SEND("E" & Chr(PAGEnr) & s, Rxtext, 200, myBUSADDRESS)
        Else
            SAVE_TEXT_PAGE = myCOMM.SEND("E" & Chr(PAGEnr >> 8) & Chr(PAGEnr And 255) & s, Rxtext, 200, myBUSADDRESS)
        End If
    End Function
    ''' <summary>
    ''' A page holds four texts, so changing one LCD text resends its whole page, rebuilt from the
    ''' local entries.
    ''' </summary>
    Public Function setLCD_PAGE_text(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim tmp As String = ""
        If IsNothing(LCD_DATA.LCD(NUMBER)) Then Return COMM_ERRORS.Invalid_Handle
        ' The local copy is capped at 32 characters, the width of one slot.
        LCD_DATA.LCD(NUMBER).TEXT = Mid(newTEXT, 1, 32)
        Dim FIRSTpage As Integer = BASEVALUES.Text_LCD_PAGE >> 2
        ' For NUMBER 6 the page is FIRSTpage+1 and myPOS is 4, so entries 4 to 7 are sent. And 252
        ' clears the two low bits.
        Dim PAGEnr As Integer = (NUMBER >> 2) + FIRSTpage
        Dim myPOS As Integer = NUMBER And 252
        ' copy all TEXTS OF THIS TEXTPAGE to string E - text
        Dim myTEXTS As String = ""
        For i As Integer = myPOS To myPOS + 3
            Try
                myTEXTS = myTEXTS & FILLUPCHAR(LCD_DATA.LCD(i).TEXT, vbNullChar, 32)
            Catch
                ' A missing entry is sent as an empty slot, which keeps the other three at their
                ' offsets.
                myTEXTS = myTEXTS & FILLUPCHAR("", vbNullChar, 32)
            End Try
        Next
        ' The page number always goes as two bytes, unlike SAVE_TEXT_PAGE, which uses one byte for
        ' pages up to 255.
        Return myCOMM.SEND("E" & Chr(PAGEnr >> 8) & Chr(PAGEnr And 255) & myTEXTS, tmp, 200, myBUSADDRESS)
    End Function
    Public Function loadTEXT_LCD_PAGES() As COMM_ERRORS
        ' Below firmware 5.14 nothing is read and OK is returned; clearALLtexts applies the same
        ' limit.
        If Version < 5.14F Then Return COMM_ERRORS.OK
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim tmp As String = ""
        Dim FIRSTpage As Integer = BASEVALUES.Text_LCD_PAGE >> 2
        ' The shift drops any entries left over beyond a multiple of four, and those are not read.
        Dim MAXPAGE As Integer = LCD_DATA.LCD.Count >> 2
        Dim rtn As COMM_ERRORS
        For i As Integer = 0 To MAXPAGE - 1
            rtn = LOAD_TEXT_PAGE(i + FIRSTpage, tmp)
            If rtn = COMM_ERRORS.OK Then
                ' Page i fills entries i*4 to i*4+3, with null padding removed. A reply shorter
                ' than 128 leaves that group unchanged.
                If tmp.Length >= 128 Then
                    LCD_DATA.LCD(i * 4 + 0).TEXT = Replace(Mid(tmp, 1, 32), vbNullChar, "")
                    LCD_DATA.LCD(i * 4 + 1).TEXT = Replace(Mid(tmp, 33, 32), vbNullChar, "")
                    LCD_DATA.LCD(i * 4 + 2).TEXT = Replace(Mid(tmp, 65, 32), vbNullChar, "")
                    LCD_DATA.LCD(i * 4 + 3).TEXT = Replace(Mid(tmp, 97, 32), vbNullChar, "")
                End If
            Else
                ' The first failure is returned at once, and pages read before it stay applied.
                Return rtn
            End If
        Next
        Return COMM_ERRORS.OK
    End Function
#End Region
#Region "Global PROGRAM DATA"
    Public Function savePROGRAM(ByVal NUMBER As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        ' A number past the last program returns OK without sending anything.
        If NUMBER > PROGRAM.Count - 1 Then Return COMM_ERRORS.OK
        Dim tmp As String = "", myCount As Integer = 0
        Dim datastring As String = ""
        Dim i As Integer
        For i = 0 To PROGRAM(NUMBER).LINE.Count - 1
            With PROGRAM(NUMBER).LINE(i)
                ' Any nonzero AndExit is stored back as 128, so the Or sets only the top bit:
                ' OPcode 5 with exit becomes Chr(133).
                If .AndExit Then .AndExit = 128
                datastring &= Chr(.OPcode Or .AndExit)
                For myCount = 0 To PROGRAM(NUMBER).LINE(i).OPoption.Count - 1
                    datastring &= Chr(.OPoption(myCount))
                Next
            End With
        Next
        savePROGRAM = myCOMM.SEND("Y" & Chr(NUMBER) & datastring, tmp, 200, myBUSADDRESS)
        ' hasCHANGED is cleared only after a successful send.
        If savePROGRAM = COMM_ERRORS.OK Then PROGRAM(NUMBER).hasCHANGED = False
    End Function
    Public Function loadPROGRAM(ByVal NUMBER As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim recstr As String = ""
        Dim INFILELEN As Integer = BASEVALUES.PROGRAM_BYTES * BASEVALUES.PROGRAM_LINES
        loadPROGRAM = myCOMM.SEND("W" & Chr(NUMBER), recstr, 150, myBUSADDRESS)
        If loadPROGRAM <> COMM_ERRORS.OK Then Exit Function
        ' The reply must be exactly PROGRAM_LINES*PROGRAM_BYTES bytes or two more. Parsing starts
        ' at index 0, so those two extra bytes are ignored. A rejected reply leaves the program
        ' untouched.
        If recstr.Length <> INFILELEN And recstr.Length <> INFILELEN + 2 Then Return COMM_ERRORS.Non_Expected_Data_Received
        PROGRAM(NUMBER).CLEAR()
        For i As Integer = 0 To BASEVALUES.PROGRAM_LINES - 1
            Dim CNT As Integer = i * BASEVALUES.PROGRAM_BYTES
            With PROGRAM(NUMBER).LINE(i)
                ' The low 7 bits of a line's first byte are the opcode. Bit 7 is kept as 0 or 128,
                ' so savePROGRAM and createFILEstringfromPROGRAM recombine it unchanged.
                .OPcode = Asc(recstr.Chars(CNT + 0)) And 127
                .AndExit = Asc(recstr.Chars(CNT + 0)) And 128
                ' The remaining PROGRAM_BYTES-1 bytes fill the options.
                For t As Integer = 0 To BASEVALUES.PROGRAM_BYTES - 2
                    .OPoption(t) = Asc(recstr.Chars(CNT + t + 1))
                Next
            End With
        Next
        PROGRAM(NUMBER).hasCHANGED = False
        Return COMM_ERRORS.OK
    End Function
    ''' <summary>
    ''' Rebuilds the page the same way as setLCD_PAGE_text, but sends a one-byte page number.
    ''' </summary>
    Public Function setPROGRAMtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim tmp As String = ""
        PROGRAM(NUMBER).TEXT = Mid(newTEXT, 1, 32)
        Dim FIRSTpage As Integer = BASEVALUES.Text_Program >> 2
        Dim PAGEnr As Integer = (NUMBER >> 2) + FIRSTpage
        ' For NUMBER 9 this sends entries 8 to 11 to page FIRSTpage+2.
        Dim myPOS As Integer = NUMBER And 252
        ' copy all TEXTS OF THIS TEXTPAGE to string E - text
        Dim myTEXTS As String = ""
        For i As Integer = myPOS To myPOS + 3
            Try
                myTEXTS = myTEXTS & FILLUPCHAR(PROGRAM(i).TEXT, vbNullChar, 32)
            Catch
                myTEXTS = myTEXTS & FILLUPCHAR("", vbNullChar, 32)
            End Try
        Next
        Return myCOMM.SEND("E" & Chr(PAGEnr) & myTEXTS, tmp, 100, myBUSADDRESS)
    End Function
    ''' <summary>
    ''' Writes every program name, four to a page, and stops at the first failure. Pages sent before
    ''' it stay written.
    ''' </summary>
    Public Function saveTEXTprograms() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim i As Integer = 0
        Dim myTEXTS As String = ""
        Dim FIRSTpage As Integer = BASEVALUES.Text_Program >> 2
        Dim PAGEnr As Integer = 0
        Dim s As String = ""
        For i = 0 To PROGRAM.Length - 1 Step 4
            ' Entries i to i+2 are read without a guard; only the fourth slot falls back to empty.
            myTEXTS = FILLUPCHAR(PROGRAM(i).TEXT, vbNullChar, 32)
            myTEXTS = myTEXTS & FILLUPCHAR(PROGRAM(i + 1).TEXT, vbNullChar, 32)
            myTEXTS = myTEXTS & FILLUPCHAR(PROGRAM(i + 2).TEXT, vbNullChar, 32)
            Try
                myTEXTS = myTEXTS & FILLUPCHAR(PROGRAM(i + 3).TEXT, vbNullChar, 32)
            Catch
                myTEXTS = myTEXTS & FILLUPCHAR("", vbNullChar, 32)
            End Try
            PAGEnr = FIRSTpage + (i >> 2)
            saveTEXTprograms = myCOMM.SEND("E" & Chr(PAGEnr) & myTEXTS, s, 100, myBUSADDRESS)
            If saveTEXTprograms <> COMM_ERRORS.OK Then Exit Function
        Next
        Return COMM_ERRORS.OK
    End Function
    ''' <summary>
    ''' Builds "PRG", the number from BYTEtoHEX16, a colon, and then each line's combined opcode
    ''' byte and options in hex. createPROGRAMfromFILEstring reads this layout back. CByte needs the
    ''' Or to stay at or below 255, which holds when the opcode is at most 127 and AndExit is 0 or
    ''' 128.
    ''' </summary>
    Public Function createFILEstringfromPROGRAM(ByRef PROGRAMNR As Integer) As String
        createFILEstringfromPROGRAM = "PRG" & BYTEtoHEX16(PROGRAMNR) & ":"
        With PROGRAM(PROGRAMNR)
            For opPOS As Integer = 0 To PROGRAM(PROGRAMNR).LINE.Count - 1
                createFILEstringfromPROGRAM = createFILEstringfromPROGRAM & BYTEtoHEX8(CByte(.LINE(opPOS).OPcode Or .LINE(opPOS).AndExit))
                For optPOS As Integer = 0 To .LINE(opPOS).OPoption.Count - 1
                    createFILEstringfromPROGRAM = createFILEstringfromPROGRAM & BYTEtoHEX8(.LINE(opPOS).OPoption(optPOS))
                Next
            Next
        End With
        Return createFILEstringfromPROGRAM
    End Function
    Public Function createPROGRAMfromFILEstring(ByRef FILESTRING As String, ByRef PROGRAMNR As Integer) As COMM_ERRORS
        ' A "PRG:" header carries no number, so the caller's PROGRAMNR is used. Otherwise the
        ' number is parsed as hex and handed back through ByRef. The data follows the colon.
        If InStr(FILESTRING, "PRG:") <> 0 Then
            If PROGRAMNR < 0 Then Return COMM_ERRORS.Invalid_Index
        Else
            ' "PRG000A:..." gives program 10; the number is the four characters after "PRG".
            PROGRAMNR = Val("&H" & Mid(FILESTRING, 4, 4))
        End If

        ' A number past the last program returns OK and changes nothing.
        If PROGRAMNR > DMXface.PROGRAM.Count - 1 Then Return COMM_ERRORS.OK

        Dim HX() As Integer = Nothing
        ARRAYfromHEXstring(Mid(FILESTRING, InStr(FILESTRING, ":") + 1), HX, -1)
        ' The program is cleared before the length check. Any count other than 16, 24 or 48 values
        ' leaves it empty but still returns OK.
        PROGRAM(PROGRAMNR).CLEAR()
        Dim POS As Integer = 0
        ' 16 values are read as four lines of four bytes: an opcode and three options. An
        ' exception leaves the lines filled so far.
        If HX.Length = (4 * 4) Then
            Try
                For OPNUM As Integer = 0 To 3
                    POS = OPNUM * 4
                    With PROGRAM(PROGRAMNR).LINE(OPNUM)
                        .OPcode = HX(POS) And 127 ' CLEAR OPCODE
                        .AndExit = HX(POS) And 128
                        For I As Integer = 0 To 2
                            .OPoption(I) = HX(POS + I + 1)
                        Next
                    End With
                Next

            Catch
            End Try
        ElseIf HX.Length = (6 * 4) Then
            ' 24 values are read as six lines of four bytes.
            Try
                For OPNUM As Integer = 0 To 5
                    POS = OPNUM * 4
                    With PROGRAM(PROGRAMNR).LINE(OPNUM)
                        .OPcode = HX(POS) And 127 ' CLEAR OPCODE
                        .AndExit = HX(POS) And 128
                        For I As Integer = 0 To 2
                            .OPoption(I) = HX(POS + I + 1)
                        Next
                    End With
                Next

            Catch
            End Try
        ElseIf HX.Length = (12 * 4) Then
            ' 48 values are split using PROGRAM_LINES and PROGRAM_BYTES.
            Try
                For OPNUM As Integer = 0 To BASEVALUES.PROGRAM_LINES - 1
                    POS = OPNUM * BASEVALUES.PROGRAM_BYTES
                    With PROGRAM(PROGRAMNR).LINE(OPNUM)
                        .OPcode = HX(POS) And 127 ' CLEAR OPCODE
                        .AndExit = HX(POS) And 128
                        For I As Integer = 0 To BASEVALUES.PROGRAM_BYTES - 2
                            .OPoption(I) = HX(POS + I + 1)
                        Next
                    End With
                Next
            Catch
            End Try
        End If
        Return COMM_ERRORS.OK
    End Function
    ''' <summary>
    ''' Reads program names four to a page by sending "F" with a one-byte page number directly.
    ''' Unlike LOAD_TEXT_PAGE, it neither checks for a leading 255 nor calls REMOVE_CMD_REFLECT. A
    ''' short reply leaves that group unchanged, and the first failure is returned.
    ''' </summary>
    Public Function loadTEXTprograms() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim tmp As String = ""
        Dim FIRSTpage As Integer = BASEVALUES.Text_Program >> 2
        Dim MAXPROGRAM As Integer = PROGRAM.Length >> 2
        For i As Integer = 0 To MAXPROGRAM - 1
            loadTEXTprograms = myCOMM.SEND("F" & Chr(i + FIRSTpage), tmp, 100, myBUSADDRESS)
            If loadTEXTprograms = COMM_ERRORS.OK Then
                If tmp.Length >= 128 Then
                    PROGRAM(i * 4 + 0).TEXT = Replace(Mid(tmp, 1, 32), vbNullChar, "")
                    PROGRAM(i * 4 + 1).TEXT = Replace(Mid(tmp, 33, 32), vbNullChar, "")
                    PROGRAM(i * 4 + 2).TEXT = Replace(Mid(tmp, 65, 32), vbNullChar, "")
                    PROGRAM(i * 4 + 3).TEXT = Replace(Mid(tmp, 97, 32), vbNullChar, "")
                End If
            Else
                Exit Function
            End If
        Next
        Return COMM_ERRORS.OK
    End Function
#End Region
#Region "Global STATUS routines"
    ''' <summary>
    ''' Decoding of the "C" reply is left to applyRXtoSTATUS, which runs only after a successful
    ''' send.
    ''' </summary>
    Public Function getSTATUS() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim rtn As Integer = 0
        Dim recstr As String = ""
        rtn = myCOMM.SEND("C", recstr, 100, myBUSADDRESS)
        If rtn <> COMM_ERRORS.OK Then Return rtn
        applyRXtoSTATUS(recstr)
        Return COMM_ERRORS.OK
    End Function
    ''' <summary>
    ''' One request returns output, input and bus-input bits, analog values and the first
    ''' NRofCHANNELS DMX values.
    ''' </summary>
    Public Function getallSTATUS(ByVal NRofCHANNELS As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        If NRofCHANNELS > DMX_LIMIT_8BIT Then NRofCHANNELS = DMX_LIMIT_8BIT
        Dim rtn As Integer = 0
        Dim recstr As String = ""
        rtn = myCOMM.SEND(Chr(20) & Chr(NRofCHANNELS), recstr, 250, myBUSADDRESS)
        If rtn <> COMM_ERRORS.OK Then Return rtn
        ' A reply shorter than 32 + NRofCHANNELS is rejected before any local state changes.
        If recstr.Length < (32 + NRofCHANNELS) Then Return COMM_ERRORS.Non_Expected_Data_Received
        Dim bpos As Integer
        Dim dataval As Long = 0
        ' Chars 1 to 3 form a 24-bit mask, high byte first, and bit n sets OUTPORT(n). Bytes 0,0,5
        ' give 5, which turns outputs 0 and 2 on and every other output off.
        dataval = dataval + CLng(Asc(recstr.Chars(1)) << 16)
        dataval = dataval + CLng(Asc(recstr.Chars(2)) << 8)
        dataval = dataval + CLng(Asc(recstr.Chars(3)))
        For bpos = 0 To OUTPORT.Length - 1
            ' ^ binds tighter than And, so 2^bpos serves as the bit mask against dataval.
            If (2 ^ bpos And dataval) Then OUTPORT(bpos).DIGITAL = 1 Else OUTPORT(bpos).DIGITAL = 0
        Next
        dataval = 0
        ' The input mask comes from STRtoBYTE positions 14 to 16, high byte first.
        dataval = dataval + STRtoBYTE(recstr, 14) * 256 * 256
        dataval = dataval + STRtoBYTE(recstr, 15) * 256
        dataval = dataval + STRtoBYTE(recstr, 16)
        For bpos = 0 To INPORT.Length - 1
            If (2 ^ bpos And dataval) Then INPORT(bpos).DIGITAL = 1 Else INPORT(bpos).DIGITAL = 0
        Next
        If BUSINPORT.Length > 0 Then
            dataval = 0
            ' Positions 10 to 13 give a 32-bit mask. The loop writes BUSINPORT(0) through
            ' BUSINPORT(31), one entry per bit.
            dataval = dataval + STRtoBYTE(recstr, 10) * 16777216L
            dataval = dataval + STRtoBYTE(recstr, 11) * 256 * 256
            dataval = dataval + STRtoBYTE(recstr, 12) * 256
            dataval = dataval + STRtoBYTE(recstr, 13)
            For bpos = 0 To 31
                If (2 ^ bpos And dataval) Then BUSINPORT(bpos).DIGITAL = 1 Else BUSINPORT(bpos).DIGITAL = 0
            Next
        End If

        For bpos = 0 To INPORT.Length - 1
            ' Analog input n is read from position 17+n.
            INPORT(bpos).ANALOG = STRtoBYTE(recstr, 17 + bpos)
        Next
        ' Only the first two bus inputs of each group of eight carry analog values, in reply bytes
        ' 25 to 32. When BUSINPORT is not empty it must hold at least 26 entries.
        If BUSINPORT.Length > 0 Then
            BUSINPORT(0).ANALOG = STRtoBYTE(recstr, 25)
            BUSINPORT(1).ANALOG = STRtoBYTE(recstr, 26)
            BUSINPORT(8).ANALOG = STRtoBYTE(recstr, 27)
            BUSINPORT(9).ANALOG = STRtoBYTE(recstr, 28)
            BUSINPORT(16).ANALOG = STRtoBYTE(recstr, 29)
            BUSINPORT(17).ANALOG = STRtoBYTE(recstr, 30)
            BUSINPORT(24).ANALOG = STRtoBYTE(recstr, 31)
            BUSINPORT(25).ANALOG = STRtoBYTE(recstr, 32)
        End If
        For bpos = 0 To NRofCHANNELS - 1
            ' DMX channel n is read from position 33+n, after the status fields that end at
            ' position 32.
            DMX_Channels(bpos).VALUE = STRtoBYTE(recstr, 33 + bpos)
        Next
        Return COMM_ERRORS.OK
    End Function
#End Region

End Class
