' A horizontal 0–255 slider control that switches between an ON and an OFF look and carries its
' own job and request data. The constructor fixes range, colours and geometry, then fills five
' JOB_FILE slots and an initialized REQUEST_DATA. Setting ONimageFILE or OFFimageFILE only caches
' a bitmap. The SWITCH setter then applies the matching text, image or LED colour and decides
' whether ticks show. OnPaint draws the text on the side away from the thumb, and a resize
' rescales thumb, bar and ticks from the control's size.
Imports System.ComponentModel
Imports PerpetuumSoft.Widgets

Public Class dFADERhorizontal
    Inherits PerpetuumSoft.Widgets.AdvancedSlider
    Const maxINDEX = 4
    Property ONTEXT As String
    Property OFFTEXT As String
    Property ONcolor As Color
    Property OFFcolor As Color
    Property wasSENTtoVALUE As Boolean

    Property REPEATtimeFIRST As String
    Property REPEATtime As String
    Property INDEX As Integer
    Property SHOWPAGE As String
    Public ANZEIGE As REQUEST_DATA
    Public Sub TERMINATE()
        Me.Dispose()
    End Sub
    ''' <summary>
    ''' The converter and _JOBfile field initializers have already run, so the JOBFILE slots can be
    ''' filled here: indices 0 to maxINDEX give five entries, each created and initialized.
    ''' </summary>
    Public Sub New(ByVal newINDEX As Integer)
        INDEX = newINDEX
        Name = "visuFADER_H" & newINDEX.ToString
        Visible = True

        Me.Orientation = PerpetuumSoft.Widgets.Orientation.Horizontal
        BackgroundImageLayout = ImageLayout.Stretch

        Me.Minimum = 0
        Me.Maximum = 255

        Location = New System.Drawing.Point(0, 0)
        Size = New System.Drawing.Size(200, 50)

        ' This goes through the ForeColor override, which also sets the scale and bar colours. The
        ' assignments that follow replace those, so InactiveBarColor ends up RoyalBlue rather than
        ' half of white.
        ForeColor = Color.White
        ScaleColorMode = PerpetuumSoft.Widgets.ScaleColorMode.CUSTOM
        ScaleColor = Color.White
        BackColor = Color.Transparent
        InactiveBarColor = Color.RoyalBlue
        ActiveBarColor = Color.White
        LabelsPosition = PerpetuumSoft.Widgets.SliderElementsPosition.Both
        BarBevel = PerpetuumSoft.Widgets.BevelStyle.None
        BarIndent = 25
        BarWidth = 5
        SliderSize = New System.Drawing.Size(20, 40)
        ActiveLedColor = Color.Silver
        InactiveLedColor = Color.Silver
        TicksCount = 5

        wasSENTtoVALUE = False
        OFFcolor = Color.Transparent
        ONcolor = Color.Transparent
        _OFFimageFILE = ""
        _ONimageFILE = ""
        _ONimage = Nothing
        _OFFimage = Nothing
        OFFTEXT = ""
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
    Public ReadOnly Property CTRLtype As Element_TYPES
        Get
            Return Element_TYPES.SLIDER_HORIZONTAL
        End Get
    End Property
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim bBr1 As New SolidBrush(Color.White)
        ' The text baseline sits just below the vertical centre: a Height of 50 gives 25 + 5 = 30.
        Dim pozit As Integer = CInt(Me.Height / 2) + 5

        If Not Me.Text.Trim = "" Then
            TicksPosition = PerpetuumSoft.Widgets.SliderElementsPosition.TOP
        Else
            TicksPosition = PerpetuumSoft.Widgets.SliderElementsPosition.NONE
        End If

        ' The text goes on the side the thumb is not on. With range 0–255 the middle is 127.5, so
        ' a Value of 128 or more starts the text at SliderSize.Width. Lower values move it to
        ' SliderSize.Width + Width - 120, which is 20 + 80 = 100 on a 200-wide control.
        Dim indMIDDLE As Double = (Me.Maximum + Me.Minimum) / 2
        If Me.Value >= indMIDDLE Then
            e.Graphics.DrawString(Me.Text, Me.Font, bBr1, Me.SliderSize.Width, pozit)
        Else
            e.Graphics.DrawString(Me.Text, Me.Font, bBr1, (Me.SliderSize.Width + (Me.Width - 120)), pozit)
        End If
        bBr1.Dispose()

        MyBase.OnPaint(e)
    End Sub
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Forces a repaint so that OnPaint redraws the text and re-evaluates tick placement.
        Me.Invalidate()
        MyBase.OnTextChanged(e)
    End Sub

    ' // for designer
    Private converter As TypeConverter = TypeDescriptor.GetConverter(GetType(Font))
    ''' <summary>
    ''' Exposes the font as a string. An empty string is ignored and keeps the current font; a
    ''' string the converter cannot parse falls back to DEFAULT_FONT instead of throwing.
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
    ''' <summary>
    ''' Default indexer over the five job slots; an index outside 0 to maxINDEX throws
    ''' IndexOutOfRangeException from the array.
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
    ''' <summary>
    ''' The getter reads the state from the position, so any Value above 0 counts as ON. The setter
    ''' never moves the thumb. It swaps the text, with [VALUE] replaced by replaceVALUE, and the
    ''' thumb look: the cached image when one loaded, otherwise plain LEDs (silver for OFF, ONcolor
    ''' for ON).
    ''' </summary>
    Public Property SWITCH(Optional ByVal replaceVALUE As String = "") As Boolean
        Get
            If Me.Value > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Me.BackColor = OFFcolor
            If value = False Then
                Me.Text = Replace(OFFTEXT, "[VALUE]", replaceVALUE)
                If IsNothing(_OFFimage) Then
                    SliderStyle = SliderStyle.NONE
                    ActiveLedColor = Color.Silver
                    InactiveLedColor = Color.Silver
                Else
                    SliderStyle = SliderStyle.IMAGE
                    SliderImage = _OFFimage
                    SliderHotImage = _OFFimage
                End If
            Else
                Me.Text = Replace(ONTEXT, "[VALUE]", replaceVALUE)
                If IsNothing(_ONimage) Then
                    SliderStyle = SliderStyle.NONE
                    ActiveLedColor = ONcolor
                    InactiveLedColor = ONcolor
                Else
                    SliderStyle = SliderStyle.IMAGE
                    SliderImage = _ONimage
                    SliderHotImage = _ONimage
                End If
            End If
            If Not Me.Text.Trim = "" Then
                TicksPosition = PerpetuumSoft.Widgets.SliderElementsPosition.TOP
            Else
                TicksPosition = PerpetuumSoft.Widgets.SliderElementsPosition.NONE
            End If
        End Set
    End Property
    ' =================================================================== IMAGE OFF
    Dim _OFFimageFILE As String
    Dim _OFFimage As Image
    ''' <summary>
    ''' Loads DATAPATH\name into a copied Bitmap so the stream can close without the image depending
    ''' on it. The thumb only changes on the next SWITCH assignment. Any failure keeps the name but
    ''' leaves the image Nothing, and SWITCH then falls back to LED style.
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

                    ' The indent is half the image width, capped at a quarter of the control
                    ' width. A 60-pixel image on a 200-wide control gives 30; a 160-pixel image is
                    ' capped at 50.
                    Dim MindENT As Integer = _OFFimage.Width / 2
                    If MindENT > (Me.Width / 4) Then MindENT = Me.Width / 4
                    BarIndent = MindENT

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
    ''' Same loading and indent rule as OFFimageFILE, for the ON image; whichever file is set last
    ''' decides BarIndent.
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
                    Dim MindENT As Integer = _ONimage.Width / 2
                    If MindENT > (Me.Width / 4) Then MindENT = Me.Width / 4
                    BarIndent = MindENT
                Catch ex As Exception
                    _ONimage = Nothing
                End Try
            Else
                _ONimage = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' One colour drives the text, the scale and the active bar, while the inactive bar gets half
    ''' intensity per channel. White gives 127.5 per channel, which the Integer conversion rounds to
    ''' 128.
    ''' </summary>
    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
            ScaleColor = value
            InactiveBarColor = Color.FromArgb(value.R * 0.5, value.G * 0.5, value.B * 0.5)
            ActiveBarColor = value
        End Set
    End Property
    ''' <summary>
    ''' A 200×50 control gets a 24×40 thumb, a bar width of 5 and a tick length of 10. The
    ''' constructor assigns its own thumb size and bar width after setting Size, so those values
    ''' stand until the next resize.
    ''' </summary>
    Private Sub newSIZE() Handles Me.SizeChanged
        Dim newSliderWidth As Integer = Me.Width * 0.12
        Dim newSliderHeigth As Integer = Me.Height * 0.8
        SliderSize = New System.Drawing.Size(newSliderWidth, newSliderHeigth)
        BarWidth = Me.Height / 10
        TicksLenght = Me.Height / 5
    End Sub
End Class
