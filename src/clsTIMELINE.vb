''' <summary>
''' Keeps a fixed timeline of 256 entries, each an event time with two call values, and converts it
''' to and from 4-character records. SETempty must run first: it allocates each entry's SZCALLS and
''' sets its time to 65535, which sorts unused entries to the end.
''' </summary>
Public Class clsTIMELINE
    Public ENTRY(255) As TIMELINE_ENTRY
    Public Sub SETempty()
        For LAUF = 0 To ENTRY.Count - 1
            ENTRY(LAUF).INITIALIZE()
        Next LAUF
    End Sub

    ''' <summary>
    ''' Bubble sort that stops after a pass with no swap; both call values move with their time, and
    ''' equal times keep their order, so times 500, 65535, 200 end as 200, 500, 65535.
    ''' </summary>
    Public Sub SORTIEREN()
        Dim swap As Integer
        Dim NEU As Boolean
        For OUTER As Integer = 0 To ENTRY.Count
            NEU = False
            For LAUF = 0 To ENTRY.Count - 2
                If ENTRY(LAUF).EVENT_TIME > ENTRY(LAUF + 1).EVENT_TIME Then
                    swap = ENTRY(LAUF).EVENT_TIME
                    ENTRY(LAUF).EVENT_TIME = ENTRY(LAUF + 1).EVENT_TIME
                    ENTRY(LAUF + 1).EVENT_TIME = swap

                    swap = ENTRY(LAUF).SZCALLS(0)
                    ENTRY(LAUF).SZCALLS(0) = ENTRY(LAUF + 1).SZCALLS(0)
                    ENTRY(LAUF + 1).SZCALLS(0) = swap

                    swap = ENTRY(LAUF).SZCALLS(1)
                    ENTRY(LAUF).SZCALLS(1) = ENTRY(LAUF + 1).SZCALLS(1)
                    ENTRY(LAUF + 1).SZCALLS(1) = swap
                    NEU = True

                End If
            Next LAUF
            If NEU = False Then Exit Sub
        Next OUTER

    End Sub

    Public Function DATAtoSTRING() As String
        Dim TEXTOUT As String = ""
        For LAUF As Integer = 0 To ENTRY.Count - 1
            ' Time high byte, time low byte, then each call value as one character.
            TEXTOUT = TEXTOUT & Chr(ENTRY(LAUF).EVENT_TIME >> 8) & Chr(ENTRY(LAUF).EVENT_TIME And 255) & Chr(ENTRY(LAUF).SZCALLS(0)) & Chr(ENTRY(LAUF).SZCALLS(1))
        Next LAUF
        Return TEXTOUT
    End Function

    Public Sub STRINGtoDATA(ByVal INDATA As String)
        Dim IDX As Integer = 0
        While INDATA.Length >= 4
            ENTRY(IDX).EVENT_TIME = CInt(Asc(INDATA(0)) * 256 + Asc(INDATA(1)))
            ENTRY(IDX).SZCALLS(0) = Asc(INDATA(2))
            ENTRY(IDX).SZCALLS(1) = Asc(INDATA(3))
            INDATA = Mid(INDATA, 5)
            IDX = IDX + 1
        End While
    End Sub


End Class

Public Structure TIMELINE_ENTRY
    Public EVENT_TIME As Integer
    Public SZCALLS() As Integer
    Public Sub INITIALIZE()
        ReDim SZCALLS(1)
        EVENT_TIME = 65535
    End Sub
End Structure
