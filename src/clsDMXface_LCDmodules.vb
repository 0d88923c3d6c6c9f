' Provides the LCD text-module commands of the partial clsDMXface class: reading a module's
' version string and restarting a module. Both methods accept module indexes 0 to 7 and return a
' COMM_ERRORS code. They send a short command that starts with Chr(26) through a SEND call.
' Depending on the connection type, the module is reached either as bus position 192 plus its
' index or by appending its index as an extra byte. LCD_GET_VERSION also stores what it reads in
' the shared LCD_DATA table.
Imports smartCONNECT.DMXconst


Partial Public Class clsDMXface

    '*************************************************************************************************************
    '* USE TO GET LCD VERSION AND TYPE
    '*************************************************************************************************************
    Function LCD_GET_VERSION(ByVal INDEX As Integer) As COMM_ERRORS
        Dim myVERSION As String = ""
        Dim buffer As String = ""
        Dim RETURNcode As COMM_ERRORS
        Dim INDEX_POS As Integer

        ' Only indexes 0 to 7 pass, and each becomes a bus position from 192 to 199; for example,
        ' index 3 is sent to position 195.
        If INDEX < 0 Or INDEX > 7 Then Return COMM_ERRORS.Invalid_Index
        INDEX_POS = 192 + INDEX
        buffer = Chr(26) & Chr(4)
        ' The reply text comes back in myVERSION, and 250 is passed as SEND's wait argument.
        RETURNcode = myCOMM.SEND(buffer, myVERSION, 250, INDEX_POS)
        If RETURNcode = COMM_ERRORS.OK Then
            LCD_DATA.LCD(INDEX).REVISION = myVERSION
            ' INDEX_POS is reused to hold the position of "Ver:" in the reply. It is 0 when the
            ' marker is absent, and then VERSION keeps its previous value.
            INDEX_POS = InStr(LCD_DATA.LCD(INDEX).REVISION, "Ver:")
            If INDEX_POS <> 0 Then
                Try
                    ' Val reads the number that follows "Ver:" and stops at the first character
                    ' that cannot belong to a number, so "LCD Ver:1.2 B" gives 1.2.
                    LCD_DATA.LCD(INDEX).VERSION = Val(Mid(LCD_DATA.LCD(INDEX).REVISION, INDEX_POS + 4))
                Catch
                    LCD_DATA.LCD(INDEX).VERSION = 0
                End Try
            End If
        Else
            ' Any communication error clears both fields, so the table holds no old version data
            ' for this module.
            LCD_DATA.LCD(INDEX).REVISION = ""
            LCD_DATA.LCD(INDEX).VERSION = 0
        End If
        Return RETURNcode
    End Function

    '*************************************************************************************************************
    '* USE TO RESTART TEXTMODULE
    '*************************************************************************************************************
    Public Function LCD_RESTART(ByVal LCD_ADDRESS As Integer) As COMM_ERRORS
        Dim myVERSION As String = ""

        ' Device types other than USB and LAN fall through to the final Return and report OK
        ' without sending anything.
        If LCD_ADDRESS < 0 Or LCD_ADDRESS > 7 Then Return COMM_ERRORS.Invalid_Index

        '***********************************************************
        '** USB DMXface
        '***********************************************************
        If DMXface.myCOMM.DEVICEtype = DEVICE_TYPES.USB Then Return myCOMM.SEND(Chr(26) & Chr(5) & Chr(LCD_ADDRESS), myVERSION, 50, Me.myBUSADDRESS)
        '***********************************************************
        '** LAN DMXface
        '***********************************************************
        If DMXface.myCOMM.DEVICEtype = DEVICE_TYPES.LAN_PORT Then
            ' In standard bus mode, the module index travels as a third command byte to this
            ' device's own bus address. In ECP mode it is folded into the SEND address as 192 plus
            ' the index, the same scheme LCD_GET_VERSION uses.
            If DMXface.myCOMM.ECPmode = False Then
                '** standard TCP BUSMODE
                Return myCOMM.SEND(Chr(26) & Chr(5) & Chr(LCD_ADDRESS), myVERSION, 50, Me.myBUSADDRESS)
            Else
                '** TCP ECPMODE
                LCD_ADDRESS = LCD_ADDRESS + 192
                Return DMXface.myCOMM.SEND(Chr(26) & Chr(5), myVERSION, 50, LCD_ADDRESS)
            End If
        End If
        '***********************************************************
        '** OTHER USE
        '***********************************************************
        Return COMM_ERRORS.OK
    End Function

End Class
