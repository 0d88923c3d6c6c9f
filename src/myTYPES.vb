' Defines the record types for DMXface layout constants, timers, triggers, setup, network sockets,
' status, channels and sequences, most of them public fields reset by INITIALIZE, CLEAR or
' SET_DEFAULT routines. _TIMER_DATA carries the real logic. REGISTERStoDATA turns the editable
' time, date and weekday strings into an 8-character register string, and DATAtoREGISTERS parses
' tmrDATA back into those strings. Both use an encoding in which a field's decimal digits are read
' as hex digits and bit 7 marks the field as set. FORMATdatetimeDATA normalises input before
' encoding, and each _TRIGGER_DATA owns one timer.
Imports System.Threading
Imports smartCONNECT.DMXconst

Public Class _BASEVALUES
    Public INTcalibration As Integer = 20
    Public Text_Channel As Integer
    Public Text_Channel_upper As Integer
    Public Text_Inport As Integer
    Public Text_Outport As Integer
    Public Text_SCENE As Integer
    Public Text_Trigger As Integer
    Public Text_Program As Integer
    Public Text_Seq As Integer
    Public Text_LCD_PAGE As Integer
    Public POSportbyte As Integer
    Public POSportmask As Integer
    Public POSfade As Integer
    Public POStime As Integer
    Public POSnext As Integer
    Public POSchaser As Integer
    Public POSaction As Integer
    Public POSaudio As Integer
    Public POSserial As Integer
    Public POSseq As Integer
    Public FIRSTprogNR As Integer = 224
    Public FIRSTprogNR2 As Integer = 199
    Public BAUDRATE As Integer
    Public PROGRAM_LINES As Integer = 4
    Public PROGRAM_BYTES As Integer = 4
    ''' <summary>
    ''' The POS fields stay at 0 until this runs, because only the Text and program fields have
    ''' declared values.
    ''' </summary>
    Public Sub INITIALIZE(ByVal DMXchannels As Integer)
        BAUDRATE = 115200
        ' The Text_ offsets are fixed and do not depend on the channel count.
        Text_Channel = 0
        Text_Channel_upper = 1024
        Text_SCENE = 256
        Text_Trigger = 512
        Text_Inport = 640
        Text_Outport = 768
        Text_Program = 800
        Text_Seq = 864
        Text_LCD_PAGE = 1408

        ' DMXchannels is ByVal, so doubling it leaves the caller's value alone. With 512 channels
        ' the base is 1024, which gives POSfade 1025, POSportmask 1026, POSportbyte 1027 and
        ' POStime 1028. Offset 5 (1029) is not assigned, then POSnext is 1030 and the sequence
        ' runs up to POSserial at 1035.
        DMXchannels = DMXchannels * 2
        POSfade = DMXchannels + 1
        POSportmask = DMXchannels + 2
        POSportbyte = DMXchannels + 3
        POStime = DMXchannels + 4
        POSnext = DMXchannels + 6
        POSchaser = DMXchannels + 7
        POSaction = DMXchannels + 8
        POSaudio = DMXchannels + 9
        POSseq = DMXchannels + 10
        POSserial = DMXchannels + 11
        PROGRAM_LINES = 4
        PROGRAM_BYTES = 4

    End Sub
