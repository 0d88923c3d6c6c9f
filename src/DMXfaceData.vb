Imports System.Xml.Serialization
Imports Microsoft.VisualBasic


''' <summary>
''' The main structure of the 'Scene'.
''' </summary>
Public Structure _SCENE_DATA
    Public TEXT As String
    ''' <summary>
    ''' the number of Channels contained in that scene.
    ''' </summary>
    Public NRofCHANNELS As Integer
    ''' <summary>
    ''' The Values of the Channels
    ''' </summary>
    Public CHANNELvalue() As Integer
    ''' <summary>
    ''' special flags on channels
    '''   bit_0 = dissolve
    '''   bit_1 = dissolve_LED
    ''' </summary>
    Public CHANNELflag() As Integer
    ''' <summary>
    ''' the time in ms for scene trasition 'fade time'
    ''' </summary>
    Public FADEtime As Integer
    ''' <summary>
    ''' Masking bits for controlling the PO ports
    ''' </summary>
    Public OUTPORTmask As UInteger
    ''' <summary>
    ''' the bits of a potential scene change
    ''' </summary>
    Public OUTPORTvalue As UInteger
    ''' <summary>
    ''' Time in ms how long a scene call is HELD in the scene program memory
    ''' </summary>
    Public TIMERholdtime As Integer
    ''' <summary>
    ''' In ms. The time this scene waits until starting the execution of THIS scene
    ''' </summary>
    Public TIMERnextcall As Integer
    ''' <summary>
    ''' Option from scene call how to handle the origin scene from which it is calls this scene
    ''' 0: do nothing
    ''' 1: go back on exit this scene
    ''' 2: overwrite this scene
    ''' 3: jump to a given scene
    ''' </summary>
    Public TIMERaction As Integer
    ''' <summary>
    ''' Contains the WAV file number to be called with this scene. 
    ''' ZERO is no Audio call
    ''' 1..999 is the shown WAV file in the audio Pooll
    ''' </summary>
    Public TIMERnumber As Integer
    Public AUDIOtrigger As Integer
    '''<summary>
    '''Enables  control of more than 8 PO's
    '''8: 9th PO, 9: 10th PO and so on
    '''</summary>
    Public OUTPORT2_mask As Integer
    Public OUTPORT2_value As Integer
    '''<summary>
    ''' flags for configuring the scene calls bit by bit
    '''=1: scene call string
    '''=2: BIT5=dimm speed (here DISABLED by bit15)
    '''=4: BIT4=response time
    '''=12: bit4, bit5
    '''=16: bit6=black out during dimming up (ON DIMMER_NO)
    '''=32: flag128: Predefine Variables to the dimmer (action_mode)
    ''' 0: nothing
    ''' =1: dimming to Faders
    ''' 2: follow the SCENE time base
    ''' =3: freeze at changeing the Scnene
    ''' =4: youngest dimmer is faded to OFF without changing any other values
    ''' =5: oldest dimmer is faded to OFF without changing any other values
    ''' 6: fade ALL dimmers without changeing any other values
    ''' -----------------------------------------------------------------------
    '''=64: individual effect speed without dimming
    '''=128: bit7= use on all scenes
    '''</summary>
    Public BIG_SCENE_FLAGS As Integer
    ''' <summary>
    ''' not used till now. 
    ''' </summary>
    Public RESERVED() As Integer
    Public IRsequence As Integer   'this starts a IR sequence with a scene call
    'timer control
    '''<summary>
    ''' 0=absolute time to a given SCENE
    ''' 1=timer operation
    '''</summary>
    Public TIMER_CTRL As Integer  'absolute? 0=absolute time to a given SCENE; 1=timer operation
    Public TIMER_RUNS As Integer  'number of repeats of this timer
    Public TIMER_CALLS() As Integer
    Public TIMER_CALLS_LEN As Integer

    ''' <summary>
    ''' Must run before Clear, CLEAR_CALLS or CLEAR_TIMER, because those index arrays created here.
    ''' Assigning this structure to another variable copies only the array references, so both
    ''' copies share CHANNELvalue, CHANNELflag and TIMER_CALLS.
    ''' </summary>
    Public Sub Initialize(ByVal CHANNELS As Integer)
        ' TIMER_CALLS always gets 20 entries, and RESERVED gets 12 (0..11).
        TIMER_CALLS_LEN = 20
        'intialisieren
        NRofCHANNELS = CHANNELS
        ReDim CHANNELvalue(CHANNELS - 1)
        ReDim CHANNELflag(CHANNELS - 1)
        ReDim TIMER_CALLS(TIMER_CALLS_LEN - 1)
        TEXT = ""
        FADEtime = 0
        OUTPORTmask = 0
        OUTPORTvalue = 0
        TIMERholdtime = &HFFFF
        TIMERnextcall = 0
        TIMERaction = 0
        TIMERnumber = 0   'no sound
        AUDIOtrigger = 0
        OUTPORT2_mask = 0
        OUTPORT2_value = 0
        BIG_SCENE_FLAGS = 0
        ReDim RESERVED(11)
        IRsequence = 0
        TIMER_CTRL = 0
        TIMER_RUNS = 1

    End Sub
    ''' <summary>
    ''' Resets the values but keeps the array sizes and TEXT. It loops over NRofCHANNELS, so that
    ''' count must match the CHANNELvalue length.
    ''' </summary>
    Public Sub Clear()
        Dim i As Integer
        For i = 0 To NRofCHANNELS - 1 'map PlayBack values
            CHANNELvalue(i) = 0
            CHANNELflag(i) = 0
        Next
        OUTPORTmask = 0
        OUTPORTvalue = 0
        FADEtime = 0
        TIMERholdtime = &HFFFF
        TIMERnextcall = 0
        TIMERaction = 0
        TIMERnumber = 0
        AUDIOtrigger = 0
        OUTPORT2_value = 0
        OUTPORT2_mask = 0
        BIG_SCENE_FLAGS = 0
        ReDim RESERVED(11)
        IRsequence = 0
        TIMER_CTRL = 0  'absolute? 0=absolute time to a given SCENE; 1=timer operation
        TIMER_RUNS = 1
        For i = 0 To TIMER_CALLS.Count - 1
            TIMER_CALLS(i) = 0
        Next
    End Sub
    Public Sub CLEAR_CALLS()
        Dim i As Integer
        For i = 0 To TIMER_CALLS.Count - 1
            TIMER_CALLS(i) = 0
        Next

    End Sub
    ''' <summary>
    ''' Resets only the timer and audio fields and TIMER_CALLS. Channels and ports are kept.
    ''' </summary>
    Public Sub CLEAR_TIMER()
        TIMERholdtime = &HFFFF
        TIMERnextcall = 0
        TIMERaction = 0
        TIMERnumber = 0
        AUDIOtrigger = 0
        TIMER_CTRL = 0  'absolute? 0=absolute time to a given SCENE; 1=timer operation
        TIMER_RUNS = 1
        Dim i As Integer
        For i = 0 To TIMER_CALLS.Count - 1
            TIMER_CALLS(i) = 0
        Next
    End Sub
    Public Sub setOUTPORTbyNUMBER(ByVal VALUEonOFF As Integer, ByVal PORTNUMBER As Integer)
        If PORTNUMBER < 8 Then
            ' Ports 0..7 use OUTPORTmask and OUTPORTvalue. Higher ports use OUTPORT2 with the
            ' number reduced by 8, so port 10 is bit 2 (value 4). Setting a port also sets its
            ' mask bit. Any nonzero VALUEonOFF means on.
            OUTPORTmask = OUTPORTmask Or 2 ^ PORTNUMBER
            If VALUEonOFF Then
                OUTPORTvalue = OUTPORTvalue Or (2 ^ PORTNUMBER)
            Else
                ' The And with 255 minus the bit also clears every bit above bit 7.
                OUTPORTvalue = OUTPORTvalue And (255 - 2 ^ PORTNUMBER)
            End If
        Else
            PORTNUMBER -= 8
            OUTPORT2_mask = OUTPORT2_mask Or 2 ^ PORTNUMBER
            If VALUEonOFF Then
                OUTPORT2_value = OUTPORT2_value Or (2 ^ PORTNUMBER)
            Else
                OUTPORT2_value = OUTPORT2_value And (255 - 2 ^ PORTNUMBER)
            End If
        End If
    End Sub
    Public Sub clearOUTPORTMASKbyNUMBER(ByVal PORTNUMBER As Integer)
        If PORTNUMBER < 8 Then
            ' Only the mask bit is cleared. The value bit stays as it was.
            OUTPORTmask = OUTPORTmask And (255 - 2 ^ PORTNUMBER)
        Else
            PORTNUMBER -= 8
            OUTPORT2_mask = OUTPORT2_mask And (255 - 2 ^ PORTNUMBER)
        End If
    End Sub
    ''' <summary>
    ''' Returns 1 if the port bit is set, otherwise 0. Ports from 8 up are read from OUTPORT2_value.
    ''' </summary>
    Public Function getOUTPORTbyNUMBER(ByVal PORTNUMBER As Integer) As Integer
        If PORTNUMBER < 8 Then
            If OUTPORTvalue And (2 ^ PORTNUMBER) Then
                Return 1
            Else
                Return 0
            End If
        Else
            PORTNUMBER -= 8
            If OUTPORT2_value And (2 ^ PORTNUMBER) Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
    Public Function getOUTPORTMASKbyNUMBER(ByVal PORTNUMBER As Integer) As Integer
        If PORTNUMBER < 8 Then
            If OUTPORTmask And (2 ^ PORTNUMBER) Then
                Return 1
            Else
                Return 0
            End If
        Else
            PORTNUMBER -= 8
            If OUTPORT2_mask And (2 ^ PORTNUMBER) Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
