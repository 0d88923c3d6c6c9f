' Finds devices and opens a connection to one of them. Devices are either USB adapters listed
' through the FTDI D2XX library or network units that answer a UDP search, and each one found is
' kept in the six-slot CHANNEL array. GET_DEVICES fills USB slots at once from slot 0 and then
' sends a search datagram. The replies come in later through the socket's DataArrival event, and
' each one fills the next free slot. countALL is the sum of the two counters, so it is both the
' device count and the next free index. SETUPconnection takes a connection record, which
' LOADconnection and SAVEconnection read and write as a small text file, rediscovers the matching
' channel and opens it.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Windows.Forms

Public Class INTERFACES

    ''' <summary>
    ''' Returned unchanged by DLLversion.
    ''' </summary>
    Const MYVERSION As String = "SPL_INTERFACING.dll V1.32"
    ''' <summary>
    ''' Upper bound 5 gives six slots (0 to 5). USB devices take the low slots first, and LAN
    ''' entries are appended after them at index countALL.
    ''' </summary>
    Public CHANNEL(5) As COMM_CHANNEL
    ''' <summary>
    ''' Two-letter keys sent in the search datagram, one per line. RECEIVEUDP parses the same keys
    ''' at the start of each reply line.
    ''' </summary>
    Private COMMANDS() As String = {"MC", "VR", "MN", "UN", "ST", "IM", "OP", "DD", "CP", "PO", "DG", "KA", "KI", "KE", "RI", "LI", "SM", "GW", "DS", "PI", "PP", "DX", "DP", "DI", "DW", "DH", "LP", "RP", "RH", "BR", "DB", "PR", "SB", "FL", "IT", "PT", "PS", "PD", "TE", "SS", "NP", "SP"}
    ''' <summary>
    ''' Destination UDP port of the search datagram.
    ''' </summary>
    Private bPort As Integer = 50001
    Private udpRep As System.Net.IPEndPoint
    ''' <summary>
    ''' Sent after the PW key in the search message. When empty, SearchMsgBytes sends a single space
    ''' instead.
    ''' </summary>
    Public Property UDPsearchNAME As String = ""
    ''' <summary>
    ''' Declared WithEvents so that its DataArrival event reaches RECEIVEUDP.
    ''' </summary>
    WithEvents SCKUDP As clsSckUDP


#Region "DIMs"

#Region "USB_FTDIbrdGET"
    'FTDI COMMAND Constants
    Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    ''' <summary>
    ''' The list flags are ORed with an open-by flag to choose a device count, or a description or
    ''' serial number by index.
    ''' </summary>
    Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    Const FT_LIST_BY_INDEX As Integer = &H40000000
    ''' <summary>
    ''' Reset to zero by INITIALIZE_DEVICES. Each slot that is filled must raise exactly one of
    ''' these counters, or countALL no longer points at the next free slot.
    ''' </summary>
    Private USB_COUNT As Integer
    Private NET_COUNT As Integer


    ''' <summary>
    ''' Both declarations bind FT_ListDevices, with different parameter shapes. The count form
    ''' returns the number through the ByRef argument, and the string form writes into a
    ''' caller-sized buffer.
    ''' </summary>
    Private Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef lngNumberOfDevices As Integer, ByVal pvArg2 As String, ByVal lngFlags As Integer) As Integer
    Private Declare Function FT_GetDeviceString Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal lngDeviceIndex As Integer, ByVal lpszDeviceString As String, ByVal lngFlags As Integer) As Integer
    Private Declare Function FT_GetDeviceInfo Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lngFT_Type As Integer, ByRef lngID As Integer, ByVal pucSerialNumber As String, ByVal pucDescription As String, ByRef pvDummy As Byte) As Integer
#End Region

