' Stand-in for the slider of the commercial PerpetuumSoft.Widgets library, which no package
' registry serves. It holds only the members myCONTROL uses: a horizontal bar with a knob that a
' mouse press or drag moves between Minimum and Maximum.

Public Enum Orientation
    Horizontal
    Vertical
End Enum

Public Enum SliderStyle
    NONE
    IMAGE
End Enum

Public Enum ScaleColorMode
    [DEFAULT]
    CUSTOM
End Enum

Public Enum SliderElementsPosition
    NONE
    TOP
    BOTTOM
    Both
End Enum

Public Enum BevelStyle
    None
    Raised
    Lowered
End Enum

Public Class Bevel
    Public Property Style As BevelStyle
End Class

Public Class AdvancedSlider
    Inherits Control

    Public Event ValueChanged As EventHandler

    Private _Value As Integer
    Private _Minimum As Integer
    Private _Maximum As Integer = 100

    ''' <summary>
    ''' Orientation, the tick, label, bevel and scale settings are only stored and never read: this
    ''' stub always draws and drags a plain horizontal bar with no ticks or labels, unlike the
    ''' library's slider, which lays out vertically when set to Vertical and draws the ticks and
    ''' labels it is given.
    ''' </summary>
    Public Property Orientation As Orientation
    Public Property SliderImage As Image
    Public Property SliderHotImage As Image
    Public Property SliderStyle As SliderStyle
    Public Property SliderSize As New Size(20, 20)
    Public Property BarIndent As Integer = 10
    Public Property BarWidth As Integer = 5
    Public Property BarBevel As BevelStyle
    Public ReadOnly Property Bevel As New Bevel
    Public Property ScaleColorMode As ScaleColorMode
    Public Property ScaleColor As Color
    Public Property ActiveBarColor As Color = Color.White
    Public Property InactiveBarColor As Color = Color.Gray
    Public Property ActiveLedColor As Color
    Public Property InactiveLedColor As Color
    Public Property LabelsPosition As SliderElementsPosition
    Public Property TicksPosition As SliderElementsPosition
    Public Property TicksCount As Integer
    Public Property TicksLenght As Integer
    Public Property Labels As String()
    ''' <summary>
    ''' Kept as given; nothing is checked.
    ''' </summary>
    Public Property StringRegKey As String

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(value As Integer)
            _Minimum = value
            Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(value As Integer)
            _Maximum = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' ValueChanged is raised only when the value really changes.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            If value = _Value Then Exit Property
            _Value = value
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private ReadOnly Property BarLength As Integer
        Get
            Return Math.Max(1, Width - 2 * BarIndent)
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim MIDDLE As Integer = Height \ 2
        Dim SHARE As Double = 0
        If Maximum > Minimum Then SHARE = Math.Min(1, Math.Max(0, (Value - Minimum) / (Maximum - Minimum)))
        Dim KNOB As Integer = BarIndent + CInt(SHARE * BarLength)
        Dim THICK As Integer = Math.Max(1, BarWidth)
        Using ACTIVE As New SolidBrush(ActiveBarColor), INACTIVE As New SolidBrush(InactiveBarColor)
            e.Graphics.FillRectangle(ACTIVE, BarIndent, MIDDLE - THICK \ 2, KNOB - BarIndent, THICK)
            e.Graphics.FillRectangle(INACTIVE, KNOB, MIDDLE - THICK \ 2, BarIndent + BarLength - KNOB, THICK)
        End Using
        Dim AREA As New Rectangle(KNOB - SliderSize.Width \ 2, MIDDLE - SliderSize.Height \ 2, SliderSize.Width, SliderSize.Height)
        If SliderStyle <> SliderStyle.NONE AndAlso Not IsNothing(SliderImage) Then
            e.Graphics.DrawImage(SliderImage, AREA)
        Else
            Using KNOBbrush As New SolidBrush(ActiveLedColor)
                e.Graphics.FillRectangle(KNOBbrush, AREA)
            End Using
        End If
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then MOVEto(e.X)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then MOVEto(e.X)
    End Sub

    Private Sub MOVEto(ByVal X As Integer)
        Dim SHARE As Double = Math.Min(1, Math.Max(0, (X - BarIndent) / BarLength))
        Value = Minimum + CInt(SHARE * (Maximum - Minimum))
    End Sub
End Class
