''' <summary>
''' Holds flash sector address tables for two processors, and the type set through SetProcessorType
''' decides which table GetFlashRegions returns.
''' </summary>
Module FlashDef
    Enum ProcessorName
        ST10F276 = 0
        STM32F4xx = 1
    End Enum
    ''' <summary>
    ''' Starts as ST10F276 (value 0) until SetProcessorType is assigned.
    ''' </summary>
    Private processorType As ProcessorName
    ''' <summary>
    ''' Each row is an inclusive {first, last} address pair, e.g. {&amp;H4000, &amp;H5FFF} spans 8
    ''' KB.
    ''' </summary>
    Private ST10F276FMR(,) As UInt32 = {{0, &H1FFF}, {&H2000, &H3FFF}, {&H4000, &H5FFF}, {&H6000, &H7FFF}, {&H18000, &H1FFFF}, {&H20000, &H2FFFF}, {&H30000, &H3FFFF}, {&H40000, &H4FFFF}, {&H50000, &H5FFFF}, {&H60000, &H6FFFF}, {&H70000, &H7FFFF}, {&H80000, &H8FFFF}, {&H90000, &H9FFFF}, {&HA0000, &HAFFFF}, {&HB0000, &HBFFFF}, {&HC0000, &HCFFFF}, {&HD0000, &HDFFFF}}
    Private STM32F4xxFMR(,) As UInt32 = {{&H8000000, &H8003FFF}, {&H8004000, &H8007FFF}, {&H8008000, &H800BFFF}, {&H800C000, &H800FFFF}, {&H8010000, &H801FFFF}, {&H8020000, &H803FFFF}, {&H8040000, &H805FFFF}, {&H8060000, &H807FFFF}, {&H8080000, &H809FFFF}, {&H80A0000, &H80BFFFF}, {&H80C0000, &H80DFFFF}, {&H80E0000, &H80FFFFF}}

    Public Property SetProcessorType As ProcessorName
        Set(value As ProcessorName)
            processorType = value
        End Set
        Get
            Return processorType
        End Get
    End Property
    Public ReadOnly Property GetFlashRegions As Array
        Get
            ' Any type other than ST10F276 yields the STM32F4xx table, and the module's own array
            ' is returned, not a copy.
            If processorType = ProcessorName.ST10F276 Then Return (ST10F276FMR) Else Return (STM32F4xxFMR)
        End Get
    End Property
End Module
