''' <summary>
''' Runs the program's main window against the controller stand-in, as a user would use it: every
''' test body runs on the one UI thread of the run and pumps the window messages while it waits.
''' </summary>
Public Class PanelSession
    Implements IDisposable

    Public Enum SAVED
        NONE
        DIRECT
        BUS
    End Enum

    Public HOST As ControllerHost
    Public FORM As myCONTROL.myCONTROL
    Public DATADIR As String = Path.Combine(Path.GetTempPath(), "myCONTROLtest" & Guid.NewGuid.ToString("N"))

    Private Shared ReadOnly JOBS As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private Shared UIthread As Threading.Thread

    ''' <summary>
    ''' Starts the stand-in (PREPARE may change its state first), writes the saved connection and
    ''' opens the window; the search goes to 127.0.0.1.
    ''' </summary>
    Public Sub New(ByVal CONNECTION As SAVED, Optional ByVal PREPARE As Action(Of Controller.Controller) = Nothing)
        Directory.CreateDirectory(DATADIR)
        DATAPATH = DATADIR
        Global.myCONTROL.My.MySettings.Default.UDPsearchADDRESS = "127.0.0.1"
        ResetActivityTimer()
        TIME_COMM_HAS_ERROR = 0
        HOST = New ControllerHost(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "controller.txt"))
        If PREPARE IsNot Nothing Then PREPARE(HOST.DEVICE)
        HOST.START(False)
        If CONNECTION = SAVED.DIRECT Then
            File.WriteAllText(CONNECTIONfile, "CONNTYP:LAN_PORT" & vbCrLf & "DMXFACE" & vbCrLf & "BUS_ADR:0" & vbCrLf & "IP__ADR:127.0.0.1" & vbCrLf & "PORTADR:" & HOST.PORTS(0) & vbCrLf & "SERIALN:" & vbCrLf)
        ElseIf CONNECTION = SAVED.BUS Then
            File.WriteAllText(CONNECTIONfile, "CONNTYP:LAN_PORT" & vbCrLf & "BUS_ADR:3" & vbCrLf & "IP__ADR:127.0.0.1" & vbCrLf & "PORTADR:" & HOST.PORTS(1) & vbCrLf & "SERIALN:" & vbCrLf)
        End If
        FORM = New myCONTROL.myCONTROL
        FORM.Show()
    End Sub

    Public ReadOnly Property CONNECTIONfile As String
        Get
            Return Path.Combine(DATADIR, "lastCONNECTION.txt")
        End Get
    End Property

    ''' <summary>
    ''' Closes the window, waits for the send thread to end and switches the stand-in off.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each OPENform As Form In Application.OpenForms.Cast(Of Form).ToArray
            If OPENform IsNot FORM Then OPENform.Dispose()
        Next
        If Not FORM.IsDisposed Then FORM.Close()
        FORM.Dispose()
        WAIT(Function() COMM_THREAD_STATUS = _COMM_THREAD_CONTROL.STOP_EXIT)
        HOST.STOP()
        Directory.Delete(DATADIR, True)
    End Sub

    ''' <summary>
    ''' Runs BODY on the UI thread and throws again what it throws.
    ''' </summary>
    Public Shared Sub RUN(ByVal BODY As Action)
        SyncLock JOBS
            If UIthread Is Nothing Then
                UIthread = New Threading.Thread(Sub()
                                                    For Each JOB As Action In JOBS.GetConsumingEnumerable()
                                                        JOB()
                                                    Next
                                                End Sub)
                UIthread.IsBackground = True
                UIthread.SetApartmentState(Threading.ApartmentState.STA)
                UIthread.Start()
            End If
        End SyncLock
        Dim FAULT As Exception = Nothing
        Dim DONE As New Threading.ManualResetEventSlim
        JOBS.Add(Sub()
                     Try
                         BODY()
                     Catch ex As Exception
                         FAULT = ex
                     End Try
                     DONE.Set()
                 End Sub)
        DONE.Wait()
        If FAULT IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(FAULT).Throw()
    End Sub

    ''' <summary>
    ''' Pumps the window messages until CONDITION holds, at most SECONDS long.
    ''' </summary>
    Public Shared Function WAIT(ByVal CONDITION As Func(Of Boolean), Optional ByVal SECONDS As Double = 10) As Boolean
        Dim UNTIL As Date = Now.AddSeconds(SECONDS)
        Do
            Application.DoEvents()
            If CONDITION() Then Return True
            Threading.Thread.Sleep(20)
        Loop While Now < UNTIL
        Return CONDITION()
    End Function

    ''' <summary>
    ''' Waits until the rows are built.
    ''' </summary>
    Public Function ROWS() As Integer
        WAIT(Function() DMXfaceCONTENT.CONTENTloaded AndAlso FORM.PANEL.Controls.Find("0", False).Length > 0)
        Return FORM.PANEL.Controls.Cast(Of Control).Where(Function(C) C.Left = FORM.dlbZUSATZ.Left AndAlso C.Name <> "dlbZUSATZ").Count
    End Function

    ''' <summary>
    ''' The control of row INDEX of the given type that stands where the template stands; without a
    ''' template, the first of that type that is not the name label.
    ''' </summary>
    Public Function ROWcontrol(Of T As Control)(ByVal INDEX As Integer, Optional ByVal TEMPLATE As Control = Nothing) As T
        Return FORM.PANEL.Controls.Find(INDEX.ToString, False).OfType(Of T).First(Function(C) If(TEMPLATE Is Nothing, C.Left <> FORM.dlbZUSATZ.Left, C.Left = TEMPLATE.Left))
    End Function

    ''' <summary>
    ''' The row of the element with this name.
    ''' </summary>
    Public Function ROWof(ByVal NAME As String) As Integer
        ROWS()
        Return Array.FindIndex(DMXfaceCONTENT.ELEMENT, Function(E) E.ELEM_NAME = NAME)
    End Function

    ''' <summary>
    ''' Clicks a label of the window.
    ''' </summary>
    Public Shared Sub CLICK(ByVal TARGET As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(TARGET, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Picks a node of a tree with the mouse.
    ''' </summary>
    Public Shared Sub PICK(ByVal NODE As TreeNode)
        GetType(TreeView).GetMethod("OnAfterSelect", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(NODE.TreeView, {New TreeViewEventArgs(NODE, TreeViewAction.ByMouse)})
    End Sub

    ''' <summary>
    ''' Clicks "Verbinden" and waits until the scan has listed what answered.
    ''' </summary>
    Public Function SCAN() As frmCONNECTION
        CLICK(FORM.lbConnect)
        Dim DIALOG As frmCONNECTION = Application.OpenForms.OfType(Of frmCONNECTION).First
        WAIT(Function() Not DIALOG.Timer1.Enabled)
        Return DIALOG
    End Function

    ''' <summary>
    ''' Runs ACTION, closes the message box it shows as a user would and returns its text.
    ''' </summary>
    Public Shared Function CLOSEmessage(ByVal ACTION As Action) As String
        Dim TEXT As String = Nothing
        Dim TIMER As New Timer With {.Interval = 200}
        AddHandler TIMER.Tick, Sub()
                                   For Each BOX As Form In Application.OpenForms.Cast(Of Form).ToArray
                                       Dim FIELD As Reflection.FieldInfo = BOX.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       If FIELD Is Nothing Then Continue For
                                       TEXT = FIELD.GetValue(BOX)
                                       BOX.Close()
                                   Next
                               End Sub
        TIMER.Start()
        ACTION()
        TIMER.Dispose()
        Return TEXT
    End Function
End Class
