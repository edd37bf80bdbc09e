''' <summary>
''' Keeps a running checksum over arrays of numeric strings, with a 16-bit register that persists
''' between calls, so each result depends on every earlier call. Each string is parsed to an integer
''' and XORed with the register's high byte. The result is added to the sum and fed back into the
''' register.
''' </summary>
Public Class RavenCheckSumCalculation
    Const c1 As Long = 17
    Const c2 As Long = 47
    Dim sum1 As Long
    Dim r1 As Long
    Dim enter As Integer

    Public Property CheckSum() As Long
        Get
            Return sum1
        End Get
        Set(ByVal Value As Long)
            sum1 = Value
        End Set
    End Property

    Public Function Raven_Checksum_Add(ByRef myStrs() As String) As Long
        Dim maxind As Integer = UBound(myStrs)
        Dim tmpstr As String
        Dim R2 As Integer
        Dim ind As Integer
        Dim cks As Byte
        enter = enter + 1
        For ind = 0 To maxind
            tmpstr = Hex(r1)
            Do While Len(tmpstr) < 4
                tmpstr = "0" + tmpstr
            Loop
            ' Takes the register's high byte: r1 = &H1A2B pads to "1A2B" and yields "1A", so R2 is
            ' 26.
            tmpstr = Mid(tmpstr, Len(tmpstr) - 3, 2)
            R2 = CInt("&H" + tmpstr)
            ' Each string must parse to a value whose XOR with R2 lies in 0 to 255, or CByte
            ' throws an OverflowException.
            cks = CByte(CInt(myStrs(ind)) Xor R2)
            r1 = (cks + r1) * c1 + c2
            r1 = r1 And &HFFFF
            sum1 = sum1 + cks
        Next ind
        Return sum1
    End Function
End Class