End Structure

''' <summary>
''' Structure for the RightProtKontrols: Inputs and Outputs and 
''' the functionType
''' </summary>
Public Structure _PORT
    Public TEXT As String
    Public DIGITAL As Integer
    Public ANALOG As Integer
    Public PLUGIN As clsKONVERSIONS_TABELLE
    Public Sub INITIALIZE()
        TEXT = ""
        DIGITAL = 0
        ANALOG = 0
        PLUGIN = Nothing
    End Sub
End Structure


''' <summary>
''' Structure for the main program descriptor
''' </summary>
Public Structure _PROGRAM_DATA
    Public TEXT As String
    Public hasCHANGED As Boolean
    ''' <summary>
    ''' the aray of commands stored in the program memory
    ''' </summary>
    Public LINE() As _PROGRAM_LINE
    ''' <summary>
    ''' Each line is sized for BYTESperLINE bytes.
    ''' </summary>
    Public Sub Initialize(ByVal NRofLINES As Integer, ByVal BYTESperLINE As Integer)
        ReDim LINE(NRofLINES - 1)
        Dim i As Integer
        For i = 0 To NRofLINES - 1
            LINE(i).Initialize(BYTESperLINE)
        Next
        TEXT = ""
        hasCHANGED = False
    End Sub
    ''' <summary>
    ''' Requires Initialize first. The line count, TEXT and hasCHANGED are left unchanged.
    ''' </summary>
    Public Sub CLEAR()
        'clear a Program
        Dim NRofLINES As Integer = LINE.Count - 1
        Dim LZeile As Integer
        'fill line by line
        For LZeile = 0 To NRofLINES
            'clear each line in an program by filling with zero's
            LINE(LZeile).OPcode = 0
            LINE(LZeile).AndExit = 0
            LINE(LZeile).COMPILE_RESULT = ""
            Dim nrofbytes As Integer = LINE(LZeile).OPoption.Count - 1
            Dim nrb As Integer
            For nrb = 0 To nrofbytes
                LINE(LZeile).OPoption(nrb) = 0
            Next
        Next
    End Sub
