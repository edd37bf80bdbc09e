''' <summary>
''' A parsed hex image, filled by the program's LoadHexFile module and consumed by the programmers.
''' </summary>
Partial Public Class HexFileInfoClass

    ''' <summary>One contiguous block of at most MemAccess.MAX_CHUNK bytes.</summary>
    Public Structure ProgramLineData
        Public address As UInt32
        Public length As UInt32
        Public data() As Byte
    End Structure

    ''' <summary>Flash sectors as inclusive {start, end} rows, with an erase flag per sector.</summary>
    Public Class FlashInfo
        Private Const MAX_REGIONS As Integer = 64
        Public numOfRegions As Integer
        Public regions(,) As UInt32 = New UInt32(MAX_REGIONS - 1, 1) {}
        Public banksToErase() As Byte
    End Class

    Public ProgrammingData As New List(Of ProgramLineData)
    ''' <summary>32-bit sum of the little-endian 32-bit words of every block.</summary>
    Public dataChecksum As UInt64
    Public totalByteCount As UInteger
    Public Flash As New FlashInfo
    ''' <summary>The file carried a configuration block: send the boot-load command first.</summary>
    Public SendBLCommand As Boolean
    Public globalProgram As Boolean
    Public softwareVersion As String
    ''' <summary>ECU list column text to "value,low-high,..." entries the target must match.</summary>
    Public configStringToDataTable As Hashtable

    Public Sub Reset()
        ProgrammingData = New List(Of ProgramLineData)
        dataChecksum = 0
        totalByteCount = 0
        Flash = New FlashInfo
        SendBLCommand = False
        globalProgram = False
        softwareVersion = Nothing
        configStringToDataTable = Nothing
    End Sub
End Class
