' Talks to a DMXface unit through myCOMM and converts between strings, hex text and Integer
' arrays. Every device call first checks that myCOMM exists. It then builds a command of letters
' and Chr bytes, passes it to myCOMM.SEND with a timeout argument and the bus address, and returns
' a COMM_ERRORS value. Element lists come either from two stored assignment pages
' (getELEMENTSfromMEMORY and saveELEMENTStoMEMORY, or their file-text form) or from the "OL" list.
' getUNITelementnames then walks an already filled ELEMENT array to fetch names. Which pages are
' used depends on Version (below 5.08 or not).
Imports System.Threading

Partial Public Class clsDMXface

   'software version of the loaded DMXface

   'Werte Grunddatenblock

   'Werte gesammelter Datenblock

   Private Const SMART_CONNECT_PAGE_507 As Integer = &HFB
   ''' <summary>
   ''' Top page numbers of the two element assignment pages: &amp;HFB (251) with the older layout,
   ''' &amp;HEF (239) from Version 5.08 on; the second page is always one lower.
   ''' </summary>
   Private Const SMART_CONNECT_PAGE_508 As Integer = &HEF

   ''' <summary>
   ''' Resets DATA_ARRAY, reads the system name, then reads both assignment pages from top to
   ''' bottom. Each page reply is split into four-character records, and records whose first
   ''' character code is 1 to 6 become elements. The first failing step's error is returned.
   ''' </summary>
   Public Function getELEMENTSfromMEMORY(ByRef DATA_ARRAY As _DMXFace_CONTENT) As COMM_ERRORS
      Dim err As COMM_ERRORS
      Dim ReceivedData As String = ""
      Dim COUNTER As Integer
      Dim nextPAGEnr As Integer
      Dim lastPAGEnr As Integer


      ' Without a communication object nothing is sent and Invalid_Index is returned; the same
      ' guard opens every device call below.
      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      DATA_ARRAY.INITIALIZE()
      DATA_ARRAY.BUSADDRESS = myBUSADDRESS

      ' A failed name read returns before any page is requested.
      err = getSYSTEMname(DATA_ARRAY.BUS_NAME)
      If err <> COMM_ERRORS.OK Then Return err


      ' Upper bound 64; two pages of 32 records give at most 64 elements, and the bound is trimmed
      ' to the real count after reading.
      ReDim DATA_ARRAY.ELEMENT(64)
      COUNTER = 0
      nextPAGEnr = SMART_CONNECT_PAGE_507
      ' Below 5.08 the loop steps down from 251 to 250.
      lastPAGEnr = 250

      ' ****************************************************
      ' * Version 5.08 READing where DMXface.cls implemented
      ' ****************************************************
      If Version >= 5.08F Then
         nextPAGEnr = SMART_CONNECT_PAGE_508
         ' 250 - 12 = 238, so from 5.08 on exactly two pages are read as well, 239 then 238.
         lastPAGEnr = 250 - 12
      End If


      'Read Pages with Program Assignments
      For pageNR As Integer = nextPAGEnr To lastPAGEnr Step -1

         ReceivedData = ""
         ' "F" plus the page number as one character asks for a page; the reply replaces
         ' ReceivedData.
         err = myCOMM.SEND("F" & Chr(pageNR), ReceivedData, 150, myBUSADDRESS)
         If err <> COMM_ERRORS.OK Then Return err

         ' A page must hold at least 32 records of 4 characters; a shorter reply aborts with the
         ' elements only partly filled.
         If ReceivedData.Length < 128 Then Return COMM_ERRORS.Non_Expected_Data_Received

         'Lese Datentabelle
         Do While ReceivedData.Length > 3
            ' The first character of a record is its element type; code 0 is an empty slot.
            Select Case Asc(ReceivedData.Chars(0))
               Case 0
                  'leerer Platz
               Case 1 To 6
                  ' Record layout: type, number, display, then a fourth character that is not read
                  ' here (saveELEMENTStoMEMORY writes Chr(0) there).
                  With DATA_ARRAY.ELEMENT(COUNTER)
                     .ELEM_TYPE = Asc(ReceivedData.Chars(0))
                     .ELEM_NR = Asc(ReceivedData.Chars(1))
                     .ELEM_DISP = Asc(ReceivedData.Chars(2))
                     COUNTER = COUNTER + 1
                  End With
               Case Else
                  'unbekannt:kann ignoriert werden
            End Select
            ' Drops the four-character record; fewer than 4 remaining characters end the loop, so
            ' a partial record is ignored.
            ReceivedData = Mid(ReceivedData, 5)
         Loop

      Next

      'arrange Array bounds
      ReDim Preserve DATA_ARRAY.ELEMENT(COUNTER - 1)

      ' With no element found the array was trimmed to upper bound -1, an empty array;
      ' availability is set only after both pages parsed.
      DATA_ARRAY.IS_AVAILABLE = True

      Return COMM_ERRORS.OK

   End Function

   'Writes the element list to the memory pages of the device
   Public Function saveELEMENTStoMEMORY(ByRef DATA_ARRAY As _DMXFace_CONTENT) As COMM_ERRORS
      ' Packs each element into a four-character record, picks the page by record index >> 5 (32
      ' per page), pads every page to 128 characters and writes both pages.
      Dim COUNTER As Integer = 0
      Dim err As COMM_ERRORS
      Dim ReceivedData As String = ""
      Dim pageIDX As Integer
      Dim firstPAGEnr As Integer

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      ' One page holds 32 four-character records. Both pages that getELEMENTSfromMEMORY reads are
      ' always written, so a shorter list also clears the records of a longer one before it.
      Dim PAGEdata(1) As String

      For COUNTER = 0 To PAGEdata.Length - 1
         PAGEdata(COUNTER) = ""
      Next COUNTER

      pageIDX = 0
      For COUNTER = 0 To DATA_ARRAY.ELEMENT.Count - 1
         ' Record 31 gives page 0, record 32 gives page 1; the list must hold at most 64 elements,
         ' since index 64 gives page 2, which does not exist in PAGEdata.
         pageIDX = COUNTER >> 5
         With DATA_ARRAY.ELEMENT(COUNTER)
            ' The fourth character is Chr(0), keeping the four-character stride that the reader
            ' skips by.
            PAGEdata(pageIDX) &= Chr(.ELEM_TYPE) & Chr(.ELEM_NR) & Chr(.ELEM_DISP) & Chr(0)
         End With
      Next COUNTER

      firstPAGEnr = SMART_CONNECT_PAGE_507
      ' Same page choice as getELEMENTSfromMEMORY, so the written pages are the ones read back.
      If Version >= 5.08F Then firstPAGEnr = SMART_CONNECT_PAGE_508

      For COUNTER = 0 To PAGEdata.Count - 1
         'fill up page
         If PAGEdata(COUNTER).Length < 128 Then
            ' Example: 10 elements give 40 characters, padded with 88 Chr(0). Page 1 becomes 128
            ' Chr(0), which the reader treats as empty slots.
            PAGEdata(COUNTER) &= New String(Chr(0), 128 - PAGEdata(COUNTER).Length)
         End If
         ' "E", the page number character and 128 data characters. Index 0 goes to the top page,
         ' index 1 to the page below. A failure on the first page returns before the second is
         ' written.
         err = myCOMM.SEND("E" & Chr(firstPAGEnr - COUNTER) & PAGEdata(COUNTER), ReceivedData, 250, myBUSADDRESS)
         If err <> COMM_ERRORS.OK Then Return err
      Next COUNTER

      Return COMM_ERRORS.OK

   End Function

   'Creates the file text of the element pages
   Public Function createFILESTRINGfromELEMENTPAGE() As String
      ' Loads both assignment pages through LOAD_TEXT_PAGE and builds one line each: "MCM", the
      ' page index as four hex digits, ":", every page character as two hex digits, then CRLF;
      ' index 1 starts "MCM0001:".
      Dim COUNTER As Integer
      Dim err As COMM_ERRORS
      Dim PAGEdata As String = ""
      Dim FILEstring As String = ""
      Dim firstPAGEnr As Integer = SMART_CONNECT_PAGE_507

      If Version >= 5.08F Then firstPAGEnr = SMART_CONNECT_PAGE_508

      For COUNTER = 0 To 1
         PAGEdata = ""
         err = LOAD_TEXT_PAGE(firstPAGEnr - COUNTER, PAGEdata)
         ' On failure the error value is returned as text instead of file lines, so the result
         ' then does not start with "MCM".
         If err <> COMM_ERRORS.OK Then Return CStr(err)
         FILEstring = FILEstring & "MCM" & BYTEtoHEX16(COUNTER) & ":" & HEXofSTRING(PAGEdata, 2) & vbCrLf
      Next COUNTER

      Return FILEstring

   End Function

   'Writes an element page from a line of the file text
   Public Function createELEMENTPAGEfromFILESTRING(ByRef FILEstring As String) As COMM_ERRORS
      ' Characters 4 to 7 are the hex index after "MCM"; "MCM0001:..." gives 1.
      Dim PAGEnr As Integer = CInt(Val("&H" & Mid(FILEstring, 4, 4)))

      ' Indexes above 3 are refused; 0 and 1 match the lines written by
      ' createFILESTRINGfromELEMENTPAGE.
      If PAGEnr > 3 Then Return COMM_ERRORS.INVALID_ARGS

      Dim PAGEdata As String = ""
      Dim firstPAGEnr As Integer = SMART_CONNECT_PAGE_507
      If Version >= 5.08F Then firstPAGEnr = SMART_CONNECT_PAGE_508

      ' Text from character 9 on, after the colon, goes to HEXtoSTRING, which fills PAGEdata.
      HEXtoSTRING(Mid(FILEstring, 9), PAGEdata)
      ' The index is counted down from the top page: index 1 with the 5.08 layout gives 239 - 1 =
      ' 238.
      PAGEnr = firstPAGEnr - PAGEnr

      Return SAVE_TEXT_PAGE(PAGEnr, PAGEdata)

   End Function

   'Reads from Device
   Public Function getUNITelements(ByRef DATA_ARRAY As _DMXFace_CONTENT) As COMM_ERRORS
      ' Sends "OL" and parses the reply after removing the command echo. The first 32 characters
      ' are the bus name (Chr(0) and spaces trimmed). Every following pair of characters is a type
      ' letter and an element number.
      Dim err As COMM_ERRORS
      Dim ReceivedData As String = ""
      Dim COUNTER As Integer

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      DATA_ARRAY.INITIALIZE()
      DATA_ARRAY.BUSADDRESS = myBUSADDRESS

      'Read List
      err = myCOMM.SEND("OL", ReceivedData, 200, myBUSADDRESS)
      If err = COMM_ERRORS.OK Then
         REMOVE_CMD_REFLECT(ReceivedData)
         'error check
         If ReceivedData.Length < 32 Then Return COMM_ERRORS.Non_Expected_Data_Received

         'Get Name
         DATA_ARRAY.BUS_NAME = TRIM_SP(Mid(ReceivedData, 1, 32))
         ' From here on the reply holds only the element pairs.
         ReceivedData = Mid(ReceivedData, 33)

         'get Number of elements
         COUNTER = ReceivedData.Length / 2
         ' Length / 2 is rounded when stored in COUNTER, so 7 characters give 4 slots but only 3
         ' pairs are read. An empty rest keeps the array from INITIALIZE and still marks the data
         ' available.
         If COUNTER = 0 Then
            DATA_ARRAY.IS_AVAILABLE = True
            Return COMM_ERRORS.OK
         End If
         ReDim DATA_ARRAY.ELEMENT(COUNTER - 1)

         'Lese Elemente
         COUNTER = 0
         While Len(ReceivedData) > 1
            With DATA_ARRAY.ELEMENT(COUNTER)
               ' Each letter sets a type and a default display. "Q", "R" and any other letter set
               ' neither, leaving that slot's defaults, though its number is still stored.
               Select Case ReceivedData.Chars(0)
                  Case "S"
                     .ELEM_TYPE = _ELEMENT_TYPES.SCENE
                     .ELEM_DISP = _ELEMENT_DISPLAY.CALL_ELEMENT
                  Case "D"
                     .ELEM_TYPE = _ELEMENT_TYPES.DMX_CHANNEL
                     .ELEM_DISP = _ELEMENT_DISPLAY.FADER
                  Case "P"
                     .ELEM_TYPE = _ELEMENT_TYPES.PROGRAM
                     .ELEM_DISP = _ELEMENT_DISPLAY.CALL_ELEMENT
                  Case "O"
                     .ELEM_TYPE = _ELEMENT_TYPES.OUTPORT
                     .ELEM_DISP = _ELEMENT_DISPLAY.OFF_ON
                  Case "I"
                     .ELEM_TYPE = _ELEMENT_TYPES.INPORT
                     .ELEM_DISP = _ELEMENT_DISPLAY.DISPLAY_OFF_ON
                  Case "T"
                     .ELEM_TYPE = _ELEMENT_TYPES.TRIGGER
                     .ELEM_DISP = _ELEMENT_DISPLAY.CALL_ELEMENT
                  Case "Q" 'DMXfaceIIs program_Encoder_pushbutton
                  Case "R" 'DMXfaceIIs collectionTrigger
               End Select
               ' The element number is the character code of the pair's second character.
               .ELEM_NR = Asc(ReceivedData.Chars(1))
            End With

            ' Drops the pair just read.
            ReceivedData = Mid(ReceivedData, 3)
            COUNTER = COUNTER + 1
         End While

         DATA_ARRAY.IS_AVAILABLE = True

         Return COMM_ERRORS.OK
      Else
         Return err
      End If

   End Function

   'Get ELEMENT names
   Public Function getUNITelementnames(ByRef DATA_ARRAY As _DMXFace_CONTENT) As COMM_ERRORS
      ' Expects ELEMENT already filled, for example by getUNITelements. For each element it sends
      ' "O", a type letter, the number and "N", and stores the reply, with the command echo,
      ' Chr(0) and spaces removed, as the name. The first failure returns, keeping names already
      ' read.
      Dim ReceivedData As String = ""
      Dim err As COMM_ERRORS

      'Teilabschnitte lesen
      Dim i As Integer
      Dim CommandStr As String = ""

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      For i = 0 To DATA_ARRAY.ELEMENT.Count - 1
         With DATA_ARRAY.ELEMENT(i)
            Select Case .ELEM_TYPE
               Case _ELEMENT_TYPES.SCENE
                  CommandStr = "OS" & Chr(.ELEM_NR) & "N"   'scene
               Case _ELEMENT_TYPES.DMX_CHANNEL
                  CommandStr = "OD" & Chr(.ELEM_NR) & "N"  'DMX channel
               Case _ELEMENT_TYPES.PROGRAM
                  CommandStr = "OP" & Chr(.ELEM_NR) & "N"  'PROGRAM
               Case _ELEMENT_TYPES.OUTPORT
                  CommandStr = "OO" & Chr(.ELEM_NR) & "N"  'OUTPORT
               Case _ELEMENT_TYPES.INPORT
                  CommandStr = "OI" & Chr(.ELEM_NR) & "N"  'INPORT
               Case _ELEMENT_TYPES.TRIGGER
                  CommandStr = "OT" & Chr(.ELEM_NR) & "N"  'TRIGGER
               Case Else
                  ' Types without a name command are skipped and keep their current name.
                  Continue For                             'no name to read
            End Select

            'Name des Elements lesen
            err = myCOMM.SEND(CommandStr, ReceivedData, 100, myBUSADDRESS)

            If err = COMM_ERRORS.OK Then

               'REMOVE COMMAND fromREFLECTION
               REMOVE_CMD_REFLECT(ReceivedData)

               'name zuordnen
               .ELEM_NAME = TRIM_SP(ReceivedData)

            Else
               Return err
            End If
         End With
      Next

      Return COMM_ERRORS.OK

   End Function

   'calls Scene
   Public Function callSCENE(ByVal SCENEnumber As Integer) As COMM_ERRORS
      ' Sends "P" and the scene number, the same command callPROGRAM sends. Here numbers at or
      ' above BASEVALUES.FIRSTprogNR2 are refused.
      Dim CMD As String = ""
      Dim ReceivedData As String = ""

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index


      If SCENEnumber < BASEVALUES.FIRSTprogNR2 Then
         CMD = "P" & Chr(SCENEnumber)
         Return myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)
      Else
         Return COMM_ERRORS.Invalid_Scene_Number
      End If

   End Function

   'saves actual DMX values to a scene
   Public Function saveDMXtoSCENE(ByVal SCENEnumber As Integer) As COMM_ERRORS
      ' Sends "OS", the scene number and "S"; the bound is the scene count of
      ' smartCONNECT.DMXface, and the timeout argument is 200.
      Dim CMD As String = ""
      Dim ReceivedData As String = ""

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index


      If SCENEnumber < smartCONNECT.DMXface.SCENE.Count Then
         CMD = "OS" & Chr(SCENEnumber) & "S"
         Return myCOMM.SEND(CMD, ReceivedData, 200, myBUSADDRESS)
      Else
         Return COMM_ERRORS.Invalid_Scene_Number
      End If
   End Function

   'calls Program
   Public Function callPROGRAM(ByVal ProgramNumber As Integer) As COMM_ERRORS
      Dim CMD As String = ""
      Dim ReceivedData As String = ""
      ' ProgramNumber is translated by smartCONNECT.PGnumberTOCALL, and a result of 0 means no
      ' callable position.
      Dim NR As Integer

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      'get PROGRAMpos from Interface Number
      NR = smartCONNECT.PGnumberTOCALL(ProgramNumber)

      If NR = 0 Then Return COMM_ERRORS.Invalid_Program_Number

      CMD = "P" & Chr(NR)
      Return myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)

   End Function

   'Lesen von DMXBUSvalues
   Public Function getDMXCHANNEL(ByVal DMXchannelnumber As Integer, ByRef DMXvalue As Integer) As COMM_ERRORS
      ' The channel is sent as one character, hence the range 1 to 255. The value is STRtoBYTE of
      ' the reply at position 1, and DMXvalue is left unchanged on a send error.
      Dim ReceivedData As String = ""
      Dim err As COMM_ERRORS
      Dim CMD As String = ""

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index


      If Not DMXchannelnumber >= 1 Then
         Return COMM_ERRORS.Invalid_DMX_Channel_Number
      End If

      If Not DMXchannelnumber <= 255 Then
         Return COMM_ERRORS.Invalid_DMX_Channel_Number
      End If


      CMD = "OD" & Chr(DMXchannelnumber) & "R"

      err = myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)

      'send Command
      If err = COMM_ERRORS.OK Then
         DMXvalue = STRtoBYTE(ReceivedData, 1)
      End If

      getDMXCHANNEL = err

   End Function

   'Lesen von DMXBUSvalues (16..255)
   Public Function getDMXCHANNELset(ByVal DMXchannelnumber As Integer, ByRef DMXvalues As String) As COMM_ERRORS
      ' Sends the same "OD" read command as getDMXCHANNEL but returns the first 16 reply
      ' characters as a string.
      Dim ReceivedData As String = ""
      Dim err As COMM_ERRORS
      Dim CMD As String = ""

      If Information.IsNothing(myCOMM) Then Return CType(60, COMM_ERRORS)

      If Not DMXchannelnumber >= 1 Then
         Return COMM_ERRORS.Invalid_DMX_Channel_Number
      End If

      If Not DMXchannelnumber <= 255 Then
         Return COMM_ERRORS.Invalid_DMX_Channel_Number
      End If


      CMD = "OD" & Chr(DMXchannelnumber) & "R"

      err = myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)

      'send Command
      If err = COMM_ERRORS.OK Then
         'Füllwert auffüllen
         If Not Len(ReceivedData) < 16 Then
            ' A reply shorter than 16 characters leaves DMXvalues unchanged and is reported;
            ' longer replies are cut to 16.
            DMXvalues = Mid(ReceivedData, 1, 16)
         Else
            err = COMM_ERRORS.Non_Expected_Data_Received
         End If
      End If

      getDMXCHANNELset = err

   End Function

   'fills INPUTdata
   Public Function getINPORTvalue(ByVal Inportnumber As Integer, ByRef DIGITALstate As Boolean, ByRef ANALOGvalue As Integer) As COMM_ERRORS
      ' Inports 1 to 56. Any nonzero byte at reply position 1 means the digital state is on, and
      ' position 2 is the analog value. Both outputs are left unchanged on a send error.
      Dim CMD As String = ""
      Dim ReceivedData As String = ""
      Dim ERR As COMM_ERRORS

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      If Not Inportnumber >= 1 Then
         Return COMM_ERRORS.Invalid_Inport_Number
      End If

      If Not Inportnumber <= 56 Then
         Return COMM_ERRORS.Invalid_Inport_Number
      End If

      CMD = "OI" & Chr(Inportnumber) & "R"

      ERR = myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)

      'send Command
      If ERR = COMM_ERRORS.OK Then
         'Digitaler State
         If STRtoBYTE(ReceivedData, 1) > 0 Then
            DIGITALstate = True
         Else
            DIGITALstate = False
         End If
         'Analogvalue
         ANALOGvalue = STRtoBYTE(ReceivedData, 2)
      End If

      getINPORTvalue = ERR

   End Function

   'get Bus-System-name
   Public Function getSYSTEMname(ByRef SYSTEMname As String) As COMM_ERRORS
      ' "M" and Chr(0) ask for the name with a timeout argument of 60; the reply is trimmed before
      ' the echo is removed, and any error clears SYSTEMname.
      Dim CMD As String = ""
      Dim ReceivedData As String = ""
      Dim ERR As COMM_ERRORS

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      CMD = "M" & Chr(0)

      ERR = myCOMM.SEND(CMD, ReceivedData, 60, myBUSADDRESS)

      'Befehl senden
      If ERR = COMM_ERRORS.OK Then
         SYSTEMname = Trim(ReceivedData)
         REMOVE_CMD_REFLECT(SYSTEMname)
      Else
         SYSTEMname = ""
      End If
      getSYSTEMname = ERR
   End Function

   'set OUTPORT
   Public Function setOUTPORT(ByVal OUTPORTnumber As Integer, ByVal DIGITALvalue As Boolean) As COMM_ERRORS
      ' Outports 1 to 16 can be set, while getOUTPORTvalue accepts up to 24; the command starts
      ' with lower-case "Oo", unlike the "OO" read.
      Dim err As COMM_ERRORS
      Dim command As String = ""
      Dim ReceivedData As String = ""
      Dim DIGITALint As Integer

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      If Not OUTPORTnumber >= 1 Then
         Return COMM_ERRORS.Invalid_Outport_Number
      End If

      If Not OUTPORTnumber <= 16 Then
         Return COMM_ERRORS.Invalid_Outport_Number
      End If

      ' DIGITALint stays 0 for False, so the last command byte is Chr(0) or Chr(1).
      If DIGITALvalue Then DIGITALint = 1

      command = "Oo" & Chr(OUTPORTnumber) & Chr(DIGITALint)

      err = myCOMM.SEND(command, ReceivedData, 100, myBUSADDRESS)

      setOUTPORT = err

   End Function

   'get OUTPORT
   Public Function getOUTPORTvalue(ByVal OUTPORTnumber As Integer, ByRef DIGITALvalue As Boolean) As COMM_ERRORS
      Dim CMD As String = ""
      Dim ReceivedData As String = ""
      Dim ERR As COMM_ERRORS

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      If Not OUTPORTnumber >= 1 Then
         Return COMM_ERRORS.Invalid_Outport_Number
      End If

      If Not OUTPORTnumber <= 24 Then
         Return COMM_ERRORS.Invalid_Outport_Number
      End If

      CMD = "OO" & Chr(OUTPORTnumber) & "R"

      ERR = myCOMM.SEND(CMD, ReceivedData, 100, myBUSADDRESS)

      'send Command
      If ERR = COMM_ERRORS.OK Then
         'Digitaler State
         If STRtoBYTE(ReceivedData, 1) > 0 Then
            DIGITALvalue = True
         Else
            DIGITALvalue = False
         End If
      End If

      getOUTPORTvalue = ERR

   End Function

   ' Setzt TIMER auf aktuelle Systemzeit
   Public Function setDATETIMEtoALL() As COMM_ERRORS
      ' Sends "ZS" and seven bytes: second, minute, hour, weekday, day, month, two-digit year.
      ' Most fields are sent as packed decimal digits.
      Dim CMD As String = ""
      Dim ReceivedData As String = ""
      Dim timeSTRING As String = ""
      Dim WEEKDAYnr As Integer
      Dim NOWtime As Date = Date.Now                'one instant for every field

      If Information.IsNothing(myCOMM) Then Return COMM_ERRORS.Invalid_Index

      ' The decimal digits are read as hex: 45 minutes becomes "&H45", value 69, so each digit
      ' sits in one half of the byte.
      timeSTRING = Chr(Val("&H" & NOWtime.Second.ToString))
      timeSTRING = timeSTRING & Chr(Val("&H" & NOWtime.Minute.ToString))
      timeSTRING = timeSTRING & Chr(Val("&H" & NOWtime.Hour.ToString))
      WEEKDAYnr = NOWtime.DayOfWeek
      ' .NET counts Sunday as 0; it is sent as 7, Monday to Saturday as 1 to 6, and the weekday is
      ' sent as a plain number.
      If WEEKDAYnr = DayOfWeek.Sunday Then WEEKDAYnr = 7
      timeSTRING = timeSTRING & Chr(WEEKDAYnr)
      timeSTRING = timeSTRING & Chr(Val("&H" & NOWtime.Day))
      timeSTRING = timeSTRING & Chr(Val("&H" & NOWtime.Month))
      WEEKDAYnr = NOWtime.Year
      ' A four-digit year loses 2000 and is clamped at 0 before the same digit packing.
      If WEEKDAYnr > 99 Then WEEKDAYnr = WEEKDAYnr - 2000
      If WEEKDAYnr < 0 Then WEEKDAYnr = 0
      timeSTRING = timeSTRING & Chr(Val("&H" & WEEKDAYnr))

      CMD = "ZS" & timeSTRING

      ' Unlike the other calls this uses bus address 255 instead of myBUSADDRESS and a timeout
      ' argument of 0.
      Return myCOMM.SEND(CMD, ReceivedData, 0, 255)

   End Function

   ' 8 BIT BINARY to HEXstring
   Public Function BYTEtoHEX8(ByVal Indata As Byte) As String
      ' Pads to two hex digits: 10 gives "0A".
      Dim placeholder As String = ""
      placeholder = Hex(Indata)

      If Len(placeholder) < 2 Then placeholder = "0" & placeholder
      BYTEtoHEX8 = placeholder
   End Function

   ''' <summary>
   ''' Pads to at least four hex digits: 1 gives "0001"; values above FFFF keep all their digits.
   ''' </summary>
   Public Function BYTEtoHEX16(ByVal Indata As Integer) As String
      Dim placeholder As String = ""
      placeholder = Hex(Indata)

      Do While Len(placeholder) < 4
         placeholder = "0" & placeholder
      Loop

      BYTEtoHEX16 = placeholder

   End Function

   ' input to HEX PAIR String
   Public Function HEXofSTRING(ByVal BINARYdata As String, ByVal LENofHEX As Integer) As String
      ' Each character code becomes hex padded to LENofHEX digits: Chr(5) with 2 gives "05"; codes
      ' needing more digits are not cut.
      Dim utility As String = ""
      Dim ZAEHLER As Integer = 0

      Dim zv As String

      For ZAEHLER = 1 To Len(BINARYdata)
         zv = Hex(Asc(Mid(BINARYdata, ZAEHLER, 1)))
         While Len(zv) < LENofHEX
            zv = "0" & zv
         End While
         utility = utility & zv
      Next ZAEHLER

      Return utility

   End Function


   ' Convert a HEX string back To Binary data CHR
   Public Function STRINGofHEX(ByVal HEXSTRING As String, ByVal LENofHEX As Integer) As String
      ' Reverses HEXofSTRING by taking LENofHEX digits per character. "0A1" with 2 gives Chr(10),
      ' and the leftover "1" is ignored. LENofHEX must be at least 1, since 0 never shortens the
      ' text.
      Dim utility As String = ""
      Dim ZAEHLER As Integer = 0

      Do While Len(HEXSTRING) >= LENofHEX
         utility = utility & Chr(Val("&H" & Mid(HEXSTRING, 1, LENofHEX)))
         HEXSTRING = Mid(HEXSTRING, LENofHEX + 1)
      Loop

      Return utility

   End Function

   ' suche alle numerischen Zeichen und liefere daraus einen integerwert
   Private Function toINTEGER(ByVal INDATA As String, Optional ByVal ALLOWminus As Boolean = False) As Integer
      ' Keeps only digits, plus one minus sign when ALLOWminus is set and no digit came before it.
      ' "a-1b2" gives -12 with ALLOWminus and 12 without, "1-2" gives 12, and no digit gives 0.
      Dim utility As String = ""
      Dim ZAEHLER As Integer = 0
      Dim zv As Integer

      For ZAEHLER = 1 To Len(INDATA)
         zv = Asc(Mid(INDATA, ZAEHLER, 1))
         If (zv >= Asc("0")) And (zv <= Asc("9")) Then
            'nur die numerischen Zeichen
            utility = utility & Mid(INDATA, ZAEHLER, 1)
         ElseIf zv = Asc("-") Then
            'negative ANZEIGEWERTE Alloen
            If ALLOWminus Then
               'minuszeichen nur einmal
               If utility = "" Then
                  utility = utility & Mid(INDATA, ZAEHLER, 1)
               End If
            End If
         End If
      Next ZAEHLER

      If utility = "" Then
         Return 0
      Else
         Return CInt(utility)
      End If

   End Function


   ' fills up a string to a fixed length
   Private Function FILLUPCHAR(ByRef DATASTRING As String, ByVal FILLCHAR As String, ByVal finalLEN As Integer) As String
      ' Cuts to finalLEN and then appends FILLCHAR until long enough. "AB", "*", 4 gives "AB**",
      ' but a two-character FILLCHAR can overshoot ("A", "xy", 4 gives "Axyxy"). An empty FILLCHAR
      ' never ends the loop when padding is needed.
      Dim returnSTRING As String
      returnSTRING = Mid(DATASTRING, 1, finalLEN)
      While Len(returnSTRING) < finalLEN
         returnSTRING = returnSTRING & FILLCHAR
      End While

      Return returnSTRING
   End Function

   ' REMOVES zero and BLANK characters
   Private Function TRIM_SP(ByVal INDATA As String) As String

      ' Chr(0) is removed before the spaces are trimmed: "AB " followed by two Chr(0) gives "AB".
      INDATA = Replace(INDATA, Chr(0), "")
      INDATA = Trim(INDATA)

      TRIM_SP = INDATA

   End Function

   ' Löscht ARRAY
   Public Sub ARRAYclear(ByRef destARRAY() As Integer)
      ' ReDim without Preserve puts a new zeroed array of the same length into the caller's
      ' variable; other references to the old array keep its values.
      Dim BUFFERlength As Integer
      BUFFERlength = destARRAY.Length
      ReDim destARRAY(0 To BUFFERlength - 1)
   End Sub


   ' OVERLOAD 1
   Public Sub ARRAYfromSTRING(ByRef sourceSTRINGDATA As String, ByRef destARRAY() As Integer, ByVal sourcePOSindex As Integer, Optional ByVal nrOFbytes As Integer = -1)
      ' Copies character codes from sourcePOSindex on into destARRAY from index 0. The count is
      ' the array length or nrOFbytes if smaller, stopping at the string end and leaving later
      ' slots unchanged. "ABC" at position 1 writes 66 and 67.
      Dim ZAEHLER As Integer
      Dim BUFFERlength As Integer

      'get ressources laenge
      BUFFERlength = destARRAY.Length
      If nrOFbytes > -1 Then
         If nrOFbytes < BUFFERlength Then
            BUFFERlength = nrOFbytes
         End If
      End If

      'get ressources
      For ZAEHLER = 0 To BUFFERlength - 1
         If ZAEHLER + sourcePOSindex >= sourceSTRINGDATA.Length Then
            Exit Sub
         End If
         destARRAY(ZAEHLER) = Asc(sourceSTRINGDATA.Chars(ZAEHLER + sourcePOSindex))
      Next ZAEHLER

   End Sub

   ' fills an Array from HEXstring (MINLENGTh optional)
   Public Sub ARRAYfromHEXstring(ByRef sourceHEXstring As String, ByRef destARRAY() As Integer, Optional ByVal minimaleARRAYlänge As Integer = -1)
      ' Builds a new array of the larger of the hex pair count and the minimum length, parsing
      ' each pair with CByte. Slots beyond the text stay 0, and an odd last digit is ignored:
      ' "0A1" with minimum 3 gives 10, 0, 0.
      Dim ZAEHLER As Integer
      Dim BUFFERlength As Integer
      Dim HEXindex As Integer

      'check minimalen laenge
      BUFFERlength = sourceHEXstring.Length >> 1
      If minimaleARRAYlänge > 0 Then
         If minimaleARRAYlänge > BUFFERlength Then
            BUFFERlength = minimaleARRAYlänge
         End If
      End If
      ReDim destARRAY(0 To BUFFERlength - 1)

      'get ressources

      HEXindex = 1
      For ZAEHLER = 0 To destARRAY.Length - 1

         If sourceHEXstring.Length > HEXindex Then
            destARRAY(ZAEHLER) = CByte("&H" & Mid(sourceHEXstring, HEXindex, 2))
         End If

         HEXindex = HEXindex + 2
      Next ZAEHLER

   End Sub

   ' OVERLOAD 1 Function
   Public Function ARRAYtoHEXstring(ByVal sourceARRAY() As Integer) As String
      ' Two hex digits per value; values above 255 produce more digits, shifting later pairs.
      Dim Zaehler As Integer
      Dim utilityHEX As String = ""
      Dim returnHEX As String = ""

      For Zaehler = 0 To sourceARRAY.Length - 1
         utilityHEX = Hex(sourceARRAY(Zaehler))
         If utilityHEX.Length = 1 Then
            utilityHEX = "0" & utilityHEX
         End If
         returnHEX = returnHEX & utilityHEX
      Next Zaehler

      Return returnHEX
   End Function

   ' OVERLOAD 1 SUB
   Public Sub ARRAYtoHEXstring(ByRef sourceARRAY() As Integer, ByRef destHEXstring As String)
      ' Same output as the function form, written into destHEXstring after clearing it.
      Dim Zaehler As Integer
      Dim utilityHEX As String = ""

      destHEXstring = ""

      For Zaehler = 0 To sourceARRAY.Length - 1
         utilityHEX = Hex(sourceARRAY(Zaehler))
         If utilityHEX.Length = 1 Then
            utilityHEX = "0" & utilityHEX
         End If
         destHEXstring = destHEXstring & utilityHEX
      Next Zaehler

   End Sub

   ' OVERLOAD 1 Function
   Public Function ARRAYtoSTRING(ByRef sourceARRAY() As Integer, ByVal sourceSTARTindex As Integer, Optional ByVal nrOFbytes As Integer = -1) As String
      ' A count of -1 means the whole array length counted from the start index, so the loop stops
      ' at the array end. An array of 5 from index 2 gives 3 characters.
      Dim destSTRING As String = ""
      Dim Zaehler As Integer

      'check
      If nrOFbytes = -1 Then nrOFbytes = sourceARRAY.Length

      'from source ARRAY to destination string
      For Zaehler = sourceSTARTindex To sourceSTARTindex + nrOFbytes - 1
         If Zaehler > sourceARRAY.Length - 1 Then
            Exit For
         End If
         destSTRING = destSTRING & Chr(sourceARRAY(Zaehler))
      Next Zaehler

      Return destSTRING

   End Function

   ' OVERLOAD 1  SUB version
   Public Sub ARRAYtoSTRING(ByRef sourceARRAY() As Integer, ByRef destSTRING As String, ByVal DATAstartINDEX As Integer, Optional ByVal nrOFbytes As Integer = -1)
      ' Same as the function form, with the result in destSTRING, which is cleared first.
      Dim Zaehler As Integer

      destSTRING = ""
      'check
      If nrOFbytes = -1 Then nrOFbytes = sourceARRAY.Length

      'from source ARRAY to destination string
      For Zaehler = DATAstartINDEX To DATAstartINDEX + nrOFbytes - 1
         If Zaehler > sourceARRAY.Length - 1 Then
            Exit Sub
         End If
         destSTRING = destSTRING & Chr(sourceARRAY(Zaehler))
      Next Zaehler

   End Sub

   Public Sub copyARRAYdata(ByVal sourceARRAY() As Integer, ByVal destARRAY() As Integer, ByVal sourceSTARTpositionIDX As Integer,
                                   ByVal writePOSindex As Integer, Optional ByVal nrOFbytes As Integer = -1)

      ' The arrays are passed ByVal, but only the reference is copied, so Array.Copy writes into
      ' the caller's destination array. Destination length 10 with writePOSindex 3 copies 7, or 4
      ' when nrOFbytes is 4.
      Dim BUFFERlength As Integer

      'get ressources laenge
      BUFFERlength = destARRAY.Length
      ' The count is the room from writePOSindex to the end of the destination, lowered to
      ' nrOFbytes when that is positive; Array.Copy throws if the source is too short for it.
      BUFFERlength -= writePOSindex
      If nrOFbytes > 0 Then
         If nrOFbytes < BUFFERlength Then
            BUFFERlength = nrOFbytes
         End If
      End If

      Array.Copy(sourceARRAY, sourceSTARTpositionIDX, destARRAY, writePOSindex, BUFFERlength)

   End Sub

   ' edit Array From other Array
   Public Sub ARRAYPARTtoARRAY(ByRef sourceARRAY() As Integer, ByRef destARRAY() As Integer, Optional ByVal sourceSTARTindex As Integer = 0)
      ' Zeroes the whole destination, then copies destination-length values from sourceSTARTindex.
      ' A source of 5 from index 3 into 4 slots gives source(3), source(4), 0, 0. A start beyond
      ' the source leaves all zeros.
      Dim zaehler_d As Integer
      Dim zaehler_s As Integer

      For zaehler_s = 0 To destARRAY.Length - 1
         destARRAY(zaehler_s) = 0
      Next zaehler_s

      If sourceSTARTindex < sourceARRAY.Length Then
         zaehler_d = 0
         For zaehler_s = sourceSTARTindex To sourceSTARTindex + destARRAY.Length - 1
            If zaehler_s < sourceARRAY.Length Then
               'Transfer
               destARRAY(zaehler_d) = sourceARRAY(zaehler_s)
               zaehler_d = zaehler_d + 1
            Else
               Exit Sub
            End If
         Next zaehler_s
      End If
   End Sub


   ' Convert a string message to a HEX data String
   Public Sub STRINGtoHEX(ByRef INstring As String, ByRef OUThex As String, Optional ByVal ANFÜGEN As Boolean = False)
      ' Two hex digits per character, like HEXofSTRING with 2; OUThex is cleared unless ANFÜGEN is
      ' True, in which case the digits are appended.
      Dim utility As String = ""
      Dim ZAEHLER As Integer = 0

      If Not ANFÜGEN Then OUThex = ""

      For ZAEHLER = 0 To INstring.Length - 1
         utility = Hex(Asc(INstring.Chars(ZAEHLER)))
         If utility.Length = 1 Then
            utility = "0" & utility
         End If
         OUThex = OUThex & utility
      Next ZAEHLER


   End Sub

End Class