End Structure


''' <summary>
''' Structure for a program LINE
''' </summary>
Public Structure _PROGRAM_LINE
    Public COMPILE_RESULT As String    'Text showing the result of a compile operation
    Public OPcode As Byte
    Public OPoption() As Byte
    Public AndExit As Byte  'The Line also exits the program
    Public Sub Initialize(Optional ByVal OPcodeSIZE As Integer = 4)
        ' OPoption gets OPcodeSIZE-1 bytes, so OPcode plus OPoption make OPcodeSIZE bytes. The
        ' default of 4 gives OPoption(0..2).
        ReDim OPoption(OPcodeSIZE - 2)
        AndExit = 0
        OPcode = 0
        COMPILE_RESULT = ""
    End Sub
End Structure

''' <summary>
''' Controling an DMX Interface via USB using the PC
''' </summary>
Public Class _DMXFace_CONTENT
    ''' <summary>
    ''' Indicator for the need reload a DMX adapter into the system
    ''' </summary>
    Public Property RELOADcontent As Boolean
    ''' <summary>
    ''' This DMX adpater contains already ELEMENTS
    ''' </summary>
    Public Property CONTENTloaded As Boolean
    ''' <summary>
    ''' The absolut address of the controlboard which actually controls this adapter
    ''' </summary>
    Public Property BUSADDRESS As Integer

    Public Property IS_AVAILABLE As Boolean
    Public Property BUS_NAME As String


    ''' <summary>
    ''' holds the array of DMX Interface examples
    ''' </summary>
    Public ELEMENT() As _ELEMENT_DESC

    Public Sub New()
        INITIALIZE()
    End Sub
    Public Sub INITIALIZE()
        RELOADcontent = False
        CONTENTloaded = False
        ' A BUSADDRESS of -1 is the state after INITIALIZE, before any board is assigned.
        BUSADDRESS = -1
        BUS_NAME = ""
        IS_AVAILABLE = False
        ' ELEMENT becomes a zero-length array rather than Nothing.
        ReDim ELEMENT(-1)
    End Sub

