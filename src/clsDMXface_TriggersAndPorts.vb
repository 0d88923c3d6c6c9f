' Moves trigger settings and the name texts of triggers, inports, bus inports and outports between
' the in-memory TRIGGER, INPORT, BUSINPORT and OUTPORT arrays and the connected device, and
' converts triggers and sequences to and from hex text lines. Every device exchange goes through
' myCOMM.SEND with a one-letter command, an index byte and an optional payload, addressed to
' myBUSADDRESS. Each routine that talks to the device returns Invalid_Index before sending
' anything when myCOMM is Nothing. Names are stored on the device in 128-character blocks that
' hold four 32-character texts, so loads read whole blocks and every write, even of one name,
' resends all four texts of its block. Trigger records share one fixed byte layout across
' loadTRIGGER, saveTRIGGER and the two trigger file-string routines.
Option Explicit On
Imports System.ComponentModel
Partial Public Class clsDMXface
#Region "project description variables"
    ' Config for INTERFACE
    ' default=0
    ' MIDI as installed
    ' 1=1515MIDI

    ' 0=NO DALI

    ' this array holds the "hard"-numbers
    ' as used in the Wiring-switches at front
    ' and locks them in, they cannot be changed via software-interaction!

#End Region


#Region "project description functions"
    Public Function createSEQUENCEfromFILESTRING(ByRef FILESTRING As String, ByRef SEQnummer As Integer) As COMM_ERRORS
        ' Characters 4 to 7 are read as a hexadecimal number, so "XXX000A:..." gives 10, and the
        ' first three characters are not checked. SEQnummer is ByRef, so the caller gets the
        ' parsed index back even when it is out of range.
        SEQnummer = Val("&H" & Mid$(FILESTRING, 4, 4))
        ' An index at or beyond SEQUENZ.Count is skipped silently, and the function still reports
        ' OK.
        If SEQnummer < SEQUENZ.Count Then
            ' DATA is emptied first and then filled by HEXtoSTRING from character 9 onward, which
            ' is the text after the colon at position 8.
            SEQUENZ(SEQnummer).DATA = ""
            HEXtoSTRING(Mid$(FILESTRING, 9), SEQUENZ(SEQnummer).DATA)
        End If
        Return COMM_ERRORS.OK
    End Function

    Public Function loadTRIGGER(ByVal NUMBER As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim Answer As String = ""
        Dim RETVAL As COMM_ERRORS

        ' Command "T" plus the trigger index as one character asks the device for that trigger's
        ' record.
        RETVAL = myCOMM.SEND("T" & Chr(NUMBER), Answer, 200, myBUSADDRESS)
        If RETVAL <> 0 Then Return RETVAL

        ' The fixed fields take 32 bytes. A reply of 40 characters or fewer is rejected with
        ' Invalid_Parameter and leaves TRIGGER(NUMBER) unchanged.
        If Answer.Length > 40 Then
            ' Answer(i) counts from 0 while Mid$ counts from 1, so Answer(2) and Mid$(Answer, 3,
            ' 1) are the same byte. The layout is inport number, inport value, four scene calls, 3
            ' MIDI, 3 DALI, routing, COM select, 9 IR code, inport time and 8 timer bytes, 32
            ' bytes in all.
            TRIGGER(NUMBER).INPORTnumber = Asc(Answer(0))
            TRIGGER(NUMBER).INPORTvalue = Asc(Answer(1))
            TRIGGER(NUMBER).SCENEcalls(0) = Asc(Answer(2))
            TRIGGER(NUMBER).SCENEcalls(1) = Asc(Answer(3))
            TRIGGER(NUMBER).SCENEcalls(2) = Asc(Answer(4))
            TRIGGER(NUMBER).SCENEcalls(3) = Asc(Answer(5))
            TRIGGER(NUMBER).MIDI = Mid$(Answer, 7, 3)
            TRIGGER(NUMBER).DALI = Mid$(Answer, 10, 3)
            TRIGGER(NUMBER).TRIG_ROUTING = Asc(Answer(12))
            TRIGGER(NUMBER).COM_SELECT = Asc(Answer(13))
            TRIGGER(NUMBER).IRCODE = Mid$(Answer, 15, 9)
            TRIGGER(NUMBER).INPORTtime = Asc(Mid$(Answer, 24, 1))
            TRIGGER(NUMBER).TIMER.tmrDATA = Mid$(Answer, 25, 8)

            ' The serial defaults to 17 NUL characters. Only replies of exactly 45 or 51
            ' characters carry a serial, read from position 33 with a length of 11 or 17.
            TRIGGER(NUMBER).SERIAL = New String(Chr(0), 17)
            Select Case Answer.Length
                Case 45
                    TRIGGER(NUMBER).SERIAL = Mid$(Answer, 33, 11)
                Case 51
                    TRIGGER(NUMBER).SERIAL = Mid$(Answer, 33, 17)
            End Select
            ' A serial whose first byte is 255 is replaced by a single NUL character.
            If Asc(TRIGGER(NUMBER).SERIAL(0)) = 255 Then TRIGGER(NUMBER).SERIAL = Chr(0)
        Else
            Return COMM_ERRORS.Invalid_Parameter
        End If
        Return COMM_ERRORS.OK
    End Function

    Public Function saveTRIGGER(ByVal Number As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim B As String = ""
        Dim A As String = ""
        Dim RETVAL As COMM_ERRORS = COMM_ERRORS.OK

        ' An index at or beyond TRIGGER.Count sends nothing and still returns OK, so a result of
        ' OK does not prove that a write happened.
        If Number < TRIGGER.Count Then
            ' The string fields are run through FILLUPCHAR with NUL to the fixed widths 3, 9, 17
            ' and 3, and the results are stored back into TRIGGER. This keeps each field at the
            ' byte offset that loadTRIGGER reads.
            TRIGGER(Number).MIDI = FILLUPCHAR(TRIGGER(Number).MIDI, Chr(0), 3)
            TRIGGER(Number).IRCODE = FILLUPCHAR(TRIGGER(Number).IRCODE, Chr(0), 9)
            TRIGGER(Number).SERIAL = FILLUPCHAR(TRIGGER(Number).SERIAL, Chr(0), 17)
            TRIGGER(Number).DALI = FILLUPCHAR(TRIGGER(Number).DALI, Chr(0), 3)

            ' Each integer field goes out as one character through Chr, so its value is expected
            ' to lie in the 0 to 255 range.
            B &= Chr(TRIGGER(Number).INPORTnumber)
            B &= Chr(TRIGGER(Number).INPORTvalue)

            B &= Chr(TRIGGER(Number).SCENEcalls(0))
            B &= Chr(TRIGGER(Number).SCENEcalls(1))
            B &= Chr(TRIGGER(Number).SCENEcalls(2))
            B &= Chr(TRIGGER(Number).SCENEcalls(3))

            B &= TRIGGER(Number).MIDI
            B &= TRIGGER(Number).DALI

            B &= Chr(TRIGGER(Number).TRIG_ROUTING)

            B &= Chr(TRIGGER(Number).COM_SELECT)

            B &= TRIGGER(Number).IRCODE

            B &= Chr(TRIGGER(Number).INPORTtime)

            B &= TRIGGER(Number).TIMER.tmrDATA

            B &= TRIGGER(Number).SERIAL

            ' Command "A" plus the index byte carries the whole record. hasCHANGED is cleared only
            ' when the device answers OK, so a failed write leaves the trigger marked as changed.
            RETVAL = myCOMM.SEND("A" & Chr(Number) & B, A, 800, myBUSADDRESS)
            If RETVAL = COMM_ERRORS.OK Then
                TRIGGER(Number).hasCHANGED = False
            End If
        End If
        Return RETVAL
    End Function

    Public Function loadTEXTtriggers() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim RETVAL As COMM_ERRORS
        Dim BUF As String = ""

        ' Shifting right by two turns the text base into a block number, because each block holds
        ' four texts. The block count is the trigger count divided by four.
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Trigger >> 2)
        Dim NR_OF_ROM_BLOCKS As Integer = (TRIGGER.Length >> 2)

        For CNT As Integer = 0 To NR_OF_ROM_BLOCKS - 1
            ' Command "F" reads one block by its number. An error ends the load early, and blocks
            ' read before it stay applied.
            RETVAL = myCOMM.SEND("F" & Chr(CNT + ROM_BASE_ADR), BUF, 150, myBUSADDRESS)
            If RETVAL = COMM_ERRORS.OK Then
                ' A reply shorter than 128 characters is skipped without error and leaves those
                ' four texts as they were. Each 32-character slice has its NUL fill removed, so
                ' "Door" followed by 28 NULs becomes "Door".
                If BUF.Length >= 128 Then
                    TRIGGER((CNT * 4) + 0).TEXT = Replace(Mid(BUF, 1, 32), Chr(0), "")
                    TRIGGER((CNT * 4) + 1).TEXT = Replace(Mid(BUF, 1 + 32, 32), Chr(0), "")
                    TRIGGER((CNT * 4) + 2).TEXT = Replace(Mid(BUF, 65, 32), Chr(0), "")
                    TRIGGER((CNT * 4) + 3).TEXT = Replace(Mid(BUF, 97, 32), Chr(0), "")
                End If
            Else
                Return RETVAL
            End If
        Next
        ' Change flags are cleared for all triggers once every block has answered, including
        ' blocks whose reply was too short to use.
        For CNT As Integer = 0 To TRIGGER.Count - 1
            TRIGGER(CNT).TEXThasCHANGED = False
        Next
        Return COMM_ERRORS.OK
    End Function

    Public Function saveTEXTtriggers() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim CNT As Integer = 0
        Dim RETVAL As COMM_ERRORS
        Dim A As String = ""
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Trigger >> 2)
        Dim BLOCK_NR As Integer
        Dim ANS As String = ""

        ' Stepping by four reads CNT+3, so the array length must be a multiple of four. Each text
        ' is filled to 32 characters, and four of them make one 128-character block.
        For CNT = 0 To TRIGGER.Length - 1 Step 4
            A = FILLUPCHAR(TRIGGER(CNT).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(TRIGGER(CNT + 1).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(TRIGGER(CNT + 2).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(TRIGGER(CNT + 3).TEXT, Chr(0), 32)

            ' As an example, CNT = 8 is the third group of four, which gives BLOCK_NR = base + 2.
            BLOCK_NR = ROM_BASE_ADR + (CNT >> 2)

            ' Command "E" writes a block. On failure the loop stops, so groups written earlier
            ' keep their cleared flags and the rest stay marked as changed.
            RETVAL = myCOMM.SEND("E" & Chr(BLOCK_NR) & A, ANS, 500, myBUSADDRESS)
            If RETVAL <> COMM_ERRORS.OK Then
                Return RETVAL
            Else
                TRIGGER(CNT).TEXThasCHANGED = False
                TRIGGER(CNT + 1).TEXThasCHANGED = False
                TRIGGER(CNT + 2).TEXThasCHANGED = False
                TRIGGER(CNT + 3).TEXThasCHANGED = False
            End If
        Next
        Return COMM_ERRORS.OK
    End Function

    Public Function setTRIGGERtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim Answer As String = ""

        ' Only the first 32 characters are kept, which is the size of one slot in a block.
        TRIGGER(NUMBER).TEXT = Mid$(newTEXT, 1, 32)
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Trigger >> 2)
        ' The device writes whole blocks, so the three neighbouring texts are resent as well. For
        ' NUMBER = 6, ROM_BASE = 6 And &HFC = 4 and BLOCK_NR = base + 1, so texts 4 to 7 are sent.
        Dim BLOCK_NR As Integer = ((NUMBER >> 2) + ROM_BASE_ADR)
        Dim ROM_BASE As Integer = NUMBER And &HFC
        Dim B As String = ""

        For A As Integer = ROM_BASE To ROM_BASE + 3
            B &= FILLUPCHAR(TRIGGER(A).TEXT, Chr(0), 32)
        Next

        Dim RETVAL As COMM_ERRORS = myCOMM.SEND("E" & Chr(BLOCK_NR) & B, Answer, 100, myBUSADDRESS)
        If RETVAL = COMM_ERRORS.OK Then
            ' Only this trigger's flag is cleared, even though its neighbours' texts were written
            ' too.
            TRIGGER(NUMBER).TEXThasCHANGED = False
        End If
        Return RETVAL
    End Function

    Public Function createFILEstringfromTRIGGER(ByRef TRIGGERNR As Integer) As String
        Dim RETVAL As String = ""
        ' The line starts with "TRG", then the index from BYTEtoHEX16, then a colon.
        ' createTRIGGERfromFILESTRING reads the index back from characters 4 to 7 and the data
        ' from after the colon.
        RETVAL &= "TRG" & BYTEtoHEX16(TRIGGERNR) & ":"

        With TRIGGER(TRIGGERNR)
            ' Fields follow the order of the device record. Each integer becomes one hex byte and
            ' each string is hexed character by character, so the byte offsets match the ones
            ' createTRIGGERfromFILESTRING parses.
            RETVAL &= BYTEtoHEX8(.INPORTnumber)
            RETVAL &= BYTEtoHEX8(.INPORTvalue)

            RETVAL &= BYTEtoHEX8(.SCENEcalls(0))
            RETVAL &= BYTEtoHEX8(.SCENEcalls(1))
            RETVAL &= BYTEtoHEX8(.SCENEcalls(2))
            RETVAL &= BYTEtoHEX8(.SCENEcalls(3))

            RETVAL &= HEXofSTRING(.MIDI, 2)
            RETVAL &= HEXofSTRING(.DALI, 2)
            RETVAL &= BYTEtoHEX8(.TRIG_ROUTING)
            RETVAL &= BYTEtoHEX8(.COM_SELECT)

            RETVAL &= HEXofSTRING(.IRCODE, 2)

            RETVAL &= BYTEtoHEX8(.INPORTtime)
            RETVAL &= HEXofSTRING(.TIMER.tmrDATA, 2)
            RETVAL &= HEXofSTRING(.SERIAL, 2)
        End With

        Return RETVAL
    End Function

    Public Function createTRIGGERfromFILESTRING(ByRef FILEstring As String, ByRef TRIGGERNR As Integer) As COMM_ERRORS
        ' A line with "TRG:" carries no index, so the caller's TRIGGERNR is used and must not be
        ' negative. Otherwise the index comes from characters 4 to 7. The data follows the colon.
        If InStr(FILEstring, "TRG:") Then
            If TRIGGERNR < 0 Then Return COMM_ERRORS.Invalid_Index
        Else
            TRIGGERNR = Val("&H" & Mid$(FILEstring, 4, 4))
        End If
        Dim BUF() As Integer = Nothing
        ' The hex text after the first colon is decoded into BUF, one integer per byte.
        ARRAYfromHEXstring(Mid$(FILEstring, InStr(FILEstring, ":") + 1), BUF, -1)

        ' An index beyond the array is ignored, and OK is still returned.
        If TRIGGER.Count > TRIGGERNR Then
            With TRIGGER(TRIGGERNR)
                ' BUF offsets match loadTRIGGER: 0 and 1 for the inport, 2 to 5 for scene calls, 6
                ' for MIDI, 9 for DALI, 12 for routing, 13 for COM select, 14 for the IR code, 23
                ' for inport time and 24 for timer data. The direct reads up to BUF(23) need at
                ' least 24 entries.
                .INPORTnumber = BUF(0)
                .INPORTvalue = BUF(1)

                .SCENEcalls(0) = BUF(2)
                .SCENEcalls(1) = BUF(3)
                .SCENEcalls(2) = BUF(4)
                .SCENEcalls(3) = BUF(5)

                ARRAYtoSTRING(BUF, .MIDI, 6, 3)
                ' When ARRAYtoSTRING does not give exactly three characters, the field falls back
                ' to three NULs, which keeps the width saveTRIGGER frames. The IR code and the
                ' timer data are handled the same way, with 9 and 8 characters.
                If .MIDI.Length <> 3 Then .MIDI = New String(Chr(0), 3)
                ARRAYtoSTRING(BUF, .DALI, 9, 3)
                If .DALI.Length <> 3 Then .DALI = New String(Chr(0), 3)

                .TRIG_ROUTING = BUF(12)
                .COM_SELECT = BUF(13)


                ARRAYtoSTRING(BUF, .IRCODE, 14, 9)
                If .IRCODE.Length <> 9 Then .IRCODE = New String(Chr(0), 9)

                .INPORTtime = BUF(23)

                ARRAYtoSTRING(BUF, .TIMER.tmrDATA, 24, 8)
                If .TIMER.tmrDATA.Length <> 8 Then .TIMER.tmrDATA = New String(Chr(0), 8)

                ' The 32 fixed bytes plus a serial of 11 or 17 give a BUF length of 43 or 49. Any
                ' other length leaves SERIAL as it was.
                Select Case BUF.Length
                    Case 43
                        ARRAYtoSTRING(BUF, .SERIAL, 32, 11)
                    Case 49
                        ARRAYtoSTRING(BUF, .SERIAL, 32, 17)
                End Select

            End With
        End If
        Return COMM_ERRORS.OK
    End Function

    Public Sub copyTRIGGER(ByVal Source As _TRIGGER_DATA, ByVal Destination As _TRIGGER_DATA)
        ' Destination is cleared first, and both change flags are set, so the copy is marked as
        ' not yet written to the device.
        Destination.CLEAR()
        Destination.hasCHANGED = True

        Destination.DALI = Source.DALI
        Destination.INPORTnumber = Source.INPORTnumber
        Destination.INPORTtime = Source.INPORTtime
        Destination.INPORTvalue = Source.INPORTvalue
        Destination.IRCODE = Source.IRCODE
        Destination.MIDI = Source.MIDI
        Destination.COM_SELECT = Source.COM_SELECT
        ' Scene calls are copied one element at a time over the destination's length, so the
        ' source needs at least that many entries.
        For A As Integer = 0 To Destination.SCENEcalls.Length - 1
            Destination.SCENEcalls(A) = Source.SCENEcalls(A)
        Next
        Destination.SERIAL = Source.SERIAL
        Destination.TEXT = Source.TEXT
        Destination.TEXThasCHANGED = True
        Destination.TRIG_ROUTING = Source.TRIG_ROUTING
        Destination.TIMER.tmrACTIVE = Source.TIMER.tmrACTIVE
        Destination.TIMER.tmrDATA = Source.TIMER.tmrDATA
        Destination.TIMER.tmrDATE = Source.TIMER.tmrDATE
        Destination.TIMER.tmrDAYS = Source.TIMER.tmrDAYS
        Destination.TIMER.tmrHASDATA = Source.TIMER.tmrHASDATA
        Destination.TIMER.tmrTIME = Source.TIMER.tmrTIME
    End Sub

    Public Function loadTEXToutports() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim RETVAL As COMM_ERRORS
        Dim BUF As String = ""

        ' This uses the same block scheme as loadTEXTtriggers, starting at the outport text base.
        ' Outport change flags are not touched.
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Outport >> 2)
        Dim NR_OF_ROM_BLOCKS As Integer = (OUTPORT.Length >> 2)


        For CNT As Integer = 0 To NR_OF_ROM_BLOCKS - 1
            RETVAL = myCOMM.SEND("F" & Chr(CNT + ROM_BASE_ADR), BUF, 100, myBUSADDRESS)
            If RETVAL = COMM_ERRORS.OK Then
                If BUF.Length >= 128 Then
                    OUTPORT((CNT * 4) + 0).TEXT = Replace(Mid(BUF, 1, 32), Chr(0), "")
                    OUTPORT((CNT * 4) + 1).TEXT = Replace(Mid(BUF, 1 + 32, 32), Chr(0), "")
                    OUTPORT((CNT * 4) + 2).TEXT = Replace(Mid(BUF, 65, 32), Chr(0), "")
                    OUTPORT((CNT * 4) + 3).TEXT = Replace(Mid(BUF, 97, 32), Chr(0), "")
                End If
            Else
                Return RETVAL
            End If
        Next
        Return COMM_ERRORS.OK
    End Function

    Public Function saveTEXToutports() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim CNT As Integer = 0
        Dim RETVAL As COMM_ERRORS
        Dim A As String = ""
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Outport >> 2)
        Dim BLOCK_NR As Integer
        Dim ANS As String = ""

        ' Blocks of four outport texts are written in order from the outport base. The first block
        ' that fails stops the loop, and its error is returned.
        For CNT = 0 To OUTPORT.Length - 1 Step 4
            A = FILLUPCHAR(OUTPORT(CNT).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(OUTPORT(CNT + 1).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(OUTPORT(CNT + 2).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(OUTPORT(CNT + 3).TEXT, Chr(0), 32)

            BLOCK_NR = ROM_BASE_ADR + (CNT >> 2)

            RETVAL = myCOMM.SEND("E" & Chr(BLOCK_NR) & A, ANS, 100, myBUSADDRESS)
            If RETVAL <> COMM_ERRORS.OK Then
                Return RETVAL
            End If
        Next
        Return COMM_ERRORS.OK
    End Function

    Public Function saveTEXTinports() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim CNT As Integer = 0
        Dim RETVAL As COMM_ERRORS
        Dim A As String = ""
        ' Inport texts and bus inport texts live in two separate regions, and this first loop
        ' writes the inport blocks.
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Inport >> 2)
        Dim BLOCK_NR As Integer
        Dim ANS As String = ""

        For CNT = 0 To INPORT.Length - 1 Step 4
            A = FILLUPCHAR(INPORT(CNT).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(INPORT(CNT + 1).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(INPORT(CNT + 2).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(INPORT(CNT + 3).TEXT, Chr(0), 32)

            BLOCK_NR = ROM_BASE_ADR + (CNT >> 2)

            RETVAL = myCOMM.SEND("E" & Chr(BLOCK_NR) & A, ANS, 100, myBUSADDRESS)
            If RETVAL <> COMM_ERRORS.OK Then
                Return RETVAL
            End If
        Next

        ' The bus inport region starts 24 text slots after the inport base, and the 24 is added
        ' before the shift. With a base of 0, this region would start at block 6.
        ROM_BASE_ADR = (BASEVALUES.Text_Inport + 24) >> 2
        For CNT = 0 To BUSINPORT.Length - 1 Step 4
            A = FILLUPCHAR(BUSINPORT(CNT).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(BUSINPORT(CNT + 1).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(BUSINPORT(CNT + 2).TEXT, Chr(0), 32)
            A &= FILLUPCHAR(BUSINPORT(CNT + 3).TEXT, Chr(0), 32)

            BLOCK_NR = ROM_BASE_ADR + (CNT >> 2)

            RETVAL = myCOMM.SEND("E" & Chr(BLOCK_NR) & A, ANS, 100, myBUSADDRESS)
            If RETVAL <> COMM_ERRORS.OK Then
                Return RETVAL
            End If
        Next
        Return COMM_ERRORS.OK
    End Function

    Public Function setINPORTtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim Answer As String = ""

        ' This rewrites the whole block, as setTRIGGERtext does, but in the inport text region. No
        ' change flag is kept for inports here.
        INPORT(NUMBER).TEXT = Mid$(newTEXT, 1, 32)
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Inport >> 2)
        Dim BLOCK_NR As Integer = ((NUMBER >> 2) + ROM_BASE_ADR)
        Dim ROM_BASE As Integer = NUMBER And &HFC
        Dim B As String = ""

        For A As Integer = ROM_BASE To ROM_BASE + 3
            B &= FILLUPCHAR(INPORT(A).TEXT, Chr(0), 32)
        Next

        Return myCOMM.SEND("E" & Chr(BLOCK_NR) & B, Answer, 100, myBUSADDRESS)
    End Function

    Public Function getINPORTanalog() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim newcommand As Boolean = False
        ' A Version of 4.98 or higher sends the command with a trailing byte 3 and reads the reply
        ' in a fixed layout. Lower versions send a bare "a".
        If Version >= 4.98F Then newcommand = True
        Dim Answer As String = ""
        Dim RETVAL As COMM_ERRORS
        If newcommand = False Then
            RETVAL = myCOMM.SEND("a", Answer, 100, myBUSADDRESS)
        Else
            RETVAL = myCOMM.SEND("a" & Chr(3), Answer, 100, myBUSADDRESS)
        End If
        If RETVAL <> COMM_ERRORS.OK Then Return RETVAL
        Dim NUMMER As Integer
        If newcommand = False Then
            ' In the older layout each reply byte maps by its position. The first INPORT.Length
            ' bytes go to INPORT and later ones go to BUSINPORT at NUMMER - 9, so with eight
            ' inports the ninth byte lands in BUSINPORT(0).
            For NUMMER = 1 To Answer.Length
                If NUMMER <= INPORT.Length Then
                    INPORT(NUMMER - 1).ANALOG = Asc(Answer(NUMMER - 1))
                Else
                    BUSINPORT(NUMMER - 8 - 1).ANALOG = Asc(Answer(NUMMER - 1))
                End If
            Next
        Else
            ' The newer layout needs at least 56 characters: inport values start at offset 0 and
            ' 32 bus inport values start at offset 24. A shorter reply updates nothing and still
            ' returns OK.
            If Answer.Length >= (24 + (4 * 8)) Then
                ' ok we got correct answer
                For NUMMER = 0 To INPORT.Length - 1
                    INPORT(NUMMER).ANALOG = Asc(Answer(NUMMER))
                Next
                For NUMMER = 0 To 31
                    BUSINPORT(NUMMER).ANALOG = Asc(Answer(NUMMER + 24))
                Next
            End If
        End If
        Return COMM_ERRORS.OK
    End Function

    Public Function setOUTPORTtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim Answer As String = ""

        ' This rewrites the whole block in the outport region, and the SEND result is returned
        ' unchanged.
        OUTPORT(NUMBER).TEXT = Mid$(newTEXT, 1, 32)
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Outport >> 2)
        Dim BLOCK_NR As Integer = ((NUMBER >> 2) + ROM_BASE_ADR)
        Dim ROM_BASE As Integer = NUMBER And &HFC
        Dim B As String = ""

        For A As Integer = ROM_BASE To ROM_BASE + 3
            B &= FILLUPCHAR(OUTPORT(A).TEXT, Chr(0), 32)
        Next

        Return myCOMM.SEND("E" & Chr(BLOCK_NR) & B, Answer, 100, myBUSADDRESS)
    End Function

    Public Function setBUSINPORTtext(ByVal NUMBER As Integer, ByVal newTEXT As String) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim Answer As String = ""

        BUSINPORT(NUMBER).TEXT = Mid$(newTEXT, 1, 32)
        ' Bus inport texts use the region 24 slots past the inport text base, the same region that
        ' saveTEXTinports and loadTEXTinports use.
        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Inport + 24) >> 2
        Dim BLOCK_NR As Integer = ((NUMBER >> 2) + ROM_BASE_ADR)
        Dim ROM_BASE As Integer = NUMBER And &HFC
        Dim B As String = ""

        For A As Integer = ROM_BASE To ROM_BASE + 3
            B &= FILLUPCHAR(BUSINPORT(A).TEXT, Chr(0), 32)
        Next

        Return myCOMM.SEND("E" & Chr(BLOCK_NR) & B, Answer, 100, myBUSADDRESS)
    End Function

    Public Function loadTEXTinports() As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim RETVAL As COMM_ERRORS
        Dim BUF As String = ""

        Dim ROM_BASE_ADR As Integer = (BASEVALUES.Text_Inport >> 2)
        Dim NR_OF_ROM_BLOCKS As Integer = (INPORT.Length >> 2)

        For CNT As Integer = 0 To NR_OF_ROM_BLOCKS - 1
            RETVAL = myCOMM.SEND("F" & Chr(CNT + ROM_BASE_ADR), BUF, 100, myBUSADDRESS)
            If RETVAL = COMM_ERRORS.OK Then
                If BUF.Length >= 128 Then
                    INPORT((CNT * 4) + 0).TEXT = Replace(Mid(BUF, 1, 32), Chr(0), "")
                    INPORT((CNT * 4) + 1).TEXT = Replace(Mid(BUF, 1 + 32, 32), Chr(0), "")
                    INPORT((CNT * 4) + 2).TEXT = Replace(Mid(BUF, 65, 32), Chr(0), "")
                    INPORT((CNT * 4) + 3).TEXT = Replace(Mid(BUF, 97, 32), Chr(0), "")
                End If
            Else
                Return RETVAL
            End If
        Next

        ' The bus inport region is always read as 8 blocks, which is 32 texts, matching the 32 bus
        ' values that getINPORTanalog reads in its newer layout.
        ROM_BASE_ADR = (BASEVALUES.Text_Inport + 24) >> 2
        NR_OF_ROM_BLOCKS = 8
        For CNT As Integer = 0 To NR_OF_ROM_BLOCKS - 1
            RETVAL = myCOMM.SEND("F" & Chr(CNT + ROM_BASE_ADR), BUF, 100, myBUSADDRESS)
            If RETVAL = COMM_ERRORS.OK Then
                If BUF.Length >= 128 Then
                    BUSINPORT((CNT * 4) + 0).TEXT = Replace(Mid(BUF, 1, 32), Chr(0), "")
                    BUSINPORT((CNT * 4) + 1).TEXT = Replace(Mid(BUF, 1 + 32, 32), Chr(0), "")
                    BUSINPORT((CNT * 4) + 2).TEXT = Replace(Mid(BUF, 65, 32), Chr(0), "")
                    BUSINPORT((CNT * 4) + 3).TEXT = Replace(Mid(BUF, 97, 32), Chr(0), "")
                End If
            Else
                Return RETVAL
            End If
        Next
        Return COMM_ERRORS.OK
    End Function
#End Region


End Class