End Class
''' <summary>
''' Holds one timer both as editable strings (tmrACTIVE, tmrTIME, tmrDATE, tmrDAYS) and as the raw
''' 8-character tmrDATA. A value of "XX" in a string part means that part is unused.
''' </summary>
Public Class _TIMER_DATA
    Private Const NOTUSED = "XX"
    Private Const EMPTYtime = "XX:XX:XX"
    Private Const EMPTYdate = "XX.XX.XX"

    Public tmrDATA As String        '8 Bytes-Data String 
    '.....................................
    '...... USED WITHIN BMP AND CMP Files
    Public tmrACTIVE As Boolean
    Public tmrTIME As String        ' hh:mm:ss 
    Public tmrDATE As String        ' dd.mm.yy 
    Public tmrDAYS As String        ' MOTUWETHFRSASU 
    Public tmrHASDATA As Boolean


    '**********************************************************************************
    '* REGISTERS CONVERING FROM CHIP : BASE 0 nr 8
    '**********************************************************************************
    Public Function REGISTERStoDATA() As String
        ' Register layout: 0 is the active flag (128), 1 seconds, 2 minutes, 3 hours, 4 the
        ' weekday mask, 5 day, 6 month and 7 year. In registers 1 to 3 and 5 to 7, bit 7 (&H80)
        ' marks the field as set.
        Dim REGISTERS(7) As Byte
        Dim strVal As String

        ' This flag ends True only when at least one time or date field is set, because weekday
        ' bits never touch it.
        tmrHASDATA = False

        '** ACTIVE STATE
        If tmrACTIVE = True Then
            REGISTERS(0) = 128
        Else
            REGISTERS(0) = 0
        End If

        ' The normalised string is written back, so callers see the cleaned value; for example,
        ' "7:5" becomes "07:05:00".
        tmrTIME = FORMATdatetimeDATA(tmrTIME)
        If tmrACTIVE Then
            ' EMPTYtime comes out only when no input part was numeric. An active timer then gets
            ' midnight, so its time registers carry the set flag.
            If tmrTIME = EMPTYtime Then tmrTIME = "00:00:00"
        End If
        strVal = Mid(tmrTIME, 7, 2)
        If strVal = NOTUSED Then
            REGISTERS(1) = 0
        Else
            ' The two digits are read as hex: seconds "45" gives &H45, and the Or makes &HC5.
            ' DATAtoREGISTERS later masks bit 7 off and prints Hex, which gives "45" again.
            REGISTERS(1) = Val("&H" & strVal)
            REGISTERS(1) = REGISTERS(1) Or &H80
            tmrHASDATA = True
        End If
        strVal = Mid(tmrTIME, 4, 2)
        If strVal = NOTUSED Then
            REGISTERS(2) = 0
        Else
            REGISTERS(2) = Val("&H" & strVal)
            REGISTERS(2) = REGISTERS(2) Or &H80
            tmrHASDATA = True
        End If
        strVal = Mid(tmrTIME, 1, 2)
        If strVal = NOTUSED Then
            REGISTERS(3) = 0
        Else
            REGISTERS(3) = Val("&H" & strVal)
            REGISTERS(3) = REGISTERS(3) Or &H80
            tmrHASDATA = True
        End If

        ' A date with all three parts unused comes back as "", so registers 5 to 7 are all zero.
        tmrDATE = FORMATdatetimeDATA(tmrDATE, True)
        If tmrDATE = "" Then
            REGISTERS(7) = 0
            REGISTERS(6) = 0
            REGISTERS(5) = 0
        Else
            strVal = Mid(tmrDATE, 7, 2)
            If strVal = NOTUSED Then
                REGISTERS(7) = 0
            Else
                REGISTERS(7) = Val("&H" & strVal)
                REGISTERS(7) = REGISTERS(7) Or &H80
                tmrHASDATA = True
            End If
            strVal = Mid(tmrDATE, 4, 2)
            If strVal = NOTUSED Then
                REGISTERS(6) = 0
            Else
                REGISTERS(6) = Val("&H" & strVal)
                REGISTERS(6) = REGISTERS(6) Or &H80
                tmrHASDATA = True
            End If
            strVal = Mid(tmrDATE, 1, 2)
            If strVal = NOTUSED Then
                REGISTERS(5) = 0
            Else
                REGISTERS(5) = Val("&H" & strVal)
                REGISTERS(5) = REGISTERS(5) Or &H80
                tmrHASDATA = True
            End If
        End If
        '** DAYS 
        strVal = ""
        ' ToUpper lets lowercase input match. InStr finds each code anywhere, so order and
        ' separators do not matter: "fr, mo" sets bits 1 and &H10 (17), and tmrDAYS is rebuilt in
        ' fixed order as "MOFR".
        tmrDAYS = tmrDAYS.ToUpper
        REGISTERS(4) = 0
        If InStr(tmrDAYS, "MO") Then
            strVal = strVal & "MO"
            REGISTERS(4) = REGISTERS(4) Or &B1
        End If
        If InStr(tmrDAYS, "TU") Then
            strVal = strVal & "TU"
            REGISTERS(4) = REGISTERS(4) Or &B10
        End If
        If InStr(tmrDAYS, "WE") Then
            strVal = strVal & "WE"
            REGISTERS(4) = REGISTERS(4) Or &B100
        End If
        If InStr(tmrDAYS, "TH") Then
            strVal = strVal & "TH"
            REGISTERS(4) = REGISTERS(4) Or &B1000
        End If
        If InStr(tmrDAYS, "FR") Then
            strVal = strVal & "FR"
            REGISTERS(4) = REGISTERS(4) Or &B10000
        End If
        If InStr(tmrDAYS, "SA") Then
            strVal = strVal & "SA"
            REGISTERS(4) = REGISTERS(4) Or &B100000
        End If
        If InStr(tmrDAYS, "SU") Then
            strVal = strVal & "SU"
            REGISTERS(4) = REGISTERS(4) Or &B1000000
        End If
        tmrDAYS = strVal

        ' A full week (127) is stored as 0, meaning every day. An empty mask is also 0 and is
        ' shown as every day only while the timer is active. A partial mask gets bit 7, so 17
        ' becomes &H91.
        If REGISTERS(4) = 127 Or REGISTERS(4) = 255 Then
            REGISTERS(4) = 0
            tmrDAYS = "MOTUWETHFRSASU"
        ElseIf REGISTERS(4) = 0 Then
            If tmrACTIVE = True Then
                tmrDAYS = "MOTUWETHFRSASU"
            Else
                tmrDAYS = ""
            End If
        Else
            REGISTERS(4) = REGISTERS(4) Or &H80
        End If
        '** BOTH DATE AND DAYS
        If REGISTERS(5) And REGISTERS(6) And REGISTERS(7) And &H80 Then REGISTERS(4) = 0

        '*****************************************
        Dim REGCHK As Integer
        ' REGCHK starts at 0 and ORs registers 1 to 7. If none of them carries bit 7, there is no
        ' time, date or weekday condition, and tmrACTIVE is switched off.
        For TEL = 1 To 7
            REGCHK = REGCHK Or REGISTERS(TEL)
        Next
        If (REGCHK And &H80) = 0 Then tmrACTIVE = False

        strVal = ""
        ' Each register becomes one character through Chr, so the result is always 8 characters in
        ' register order.
        For TEL = 0 To REGISTERS.Length - 1
            strVal = strVal & Chr(REGISTERS(TEL))
        Next
        Return strVal
    End Function
    '**********************************************************************************
    '* FORMAT DATE/TIME
    '**********************************************************************************
    Public Function FORMATdatetimeDATA(ByVal Indata As String, Optional ByVal asDATE As Boolean = False) As String
        ' Accepts ':', '.' or ',' as separators and returns three two-character parts. For
        ' example, time " 7:5" gives "07:05:00" and date "3.4" gives "03.04.XX". An empty time is
        ' first turned into "00:00:00".
        Indata = Indata.Trim
        If asDATE = False Then
            If Indata = "" Then Indata = "00:00:00"
        End If
        Indata = Replace(Indata, ":", ",")
        Indata = Replace(Indata, ".", ",")

        Dim PARTS() As String = Nothing
        Try
            PARTS = Indata.Split(",")
        Catch

        End Try
        ' ReDim Preserve pads missing parts with Nothing and drops any part after the third.
        ' Nothing compares equal to "" in the loop below, so a missing part becomes "XX".
        ReDim Preserve PARTS(2)

        Dim LIMITLO(2) As Integer
        Dim LIMITHI(2) As Integer
        ' Dates allow day 1-31, month 1-12 and year 0-79; times allow 0-23, 0-59 and 0-59.
        ' Out-of-range numbers are clamped, so hour 25 becomes 23 and month 0 becomes 1. With
        ' these limits every digit pair read as hex stays below &H80, which leaves the flag bit
        ' free.
        If asDATE = True Then
            '** DATE
            LIMITLO(0) = 1
            LIMITHI(0) = 31
            LIMITLO(1) = 1
            LIMITHI(1) = 12
            LIMITLO(2) = 0
            LIMITHI(2) = 79
        Else
            '** TIME
            LIMITLO(0) = 0
            LIMITHI(0) = 23
            LIMITLO(1) = 0
            LIMITHI(1) = 59
            LIMITLO(2) = 0
            LIMITHI(2) = 59
        End If
        Dim FOUNDNUMERIK As Boolean = False
        For TEL = 0 To 2

            If PARTS(TEL) = "" Then PARTS(TEL) = NOTUSED
            ' isNUMERIK accepts only the ASCII digits 0 to 9, so "-5", "1a" and "XX" all count as
            ' non-numeric.
            If isNUMERIK(PARTS(TEL)) = True Then
                FOUNDNUMERIK = True
                Dim VAL2 As Integer = toINTEGER(PARTS(TEL), False)
                If VAL2 < LIMITLO(TEL) Then VAL2 = LIMITLO(TEL)
                If VAL2 > LIMITHI(TEL) Then VAL2 = LIMITHI(TEL)
                PARTS(TEL) = VAL2.ToString
                If PARTS(TEL).Length < 2 Then PARTS(TEL) = "0" & PARTS(TEL)
            Else
                If asDATE = False Then
                    ' In a time, a non-numeric part after a numeric one becomes "00", so "12:xx"
                    ' gives "12:00:00", while leading non-numeric parts stay "XX". In a date,
                    ' non-numeric parts always stay "XX".
                    If FOUNDNUMERIK = True Then PARTS(TEL) = "00" Else PARTS(TEL) = NOTUSED
                Else
                    PARTS(TEL) = NOTUSED
                End If
            End If
        Next
        Dim NEWSTR As String = ""
        For TEL = 0 To 2
            NEWSTR = NEWSTR & PARTS(TEL)
            If TEL < 2 Then
                If asDATE = True Then
                    NEWSTR = NEWSTR & "."
                Else
                    NEWSTR = NEWSTR & ":"
                End If
            End If
        Next
        ' Only the all-unused date collapses to "". An all-unused time stays "XX:XX:XX".
        If NEWSTR = EMPTYdate Then NEWSTR = ""
        Return NEWSTR
    End Function
    ''' <summary>
    ''' Returns True for an empty string, because the loop body never runs.
    ''' </summary>
    Public Function isNUMERIK(ByVal INDATA As String) As Boolean
        Dim OK As Boolean = True
        For TEL = 0 To INDATA.Length - 1
            Select Case Asc(INDATA.Chars(TEL))
                Case Is < 48 : OK = False
                Case Is > 57 : OK = False
            End Select
        Next
        Return OK
    End Function
    '**********************************************************************************
    '* CONVERT REGISTERS TO STRINGS
    '**********************************************************************************
    Public Sub DATAtoREGISTERS()
        ' A tmrDATA shorter than 8 characters resets the whole timer through INITIALIZE instead of
        ' being parsed.
        tmrHASDATA = False
        If tmrDATA.Length < 8 Then
            INITIALIZE()
            Exit Sub
        End If
        Dim INTVAL As Integer = 0
        '** STATE
        If (Asc(tmrDATA.Chars(0)) And &H80) Then tmrACTIVE = True Else tmrACTIVE = False
        '** TIME
        INTVAL = Asc(tmrDATA.Chars(1))
        ' The time is built right to left: seconds from character 1 first, then minutes and hours
        ' are prepended. Any byte without bit 7 gives "XX", so &H87, &H85 and &H80 in characters
        ' 3, 2 and 1 give "07:05:00".
        If (INTVAL And &H80) = &H80 Then
            tmrTIME = TMtoSTRING(INTVAL And &H7F, 2)
            tmrHASDATA = True
        Else
            tmrTIME = NOTUSED
        End If
        tmrTIME = ":" & tmrTIME
        INTVAL = Asc(tmrDATA.Chars(2))
        If (INTVAL And &H80) = &H80 Then
            tmrTIME = TMtoSTRING(INTVAL And &H7F, 2) & tmrTIME
            tmrHASDATA = True
        Else
            tmrTIME = NOTUSED & tmrTIME
        End If
        tmrTIME = ":" & tmrTIME
        INTVAL = Asc(tmrDATA.Chars(3))
        If (INTVAL And &H80) = &H80 Then
            tmrTIME = TMtoSTRING(INTVAL And &H7F, 2) & tmrTIME
            tmrHASDATA = True
        Else
            tmrTIME = NOTUSED & tmrTIME
        End If

        '** DAYS
        INTVAL = Asc(tmrDATA.Chars(4))
        ' A day byte of 0 means every day only for an active timer. &H80 (flag with no day bits)
        ' and &HFF also mean every day. Any other value maps bits 0 to 6 to MO through SU, in that
        ' order.
        Select Case INTVAL
            Case 0
                If tmrACTIVE = True Then
                    tmrDAYS = "MOTUWETHFRSASU"
                Else
                    tmrDAYS = ""
                End If
            Case &H80, &HFF
                tmrDAYS = "MOTUWETHFRSASU"
            Case Else
                tmrDAYS = ""
                If INTVAL And 1 Then tmrDAYS &= "MO"
                If INTVAL And 2 Then tmrDAYS &= "TU"
                If INTVAL And 4 Then tmrDAYS &= "WE"
                If INTVAL And 8 Then tmrDAYS &= "TH"
                If INTVAL And &H10 Then tmrDAYS &= "FR"
                If INTVAL And &H20 Then tmrDAYS &= "SA"
                If INTVAL And &H40 Then tmrDAYS &= "SU"
        End Select

        '** DATE
        INTVAL = Asc(tmrDATA.Chars(7))
        If (INTVAL And &H80) = &H80 Then
            tmrDATE = TMtoSTRING(INTVAL And &H7F, 2)
            tmrHASDATA = True
        Else
            tmrDATE = NOTUSED
        End If
        tmrDATE = "." & tmrDATE
        INTVAL = Asc(tmrDATA.Chars(6))
        If (INTVAL And &H80) = &H80 Then
            ' The month is masked with &H1F instead of &H7F; months up to &H12 fit in those five
            ' bits.
            tmrDATE = TMtoSTRING(INTVAL And &H1F, 2) & tmrDATE
            tmrHASDATA = True
        Else
            tmrDATE = NOTUSED & tmrDATE
        End If
        tmrDATE = "." & tmrDATE
        INTVAL = Asc(tmrDATA.Chars(5))
        If (INTVAL And &H80) = &H80 Then
            tmrDATE = TMtoSTRING(INTVAL And &H7F, 2) & tmrDATE
            tmrHASDATA = True
        Else
            tmrDATE = NOTUSED & tmrDATE
        End If
        If tmrDATE = EMPTYdate Then tmrDATE = ""
    End Sub
    '**********************************************************************************
    '* SET EMPTY
    '**********************************************************************************
    Public Sub INITIALIZE()
        ' After this reset, tmrDATA holds eight zero characters. DATAtoREGISTERS would parse that
        ' as an inactive timer with time "XX:XX:XX" and an empty date and day list.
        tmrACTIVE = False
        tmrTIME = ""
        tmrDATE = ""
        tmrDAYS = ""
        tmrDATA = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        tmrHASDATA = False
    End Sub


    ''' <summary>
    ''' This overload uses only the numeric value of the first character. The calls in this class
    ''' pass Integer expressions, so they bind to the Integer overload below.
    ''' </summary>
    Private Function TMtoSTRING(ByVal Indata As String, Optional ByVal LENGTH As Integer = 0) As String
        Dim result As String
        Dim buffer As Integer
        buffer = CInt(Val(Mid(Indata, 1, 1)))
        result = Val("&H" & buffer.ToString())
        If LENGTH > 0 Then
            While Len(result) < LENGTH
                result = "0" & result
            End While
        End If
        Return (result)
    End Function
    Private Function TMtoSTRING(ByVal Indata As Integer, Optional ByVal LENGTH As Integer = 0) As String
        Dim result As String
        ' Hex prints the stored byte back as its digits, so &H23 gives "23". Padding to LENGTH
        ' turns &H5 into "05".
        result = Hex(Indata)
        If LENGTH > 0 Then
            While Len(result) < LENGTH
                result = "0" & result
            End While
        End If
        Return (result)
    End Function

    Private Function STRtoBYTE(ByRef STRINGDATA As String, ByVal POSITION As Integer) As Byte
        ' POSITION is 1-based, as Mid expects.
        Return (CType(Asc(Mid(STRINGDATA, POSITION, 1)), Byte))
    End Function

End Class
'##################################################################
'## STRUCTUR : TRIGGER_Impulse_or_Timer_Definition (BankData nr 15)
'## hold single data
'##################################################################
Public Class _TRIGGER_DATA
    '***************************************
    '* USED WITHIN SUBS TO COLLECT 
    '***************************************
    Public TEXT As String
    Public TEXThasCHANGED As Boolean
    Public hasCHANGED As Boolean
    '**********************************************
    Public INPORTnumber As Integer
    Public INPORTvalue As Integer
    Public INPORTtime As Integer
    '**********************************************
    Public SCENEcalls() As Integer
    '**********************************************
    Public IRCODE As String
    ''' <summary>
    ''' TIMER is created together with the object, so Initialize and CLEAR can call TIMER.INITIALIZE
    ''' directly.
    ''' </summary>
    Public TIMER As New _TIMER_DATA
    Public MIDI As String
    Public SERIAL As String
    Public DALI As String
    Public TRIG_ROUTING As Integer
    Public COM_SELECT As Integer


    Public Sub Initialize()
        ' ReDim SCENEcalls(4) creates five zeroed slots, indices 0 to 4.
        ReDim SCENEcalls(4)
        TEXT = ""
        hasCHANGED = False
        TEXThasCHANGED = False
        ' These are fixed-length strings of zero characters: IRCODE has 9, MIDI 3, SERIAL 17 and
        ' DALI 3.
        IRCODE = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        TIMER.INITIALIZE()
        MIDI = Chr(0) & Chr(0) & Chr(0)
        SERIAL = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        COM_SELECT = 0
        DALI = Chr(0) & Chr(0) & Chr(0)
        INPORTnumber = 0
        INPORTtime = 0
        INPORTvalue = 0
        TRIG_ROUTING = 0
    End Sub
    ''' <summary>
    ''' Resets the same data as Initialize but keeps TEXT, TEXThasCHANGED and hasCHANGED.
    ''' </summary>
    Public Sub CLEAR()
        IRCODE = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        MIDI = Chr(0) & Chr(0) & Chr(0)
        TIMER.INITIALIZE()
        COM_SELECT = 0
        SERIAL = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        DALI = Chr(0) & Chr(0) & Chr(0)
        ReDim SCENEcalls(4)
        INPORTnumber = 0
        INPORTtime = 0
        INPORTvalue = 0
        TRIG_ROUTING = 0
    End Sub
