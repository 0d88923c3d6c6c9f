''' <summary>
''' UDP socket of the network search. Bind opens it on a local port (0 takes any free one) and
''' closes the one opened before; every datagram that arrives raises DataArrival until Close.
''' </summary>
Public Class clsSckUDP
    Public Event DataArrival(ByVal len As Integer, ByVal dat() As Byte)

    Private SOCKET As UdpClient

    Public Sub Bind(ByVal PORT As Integer)
        Close()
        SOCKET = New UdpClient(PORT)
        SOCKET.EnableBroadcast = True
        SOCKET.BeginReceive(AddressOf RECEIVED, SOCKET)
    End Sub

    Public Sub SendTo(ByVal DATA() As Byte, ByVal DESTINATION As IPEndPoint)
        SOCKET.Send(DATA, DATA.Length, DESTINATION)
    End Sub

    Public Sub Close()
        If Not IsNothing(SOCKET) Then SOCKET.Close()
        SOCKET = Nothing
    End Sub

    Private Sub RECEIVED(ByVal RESULT As IAsyncResult)
        Dim FROM As IPEndPoint = Nothing
        Dim DATA() As Byte
        Dim CLIENT As UdpClient = RESULT.AsyncState
        Try
            DATA = CLIENT.EndReceive(RESULT, FROM)
        Catch
            ' The socket was closed.
            Exit Sub
        End Try
        ' The next receive starts after the handler, so datagrams are handled one at a time and in
        ' the order they arrived.
        RaiseEvent DataArrival(DATA.Length, DATA)
        Try
            CLIENT.BeginReceive(AddressOf RECEIVED, CLIENT)
        Catch
            ' The socket was closed.
        End Try
    End Sub
End Class
