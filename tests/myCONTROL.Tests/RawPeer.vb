''' <summary>
''' A peer on 127.0.0.1 that takes one link and answers each request it reads with the next of the
''' given raw replies, and with nothing once they are used up. It keeps the bytes it received.
''' </summary>
Public Class RawPeer
    Implements IDisposable

    Public ReadOnly RECEIVED As New List(Of Byte)
    Private ReadOnly LISTENER As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New(ParamArray REPLIES() As String)
        LISTENER.Start()
        Dim T As New Threading.Thread(Sub()
                                          Try
                                              Using CLIENT As TcpClient = LISTENER.AcceptTcpClient()
                                                  Dim STREAM As NetworkStream = CLIENT.GetStream
                                                  Dim BUFFER(4095) As Byte
                                                  For Each REPLY As String In REPLIES.Concat({Nothing, Nothing})
                                                      Dim N As Integer = STREAM.Read(BUFFER, 0, BUFFER.Length)
                                                      If N <= 0 Then Exit For
                                                      SyncLock RECEIVED
                                                          RECEIVED.AddRange(BUFFER.Take(N))
                                                      End SyncLock
                                                      If REPLY IsNot Nothing Then
                                                          Dim BYTES() As Byte = Controller.Controller.CP1252.GetBytes(REPLY)
                                                          STREAM.Write(BYTES, 0, BYTES.Length)
                                                      End If
                                                  Next
                                              End Using
                                          Catch
                                              ' stopped
                                          End Try
                                      End Sub)
        T.IsBackground = True
        T.Start()
    End Sub

    ''' <summary>
    ''' A LAN channel of the program to this peer.
    ''' </summary>
    Public Function CHANNEL() As COMM_CHANNEL
        Return New COMM_CHANNEL With {.DEVICEtype = DEVICE_TYPES.LAN_PORT, .IPADDRESS = "127.0.0.1", .PORT = CType(LISTENER.LocalEndpoint, IPEndPoint).Port}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        LISTENER.Stop()
    End Sub
End Class
