' Keeps a local copy of a device's setup, identity fields and scene table, and moves scene data
' between that copy and the device over myCOMM at myBUSADDRESS. INITIALIZE resets the arrays,
' identity fields and channel limits to their starting values. The scene methods each build a
' command string for myCOMM.SEND or parse its reply field by field. Channels from index 224 up to
' DMX_LIMIT_TOTAL travel in a second "S" exchange, built by SCENE_CREATE_FLAGS_AND_DATA and read
' by SCENE_READ_FLAGS_AND_DATA. currentSCENE is filled either by copying a freshly loaded scene or
' by merging another scene's set channels into it.
Partial Public Class clsDMXface

    ''' <summary>
    ''' Every device request goes through this channel; while it is Nothing each device method
    ''' returns Invalid_Index without sending anything.
    ''' </summary>
    Property myCOMM As COMM_CHANNEL
    ''' <summary>
    ''' Passed unchanged to every SEND so replies come from the addressed unit on the bus.
    ''' </summary>
    Property myBUSADDRESS As Integer
    Property COMMstatus As COMM_ERRORS
    Property COMMerrorcode As Integer
    Property DMXface_PROPERTYS_LOADED As Boolean
    Public BASEVALUES As New _BASEVALUES
    Public SETUP As New _DMXfaceSETUP
    Public NETWORK_SETUP As _NETWORK_SETUP = New _NETWORK_SETUP
    Public STATUS As New _STATUS
    Public INPORT() As _PORT
    Public BUSINPORT() As _PORT
    Public OUTPORT() As _PORT
    Public SCENE() As _SCENE_DATA
    Public DMX_Channels() As _DMXchannel ' for the web interface, to be able to see if scene is ON/OFF could be also helpful for others
    ''' <summary>
    ''' Number of value/flag pairs carried in each "L" reply and "S" message, two characters per
    ''' channel.
    ''' </summary>
    Public DMX_LIMIT_SCENE As Integer = 0
    Public DMX_LIMIT_8BIT As Integer = 0
    ''' <summary>
    ''' Upper bound for the extended channel range 224 to DMX_LIMIT_TOTAL-1; while it is 224 or
    ''' less, the extended loops run zero times.
    ''' </summary>
    Public DMX_LIMIT_TOTAL As Integer = 0
    Public DMX_PRO_EDITION As Boolean = False
    Public TEXTPAGE_LAST_USED As Integer = 255
    Public Const TEXTPAGE_HIGHEST_NUMBER As Integer = 447
    Public TRIGGER() As _TRIGGER_DATA
    Public SEQUENZ() As _SEQUENZ
    Public PROGRAM() As _PROGRAM_DATA
    Public LCD_MAX_PAGES As Integer = 16
    ''' <summary>
    ''' Field initializers run in order, so LCD_MAX_PAGES is already 16 when this object is
    ''' constructed.
    ''' </summary>
    Public LCD_DATA As New clsLCD_DATA(LCD_MAX_PAGES)
    Public CHARbuffer(7) As String

    Public XEDITION As Boolean
    Public SerienNummer As String
    Public SerienNummer_programmed As Boolean
    Public Kennung As String
    Public Name As String
    Public Version As Single
    Public Modell As String
    Public MIDI, AUDIOtrigger, XPWM As Integer
    Public XRGB As Boolean
    Public RELAIS, REALTIME, RS232, DALI As Integer
    Public TASKPRO, LAN_MODUL As Integer
    Public FLASH_WRITES As Integer ' no of writes

    Public HARDWARE_STATUS As String

    ''' <summary>
    ''' Target of getCURRENTsceneDATA, which overwrites it, and addtoCURRENTsceneDATA, which merges
    ''' into it.
    ''' </summary>
    Public currentSCENE As _SCENE_DATA

    Public SENDstack As New _DATASEND
    Public DATA_CONVERT_PLUGIN(7) As clsKONVERSIONS_TABELLE
    Public TIMELINE(3) As clsTIMELINE

    '*********************************************************************
    '********************************************************************* 
    Public Sub INITIALIZE()


        ' An upper bound of -1 gives an empty array, so after a reset only DMX_Channels (16 slots)
        ' and BUSINPORT (32 slots) hold entries.
        ReDim DMX_Channels(15)
        ReDim SCENE(-1)
        ReDim TRIGGER(-1)
        ReDim INPORT(-1)
        ReDim OUTPORT(-1)
        ReDim BUSINPORT(31)
        ReDim PROGRAM(-1)
        ReDim SEQUENZ(-1)

        LCD_DATA.INITIALIZE()
        Me.DMXface_PROPERTYS_LOADED = False
        Me.Kennung = ""
        Me.SerienNummer = ""
        Me.SerienNummer_programmed = False
        Me.Name = ""
        Me.Version = 0.0
        Me.Modell = ""
        Me.MIDI = 0
        Me.DALI = 0
        Me.AUDIOtrigger = 0
        Me.XPWM = 0
        Me.XRGB = False
        Me.RELAIS = 0
        Me.REALTIME = 0
        Me.TASKPRO = 0
        Me.XEDITION = False
        Me.LAN_MODUL = 0
        Me.DMX_PRO_EDITION = False
        Me.LCD_MAX_PAGES = 16
        ' With all limits at 16, a freshly reset object reads and writes 16 channel pairs per
        ' scene and no extended channels.
        Me.DMX_LIMIT_SCENE = 16
        Me.DMX_LIMIT_TOTAL = 16 ' allways 16 using modified software for the Base only limit, connected DMXfaces can be 16 bit, in this case the BASE is doing conversion
        Me.DMX_LIMIT_8BIT = 16
        Me.SETUP.SET_EMPTY()
        Me.NETWORK_SETUP.INITIALIZE()
        Me.STATUS.INITIALIZE()
        Me.BASEVALUES.INITIALIZE(0)
        Me.SENDstack.INITIALIZE()

    End Sub
    '*********************************************************************
    '*********************************************************************
    Function COPYscene(ByRef SOURCE As _SCENE_DATA, ByRef DEST As _SCENE_DATA)
        ' Copies every scene field from SOURCE into DEST and always returns 0. SOURCE's channel
        ' arrays must hold at least NRofCHANNELS entries.
        Dim cnt As Integer

        ' ReDim without Preserve gives DEST fresh arrays sized to SOURCE. A count of 0 yields
        ' empty arrays and the copy loop is skipped.
        ReDim DEST.CHANNELvalue(SOURCE.NRofCHANNELS - 1)
        ReDim DEST.CHANNELflag(SOURCE.NRofCHANNELS - 1)

        DEST.TEXT = SOURCE.TEXT
        DEST.NRofCHANNELS = SOURCE.NRofCHANNELS
        For cnt = 0 To DEST.NRofCHANNELS - 1
            DEST.CHANNELvalue(cnt) = SOURCE.CHANNELvalue(cnt)
            DEST.CHANNELflag(cnt) = SOURCE.CHANNELflag(cnt)
        Next
        DEST.FADEtime = SOURCE.FADEtime
        DEST.OUTPORTmask = SOURCE.OUTPORTmask
        DEST.OUTPORTvalue = SOURCE.OUTPORTvalue
        DEST.TIMERholdtime = SOURCE.TIMERholdtime
        DEST.TIMERnextcall = SOURCE.TIMERnextcall
        DEST.TIMERnumber = SOURCE.TIMERnumber
        DEST.TIMERaction = SOURCE.TIMERaction
        DEST.AUDIOtrigger = SOURCE.AUDIOtrigger
        DEST.OUTPORT2_mask = SOURCE.OUTPORT2_mask
        DEST.OUTPORT2_value = SOURCE.OUTPORT2_value
        copyARRAYdata(SOURCE.RESERVED, DEST.RESERVED, 0, 0, -1)
        ' DEST gets its own copy, so a later change of one scene leaves the other's bytes alone.
        DEST.RESERVED = SOURCE.RESERVED.Clone
        DEST.IRsequence = SOURCE.IRsequence
        DEST.BIG_SCENE_FLAGS = SOURCE.BIG_SCENE_FLAGS
        ' The bound comes from DEST, so SOURCE.TIMER_CALLS must be at least as long as DEST's.
        For cnt = 0 To DEST.TIMER_CALLS.Count - 1
            DEST.TIMER_CALLS(cnt) = SOURCE.TIMER_CALLS(cnt)
        Next
        DEST.TIMER_CTRL = SOURCE.TIMER_CTRL
        DEST.TIMER_RUNS = SOURCE.TIMER_RUNS
        Return 0
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function getCURRENTsceneDATA(Optional SZENENNUMMER As Integer = -1) As COMM_ERRORS
        ' SZENENNUMMER is 1-based: 5 loads SCENE(4) from the device and then copies it. The
        ' default -1 becomes index -2, which loadSCENE rejects. currentSCENE changes only after a
        ' successful load.
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        If SZENENNUMMER = 0 Then MsgBox("getCURRENTsceneDATA SZENE = 0")
        Dim HW As COMM_ERRORS = loadSCENE(SZENENNUMMER - 1)
        If HW <> COMM_ERRORS.OK Then Return HW
        COPYscene(SCENE(SZENENNUMMER - 1), currentSCENE)
        Return COMM_ERRORS.OK
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function addtoCURRENTsceneDATA(ByVal SZENENNUMMER As Integer) As COMM_ERRORS
        ' Reads scene SZENENNUMMER (1..SCENE.Count) straight from the device and merges it into
        ' currentSCENE without touching SCENE. Flagged channels overwrite, unflagged ones keep
        ' their old values, the output masks and values are ORed in, and fade and timer fields are
        ' replaced.
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim INhalt As String = ""
        If SZENENNUMMER < 1 Or SZENENNUMMER > SCENE.Count Then
            Return COMM_ERRORS.Invalid_Index
        End If
        Dim HW As COMM_ERRORS = Me.myCOMM.SEND("L" & Chr(SZENENNUMMER), INhalt, 200, Me.myBUSADDRESS)
        If HW <> COMM_ERRORS.OK Then Return HW
        With Me.currentSCENE
            ' The reply must hold a value and a flag character per channel, e.g. 32 characters for
            ' 16 channels.
            If INhalt.Length < Me.DMX_LIMIT_SCENE * 2 Then Return COMM_ERRORS.Non_Expected_Data_Received
            Dim cnt As Integer = 0
            For cnt = 0 To smartCONNECT.DMXface.DMX_LIMIT_SCENE - 1
                If Asc(INhalt.Chars(1)) <> 0 Then
                    .CHANNELflag(cnt) = 1
                    .CHANNELvalue(cnt) = Asc(INhalt.Chars(0))
                End If
                ' Dropping the consumed pair keeps the next channel's value and flag at Chars(0)
                ' and Chars(1).
                INhalt = Mid(INhalt, 3)
            Next
            ' Thirteen control bytes, indices 0 to 12, follow the channel pairs.
            If INhalt.Length < 13 Then Return COMM_ERRORS.Non_Expected_Data_Received
            .FADEtime = Asc(INhalt.Chars(0))
            .OUTPORTmask = .OUTPORTmask Or Asc(INhalt.Chars(1))
            .OUTPORTvalue = .OUTPORTvalue Or Asc(INhalt.Chars(2))
            ' The hold time arrives high byte first: bytes 1 and 44 give 1*256+44 = 300.
            .TIMERholdtime = Asc(INhalt.Chars(3)) * 256 + Asc(INhalt.Chars(4))
            .TIMERnextcall = Asc(INhalt.Chars(5))
            .TIMERnumber = Asc(INhalt.Chars(6))
            .TIMERaction = Asc(INhalt.Chars(7))
            .AUDIOtrigger = Asc(INhalt.Chars(8))
            .IRsequence = Asc(INhalt.Chars(9))
            .OUTPORT2_mask = .OUTPORT2_mask Or Asc(INhalt.Chars(10))
            .OUTPORT2_value = .OUTPORT2_value Or Asc(INhalt.Chars(11))
            .BIG_SCENE_FLAGS = .BIG_SCENE_FLAGS Or Asc(INhalt.Chars(12)) And 1
            ARRAYfromSTRING(INhalt, .RESERVED, 13, 12)
            Dim IMMERspeicher As String
            ' Skips the 13 control bytes plus the 12 reserved bytes, so the timer block starts at
            ' character 26.
            INhalt = Mid(INhalt, 26)
            IMMERspeicher = Mid(INhalt, 1, .TIMER_CALLS_LEN + 2)
            ' The timer block is applied only when complete: TIMER_CTRL, TIMER_RUNS, then
            ' TIMER_CALLS_LEN call bytes. A short reply leaves the old timer fields in place.
            If IMMERspeicher.Length = .TIMER_CALLS_LEN + 2 Then
                .TIMER_CTRL = Asc(IMMERspeicher.Chars(0))
                .TIMER_RUNS = Asc(IMMERspeicher.Chars(1))
                .CLEAR_CALLS()
                ' Character position cnt-1 (0-based) goes to TIMER_CALLS(cnt-3), so the third
                ' character becomes TIMER_CALLS(0).
                For cnt = 3 To IMMERspeicher.Length
                    .TIMER_CALLS(cnt - 3) = Asc(IMMERspeicher.Chars(cnt - 1))
                Next
            End If
            Return COMM_ERRORS.OK
        End With
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function loadSCENE(ByVal Number As Integer) As COMM_ERRORS
        ' Number is a 0-based index into SCENE, checked against 0..Length-1. The request carries
        ' Number+1, matching the 1-based numbers the other scene commands send.
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim hw As COMM_ERRORS
        Dim RetString As String = ""
        If Number > Me.SCENE.Length - 1 Then
            Return COMM_ERRORS.INVALID_ARGS
        End If
        If Number < 0 Then
            Return COMM_ERRORS.INVALID_ARGS
        End If
        hw = Me.myCOMM.SEND("L" & Chr(Number + 1), RetString, 500, Me.myBUSADDRESS)
        If hw <> COMM_ERRORS.OK Then Return hw
        With Me.SCENE(Number)
            If RetString.Length < Me.DMX_LIMIT_SCENE * 2 Then Return -1
            Dim cnt As Integer = 0
            ' Unlike the merge in addtoCURRENTsceneDATA, unflagged channels are cleared to 0, so
            ' SCENE(Number) reflects the reply exactly.
            For cnt = 0 To DMX_LIMIT_SCENE - 1
                If Asc(RetString.Chars(1)) <> 0 Then
                    .CHANNELflag(cnt) = 1
                    .CHANNELvalue(cnt) = Asc(RetString.Chars(0))
                Else
                    .CHANNELflag(cnt) = 0
                    .CHANNELvalue(cnt) = 0
                End If
                RetString = Mid(RetString, 3)
            Next
            If RetString.Length < 13 Then Return -1
            .FADEtime = Asc(RetString.Chars(0))
            .OUTPORTmask = Asc(RetString.Chars(1))
            .OUTPORTvalue = Asc(RetString.Chars(2))
            .TIMERholdtime = Asc(RetString.Chars(3)) * 256 + Asc(RetString.Chars(4))
            .TIMERnextcall = Asc(RetString.Chars(5))
            .TIMERnumber = Asc(RetString.Chars(6))
            .TIMERaction = Asc(RetString.Chars(7))
            .AUDIOtrigger = Asc(RetString.Chars(8))
            .IRsequence = Asc(RetString.Chars(9))
            .OUTPORT2_mask = Asc(RetString.Chars(10))
            .OUTPORT2_value = Asc(RetString.Chars(11))
            .BIG_SCENE_FLAGS = Asc(RetString.Chars(12))
            ' Any bit other than bit 0 zeroes the whole byte, so only 0 or 1 survive; for example,
            ' 3 becomes 0.
            If (.BIG_SCENE_FLAGS And &HFE) Then .BIG_SCENE_FLAGS = 0

            ' Same layout as in addtoCURRENTsceneDATA: 12 reserved bytes after the 13 control
            ' bytes, then the timer block.
            ARRAYfromSTRING(RetString, .RESERVED, 13, 12)
            Dim IMMERspeicher As String
            RetString = Mid(RetString, 26)
            IMMERspeicher = Mid(RetString, 1, .TIMER_CALLS_LEN + 2)
            If IMMERspeicher.Length = .TIMER_CALLS_LEN + 2 Then
                .TIMER_CTRL = Asc(IMMERspeicher.Chars(0))
                .TIMER_RUNS = Asc(IMMERspeicher.Chars(1))
                .CLEAR_CALLS()
                For cnt = 3 To IMMERspeicher.Length
                    .TIMER_CALLS(cnt - 3) = Asc(IMMERspeicher.Chars(cnt - 1))
                Next
            End If
            ' A flag of 1 means channels from 224 upward were stored separately. A second "S"
            ' request with bytes 0, 1 and the scene number fetches them, and its parse result
            ' becomes the method's result.
            If .BIG_SCENE_FLAGS = 1 Then
                hw = Me.myCOMM.SEND("S" & Chr(0) & Chr(1) & Chr(Number + 1), RetString, 500, Me.myBUSADDRESS)
                If hw <> COMM_ERRORS.OK Then Return hw
                Return SCENE_READ_FLAGS_AND_DATA(Number, RetString)
            Else
                .BIG_SCENE_FLAGS = 0
            End If
            Return COMM_ERRORS.OK
        End With
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function saveSCENE(ByVal Number As Integer) As COMM_ERRORS
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim hw As COMM_ERRORS
        Dim data As String = ""
        Dim stringtosend As String = ""
        If Number > Me.SCENE.Length - 1 Then
            Return COMM_ERRORS.INVALID_ARGS
        End If
        ' The flag is recomputed on every save: it starts at 0 and becomes 1 only in the pro
        ' edition when any channel from 224 to DMX_LIMIT_TOTAL-1 is flagged.
        Me.SCENE(Number).BIG_SCENE_FLAGS = 0 ' do not use 
        If DMX_PRO_EDITION Then
            Dim cnt As Integer = 0
            For cnt = 224 To DMX_LIMIT_TOTAL - 1
                If Me.SCENE(Number).CHANNELflag(cnt) > 0 Then Me.SCENE(Number).BIG_SCENE_FLAGS = 1 : Exit For
            Next
        End If
        ' The message mirrors what loadSCENE parses: scene number+1, value/flag pairs, 13 control
        ' bytes, reserved bytes, TIMER_CTRL, TIMER_RUNS, timer calls, and a trailing 0.
        stringtosend = "S" & Chr(Number + 1)
        With Me.SCENE(Number)
            Dim cnt As Integer = 0
            For cnt = 0 To Me.DMX_LIMIT_SCENE - 1
                ' Only a flag of exactly 1 sends the value; any other flag is sent as a 0,0 pair.
                If .CHANNELflag(cnt) = 1 Then
                    stringtosend &= Chr(.CHANNELvalue(cnt)) & Chr(1)
                Else
                    stringtosend &= Chr(0) & Chr(0)
                End If
            Next
            stringtosend &= Chr(.FADEtime)
            stringtosend &= Chr(.OUTPORTmask)
            stringtosend &= Chr(.OUTPORTvalue)
            ' Split high byte first, the inverse of the load: 300 is sent as 1 then 44.
            stringtosend &= Chr((.TIMERholdtime And &HFF00) >> 8)
            stringtosend &= Chr(.TIMERholdtime And 255)
            stringtosend &= Chr(.TIMERnextcall)
            stringtosend &= Chr(.TIMERnumber)
            stringtosend &= Chr(.TIMERaction)
            stringtosend &= Chr(.AUDIOtrigger)
            stringtosend &= Chr(.IRsequence)
            stringtosend &= Chr(.OUTPORT2_mask)
            stringtosend &= Chr(.OUTPORT2_value)
            stringtosend &= Chr(.BIG_SCENE_FLAGS)
            stringtosend &= ARRAYtoSTRING(.RESERVED, 0, -1)
            stringtosend &= Chr(.TIMER_CTRL)
            stringtosend &= Chr(.TIMER_RUNS)
            stringtosend &= ARRAYtoSTRING(.TIMER_CALLS, 0, -1)
            stringtosend &= Chr(0)
            hw = Me.myCOMM.SEND(stringtosend, data, 500, Me.myBUSADDRESS)
            If hw <> COMM_ERRORS.OK Then Return hw

            ' The extended channels go out only after the base message succeeded, and this second
            ' result replaces hw.
            If Me.SCENE(Number).BIG_SCENE_FLAGS = 1 Then
                ' Five header characters plus 15 zeros, so the packed flag bytes start at
                ' character 20 of the message.
                stringtosend = "S" & Chr(0) & Chr(2) & Chr(Number + 1) & Chr(1) & New String(Chr(0), 15)
                stringtosend &= SCENE_CREATE_FLAGS_AND_DATA(Number)
                hw = Me.myCOMM.SEND(stringtosend, data, 500, Me.myBUSADDRESS)
            End If
            Return hw
        End With

    End Function
    '*********************************************************************
    '*********************************************************************
    Private Function SCENE_CREATE_FLAGS_AND_DATA(ByVal SceneNR As Integer) As String
        ' Packs the flags of channels 224 to DMX_LIMIT_TOTAL-1 eight per byte, lowest channel in
        ' bit 0. Then it pads the flag bytes to 48 and appends one value byte per channel.
        ' Example: channels 224 and 226 flagged give a first byte of 1 Or 4 = 5.
        Dim FLAGS As String = ""
        Dim Mask As Integer = 1
        Dim Znaczek As Byte = 0
        Dim Counter As Integer
        For Counter = 224 To Me.DMX_LIMIT_TOTAL - 1
            If Me.SCENE(SceneNR).CHANNELflag(Counter) <> 0 Then Znaczek = Znaczek Or Mask
            Mask = Mask << 1
            ' A flag byte is appended each time eight channels have filled it, and then the byte
            ' restarts at 0.
            If Mask = 256 Then Mask = 1 : FLAGS &= Chr(Znaczek) : Znaczek = 0
        Next
        ' Padding puts the value bytes at offset 48 of the result whenever there are no more than
        ' 48 flag bytes.
        Do While FLAGS.Length < 48 'I Changed 32 To 48 For Dmx Pro Max 8 Bit Relay
            FLAGS &= Chr(0)
        Loop
        For Counter = 224 To Me.DMX_LIMIT_TOTAL - 1
            FLAGS &= Chr(Me.SCENE(SceneNR).CHANNELvalue(Counter))
        Next
        Return (FLAGS)
    End Function
    '*********************************************************************
    '*********************************************************************
    Private Function SCENE_READ_FLAGS_AND_DATA(ByVal SceneNR As Integer, ByVal SCENEDATA As String) As COMM_ERRORS
        ' The reply must reach the last value byte at index 64 + (DMX_LIMIT_TOTAL - 224); for a
        ' total of 512 that means at least 353 characters.
        Dim Mask, IDXflags, IDXdata As Integer
        If SCENEDATA.Length < 65 + Me.DMX_LIMIT_TOTAL - 224 Then Return COMM_ERRORS.Invalid_Parameter
        Dim vergleich As Integer
        Dim INDEXdmx As Integer
        For INDEXdmx = 224 To Me.DMX_LIMIT_TOTAL - 1
            ' The extended range is cleared first, so stale channels vanish even when the reply
            ' carries no data.
            Me.SCENE(SceneNR).CHANNELflag(INDEXdmx) = 0
            Me.SCENE(SceneNR).CHANNELvalue(INDEXdmx) = 0
        Next

        ' Character 1 must be 1 for the extended data to apply; otherwise the cleared range stands
        ' and OK is returned.
        If Not Asc(SCENEDATA.Chars(1)) = 1 Then Return COMM_ERRORS.OK

        Mask = 1
        ' Flag bits start at index 17 and values at 65; 17 + 48 = 65, so the flag area spans 48
        ' bytes, one bit per channel.
        IDXflags = 17
        IDXdata = 65
        For INDEXdmx = 224 To Me.DMX_LIMIT_TOTAL - 1
            vergleich = Asc(SCENEDATA.Chars(IDXflags)) And Mask
            If vergleich <> 0 Then
                Me.SCENE(SceneNR).CHANNELflag(INDEXdmx) = 1
                Me.SCENE(SceneNR).CHANNELvalue(INDEXdmx) = Asc(SCENEDATA.Chars(IDXdata))
            End If
            Mask = Mask << 1
            If Mask = 256 Then Mask = 1 : IDXflags += 1
            IDXdata += 1
        Next
        Return COMM_ERRORS.OK
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function loadSCENEControlDATA(ByVal ScenestartNR As Integer) As COMM_ERRORS
        ' Requests control data from ScenestartNR on. The reply holds 9-character records filled
        ' into consecutive SCENE entries starting at that same index, stopping at the end of the
        ' reply or of SCENE.
        Dim hw As COMM_ERRORS
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim RETstring As String = ""
        hw = Me.myCOMM.SEND("c" & Chr(ScenestartNR), RETstring, 250, Me.myBUSADDRESS)
        If hw = COMM_ERRORS.OK Then
            Dim CNT As Integer = 0
            Do While Len(RETstring) >= 9
                If CNT + ScenestartNR >= Me.SCENE.Length Then Return COMM_ERRORS.OK
                Me.SCENE(ScenestartNR + CNT).FADEtime = Asc(RETstring.Chars(0))
                Me.SCENE(ScenestartNR + CNT).OUTPORTmask = Asc(RETstring.Chars(1))
                Me.SCENE(ScenestartNR + CNT).OUTPORTvalue = Asc(RETstring.Chars(2))
                Me.SCENE(ScenestartNR + CNT).TIMERholdtime = STRtoWORD(RETstring, 4)
                Me.SCENE(ScenestartNR + CNT).TIMERnextcall = Asc(RETstring.Chars(5))
                Me.SCENE(ScenestartNR + CNT).TIMERnumber = Asc(RETstring.Chars(6))
                Me.SCENE(ScenestartNR + CNT).TIMERaction = Asc(RETstring.Chars(7))
                Me.SCENE(ScenestartNR + CNT).AUDIOtrigger = Asc(RETstring.Chars(8))
                ' Drops the consumed 9-character record.
                RETstring = Mid(RETstring, 10)
                CNT += 1
            Loop
        Else
            Return hw
        End If
        Return COMM_ERRORS.OK
    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function setSCENEtext(ByVal Number As Integer, ByVal newTEXT As String) As COMM_ERRORS
        ' Texts are stored four scenes per device page, so one change rewrites the whole page.
        ' Example: Text_SCENE 40 gives start page 10, and Number 6 gives page 11 and TEXTstart 4,
        ' so the texts of scenes 4 to 7 are sent.
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim RETstring As String = ""
        Me.SCENE(Number).TEXT = Mid(newTEXT, 1, 32)
        Dim StartTEXTpage As Integer = Me.BASEVALUES.Text_SCENE >> 2 'divided by 4
        Dim IDXtextpage As Integer = (Number >> 2) + StartTEXTpage
        ' Clearing the low two bits gives the first scene of the group: 6 becomes 4.
        Dim TEXTstart As Integer = Number And &HFC
        Dim SENDstring As String = ""
        For cnt As Integer = TEXTstart To TEXTstart + 3
            ' Slots past the end of SCENE are passed to FILLUPCHAR as empty text, so all four
            ' slots of the page are sent.
            If cnt < Me.SCENE.Length Then
                SENDstring &= FILLUPCHAR(Me.SCENE(cnt).TEXT, Chr(0), 32)
            Else
                SENDstring &= FILLUPCHAR("", Chr(0), 32)
            End If
        Next
        Return Me.myCOMM.SEND("E" & Chr(IDXtextpage) & SENDstring, RETstring, 500, Me.myBUSADDRESS)

    End Function
    '*********************************************************************
    '*********************************************************************
    Public Function loadTEXTscenes() As COMM_ERRORS
        ' Reads one "F" page per four scenes, starting at page Text_SCENE>>2. SCENE.Length>>2
        ' drops a trailing group of fewer than four, e.g. 10 scenes read pages for scenes 0 to 7
        ' only. The first failure is returned at once, and pages already read keep their texts.
        If IsNothing(Me.myCOMM) = True Then Return COMM_ERRORS.Invalid_Index
        Dim hw As Integer = 0
        Dim RETstring As String = ""
        Dim StartTEXTpage As Integer = Me.BASEVALUES.Text_SCENE >> 2
        Dim ENDtextpage As Integer = Me.SCENE.Length >> 2
        For cnt As Integer = 0 To ENDtextpage - 1
            hw = Me.myCOMM.SEND("F" & Chr(cnt + StartTEXTpage), RETstring, 150, Me.myBUSADDRESS)
            If hw = COMM_ERRORS.OK Then
                ' A page shorter than 128 characters is skipped silently, leaving those four texts
                ' unchanged.
                If RETstring.Length >= 128 Then
                    ' Each scene owns a 32-character slot; the Chr(0) padding written by
                    ' setSCENEtext is removed.
                    Me.SCENE(cnt * 4 + 0).TEXT = Replace(Mid(RETstring, 1, 32), Chr(0), "")
                    Me.SCENE(cnt * 4 + 1).TEXT = Replace(Mid(RETstring, 33, 32), Chr(0), "")
                    Me.SCENE(cnt * 4 + 2).TEXT = Replace(Mid(RETstring, 65, 32), Chr(0), "")
                    Me.SCENE(cnt * 4 + 3).TEXT = Replace(Mid(RETstring, 97, 32), Chr(0), "")
                End If
            Else : Return hw
            End If
        Next
        Return COMM_ERRORS.OK

    End Function
    '*********************************************************************
    '*********************************************************************

End Class
