' A text label that switches between an ON and an OFF presentation and carries its own job and
' request data. The constructor sets an OFF-looking default and fills five JOB_FILE slots plus an
' initialized REQUEST_DATA. The image file properties only cache bitmaps. The SWITCH setter
' applies the colour, background image and text for the chosen state, and its getter reads the
' state back from BackColor.
Imports System.ComponentModel

Public Class dLABEL
    Inherits Label
    Const maxINDEX = 4
    Public Property ONTEXT As String
    Public Property OFFTEXT As String
    Public Property ONcolor As Color
    Public Property OFFcolor As Color
    Property SHOWPAGE As String
    Property INDEX As Integer
    Property REPEATtimeFIRST As String
    Property REPEATtime As String
    Public ANZEIGE As REQUEST_DATA
    Public Sub TERMINATE()
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Text and OFFTEXT both start as "Label" while ONTEXT starts empty, so switching ON with the
    ''' defaults clears the text.
    ''' </summary>
    Public Sub New(ByVal newINDEX As Integer)
        INDEX = newINDEX
        Me.Name = "visuLABEL" & newINDEX.ToString
        Me.Visible = True
        BackgroundImageLayout = ImageLayout.Zoom
        Me.Font = DEFAULT_FONT
        Me.TextAlign = ContentAlignment.MiddleCenter
        Me.Text = "Label"
        Me.Location = New Point(0, 0)
        Me.Size = New Size(100, 20)
        Me.ForeColor = Color.White
        Me.BackColor = Color.RoyalBlue
        OFFcolor = Color.RoyalBlue
        ONcolor = Color.RoyalBlue
        _OFFimageFILE = ""
        _OFFimage = Nothing
        _ONimageFILE = ""
        _ONimage = Nothing
        OFFTEXT = "Label"
        ONTEXT = ""
        SHOWPAGE = ""
        Dim cnt As Integer
        For cnt = 0 To maxINDEX
            JOBFILE(cnt) = New JOB_FILE
            JOBFILE(cnt).INITIALIZE()
        Next
        ANZEIGE = New REQUEST_DATA
        ANZEIGE.INITIALIZE()
    End Sub
    ' // for designer

    Private converter As TypeConverter = TypeDescriptor.GetConverter(GetType(Font))

    ''' <summary>
    ''' Same font-string round trip as the fader: empty input is ignored, and input that cannot be
    ''' parsed falls back to DEFAULT_FONT.
    ''' </summary>
    Public Property TEXTFONT() As String
        Get
            Return converter.ConvertToString(Me.Font)
        End Get
        Set(value As String)
            If value = "" Then Exit Property
            Try
                Me.Font = converter.ConvertFromString(value)
            Catch
                Me.Font = DEFAULT_FONT
            End Try
        End Set
    End Property

    Public ReadOnly Property CTRLtype As Element_TYPES
        Get
            Return Element_TYPES.LABEL
        End Get
    End Property
    ''' <summary>
    ''' Five job slots, indexed 0 to maxINDEX; any other index throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property JOBFILE(ByVal INDEX As Integer) As JOB_FILE
        Get
            Return _JOBfile(INDEX)
        End Get
        Set(value As JOB_FILE)
            _JOBfile(INDEX) = value
        End Set
    End Property
    Dim _JOBfile(maxINDEX) As JOB_FILE
    ' =================================================================== IMAGE OFF
    Dim _OFFimageFILE As String
    Dim _OFFimage As Image
    ''' <summary>
    ''' Loads DATAPATH\name into a copied Bitmap so the stream can close. A failed load keeps the
    ''' name but leaves the image Nothing, which SWITCH then applies as no background image. No bar
    ''' indent is derived here, unlike the fader.
    ''' </summary>
    Public Property OFFimageFILE As String
        Get
            Return _OFFimageFILE
        End Get
        Set(value As String)
            _OFFimageFILE = value
            If _OFFimageFILE <> "" Then
                Try
                    Using fs As New System.IO.FileStream(DATAPATH & "\" & _OFFimageFILE, System.IO.FileMode.Open, IO.FileAccess.Read)
                        _OFFimage = New Bitmap(Image.FromStream(fs))
                    End Using
                Catch ex As Exception
                    _OFFimage = Nothing
                End Try
            Else
                _OFFimage = Nothing
            End If
        End Set
    End Property
    ' =================================================================== IMAGE ON
    Dim _ONimageFILE As String
    Dim _ONimage As Image
    ''' <summary>
    ''' Same loading rule for the ON image; nothing is shown until SWITCH is next set.
    ''' </summary>
    Public Property ONimageFILE As String
        Get
            Return _ONimageFILE
        End Get
        Set(value As String)
            _ONimageFILE = value
            If _ONimageFILE <> "" Then
                Try
                    Using fs As New System.IO.FileStream(DATAPATH & "\" & _ONimageFILE, System.IO.FileMode.Open, IO.FileAccess.Read)
                        _ONimage = New Bitmap(Image.FromStream(fs))
                    End Using
                Catch ex As Exception
                    _ONimage = Nothing
                End Try
            Else
                _ONimage = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' The state is read back from the colour, so when ONcolor and OFFcolor are equal (both
    ''' RoyalBlue after construction) the getter returns True in either state. The setter writes the
    ''' auto-property backing fields directly and replaces [VALUE] in the chosen text, so an OFFTEXT
    ''' of "Temp [VALUE]" with "21" shows "Temp 21".
    ''' </summary>
    Public Property SWITCH(Optional ByVal replaceVALUE As String = "") As Boolean
        Get
            If Me.BackColor = _ONcolor Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Me.BackColor = _ONcolor
                Me.BackgroundImage = _ONimage
                Me.Text = Replace(_ONTEXT, "[VALUE]", replaceVALUE)
            Else
                Me.BackColor = _OFFcolor
                Me.BackgroundImage = _OFFimage
                Me.Text = Replace(_OFFTEXT, "[VALUE]", replaceVALUE)
            End If
        End Set
    End Property
End Class
