Imports System.Windows.Forms
Imports System.IO
Imports System.ComponentModel

Public Class dBUTTON
    Inherits Button

    ''' <summary>
    ''' The job array is declared with this upper bound, so each button holds five JOB_FILE entries,
    ''' at indexes 0 through 4.
    ''' </summary>
    Const maxINDEX = 4

    Public Event TOUCHdown(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Property ONTEXT As String
    Public Property OFFTEXT As String
    Public Property ONcolor As Color
    Public Property OFFcolor As Color
    Public Property SHOWPAGE As String
    Public Property INDEX As Integer
    Public Property REPEATtimeFIRST As String
    Public Property REPEATtime As String
    ''' <summary>
    ''' The default indexed property reads and writes the backing array directly, so an index
    ''' outside 0..4 throws IndexOutOfRangeException. The parameter INDEX shadows the button's own
    ''' INDEX property inside this accessor.
    ''' </summary>
    Default Public Property JOBFILE(INDEX As Integer) As JOB_FILE
        Get
            Return _JOBfile(INDEX)
        End Get
        Set(value As JOB_FILE)
            _JOBfile(INDEX) = value
        End Set
    End Property

    ' *************************************************************************************
    ' OnMessage Event Handler 
    ' *************************************************************************************

    Protected Overrides Sub WndProc(ByRef m As Message)

        ' The base handler runs first, so normal button processing happens before the touch check.
        MyBase.WndProc(m)

        ' TOUCHdown is raised only for message number 581, and only while TOUCHrelease is True.
        ' Clearing the flag makes repeated messages raise nothing until RESETtouchENTER re-arms
        ' it.
        If (m.Msg = 581) Then
            If (TOUCHrelease) Then
                RaiseEvent TOUCHdown(Me, Nothing)
                TOUCHrelease = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-arms the one-shot TOUCHdown event. Without this call, only the first matching message
    ''' after construction is reported.
    ''' </summary>
    Public Sub RESETtouchENTER()
        TOUCHrelease = True
    End Sub
    ' *************************************************************************************
    ' Destroy Event Handler
    ' *************************************************************************************

    Public Sub TERMINATE()
        MyBase.Dispose()
    End Sub
    ' *************************************************************************************
    ' Constructor 
    ' *************************************************************************************

    Public Sub New(ByVal newINDEX As Integer)
        MyBase.New()
        INDEX = newINDEX
        ' The name is built from the index, so index 3 gives "visuBUTTON3". Two buttons built with
        ' the same index get the same name.
        Me.Name = "visuBUTTON" & newINDEX
        Me.Visible = True
        Me.BackgroundImageLayout = ImageLayout.Zoom
        Me.Size = New Drawing.Size(100, 40)
        Me.Font = DEFAULT_FONT

        Me.TextAlign = ContentAlignment.MiddleCenter
        Me.Text = "Button"
        Me.Location = New Point(0, 0)
        Me.ForeColor = Color.White
        Me.BackColor = Color.RoyalBlue
        ' OFFcolor matches the starting BackColor and differs from ONcolor. SWITCH therefore reads
        ' False on a new button.
        OFFcolor = Color.RoyalBlue
        ONcolor = Color.Green
        _OFFimageFILE = ""
        _OFFimage = Nothing
        _ONimageFILE = ""
        _ONimage = Nothing
        OFFTEXT = "Button"
        ONTEXT = ""
        SHOWPAGE = ""

        ' Each slot starts as Nothing, so all five entries are created and initialized here before
        ' any JOBFILE(i) member is used. Field initializers have already allocated _JOBfile by
        ' this point.
        For i = 0 To maxINDEX
            JOBFILE(i) = New JOB_FILE
            JOBFILE(i).INITIALIZE()
        Next

        ANZEIGE = New REQUEST_DATA
        ANZEIGE.INITIALIZE()
    End Sub

    ''' <summary>
    ''' Starts True, so the first matching touch message is reported without a prior reset.
    ''' </summary>
    Private TOUCHrelease As Boolean = True
    Public ANZEIGE As REQUEST_DATA
    Private _JOBfile(maxINDEX) As JOB_FILE
    Public ReadOnly Property CTRLtype As Element_TYPES
        Get
            Return Element_TYPES.BUTTON
        End Get
    End Property

    Private converter As TypeConverter = TypeDescriptor.GetConverter(GetType(Font))

    Public Property TEXTFONT As String  ' FONT used for display on the elements 
        Get
            ' The getter returns the current Font as a string that the setter's converter can read
            ' back.
            Return converter.ConvertToString(Me.Font)
        End Get
        Set(value As String)
            ' An empty string leaves the current font unchanged. A string the converter rejects
            ' falls back to DEFAULT_FONT instead of throwing.
            If (value = "") Then Exit Property
            Try
                Me.Font = converter.ConvertFromString(value)
            Catch
                Me.Font = DEFAULT_FONT
            End Try
        End Set
    End Property

    Private _OFFimageFILE As String
    Private _OFFimage As Image
    Public Property OFFimageFILE As String
        Get
            Return _OFFimageFILE
        End Get
        Set(ByVal value As String)
            _OFFimageFILE = value
            If (_OFFimageFILE <> "") Then
                Try
                    ' The path is DATAPATH, a backslash and the stored name. Copying into a new
                    ' Bitmap gives an image that no longer depends on the stream, so the Using
                    ' block can close the file. On any failure the name is kept but the image
                    ' becomes Nothing.
                    Using temp As New FileStream(DATAPATH & "\" & _OFFimageFILE, FileMode.Open, FileAccess.Read)
                        _OFFimage = New Bitmap(Image.FromStream(temp))
                    End Using
                Catch ex As Exception
                    _OFFimage = Nothing
                End Try
            Else
                _OFFimage = Nothing
            End If
        End Set
    End Property

    Private _ONimageFILE As String
    Private _ONimage As Image
    Public Property ONimageFILE As String
        Get
            Return _ONimageFILE
        End Get
        Set(ByVal value As String)
            _ONimageFILE = value
            If (_ONimageFILE <> "") Then
                Try
                    ' Same loading rules as the OFF image: the name is stored even when loading
                    ' fails, leaving _ONimage as Nothing.
                    Using temp As New FileStream(DATAPATH & "\" & _ONimageFILE, FileMode.Open, FileAccess.Read)
                        _ONimage = New Bitmap(Image.FromStream(temp))
                    End Using
                Catch ex As Exception
                    _ONimage = Nothing
                End Try
            Else
                _ONimage = Nothing
            End If
        End Set
    End Property

    '*************************************************************************************
    ' Property zur Abfrage des Schaltzustands
    '*************************************************************************************

    Public Property SWITCH(Optional ByVal replaceVALUE As String = "") As Boolean
        Get
            ' The state is taken only from the current BackColor. If ONcolor and OFFcolor are
            ' equal, this reads True in both states.
            If (Me.BackColor = _ONcolor) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                Me.BackColor = _ONcolor
                Me.BackgroundImage = _ONimage
                ' The placeholder is filled from the optional argument. ONTEXT "Temp [VALUE]" with
                ' replaceVALUE "21" shows "Temp 21", and with the default "" shows "Temp ".
                Me.Text = Replace(_ONTEXT, "[VALUE]", replaceVALUE)
            Else
                Me.BackColor = _OFFcolor
                Me.BackgroundImage = _OFFimage
                Me.Text = Replace(_OFFTEXT, "[VALUE]", replaceVALUE)
            End If
        End Set
    End Property

End Class

Public Class REQUEST_DATA
    Public Property BUSADRESS As Integer
    Public Property SOURCE As JOB_SOURCES
    Public Property CHANNEL As Integer
    Public Property BUS As Integer
    Public Property FORMULA As String
    ''' <summary>
    ''' New leaves every member at its type default, so callers call INITIALIZE after construction,
    ''' as dBUTTON and JOB_FILE do.
    ''' </summary>
    Public Sub INITIALIZE()
        BUSADRESS = -1
        SOURCE = JOB_SOURCES.NOT_SELECTED
        CHANNEL = 0
        BUS = 0
        FORMULA = ""
    End Sub
End Class

Public Class JOB_FILE
    Public Property BUSADRESS As Integer
    Public Property JOB_DESTINATION As JOB_SOURCES
    Public CHANNEL() As Integer
    Public VALUE() As Integer
    Public Property VALUEptr As Integer
    Public Property ADDorSUB As Integer
    Public Property SWITCH As Boolean
    Public REQUEST As REQUEST_DATA
    Public Sub INITIALIZE()
        BUSADRESS = -1
        JOB_DESTINATION = JOB_SOURCES.NOT_SELECTED
        ' ReDim with -1 makes empty arrays of length 0 rather than Nothing, so Length and loops
        ' work before any channels or values are added.
        ReDim CHANNEL(-1)
        ReDim VALUE(-1)
        VALUEptr = 0
        ADDorSUB = 0
        SWITCH = False
        ' Each job gets its own nested REQUEST_DATA, initialized with the same defaults as the
        ' button's ANZEIGE.
        REQUEST = New REQUEST_DATA
        REQUEST.INITIALIZE()
    End Sub
End Class
