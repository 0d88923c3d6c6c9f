' Stand-in for the lighting controller and the LAN modules in front of it, devices that are not
' rebuilt here. It speaks the framed protocol of myCONTROL's COMM_CHANNEL over TCP on 127.0.0.1,
' answers the network search on UDP port 50001 of 127.0.0.1, and keeps the controller's state
' (channels, outputs, inputs, scenes, programs, triggers, memory pages, clock), which it loads at
' start from its data file (controller.txt) and which the commands read and change.

''' <summary>
''' The controller: its state and its answers to the commands.
''' </summary>
Public Class Controller
    Public Shared ReadOnly CP1252 As Encoding = Encoding.GetEncoding(1252)
    Private Const ELEMENTletters As String = "SDPOIT"

    Public IDENT As String = ""
    Public NAME As String = ""
    Public SERIAL As String = ""
    Public BUSADDRESS As Integer
    Public MODULES As New List(Of KeyValuePair(Of String, Integer))
    Public CHANNEL(511) As Integer
    Public OUTPUT(23) As Integer
    Public INPUT(23) As Integer
    Public ANALOG(23) As Integer
    Public BUSINPUT(31) As Integer
    Public BUSANALOG(31) As Integer
    Public NAMES As New Dictionary(Of String, String)
    Public PAGES As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Scene number to its channels (number to value) and its outputs (number to value).
    ''' </summary>
    Public SCENES As New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
    Public SCENEoutputs As New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
    Public SCENEcalls As New List(Of Integer)
    Public PROGRAMcalls As New List(Of Integer)
    ''' <summary>
    ''' Zero-based trigger number to its 49-byte record.
    ''' </summary>
    Public TRIGGERS As New Dictionary(Of Integer, String)
    Public TRIGGERcalls As New List(Of Integer)
    Public CLOCKoffset As TimeSpan = TimeSpan.Zero
    Public ReadOnly LOCK As New Object

    Public Sub New(ByVal DATAFILE As String)
        Dim ELEMENTrecords As String = ""
        Dim ELEMENTpage As Integer = 239
        For Each LINE As String In File.ReadAllLines(DATAFILE, Encoding.UTF8)
            If LINE.Trim = "" OrElse LINE.StartsWith("#") Then Continue For
            Dim F() As String = LINE.Split("|"c)
            Select Case F(0)
                Case "IDENT" : IDENT = F(1)
                Case "NAME" : NAME = F(1)
                Case "SERIAL" : SERIAL = F(1)
                Case "BUSADDRESS" : BUSADDRESS = CInt(F(1))
                Case "MODULE" : MODULES.Add(New KeyValuePair(Of String, Integer)(F(1), CInt(F(2))))
                Case "ELEMENTS" : ELEMENTpage = CInt(F(1))
                Case "ELEMENT"
                    ELEMENTrecords &= Chr(ELEMENTletters.IndexOf(F(1)) + 1) & Chr(CInt(F(2))) & Chr(CInt(F(3))) & Chr(0)
                    NAMES(F(1) & F(2)) = F(4)
                Case "TABLE" : PAGES(CInt(F(1))) = TABLErecord(F)
                Case "CHANNEL" : CHANNEL(CInt(F(1)) - 1) = CInt(F(2))
                Case "OUTPUT" : OUTPUT(CInt(F(1)) - 1) = CInt(F(2))
                Case "INPUT" : SETinput(CInt(F(1)), CInt(F(2)), CInt(F(3)))
                Case "SCENE"
                    SCENES(CInt(F(1))) = PAIRS(F(2))
                    SCENEoutputs(CInt(F(1))) = PAIRS(F(3))
                Case "TRIGGER"
                    Dim RECORD(48) As Char
                    Dim SCENEnumbers() As String = F(2).Split(","c)
                    For I As Integer = 0 To SCENEnumbers.Length - 1
                        RECORD(2 + I) = Chr(CInt(SCENEnumbers(I)))
                    Next
                    Dim TIMER() As String = F(3).Split(" "c)
                    For I As Integer = 0 To 7
                        RECORD(24 + I) = Chr(Convert.ToInt32(TIMER(I), 16))
                    Next
                    TRIGGERS(CInt(F(1)) - 1) = New String(RECORD)
            End Select
        Next
        For PAGE As Integer = 0 To ELEMENTrecords.Length \ 128
            PAGES(ELEMENTpage - PAGE) = Mid(ELEMENTrecords, PAGE * 128 + 1, 128).PadRight(128, Chr(0))
        Next
    End Sub

    Private Shared Function PAIRS(ByVal TEXT As String) As Dictionary(Of Integer, Integer)
        Dim RESULT As New Dictionary(Of Integer, Integer)
        For Each PAIR As String In TEXT.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            RESULT(CInt(PAIR.Split("="c)(0))) = CInt(PAIR.Split("="c)(1))
        Next
        Return RESULT
    End Function

    ''' <summary>
    ''' The 128-byte table record: function, text (20), decimals, unit (8), the texts below and above
    ''' the range (8 each), the bound channels (32) as a letter and a number byte each, then five
    ''' points of a two-byte value and an 8-byte text.
    ''' </summary>
    Private Shared Function TABLErecord(ByVal F() As String) As String
        Dim BOUND As String = ""
        For Each B As String In F(8).Split(","c)
            BOUND &= B(0) & Chr(CInt(B.Substring(1)))
        Next
        Dim RECORD As String = Chr(CInt(F(2))) & F(4).PadRight(20, Chr(0)) & Chr(CInt(F(3))) & F(5).PadRight(8, Chr(0)) &
            F(6).PadRight(8, Chr(0)) & F(7).PadRight(8, Chr(0)) & BOUND.PadRight(32, Chr(0))
        For I As Integer = 9 To 13
            Dim POINT() As String = F(I).Split("="c)
            RECORD &= Chr(CInt(POINT(0)) >> 8) & Chr(CInt(POINT(0)) And 255) & POINT(1).PadRight(8, Chr(0))
        Next
        Return RECORD
    End Function

    ''' <summary>
    ''' Inputs from 25 up are bus inputs.
    ''' </summary>
    Public Sub SETinput(ByVal NUMBER As Integer, ByVal DIGITAL As Integer, ByVal VALUE As Integer)
        SyncLock LOCK
            If NUMBER >= 25 Then
                BUSINPUT(NUMBER - 25) = DIGITAL
                BUSANALOG(NUMBER - 25) = VALUE
            Else
                INPUT(NUMBER - 1) = DIGITAL
                ANALOG(NUMBER - 1) = VALUE
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property CLOCK As DateTime
        Get
            Return DateTime.Now + CLOCKoffset
        End Get
    End Property

    ''' <summary>
    ''' The reply to one command, empty where there is nothing to say.
    ''' </summary>
    Public Function ANSWER(ByVal CMD As String) As String
        SyncLock LOCK
            Dim ARG As String = CMD.Substring(1)
            Select Case CMD(0)
                Case "V"c : Return IDENT
                Case "M"c : Return NAME
                Case "N"c
                    If ARG.StartsWith(Chr(1)) Then SERIAL = ARG.Substring(1) Else Return SERIAL
                Case "F"c
                    If PAGES.ContainsKey(Asc(ARG(0))) Then Return PAGES(Asc(ARG(0)))
                    Return New String(Chr(255), 128)
                Case "E"c : PAGES(Asc(ARG(0))) = ARG.Substring(1)
                Case "O"c
                    If ARG(2) = "N"c Then
                        Dim KEY As String = ARG(0) & Asc(ARG(1))
                        If NAMES.ContainsKey(KEY) Then Return NAMES(KEY)
                    ElseIf ARG(0) = "S"c And ARG(2) = "S"c Then
                        SCENES(Asc(ARG(1))) = New Dictionary(Of Integer, Integer)
                        For I As Integer = 0 To CHANNEL.Length - 1
                            SCENES(Asc(ARG(1)))(I + 1) = CHANNEL(I)
                        Next
                    End If
                Case "T"c
                    If TRIGGERS.ContainsKey(Asc(ARG(0))) Then Return TRIGGERS(Asc(ARG(0)))
                    Return New String(Chr(0), 49)
                Case "A"c : TRIGGERS(Asc(ARG(0))) = ARG.Substring(1)
                Case Chr(20) : Return STATUS(Asc(ARG(0)))
                Case "K"c
                    For I As Integer = 0 To ARG.Length - 2 Step 2
                        CHANNEL(Asc(ARG(I))) = Asc(ARG(I + 1))
                    Next
                Case "U"c
                    For I As Integer = 1 To ARG.Length - 3 Step 3
                        CHANNEL(Asc(ARG(I)) * 256 + Asc(ARG(I + 1)) - 1) = Asc(ARG(I + 2))
                    Next
                Case "v"c
                    For I As Integer = 0 To ARG.Length - 2 Step 2
                        OUTPUT(Asc(ARG(I))) = Asc(ARG(I + 1))
                    Next
                Case "P"c
                    For Each C As Char In ARG
                        CALLnumber(Asc(C))
                    Next
                Case Chr(22)
                    For Each C As Char In ARG
                        TRIGGERcalls.Add(Asc(C))
                        If TRIGGERS.ContainsKey(Asc(C)) Then
                            For I As Integer = 2 To 5
                                If Asc(TRIGGERS(Asc(C))(I)) > 0 Then CALLnumber(Asc(TRIGGERS(Asc(C))(I)))
                            Next
                        End If
                    Next
                Case "Z"c
                    If ARG(0) = "S"c Then
                        Dim SET_TO As New DateTime(2000 + BCD(ARG(7)), BCD(ARG(6)), BCD(ARG(5)), BCD(ARG(3)), BCD(ARG(2)), BCD(ARG(1)))
                        CLOCKoffset = SET_TO - DateTime.Now
                    Else
                        Dim T As DateTime = CLOCK
                        Dim WEEKDAY As Integer = T.DayOfWeek
                        If WEEKDAY = 0 Then WEEKDAY = 7
                        Return TOBCD(T.Second) & TOBCD(T.Minute) & TOBCD(T.Hour) & Chr(WEEKDAY) & TOBCD(T.Day) & TOBCD(T.Month) & TOBCD(T.Year - 2000) & Chr(0)
                    End If
            End Select
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' "P" numbers from 224 up call programs 1 and up, from 199 up programs 32 and up, others scenes.
    ''' A scene sets its stored channels and the outputs it holds.
    ''' </summary>
    Private Sub CALLnumber(ByVal NUMBER As Integer)
        If NUMBER >= 224 Then
            PROGRAMcalls.Add(NUMBER - 223)
        ElseIf NUMBER >= 199 Then
            PROGRAMcalls.Add(NUMBER - 199 + 32)
        Else
            SCENEcalls.Add(NUMBER)
            If SCENES.ContainsKey(NUMBER) Then
                For Each CH As KeyValuePair(Of Integer, Integer) In SCENES(NUMBER)
                    CHANNEL(CH.Key - 1) = CH.Value
                Next
                For Each OUT As KeyValuePair(Of Integer, Integer) In SCENEoutputs(NUMBER)
                    OUTPUT(OUT.Key - 1) = OUT.Value
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' 32 status bytes, then the first COUNT channel values: outputs at 1 to 3 and bus inputs at 9
    ''' to 12 (highest byte first), inputs at 13 to 15, input values at 16 to 23, and the values of
    ''' bus inputs 25, 26, 33, 34, 41, 42, 49 and 50 at 24 to 31.
    ''' </summary>
    Private Function STATUS(ByVal COUNT As Integer) As String
        Dim S(31 + COUNT) As Char
        For I As Integer = 0 To 23
            S(3 - I \ 8) = Chr(Asc(S(3 - I \ 8)) Or (If(OUTPUT(I) > 0, 1, 0) << (I Mod 8)))
            S(15 - I \ 8) = Chr(Asc(S(15 - I \ 8)) Or (If(INPUT(I) > 0, 1, 0) << (I Mod 8)))
        Next
        For I As Integer = 0 To 31
            S(12 - I \ 8) = Chr(Asc(S(12 - I \ 8)) Or (If(BUSINPUT(I) > 0, 1, 0) << (I Mod 8)))
        Next
        For I As Integer = 0 To 7
            S(16 + I) = Chr(ANALOG(I))
            S(24 + I) = Chr(BUSANALOG((I \ 2) * 8 + I Mod 2))
        Next
        For I As Integer = 0 To COUNT - 1
            S(32 + I) = Chr(CHANNEL(I))
        Next
        Return New String(S)
    End Function

    Private Shared Function BCD(ByVal C As Char) As Integer
        Return (Asc(C) >> 4) * 10 + (Asc(C) And 15)
    End Function

    Private Shared Function TOBCD(ByVal VALUE As Integer) As Char
        Return Chr((VALUE \ 10) * 16 + VALUE Mod 10)
    End Function
End Class

''' <summary>
''' The network side: one TCP port per module (the controller spoken to directly, or the bus module
''' with the controller at its bus address) and the search on UDP.
''' </summary>
Public Class ControllerHost
    Public ReadOnly DEVICE As Controller
    Public PORTS As New List(Of Integer)
    Private LISTENERS As New List(Of TcpListener)
    Private CLIENTS As New List(Of TcpClient)
    Private SEARCH As UdpClient

    Public Sub New(ByVal DATAFILE As String)
        DEVICE = New Controller(DATAFILE)
    End Sub

    ''' <summary>
    ''' Opens the module ports of the data file, or any free ones where PORTfromDATA is False; a
    ''' start after STOP takes the same ports again.
    ''' </summary>
    Public Sub START(Optional ByVal PORTfromDATA As Boolean = True, Optional ByVal SEARCHport As Integer = 50001)
        For M As Integer = 0 To DEVICE.MODULES.Count - 1
            Dim PORT As Integer = 0
            If PORTS.Count > M Then
                PORT = PORTS(M)
            ElseIf PORTfromDATA Then
                PORT = DEVICE.MODULES(M).Value
            End If
            Dim LISTENER As New TcpListener(IPAddress.Loopback, PORT)
            LISTENER.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            LISTENER.Start()
            If PORTS.Count <= M Then PORTS.Add(CType(LISTENER.LocalEndpoint, IPEndPoint).Port)
            LISTENERS.Add(LISTENER)
            Dim BUS As Boolean = DEVICE.MODULES(M).Key.ToUpper.Contains("WIZ108")
            Dim T As New Thread(Sub() ACCEPT(LISTENER, BUS))
            T.IsBackground = True
            T.Start()
        Next
        SEARCH = New UdpClient(New IPEndPoint(IPAddress.Loopback, SEARCHport))
        Dim U As New Thread(AddressOf ANSWERsearch)
        U.IsBackground = True
        U.Start()
    End Sub

    ''' <summary>
    ''' Closes every port and link, as a controller that is switched off.
    ''' </summary>
    Public Sub [STOP]()
        SEARCH.Close()
        For Each L As TcpListener In LISTENERS
            L.Stop()
        Next
        LISTENERS.Clear()
        SyncLock CLIENTS
            For Each C As TcpClient In CLIENTS
                C.Close()
            Next
            CLIENTS.Clear()
        End SyncLock
    End Sub

    Private Sub ANSWERsearch()
        Dim UDP As UdpClient = SEARCH
        Try
            Do
                Dim FROM As IPEndPoint = Nothing
                Dim REQUEST() As Byte = UDP.Receive(FROM)
                For M As Integer = 0 To DEVICE.MODULES.Count - 1
                    Dim TEXT As String = "MN" & DEVICE.MODULES(M).Key & vbCrLf & "LI127.0.0.1" & vbCrLf & "LP" & PORTS(M) & vbCrLf & "STready" & vbCrLf
                    Dim REPLY As New List(Of Byte)({&H4D, &H41, 0, 8, &HDC, 0, 0, CByte(M + 1), 13, 10})
                    REPLY.AddRange(Encoding.ASCII.GetBytes(TEXT))
                    UDP.Send(REPLY.ToArray, REPLY.Count, FROM)
                Next
            Loop
        Catch
            ' closed
        End Try
    End Sub

    Private Sub ACCEPT(ByVal LISTENER As TcpListener, ByVal BUS As Boolean)
        Try
            Do
                Dim CLIENT As TcpClient = LISTENER.AcceptTcpClient()
                SyncLock CLIENTS
                    CLIENTS.Add(CLIENT)
                End SyncLock
                Dim T As New Thread(Sub() SERVE(CLIENT, BUS))
                T.IsBackground = True
                T.Start()
            Loop
        Catch
            ' stopped
        End Try
    End Sub

    ''' <summary>
    ''' Reads frames (0x02, length, data, 0x03 or 0x01, length low, length high, data, 0x03). On the
    ''' bus module the data is destination, source and command: the controller answers what goes to
    ''' its address, and to address 255 only the bus scan (0x15), with its name.
    ''' </summary>
    Private Sub SERVE(ByVal CLIENT As TcpClient, ByVal BUS As Boolean)
        Try
            Dim STREAM As NetworkStream = CLIENT.GetStream
            Do
                Dim START As Integer = STREAM.ReadByte
                If START < 0 Then Exit Do
                If START <> 1 And START <> 2 Then Continue Do
                Dim LENGTH As Integer = READ(STREAM, 1)(0)
                If START = 1 Then LENGTH += READ(STREAM, 1)(0) * 256
                Dim DATA As String = Controller.CP1252.GetString(READ(STREAM, LENGTH))
                If READ(STREAM, 1)(0) <> 3 Then Continue Do
                Dim REPLY As String = Nothing
                If Not BUS Then
                    REPLY = DEVICE.ANSWER(DATA)
                ElseIf Asc(DATA(0)) = DEVICE.BUSADDRESS Then
                    REPLY = DATA(1) & Chr(DEVICE.BUSADDRESS) & DEVICE.ANSWER(DATA.Substring(2))
                ElseIf Asc(DATA(0)) = 255 Then
                    DEVICE.ANSWER(DATA.Substring(2))
                    If DATA(2) = Chr(&H15) Then REPLY = DATA(1) & Chr(DEVICE.BUSADDRESS) & DEVICE.NAME
                End If
                If REPLY Is Nothing Then Continue Do
                Dim FRAME As String
                If REPLY.Length <= 255 Then
                    FRAME = Chr(2) & Chr(REPLY.Length) & REPLY & Chr(3)
                Else
                    FRAME = Chr(1) & Chr(REPLY.Length And 255) & Chr(REPLY.Length >> 8) & REPLY & Chr(3)
                End If
                Dim BYTES() As Byte = Controller.CP1252.GetBytes(FRAME)
                STREAM.Write(BYTES, 0, BYTES.Length)
            Loop
        Catch
            ' link closed
        End Try
        CLIENT.Close()
    End Sub

    Private Shared Function READ(ByVal STREAM As NetworkStream, ByVal COUNT As Integer) As Byte()
        Dim BUFFER(COUNT - 1) As Byte
        Dim DONE As Integer = 0
        While DONE < COUNT
            Dim N As Integer = STREAM.Read(BUFFER, DONE, COUNT - DONE)
            If N <= 0 Then Throw New IOException("link closed")
            DONE += N
        End While
        Return BUFFER
    End Function
End Class

Module Program
    ''' <summary>
    ''' Controller.exe [data file]: starts the modules on the ports of the data file. A line typed
    ''' on the console, "number digital value", sets an input while it runs.
    ''' </summary>
    Sub Main(ByVal ARGS() As String)
        Dim DATAFILE As String = If(ARGS.Length > 0, ARGS(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "controller.txt"))
        Dim HOST As New ControllerHost(DATAFILE)
        HOST.START()
        For M As Integer = 0 To HOST.DEVICE.MODULES.Count - 1
            Console.WriteLine(HOST.DEVICE.MODULES(M).Key & " on 127.0.0.1:" & HOST.PORTS(M))
        Next
        Console.WriteLine("Type ""input digital value"" to set an input, e.g. ""1 1 0"" or ""26 0 120"".")
        Do
            Dim LINE As String = Console.ReadLine
            If LINE Is Nothing Then
                Thread.Sleep(Timeout.Infinite)
            End If
            Dim F() As String = LINE.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If F.Length = 3 Then HOST.DEVICE.SETinput(CInt(F(0)), CInt(F(1)), CInt(F(2)))
        Loop
    End Sub
End Module
