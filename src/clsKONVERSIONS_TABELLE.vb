''' <summary>
''' Converts a raw integer value into display text using a five-entry lookup table, and packs the
''' table to and from a fixed 128-character string. CREATEbySTRING parses that string into the
''' header fields and five TABELLENeintrag entries, and TABLEtoSTRING writes the same layout back.
''' SETchannelREFERENCES walks CHANNELS and registers this object as PLUGIN on the matching inputs
''' or DMX channels of a clsDMXface, keeping only the pairs it could register. getTEXTfromVALUE
''' interpolates, snaps to the nearest entry's text or passes the value through, according to
''' FUNKTION, and formats numbers through roundOUTPUT.
''' </summary>
Public Class clsKONVERSIONS_TABELLE
    ''' <summary>
    ''' Selects the conversion in getTEXTfromVALUE: 1 interpolates, 2 uses the nearest entry's text,
    ''' anything else returns the value unchanged; CREATEbySTRING accepts only 1 or 2.
    ''' </summary>
    Public FUNKTION As Byte
    Public TEXT As String
    ''' <summary>
    ''' Decimal places that roundOUTPUT rounds and pads to; it is passed to Math.Round, which throws
    ''' for more than 15 digits.
    ''' </summary>
    Public KOMMAS As Byte
    Public UNIT As String
    ''' <summary>
    ''' Returned as they are, without UNIT, when the value lies above the last or below the first
    ''' table entry.
    ''' </summary>
    Public highRESPONSE As String
    Public lowRESPONSE As String

    ''' <summary>
    ''' Two-character pairs, a type letter ('I' or 'D') followed by a character whose code is a
    ''' 1-based channel index.
    ''' </summary>
    Public CHANNELS As String
    ''' <summary>
    ''' Expected in ascending WERT order, because getTEXTfromVALUE treats entries 0 and 4 as the
    ''' range ends and searches for a bracketing pair.
    ''' </summary>
    Public TABELLE() As TABELLENeintrag

    Sub New()
        INITIALIZE()
    End Sub

    ''' <summary>
    ''' UNIT and the two response texts are not reset here and keep whatever they held.
    ''' </summary>
    Public Sub INITIALIZE()
        FUNKTION = 0
        KOMMAS = 0
        TEXT = ""
        CHANNELS = ""
        ReDim TABELLE(4)
        For LAUF As Integer = 0 To 4
            TABELLE(LAUF).INITIALIZE()
        Next LAUF
    End Sub

    ''' <summary>
    ''' Layout: FUNKTION (1), TEXT (20), KOMMAS (1), UNIT, lowRESPONSE, highRESPONSE (8 each),
    ''' CHANNELS (32), then five 10-character entries, 128 in all; CREATEbySTRING reads the same
    ''' offsets, so a width changed here must change there too.
    ''' </summary>
    Public Function TABLEtoSTRING() As String
        Dim sTEXT As String = Chr(FUNKTION)
        sTEXT = sTEXT & FILLED(TEXT, 20)
        sTEXT = sTEXT & Chr(KOMMAS)
        sTEXT = sTEXT & FILLED(UNIT, 8)
        sTEXT = sTEXT & FILLED(lowRESPONSE, 8)
        sTEXT = sTEXT & FILLED(highRESPONSE, 8)
        sTEXT = sTEXT & FILLED(CHANNELS, 32)
        For LAUF As Integer = 0 To 4
            sTEXT = sTEXT & TABELLE(LAUF).READtoSTRING()
        Next LAUF
        Return sTEXT
    End Function


    ''' <summary>
    ''' Cuts INDATA to LEN characters and pads it with null characters to exactly LEN, so every
    ''' later field keeps a fixed offset.
    ''' </summary>
    Private Function FILLED(ByVal INDATA As String, ByVal LEN As Integer)
        Dim sText As String = Mid(INDATA, 1, LEN)
        While sText.Length < LEN
            sText = sText & vbNullChar
        End While
        Return sText
    End Function

    ''' <summary>
    ''' Takes a 0-based start and converts it to Mid's 1-based position; every null character is
    ''' removed, including any inside the field.
    ''' </summary>
    Private Function MIDandREPLACE(ByRef TEXT As String, ByVal Startpos0 As Integer, ByVal LEN As Integer) As String
        Dim sBuffer As String = Mid(TEXT, Startpos0 + 1, LEN)
        sBuffer = Replace(sBuffer, vbNullChar, "")
        Return sBuffer
    End Function

    Public Sub CREATEbySTRING(ByVal TEXTdaten As String)
        INITIALIZE()
        ' Input shorter than the full record leaves the object in its reset state.
        If TEXTdaten.Length < 128 Then Exit Sub

        FUNKTION = Asc(TEXTdaten(0))
        ' Any first character other than code 1 or 2 resets everything and abandons parsing.
        If FUNKTION <= 0 Or FUNKTION > 2 Then INITIALIZE() : Exit Sub
        If FUNKTION > 2 Then FUNKTION = 0
        TEXT = MIDandREPLACE(TEXTdaten, 1, 20)
        KOMMAS = Asc(TEXTdaten(21))
        UNIT = MIDandREPLACE(TEXTdaten, 22, 8)
        lowRESPONSE = MIDandREPLACE(TEXTdaten, 30, 8)
        highRESPONSE = MIDandREPLACE(TEXTdaten, 38, 8)
        CHANNELS = MIDandREPLACE(TEXTdaten, 46, 32)
        ' Entries start at 0-based offset 78, ten characters each; Mid counts from 1, hence 79, 89
        ' and so on up to 128.
        TABELLE(0).CREATEbySTRING(Mid(TEXTdaten, 79, 10))
        TABELLE(1).CREATEbySTRING(Mid(TEXTdaten, 89, 10))
        TABELLE(2).CREATEbySTRING(Mid(TEXTdaten, 99, 10))
        TABELLE(3).CREATEbySTRING(Mid(TEXTdaten, 109, 10))
        TABELLE(4).CREATEbySTRING(Mid(TEXTdaten, 119, 10))
    End Sub

    ''' <summary>
    ''' Consumes CHANNELS two characters at a time, so a trailing odd character is dropped; pairs
    ''' with index 0, an unknown letter or an index past the available ports or DMX_LIMIT_8BIT are
    ''' dropped too, and CHANNELS is rebuilt from the registered pairs.
    ''' </summary>
    Public Sub SETchannelREFERENCES(ByVal refDMXface As clsDMXface)
        Dim sCHANS As String = ""
        Dim INDEX As Integer = 0
        While CHANNELS.Length > 1
            INDEX = Asc(CHANNELS(1))
            If INDEX > 0 Then
                If CHANNELS(0) = "I" Then
                    ' Indices 1 to 24 address INPORT and higher ones BUSINPORT shifted by 24; for
                    ' example, index 26 sets BUSINPORT(1).
                    If INDEX <= 24 Then
                        If INDEX <= refDMXface.INPORT.Count Then
                            refDMXface.INPORT(INDEX - 1).PLUGIN = Me
                            sCHANS = sCHANS & "I" & Chr(INDEX)
                        End If
                    Else
                        If (INDEX - 24) <= refDMXface.BUSINPORT.Count Then
                            refDMXface.BUSINPORT(INDEX - 25).PLUGIN = Me
                            sCHANS = sCHANS & "I" & Chr(INDEX)
                        End If
                    End If
                ElseIf CHANNELS(0) = "D" Then
                    If INDEX <= refDMXface.DMX_LIMIT_8BIT Then
                        refDMXface.DMX_Channels(INDEX - 1).PLUGIN = Me
                        sCHANS = sCHANS & "D" & Chr(INDEX)
                    End If
                End If
            End If
            CHANNELS = Mid(CHANNELS, 3)
        End While
        CHANNELS = sCHANS
    End Sub

    Public Function getTEXTfromVALUE(ByVal Value As Integer) As String
        Dim scanIDX0 As Integer = 0
        Dim firstIDX0 As Integer = 0
        Dim newVALUE As Integer = 0
        Dim VAL_RES As Integer = 0
        If FUNKTION = 1 Then
            If Value < TABELLE(0).WERT Then
                Return lowRESPONSE
            ElseIf Value > TABELLE(4).WERT Then
                Return highRESPONSE
            End If
            For I As Integer = 0 To 4
                If TABELLE(I).WERT = Value Then
                    Return roundOUTPUT(TABELLE(I).asSINGLE) & " " & UNIT
                End If
            Next I
            ' Searches downward for the last entry below Value, so Value lies between entries
            ' firstIDX0 and firstIDX0 + 1.
            For I As Integer = 4 To 0 Step -1
                If Value > TABELLE(I).WERT Then
                    firstIDX0 = I
                    Exit For
                End If
            Next I
            If firstIDX0 = 4 Then
                Return "TBL-ERR2"
            Else
                scanIDX0 = firstIDX0 + 1
            End If
            VAL_RES = TABELLE(scanIDX0).WERT - TABELLE(firstIDX0).WERT
            ' Neighbouring entries with equal WERT would divide by zero, so an error text is
            ' returned instead.
            If VAL_RES = 0 Then Return "TBL-ERR1"
            Dim PROPORTION As Single = TABELLE(firstIDX0 + 1).asSINGLE - TABELLE(firstIDX0).asSINGLE
            PROPORTION = PROPORTION / VAL_RES
            newVALUE = Value - TABELLE(firstIDX0).WERT
            Dim REALVAL As Single
            ' Example: WERT 100 and 200 with asSINGLE 10 and 20, Value 150: PROPORTION = 10 / 100
            ' = 0.1, newVALUE = 50, REALVAL = 15, shown as "15.0" plus UNIT when KOMMAS is 1.
            REALVAL = TABELLE(firstIDX0).asSINGLE + (newVALUE * PROPORTION)
            Return roundOUTPUT(REALVAL) & " " & UNIT
        ElseIf FUNKTION = 2 Then
            'SOFORT-SPRUNG-FUNKTION
            If Value < TABELLE(0).WERT Then
                Return lowRESPONSE
            ElseIf Value > TABELLE(4).WERT Then
                Return highRESPONSE
            End If
            For LAUF As Integer = 0 To 4
                If TABELLE(LAUF).WERT = Value Then
                    Return TABELLE(LAUF).TEXT & " " & UNIT
                End If
            Next LAUF
            For PTR As Integer = 4 To 0 Step -1
                If Value > TABELLE(PTR).WERT Then
                    firstIDX0 = PTR
                    Exit For
                End If
            Next PTR
            If firstIDX0 = 4 Then
                Return "TBL-ERR2"
            Else
                scanIDX0 = firstIDX0 + 1
            End If
            VAL_RES = TABELLE(scanIDX0).WERT - TABELLE(firstIDX0).WERT
            If VAL_RES = 0 Then
                Return "TBL-ERR1"
            Else
                ' The nearer entry wins and a tie goes to the upper one: with WERT 100 and 200,
                ' Value 150 gives the upper entry's TEXT and 140 gives the lower entry's TEXT.
                If (Value - TABELLE(firstIDX0).WERT) < (TABELLE(firstIDX0 + 1).WERT - Value) Then
                    Return TABELLE(firstIDX0).TEXT & " " & UNIT
                End If
                Return TABELLE(firstIDX0 + 1).TEXT & " " & UNIT
            End If

        Else
            ' Covers FUNKTION 0, the reset value, as well.
            Return Value.ToString() & " " & UNIT
        End If

    End Function

    ''' <summary>
    ''' Rounds to KOMMAS places, turns a culture-dependent decimal comma into a point, then pads
    ''' with zeros so exactly KOMMAS decimals show; with KOMMAS 2, 3.5 gives "3.50" and 4 gives
    ''' "4.00".
    ''' </summary>
    Private Function roundOUTPUT(ByVal INDATA As Single) As String
        Dim sRES As String = Math.Round(INDATA, KOMMAS).ToString()
        sRES = Replace(sRES, ",", ".")
        If KOMMAS = 0 Then Return sRES
        Dim Komma As Integer = InStr(sRES, ".")
        If Komma = 0 Then
            sRES = sRES & "."
            Komma = sRES.Length
        End If
        Dim KOMMA_NEW As Integer = sRES.Length - Komma
        While KOMMA_NEW < KOMMAS
            sRES = sRES & "0"
            KOMMA_NEW = KOMMA_NEW + 1
        End While
        Return sRES
    End Function

    Public Function getVALUEfromTEXT(ByVal text As String) As Integer
        Return 0
    End Function

End Class

Public Structure TABELLENeintrag
    Public USED As Boolean
    Public WERT As Integer  '16bit
    Public TEXT As String   '10Char
    Public asSINGLE As Single

    Public Sub INITIALIZE()
        USED = False
        WERT = 0
        TEXT = ""
    End Sub

    Public Sub CREATEbySTRING(ByVal txtDATEN As String)
        ' A block shorter than 10 characters, or one whose first character has code 255, marks an
        ' unused entry.
        If txtDATEN.Length < 10 Or Asc(txtDATEN(0)) = 255 Then
            INITIALIZE() : Exit Sub
        End If
        USED = True
        ' Big-endian: character codes 1 and 44 give 300.
        WERT = Asc(txtDATEN(0)) * 256 + Asc(txtDATEN(1))
        TEXT = Mid(txtDATEN, 3, 8)
        TEXT = Replace(TEXT, vbNullChar, "")
        asSINGLE = toSINGLE(TEXT)
    End Sub

    ''' <summary>
    ''' TEXT is not cut, so the block stays exactly 10 characters long only while TEXT has at most 8
    ''' characters.
    ''' </summary>
    Public Function READtoSTRING() As String
        Dim sBuffer As String = ""
        sBuffer = sBuffer & Chr(WERT >> 8)
        sBuffer = sBuffer & Chr(WERT And 255)
        sBuffer = sBuffer & TEXT
        While sBuffer.Length < 10
            sBuffer = sBuffer & vbNullChar
        End While
        Return sBuffer
    End Function

    ''' <summary>
    ''' Keeps only digits, minus signs and decimal separators, with a comma mapped to a point, then
    ''' lets Val parse the result: "12,5 V" gives 12.5, and text with no digits gives 0.
    ''' </summary>
    Private Function toSINGLE(ByVal INDATA As String) As Single
        Dim sBuffer As String = ""
        Dim sCHR As String
        For LAUF As Integer = 1 To Len(INDATA)
            sCHR = Mid(INDATA, LAUF, 1)
            Select Case sCHR
                Case "0" : sBuffer = sBuffer & sCHR
                Case "1" : sBuffer = sBuffer & sCHR
                Case "2" : sBuffer = sBuffer & sCHR
                Case "3" : sBuffer = sBuffer & sCHR
                Case "4" : sBuffer = sBuffer & sCHR
                Case "5" : sBuffer = sBuffer & sCHR
                Case "6" : sBuffer = sBuffer & sCHR
                Case "7" : sBuffer = sBuffer & sCHR
                Case "8" : sBuffer = sBuffer & sCHR
                Case "9" : sBuffer = sBuffer & sCHR
                Case "-" : sBuffer = sBuffer & sCHR
                Case "," : sBuffer = sBuffer & "."
                Case "." : sBuffer = sBuffer & "."
            End Select
        Next
        Return Val(sBuffer)
    End Function

End Structure