End Class
Public Class _DMXfaceSETUP
    Public setupLOADED As Boolean
    Public STARTSCENE As Integer

    Public LEDorange As Integer
    Public LEDgreen As Integer
    Public LEDblue As Integer

    Public BUSaddress As Integer
    Public INPORTmeasure As Integer

    Public RGBstartCHANNEL As Integer
    Public RGBclkDIVIDER As Integer
    Public OUTPORTpwmCHANNEL() As Integer
    '**********************************************************
    Public TASK_TIME() As Integer
    Public TASK_PROG() As Integer
    '*************************************************************************************************
    '* RS232 RS485 COM CHANNEL VALUES
    '*************************************************************************************************
    Public SerialPort1_BAUD As Integer
    Public SerialPort1_PARITY As Integer
    Public SerialPort1_MODE As Integer
    Public SerialPort1_DMXSTART As Integer
    Public SerialPort1_DMX_WINDOW As Integer
    '****************************************
    Public SerialPort2_BAUD As Integer
    Public SerialPort2_PARITY As Integer
    Public SerialPort2_MODE As Integer
    Public SerialPort2_DMXSTART As Integer
    Public SerialPort2_DMX_WINDOW As Integer

    ''' <summary>
    ''' These three fields are declared without a type, so they are Object and accept any value.
    ''' </summary>
    Public ACTIVE_SEND_MODE
    Public ACTIVE_SEND_ITEM
    Public ACTIVE_SEND_ADR

    Public RTC_DATESTRING As String

    ''' <summary>
    ''' Every new instance starts with the defaults below.
    ''' </summary>
    Public Sub New()
        SET_DEFAULT()
    End Sub
    '****************************************************************
    '* THYPE DEFAULT VALUES
    '****************************************************************
    Public Sub SET_DEFAULT()
        Dim TEL As Integer
        setupLOADED = False
        STARTSCENE = 0
        LEDorange = 254
        LEDgreen = 255
        LEDblue = 255
        BUSaddress = 0
        INPORTmeasure = 0
        RGBstartCHANNEL = 1
        RGBclkDIVIDER = 0
        ' ReDim with upper bound 8 creates nine zeroed entries, indices 0 to 8; the loop sets the
        ' first eight.
        ReDim OUTPORTpwmCHANNEL(8)
        For TEL = 0 To 7
            OUTPORTpwmCHANNEL(TEL) = 0
        Next
        '***** COM1 COM2
        SerialPort1_BAUD = 4
        SerialPort1_MODE = 1
        SerialPort1_PARITY = 0
        SerialPort1_DMXSTART = 0
        SerialPort1_DMX_WINDOW = 0

        SerialPort2_BAUD = 4
        SerialPort2_MODE = 0
        SerialPort2_PARITY = 0
        SerialPort2_DMXSTART = 0
        SerialPort2_DMX_WINDOW = 0

        ' Each array gets five entries, indices 0 to 4, and the loop sets indices 0 to 3.
        ReDim TASK_PROG(4)
        ReDim TASK_TIME(4)
        For TEL = 0 To 3
            TASK_PROG(TEL) = 0
            TASK_TIME(TEL) = 0
        Next

        ACTIVE_SEND_ADR = 0
        ACTIVE_SEND_ITEM = 0
        ACTIVE_SEND_MODE = 0
    End Sub

    ''' <summary>
    ''' Gives exactly the same state as SET_DEFAULT.
    ''' </summary>
    Public Sub SET_EMPTY()
        SET_DEFAULT()
    End Sub

End Class
Public Class _NETWORK_SETUP
    '''''''''''''''''''''''''''''
    '*** GLOBAL STUFF
    Public NW_IPADRESS As String
    Public NW_GATEWAY As String
    Public NW_SUBNET As String
    Public NW_MACADR As String
    Public NW_COMMON_UPtoDATE As Boolean
    '--------------------------------------------------------
    '*** SOCKETS AND TX-PORTVALUES
    Public NW_SOCKET_MODE() As NW_SOCKET_MODES
    Public NW_SOCKET_DATADEST() As NW_DATADESTS
    Public NW_SOCKET_PORT() As Integer
    Public NW_SOCKET_IP() As String
    Public NW_SOCKET_UPtoDATE() As Boolean

    Public NW_GSTATUS As Integer
    Public NW_SOCKET_STATUS() As Integer


    ''' <summary>
    ''' Each per-socket array has eight entries, indices 0 to 7. Only socket 0 gets a mode, a
    ''' destination and port 5000; the other sockets keep the enums' zero values, port 0 and a
    ''' Nothing IP.
    ''' </summary>
    Public Sub INITIALIZE()
        NW_COMMON_UPtoDATE = False
        ReDim NW_SOCKET_STATUS(7)
        ReDim NW_SOCKET_IP(7)
        ReDim NW_SOCKET_UPtoDATE(7)

        NW_GSTATUS = 0

        ReDim NW_SOCKET_MODE(7)
        NW_SOCKET_MODE(0) = NW_SOCKET_MODES.SOCKET_MODE_TCPCLIENT
        ReDim NW_SOCKET_DATADEST(7)
        NW_SOCKET_DATADEST(0) = NW_DATADESTS.SOCKET_DEST_MAIN
        ReDim NW_SOCKET_PORT(7)
        NW_SOCKET_PORT(0) = 5000
    End Sub
End Class
Public Class _STATUS
    Public DMXreadMODE As Boolean
    Public DMXreadNOTavailable As Boolean
    Public TIMERblock As Boolean
    Public ERRinnerLOOP As Boolean
    Public ERRflashWRITE As Boolean
    Public LAST_SCENE_TRIG As Integer
    Public LAST_SCENE_TMR As Integer
    Public LAST_SCENE_PG As Integer
    '**************************************************************
    Public TIMER_STATUS As Integer
    '**************************************************************
    Public DMX_MASTER As Integer

    ''' <summary>
    ''' New runs this, so a fresh object has DMX_MASTER at 255 and the other reset flags and
    ''' last-scene numbers at 0.
    ''' </summary>
    Public Sub INITIALIZE()
        DMXreadMODE = False
        TIMERblock = False
        ERRinnerLOOP = False
        ERRflashWRITE = False
        LAST_SCENE_TRIG = 0
        LAST_SCENE_TMR = 0
        LAST_SCENE_PG = 0
        '**************************************
        TIMER_STATUS = 0
        DMX_MASTER = 255
    End Sub
    Public Sub New()
        INITIALIZE()
    End Sub

End Class
''' <summary>
''' As a Structure this type is copied on assignment, so INITIALIZE must be called on the array
''' element or variable itself for the reset to stick.
''' </summary>
Public Structure _DMXchannel
    Public TEXT As String
    Public VALUE As Integer
    Public SENDFLAG As Boolean
    Public PLUGIN As clsKONVERSIONS_TABELLE
    Public Sub INITIALIZE()
        TEXT = ""
        VALUE = 0
        SENDFLAG = False
        PLUGIN = Nothing
    End Sub
End Structure
Public Structure _SEQUENZ
    Public TEXT As String
    Public DATA As String
    Public Sub INITIALIZE()
        TEXT = ""
        DATA = Chr(0) & Chr(0) & Chr(0)
    End Sub
    ''' <summary>
    ''' Zeroes the three DATA characters but keeps TEXT, unlike INITIALIZE.
    ''' </summary>
    Public Sub CLEAR()
        DATA = Chr(0) & Chr(0) & Chr(0)
    End Sub
End Structure
