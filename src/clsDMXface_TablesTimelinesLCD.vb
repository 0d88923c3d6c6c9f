' Converts between binary strings (one character per byte), hex text and numbers, and moves
' data-conversion tables, timelines and LCD pages between the device, in-memory objects and text
' file lines. Each device operation first checks myCOMM and the index range. It then sends a
' command string through myCOMM.SEND to myBUSADDRESS and returns the COMM_ERRORS result. File
' lines put a three-character tag and an index from BYTEtoHEX16 before the hex data, and the
' readers take characters 4 to 7 as a hex index and the data from character 9 on. The number of
' conversion tables depends on Version: four up to 5.07 and eight above it.
Imports System
Imports System.IO.Ports
Imports System.Drawing.Color
Imports PerpetuumSoft.Charting
Partial Public Class clsDMXface
    '*************************************************************************************************
    '
    ' DMX-IP module class
    '
    '------------------------------------------------------------------------------------------------------------------


  
    Public Sub HEXtoSTRING(ByRef HEXstring As String, ByRef OUTstring As String)
        Dim BYTEvalue As Byte
        Dim POS As Integer
        OUTstring = ""
        ' Reads two hex digits per step, so "41FF" becomes Chr(&H41) & Chr(&HFF). A trailing odd
        ' digit is read alone ("A" gives &HA), and a pair that is not hex yields 0.
        For POS = 0 To HEXstring.Length - 1 Step 2
            BYTEvalue = CByte(Val("&H" & Mid(HEXstring, POS + 1, 2)))
            OUTstring = OUTstring & Chr(BYTEvalue)
        Next
    End Sub

    Private Function STRtoBYTE(ByRef STRINGDATA As String, ByVal POSITION As Integer) As Byte


        ' POSITION is 1-based like Mid, so position 1 reads Chars(0); a character code above 255
        ' makes CByte throw.
        STRtoBYTE = CByte(Asc(STRINGDATA.Chars(POSITION - 1)))


    End Function
    Private Function STRtoWORD(ByRef STRINGDATA As String, ByVal POSITION As Integer) As Integer
        Try
            ' Big-endian word from 1-based POSITION: characters 01h and 02h give 258. Reading past
            ' the end returns 0 through the Catch.
            STRtoWORD = (Asc(STRINGDATA.Chars(POSITION - 1)) << 8) + Asc(STRINGDATA.Chars(POSITION))
        Catch ex As Exception
            STRtoWORD = 0
        End Try

    End Function
    Private Function WORDtoSTRING(ByVal WORDDATA As Integer) As String

        ' Inverse of STRtoWORD on the low 16 bits, high byte first: 258 gives Chr(1) & Chr(2).
        Return Chr((WORDDATA And &HFF00) >> 8) & Chr(WORDDATA And &HFF)


    End Function

    Private Function TMtoSTRING(ByVal Indata As String, Optional ByVal LENGTH As Integer = 0) As String
        Dim BYTEval As Integer


        ' Only the first character is used, read as a decimal digit; re-reading a single digit as
        ' hex keeps its value, so "7x" gives "7", and a non-digit gives "0".
        BYTEval = CInt(Val(Mid(Indata, 1, 1)))
        TMtoSTRING = CStr(Val("&H" & BYTEval.ToString))
        ' Left-pads with zeros up to LENGTH, e.g. "7" with LENGTH 3 becomes "007"; a LENGTH of 0
        ' leaves it unpadded.
        If LENGTH > 0 Then
            While Len(TMtoSTRING) < LENGTH
                TMtoSTRING = "0" & TMtoSTRING
            End While
        End If
    End Function

    Private Function TMtoSTRING(ByVal Indata As Integer, Optional ByVal LENGTH As Integer = 0) As String
        ' Uppercase hex, padded to LENGTH: 26 with LENGTH 4 gives "001A".
        TMtoSTRING = Hex(Indata)
        If LENGTH > 0 Then
            While Len(TMtoSTRING) < LENGTH
                TMtoSTRING = "0" & TMtoSTRING
            End While
        End If
    End Function

    Public Function STRINGtoTM(ByVal Indata As String, ByVal MIN As Integer, ByVal MAX As Integer) As Integer
        Dim var_temp As Integer


        ' Invalid text gives 0, which is then clamped into MIN..MAX.
        var_temp = CInt(Val(Trim(Indata)))
        If var_temp > MAX Then var_temp = MAX
        If var_temp < MIN Then var_temp = MIN

        ' The clamped decimal digits are re-read as hex digits: "25" becomes 25, then &H25 = 37,
        ' so each decimal digit ends up in its own nibble.
        STRINGtoTM = CInt(Val("&H" & var_temp.ToString))
    End Function

    Public Function GETvalue(ByVal INDATA As String) As Single
        Dim CHARstr As String
        Dim OUT_str As String = ""
        Dim STRlen As Integer
        Dim CCNT As Integer
        STRlen = Len(INDATA)
        ' Keeps digits and minus signs, turns both comma and dot into a dot and drops everything
        ' else, so "12,5 V" gives 12.5 through the culture-independent Val. Val stops at the first
        ' character that no longer fits, so "1.2.3" gives 1.2.
        For CCNT = 1 To STRlen
            CHARstr = Mid(INDATA, CCNT, 1)
            Select Case CHARstr
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    OUT_str = OUT_str & CHARstr
                Case "-"

                    OUT_str = OUT_str & CHARstr
                Case ",", "."

                    OUT_str = OUT_str & "."

            End Select
        Next
        GETvalue = CSng(Val(OUT_str))
    End Function

   
    Private Function timeELAPSED(ByVal STARTtime As Integer) As Integer
        ' STARTtime must be milliseconds since midnight from the same clock. Starting at
        ' 86,399,000 and reading 1,000 gives -86,398,000, and adding 24 h yields 2,000.
        timeELAPSED = CInt(DateTime.Now.TimeOfDay.TotalMilliseconds) - STARTtime
        If timeELAPSED < 0 Then timeELAPSED += 86400000 'add 24h if we have past midnight
    End Function
    Public Sub REMOVE_CMD_REFLECT(ByRef DATASTRING As String)
        ' Replies are left untouched for Version below 5.04.
        If Version < 5.04F Then Exit Sub
        Dim LENGTH As Integer
        LENGTH = DATASTRING.Length
        If LENGTH < 2 Then
            Exit Sub 'command was not sent due to busy module
        End If
        ' When the second-to-last character has its high bit set, the last two characters are cut
        ' off: with a length of 10 and 80h at index 8, the first 8 characters remain.
        If Asc(DATASTRING.Chars(LENGTH - 2)) > &H7F Then
            DATASTRING = Mid(DATASTRING, 1, LENGTH - 2)
        End If
    End Sub

    Public Function CHECK_IP_STRING(ByRef INDATA As String, ByRef OUTDATA() As Byte) As Boolean
        Dim data() As String
        data = Split(INDATA, ".", -1, CompareMethod.Binary)
        If data.Count <> 4 Then Return False
        ' OUTDATA is resized before the parts are checked, so after a False return it can hold the
        ' bytes converted so far.
        ReDim OUTDATA(3)
        For CNT As Integer = 0 To data.Count - 1
            Try
                OUTDATA(CNT) = CByte(data(CNT))
            Catch ex As Exception
                Return False
            End Try
        Next
        Return True
    End Function

    Public Function GET_IP_FROM_STRING(ByRef INSTRING As String, ByVal POS As Integer) As String
        Try
            ' POS is 0-based here, unlike STRtoBYTE. Four characters become dotted decimal text,
            ' and fewer than four available characters give "".
            Return Asc(INSTRING.Chars(POS)).ToString & "." & Asc(INSTRING.Chars(POS + 1)).ToString & "." & Asc(INSTRING.Chars(POS + 2)).ToString & "." & Asc(INSTRING.Chars(POS + 3)).ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub DATA_CONVERT_RESET_PLUGINS()
        Dim TBLCNT As Integer
        Dim CNT As Integer
        ' Plugin links on all channels, inputs and bus inputs are cleared first, so only what
        ' SETchannelREFERENCES sets afterwards remains.
        For CNT = 0 To DMX_Channels.Count - 1
            DMX_Channels(CNT).PLUGIN = Nothing
        Next
        For CNT = 0 To INPORT.Count - 1
            INPORT(CNT).PLUGIN = Nothing
        Next
        For CNT = 0 To BUSINPORT.Count - 1
            BUSINPORT(CNT).PLUGIN = Nothing
        Next
        Dim CNT_END As Integer
        ' Index limit 3 gives tables 0-3; Version above 5.07 raises it to 7. Exactly 5.07 still
        ' gets four tables.
        CNT_END = 3
        If Version > 5.07F Then CNT_END = 7
        For TBLCNT = 0 To CNT_END
            If Not IsNothing(DATA_CONVERT_PLUGIN(TBLCNT)) Then DATA_CONVERT_PLUGIN(TBLCNT).SETchannelREFERENCES(Me)
        Next


    End Sub
    Public Function DATA_CONVERT_READtables(ByVal TABLEnr As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim CNT_END As Integer
        CNT_END = 3
        If Version > 5.07F Then CNT_END = 7
        ' Only the upper limit is checked here.
        If TABLEnr > CNT_END Then Return COMM_ERRORS.INVALID_ARGS
        Dim outdata As String = ""
        ' The table is reset or created before any traffic, so after a failed read it is empty
        ' rather than holding old contents.
        If Not IsNothing(DATA_CONVERT_PLUGIN(TABLEnr)) Then
            DATA_CONVERT_PLUGIN(TABLEnr).INITIALIZE()
        Else
            DATA_CONVERT_PLUGIN(TABLEnr) = New clsKONVERSIONS_TABELLE
        End If
        Dim RESULT As COMM_ERRORS
        ' Command "F" plus FFh minus the table number: table 0 sends FFh and table 7 sends F8h,
        ' with a 200 ms timeout.
        RESULT = myCOMM.SEND("F" & Chr(&HFF - TABLEnr), outdata, 200, myBUSADDRESS)
        If RESULT <> COMM_ERRORS.OK Then Return RESULT
        ' A reply shorter than 128 characters leaves the table empty while the function still
        ' returns 0.
        If outdata.Length >= 128 Then
            DATA_CONVERT_PLUGIN(TABLEnr).CREATEbySTRING(outdata)
        End If
        Return 0
    End Function
    Public Function DATA_CONVERT_WRITEtables(ByVal TABLEnr As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim CNT_END As Integer
        CNT_END = 3
        If Version > 5.07F Then CNT_END = 7
        If TABLEnr > CNT_END Then Return COMM_ERRORS.INVALID_ARGS
        Dim stringdata As String = ""
        Dim RESULT As COMM_ERRORS
        Dim OUTdata As String = ""
        If Not IsNothing(DATA_CONVERT_PLUGIN(TABLEnr)) Then
            stringdata = DATA_CONVERT_PLUGIN(TABLEnr).TABLEtoSTRING
            ' Same table byte scheme as the read, with "E" and the table's TABLEtoSTRING as
            ' payload.
            RESULT = myCOMM.SEND("E" & Chr(&HFF - TABLEnr) & stringdata, OUTdata, 200, myBUSADDRESS)
            If RESULT <> COMM_ERRORS.OK Then Return RESULT
        Else
            ' With no table object, 128 FFh characters are written in its place.
            stringdata = New String(Chr(&HFF), 128)
            RESULT = myCOMM.SEND("E" & Chr(&HFF - TABLEnr) & stringdata, OUTdata, 200, myBUSADDRESS)

        End If


        Return RESULT
    End Function
    Public Function DATA_CONVERT_CLEARtables() As COMM_ERRORS
        Dim TBLCNT As Integer
        Dim CNT_END As Integer
        CNT_END = 3
        If Version > 5.07F Then CNT_END = 7
        ' Works only in memory; nothing is sent to the device.
        For TBLCNT = 0 To CNT_END
            If Not IsNothing(DATA_CONVERT_PLUGIN(TBLCNT)) Then
                DATA_CONVERT_PLUGIN(TBLCNT).INITIALIZE()
            Else
                DATA_CONVERT_PLUGIN(TBLCNT) = New clsKONVERSIONS_TABELLE
            End If
        Next
        Return 0
    End Function

    Public Function DATA_CONVERT_FILESTRINGfromTABLE(ByRef TABLENR As Integer) As String
        ' Requires DATA_CONVERT_PLUGIN(TABLENR) to exist. The line is "TBL", the index from
        ' BYTEtoHEX16, ":" and the table bytes as hex.
        Dim OUTstring As String = "TBL" & BYTEtoHEX16(TABLENR) & ":"
        Dim DATAstring As String = ""
        Dim TEMPstring As String = DATA_CONVERT_PLUGIN(TABLENR).TABLEtoSTRING
        STRINGtoHEX(TEMPstring, DATAstring, False)

        OUTstring = OUTstring & DATAstring
        Return OUTstring


    End Function
    Public Function DATA_CONVERT_TABLEfromFILESTRING(ByRef FILEstring As String, ByRef TABLENR As Integer) As COMM_ERRORS
        ' The tag in characters 1-3 is not checked. Characters 4-7 are the hex index and the data
        ' starts at character 9. The limit is 7 whatever the Version.
        TABLENR = CInt(Val("&H" & Mid(FILEstring, 4, 4)))
        If TABLENR > 7 Then Return COMM_ERRORS.INVALID_ARGS

        Dim DATAstring As String = ""
        Dim TEMPstring As String = Mid(FILEstring, 9)
        HEXtoSTRING(TEMPstring, DATAstring)
        If IsNothing(DATA_CONVERT_PLUGIN(TABLENR)) Then DATA_CONVERT_PLUGIN(TABLENR) = New clsKONVERSIONS_TABELLE
        DATA_CONVERT_PLUGIN(TABLENR).CREATEbySTRING(DATAstring)

        Return COMM_ERRORS.OK
    End Function

    
    Public Function TIMELINE_LOAD(ByVal INDEX As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim indata As String = ""
        If INDEX > 3 Or INDEX < 0 Then Return COMM_ERRORS.INVALID_ARGS
        ' The timeline is replaced by a fresh empty one before reading, so a failed read leaves it
        ' empty.
        TIMELINE(INDEX) = Nothing
        TIMELINE(INDEX) = New clsTIMELINE
        TIMELINE(INDEX).SETempty()
        Dim RESULT As COMM_ERRORS
        'get first half of index
        Dim indexnr As Integer
        Dim TEMPstring As String
        ' Each timeline occupies two device blocks, 2*INDEX and 2*INDEX+1; timeline 3 uses blocks
        ' 6 and 7.
        indexnr = INDEX * 2

        TEMPstring = ""
        Dim COMMAND As String
        COMMAND = Chr(&H19) & Chr(&H0) & Chr(indexnr)
        RESULT = myCOMM.SEND(COMMAND, indata, 500, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        ' The first 512 characters of each reply are kept, which is 128 four-byte entries per
        ' block. Shorter replies give fewer entries, and a tail under 4 characters is ignored.
        TEMPstring = Mid(indata, 1, 512)
        COMMAND = Chr(&H19) & Chr(&H0) & Chr(indexnr + 1)
        RESULT = myCOMM.SEND(COMMAND, indata, 500, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        TEMPstring = TEMPstring & Mid(indata, 1, 512)
        Dim cnt As Integer = 0
        Do Until TEMPstring.Length < 4
            With TIMELINE(INDEX).ENTRY(cnt)
                ' Entry layout is a big-endian time in bytes 0-1 and two call bytes. A time of
                ' FFF0h or more is stored as FFFFh.
                .EVENT_TIME = (Asc(TEMPstring.Chars(0)) * 256) + Asc(TEMPstring.Chars(1))
                If .EVENT_TIME >= &HFFF0 Then
                    .EVENT_TIME = &HFFFF
                End If
                .SZCALLS(0) = Asc(TEMPstring.Chars(2))
                .SZCALLS(1) = Asc(TEMPstring.Chars(3))
                ' A call byte of FFh counts as 0. When both calls end up 0, the time is forced to
                ' FFFFh as well.
                If .SZCALLS(0) = &HFF Then
                    .SZCALLS(0) = 0
                End If
                If .SZCALLS(1) = &HFF Then
                    .SZCALLS(1) = 0
                End If
                If (.SZCALLS(0) + .SZCALLS(1)) = 0 Then
                    .EVENT_TIME = &HFFFF
                End If

            End With
            cnt += 1
            TEMPstring = Mid(TEMPstring, 5)
        Loop
        Return 0
    End Function
    Public Function TIMELINE_SAVE(ByVal INDEX As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim indata As String = ""

        If INDEX < 0 Or INDEX > 3 Then Return COMM_ERRORS.INVALID_ARGS


        Dim RESULT As COMM_ERRORS
        'create first half of index

        Dim COMMAND As String
        ' Mirrors TIMELINE_LOAD with subcode 1: entries 0-127 go to block 2*INDEX and 128-255 to
        ' the next block, each as time high, time low and the two call bytes. TIMELINE(INDEX) must
        ' exist.
        COMMAND = Chr(&H19) & Chr(1) & Chr(INDEX * 2)
        Dim COMMANDpart2 As String = Chr(&H19) & Chr(1) & Chr((INDEX * 2) + 1)
        With TIMELINE(INDEX)
            Dim CNT As Integer
            For CNT = 0 To &H7F
                COMMAND = COMMAND & Chr(.ENTRY(CNT).EVENT_TIME >> 8) & Chr(.ENTRY(CNT).EVENT_TIME And &HFF) & Chr(.ENTRY(CNT).SZCALLS(0)) & Chr(.ENTRY(CNT).SZCALLS(1))
            Next
            For CNT = &H80 To 255
                COMMANDpart2 = COMMANDpart2 & Chr(.ENTRY(CNT).EVENT_TIME >> 8) & Chr(.ENTRY(CNT).EVENT_TIME And &HFF) & Chr(.ENTRY(CNT).SZCALLS(0)) & Chr(.ENTRY(CNT).SZCALLS(1))
            Next
        End With
       
        ' The second block is sent only after the first succeeds, so a failure there leaves only
        ' the first half updated on the device.
        RESULT = myCOMM.SEND(COMMAND, indata, 500, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        RESULT = myCOMM.SEND(COMMANDpart2, indata, 500, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        Return 0
    End Function
    Public Function TIMELINE_GETTIME(ByRef cTIME As Integer, ByRef lastLINEcalled As Integer, ByRef STATUS As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim exdata As String = ""


        Dim RESULT As COMM_ERRORS

        ' Reply layout: current time in bytes 0-1 and last line in bytes 2-3, both big-endian,
        ' with an optional status in byte 4. Under 4 bytes, cTIME and lastLINEcalled keep the
        ' caller's values.
        RESULT = myCOMM.SEND(Chr(&H19) & Chr(&H2), exdata, 100, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        If exdata.Length >= 4 Then
            cTIME = (Asc(exdata.Chars(0)) << 8) + Asc(exdata.Chars(1))
            lastLINEcalled = (Asc(exdata.Chars(2)) << 8) + Asc(exdata.Chars(3))
        End If

        If exdata.Length >= 5 Then
            STATUS = Asc(exdata.Chars(4))
        Else
            STATUS = -1
        End If
        ' Bytes 00 10 FF FF give cTIME 16, lastLINEcalled -1 and STATUS -1.
        If lastLINEcalled = &HFFFF Then lastLINEcalled = -1
        Return 0
    End Function
    Public Function TIMELINE_START(ByVal INDEX As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        If INDEX < 0 Or INDEX > 3 Then Return COMM_ERRORS.INVALID_ARGS
        ' The byte sent is INDEX+1, so timeline 0 goes out as 1.
        INDEX = INDEX + 1
        Dim exdata As String = ""


        Dim RESULT As COMM_ERRORS
        'Select TIMELINE
        RESULT = myCOMM.SEND(Chr(&H19) & Chr(5) & Chr(INDEX), exdata, 100, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT

        Return 0
    End Function
    Public Function TIMELINE_STOP() As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim exdata As String = ""
        Dim RESULT As COMM_ERRORS
        ' Subcode 4 with no arguments and a 100 ms timeout.
        RESULT = myCOMM.SEND(Chr(&H19) & Chr(4), exdata, 100, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT
        Return 0
    End Function
    Public Function TIMELINE_RESET() As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim exdata As String = ""
        Dim RESULT As COMM_ERRORS


        ' Subcode 3 with no arguments.
        RESULT = myCOMM.SEND(Chr(&H19) & Chr(3), exdata, 100, myBUSADDRESS)
        If RESULT <> 0 Then Return RESULT

        Return 0
    End Function

    Public Function TIMELINEtoFILESTRING(ByRef INDEX As Integer) As String
        ' Same line layout as the table file lines with the tag "TML"; TIMELINE(INDEX) must exist.
        Dim OUTstring As String = "TML" & BYTEtoHEX16(INDEX) & ":"
        Dim DATAstring As String = ""
        Dim TEMPstring As String = TIMELINE(INDEX).DATAtoSTRING
        STRINGtoHEX(TEMPstring, DATAstring, False)

        OUTstring = OUTstring & DATAstring


        Return OUTstring
    End Function
    Public Function TIMELINEfromFILESTRING(ByRef FILEstring As String, ByRef TIMELINENR As Integer) As COMM_ERRORS
        TIMELINENR = CInt(Val("&H" & Mid(FILEstring, 4, 4)))
        If TIMELINENR < 0 Or TIMELINENR > 3 Then Return COMM_ERRORS.INVALID_ARGS

        Dim DATAstring As String = ""
        Dim TEMPstring As String = Mid(FILEstring, 9)
        HEXtoSTRING(TEMPstring, DATAstring)
        ' A missing timeline is created and emptied first, while an existing one is loaded in
        ' place by STRINGtoDATA.
        If IsNothing(TIMELINE(TIMELINENR)) Then
            TIMELINE(TIMELINENR) = New clsTIMELINE
            TIMELINE(TIMELINENR).SETempty()
        End If
        TIMELINE(TIMELINENR).STRINGtoDATA(DATAstring)

        Return COMM_ERRORS.OK
    End Function

    Public Function LCD_LOAD_DATA(ByVal INDEX As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index
        Dim LCD_DATA_String As String
        LCD_DATA_String = ""
        Dim RESULT As COMM_ERRORS = COMM_ERRORS.OK

        ' Valid pages are 0 to LCD_MAX_PAGES-1. On success the result comes from
        ' LCD_DATA.LCDfromString.
        If INDEX >= LCD_MAX_PAGES Or INDEX < 0 Then Return COMM_ERRORS.INVALID_ARGS
        Dim COMMAND As String
        COMMAND = Chr(&H1A) & Chr(0) & Chr(INDEX)
        RESULT = myCOMM.SEND(COMMAND, LCD_DATA_String, 500, myBUSADDRESS)
        If RESULT <> COMM_ERRORS.OK Then Return RESULT

        Return LCD_DATA.LCDfromString(LCD_DATA_String, INDEX)

       
    End Function
    Public Function LCD_SAVE_DATA(ByVal INDEX As Object) As COMM_ERRORS
        If IsNothing(Me.myCOMM) Then Return COMM_ERRORS.Invalid_Index

        Dim LCD_DATA_String As String
        LCD_DATA_String = ""
        Dim RESULT As COMM_ERRORS = COMM_ERRORS.OK
        ' INDEX is an Object, so these comparisons are late-bound before CInt converts it.
        If (INDEX >= LCD_MAX_PAGES) Or (INDEX < 0) Then Return COMM_ERRORS.INVALID_ARGS
        Dim tIDX As Integer
        Dim COMMAND As String
        tIDX = CInt(INDEX)
        ' Subcode 1 carries the page number and the page bytes from STRINGfromLCD, with a 1000 ms
        ' timeout.
        COMMAND = Chr(&H1A) & Chr(&H1) & Chr(tIDX) & LCD_DATA.STRINGfromLCD(tIDX)
        RESULT = myCOMM.SEND(COMMAND, LCD_DATA_String, 1000, myBUSADDRESS)
        ' For pages 0-7 on USB, subcode 2 follows with a zero timeout. It is sent even if the
        ' write failed, and its result is discarded.
        If myCOMM.DEVICEtype = DEVICE_TYPES.USB Then
            If tIDX <= 7 Then
                COMMAND = Chr(&H1A) & Chr(&H2) & Chr(tIDX)
                myCOMM.SEND(COMMAND, LCD_DATA_String, 0, myBUSADDRESS)
            End If

        End If
        ' Over LAN the same follow-up is sent only outside ECP mode.
        If myCOMM.DEVICEtype = DEVICE_TYPES.LAN_PORT Then
            If myCOMM.ECPmode = False Then

                'we need to update the lcd in the device'
                If tIDX <= 7 Then
                    COMMAND = Chr(&H1A) & Chr(&H2) & Chr(tIDX)
                    myCOMM.SEND(COMMAND, LCD_DATA_String, 0, myBUSADDRESS)
                End If
            End If

        End If


        ' Only the page-write result is reported.
        Return RESULT
    End Function

    Public Function LCDtoFILESTRING(ByRef INDEX As Integer) As String
        Dim OUTstring As String = "LCD" & BYTEtoHEX16(INDEX) & ":"
        Dim DATAstring As String = ""
        Dim TEMPstring As String = LCD_DATA.STRINGfromLCD(INDEX)
        STRINGtoHEX(TEMPstring, DATAstring, False)

        OUTstring = OUTstring & DATAstring
        Return OUTstring
    End Function

    Public Function LCDfromFILESTRING(ByRef FILEstring As String, ByRef INDEX As Integer) As COMM_ERRORS
        ' Same file line layout as the other readers, checked against LCD_MAX_PAGES.
        INDEX = CInt(Val("&H" & Mid(FILEstring, 4, 4)))
        If INDEX < 0 Or INDEX >= LCD_MAX_PAGES Then Return COMM_ERRORS.INVALID_ARGS

        Dim DATAstring As String = ""
        Dim TEMPstring As String = Mid(FILEstring, 9)
        HEXtoSTRING(TEMPstring, DATAstring)
        Return LCD_DATA.LCDfromString(DATAstring, INDEX)


    End Function
    Public Sub LCD_COPY_ENTRY(ByVal LCDidx As Integer, ByVal fromOBJ As Integer, ByVal toOBJ As Integer)
        ' Copies only the listed properties from one object to another on the same page; anything
        ' else on the target keeps its value.
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_BACK_HIGHLITE = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_BACK_HIGHLITE
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_BACK_NORMAL = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_BACK_NORMAL
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_BASE = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_BASE
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_OFF = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_OFF
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_ON = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_ON
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).COLOR_TXT = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).COLOR_TXT
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).CONTROL_CHANNEL = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).CONTROL_CHANNEL
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).CONTROL_OBJECT = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).CONTROL_OBJECT
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).INVERT_SHOWVALUE = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).INVERT_SHOWVALUE
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).LOCATION_Y = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).LOCATION_Y
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).OBJECT_TYPE = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).OBJECT_TYPE
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).SHOW_CHANNEL = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).SHOW_CHANNEL
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).SHOW_OBJECT = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).SHOW_OBJECT
        LCD_DATA.LCD(LCDidx).OBJ(toOBJ).TEXT = LCD_DATA.LCD(LCDidx).OBJ(fromOBJ).TEXT

    End Sub
    Public Function LCD_SEND_SHUTUP(ByVal offTIME As Integer) As COMM_ERRORS
        If IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index
        ' Outside ECP mode nothing is sent and OK is returned.
        If myCOMM.ECPmode = False Then Return COMM_ERRORS.OK

        Dim result As String = ""
        Dim txdata As String = ""
        If offTIME < 0 Then offTIME = 0
        ' Clamped at 0, then masked to 8 bits: 300 becomes 44.
        offTIME = offTIME And &HFF
        txdata = Chr(&H1A) & Chr(&H3) & Chr(offTIME)
        ' Sent to bus address FFh with a zero timeout. The 250 ms sleep runs before the SEND
        ' result is returned.
        LCD_SEND_SHUTUP = myCOMM.SEND(txdata, result, 0, &HFF)
        Threading.Thread.Sleep(250)
    End Function

End Class
