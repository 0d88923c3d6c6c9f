''' <summary>
''' Connects to a DMXface unit and runs a background loop that sends queued data to it and polls its
''' status. INIT_COMMUNICATION creates the interface objects and loads the last saved connection
''' from the data folder. It then either points the DMXface object at that connection or falls back
''' to the LMS connector channel, and starts DMXfaceSEND on its own thread. The UI side and the loop
''' share module fields: COMM_THREAD_CTRL steers the loop, COMM_THREAD_STATUS echoes what the loop
''' last saw, and SLEEPmode switches polling to the slow interval. Helpers for integer parsing, form
''' scaling and program-number mapping sit alongside.
''' </summary>
Module smartCONNECT

    ''' <summary>
    ''' Previous timestamp, so each DBG_WRITE line shows the milliseconds elapsed since the one
    ''' before.
    ''' </summary>
    Dim DBG_OLDtime As Integer
    ''' <summary>
    ''' Filled only while DBG_MODE is set, and cut back to its first 32000 characters.
    ''' </summary>
    Dim DBG_DATA As String

    Public COMM As INTERFACES
    Public CONNdata As STARTupCONNECTION
    Public DMXface As clsDMXface
    Public DMXfaceCONTENT As _DMXFace_CONTENT

    Dim DBG_MODE As Boolean = False

    Public DATAPATH As String = Application.StartupPath & "\DATEN"
    ''' <summary>
    ''' Appended directly to DATAPATH, so it keeps its leading backslash.
    ''' </summary>
    Public CONN_FILE_NAME As String = "\lastCONNECTION.txt"
    Public SLEEPmode As Boolean = False

    ''' <summary>
    ''' While SLEEPmode is set, the send loop polls status every 10000 ms instead of every 200 ms.
    ''' </summary>
    Public INTERVALL_REQUEST_WHILE_SLEEP As Integer = 10000
    Public INTERVALL_CONNECTION_GOES_SLEEP As Integer = 3000

    Public Const INTERVALL_DATAREQUEST_DMXFACE_FAST As Integer = 200
    Public Const INTERVALL_SYSTEM_RECONNECT_AT_COMM_ERROR As Integer = 5000

    Public TIME_NO_ACTIVITY As Integer = 0
    ''' <summary>
    ''' Overwritten on every online pass of the send loop, so 250 holds only until the first pass.
    ''' </summary>
    Public TIME_DATAREQUEST_DMXFACE As Integer = 250
    Public TIME_COMM_HAS_ERROR As Integer = 0

    Dim COMM_THREAD As Threading.Thread

    ''' <summary>
    ''' CTRL is written by callers to steer the loop; STATUS is written by the loop to acknowledge
    ''' it.
    ''' </summary>
    Public COMM_THREAD_CTRL As _COMM_THREAD_CONTROL
    Public COMM_THREAD_STATUS As _COMM_THREAD_CONTROL
    Public DEFAULT_FONT As New Font("Arial", 10, FontStyle.Bold)

    Public Sub INIT_COMMUNICATION()
        'Kontroll-Objekte
        If IO.Directory.Exists(DATAPATH) = False Then IO.Directory.CreateDirectory(DATAPATH)
        COMM = New INTERFACES
        'Start-Connection mit LMS Connector verbinden
        CONNdata = New STARTupCONNECTION
        CONNdata.INITIALIZE()
        ' The LMS connector channel is preset here before LOADconnection runs on CONNdata.
        CONNdata.COMMchannel = COMM.CHANNEL(CHANNELS.LMS_CONNECTOR)

        'Aktuelle Connection erzeugen
        DMXface = New clsDMXface
        DMXface.INITIALIZE()

        DMXfaceCONTENT = New _DMXFace_CONTENT

        'Bei COMM Objekt die connection laden und aufbauen
        COMM.LOADconnection(CONNdata, DATAPATH & CONN_FILE_NAME)

        'Holt die Connection data aus dem Start-Objekt
        'und setzt sie in aller Connection ein
        If CONNdata.Valid Then
            COMM.SETUPconnection(CONNdata)

            DMXface.myBUSADDRESS = CONNdata.BUSaddress
            DMXface.myCOMM = CONNdata.COMMchannel
            ' Makes the send thread fetch element content, conversion tables and triggers on its
            ' first pass.
            DMXfaceCONTENT.RELOADcontent = True

            ' Only LAN connections store their IP address and port in the user settings.
            If CONNdata.COMMchannel.DEVICEtype = DEVICE_TYPES.LAN_PORT Then
                My.Settings.lastIPADR = CONNdata.IPaddress
                My.Settings.lastPORT = CONNdata.PORT
                My.Settings.Save()
            End If
        Else
            'Anderfalls Sende-Objekt mit COMM_LMS_CONNECTOR ausrüsten
            CONNdata.COMMchannel = COMM.CHANNEL(CHANNELS.LMS_CONNECTOR)
            DMXface.myCOMM = COMM.CHANNEL(CHANNELS.LMS_CONNECTOR)
        End If

        'DMXface-Send-Thread erzeugen
        COMM_THREAD = New Threading.Thread(AddressOf DMXfaceSEND)
        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.ONLINE
        COMM_THREAD.Start()
    End Sub

    ''' <summary>
    ''' Clearing SLEEPmode makes the next loop pass use the fast 200 ms status interval again.
    ''' </summary>
    Public Sub ResetActivityTimer()
        TIME_NO_ACTIVITY = 0
        SLEEPmode = False
    End Sub

    Public Sub startTIMER()
        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.ONLINE
    End Sub

    ''' <summary>
    ''' Asks the loop to pause, then pumps UI messages until the loop reports BREAK or 500 ms pass.
    ''' It returns on timeout even without that acknowledgement. The loop sleeps 50 ms per pass, so
    ''' the acknowledgement normally arrives well inside the wait.
    ''' </summary>
    Public Sub endTIMER()
        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.BREAK
        Dim TIMEROUT As Date = Now.AddMilliseconds(500)
        While COMM_THREAD_STATUS <> _COMM_THREAD_CONTROL.BREAK
            If Now > TIMEROUT Then
                Exit While
            End If
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Keeps only the digits, plus a minus sign if it comes before any digit and ALLOWminus is set.
    ''' For example "a-1b2" gives -12, and "3-4" gives 34. It returns 0 when nothing or only the
    ''' minus is kept, and when the number does not fit an Integer.
    ''' </summary>
    Public Function toINTEGER(ByVal INDATA As String, Optional ByVal ALLOWminus As Boolean = False) As Integer
        Dim TXT As String = ""
        Dim pos As Integer = 0
        Dim END_of As Integer = Len(INDATA)

        For pos = 1 To END_of
            Select Case Asc(Mid(INDATA, pos, 1))
                Case 48 To 57 : TXT = TXT & Mid(INDATA, pos, 1)
                Case 45 ' * Minuszeichen
                    If ALLOWminus Then
                        If TXT = "" Then
                            TXT = TXT & Mid(INDATA, pos, 1)
                        End If
                    End If
            End Select
        Next pos

        If TXT = "" Then
            Return 0
        End If

        ' TryParse writes straight into the function's return value and leaves 0 there when
        ' parsing fails, for example for a lone "-" or an overflow.
        Integer.TryParse(TXT, toINTEGER)

    End Function

    ''' <summary>
    ''' A new object is built only when none exists or CLEAR is set. Otherwise the existing one
    ''' keeps its bus address and BUSADRESS is ignored. The result is always OK.
    ''' </summary>
    Public Function setupDMXface(ByVal BUSADRESS As Integer, Optional ByVal CLEAR As Boolean = False) As COMM_ERRORS
        If CLEAR Then DMXface = Nothing
        If IsNothing(DMXface) Then
            DMXface = New clsDMXface
            DMXface.INITIALIZE()
            DMXface.myBUSADDRESS = BUSADRESS
            DMXface.myCOMM = CONNdata.COMMchannel
        End If
        Return COMM_ERRORS.OK
    End Function

    ''' <summary>
    ''' Re-points an existing DMXface at the current connection data, and does nothing when there is
    ''' none.
    ''' </summary>
    Public Sub attachDMXface()
        If IsNothing(DMXface) = False Then
            DMXface.myBUSADDRESS = CONNdata.BUSaddress
            DMXface.myCOMM = CONNdata.COMMchannel
        End If
    End Sub

    Public Sub clearDMXface()
        If Not IsNothing(DMXface) Then
            ' With DMXface cleared, the send loop skips all sending and status polling.
            DMXface = Nothing
        End If
    End Sub

    Public Sub DBG_WRITE(ByVal DATEN As String)
        ' TotalMilliseconds is rounded to Integer; the difference turns negative when midnight is
        ' crossed.
        Dim TimeStamp As Integer = Now.TimeOfDay.TotalMilliseconds
        Dim ZEILE As String = (TimeStamp - DBG_OLDtime).ToString & vbTab & ":" & DATEN
        DBG_OLDtime = TimeStamp
        Debug.Print(ZEILE)
        If DBG_MODE Then
            DBG_DATA = DBG_DATA & ZEILE & vbCrLf
            If DBG_DATA.Length > 32000 Then
                DBG_DATA = Mid(DBG_DATA, 1, 32000)
            End If
        End If
    End Sub

    Public Sub DMXfaceSEND()
        Dim DT As Integer = 0
        Dim DMXsendDATA As String = ""
        Dim RETdata As String = ""

        COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.ONLINE
        COMM_THREAD_STATUS = _COMM_THREAD_CONTROL.ONLINE

        'Thread-Schleife für Senden der DMXface-Daten
        Do While CInt(COMM_THREAD_CTRL) > 0
            ' Mirroring CTRL into STATUS on each pass is what endTIMER waits for.
            COMM_THREAD_STATUS = COMM_THREAD_CTRL
            If COMM_THREAD_CTRL = _COMM_THREAD_CONTROL.ONLINE Then
                If SLEEPmode Then
                    TIME_DATAREQUEST_DMXFACE = INTERVALL_REQUEST_WHILE_SLEEP
                Else
                    TIME_DATAREQUEST_DMXFACE = INTERVALL_DATAREQUEST_DMXFACE_FAST
                End If

                ' Reset on each online pass; it is set to True again at the end of the pass only
                ' when sleeping with the device open.
                CONNdata.COMMchannel.SINGLEconnectMODE = False

                'Wenn ein DMXface definiert wurde
                If IsNothing(DMXface) = False Then
                    ' Properties are requested on each pass until the object reports them as
                    ' loaded.
                    If DMXface.DMXface_PROPERTYS_LOADED = False Then DMXface.COMMstatus = DMXface.GETPROPERTIES()
                    Dim LOADED As Boolean = False

                    ' RELOADcontent is cleared only when both element reads return OK, so a failed
                    ' read is retried on the next pass. Tables, plugins and triggers are refreshed
                    ' either way.
                    If DMXfaceCONTENT.RELOADcontent Then
                        If DMXface.getELEMENTSfromMEMORY(DMXfaceCONTENT) = COMM_ERRORS.OK Then
                            If DMXface.getUNITelementnames(DMXfaceCONTENT) = COMM_ERRORS.OK Then
                                LOADED = True
                                DMXfaceCONTENT.RELOADcontent = False
                            End If
                        End If

                        For n As Integer = 0 To 7
                            DMXface.DATA_CONVERT_READtables(n)
                        Next

                        DMXface.DATA_CONVERT_RESET_PLUGINS()

                        For GEN_ENR As Integer = 0 To DMXfaceCONTENT.ELEMENT.Count - 1
                            Select Case DMXfaceCONTENT.ELEMENT(GEN_ENR).ELEM_TYPE
                                Case _ELEMENT_TYPES.TRIGGER

                                    'Register in spezifische Array überspielen

                                    Dim TRX As Integer = DMXfaceCONTENT.ELEMENT(GEN_ENR).ELEM_NR - 1
                                    DMXface.loadTRIGGER(TRX)

                                    DMXface.TRIGGER(TRX).TIMER.DATAtoREGISTERS()
                            End Select
                        Next

                        ' After a failed read this stays False while reloading continues.
                        DMXfaceCONTENT.CONTENTloaded = LOADED
                    End If

                    ' Each of the four queues gets at most one send per pass, in this fixed order.
                    ' COMMstatus keeps only the result of the last send made.
                    If DMXface.SENDstack.getDMXsendDATA(DMXsendDATA) Then
                        DMXface.COMMstatus = CONNdata.COMMchannel.SEND(DMXsendDATA, RETdata, 300, CONNdata.BUSaddress)
                    End If
                    If DMXface.SENDstack.getOUTPORTsendDATA(DMXsendDATA) Then
                        DMXface.COMMstatus = CONNdata.COMMchannel.SEND(DMXsendDATA, RETdata, 300, CONNdata.BUSaddress)
                    End If
                    If DMXface.SENDstack.getSZENEsendDATA(DMXsendDATA) Then
                        DMXface.COMMstatus = CONNdata.COMMchannel.SEND(DMXsendDATA, RETdata, 300, CONNdata.BUSaddress)
                    End If
                    If DMXface.SENDstack.getTRIGGERsendDATA(DMXsendDATA) Then
                        DMXface.COMMstatus = CONNdata.COMMchannel.SEND(DMXsendDATA, RETdata, 300, CONNdata.BUSaddress)
                    End If

                End If

                ' DT adds 50 for each pass. At 200 ms, status is fetched every 4th pass; in sleep
                ' mode at 10000 ms, every 200th pass. DT only advances while the loop is online.
                DT += 50
                If DT >= TIME_DATAREQUEST_DMXFACE Then
                    DT = 0
                    If IsNothing(DMXface) = False Then
                        With DMXface
                            .getallSTATUS(.SENDstack.lastUSEDdmx)
                        End With
                    End If
                End If

                If SLEEPmode Then
                    If CONNdata.COMMchannel.devISOPEN Then
                        CONNdata.COMMchannel.SINGLEconnectMODE = True
                    End If
                End If
            End If
            ' The loop sleeps even when paused, so it keeps checking CTRL every 50 ms.
            Threading.Thread.Sleep(50)

        Loop
        ' Records the final control value once CTRL drops to zero or below and the loop ends.
        COMM_THREAD_STATUS = COMM_THREAD_CTRL
    End Sub

    ''' <summary>
    ''' Scales each child's size and location by the factors and recurses into GroupBox and Panel
    ''' children with font scaling forced on. Controls is late-bound on Object. Fonts shift by one
    ''' point, not by the factor. For example, X=1.2 and Y=0.8 average to 1.0, so fonts stay
    ''' unchanged while sizes still change.
    ''' </summary>
    Public Sub SCALE_FORM(ByVal SCALEOBJECT As Object, ByVal FAKTOR_X As Double, ByVal FAKTOR_Y As Double, Optional ByVal SCALE_FONT As Boolean = False)

        If FAKTOR_X = 1 And FAKTOR_Y = 1 Then Exit Sub

        Dim FONTfaktor As Single = (FAKTOR_X + FAKTOR_Y) / 2

        Dim OBJ As Control

        For Each OBJ In SCALEOBJECT.Controls
            'X/Y of Controlls
            OBJ.Size = New Size(OBJ.Size.Width * FAKTOR_X, OBJ.Size.Height * FAKTOR_Y)
            OBJ.Location = New Point(CInt(OBJ.Location.X * FAKTOR_X), CInt(OBJ.Location.Y * FAKTOR_Y))

            'SCALE Fonts
            If SCALE_FONT Then
                ' Panels and group boxes keep their own font; only their children are adjusted.
                If Not (TypeOf (OBJ) Is Panel) AndAlso Not (TypeOf (OBJ) Is GroupBox) Then
                    Dim fontgöße As Single = OBJ.Font.Size

                    Select Case FONTfaktor
                        Case Is = 1
                        Case Is < 1 : fontgöße -= 1
                        Case Is > 1 : fontgöße += 1
                    End Select

                    OBJ.Font = New Font(OBJ.Font.Name, fontgöße, OBJ.Font.Style)
                End If
            End If

            If TypeOf (OBJ) Is GroupBox Then
                SCALE_FORM(OBJ, FAKTOR_X, FAKTOR_Y, True)
            ElseIf TypeOf (OBJ) Is Panel Then
                SCALE_FORM(OBJ, FAKTOR_X, FAKTOR_Y, True)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Maps 1–31 onto a range starting at FIRSTprogNR and 32–56 onto one starting at FIRSTprogNR2.
    ''' So 1 gives FIRSTprogNR, and 33 gives FIRSTprogNR2+1. Values of 0 or less, values above
    ''' PROGRAM.Count, and values above 56 give 0.
    ''' </summary>
    Public Function PGnumberTOCALL(ByVal INDATA As Integer) As Integer
        Select Case INDATA
            Case Is <= 0, Is > DMXface.PROGRAM.Count
                Return 0
            Case 1 To 31
                Return INDATA + DMXface.BASEVALUES.FIRSTprogNR - 1
            Case 32 To 56
                Return INDATA + DMXface.BASEVALUES.FIRSTprogNR2 - 32
            Case Else
                Return 0
        End Select
    End Function

End Module
