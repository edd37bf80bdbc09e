''' <summary>Outcome of NetworkMgt.TxMsgHandler, returned through its optional ByRef argument.</summary>
Public Enum MessageStatus
    NotSent = 0
    Sent = 1
    SentByTransportProtocol = 2
End Enum

''' <summary>J1939 manufacturer codes (NAME bits 21-31) that the program tests for.</summary>
Public Enum J1939_003_DEFINED_MFG_CODES
    MELVALIN_SERVICE = 151
End Enum

''' <summary>NAME helpers callable without the Network qualifier.</summary>
Public Module J1939Names
    Public Function jGetManfCode(ByVal name As ULong) As Integer
        Return Network.jGetManfCode(name)
    End Function
End Module
