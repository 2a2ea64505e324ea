''' <summary>
''' Control characters of the printer's serial protocol, by ASCII value. RVI and WACK stand for the
''' single characters those two replies use here.
''' </summary>
Public Enum ENUM_comm_codes As Integer
    STX = 2
    ETX = 3
    EOT = 4
    ENQ = 5
    ACK = 6
    DC2 = 18
    DC3 = 19
    NAK = 21
    ETB = 23
    WACK = 59
    RVI = 60
End Enum
