''' <summary>
''' Holds LCD page layouts as ONE_LCD pages, each with LCD_OBJECT entries, and converts one page at
''' a time to and from a string of 40-character object records. LCDfromString resets the target page
''' and fills its objects in record order, and STRINGfromLCD writes the first maxOBJECTS objects
''' back in the same layout. A channel number is split into a low byte and a separate high byte, and
''' bit 7 of the show channel's high byte carries the invert flag.
''' </summary>
Public Class clsLCD_DATA

    Public LCD() As ONE_LCD

    ''' <summary>
    ''' Record size, used both to step through received data and to pad written records.
    ''' </summary>
    Private Const LCD_RX_OBJ_LENGTH As Integer = 40

    Public Sub New(ByVal NRofPAGES As Integer)
        ReDim LCD(NRofPAGES - 1)
        For I As Integer = 0 To LCD.Count - 1
            LCD(I).INITIALIZE()
        Next I
    End Sub

    Public Sub INITIALIZE()
        For I As Integer = 0 To LCD.Count - 1
            LCD(I).INITIALIZE()
        Next I
    End Sub

    ''' <summary>
    ''' Records are read from the front of DATA until fewer than 40 characters remain, so a short
    ''' tail is ignored. OBJIDX advances on every record, so a skipped record leaves its slot at the
    ''' defaults set by the reset. The result is always OK.
    ''' </summary>
    Public Function LCDfromString(ByVal DATA As String, ByVal toINDEX As Integer) As Global.myCONTROL.COMM_ERRORS
        Dim OBJIDX As Integer = 0
        LCD(toINDEX).INITIALIZE()
        While DATA.Length >= LCD_RX_OBJ_LENGTH
            With LCD(toINDEX).OBJ(OBJIDX)
                ' A record is not applied when its first character, or its character at 0-based
                ' offset 31, has code 255.
                If Asc(DATA(0)) < 255 Then
                    If Asc(DATA(31)) < 255 Then
                        .OBJECT_TYPE = Asc(DATA(0))
                        Dim CC_CHAN As UInt16 = Asc(DATA(1))
                        Dim SH_CHAN As UInt16 = Asc(DATA(2))
                        ' Bit 7 is the invert flag and is removed before the channel number is
                        ' built.
                        If CBool(SH_CHAN And 128) Then
                            SH_CHAN = SH_CHAN And 127
                            .INVERT_SHOWVALUE = True
                        End If
                        ' Reads 0-based offsets 3 and 4 as one big-endian value.
                        .LOCATION_Y = STRtoWORD(DATA, 4)
                        .CONTROL_OBJECT = CType(Asc(DATA(5)), _ELEMENT_TYPES)
                        .CONTROL_CHANNEL = Asc(DATA(6)) : .CONTROL_CHANNEL += (CC_CHAN << 8)
                        .SHOW_OBJECT = CType(Asc(DATA(7)), _ELEMENT_TYPES)
                        ' Example: a high byte of 129 and a low byte of 44 give invert on and
                        ' SHOW_CHANNEL = 1 * 256 + 44 = 300.
                        .SHOW_CHANNEL = Asc(DATA(8)) : .SHOW_CHANNEL += (SH_CHAN << 8)

                        .COLOR_BASE = Asc(DATA(9))
                        .COLOR_BACK_NORMAL = Asc(DATA(10))
                        .COLOR_BACK_HIGHLITE = Asc(DATA(11))
                        .COLOR_TXT = Asc(DATA(12))
                        .COLOR_ON = Asc(DATA(13))
                        .COLOR_OFF = Asc(DATA(14))
                        .MIN_VALUE = Asc(DATA(15))
                        .MAX_VALUE = Asc(DATA(16))
                        .OBJ_ID = Asc(DATA(17))

                        ' Text occupies 0-based offsets 19 to 38; STRINGfromLCD writes offset 18
                        ' as a null, and this method does not read it.
                        .TEXT = Mid(DATA, 20, 20)
                        .TEXT = Replace(.TEXT, vbNullChar, "")

                    End If
                End If
            End With
            OBJIDX = OBJIDX + 1
            DATA = Mid(DATA, LCD_RX_OBJ_LENGTH + 1)
        End While
        Return Global.myCONTROL.COMM_ERRORS.OK
    End Function

    ''' <summary>
    ''' Emits exactly maxOBJECTS records of 40 characters each, which is 480 characters for the 12
    ''' objects set by INITIALIZE.
    ''' </summary>
    Public Function STRINGfromLCD(ByVal fromINDEX As Integer) As String
        Dim PTR As Integer
        Dim OUTTEXT As String = ""
        Dim TEXT As String = ""
        For PTR = 0 To LCD(fromINDEX).maxOBJECTS - 1
            OUTTEXT = ""
            With LCD(fromINDEX).OBJ(PTR)
                OUTTEXT = OUTTEXT + Chr(.OBJECT_TYPE)
                OUTTEXT = OUTTEXT + Chr(.CONTROL_CHANNEL >> 8)
                ' Shift binds tighter than And, so this takes the high byte and clears bit 7
                ' before the invert flag goes there; 300 with invert gives 129.
                Dim SH_CHAN As Byte = .SHOW_CHANNEL >> 8 And 127
                If .INVERT_SHOWVALUE Then SH_CHAN = SH_CHAN Or 128
                OUTTEXT = OUTTEXT + Chr(SH_CHAN)
                OUTTEXT = OUTTEXT + Chr(.LOCATION_Y >> 8)
                OUTTEXT = OUTTEXT + Chr(.LOCATION_Y And 255)

                OUTTEXT = OUTTEXT + Chr(.CONTROL_OBJECT)
                OUTTEXT = OUTTEXT + Chr(.CONTROL_CHANNEL And 255)
                OUTTEXT = OUTTEXT + Chr(.SHOW_OBJECT)
                OUTTEXT = OUTTEXT + Chr(.SHOW_CHANNEL And 255)

                OUTTEXT = OUTTEXT + Chr(.COLOR_BASE)
                OUTTEXT = OUTTEXT + Chr(.COLOR_BACK_NORMAL)
                OUTTEXT = OUTTEXT + Chr(.COLOR_BACK_HIGHLITE)
                OUTTEXT = OUTTEXT + Chr(.COLOR_TXT)
                OUTTEXT = OUTTEXT + Chr(.COLOR_ON)
                OUTTEXT = OUTTEXT + Chr(.COLOR_OFF)
                OUTTEXT = OUTTEXT + Chr(.MIN_VALUE)
                OUTTEXT = OUTTEXT + Chr(.MAX_VALUE)
                OUTTEXT = OUTTEXT + Chr(.OBJ_ID)
                OUTTEXT = OUTTEXT + vbNullChar
                OUTTEXT = OUTTEXT + Mid(.TEXT, 1, 20)
                ' Text is at most 20 characters after 19 fixed ones, so padding to 39 and
                ' appending a null makes each record exactly LCD_RX_OBJ_LENGTH long.
                While OUTTEXT.Length < (LCD_RX_OBJ_LENGTH - 1)
                    OUTTEXT = OUTTEXT & vbNullChar
                End While
                OUTTEXT = Mid(OUTTEXT, 1, LCD_RX_OBJ_LENGTH - 1)
                OUTTEXT = OUTTEXT & vbNullChar
            End With
            TEXT = TEXT + OUTTEXT
        Next PTR
        Return TEXT
    End Function

#Region "/ subs "
    ''' <summary>
    ''' Combines the characters at 0-based POSITION - 1 and POSITION, high byte first; if either
    ''' index is out of range, the exception is swallowed and the function returns 0.
    ''' </summary>
    Private Function STRtoWORD(ByRef STRINGDATA As String, ByVal POSITION As Integer) As Integer
        Try
            Return (Asc(STRINGDATA(POSITION - 1)) << 8) + Asc(STRINGDATA(POSITION))
        Catch
        End Try
    End Function
#End Region


    Public Structure ONE_LCD
        Public maxOBJECTS As Object
        Public REVISION As String
        Public VERSION As Single
        Public TEXT As String
        Public OBJ() As LCD_OBJECT
        ''' <summary>
        ''' OBJ has 17 slots, but only the first maxOBJECTS (12) are initialized. STRINGfromLCD
        ''' writes only those, while LCDfromString fills one slot per received record.
        ''' </summary>
        Public Sub INITIALIZE()
            maxOBJECTS = 12
            ReDim OBJ(16)
            For I As Integer = 0 To maxOBJECTS - 1
                OBJ(I).INITIALIZE()
            Next I
        End Sub
    End Structure

    Public Structure LCD_OBJECT
        Public OBJECT_TYPE As LCD_OBJECTtypes
        Public TEXT As String
        Public CONTROL_OBJECT As _ELEMENT_TYPES
        Public CONTROL_CHANNEL As Integer
        Public SHOW_OBJECT As _ELEMENT_TYPES
        Public SHOW_CHANNEL As Integer
        Public INVERT_SHOWVALUE As Boolean
        Public LOCATION_Y As Integer
        Public COLOR_BASE As Integer
        Public COLOR_BACK_NORMAL As Integer
        Public COLOR_BACK_HIGHLITE As Integer
        Public COLOR_TXT As Integer
        Public COLOR_ON As Integer
        Public COLOR_OFF As Integer
        Public MIN_VALUE As Integer
        Public MAX_VALUE As Integer
        Public OBJ_ID As Integer
        Public Sub INITIALIZE()
            OBJECT_TYPE = LCD_OBJECTtypes.EMPTY : TEXT = ""
            CONTROL_CHANNEL = 0 : CONTROL_OBJECT = _ELEMENT_TYPES.NOT_SET
            SHOW_CHANNEL = 0 : INVERT_SHOWVALUE = False
            SHOW_OBJECT = _ELEMENT_TYPES.NOT_SET : LOCATION_Y = 0
            COLOR_BASE = 0 : COLOR_BACK_NORMAL = 0 : COLOR_BACK_HIGHLITE = 0
            ' Text, on and off colors and MAX_VALUE default to 255, the other fields to 0 or
            ' NOT_SET.
            COLOR_TXT = 255 : COLOR_ON = 255 : COLOR_OFF = 255
            MIN_VALUE = 0 : MAX_VALUE = 255
            OBJ_ID = 0
        End Sub
    End Structure

    Public Enum LCD_FIELD_FUNCTION
        NONE = 0
        COLOR_RASTER = 1
        COLOR_INNER_STD = 2
        COLOR_INNER_HIGH = 3
        COLOR_INNER_ON = 4
        COLOR_INNER_OFF = 5
        COLOR_FRAME_STD = 6
        COLOR_FRAME_HIGH = 7
        COLOR_FRAME_ON = 8
        COLOR_FRAME_OFF = 9
        COLOR_TEXT_STD = 10
        COLOR_TEXT_HIGH = 11
        COLOR_TEXT_ON = 12
        COLOR_TEXT_OFF = 13
        VALUE_LIMIT_MIN = 14
        VALUE_LIMIT_MAX = 15
        VALUE_SET = 16
        FONT = 17
        TIMEOUT = 18
    End Enum

    ''' <summary>
    ''' Stored as the first character of each record; EMPTY is the value INITIALIZE gives a slot.
    ''' </summary>
    Public Enum LCD_OBJECTtypes
        EMPTY = 0
        BUTTON_STANDARD = 1
        COLOR_FIELD = 2
        BUTTON_FULL = 3
        BIG_LABEL = 4
        BUTTON_LED_LEFT = 5
        MEDIUM_LABEL = 6
        SMALL_LABEL = 7
        BUTTON_1x2_LED = 8
        BUTTON_2x1_LED = 9
        SUPERBIG_LABEL = 10
        FADER = 11
        LCD_PAGESELECT = 12
        TIMER_ADJUST = 13
        SYSTEM_TIME_SET = 14
        DMX_DOWN_STOP_UP = 15
        LCD_PAGESELECTx2 = 16
        COLOR_PAD = 17
        BUTTON_FULL_TEXT = 18
    End Enum
End Class