#End Region

    ''' <summary>
    ''' Channels are created before the socket, so every slot is non-Nothing before any search reply
    ''' can arrive.
    ''' </summary>
    Public Sub New()
        INITIALIZE_DEVICES()
        SCKUDP = New clsSckUDP
    End Sub

    ''' <summary>
    ''' Existing channel objects are closed and reinitialised in place rather than replaced. Callers
    ''' that hold a CHANNEL reference therefore see it reset, while empty slots get new objects.
    ''' </summary>
    Private Sub INITIALIZE_DEVICES()
        USB_COUNT = 0 : NET_COUNT = 0
        For x As Integer = 0 To CHANNEL.Count - 1
            If Not IsNothing(CHANNEL(x)) Then
                CHANNEL(x).devCLOSE()
                CHANNEL(x).INITIALIZE()
            Else
                CHANNEL(x) = New COMM_CHANNEL
            End If
        Next
    End Sub

    'INT.GET_DEVICES()
    Public Function GET_DEVICES(Optional ByVal CONNECTION_TYPE As CONNECTION_TYPE = CONNECTION_TYPE.GET_USBandLAN) As COMM_ERRORS
        ' Every call discards the previous results first. The USB part finishes before this
        ' returns, but the LAN part only sends the search. Network devices show up later as
        ' replies are handled, so countNET can still be 0 when this returns.
        INITIALIZE_DEVICES()
        udpRep = Nothing
        USB_COUNT = 0 : NET_COUNT = 0
        Dim returnVALUE As COMM_ERRORS
        Dim tmpCTR As Integer = 0
        Dim sBuffer As String
        Dim lngRETURN As Integer

        If CONNECTION_TYPE = CONNECTION_TYPE.GET_USB Or CONNECTION_TYPE = CONNECTION_TYPE.GET_USBandLAN Then
            'Suche USB Geräte
            Try
                ' With FT_LIST_NUMBER_ONLY the string argument is unused. The device count arrives
                ' in lngRETURN instead.
                Dim tmpSTR As String = vbNullChar
                returnVALUE = CType(FT_GetNumberOfDevices(lngRETURN, tmpSTR, FT_LIST_NUMBER_ONLY), COMM_ERRORS) 'Find out how many devices are connected
                If returnVALUE = COMM_ERRORS.OK Then
                    If lngRETURN > 0 Then
                        For tmpCTR = 0 To lngRETURN - 1
                            ' The native call writes into this string, so it must already hold
                            ' enough characters: 64 for the description and 16 for the serial
                            ' number.
                            sBuffer = Space$(64)
                            returnVALUE = CType(FT_GetDeviceString(tmpCTR, sBuffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION), COMM_ERRORS) 'Find out information about the device
                            If returnVALUE = COMM_ERRORS.OK Then
                                ' Unused buffer space and the native terminator are removed. An
                                ' index whose description ends up empty gets no slot and is not
                                ' counted.
                                Dim tmpPUT As String = Replace(Trim(sBuffer), Chr(0), "")
                                If Not tmpPUT = "" Then
                                    CHANNEL(countALL).DEVICEname = tmpPUT

                                    sBuffer = Space$(16)
                                    returnVALUE = CType(FT_GetDeviceString(tmpCTR, sBuffer, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER), COMM_ERRORS) 'Find out information about the device
                                    CHANNEL(countALL).SERIALnumber = Replace(Trim(sBuffer), Chr(0), "")

                                    CHANNEL(countALL).DEVICEtype = DEVICE_TYPES.USB
                                    CHANNEL(countALL).usbINDEX = tmpCTR
                                    USB_COUNT += 1
                                    ' This is checked after the slot is filled. When the sixth
                                    ' device fills the last slot, the user is told and the search
                                    ' ends with OK, and the LAN search is skipped.
                                    If countALL >= CHANNEL.Count Then
                                        MsgBox("Es können nicht alle Geräte angezeigt werden, zuviele Verbindungen!")
                                        Return COMM_ERRORS.OK
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch
            End Try
        End If

        If CONNECTION_TYPE = CONNECTION_TYPE.GET_LAN Or CONNECTION_TYPE = CONNECTION_TYPE.GET_USBandLAN Then
            'SEARCH NET DEVICES
            Dim refBuffer() As Byte = SearchMsgBytes(UDPsearchNAME)
            ' The target address comes from application settings. IPAddress.Parse throws on a
            ' malformed value, and that exception is not caught here.
            udpRep = New IPEndPoint(IPAddress.Parse(My.Settings.UDPsearchADDRESS), bPort)
            Try
                ' Binding to port 0 lets the system choose a free local port for the socket that
                ' will also receive the replies. Socket errors are swallowed, so the result is
                ' still OK.
                SCKUDP.Bind(0)
                SCKUDP.SendTo(refBuffer, udpRep)
            Catch
            End Try
        End If
        Return COMM_ERRORS.OK
    End Function


    ''' <summary>
    ''' Socket errors are only logged. After this the socket and all slots are Nothing.
    ''' </summary>
    Public Sub END_INTERFACE()
        Try
            SCKUDP.Close()
        Catch
            Debug.Print("CATCH bei END_INTERFACE")
        End Try
        SCKUDP = Nothing
        CLOSE_ALL()

        Dim tmpcount As Integer
        For tmpcount = 0 To CHANNEL.Length - 1
            If Not IsNothing(CHANNEL(tmpcount)) Then
                CHANNEL(tmpcount) = Nothing
            End If
        Next
    End Sub

    '---------------------------------------------------------------------------
    '   Funktions-Name  : SAVEconnection
    '   Funktions-Typ   : 
    '   Erstellungsdatum: 07.02.2011 11:09:11
    '   Änderungsdatum  : 07.02.2011 11:09:11
    '   Parameter       : CONNECTIONdata, Filename
    '   Rückgabewert    : 
    '   Kurzbeschreibung: speichert die Verbindungsdaten als Connection-File
    '---------------------------------------------------------------------------
    Function SAVEconnection(ByRef CONNECTIONdata As STARTupCONNECTION, ByVal Filename As String) As Integer
        ' Writes the same 8-character headers that LOADconnection expects, plus a bare DMXFACE
        ' line only when localUSBdevice is set. Returns 0 on success or -1 if the file cannot be
        ' written.
        Try
            Dim tmpFILE As New IO.StreamWriter(Filename)
            tmpFILE.WriteLine("CONNTYP:" & CONNECTIONdata.CONNtype)
            If CONNECTIONdata.localUSBdevice Then tmpFILE.WriteLine("DMXFACE")
            tmpFILE.WriteLine("BUS_ADR:" & CONNECTIONdata.BUSaddress.ToString)
            tmpFILE.WriteLine("IP__ADR:" & CONNECTIONdata.IPaddress)
            tmpFILE.WriteLine("PORTADR:" & CONNECTIONdata.PORT)
            tmpFILE.WriteLine("SERIALN:" & CONNECTIONdata.SERIAL)
            tmpFILE.Close()
            Return (0)
        Catch
            Return (-1)
        End Try
    End Function

    ''' <summary>
    ''' The record is reset first, so any line missing from the file leaves that field at its
    ''' initial value. Lines with unknown headers are ignored.
    ''' </summary>
    Function LOADconnection(ByRef CONNECTIONdata As STARTupCONNECTION, ByVal FILEname As String) As Integer
        Dim line As String = ""
        Dim tmpHEADER As String

        CONNECTIONdata.INITIALIZE()
        Try
            Dim tmpFILE As New IO.StreamReader(FILEname)
            While Not tmpFILE.EndOfStream
                line = tmpFILE.ReadLine
                ' Headers are matched case-insensitively on the first eight characters, and the
                ' value starts at character 9. For example, "ip__adr:" followed by a value is
                ' accepted.
                tmpHEADER = Mid(line, 1, 8).ToUpper
                Select Case tmpHEADER
                    Case "CONNTYP:" : CONNECTIONdata.CONNtype = Mid(line, 9).Trim
                    ' DMXFACE has seven characters, so it matches only when it is the whole line.
                    ' Trailing text after it stops the match.
                    Case "DMXFACE" : CONNECTIONdata.localUSBdevice = True
                    ' Val reads the leading number and gives 0 for text that is not numeric.
                    Case "BUS_ADR:" : CONNECTIONdata.BUSaddress = Val(Mid(line, 9))
                    Case "IP__ADR:" : CONNECTIONdata.IPaddress = Mid(line, 9).Trim
                    Case "PORTADR:" : CONNECTIONdata.PORT = (Mid(line, 9).Trim)
                    Case "SERIALN:" : CONNECTIONdata.SERIAL = Mid(line, 9).Trim
                End Select
            End While
            tmpFILE.Close()
            ' Valid is set only after the whole file has been read. Any exception returns -1 and
            ' leaves Valid as set by INITIALIZE.
            CONNECTIONdata.Valid = True
            Return (0)
        Catch
            Return (-1)
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the opened slot, or -1 if the record is invalid, nothing was found,
    ''' nothing matched or the open failed.
    ''' </summary>
    Public Function SETUPconnection(ByRef refCONNDATA As STARTupCONNECTION) As Integer
        Dim bolFOUND As Boolean = False

        INITIALIZE_DEVICES()

        ' Assigned before the validity check, so the caller gets a channel reference even when
        ' setup fails.
        refCONNDATA.COMMchannel = CHANNEL(CHANNELS.LMS_CONNECTOR)
        If Not refCONNDATA.Valid Then
            Return (-1)
        End If

        Dim refDEVICETYPE As DEVICE_TYPES

        ' Only these exact CONNtype strings select a LAN port. Anything else, including an empty
        ' string, is treated as USB.
        Select Case refCONNDATA.CONNtype
            Case "LAN-SERVER", "LAN-PORT", "SERVER", "NETWORK-RS485", "2", "LAN_PORT"
                refDEVICETYPE = DEVICE_TYPES.LAN_PORT
            Case Else
                refDEVICETYPE = DEVICE_TYPES.USB
        End Select

        If refDEVICETYPE = DEVICE_TYPES.LAN_PORT Then
            ' The LAN path adds the stored address and port directly, with no UDP search. The CInt
            ' conversion throws if PORT is not numeric.
            addIPADDRESS(refCONNDATA.IPaddress, CInt(refCONNDATA.PORT))
        Else
            GET_DEVICES(CONNECTION_TYPE.GET_USB)
        End If

        ' A USB scan that found no devices ends setup here.
        If countALL = 0 Then Return (-1)

        Dim tmpCTR As Integer = 0

        For tmpCTR = 0 To countALL - 1
            ' For a local USB device only the serial number has to match, and ECPmode is turned
            ' off for that slot.
            If refCONNDATA.localUSBdevice Then
                If refCONNDATA.SERIAL = CHANNEL(tmpCTR).SERIALnumber Then
                    CHANNEL(tmpCTR).ECPmode = False
                    refCONNDATA.COMMchannel = CHANNEL(tmpCTR)
                    bolFOUND = True
                    Exit For
                End If
            Else
                ' Otherwise the device type, IP address, port and serial number must all match,
                ' and ECPmode is turned on.
                If refDEVICETYPE = CHANNEL(tmpCTR).DEVICEtype Then
                    If refCONNDATA.IPaddress = CHANNEL(tmpCTR).IPADDRESS Then
                        If refCONNDATA.PORT = CHANNEL(tmpCTR).PORT Then
                            If refCONNDATA.SERIAL = CHANNEL(tmpCTR).SERIALnumber Then
                                CHANNEL(tmpCTR).ECPmode = True
                                refCONNDATA.COMMchannel = CHANNEL(tmpCTR)
                                bolFOUND = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If bolFOUND Then
            ' After Exit For, tmpCTR still holds the matching index, so this opens the matching
            ' slot and returns its number.
            If (CHANNEL(tmpCTR).devOPEN = COMM_ERRORS.OK) Then
                Return (tmpCTR)
            End If
        End If
        Return (-1)
    End Function


    ''' <summary>
    ''' Slots that are Nothing, as after END_INTERFACE, are skipped. Always returns OK.
    ''' </summary>
    Public Function CLOSE_ALL() As COMM_ERRORS
        Dim tmpCounter As Integer
        For tmpCounter = 0 To CHANNEL.Count - 1
            If Not IsNothing(CHANNEL(tmpCounter)) Then
                CHANNEL(tmpCounter).devCLOSE()
            End If
        Next
        Return COMM_ERRORS.OK
    End Function


    'INT.countALL
    Public ReadOnly Property countALL As Integer
        Get
            ' For example, with 2 USB devices and 1 network reply this returns 3, which is also
            ' the slot the next entry will take.
            Return (USB_COUNT + NET_COUNT)
        End Get
    End Property


    'INT.countUSB
    Public ReadOnly Property countUSB As Integer
        Get
            Return (USB_COUNT)
        End Get
    End Property


    'INT.countNET
    Public ReadOnly Property countNET As Integer
        Get
            Return (NET_COUNT)
        End Get
    End Property


    'INT.DLLversion
    Public ReadOnly Property DLLversion As String
        Get
            Return (MYVERSION)
        End Get
    End Property


    ''' <summary>
    ''' If the address is already present with that port, the existing index is returned. Otherwise
    ''' the entry goes into slot countALL and its index is returned. Example: with 2 USB devices,
    ''' the new entry is slot 2 and 2 is returned. This requires a free slot and non-Nothing entries.
    ''' </summary>
    Public Function addIPADDRESS(ByVal IPaddress As String, ByVal PORT As Integer) As Integer
        Dim tmpCOUNTER As Integer
        For tmpCOUNTER = 0 To CHANNEL.Count - 1
            ' Exact string comparison, so the same host written another way is added as a new
            ' slot.
            If CHANNEL(tmpCOUNTER).IPADDRESS = IPaddress AndAlso CHANNEL(tmpCOUNTER).PORT = PORT Then
                Return (tmpCOUNTER)
            End If
        Next
        CHANNEL(countALL) = New COMM_CHANNEL
        CHANNEL(countALL).IPADDRESS = IPaddress
        CHANNEL(countALL).PORT = PORT
        CHANNEL(countALL).DEVICEtype = DEVICE_TYPES.LAN_PORT
        NET_COUNT += 1
        Return (countALL - 1)
    End Function


    ''' <summary>
    ''' With an empty name the text is "PW " then CRLF, followed by each command key and CRLF in
    ''' turn. The result is the 10-byte prefix followed by the ASCII bytes of that text.
    ''' </summary>
    Private Function SearchMsgBytes(ByVal pwd As String) As Byte()
        Dim tmpCTR As Short = 0
        Dim cmd As String = ""
        For tmpCTR = 0 To COMMANDS.Length - 1
            cmd += COMMANDS(tmpCTR) & vbCrLf
        Next
        If pwd = "" Then pwd = " " 'default
        cmd = "PW" & pwd & vbCrLf & cmd
        Dim cmdBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
        ' The upper bound 10 + n - 1 gives exactly 10 + n bytes, so both copies fill the array
        ' with nothing left over.
        Dim finalBytes(10 + cmdBytes.Length - 1) As Byte
        Dim prefixBytes() As Byte = prefix_MA("FF:FF:FF:FF:FF:FF")
        Array.ConstrainedCopy(prefixBytes, 0, finalBytes, 0, 10)
        Array.ConstrainedCopy(cmdBytes, 0, finalBytes, 10, cmdBytes.Length)
        Return finalBytes
    End Function

    ''' <summary>
    ''' Builds two fixed lead bytes, six bytes from colon-separated hex groups and a closing CR LF.
    ''' If the string does not split into six groups, all six address bytes become FF.
    ''' </summary>
    Private Function prefix_MA(ByVal mac As String) As Byte()
        Dim preBytes(9) As Byte
        preBytes(0) = &H4DS
        preBytes(1) = &H41S
        Dim macSplit As String() = Split(mac, ":")
        If macSplit.Length = 6 Then
            For i As Short = 0 To 5
                preBytes(2 + i) = CInt("&H" & macSplit(i))
            Next
        Else
            For i As Short = 0 To 5
                preBytes(2 + i) = &HFFS
            Next
        End If
        preBytes(8) = &HDS      'CR
        preBytes(9) = &HAS      'LF
        Return preBytes
    End Function

    ''' <summary>
    ''' Seeded with the current millisecond, so there are at most 1000 distinct seeds. Next(1,
    ''' 65535) yields 1 to 65534.
    ''' </summary>
    Private Function GetRndPort() As UInt16
        Dim newPort As UInt16 = 0
        Dim rndNetwork As Random = New Random(Now.Millisecond)
        newPort = CType(rndNetwork.Next(1, 65535), UInt16)
        Return newPort
    End Function

    ''' <summary>
    ''' Each datagram is treated as one device's full answer. Its lines fill CHANNEL(countALL), and
    ''' NET_COUNT is raised at the end so the next reply goes to the next slot.
    ''' </summary>
    Private Sub RECEIVEUDP(ByVal len As Integer, ByVal dat() As Byte) Handles SCKUDP.DataArrival
        If len < 10 Then Exit Sub
        ' Once all slots are used, further replies are dropped.
        If countALL >= CHANNEL.Length Then Exit Sub
        ' The first 10 bytes, the same size as the prefix SearchMsgBytes sends, are skipped before
        ' the rest is decoded as ASCII.
        Dim rec(len - 1 - 10) As Byte
        Array.ConstrainedCopy(dat, 10, rec, 0, len - 10)
        Dim dataS As String = ASCIIEncoding.ASCII.GetString(rec)

        While dataS.Length > 2
            ' The previous step cuts each line just after its CR, so the next line starts with an
            ' LF that is removed here.
            While dataS.Length > 0 AndAlso Asc(Mid(dataS, 1, 1)) = &HA
                dataS = Mid(dataS, 2)
            End While
            Dim CRLFpos As Integer = InStr(dataS, vbCrLf)
            If CRLFpos = 0 Then Exit While
            ' For example, with "VR1.0" followed by CRLF, CRLFpos is 6. Mid from 3 for 5
            ' characters gives "1.0" plus CRLF, and the CR and LF are then removed, leaving "1.0".
            Dim line As String = Trim(Mid(dataS, 3, CRLFpos - 1))
            line = Replace(line, vbLf, "")
            line = Replace(line, vbCr, "")
            ' The target slot stays fixed for the whole datagram, because countALL only changes
            ' after the loop.
            With CHANNEL(countALL)
                ' A value that fails CInt, or that overflows, skips only its own line, and parsing
                ' continues with the next line.
                Try
                Select Case Mid(dataS, 1, 2)
                    Case "PW" : .wizPWDCONNECTION = line
                    Case "MC" : .wizMACaddress = line
                    Case "VR" : .wizVERSION = line
                    Case "MN" : .DEVICEname = line
                    Case "UN" : Exit Select
                    Case "ST" : .wizLAN_STATUS = line
                    Case "IM" : .wizIPMODE = line
                    Case "OP" : .wizOPERATIONMODE = line
                    Case "DD" : .wizDDNSFLAG = line
                    Case "CP" : .wizPWDENABLE = line
                    Case "PO" : Exit Select
                    Case "DG" : Exit Select
                    Case "KA" : Exit Select
                    Case "KI" : Exit Select
                    Case "KE" : Exit Select
                    Case "RI" : Exit Select
                    Case "LI" : .IPADDRESS = line
                    Case "SM" : .wizSUBNET = line
                    Case "GW" : .wizGATEWAY = line
                    Case "DS" : .wizDNSSERVER = line
                    Case "PI" : Exit Select
                    Case "PP" : Exit Select
                    Case "DX" : Exit Select
                    Case "DP" : Exit Select
                    Case "DI" : Exit Select
                    Case "DW" : Exit Select
                    Case "DH" : Exit Select
                    Case "LP" : .PORT = line
                    Case "RP" : .wizREMOTEHOSTPORT = CInt(line)
                    Case "RH" : .wizREMOTEHOSTIP = line
                    Case "BR"
                        ' Codes 5 to 13 are a rate index, so "12" becomes 115200. Any other value
                        ' is taken as the literal rate, so "9600" stays 9600.
                        Select Case CInt(line)
                            Case 13 : .comBAUDRATE = 230400
                            Case 12 : .comBAUDRATE = 115200
                            Case 11 : .comBAUDRATE = 57600
                            Case 10 : .comBAUDRATE = 38400
                            Case 9 : .comBAUDRATE = 28800
                            Case 8 : .comBAUDRATE = 19200
                            Case 7 : .comBAUDRATE = 14400
                            Case 6 : .comBAUDRATE = 9600
                            Case 5 : .comBAUDRATE = 4800
                            Case Else : .comBAUDRATE = CInt(line)
                        End Select

                    Case "DB" : .comDATABITS = CInt(line)
                    Case "PR" : .comPARITY = CInt(line)
                    Case "SB" : .comSTOPBITS = CInt(line)
                    Case "FL" : .comFLOWCONTROL = CInt(line)
                    Case "IT" : Exit Select
                    Case "PT" : Exit Select
                    Case "PS" : Exit Select
                    Case "PD" : Exit Select
                    Case "TE" : Exit Select
                    Case "SS" : Exit Select
                    Case "NP" : Exit Select
                    Case "SP" : Exit Select
                End Select
                Catch ex As InvalidCastException
                Catch ex As OverflowException
                End Try
                ' Keeps the text from the LF onward, and the inner loop strips that LF on the next
                ' pass.
                dataS = Mid(dataS, CRLFpos + 1)
            End With
        End While

        ' The slot is marked as a LAN port even if no line was recognised.
        CHANNEL(countALL).DEVICEtype = DEVICE_TYPES.LAN_PORT
        If Not countALL > CHANNEL.Count Then
            NET_COUNT += 1
        Else
            MsgBox("Es können nicht alle Verbindungen angezeigt werden, zuviele Verbindungen")
        End If
    End Sub

End Class
