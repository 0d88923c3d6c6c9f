Imports System.Runtime.InteropServices
Imports System.Exception

Imports System.Net                          '.ipaddress für lan-verbindung
Imports System.Net.Sockets

''' <summary>
''' This class owns one link to a lighting interface over FTDI USB or TCP, sends framed commands and
''' collects framed replies. Every public entry point waits out a pending LAN connect first.
''' </summary>
Public Class COMM_CHANNEL

    Public Property RX_ERROR_STRING As String       'TextInfo bei Rx - Fehlerauswertung
    Public Property DEVICEtype As DEVICE_TYPES      'Art der Verbindung (LAN,USB,COM?)
    Public Property CONN_STATUS As G_STATUS         'Aktueller Status der USB-Verbindung

    Public Property devRETURNCODE As COMM_ERRORS    'letzter Returncode der Funktion
    Public Property DEVICEname As String            'im USB Device gefunden, bei LAN-Verbindung Zusatzinfo
    Public Property SERIALnumber As String          'Seriennummer bei USB-Verbindung
    Public Property IPADDRESS As String             'IP-Adresse bei ETH-Verbindung
    Public Property RECEIVEdata As String           'Byteweise in diesen buffer
    Public Property PORT As Integer                 'Port bei LAN- / Serielle Verbindung


    'DMXface Spezifische Einstellungen
    Public Property ECPmode As Boolean 'TRUE wenn für bedienung ECP nötig (DMXface legacy)                         
    Public Property wizMACaddress As String
    Public Property wizVERSION As String
    Public Property wizIPMODE As Integer                                                'IP-Mode silt für alle lan verbindungen (gestore als string-value)
    Public Property wizOPERATIONMODE As Integer
    Public Property wizDDNSFLAG As Integer                                              'flag für DDNSFLAG andere auf -1
    Public Property wizPWDENABLE As Integer
    Public Property wizSUBNET As String                                          'die data für ausgewählten IP-modus
    Public Property wizGATEWAY As String
    Public Property wizDNSSERVER As String
    Public Property wizLAN_STATUS As String
    Public Property wizREMOTEHOSTPORT As String
    Public Property wizREMOTEHOSTIP As String
    Public Property wizPWDCONNECTION As String       '09.06.2007

    'erweiterte Einstellungen serielle Verbindungen
    Public Property comBAUDRATE As Integer
    Public Property comDATABITS As Integer
    Public Property comPARITY As Integer
    Public Property comSTOPBITS As Integer
    Public Property comFLOWCONTROL As Integer

    'Host Verbindung zum Geren
    Public Property usbINDEX As Integer                 'USBindex des Device in der Gerätekomprimierten Liste
    Private usbHANDLE As Integer                        'USB-HANDLE für read / schreib Funktionen
    Public Property BUSADRESS_HOST As Integer           'Busadresse (meist auf 224 gesetzt = Host-Commander)

    'Timout control
    Public Property minimumTIMEOUT As Integer            'Gerätespezifisches Timeout (Faktor *TimeBASE; min=0 max=255)

    'RS-Flags
    Private _SINGLEconnectMODE As Boolean

    Private lastTX As Double

    'Sockets
    Private OTHERerror As String = ""                 'letzter ABBRUCHgrund bei OTHERERROR
    Private TIMEOUT As Integer
    Private TIMEBUFF As Double
    Private DBGpacketCOUNT As Integer

    Private myCLIENT As TcpClient                   'Client für LAN AP
    Private STREAM As NetworkStream
    Private TCPIPADR As IPAddress                   ' IP für LAN
    Private TCPPORT As Integer                      ' Port für LAN
    Private TCPEP As IPEndPoint                     ' Port für LAN

    'FTD2XX Konstanten
    Private Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Private Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    Private Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    Private Const FT_LIST_BY_INDEX As Integer = &H40000000

    Private Const FT_BAUD_300 As Integer = 300
    Private Const FT_BAUD_600 As Integer = 600
    Private Const FT_BAUD_1200 As Integer = 1200
    Private Const FT_BAUD_2400 As Integer = 2400
    Private Const FT_BAUD_4800 As Integer = 4800
    Private Const FT_BAUD_9600 As Integer = 9600
    Private Const FT_BAUD_14400 As Integer = 14400
    Private Const FT_BAUD_19200 As Integer = 19200
    Private Const FT_BAUD_38400 As Integer = 38400
    Private Const FT_BAUD_57600 As Integer = 57600
    Private Const FT_BAUD_115200 As Integer = 115200
    Private Const FT_BAUD_230400 As Integer = 230400
    Private Const FT_BAUD_460800 As Integer = 460800
    Private Const FT_BAUD_921600 As Integer = 921600

    Private Const FT_DATA_BITS_7 As Integer = 7
    Private Const FT_DATA_BITS_8 As Integer = 8

    ''' <summary>
    ''' These are D2XX codes, not counts: 0 means one stop bit, and 2 means two.
    ''' </summary>
    Private Const FT_STOP_BITS_1 As Integer = 0
    Private Const FT_STOP_BITS_2 As Integer = 2

    Private Const FT_PARITY_NONE As Integer = 0
    Private Const FT_PARITY_ODD As Integer = 1
    Private Const FT_PARITY_EVEN As Integer = 2
    Private Const FT_PARITY_MARK As Integer = 3
    Private Const FT_PARITY_SPACE As Integer = 4

    Private Const FT_FLOW_NONE As Integer = 0

    Private Const FT_MODEM_STATUS_CTS As Integer = &H10
    Private Const FT_MODEM_STATUS_DSR As Integer = &H20
    Private Const FT_MODEM_STATUS_RI As Integer = &H40
    Private Const FT_MODEM_STATUS_DCD As Integer = &H80

    'FTD2XX Funktionen
    Private Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef lngNumberOfDevices As Integer, ByVal pvArg2 As String, ByVal lngFlags As Integer) As Integer
    Private Declare Function FT_GetDeviceString Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal lngDeviceIndex As Integer, ByVal lpszDeviceString As String, ByVal lngFlags As Integer) As Integer
    Private Declare Function FT_GetDeviceInfo Lib "FTD2XX.DLL" Alias "FT_GetDeviceInfo" (ByVal lngHandle As Integer, ByRef lngFT_Type As Integer, ByRef lngID As Integer, ByVal pucSerialNumber As String, ByVal pucDescription As String, ByRef pvDummy As Byte) As Integer
    Private Declare Function FT_OpenByIndex Lib "FTD2XX.DLL" Alias "FT_Open" (ByVal intDeviceNumber As Integer, ByRef lngHandle As Integer) As Integer
    Private Declare Function FT_OpenBySerialNumber Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal SerialNumber As String, ByVal lngFlags As Integer, ByRef lngHandle As Integer) As Integer
    Private Declare Function FT_OpenByDescription Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal Description As String, ByVal lngFlags As Integer, ByRef lngHandle As Integer) As Integer
    Private Declare Function FT_Close Lib "FTD2XX.DLL" Alias "FT_Close" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_Read_String Lib "FTD2XX.DLL" Alias "FT_Read" (ByVal lngHandle As Integer, ByVal lpvBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    Private Declare Function FT_Write_String Lib "FTD2XX.DLL" Alias "FT_Write" (ByVal lngHandle As Integer, ByVal lpvBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    Private Declare Function FT_Read_Bytes Lib "FTD2XX.DLL" Alias "FT_Read" (ByVal lngHandle As Integer, ByRef lpvBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    Private Declare Function FT_Write_Bytes Lib "FTD2XX.DLL" Alias "FT_Write" (ByVal lngHandle As Integer, ByRef lpvBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    Private Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" Alias "FT_SetBaudRate" (ByVal lngHandle As Integer, ByVal lngBaudRate As Integer) As Integer
    Private Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" Alias "FT_SetDataCharacteristics" (ByVal lngHandle As Integer, ByVal byWordLength As Byte, ByVal byStopBits As Byte, ByVal byParity As Byte) As Integer
    Private Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" Alias "FT_SetFlowControl" (ByVal lngHandle As Integer, ByVal intFlowControl As Integer, ByVal byXonChar As Byte, ByVal byXoffChar As Byte) As Integer
    Private Declare Function FT_ResetDevice Lib "FTD2XX.DLL" Alias "FT_ResetDevice" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_SetDtr Lib "FTD2XX.DLL" Alias "FT_SetDtr" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_ClrDtr Lib "FTD2XX.DLL" Alias "FT_ClrDtr" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_SetRts Lib "FTD2XX.DLL" Alias "FT_SetRts" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_ClrRts Lib "FTD2XX.DLL" Alias "FT_ClrRts" (ByVal lngHandle As Integer) As Integer
    Private Declare Function FT_GetModemStatus Lib "FTD2XX.DLL" Alias "FT_GetModemStatus" (ByVal lngHandle As Integer, ByRef lngModemStatus As Integer) As Integer
    Private Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" Alias "FT_GetQueueStatus" (ByVal lngHandle As Integer, ByRef lngRxBytes As Integer) As Integer


    ''' <summary>
    ''' These are the states of the reply parser: start byte, 8-bit or 16-bit length, destination,
    ''' source, data, then end byte.
    ''' </summary>
    Private Enum TX_STATUS
        waitSTX
        waitLEN8
        waitLEN16low
        waitLEN16high
        waitTOadr
        waitFROMadr
        waitDATA
        waitETX
    End Enum

    Public Sub New()
        Call INITIALIZE()
    End Sub

    ''' <summary>
    ''' This resets all settings and sets usbHANDLE to -1 without closing. Call devCLOSE first on an
    ''' open link.
    ''' </summary>
    Public Sub INITIALIZE()
        'neue DMXface:
        DEVICEtype = DEVICE_TYPES.NOT_SET ' keine Verbindung
        CONN_STATUS = G_STATUS.CLOSED     'Status ist CLOSED
        BUSADRESS_HOST = 224            'Busadresse (meist auf 224 gesetzt = Host-Commander)
        PORT = -1                         'LAN_PORT default =-1
        SERIALnumber = ""               'USB-Serial leer
        RECEIVEdata = ""                'Leerer buffer
        DEVICEname = ""                 'device name beim usb gerät =  leer
        devRETURNCODE = COMM_ERRORS.OK  'fehlercode auf ok
        usbHANDLE = -1                  'Device I/O Handle
        usbINDEX = -1
        wizMACaddress = ""
        wizVERSION = ""
        wizLAN_STATUS = ""
        wizIPMODE = -1                                          'IP-Mode silt für alle lan verbindungen (gestore als string-value)
        wizOPERATIONMODE = -1
        wizDDNSFLAG = -1                                        'flag für DDNSFLAG andere auf -1
        wizPWDENABLE = -1
        IPADDRESS = ""
        wizSUBNET = ""
        wizGATEWAY = ""                                         'ip-Einstellungen in string gestore (Wiz hält nur
        wizDNSSERVER = ""                                       'die data für ausgewählten IP-modus
        wizREMOTEHOSTPORT = ""
        wizREMOTEHOSTIP = ""
        wizPWDCONNECTION = ""
        comBAUDRATE = FT_BAUD_115200                            'erweiterte Einstellungen serielle Verbindungen default 115200
        comSTOPBITS = FT_STOP_BITS_1                            'default= 1
        comDATABITS = FT_DATA_BITS_8                            'Defualt = 8 (7 =statt mehrzweck RS485)
        comPARITY = FT_PARITY_NONE                              'default keine parity
        comFLOWCONTROL = -1                                     '???
        _SINGLEconnectMODE = False                              ' default = normale Verbindung
        minimumTIMEOUT = 0                                      'Geräte und stromverbrauchsspezifisches Timeout (Faktor *TimeBASE; min=0 max=255)
    End Sub

    Public Function READconnectionDATA(ByRef CONNECTIONdata As STARTupCONNECTION) As COMM_ERRORS
        'übernimmt connectionkonfiguration für start-upDLG aus dieser class
        CONNECTIONdata.INITIALIZE()                                                                 '1. leeren connection Error
        CONNECTIONdata.COMMchannel = Me                                                             'enthält die verbindungsparameter
        CONNECTIONdata.CONNtype = DEVICEtype.ToString                                               'zeigt den Verbindungstyp (COM or  LAN)
        CONNECTIONdata.PORT = Me.PORT                                                               'wenn COM-> port da.
        CONNECTIONdata.IPaddress = Me.IPADDRESS                                                     'wenn LAN-> IP-adresse des devices
        ' _ECPmode is the backing field of the ECPmode auto-property. A local USB device is
        ' reported only when ECP mode is off.
        CONNECTIONdata.localUSBdevice = Not Me._ECPmode                                             'Setze false (immers BUSsystem benutzeb oder in ECP über LAN-Modul
        CONNECTIONdata.SERIAL = Me.SERIALnumber
        CONNECTIONdata.Valid = True

        Return COMM_ERRORS.OK

    End Function

    Public Function SCANBUS(ByVal toADDRESS As Integer, ByRef BUSdevices As _BUS_DEVICES_AVAILABLE) As COMM_ERRORS
        ' durchsuch busAdressbereich
        ' hier eine globales Busscan Ergebnis statt Verzweigung auf Fehlercodes (EINE ANALYSE FUNKTION)


        Call thWAIT_COMPLETE()
        Call BUSdevices.INITIALIZE(0)

        If CONN_STATUS = G_STATUS.CLOSED_ERR Then Return Me.devRETURNCODE  'wenn connectierr-> abbrechen

        If CONN_STATUS = G_STATUS.CLOSED Then                              'verbinden wenn geschlossen
            Call devOPEN()
            Call thWAIT_COMPLETE()
            'connectionerror -> abrechen
            If Me.devRETURNCODE <> COMM_ERRORS.OK Then Return Me.devRETURNCODE
        End If

        'connected und ich kann senden....
        'send broadcast Abc function
        'request Class Address  (on Error setup Error return and close connection)

        Dim C As COMM_ERRORS
        Dim readcount As Integer = -1       'wieviele Devices gefunden
        Dim BUSRESPONSE() As String        'puffer für abfrageergebnisse
        Dim FROMADR() As String             'speicher für die addresse (gleichrangig zu response)
        Dim rollingREAD As String = ""      'Buffer für RINGbuffer
        Dim rollingLEN As Integer = 0       'Rolling length of currentFRAme           
        Dim RXstate As TX_STATUS = TX_STATUS.waitSTX 'wait begin

        ' Both arrays hold indices 0 to toADDRESS, one slot per reply frame; a further frame
        ' start adds a slot.
        ReDim BUSRESPONSE(toADDRESS)              'BUSaddresssen 0...toADR durchfragen
        ReDim FROMADR(toADDRESS)                  'speicher für die addresse (gleichrangig zu response)
        Me.RECEIVEdata = ""

        ' Scan request layout, matching the parser below: start 0x02, length byte, destination
        ' 0xFF, source host address, payload, end 0x03.
        C = devSEND(Chr(&H2) & Chr(&H3) & Chr(&HFF) & Chr(Me.BUSADRESS_HOST) & Chr(&H15) & Chr(&H3))  'deassemble und sende SEND-frame
        'senden ->(fehler abfangen)
        If C = COMM_ERRORS.OK Then
            'alle antworten sind erfasst
            '-> kein device gefunden Fehler wie für: noDMXface
            '-> return OK
        Else
            devRETURNCODE = C
            ' A failed scan send closes the link and marks it CLOSED_ERR, the same way SEND does.
            Me.devCLOSE()                                       'verbindung als beendigt(=ERROR) annehmen schliessen
            Me.CONN_STATUS = G_STATUS.CLOSED_ERR                'device status
            Return C
        End If

        Dim subTID As Double
        Dim tTID As Double = Now.TimeOfDay.TotalMilliseconds

        ' Scan time grows with the address range and is counted down by 10 per tick of more than
        ' 10 ms. For example, toADDRESS 31 gives 31 * 20 + 50 = 670, which is roughly 670 ms of
        ' collecting replies.
        TIMEOUT = toADDRESS * 20 + 50
        While Me.TIMEOUT > 0

            subTID = (Now.TimeOfDay.TotalMilliseconds - tTID)               'ablauf einer ms zählen
            ' The gap is also treated as a tick when it is below -10, because TimeOfDay restarts
            ' at midnight and the difference turns negative there. Without this, the countdown
            ' would stall across midnight.
            If subTID > 10 Or subTID < -10 Then                             '10 ms timer-> Ein Zeittakt
                tTID = Now.TimeOfDay.TotalMilliseconds                      'neue time-stamping
                Me.TIMEOUT -= 10                                            '10ms abziehen
                If Me.TIMEOUT < 0 Then Me.TIMEOUT = 0
            End If

            Me.RECEIVEdata = ""
            C = Me.devRECEIVE()                                                 'holt in variablePuffer 
            'Solange COMM_ERRORS OK -> zusammenfügen der einzelnen blöcke
            If C = COMM_ERRORS.OK Then
                rollingREAD = rollingREAD & Me.RECEIVEdata
            End If


            'bei jeden softwaredurchlauf = positionieng bei errerreichen eines framestarts (2), framelänge, -data, adressetrecompare Timeout = 0)
            'ETX-byte entrfernen
            Do While rollingREAD.Length <> 0
                'baustein 1 (Framestart) prüfen -> byteweise durchsuchen und rollingREad entsprechend bearbeiten   
                'Nach framestart (ggf. Abstand vom Framstart)-> Framelänge (immer 1 Byte) () folgt beliebige anzahl von 2..255 bytes
                ' dannach datenbock schliesslich ETX

                Select Case RXstate

                    Case TX_STATUS.waitSTX
                        If AscW(rollingREAD.Chars(0)) = &H2 Then      '8bit short frame
                            ' readcount starts at -1, so the first frame start makes it 0 and
                            ' indexes slot 0. Each frame start claims the next slot in BUSRESPONSE
                            ' and FROMADR.
                            readcount += 1
                            If readcount > UBound(FROMADR) Then ReDim Preserve BUSRESPONSE(readcount), FROMADR(readcount)
                            rollingREAD = Mid(rollingREAD, 2)
                            RXstate = TX_STATUS.waitLEN8

                        ElseIf AscW(rollingREAD.Chars(0)) = &H1 Then  '16 Bit Long Frame
                            readcount += 1
                            If readcount > UBound(FROMADR) Then ReDim Preserve BUSRESPONSE(readcount), FROMADR(readcount)
                            rollingREAD = Mid(rollingREAD, 2)
                            RXstate = TX_STATUS.waitLEN16low
                        Else
                            'verwerfe zeichen
                            rollingREAD = Mid(rollingREAD, 2)
                        End If

                    Case TX_STATUS.waitLEN16low
                        rollingLEN = Asc(rollingREAD.Chars(0))
                        RXstate = TX_STATUS.waitLEN16high
                        rollingREAD = Mid(rollingREAD, 2)

                    Case TX_STATUS.waitLEN16high
                        ' The length arrives low byte first. For example, bytes 0x2C then 0x01
                        ' give 0x2C + 0x01 * 256 = 300.
                        rollingLEN += (Asc(rollingREAD.Chars(0)) * 256)
                        RXstate = TX_STATUS.waitTOadr
                        rollingREAD = Mid(rollingREAD, 2)

                    Case TX_STATUS.waitLEN8
                        rollingLEN = Asc(rollingREAD.Chars(0))
                        'Warteposition für Daten festlegen
                        RXstate = TX_STATUS.waitTOadr
                        rollingREAD = Mid(rollingREAD, 2)

                    Case TX_STATUS.waitTOadr
                        RXstate = TX_STATUS.waitFROMadr
                        rollingREAD = Mid(rollingREAD, 2)

                    Case TX_STATUS.waitFROMadr
                        FROMADR(readcount) = Asc(rollingREAD.Chars(0))
                        rollingREAD = Mid(rollingREAD, 2)
                        RXstate = TX_STATUS.waitDATA

                    Case TX_STATUS.waitDATA
                        ' The length counts both addresses, so the data ends after rollingLEN - 2
                        ' bytes, whatever their values. The 0x03 after it stays in the buffer, and
                        ' on the next pass waitSTX drops it as a non-start byte.
                        If Len(BUSRESPONSE(readcount)) >= rollingLEN - 2 Then
                            'Ende der Antwort erkannt:=>
                            RXstate = TX_STATUS.waitSTX
                        Else
                            BUSRESPONSE(readcount) = BUSRESPONSE(readcount) & Mid(rollingREAD, 1, 1)
                            rollingREAD = Mid(rollingREAD, 2)
                        End If

                End Select

            Loop

        End While

        Me.TIMEOUT = 0
        ' readcount holds the last used index, so adding 1 turns it into a count. If no frame
        ' start was seen, it goes from -1 to 0.
        readcount += 1                                                         'Anzahl gefunder adressen

        Dim DevID As Integer = 0

        'durchsuchen array auf gefundene/ungefundene devices
        If readcount > 0 Then
            BUSdevices.INITIALIZE(readcount)                                   'anzahl der gefundenen DMXface 0bis readcount-1

            'Any valid Product code available for combined DEVICE name Code? 0x95 followed 1 byte code?
            Dim strMARK As String
            Dim strPID As String = ""
            Dim PidFound As Boolean

            For DevID = 0 To (readcount - 1)                                    '0 up to readcount-1
                BUSdevices.BUSADDRESS(DevID) = FROMADR(DevID)                    'BusADDRESS

                PidFound = False
                If Not Len(BUSRESPONSE(DevID)) < 2 Then
                    ' A reply that ends in 0x95 followed by one byte carries a product code. For
                    ' example, "ABC" & Chr(&H95) & Chr(7) gives the name "ABC" and product code 7.
                    strMARK = Mid(BUSRESPONSE(DevID), BUSRESPONSE(DevID).Length - 1, 1)
                    strPID = Mid(BUSRESPONSE(DevID), BUSRESPONSE(DevID).Length, 1)

                    If Asc(strMARK) = &H95 Then PidFound = True


                End If

                If PidFound = True Then
                    BUSdevices.DEVICENAME(DevID) = Mid(BUSRESPONSE(DevID), 1, BUSRESPONSE(DevID).Length - 2)
                    BUSdevices.PRODUCT_CODE(DevID) = Asc(strPID)

                Else
                    BUSdevices.DEVICENAME(DevID) = BUSRESPONSE(DevID)  'DEVICE_NAME
                    BUSdevices.PRODUCT_CODE(DevID) = 0
                End If

                'gefundenes Device verwerten: je nach infoID und Productcode und Device Name DEVICENAME zuordnen.
                BUSdevices.DEVICENAME(DevID) = Trim(Replace(BUSdevices.DEVICENAME(DevID), Chr(0), ""))

            Next

        End If


        'Und im Singleconnect wieder trennen...immer idletime frei lassen 
        If Me._SINGLEconnectMODE Then Call devCLOSE()

        Me.devRETURNCODE = COMM_ERRORS.OK
        Return COMM_ERRORS.OK
    End Function

    Public Function CHECKserialCODE(ByVal COde As String, ByRef RESPONSE As String) As COMM_ERRORS
        'Abgleich serialCode mit DMXface. 
        'ara command returnt an string (16 byte code) -> keine änderung der globalen variable
        Dim SN As String = STRINGofHEX(COde, 2)                 'create SNcode (= enusred lngth 16byte)

        If Not SN = "" Then
            ' Layout: "N", byte 0x02, then the decoded code bytes, sent to bus address 0xFF with
            ' 250 ms.
            SN = "N" & Chr(&H2) & SN
            Dim RESP As COMM_ERRORS

            RESP = Me.SEND(SN, RESPONSE, 250, &HFF)
            Return RESP

        Else
            ' An empty or single-digit code decodes to nothing and is refused.
            Return COMM_ERRORS.INVALID_ARGS

        End If


    End Function
    Private Function STRINGofHEX(ByVal HEXSTRING As String, ByVal LENofHEX As Integer) As String
        'hexascii ->charascii Übersetzer
        Dim NEWSTR As String = ""
        Dim idx As Integer = 0

        ' The input is read in pairs of hex digits, and an odd last digit is dropped. For example,
        ' "0A1B" gives Chr(10) & Chr(27), and "0A1" gives Chr(10).
        While Not (Len(HEXSTRING) < LENofHEX)

            NEWSTR = NEWSTR & Chr(Val("&H" & Mid(HEXSTRING, 1, LENofHEX)))
            HEXSTRING = Mid(HEXSTRING, LENofHEX + 1)

        End While

        Return NEWSTR
    End Function

    Public Function SEND(ByVal DATEN As String, ByRef RESP As String, ByVal Timeout As Integer, ByVal BUSADDRESS As Integer) As COMM_ERRORS

        ' minimumTIMEOUT is a floor; smaller timeouts are raised to it.
        If Timeout < Me.minimumTIMEOUT Then Timeout = minimumTIMEOUT

        Call Me.thWAIT_COMPLETE()                                   'warte auf ausgang evnt läuft

        'Open device connection (if device is closed)
        'If device = closed error then reply "CLOSEd" 
        'if verbindung = cloed -> 
        If CONN_STATUS = G_STATUS.CLOSED_ERR Then
            Return Me.devRETURNCODE
        End If

        If CONN_STATUS = G_STATUS.CLOSED Then 'verbinden wenn geschlossen
            devOPEN()
            Call Me.thWAIT_COMPLETE()
            ' For LAN, devOPEN returns OK as soon as the connect thread starts. Waiting for
            ' CONNECTING to end and then reading devRETURNCODE gives the thread's actual result.
            If Me.devRETURNCODE <> COMM_ERRORS.OK Then
                CONN_STATUS = G_STATUS.CLOSED_ERR
                Return Me.devRETURNCODE
            End If

        End If


        Dim C As COMM_ERRORS

        RESP = ""

        'normaler mode ohne ECP
        If Not _ECPmode Then
            C = Me.devSENDFRAME(DATEN, Timeout)                 'dann kein frameet/ack möglich-multiFRames ohne ack
            If C <> COMM_ERRORS.OK Then
                devRETURNCODE = C
                ' A receive timeout leaves the link OPEN so the next command can try again. Any
                ' other failure closes it and sets CLOSED_ERR.
                If C <> COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR Then
                    Me.devCLOSE()                               'verbindung als beendigt(=ERROR) annehmen schlissen
                    CONN_STATUS = G_STATUS.CLOSED_ERR           'device status auf verbunden (aber keine Antwort
                Else
                    CONN_STATUS = G_STATUS.OPEN                 'trotz einer antwort
                End If

                Return C

            Else
                RESP = Me.RECEIVEdata
                Me.CONN_STATUS = G_STATUS.OPEN

                If _SINGLEconnectMODE Then Call devCLOSE()

                Me.devRETURNCODE = COMM_ERRORS.OK
                Return COMM_ERRORS.OK
            End If

        End If

        'Liste von befehlen die diskret in der kommunikations bleiben.
        'If KONSTANTE Ecp mode:=> Frame 
        If BUSADRESS_HOST > &HF0 Or BUSADRESS_HOST < &HE0 Then 'Devaddress valid
            Me.devRETURNCODE = COMM_ERRORS.Invalid_Host_Bus_Address
            Return COMM_ERRORS.Invalid_Host_Bus_Address
        End If

        If BUSADDRESS < 0 Or BUSADDRESS > 255 Then
            Me.devRETURNCODE = COMM_ERRORS.Invalid_Destination_BUS_Address
            Return COMM_ERRORS.Invalid_Destination_BUS_Address
        End If

        Dim TXframe As New DATAFRAME
        Dim RXframe As New DATAFRAME

        TXframe.FROM_ADR = Me.BUSADRESS_HOST
        TXframe.TO_ADR = BUSADDRESS
        TXframe.DATA = DATEN
        C = Me.devSENDECPFRAME(TXframe, RXframe, Timeout)          'warten length + 255msek= spec max. frame length (ara -> frame total length))
        If C <> COMM_ERRORS.OK Then
            devRETURNCODE = C
            If C <> COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR Then
                Me.devCLOSE()                               'verbindung als beendigt(=ERROR) annehmen schlissen
                CONN_STATUS = G_STATUS.CLOSED_ERR           'device status auf verbunden (aber keine Antwort
            Else
                CONN_STATUS = G_STATUS.OPEN                 'trotz einer antwort
            End If

            Return C

        End If

        ' In single-connect mode the link is released before the reply is checked, so it is closed
        ' even when the reply is rejected below.
        If _SINGLEconnectMODE Then
            Call devCLOSE()
        Else
            CONN_STATUS = G_STATUS.OPEN
        End If

        If RXframe.TO_ADR <> BUSADRESS_HOST Then
            Me.devRETURNCODE = COMM_ERRORS.Wrong_Packet_Received
            Return COMM_ERRORS.Wrong_Packet_Received
        End If

        'von absender zu absender? (Wenn nicht BROADCAST/DMXaddress)
        If BUSADDRESS < 255 Then
            If RXframe.FROM_ADR <> BUSADDRESS Then
                Me.devRETURNCODE = COMM_ERRORS.Wrong_Packet_Received
                Return COMM_ERRORS.Wrong_Packet_Received
            End If
        End If

        RESP = RXframe.DATA
        Return COMM_ERRORS.OK

    End Function

    Public Function checkBUSadress(ByVal BUSaddress As Integer) As String
        Dim rsp As String = ""

        If Me.SEND("M" & Chr(0), rsp, 100, BUSaddress) = COMM_ERRORS.OK Then
            ' A successful reply with no text becomes "No name", so an empty result means only
            ' that the query failed.
            If rsp = "" Then rsp = "No name"
            Return rsp                                                      '=> name wenn nicht leer
        Else
            Return ""                                                       'keine validese antwort al name
        End If
    End Function

    'THREAD ANWORTEN
    Public Sub thWAIT_COMPLETE()
        Dim TIMeout As Integer = 0

        ' Only CONNECTING blocks here. DoEvents keeps the UI running, so other UI handlers can run
        ' during the wait and call into this object.
        While Me.CONN_STATUS = G_STATUS.CONNECTING      'diea abfrage wird hier gresteet 0...x
            TIMeout += 1
            ' The limit counts loop passes, not time. After 16777215 passes the status is forced
            ' to CLOSED_ERR.
            If TIMeout > 16777215 Then
                MsgBox("THwaitCOMPLETE konnte nicht beendet werden")
                Me.CONN_STATUS = G_STATUS.CLOSED_ERR
                Exit Sub
            End If
            System.Windows.Forms.Application.DoEvents()
        End While

    End Sub

    'OPEN /CLOSE DevICE
    Public Function devOPEN() As COMM_ERRORS

        'Warten auf ende der Connection Antwort
        Call Me.thWAIT_COMPLETE()

        Dim CE As COMM_ERRORS

        'eine bestehende verbindung musst oberflächlich geschlossen werden.
        If CONN_STATUS = G_STATUS.OPEN Then
            CE = devCLOSE()
        End If


        'connectionstatus (exepteausgenomen closed_err soll immer ein CLOSING vorangehen
        Me.CONN_STATUS = G_STATUS.CONNECTING


        'connectionparameter zulässig
        'activate usbthread => if not ready wait cycle

        Select Case DEVICEtype
            Case DEVICE_TYPES.USB

                'abarbeiten von parametern an angeschlossen
                CE = Me.chkPARAMETER()             'parameter checken

                'Fehler bei baudrate checken
                If Not CE = COMM_ERRORS.OK Then      'Wenn fehler parameter (zur info angeben und schluss
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE
                End If

                ' D2XX status codes are stored straight into COMM_ERRORS. D2XX success (0) must
                ' therefore equal COMM_ERRORS.OK for these checks to hold.
                CE = FT_OpenByIndex(usbINDEX, usbHANDLE)
                If Not CE = COMM_ERRORS.OK Then
                    ' A failure after the open leaves usbHANDLE set. devCLOSE releases it because
                    ' it closes any handle of 0 or more.
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE
                End If

                CE = FT_ResetDevice(usbHANDLE)
                If Not CE = COMM_ERRORS.OK Then
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE
                End If


                CE = FT_SetBaudRate(usbHANDLE, comBAUDRATE)
                If Not CE = COMM_ERRORS.OK Then
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE

                End If

                CE = FT_SetFlowControl(usbHANDLE, FT_FLOW_NONE, 0, 0)
                If Not CE = COMM_ERRORS.OK Then
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE

                End If

                ' This replaces the caller's stop-bit setting with one stop bit, and the replaced
                ' value stays in comSTOPBITS afterwards.
                comSTOPBITS = FT_STOP_BITS_1                            'temporary changeto 1 stop bit for legacy ft232 device
                If comSTOPBITS = FT_STOP_BITS_2 Then comSTOPBITS = FT_STOP_BITS_2

                CE = FT_SetDataCharacteristics(usbHANDLE, comDATABITS, comSTOPBITS, comPARITY)
                If Not CE = COMM_ERRORS.OK Then
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = CE
                    Return CE

                End If


                Me.CONN_STATUS = G_STATUS.OPEN      'setze device auf geöffnet
                devRETURNCODE = COMM_ERRORS.OK
                Return COMM_ERRORS.OK

            Case DEVICE_TYPES.LAN_PORT

                Try
                    Me.CONN_STATUS = G_STATUS.CONNECTING    'für socket auf connecting setzen
                    ' The connect runs on its own thread so the 1000 ms connect wait does not
                    ' block the caller. Its result arrives later through CONN_STATUS and
                    ' devRETURNCODE.
                    Dim thConn As Threading.Thread = New Threading.Thread(AddressOf thOPEN_LANPORT)
                    thConn.Start()
                    Return COMM_ERRORS.OK                   'Thread gestartet

                Catch ex As Exception
                    CONN_STATUS = G_STATUS.CLOSED_ERR
                    devRETURNCODE = COMM_ERRORS.OTHERerror
                    OTHERerror = ex.Message
                    Return COMM_ERRORS.OTHERerror
                End Try

            Case Else
                CONN_STATUS = G_STATUS.CLOSED_ERR
                devRETURNCODE = COMM_ERRORS.Invalid__DEVICE_TYPE
                Return COMM_ERRORS.Invalid__DEVICE_TYPE

        End Select

    End Function

    Private Sub thOPEN_LANPORT()                        'create de Ap connection
        'events für preterminating intrerrupt handles

        If Not IsNothing(myCLIENT) Then
            myCLIENT.Close()                            'preterminate client connection
            myCLIENT = Nothing
        End If

        If Not IsNothing(STREAM) Then
            STREAM.Close()                              'preterminate loging stream
            STREAM = Nothing
        End If

        Dim Connect As IAsyncResult

        Try

            ' This is always true here, because any old client was released just above.
            If IsNothing(myCLIENT) Then
                myCLIENT = New TcpClient
                ' Without Nagle's algorithm, short command frames go out at once instead of being
                ' held back to be combined.
                myCLIENT.NoDelay = True                 ' disable Nagles Algorithmus
                myCLIENT.ReceiveBufferSize = 1024
                myCLIENT.SendBufferSize = 1024
                myCLIENT.SendTimeout = 500
            End If

            'Verbindung Aufbauen
            'warten auf erfolg->
            Connect = myCLIENT.BeginConnect(IPADDRESS, PORT, Nothing, Nothing)

            If Not Connect.AsyncWaitHandle.WaitOne(1000, False) Then
                devRETURNCODE = COMM_ERRORS.OTHERerror
                OTHERerror = "Socket Connect nicht erfolgreich (1000msek)"
                CONN_STATUS = G_STATUS.CLOSED_ERR
                Exit Sub
            End If

            STREAM = myCLIENT.GetStream
            CONN_STATUS = G_STATUS.OPEN
            devRETURNCODE = COMM_ERRORS.OK

        Catch ex As Exception
            devRETURNCODE = COMM_ERRORS.OTHERerror
            OTHERerror = Err.Description
            CONN_STATUS = G_STATUS.CLOSED_ERR

        End Try

    End Sub

    Public Function devCLOSE() As COMM_ERRORS

        ' This waits for a pending LAN connect to finish before tearing the link down.
        Call thWAIT_COMPLETE()


        Select Case DEVICEtype
            Case DEVICE_TYPES.USB
                'connection schliessen flag setzen auf Closed
                If usbHANDLE >= 0 Then
                    Try
                        FT_Close(usbHANDLE)
                    Catch
                        'close error=> no recovery because sensless 'error info??
                    End Try
                End If

                usbHANDLE = -1
                Me.CONN_STATUS = G_STATUS.CLOSED
                devRETURNCODE = COMM_ERRORS.OK
                ' Close errors are ignored; the status is always CLOSED afterwards.
                Return COMM_ERRORS.OK                               'ignore close errors as comports maby locked

            Case DEVICE_TYPES.LAN_PORT

                'thread closing connection over rs485/wizThread via socket
                Try
                    If Not IsNothing(myCLIENT) Then
                        myCLIENT.Close()                            ' Port schließen über Client
                        myCLIENT = Nothing
                    End If

                    If Not IsNothing(STREAM) Then
                        STREAM.Close()                              'log Stream schliessen
                        STREAM = Nothing
                    End If
                Catch ex As Exception
                    'Close nicht möglit-> igonriere fehler (kein recover möglich oder sinnvoll)

                End Try

                Me.CONN_STATUS = G_STATUS.CLOSED
                devRETURNCODE = COMM_ERRORS.OK
                Return COMM_ERRORS.OK

            Case Else
                ' An unknown type still ends up CLOSED, but it reports Invalid__DEVICE_TYPE.
                CONN_STATUS = G_STATUS.CLOSED
                usbHANDLE = -1
                devRETURNCODE = COMM_ERRORS.Invalid__DEVICE_TYPE
                Return COMM_ERRORS.Invalid__DEVICE_TYPE

        End Select


    End Function

    Private Function chkPARAMETER() As COMM_ERRORS
        'prüfung der parameter
        'jetzt comports nur

        If Me.DEVICEtype = DEVICE_TYPES.USB Then
            'Baudrate
            Select Case comBAUDRATE
                Case FT_BAUD_300, FT_BAUD_600, FT_BAUD_1200, FT_BAUD_2400, FT_BAUD_4800, FT_BAUD_9600, FT_BAUD_14400, FT_BAUD_19200, FT_BAUD_38400
                    'valid range
                Case FT_BAUD_57600, FT_BAUD_115200, FT_BAUD_230400, FT_BAUD_460800, FT_BAUD_921600
                    'valid range
                Case Else
                    Return COMM_ERRORS.Invalid_Baudrate
            End Select

            'Stopbit
            Select Case comSTOPBITS
                Case FT_STOP_BITS_1 To FT_STOP_BITS_2
                    ' ok value
                Case Else
                    Return COMM_ERRORS.Invalid_Stopbit_setting
            End Select

            'Databits
            Select Case comDATABITS
                Case FT_DATA_BITS_7, FT_DATA_BITS_8
                    ' ok value
                Case Else
                    Return COMM_ERRORS.Invalid_Databit_setting
            End Select

            Select Case comPARITY()
                Case FT_PARITY_NONE, FT_PARITY_ODD, FT_PARITY_EVEN, FT_PARITY_MARK, FT_PARITY_SPACE
                    ' ok value
                Case Else
                    Return COMM_ERRORS.Invalid_Parity_setting
            End Select

            'kein gültiger parameter  falscher port-type...
            Return COMM_ERRORS.OK

        End If

        'ohne fehler ansonsten abbruch mit ERROR-Verbose
        Return COMM_ERRORS.OK

    End Function

    Private Function devSEND(ByVal DATA As String) As COMM_ERRORS
        'sendbaumuster bei USB RS485 ok (=len=NOT NULL)
        ' usb baummuster pumpt über partner 


        Dim NoBytesTX As Integer

        Call thWAIT_COMPLETE()              'warten bis THread ende frei



        If CONN_STATUS = G_STATUS.CLOSED Or CONN_STATUS = G_STATUS.CLOSED_ERR Then

            devRETURNCODE = COMM_ERRORS.Device_not_opened
            Return COMM_ERRORS.Device_not_opened

        End If

        Select Case DEVICEtype
            Case DEVICE_TYPES.USB

                Dim tCOMerror As COMM_ERRORS 'temp. ERROR
                tCOMerror = FT_Write_String(usbHANDLE, DATA, Len(DATA), NoBytesTX)  'txvollständig sonst ERROR
                devRETURNCODE = tCOMerror
                Return tCOMerror


            Case DEVICE_TYPES.LAN_PORT
                Try
                    ' Text and bytes are converted with code page 1252 here and in devRECEIVE,
                    ' the code page of Chr and Asc, so every byte value 0 to 255 goes out and
                    ' comes back as one character.
                    Dim TXbytes() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(DATA)
                    STREAM.Write(TXbytes, 0, TXbytes.Length)
                    devRETURNCODE = COMM_ERRORS.OK
                    Return COMM_ERRORS.OK

                Catch ex As Exception
                    OTHERerror = ex.Message
                    devRETURNCODE = COMM_ERRORS.OTHERerror
                    Return COMM_ERRORS.OTHERerror
                End Try

            Case Else
                Return COMM_ERRORS.Invalid__DEVICE_TYPE

        End Select

    End Function

    Public Function devRECEIVE() As COMM_ERRORS
        'empfang bytestream, dreht channel entsprechend zum senden um
        'flushing=> datareverwurf. COMMerror oben

        Dim queueSTATUS As Integer
        Dim NoBytesRX As Integer
        Dim RXbuff As String = ""  ' Reservespace for THbuffer => in or out???


        Call thWAIT_COMPLETE()                                              ' enable read when MasterThread is ready

        If CONN_STATUS = G_STATUS.CLOSED Or CONN_STATUS = G_STATUS.CLOSED_ERR Then
            devRETURNCODE = COMM_ERRORS.Port_not_opened                     ' default
            Return COMM_ERRORS.Port_not_opened                              ' default
        End If

        Select Case DEVICEtype
            Case DEVICE_TYPES.USB

                Dim tCOMerror As COMM_ERRORS
                tCOMerror = FT_GetQueueStatus(usbHANDLE, queueSTATUS)           'wie viele bytes empfangen?

                If queueSTATUS > 0 Then
                    ' The string is a preallocated buffer that the driver fills; only the first
                    ' queueSTATUS characters are kept.
                    RXbuff = Space(queueSTATUS + 1)
                    tCOMerror = FT_Read_String(usbHANDLE, RXbuff, queueSTATUS, NoBytesRX)   'lese empfangene Bytes
                End If

                'TX Error
                If Not tCOMerror = COMM_ERRORS.OK Then
                    devRETURNCODE = tCOMerror                                       'RXERROR
                    Return tCOMerror
                End If

                'alles empfangen-> in puffer 
                Me.RECEIVEdata = Me.RECEIVEdata & Mid(RXbuff, 1, queueSTATUS)
                devRETURNCODE = COMM_ERRORS.OK
                Return COMM_ERRORS.OK

            Case DEVICE_TYPES.LAN_PORT
                Try
                    Dim NoBTr As Integer = myCLIENT.Available
                    ' Any non-zero count counts as True here; 0 means nothing is waiting, and the
                    ' buffer is left unchanged.
                    If NoBTr Then
                        Me.DBGpacketCOUNT += 1
                        Dim RXbytes() As Byte = New Byte(NoBTr - 1) {}                 'Byte buffer in INSTREAM

                        STREAM.Read(RXbytes, 0, NoBTr)
                        Me.RECEIVEdata = Me.RECEIVEdata & System.Text.Encoding.GetEncoding(1252).GetString(RXbytes, 0, RXbytes.Length)
                    End If


                    'TX Error
                    devRETURNCODE = COMM_ERRORS.OK                                      'lese alles aus
                    Return COMM_ERRORS.OK
                Catch
                    OTHERerror = Err.Description
                    devRETURNCODE = COMM_ERRORS.OTHERerror
                    Return COMM_ERRORS.OTHERerror
                End Try

            Case Else
                devRETURNCODE = COMM_ERRORS.Invalid__DEVICE_TYPE
                Return COMM_ERRORS.Invalid__DEVICE_TYPE

        End Select

    End Function

    Private Function devSENDFRAME(ByVal DATEN As String, Optional ByVal maxTimeout As Integer = 650) As COMM_ERRORS
        'nicht blockende Version von RECEIVE mit framing
        'nicht blockender receive im frame mit fehlerbehandlung (kein ACK/NACK möglich)
        'für das captureing von zusätlichen bytes aus 
        Me.RECEIVEdata = ""
        Dim C As COMM_ERRORS
        ' Bytes already queued are read and thrown away before sending, so a late reply to an
        ' earlier command is not taken as the answer to this one.
        C = Me.devRECEIVE()                                             'sammeln undwegwerfen der aktuell im Rxbuffer enthaltenen chars.

        If Not Me.RECEIVEdata = "" Then
            'delay 20ms Me.RECEIVEdata Neuempfangen -> samm el in Buffer
            System.Threading.Thread.Sleep(5)
            C = Me.devRECEIVE()                                             'sammeln undwegwerfen der aktuell im Rxbuffer enthaltenen chars.
            Me.RECEIVEdata = ""
        End If

        If DATEN.Length > 65535 Then
            devRETURNCODE = COMM_ERRORS.Frame_to_Long
            Return COMM_ERRORS.Frame_to_Long
        End If

        Call thWAIT_COMPLETE()

        'on Error => disconnect => check if error
        If CONN_STATUS = G_STATUS.CLOSED Or CONN_STATUS = G_STATUS.CLOSED_ERR Then
            Return COMM_ERRORS.Device_not_opened
        End If

        Dim TXC As Double                               'tx time base
        Dim subTC As Double
        TXC = Now.TimeOfDay.TotalMilliseconds

        'TX Daten senden
        'Daten senden
        If Len(DATEN) <= 255 Then
            ' Short frame: 0x02, one length byte, data, 0x03. For example, "AB" goes out as 0x02
            ' 0x02 'A' 'B' 0x03.
            C = devSEND(Chr(&H2) & Chr(Len(DATEN)) & DATEN & Chr(&H3))        'SOF <0,1,2,3> Databyte <EOF=3>
        Else
            'nheitliche API 
            C = devSEND(Chr(&H1) & Chr(DATEN.Length And 255) & Chr(DATEN.Length >> 8 And 255) & DATEN & Chr(&H3))
        End If

        'Fehler bei senden-> 
        If Not C = COMM_ERRORS.OK Then
            devRETURNCODE = C           'info
            Return C
        End If

        ' maxTimeout 0 means send only; no reply is read, and RECEIVEdata stays empty.
        If maxTimeout = 0 Then Return COMM_ERRORS.OK

        '=============================================================
        'USB START waiting for response ========= RUN THREAD /Pseudo ASYNCHRON
        '=============================================================


        Dim RXSTp As TX_STATUS = TX_STATUS.waitSTX                      'Startstatus ist Wait STX
        Dim ARAlen As Integer = 0


        Dim TIMEstemp As Double

        Dim rxELAPSE As Double

        TIMEOUT = maxTimeout
        Dim readCNT As Integer = 0

        If TIMEOUT = 0 Then Stop

        rxELAPSE = Now.TimeOfDay.TotalMilliseconds
        TIMEstemp = rxELAPSE                                            'timestamping aktivieren während RX


        'active timer
        While (Me.TIMEOUT > 0)

            subTC = (Now.TimeOfDay.TotalMilliseconds - TIMEstemp)       'ablauf einer einer einheit gezählt
            If subTC > 10 Or subTC < -10 Then                           'timer sprung>  TIMEBASE
                TIMEstemp = Now.TimeOfDay.TotalMilliseconds
                ' Each tick of more than 10 ms takes only 2 off the counter. So the default
                ' maxTimeout of 650 lasts 325 ticks, which is at least about 3.25 s, not 650 ms.
                Me.TIMEOUT -= 2                                         'countdown bei asynchr.<RXbuffer per gecounter host aktuallisiert
                If Me.TIMEOUT < 0 Then Me.TIMEOUT = 0
            End If

            C = Me.devRECEIVE()         'holt alle bytes in den in puffer

            If Not C = COMM_ERRORS.OK Then
                devRETURNCODE = C
                Return C
            End If

            If Me.RECEIVEdata.Length > 0 Then
                'Start einzelDaten zeichen in ARAzeichen berratbeiten 
                Select Case RXSTp                                       'entsprechend status ewarteten zeichen analisieren
                    Case TX_STATUS.waitSTX                             'wait Start of Frame
                        If AscW(Me.RECEIVEdata.Chars(0)) = &H2 Then         'if STX and wait for 8 bit LEN
                            RXSTp = TX_STATUS.waitLEN8
                            Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)
                        ElseIf AscW(Me.RECEIVEdata.Chars(0)) = &H1 Then    'if STX and wait for 16 Bit LEN
                            RXSTp = TX_STATUS.waitLEN16low
                            Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)
                        Else
                            Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)         'verwerfe zeichen
                        End If

                    Case TX_STATUS.waitLEN8                             'wait for response to send command
                        ARAlen = Asc(Me.RECEIVEdata.Chars(0))           '8 bit ARA length
                        'hier abfrage auf fehlerhafte &lenglängen
                        RXSTp = TX_STATUS.waitDATA                      'wenig data für ara transmitted daher kein länge ck
                        Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)

                    Case TX_STATUS.waitLEN16low
                        ARAlen = Asc(Me.RECEIVEdata.Chars(0))           'lowbyte
                        RXSTp = TX_STATUS.waitLEN16high
                        Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)

                    Case TX_STATUS.waitLEN16high
                        ARAlen = ARAlen + (256 * Asc(Me.RECEIVEdata.Chars(0)))         '16 bit length
                        'für ARA besser auf längere Verbindung prüfen, hinweise auswerten
                        If ARAlen > 1024 Then                           'ARA frames bis kürzung auf 1024byteběnötigen sensless length
                            Return COMM_ERRORS.Frame_to_Long            'ARA not found or all dmx data accepted
                        End If

                        RXSTp = TX_STATUS.waitDATA                      'wenig data für ara transmitted daher kein länge
                        Me.RECEIVEdata = Mid(Me.RECEIVEdata, 2)

                    Case TX_STATUS.waitDATA                             'framequittung bei ARbeitsinterface? oder linkspezifisches Byte
                        'Datenlänge erscheinen auf ETX adressieren detailanalyse und vortext (null terminiert /bin -)
                        If Not Me.RECEIVEdata.Length < ARAlen Then
                            RXSTp = TX_STATUS.waitETX                   'deviceFRame kann auch länger werden RECeive till <ETX> (entrahmen)
                        End If

                    Case TX_STATUS.waitETX
                        If Me.RECEIVEdata.Length > ARAlen Then
                            ' The character right after ARAlen data characters must be 0x03;
                            ' anything else rejects the frame. For example, ARAlen 4 with "ABCD" &
                            ' Chr(3) leaves RECEIVEdata as "ABCD".
                            If Asc(Me.RECEIVEdata.Chars(ARAlen)) = &H3 Then
                                Me.RECEIVEdata = Mid(Me.RECEIVEdata, 1, ARAlen) 'zulässige antwortlänge
                                TIMEOUT = 0

                                devRETURNCODE = COMM_ERRORS.OK
                                Return COMM_ERRORS.OK
                            Else
                                Return COMM_ERRORS.INVALID_FRAME_ETX_CHARACTER

                            End If
                        End If

                End Select
            End If

        End While

        'create timeout Errror
        Dim rxTOUT As Double
        rxTOUT = Now.TimeOfDay.TotalMilliseconds

        RX_ERROR_STRING = "devSENDframe RX Timeout Error:" & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "TX Entry:" & TXC & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "RX Start +" & rxELAPSE - TXC & "ms" & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "RX End +" & rxTOUT - rxELAPSE & "ms" & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "Timeout:" & maxTimeout & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "Status of RX:" & RXSTp.ToString & Chr(13) & Chr(10)
        RX_ERROR_STRING = RX_ERROR_STRING & "TX Data[" & DATEN.Length & "]" & DATEN & Chr(13) & Chr(10)

        devRETURNCODE = COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR
        Return devRETURNCODE

    End Function

    ''' <summary>
    ''' The TIMEOUT parameter hides the TIMEOUT field inside this method. The reply data is read as
    ''' destination address, source address, then payload.
    ''' </summary>
    Private Function devSENDECPFRAME(ByRef txFRAME As DATAFRAME, ByRef rxFRAME As DATAFRAME, Optional ByVal TIMEOUT As Integer = 500) As COMM_ERRORS
        'send ecp Data immer wenn rx available->promise NOP-data als default.
        'sendEcPFRAME antwortet wenn frame empfangen (erste antwort, nicht zwingend eine ACK)
        'wenn kein timeout-> antwort verpkt bysende empfängeraddress empfang OK
        Dim RESULT As COMM_ERRORS = Me.devSENDFRAME(Chr(txFRAME.TO_ADR) & Chr(txFRAME.FROM_ADR) & txFRAME.DATA, TIMEOUT)   'warten length + 255msek= spec max. frame length (ara -> frame total length))
        If Not RESULT = COMM_ERRORS.OK Then
            devRETURNCODE = RESULT
            Return RESULT
        End If


        If TIMEOUT = 0 Then               'für alles ohne fesntbetrieb (receive wird durch Timeout oder Set RTS gesteuert)
            ' With no reply read, both addresses become 0x80 and data is empty. Through SEND this
            ' yields Wrong_Packet_Received, since 0x80 is outside the host range 0xE0 to 0xF0.
            rxFRAME.FROM_ADR = FT_MODEM_STATUS_DCD
            rxFRAME.TO_ADR = FT_MODEM_STATUS_DCD                           'fehlendes ack Signal als Antwort
            rxFRAME.DATA = ""
            Return COMM_ERRORS.OK
        End If

        ' A reply needs at least the two address bytes; a shorter one is reported as a receive
        ' timeout.
        If Me.RECEIVEdata.Length < 2 Then
            devRETURNCODE = COMM_ERRORS.RECEIVE_TIMOUT_FRAME_ERROR
            Return devRETURNCODE
        End If

        rxFRAME.FROM_ADR = Asc(Me.RECEIVEdata.Chars(1))
        rxFRAME.TO_ADR = Asc(Me.RECEIVEdata.Chars(0))

        'absender =
        rxFRAME.DATA = Mid(Me.RECEIVEdata, 3)

        devRETURNCODE = COMM_ERRORS.OK
        Return devRETURNCODE

    End Function


    'Device Information =>low level
    Public Function genPORTNAME(Optional ByVal SHORTinfo As Boolean = False) As String
        'generating portname for USB-COM-DMXface or LAN-DMXface only if sHORTinfo = False
        'COM-devices are prefixed with RS485 or DMXface
        'LAN-devices dDO NOT
        'SHORT- device type specification


        If Not SHORTinfo Then
            ' A LAN name that contains neither DMXFACE nor WIZ108 falls through to the empty
            ' string at the end.
            If Me.DEVICEtype = DEVICE_TYPES.LAN_PORT Then
                If InStr(Me.DEVICEname.ToUpper, "DMXFACE") Then
                    Return "LAN:DMXface " & Me.IPADDRESS & ":" & Me.PORT & " (" & Me.wizLAN_STATUS & ")"

                ElseIf InStr(Me.DEVICEname.ToUpper, "WIZ108") Then
                    Return "LAN:NET Modul " & Me.IPADDRESS & ":" & Me.PORT

                End If
            Else

                ' Any USB device whose name lacks RS485 is labelled DMXface.
                If InStr(Me.DEVICEname.ToUpper, "RS485") Then
                    Return "USB:RS485 " & Me.DEVICEname & " - " & Me.SERIALnumber

                Else
                    'Device ist ein DMXface
                    Return "USB:DMXface " & Me.DEVICEname & " - " & Me.SERIALnumber

                End If

            End If

        Else

            '0=usb,1=RS485=LAN, 2=WIZ108,3= DMXface, 4=nochnicht_definiert
            If Me.DEVICEtype = DEVICE_TYPES.LAN_PORT Then
                Return Me.IPADDRESS
            Else
                Return "USB"
            End If

        End If

        Return ""
    End Function

    Public Property SINGLEconnectMODE As Boolean                         'Single oder multiconnect Verbindung?
        Get
            Return _SINGLEconnectMODE
        End Get
        Set(value As Boolean)

            'kein SINGLECONNECT bei USB_CONNECTION (sonst keine Antwort=0 Bytes an bootmode DMXface3
            If DEVICEtype = DEVICE_TYPES.USB Then
                ' USB always stays in normal mode whatever value is given. Set DEVICEtype before
                ' this property, because switching to USB later does not reset the flag.
                Me._SINGLEconnectMODE = False                           'bei USB=>im DMXface keine stati
                Exit Property
            End If

            _SINGLEconnectMODE = value                                  'value zusammen aus einzeleigenschaften!!!

            If value = True Then
                'schalte auf SingleMODE-> schliesse port wenn offen
                Call thWAIT_COMPLETE()
                If Me.CONN_STATUS = G_STATUS.OPEN Then
                    ' Switching to single-connect mode closes an open link at once.
                    devRETURNCODE = Me.devCLOSE()                       'Schliesse Verbindung=> Achtung kein Statesave!
                End If
            End If


        End Set
    End Property

    ''' <summary>
    ''' Only OPEN, or any state other than the three listed, counts as open.
    ''' </summary>
    Public ReadOnly Property devISOPEN() As Boolean
        Get
            If (Me.CONN_STATUS = G_STATUS.CLOSED) Then
                Return False
            ElseIf Me.CONN_STATUS = G_STATUS.CLOSED_ERR Then
                Return False
            ElseIf Me.CONN_STATUS = G_STATUS.CONNECTING Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public WriteOnly Property devSTATUS_DTR() As Boolean
        Set(value As Boolean)
            If Me.CONN_STATUS = G_STATUS.CLOSED Then Exit Property

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB
                    If value Then
                        FT_SetDtr(usbHANDLE)
                    Else
                        FT_ClrDtr(usbHANDLE)
                    End If
                Case Else
                    '(nicht unterstützt in Lan modus.
            End Select
        End Set
    End Property

    Public WriteOnly Property devSTATUS_RTS() As Boolean
        Set(value As Boolean)

            If Me.CONN_STATUS = G_STATUS.CLOSED Then Exit Property

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB
                    If value Then
                        'set RTS
                        FT_SetRts(usbHANDLE)
                    Else
                        FT_ClrRts(usbHANDLE)
                    End If
                Case Else
                    '(nicht unterstützt in Lan modus.
            End Select
        End Set
    End Property

    Public ReadOnly Property devSTATUS_CTS() As Boolean
        Get
            ' The status starts at 0; the driver's return code is not checked.
            Dim lngModemStatus As Integer

            If Me.CONN_STATUS = G_STATUS.CLOSED Then Return False

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB


                    ' Get Modem Status
                    FT_GetModemStatus(usbHANDLE, lngModemStatus)
                    If (lngModemStatus And FT_MODEM_STATUS_CTS) Then Return True

                Case Else
                    '(nicht unterstützt in Lan modus.
                    Return False
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property devSTATUS_DSR() As Boolean
        Get
            Dim lngModemStatus As Integer

            If Me.CONN_STATUS = G_STATUS.CLOSED Then Return False

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB


                    ' Get Modem Status
                    FT_GetModemStatus(usbHANDLE, lngModemStatus)
                    If (lngModemStatus And FT_MODEM_STATUS_DSR) Then Return True

                Case Else
                    '(nicht unterstützt in Lan modus.
                    Return False
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property devSTATUS_RI() As Boolean
        Get
            Dim lngModemStatus As Integer

            If Me.CONN_STATUS = G_STATUS.CLOSED Then Return False

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB

                    ' Get Modem Status
                    FT_GetModemStatus(usbHANDLE, lngModemStatus)
                    If (lngModemStatus And FT_MODEM_STATUS_RI) Then Return True

                Case Else
                    '(nicht unterstützt in Lan modus.
                    Return False
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property devSTATUS_DCD() As Boolean
        Get
            Dim lngModemStatus As Integer

            If Me.CONN_STATUS = G_STATUS.CLOSED Then Return False

            Select Case DEVICEtype
                Case DEVICE_TYPES.USB

                    ' Get Modem Status
                    FT_GetModemStatus(usbHANDLE, lngModemStatus)
                    If (lngModemStatus And FT_MODEM_STATUS_DCD) Then Return True

                Case Else
                    '(nicht unterstützt in Lan modus.
                    Return False
            End Select
            Return False
        End Get
    End Property

    'prüf/Testfunktionen

    Public Function STATUStoTEXT(ByVal STATUSCODE As COMM_ERRORS) As String
        'Übersetzt Statuscode in Text
        If STATUSCODE = COMM_ERRORS.OTHERerror Then
            ' This returns the last stored message, which every later OTHERerror failure
            ' overwrites.
            Return OTHERerror                   'als fehlertext projected property OTHERerror zurück
        Else
            Return STATUSCODE.ToString          'sonst enum als text
        End If

    End Function


    'Helper FUNKTIONEN 

    Private Function STRtoBYTE_A(ByRef STRINGDATA As String, ByVal POSITION As Integer) As Byte

        Dim RETBW As Byte
        Try
            ' POSITION is 1-based; an out-of-range position returns 0.
            RETBW = Asc(STRINGDATA.Chars(POSITION - 1))
        Catch
            'fehler also
            RETBW = &H0
        End Try
        Return RETBW

    End Function

    ''' <summary>
    ''' For example, 0x1234 gives 0x34 here and 0x12 from HIGH.
    ''' </summary>
    Private Function LOW(ByVal INDATA As Integer) As Integer
        LOW = INDATA And &HFF

    End Function
    Private Function HIGH(ByVal INDATA As Integer) As Integer
        HIGH = (INDATA And &HFF00) >> 8

    End Function


End Class
