''' <summary>
''' Defines the shared data shapes for bus communication: a record of available bus devices whose
''' three arrays are sized together by INITIALIZE, enumerations for connection state, device kind,
''' the successive wait states of receiving a framed message, error codes, sequence and element
''' kinds, display modes and socket settings, and small structures describing a user-interface
''' element and an addressed data frame. INITIALIZE is the only member with logic; everything else
''' is declarations whose numeric values come from member order.
''' </summary>
Public Structure _BUS_DEVICES_AVAILABLE
    Public COUNT As Integer ' number of available devices on the USBbus
    Public BUSADDRESS As Integer()
    Public DEVICENAME As String()
    Public PRODUCT_CODE As Integer()
    ' INITIALIZE at system start
    Sub INITIALIZE(ByVal DEVICES)
        ' A negative count is clamped to zero, so the ReDim calls below use an upper bound of -1
        ' and produce empty arrays rather than failing.
        If DEVICES < 0 Then DEVICES = 0
        COUNT = DEVICES
        ' The upper bound is COUNT-1, so INITIALIZE(3) gives indexes 0 to 2 in each array; the
        ' same index across BUSADDRESS, DEVICENAME and PRODUCT_CODE describes one device, and
        ' ReDim without Preserve discards earlier entries.
        ReDim BUSADDRESS(DEVICES - 1)
        ReDim DEVICENAME(DEVICES - 1)
        ReDim PRODUCT_CODE(DEVICES - 1)
    End Sub

End Structure
    Public Enum G_STATUS
        CLOSED
        OPEN
        CLOSED_ERR
        CONNECTING
    End Enum

    Public Enum DEVICE_TYPES
        NOT_SET
        USB
        LAN_PORT
    End Enum
    Public Enum TX_STATUS
        waitSTX
        waitLEN8
        waitLEN16low
        waitLEN16high
        waitTOadr
        waitFROMadr
        waitDATA
        waitETX
    End Enum

    ''' <summary>
    ''' OK is the first member and so has the value 0; every later code depends on its position, so
    ''' inserting a member renumbers all that follow.
    ''' </summary>
    Public Enum COMM_ERRORS
        OK
        Invalid_Handle
        Device_not_found
        Device_not_opened
        IO_Error
        Insufficent_ressources
        Invalid_Parameter
        Invalid_Baudrate
        DEVICE_NOT_OPENED_FOR_ERASE
        DEVICE_NOT_OPENED_FOR_WRITE
        FAILED_TO_WRITE_DEVICE
        EEPROM_READ_FAILED
        EEPROM_WRITE_FAILED
        EEPROM_ERASE_FAILED
        EEPROM_NOT_PRESENT
        EEPROM_NOT_PROGRAMMED
        INVALID_ARGS
        RECEIVE_TIMOUT_FRAME_ERROR
        Frame_to_Long
        Error_at_netCOM_open
        All_indexable_Ports_open
        Invalid_Stopbit_setting
        Invalid_Baudrate_setting
        Invalid_Databit_setting
        Invalid_Parity_setting
        Invalid__DEVICE_TYPE
        Invalid_Index
        PORT_INDEX_not_set
        Port_not_opened
        Invalid_Destination_BUS_Address
        Invalid_Host_Bus_Address
        Byte_Parameter_required
        Invalid_DMX_Channel_Number
        Invalid_Scene_Number
        Invalid_Program_Number
        Invalid_Outport_Number
        Invalid_Inport_Number
        Wrong_Packet_Received
        Command_needs_ECP_mode
        COMMUNICATION_is_BLOCKED
        CHANNEL_ERROR_AT_OPEN
        CHANNEL_ERROR_AT_CLOSE
        Non_Expected_Data_Received
        INVALID_FRAME_ETX_CHARACTER
        OTHERerror
    End Enum


    ''' <summary>
    ''' The FREE_07 to FREE_0F placeholders keep the numbering contiguous: KNX_COMMAND is 6, the
    ''' placeholders take 7 to 15, so LAN_SOCKET0 is 16 and LAN_SOCKET7 is 23.
    ''' </summary>
    Public Enum SEQtype
        NOT_USED
        IR_CODE
        SERIAL_PORT1
        BUS_COMMAND
        SERIAL_PORT2
        MIDI_OUT
        KNX_COMMAND
        FREE_07
        FREE_08
        FREE_09
        FREE_0A
        FREE_0B
        FREE_0C
        FREE_0D
        FREE_0E
        FREE_0F
        LAN_SOCKET0
        LAN_SOCKET1
        LAN_SOCKET2
        LAN_SOCKET3
        LAN_SOCKET4
        LAN_SOCKET5
        LAN_SOCKET6
        LAN_SOCKET7

    End Enum
    ''' <summary>
    ''' This is the type stored in _ELEMENT_DESC.ELEM_TYPE, distinct from Element_TYPES below
    ''' despite the similar name.
    ''' </summary>
    Public Enum _ELEMENT_TYPES
        NOT_SET
        SCENE
        DMX_CHANNEL
        PROGRAM
        OUTPORT
        INPORT
        TRIGGER
        virtualBUSINPORT
        SEQUENZ
        LCD_PAGE
        TIMEDATE
        CHAR_BUFFER
    End Enum
    ''' <summary>
    ''' The trailing comments match the implicit values, from BUTTON at 0 to BASISSEITE at 9.
    ''' </summary>
    Public Enum Element_TYPES
        BUTTON '0
        IMAGE   '1
        SLIDER_HORIZONTAL   '2
        SLIDER_VERTIKAL '3
        TEXT    '4
        LABEL    '5
        COLORBOX '6
        DIAL    '7
        SEITE     '8
        BASISSEITE    '9
    End Enum
    Public Enum _ELEMENT_DISPLAY
        NOT_SET
        CALL_ELEMENT
        FADER
        DISPLAY_OFF_ON
        DISPLAY_VALUE
        OFF_ON
        OFF_ON_PLUS_MINUS
        ADJUST_TIME
        CALL_AND_SAVE
    End Enum
    Public Enum NW_SOCKET_MODES
        SOCKET_MODE_OFF
        SOCKET_MODE_TCPSERVER
        SOCKET_MODE_TCPCLIENT
        SOCKET_MODE_UDPSERVER
        SOCKET_MODE_UDPCLIENT
    End Enum

    Public Enum NW_DATADESTS
        SOCKET_DEST_MAIN
        SOCKET_DEST_LOX
        SOCKET_DEST_TRIGGER
    End Enum

    Public  Enum  CONNECTION_TYPE
        GET_USB
        GET_LAN
        GET_USBandLAN
    End Enum

    ''' <summary>
    ''' Slots of INTERFACES.CHANNEL; the start connection uses the first one.
    ''' </summary>
    Public Enum CHANNELS
        LMS_CONNECTOR
    End Enum

    Public Enum _COMM_THREAD_CONTROL
        STOP_EXIT
        ONLINE
        [BREAK] '--> ESC
    End Enum
