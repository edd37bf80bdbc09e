' The stack's types, one declaration each; their members are in the file named after each type.
Partial Public Class NetworkMgt
End Class
Partial Public Class Network
End Class
Partial Public Class ECUPartner
End Class
Partial Public Class TransportProtocol
End Class
Partial Public Class DTCClass
End Class
Partial Public Class FastPacketProtocol
End Class
Partial Public Class Nmea2000Class
End Class
Partial Public Class CANDef
End Class
Partial Public Class CANParse
End Class
Partial Public Class MemAccess
End Class
Partial Public Class HexFileInfoClass
End Class
Partial Public Class PropProgClass
End Class
Partial Public Class GlobalECUProgramming
End Class
Partial Public Class ECUProgrammingClass
End Class
