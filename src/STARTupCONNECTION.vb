''' <summary>
''' Holds the settings of one start connection, covering the connection type, local USB flag,
''' address, port, bus address, display text, serial, validity and channel. INITIALIZE resets each
''' of these to an empty string, zero, False or Nothing, marking the entry invalid.
''' </summary>
Public Class STARTupCONNECTION
    Public Property CONNtype As String
    Public Property localUSBdevice As Boolean
    Public Property IPaddress As String
    Public Property PORT As String
    Public Property BUSaddress As Integer
    Public Property toSHOW As String
    Public Property SERIAL As String
    Public Property Valid As Boolean
    Public Property COMMchannel As COMM_CHANNEL

    Public Sub INITIALIZE()
        Me.COMMchannel = Nothing
        Me.CONNtype = ""
        Me.localUSBdevice = False
        Me.IPaddress = ""
        Me.PORT = ""
        Me.BUSaddress = 0
        Me.toSHOW = ""

        Me.SERIAL = ""
        Me.Valid = False
    End Sub
End Class