''' <summary>
''' Fields declared with Dim inside a Structure are public, so callers fill them directly.
''' </summary>
Public Structure _ELEMENT_DESC
    Dim ELEM_TYPE As _ELEMENT_TYPES
    Dim ELEM_NR As Integer
    Dim ELEM_DISP As _ELEMENT_DISPLAY
    Dim ELEM_NAME As String
End Structure
    ''' <summary>
    ''' The numbering in the comments continues implicitly: BUSSEND_VOLUME is 13, BUSSEND_ONOFF 14,
    ''' OBJECT_COLOR 15 and GROUP 16.
    ''' </summary>
    Public Enum JOB_SOURCES
        NOT_SELECTED
        DMX '1
        OUTPORT '2
        INPORT '3
        ANALOG '4
        SCENE '5
        PROGRAMM '6
        CHANNEL_VOLUME '7
        CHANNEL_ONOFF '8
        BUS_VOLUME '9
        BUS_ONOFF '10
        MASTER_VOLUME '11
        MASTER_ONOFF '12
        BUSSEND_VOLUME
        BUSSEND_ONOFF
        OBJECT_COLOR
        GROUP
    End Enum
    Public Enum TIMER_ACTION
        NoAction
        TimerSet
        TimerReset
    End Enum
''' <summary>
''' Both addresses are Byte, limiting them to 0 to 255, while the payload is held as a String.
''' </summary>
Public Structure DATAFRAME
    Dim FROM_ADR As Byte
    Dim TO_ADR As Byte
    Dim DATA As String
End Structure