End Class


''' <summary>
''' class for storing all data which should go out of the System by executing a scene call
''' </summary>
Public Class _DATASEND
    Property IO_UPTODATE As Boolean     'when any IO has to be updated to this PORT

    Property lastUSEDdmx As Integer
    'put here the complete list of all data to be sent out to all DMXfaces
    Public SCENEcalls() As Integer
    Public DMXchannel() As Integer
    Public DMXvalue() As Integer
    Public OUTPORTnr() As Integer
    Public OUTPORTvalue() As Integer
    Public TRIGGERcalls() As Integer

    Public Sub New()
        INITIALIZE()
    End Sub
    ''' <summary>
    ''' Lists start as zero-length arrays, not Nothing, so the Length and Count loops work before
    ''' anything is added.
    ''' </summary>
    Public Sub INITIALIZE()
        IO_UPTODATE = False    'when any IO has to be updated to this PORT
        ReDim SCENEcalls(-1)
        ReDim DMXchannel(-1)
        ReDim DMXvalue(-1)
        ReDim OUTPORTnr(-1)
        ReDim OUTPORTvalue(-1)
        ReDim TRIGGERcalls(-1)
        lastUSEDdmx = 0
    End Sub
    Public Sub addOUTPORTS(ByVal OUTPORTS() As Integer, ByVal WERT As Integer)
        ' A port value is only ever 0 or 1. Values out of range are clamped, not rejected.
        If WERT > 1 Then WERT = 1
        If WERT < 0 Then WERT = 0
        Dim i As Integer = 0, element As Integer
        Dim gefunden As Boolean
        For Each element In OUTPORTS
            ' Callers pass one-based port numbers, but the list stores them zero-based.
            element -= 1
            gefunden = False
            ' If a port is already pending, its value is overwritten, so the last call wins. New
            ' ports are appended in the order they first arrive.
            For i = 0 To OUTPORTnr.Length - 1
                If element = OUTPORTnr(i) Then
                    OUTPORTvalue(i) = WERT
                    gefunden = True
                    Exit For
                End If
            Next
            If Not gefunden Then
                Dim len As Integer = OUTPORTnr.Length
                ReDim Preserve OUTPORTnr(len), OUTPORTvalue(len)
                OUTPORTnr(len) = element
                OUTPORTvalue(len) = WERT
            End If
        Next
    End Sub

    Public Sub addOUTPORT(ByVal OUTPORT As Integer, ByVal WERT As Integer)
        OUTPORT -= 1
        If WERT > 1 Then WERT = 1
        If WERT < 0 Then WERT = 0
        Dim i As Integer = 0
        'search the out str
        For i = 0 To OUTPORTnr.Length - 1
            If OUTPORT = OUTPORTnr(i) Then
                OUTPORTvalue(i) = WERT
                Exit Sub
            End If
        Next
        'extend the list
        Dim len As Integer = OUTPORTnr.Length
        ReDim Preserve OUTPORTnr(len), OUTPORTvalue(len)
        OUTPORTnr(len) = OUTPORT
        OUTPORTvalue(len) = WERT
    End Sub
    ''' <summary>
    ''' The command is "v" followed by a port byte and a value byte for each pending port.
    ''' Zero-based port 2 switched on gives "v", Chr(2), Chr(1). The pending list is emptied
    ''' afterwards, so each change is sent once. On False, OUTSTRING is left untouched.
    ''' </summary>
    Public Function getOUTPORTsendDATA(ByRef OUTSTRING As String) As Boolean
        If OUTPORTnr.Count = 0 Then Return False
        OUTSTRING = "v"
        Dim i As Integer = 0
        For i = 0 To OUTPORTnr.Count - 1
            OUTSTRING = OUTSTRING _
                    & Chr(OUTPORTnr(i)) _
                    & Chr(OUTPORTvalue(i))
        Next
        ReDim OUTPORTnr(-1), OUTPORTvalue(-1)
        Return True
    End Function
    Public Sub resetOUTPRORTS()
        ReDim OUTPORTnr(-1), OUTPORTvalue(-1)
    End Sub
    Public Sub addDMXOUT(ByRef destCHANNEL() As Integer, ByVal WERT As Integer)
        ' DMX values are clamped to 0..255.
        If WERT > 255 Then WERT = 255
        If WERT < 0 Then WERT = 0
        Dim i As Integer = 0, element As Integer, gefunden As Boolean
        For Each element In destCHANNEL
            ' Callers pass one-based channels. They are stored zero-based, and duplicates
            ' overwrite the earlier value.
            element -= 1
            gefunden = False
            For i = 0 To DMXchannel.Length - 1
                If element = DMXchannel(i) Then
                    DMXvalue(i) = WERT
                    gefunden = True
                    Exit For
                End If
            Next
            If Not gefunden Then
                Dim len As Integer = DMXchannel.Length
                ReDim Preserve DMXchannel(len), DMXvalue(len)
                DMXchannel(len) = element
                DMXvalue(len) = WERT
            End If
        Next
    End Sub

    Public Sub addDMXOUTchannel(ByVal destCHANNEL As Integer, ByVal WERT As Integer)
        destCHANNEL -= 1 ' first channel has number "1" but must be "0"
        If WERT > 255 Then WERT = 255
        If WERT < 0 Then WERT = 0
        Dim i As Integer = 0
        Dim gefunden As Boolean = False
        For i = 0 To DMXchannel.Length - 1
            If destCHANNEL = DMXchannel(i) Then
                DMXvalue(i) = WERT
                gefunden = True
                Exit For
            End If
        Next
        If Not gefunden Then
            Dim len As Integer = DMXchannel.Length
            ReDim Preserve DMXchannel(len), DMXvalue(len)
            DMXchannel(len) = destCHANNEL
            DMXvalue(len) = WERT
        End If
    End Sub

    Public Function getDMXsendDATA(ByRef OUTSTRING As String) As Boolean

        If DMXchannel.Count = 0 Then Return False
        ' The non-PRO command is "K" followed by one byte of the zero-based channel and one value
        ' byte. The PRO command is "U", Chr(2), then the one-based channel as high and low byte
        ' and one value byte. The list is cleared once the string is built.
        If smartCONNECT.DMXface.DMX_PRO_EDITION = False Then
            'not PRO
            OUTSTRING = "K"
            Dim i As Integer = 0
            For i = 0 To DMXchannel.Count - 1
                OUTSTRING = OUTSTRING _
                        & Chr(DMXchannel(i) And 255) _
                        & Chr(DMXvalue(i))
            Next
        Else
            'DMX_512_PRO
            OUTSTRING = "U" + Chr(2)
            Dim i As Integer = 0, channelvalue As Integer
            For i = 0 To DMXchannel.Count - 1
                ' This turns the stored zero-based channel back into the one-based number. Stored
                ' 299 is sent as 300, which is Chr(1) and Chr(44).
                channelvalue = DMXchannel(i) + 1
                OUTSTRING = OUTSTRING _
                        + Chr(channelvalue >> 8) _
                        + Chr(channelvalue And 255) _
                        + Chr(DMXvalue(i))
            Next
        End If
        ReDim DMXchannel(-1), DMXvalue(-1)
        Return True
    End Function
    Public Sub resetDMXOUT()
        ReDim DMXchannel(-1), DMXvalue(-1)
    End Sub

    'SCENES are stored with nr 0..99 in the eeprom but share memory in smartcontrol
    'with nr 224..323
    Public Sub addSZENES(ByRef SZENEnr() As Integer)
        Dim i As Integer = 0, element As Integer, gefunden As Boolean
        ' Scene numbers are stored as given, with no shift. Duplicates are ignored.
        For Each element In SZENEnr
            gefunden = False
            For i = 0 To SCENEcalls.Length - 1
                If element = SCENEcalls(i) Then
                    gefunden = True
                    Exit For
                End If
            Next
            If Not gefunden Then
                Dim len As Integer = SCENEcalls.Length
                ReDim Preserve SCENEcalls(len)
                SCENEcalls(len) = element
            End If
        Next
    End Sub

    Public Sub addSZENE(ByRef SZENEnr As Integer)
        Dim i As Integer = 0
        For i = 0 To SCENEcalls.Length - 1
            If SZENEnr = SCENEcalls(i) Then
                Exit Sub
            End If
        Next

        Dim len As Integer = SCENEcalls.Length
        ReDim Preserve SCENEcalls(len)
        SCENEcalls(len) = SZENEnr

    End Sub

    Public Sub addPROGRAMS(ByRef PROGnr() As Integer)

        Dim i As Integer = 0, element As Integer, realnummer As Integer, gefunden As Boolean
        For Each element In PROGnr
            ' Program numbers start at 1 and are mapped into the shared range by PGnumberTOCALL.
            ' Program 1 becomes 224, program 5 becomes 228 and program 32 becomes 199.
            realnummer = PGnumberTOCALL(element)
            gefunden = False
            For i = 0 To SCENEcalls.Length - 1
                If realnummer = SCENEcalls(i) Then
                    gefunden = True
                    Exit For
                End If
            Next
            If Not gefunden Then
                Dim len As Integer = SCENEcalls.Length

                ReDim Preserve SCENEcalls(len)
                SCENEcalls(len) = realnummer

            End If
        Next
    End Sub

    Public Sub addPROGRAM(ByRef PROGnr As Integer)
        ' Uses the same mapping as addPROGRAMS, so program 1 becomes 224.
        Dim i As Integer = 0, realnummer As Integer = PGnumberTOCALL(PROGnr)
        For i = 0 To SCENEcalls.Length - 1
            If realnummer = SCENEcalls(i) Then
                Exit Sub
            End If
        Next

        Dim len As Integer = SCENEcalls.Length

        ReDim Preserve SCENEcalls(len)
        SCENEcalls(len) = realnummer
    End Sub

    Public Sub resetSZENES()
        ReDim SCENEcalls(-1)
    End Sub

    ''' <summary>
    ''' The command is "P" with one byte per queued scene or program number. The list is emptied
    ''' after the string is built.
    ''' </summary>
    Public Function getSZENEsendDATA(ByRef OUTSTRING As String) As Boolean
        If SCENEcalls.Count = 0 Then Return False
        OUTSTRING = "P"
        Dim i As Integer = 0
        For i = 0 To SCENEcalls.Count - 1
            OUTSTRING = OUTSTRING _
                    & Chr(SCENEcalls(i))
        Next
        ReDim SCENEcalls(-1)
        Return True
    End Function

    Public Sub addTRIGGER(ByVal TRIGGERnr As Integer)
        Dim i As Integer = 0
        ' Triggers are one-based for callers and stored zero-based. Duplicates are ignored.
        TRIGGERnr -= 1
        For i = 0 To TRIGGERcalls.Length - 1
            If TRIGGERnr = TRIGGERcalls(i) Then
                Exit Sub
            End If
        Next
        Dim len As Integer = TRIGGERcalls.Length

        ReDim Preserve TRIGGERcalls(len)
        TRIGGERcalls(len) = TRIGGERnr
    End Sub

    Public Sub resetTRIGGERS()
        ReDim TRIGGERcalls(-1)
    End Sub

    ''' <summary>
    ''' The trigger command starts with Chr(22), followed by one byte per trigger. The list is
    ''' emptied afterwards.
    ''' </summary>
    Public Function getTRIGGERsendDATA(ByRef OUTSTRING As String) As Boolean
        If TRIGGERcalls.Count = 0 Then Return False
        OUTSTRING = Chr(22)
        Dim i As Integer = 0
        For i = 0 To TRIGGERcalls.Count - 1
            OUTSTRING = OUTSTRING _
                    & Chr(TRIGGERcalls(i))
        Next
        ReDim TRIGGERcalls(-1)
        Return True
    End Function
End Class
