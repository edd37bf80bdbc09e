' Parses Intel hex text into address-keyed byte bundles for flash programming, and rewrites such
' bundles as sorted, boundary-aligned or Intel hex output. LoadIntelHexFileToServiceToolMemory
' checks each line's checksum, merges contiguous data records into bundles through
' AddDataBundleToDataList, flags flash regions for erasure, and decodes extra record types into a
' HexFileInfoClass that is cached per file name. Sort_DataBundle_List or
' Create_Sorted_List_DataBundles fill the shared sortedDict1, and Realign_Hex_Records must run
' after one of them to cut the data into FF-padded lines collected in alignedDataToProgram.
' Reformat_Record_Data and Make_IntelRecord_File split bundles and write them back as Intel hex,
' while LoadHexFile_With_MemoryAccess finds an ECU by its address across all networks and starts a
' memory access read, erase or write session.
Imports RavenVBJ1939Stack

Module LoadHexFile
    ''' <summary>
    ''' Count of default flash regions used when a file defines none; it also serves as a character
    ''' offset in the region record parser, where 17 = 9 + 8.
    ''' </summary>
    Private Const NUM_OF_BANKS = 17
    ''' <summary>
    ''' Bundle type for the sorting, realigning and writing helpers in this module; the load path
    ''' fills HexFileInfoClass.ProgramLineData instead.
    ''' </summary>
    Public Structure ProgramLineData
        Public address As UInt32
        Public length As UInt32
        Public data() As Byte
    End Structure
    ''' <summary>
    ''' Bytes per output line for realignment and for the list writer; each value is a power of two,
    ''' so value - 1 works as an offset mask.
    ''' </summary>
    Public Enum Record_Length
        RECORD_LENGTH16 = 16
        RECORD_LENGTH32 = 32
        RECORD_LENGTH64 = 64
        RECORD_LENGTH128 = 128
        RECORD_LENGTH256 = 256
    End Enum
    ''' <summary>
    ''' Module-level list; the loader declares a local byte array with the same name that hides it
    ''' inside that method.
    ''' </summary>
    Public dataToProgram As New List(Of ProgramLineData)
    ''' <summary>
    ''' Shared between the sort routines, which fill it with 8-digit hex address keys, and
    ''' Realign_Hex_Records, which reads it, so a sort must run first.
    ''' </summary>
    Public sortedDict1 As New SortedDictionary(Of String, String)
    ''' <summary>
    ''' The list that GetProgLineDataByte and SetProgLineDataByte search linearly for an address.
    ''' </summary>
    Public sortedDataToProgram As New List(Of ProgramLineData)
    ''' <summary>
    ''' Receives each full aligned line from SaveAndWrite_Adjusted_Record; within this module it is
    ''' only ever appended to.
    ''' </summary>
    Public alignedDataToProgram As New List(Of ProgramLineData)
    ''' <summary>
    ''' Private and never reassigned in this module, so realignment and the list writer always use
    ''' 16-byte lines.
    ''' </summary>
    Private l_hexRecordLength As Record_Length = Record_Length.RECORD_LENGTH16
    Public currentHexFile As HexFileInfoClass
    ''' <summary>
    ''' Maps a file name to its HexFileInfoClass, so reloading the same name resets and reuses one
    ''' object instead of adding another.
    ''' </summary>
    Private fileTable As New Hashtable
    ''' <summary>
    ''' Returns the text after the last backslash of the most recently loaded name, for example
    ''' "C:\a\b.hex" gives "b.hex".
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            If lFileName.Contains("\") Then
                Return lFileName.Substring(lFileName.LastIndexOf("\") + 1)
            Else
                Return lFileName
            End If
        End Get
    End Property
    Private lFileName As String
    ''' <summary>
    ''' Holds the lines of the last file that loaded without an error; FileLineCount reports their
    ''' number.
    ''' </summary>
    Private hexFile As New List(Of String)
    Private sendBLCommand As Boolean

    Public ReadOnly Property FileLineCount() As Integer
        Get
            If IsNothing(hexFile) Then
                Return 0
            Else
                Return hexFile.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks up only by the exact name string used when the file was loaded, and returns Nothing
    ''' when it is absent.
    ''' </summary>
    Public Function GetHexFileInfoPtr(fileName As String) As RavenVBJ1939Stack.HexFileInfoClass
        If Not IsNothing(fileTable) Then
            If fileTable.ContainsKey(fileName) Then
                Return CType(fileTable(fileName), HexFileInfoClass)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Single pass over the lines: validates each checksum, dispatches on record type, builds
    ''' bundles and checksums, then decodes collected type 10 text or applies default regions.
    ''' Returns Nothing after showing a message on a checksum or type 11 mismatch.
    ''' </summary>
    Public Function LoadIntelHexFileToServiceToolMemory(lHexFile As List(Of String), fileName As String) As RavenVBJ1939Stack.HexFileInfoClass
        Dim retVal As HexFileInfoClass

        If Not IsNothing(fileTable) Then
            ' A repeated name reuses the cached object after Reset, so callers that hold the
            ' earlier result see it change.
            If fileTable.ContainsKey(fileName) Then
                retVal = CType(fileTable(fileName), HexFileInfoClass)
                retVal.Reset()
            Else
                retVal = New HexFileInfoClass
                fileTable.Add(fileName, retVal)
            End If
        Else
            Return Nothing
        End If
        ' The current file and name are set before any parsing, so they still point at this object
        ' even when the parse later returns Nothing.
        currentHexFile = retVal
        lFileName = fileName
        retVal.SendBLCommand = False

        Dim myConfigTable As New Hashtable
        Dim num1 As Integer
        Dim address_high As UInt32 = &H0
        Dim address1 As UInt32, numOfBytes As UInt32
        ' Staging buffer of &H709 bytes for the bundle being built; the flush at &H6F8 bytes keeps
        ' writes inside it.
        Dim dataToProgram(&H708) As Byte
        Dim dataCount As UInt32
        ' False until a data record opens a bundle, and set back to False when a type 1, 2 or 4
        ' record flushes it.
        Dim initialDataRecord As Boolean = False
        ' Address the next data byte must have to stay in the current bundle; it is always
        ' address1 + dataCount.
        Dim nextAddress As UInt32
        Dim sVal1 As String
        Dim fileNum As Integer
        Dim myStr As String = ""
        Dim myVPelaromNmbr As String = ""
        Dim globalProgram As Boolean = False

        Dim row As Integer
        Dim compCS As Integer
        Dim address16bitLow As UInt32
        ' Running ASCII character sum over record types 0 to 5 only; its low byte later keys the
        ' decoding of type 10 text.
        Dim lineByteCount As UInt64 = 0
        retVal.dataChecksum = 0

        Dim recordByteCount As UInt32
        Dim i As Integer
        Dim lEndOfFile As Boolean
        ' Sum of the characters of every line except a type 11 record with address 1; that
        ' record's value must equal the sum built so far.
        Dim endOfFileChkSum As UInt64 = 0
        Dim endOfFileCounter As UInt64 = 0
        For fileNum = 0 To lHexFile.Count - 1
            ' Lines that do not start with ":" still reach the end-of-file sum, because this flag
            ' is cleared only by a type 11 record with address 1.
            lEndOfFile = True
            If lHexFile(fileNum).StartsWith(":") Then
                sVal1 = lHexFile(fileNum).Substring(1, 2)
                ' The first byte of a record is its data byte count, and data hex digits begin at
                ' character 9.
                numOfBytes = CType("&H" & lHexFile(fileNum).Substring(1, 2), UInt32)
                compCS = 0
                ' Sums every byte pair after the colon, the stored checksum included; a valid line
                ' sums to 0 mod 256. For ":00000001FF" the bytes 00 00 00 01 FF sum to &H100,
                ' whose low byte is 0.
                For row = 0 To CType(lHexFile(fileNum).ToCharArray.GetUpperBound(0) / 2 - 1, Integer)
                    compCS += CType("&H" & lHexFile(fileNum).Substring(1 + row * 2, 2), Int32)
                Next
                If CByte(compCS And &HFF) <> 0 Then
                    MsgBox("Incorrect checksum at line " & fileNum + 1 & "!", vbExclamation, "File Error")
                    Return Nothing
                End If
                sVal1 = lHexFile(fileNum).Substring(3, 4)
                address16bitLow = CType("&H" & lHexFile(fileNum).Substring(3, 4), UInt32)
                sVal1 = lHexFile(fileNum).Substring(7, 2)
                ' The record type byte sits at characters 7 and 8; types not listed here are
                ' ignored apart from the checksum and the end-of-file sum.
                Select Case CType("&H" & lHexFile(fileNum).Substring(7, 2), Byte)
                    Case &H0
                        'Intel Hex Record type
                        '   pad byte count
                        '   data
                        '   checksum
                        For Each char1 As Char In lHexFile(fileNum)
                            ' Once the sum comes within &HFF of the UInt64 limit it is folded to
                            ' UInt64.MaxValue minus itself, a small value, so the next add cannot
                            ' overflow.
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next
                        retVal.totalByteCount += numOfBytes
                        ' A data record whose address differs from nextAddress closes the current
                        ' bundle and opens a new one; records that follow on exactly join the same
                        ' bundle.
                        If Not initialDataRecord Then 'starts with new record
                            nextAddress = address_high + address16bitLow
                            address1 = nextAddress
                            dataCount = 0
                            initialDataRecord = True
                        ElseIf nextAddress <> address_high + address16bitLow Then
                            'completes previous record
                            'starts new record
                            AddDataBundleToDataList(dataToProgram, dataCount, address1, retVal.ProgrammingData, retVal.dataChecksum)
                            nextAddress = address_high + address16bitLow
                            address1 = nextAddress
                            dataCount = 0
                        End If

                        If numOfBytes > 0 Then
                            For recordByteCount = 0 To numOfBytes - 1
                                ' Flags the first region that contains each byte's address; with
                                ' no region records read yet, numOfRegions is 0 and nothing is
                                ' flagged here.
                                For num1 = 0 To retVal.Flash.numOfRegions - 1
                                    If nextAddress <= retVal.Flash.regions(num1, 1) And nextAddress >= retVal.Flash.regions(num1, 0) Then
                                        '  flagging the banks for erasure
                                        retVal.Flash.banksToErase(num1) = 1
                                        Exit For
                                    End If
                                Next
                                ' Byte n of the record comes from the two hex digits at character
                                ' 9 + 2n.
                                dataToProgram(dataCount) = CType("&H" & lHexFile(fileNum).Substring(9 + recordByteCount * 2, 2), Byte)
                                dataCount += 1
                                nextAddress = address1 + dataCount
                                ' At &H6F8 bytes the bundle is emitted and a new one starts at the
                                ' very next address, so large contiguous data becomes several
                                ' adjacent bundles.
                                If dataCount >= &H6F8 Then
                                    AddDataBundleToDataList(dataToProgram, dataCount, address1, retVal.ProgrammingData, retVal.dataChecksum)
                                    address1 = nextAddress
                                    dataCount = 0
                                End If
                            Next
                        End If

                    Case &H1
                        'EOF record
                        For Each char1 As Char In lHexFile(fileNum)
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next
                        ' Flushes the open bundle so its bytes are not lost at the end-of-file
                        ' record.
                        If initialDataRecord And dataCount > 0 Then
                            initialDataRecord = False

                            AddDataBundleToDataList(dataToProgram, dataCount, address1, retVal.ProgrammingData, retVal.dataChecksum)
                        End If

                    Case &H2
                        For Each char1 As Char In lHexFile(fileNum)
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next
                        ' A new segment base changes every following address, so the open bundle
                        ' is closed before address_high is replaced.
                        If initialDataRecord And dataCount > 0 Then
                            initialDataRecord = False

                            AddDataBundleToDataList(dataToProgram, dataCount, address1, retVal.ProgrammingData, retVal.dataChecksum)
                        End If
                        ' A type 2 segment value times 16 is the base address. For example, segment
                        ' &H1000 gives base &H10000, and segment &H0123 gives base &H1230.
                        address_high = (CType("&H" & lHexFile(fileNum).Substring(9, 4), UInt32) << 4)

                    Case &H3
                        For Each char1 As Char In lHexFile(fileNum)
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next

                    Case &H4

                        For Each char1 As Char In lHexFile(fileNum)
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next
                        If initialDataRecord And dataCount > 0 Then
                            initialDataRecord = False

                            AddDataBundleToDataList(dataToProgram, dataCount, address1, retVal.ProgrammingData, retVal.dataChecksum)
                        End If
                        ' Extended linear address: the four data digits become the upper 16 bits,
                        ' for example "0008" gives a base of &H80000.
                        address_high = CType("&H" & lHexFile(fileNum).Substring(9, 4), UInt32) << 16
                    Case &H5
                        For Each char1 As Char In lHexFile(fileNum)
                            If lineByteCount > UInt64.MaxValue - &HFF Then
                                lineByteCount = UInt64.MaxValue - lineByteCount
                            End If
                            lineByteCount += Asc(char1)
                        Next

                    ' Type 10 data digits are appended undecoded, in file order across all such
                    ' records, and are decoded after the loop.
                    Case 10
                        For i = 0 To numOfBytes - 1
                            myVPelaromNmbr += lHexFile(fileNum).Substring(9 + i * 2, 2)
                        Next
                        Console.WriteLine(myVPelaromNmbr)

                    Case 11
                        ' Only a type 11 record with address 1 is checked; it is left out of the
                        ' sum it is compared against.
                        If address16bitLow = 1 Then
                            lEndOfFile = False
                            ' Reads all numOfBytes data bytes as one big-endian hexadecimal
                            ' number.
                            endOfFileCounter = CType("&H" & lHexFile(fileNum).Substring(9, numOfBytes * 2), UInt64)

                            If endOfFileCounter <> endOfFileChkSum Then
                                MsgBox("Invalid Hex File!")
                                Return Nothing
                            End If
                        End If
                    ' Each data byte is turned into a character and appended; the resulting text
                    ' becomes softwareVersion.
                    Case 12
                        For i = 0 To numOfBytes - 1
                            myStr += Chr(CType("&H" & lHexFile(fileNum).Substring(9 + i * 2, 2), Integer))
                        Next
                        Console.WriteLine(myStr)

                    Case 13
                        ' Any nonzero first data byte sets globalProgram to True.
                        globalProgram = CType("&H" & lHexFile(fileNum).Substring(9, 2), Boolean)

                    ' Region record: the address field is the region index, and the data holds an
                    ' 8-digit start address followed by an 8-digit end address.
                    Case &H10
                        With retVal.Flash
                            ' For example, an address field of 0003 fills regions(3, ...) and
                            ' leaves numOfRegions at 4.
                            .numOfRegions = CType("&H" & lHexFile(fileNum).Substring(3, 4), Integer)

                            sVal1 = "&h" & lHexFile(fileNum).Substring(9, 8)
                            .regions(.numOfRegions, 0) = CType(sVal1, Integer)

                            sVal1 = "&h" & lHexFile(fileNum).Substring(NUM_OF_BANKS, 8)
                            .regions(.numOfRegions, 1) = CType(sVal1, Integer)
                            .numOfRegions += 1
                            ' ReDim without Preserve and the loop below clear every erase flag, so
                            ' region records must come before data records for the flags from line
                            ' data to survive.
                            ReDim .banksToErase(.numOfRegions - 1)
                            For num1 = 0 To .numOfRegions - 1
                                .banksToErase(num1) = 0
                            Next
                        End With
                End Select
            End If
            ' Adds the raw characters of this line to the end-of-file sum, including lines without
            ' a leading colon.
            If lEndOfFile Then
                For Each char1 As Char In lHexFile(fileNum)
                    If endOfFileChkSum > UInt64.MaxValue - &HFF Then
                        endOfFileChkSum = UInt64.MaxValue - endOfFileChkSum
                    End If
                    endOfFileChkSum += Asc(char1)
                Next
            End If
        Next
        ' Type 10 text turns into the configuration table; without it, the default region set may
        ' apply instead.
        If myVPelaromNmbr.Length > 0 Then
            ' The key starts at the low byte of the character sum and grows by one for each
            ' decoded byte.
            Dim compCS2 As Integer = lineByteCount And (&HFF)
            num1 = 0
            Dim compCS3(CType(myVPelaromNmbr.Length / 2 - 1, Integer)) As Char
            For row = 0 To CType(myVPelaromNmbr.Length / 2 - 1, Integer)
                ' Subtracts the key from each byte mod 256: with key &H10, pair "41" gives &H31,
                ' pair "05" gives &H5 - &H10 + &H100 = &HF5, and the next byte uses key &H11.
                compCS3(num1) = Chr(CInt(CType("&h" & myVPelaromNmbr.Substring(num1 * 2, 2), Double) - compCS2 + &H100) And &HFF)
                num1 += 1
                compCS2 += 1
            Next
            myVPelaromNmbr = ""
            ' Inserting each character at position 0 reverses the decoded order.
            For row = 0 To compCS3.GetUpperBound(0)
                myVPelaromNmbr = myVPelaromNmbr.Insert(0, compCS3(row))
            Next
            Console.WriteLine(myVPelaromNmbr)
            ' Entries are separated by "*" and fields by ","; the first field is the key and the
            ' other fields, rejoined with commas, are the value, so "A,1,2" gives key "A" with
            ' value "1,2".
            Dim lineArray() As String = myVPelaromNmbr.Split("*")

            For Each arr As String In lineArray
                Dim subArr() As String = arr.Split(",")
                ' Entries without a comma are skipped; Hashtable.Add throws on a repeated key.
                If subArr.GetUpperBound(0) > 0 Then
                    myVPelaromNmbr = subArr(1)
                    ' for loop starts at first byte of data for each command
                    For num1 = 2 To subArr.GetUpperBound(0)
                        myVPelaromNmbr &= "," & subArr(num1)
                    Next
                    myConfigTable.Add(subArr(0), myVPelaromNmbr)
                End If
            Next

            ' SendBLCommand is True only when type 10 data was found.
            retVal.SendBLCommand = True
        Else
            ' The 17 default ST10F276 regions apply only when the file has no type 10
            ' configuration and no region records. They are known only now, so each bank that
            ' holds loaded data is flagged for erasure here.
            If retVal.Flash.numOfRegions = 0 Then
                With retVal.Flash
                    .numOfRegions = NUM_OF_BANKS
                    FlashDef.SetProcessorType = FlashDef.ProcessorName.ST10F276
                    .regions = FlashDef.GetFlashRegions()

                    ReDim .banksToErase(.numOfRegions - 1)
                    For num1 = 0 To .numOfRegions - 1
                        .banksToErase(num1) = 0
                        For Each block As HexFileInfoClass.ProgramLineData In retVal.ProgrammingData
                            ' A bundle flags a region when their ranges overlap at all, for
                            ' example a bundle at &H0FF0 of length &H20 flags a region starting at
                            ' &H1000.
                            If block.address <= .regions(num1, 1) And block.address + block.length - 1 >= .regions(num1, 0) Then
                                .banksToErase(num1) = 1
                            End If
                        Next
                    Next
                End With
            End If
        End If
        ' Kept only on success, so FileLineCount reflects the last file that loaded without an
        ' error.
        hexFile = lHexFile
        retVal.globalProgram = globalProgram
        retVal.softwareVersion = myStr
        retVal.configStringToDataTable = myConfigTable
        Return retVal
    End Function
    ''' <summary>
    ''' Copies the first dataLength staged bytes into a new bundle and folds them into a checksum of
    ''' 32-bit little-endian words summed mod 2^32; a zero length adds nothing.
    ''' </summary>
    Private Sub AddDataBundleToDataList(ByRef newData() As Byte, dataLength As UInt32, address As UInt32, ByRef dataList As List(Of HexFileInfoClass.ProgramLineData), ByRef lDataChecksum As UInt64)
        Dim data1 As HexFileInfoClass.ProgramLineData
        Dim lNum As Integer
        Dim lData64 As UInt64

        data1.length = dataLength
        data1.address = address

        If data1.length > 0 Then
            ReDim data1.data(dataLength - 1)

            lNum = 0
            lData64 = 0
            For dataLength = 0 To data1.length - 1
                data1.data(dataLength) = newData(dataLength)
                ' Byte k of each 4-byte group is shifted left by 8k, so bytes 01 02 03 04 form
                ' &H04030201.
                lData64 = lData64 Or (CULng(newData(dataLength)) << (lNum * 8))
                lNum += 1
                If lNum >= 4 Then
                    lDataChecksum += lData64

                    lDataChecksum = lDataChecksum And &HFFFFFFFFUL
                    lData64 = &H0
                    lNum = 0
                End If
            Next
            ' Adds any last partial word with its missing high bytes as zero; for 5 bytes 01..05
            ' the total is &H04030201 + &H05. When the length is a multiple of 4 this adds 0.
            lDataChecksum += lData64
            lDataChecksum = lDataChecksum And &HFFFFFFFFUL
            dataList.Add(data1)
        End If
    End Sub

    ''' <summary>
    ''' Returns the file size in bytes, or 0 when the dialog is cancelled or the named file is
    ''' missing, in which case fileNm is set to "".
    ''' </summary>
    Public Function SelectAndLoadHexFileToList(ByRef fileNm As String, ByRef myList As List(Of String)) As UInt32
        'choose hex file
        'open file
        'read all text to list

        Dim dlgResult As Windows.Forms.DialogResult
        Dim fName As String
        Dim fInfo As System.IO.FileInfo
        Dim fSize As UInt32 = 0


        ' An empty name opens a file dialog; any other name is read directly.
        If fileNm = "" Then
            Dim myOp As New OpenFileDialog
            With myOp
                .Filter = "Hex Files(*.hex;.*H86)|*.hex;*.H86|txt files(*.txt)|*.txt|All files(*.*)|*.*"
            End With
            dlgResult = myOp.ShowDialog()
            ' myList is cleared only when a file will actually be read, so a cancel keeps its old
            ' contents.
            If dlgResult = DialogResult.OK Then
                myList.Clear()
                fName = myOp.FileName
                fInfo = My.Computer.FileSystem.GetFileInfo(fName)
                fSize = fInfo.Length

                ReadFileIntoList(fName, myList)

                fileNm = fName
            Else
                fileNm = ""
                fSize = 0
            End If
        Else
            If System.IO.File.Exists(fileNm) Then
                fInfo = My.Computer.FileSystem.GetFileInfo(fileNm)
                fSize = fInfo.Length
                myList.Clear()
                ReadFileIntoList(fileNm, myList)
            Else
                fileNm = ""
                fSize = 0
            End If

        End If
        Return fSize
    End Function

    ''' <summary>
    ''' Appends lines without clearing strList first; a missing file adds nothing.
    ''' </summary>
    Public Sub ReadFileIntoList(fileNm1 As String, ByRef strList As List(Of String))
        Dim strStream As System.IO.StreamReader
        If System.IO.File.Exists(fileNm1) Then
            strStream = System.IO.File.OpenText(fileNm1)

            While strStream.EndOfStream = False
                strList.Add(strStream.ReadLine())
            End While
            strStream.Close()

        End If
    End Sub

    ''' <summary>
    ''' Sorts bundles by address through sortedDict1 and rebuilds them into sortedStrList. Returns
    ''' "FAIL" once more than 100 duplicate addresses are found, and "SUCCESS" otherwise.
    ''' </summary>
    Public Function Sort_DataBundle_List(ByRef strList As List(Of ProgramLineData), ByRef sortedStrList As List(Of ProgramLineData)) As String
        '  create sorted dictionary from strList
        '  should have dictionary filled with key as address, values as data and length
        Dim myReply As MsgBoxResult
        Dim lindx, i, j As Integer
        Dim vals() As String
        Dim valString As String
        Dim lenString As String
        Dim addressString As String
        Dim lDuplicateCount As Integer
        sortedDict1.Clear()
        ' The reply is always Yes, so the sorting branch always runs.
        myReply = MsgBoxResult.Yes
        Dim lProgData As ProgramLineData
        If myReply = MsgBoxResult.Yes Then
            lDuplicateCount = 0
            For i = 0 To strList.Count - 1
                valString = ""
                lenString = ""
                addressString = ""
                For j = 0 To strList(i).length - 1
                    lenString = Hex(strList(i).data(j))
                    While lenString.Length < 2
                        lenString = "0" & lenString
                    End While
                    valString &= (lenString & " ")
                Next
                ' Zero-padding the address to 8 hex digits makes the string key order match
                ' numeric address order.
                addressString = Hex(strList(i).address)
                While addressString.Length < 8
                    addressString = "0" & addressString
                End While
                ' Length is right-aligned to 4 characters, so a value reads like "  16  01 02 ...
                ' ".
                lenString = CType(strList(i).length, String)
                While lenString.Length < 4
                    lenString = " " & lenString
                End While
                ' add key-value pair to dictionary
                ' if Key already exists, error
                '   add character to make key unique so that data will not be lost
                Console.WriteLine(addressString & "  " & lenString)
                Try
                    sortedDict1.Add(addressString, lenString & "  " & valString)
                Catch argEx As ArgumentException

                    ' A repeated address keeps its data under a suffixed key such as
                    ' "00001000_WARN0", which sorts just after the plain key.
                    sortedDict1.Add(addressString & "_WARN" & lDuplicateCount, lenString & "  " & valString)
                    lDuplicateCount += 1
                    If lDuplicateCount > 100 Then
                        MsgBox("Too many duplicate dictionary Keys: " & addressString, vbOKOnly, "WARNING")
                        Exit For
                    End If

                End Try

            Next
            ' when complete, sortedDict1 contains Key: addresss
            '  sortedDict1 contains value: dataLength data
            Try
                ' Rebuild parses the address from the first 8 key characters, so suffixed
                ' duplicates come back with the same address as the original.
                sortedStrList.Clear()
                For Each kvp1 In sortedDict1
                    lProgData = New ProgramLineData
                    lProgData.address = CType("&H" & kvp1.Key.Substring(0, 8), UInteger)
                    vals = Split(kvp1.Value, " ")
                    j = 0
                    lindx = 0
                    For i = 0 To vals.Length - 1
                        If vals(i) <> "" Then
                            If lindx = 0 Then
                                ' The first nonempty token is the byte count; every later nonempty
                                ' token fills the data array in order.
                                lProgData.length = CType(vals(i), UInteger)  ' data byte count
                                ReDim lProgData.data(lProgData.length - 1) ' create data array for this bundle
                                lindx = 1     'next index value are bytes to program
                            Else
                                lProgData.data(j) = CType("&H" & vals(i), Byte)
                                j += 1
                            End If
                        End If
                    Next
                    sortedStrList.Add(lProgData)
                Next
            Catch myEx As Exception
                Console.WriteLine("Too many duplicate addresses...ranges overlap.")
            End Try

        End If
        ' Entries added before the limit was reached stay in sortedDict1 and sortedStrList even
        ' when "FAIL" is returned.
        If lDuplicateCount > 100 Then
            Return "FAIL"
        End If
        Return "SUCCESS"
    End Function
    ''' <summary>
    ''' Fills sortedDict1 with the same keys and values as Sort_DataBundle_List without rebuilding a
    ''' list, as input for Realign_Hex_Records.
    ''' </summary>
    Public Sub Create_Sorted_List_DataBundles(ByRef strList As List(Of ProgramLineData))
        Dim lNum1, i As Integer
        Dim valString As String
        Dim lenString As String
        Dim addressString As String
        Dim lDuplicateCount As Integer
        sortedDict1.Clear()

        lDuplicateCount = 0
        For lNum1 = 0 To strList.Count - 1
            valString = ""
            lenString = ""
            addressString = ""
            For i = 0 To strList(lNum1).length - 1
                lenString = Hex(strList(lNum1).data(i))
                While lenString.Length < 2
                    lenString = "0" & lenString
                End While
                valString &= (lenString & " ")
            Next
            addressString = Hex(strList(lNum1).address)
            While addressString.Length < 8
                addressString = "0" & addressString
            End While
            lenString = CType(strList(lNum1).length, String)
            While lenString.Length < 4
                lenString = " " & lenString
            End While
            ' add key-value pair to dictionary
            ' if Key already exists, error
            '   add character to make key unique so that data will not be lost

            Try
                sortedDict1.Add(addressString, lenString & "  " & valString)
            Catch argEx As ArgumentException

                sortedDict1.Add(addressString & "_WARN" & lDuplicateCount, lenString & "  " & valString)
                lDuplicateCount += 1
                If lDuplicateCount > 100 Then
                    MsgBox("Too many duplicate dictionary Keys: " & addressString, vbOKOnly, "WARNING")
                    Exit For
                End If

            End Try

        Next
        ' when complete, sortedDict1 contains Key: addresss
        '  sortedDict1 contains value: dataLength data

    End Sub

    ''' <summary>
    ''' Removes every bundle whose data is all &amp;HFF or empty, keeping order; the list object
    ''' itself is refilled, and the return value is always 0.
    ''' </summary>
    Public Function Strip_Fill_Records(ByRef strList As List(Of ProgramLineData)) As Integer
        Strip_Fill_Records = 0

        Dim c1, r1 As Integer
        Dim strList2 As New List(Of ProgramLineData)

        For r1 = 0 To strList.Count - 1
            ' One byte other than &HFF is enough to keep the whole bundle.
            For c1 = 0 To strList(r1).data.Length - 1
                If strList(r1).data(c1) <> &HFF Then
                    strList2.Add(strList(r1))
                    Exit For
                End If
            Next
        Next
        ' Clearing and refilling keeps the caller's list reference in place.
        strList.Clear()
        For r1 = 0 To strList2.Count - 1
            strList.Add(strList2(r1))
        Next

    End Function

    ''' <summary>
    ''' Writes each key, five spaces, then the trimmed length and data text, in sorted key order.
    ''' </summary>
    Public Sub WriteListToFile(fileNm1 As String, ByRef strDict As SortedDictionary(Of String, String))
        Dim lStrm As System.IO.StreamWriter
        Dim myReply As MsgBoxResult = MsgBoxResult.Yes

        If System.IO.File.Exists(fileNm1) Then
            myReply = MsgBox("File: " & fileNm1 & "exists" & vbCrLf & "Overwrite?", vbYesNoCancel, "Verify Write Operation")
        End If

        ' An existing file is overwritten only after a Yes; No or Cancel writes nothing.
        If myReply = MsgBoxResult.Yes Then
            lStrm = System.IO.File.CreateText(fileNm1)
            For Each strng As KeyValuePair(Of String, String) In strDict
                lStrm.WriteLine("{0}     {1}", strng.Key, Trim(strng.Value))
            Next

            lStrm.Flush()
            lStrm.Close()
        End If

    End Sub

    ''' <summary>
    ''' Writes one line per bundle with the 8-digit address, the stored length and exactly
    ''' l_hexRecordLength bytes.
    ''' </summary>
    Public Sub WriteListToFile(fileNm1 As String, ByRef strList As List(Of ProgramLineData))
        Dim lStrm As System.IO.StreamWriter
        Dim lStr2 As String
        Dim myReply As MsgBoxResult = MsgBoxResult.Yes
        Dim recLine, recValue As Integer
        Dim recString, datString As String

        If System.IO.File.Exists(fileNm1) Then
            myReply = MsgBox("File: " & fileNm1 & "exists" & vbCrLf & "Overwrite?", vbYesNoCancel, "Verify Write Operation")
        End If

        If myReply = MsgBoxResult.Yes Then
            lStrm = System.IO.File.CreateText(fileNm1)

            For recLine = 0 To strList.Count - 1
                recString = Hex(strList(recLine).address)
                While recString.Length < 8
                    recString = "0" & recString
                End While
                datString = ""
                ' Always reads 16 data entries whatever the stored length, so each bundle needs at
                ' least 16 entries, as aligned records have.
                For recValue = 0 To l_hexRecordLength - 1
                    lStr2 = Hex(strList(recLine).data(recValue))
                    While lStr2.Length < 2
                        lStr2 = "0" & lStr2
                    End While
                    datString &= lStr2 & " "
                Next
                datString = Trim(datString)
                lStrm.WriteLine("{0}     {1}  {2}", recString, strList(recLine).length, datString)
            Next

            lStrm.Flush()
            lStrm.Close()
        End If

    End Sub

    ''' <summary>
    ''' Walks sortedDict1 in address order and cuts the bytes into full lines that start on
    ''' addrBoundary, filling leading gaps, gaps between entries and the tail with FF; each finished
    ''' line goes through SaveAndWrite_Adjusted_Record into alignedDataToProgram.
    ''' </summary>
    Public Sub Realign_Hex_Records(outDir As String, indx As Integer)
        '  sortedDict1 is filled, sorted, ready to be realigned
        '    first instruction.address = aligned on line-length boundary
        '    a gap between the written-back address and the next instruction.address
        '       is filled with &hFF
        '  when a line is complete, it is saved and the next line is started
        Dim outputStr, kvpKey As String
        Dim firstAddress, linMod, numOfAddresses As UInt32
        Dim subStr() As String
        Dim firstIter As Integer = 0
        Dim recLength As UInt32 = 0
        Dim recSize As Integer
        Dim dataCount As Integer
        Dim byteIndx As Integer = 0
        Dim writeBack As UInt32 = 0

        Dim i, numOfInstBytes As Integer
        Dim addrBoundary As Integer = 0

        ' Sets addrBoundary to the line length in bytes.
        Select Case l_hexRecordLength
            Case Record_Length.RECORD_LENGTH16
                numOfInstBytes = 4 '  2^4 = 16, line address boundary
                addrBoundary = 16
                recSize = addrBoundary
            Case Record_Length.RECORD_LENGTH32
                numOfInstBytes = 5 '  2^5 = 32, line address boundary
                addrBoundary = 32
                recSize = addrBoundary
            Case Record_Length.RECORD_LENGTH64
                numOfInstBytes = 6 '  2^6 = 64, line address boundary
                addrBoundary = 64
                recSize = addrBoundary
            Case Record_Length.RECORD_LENGTH128
                numOfInstBytes = 7 '  2^7 = 128, line address boundary
                addrBoundary = 128
                recSize = addrBoundary
            Case Record_Length.RECORD_LENGTH256
                numOfInstBytes = 8 '  2^8 = 256, line address boundary
                addrBoundary = 256
                recSize = addrBoundary

        End Select

        numOfAddresses = 0
        firstAddress = 0
        writeBack = 0
        outputStr = ""

        ' writeBack is the next address to emit and is 0 before the first entry; an entry that
        ' starts below writeBack, such as a duplicate or an overlap, matches no branch and is
        ' skipped.
        For Each kvp1 As KeyValuePair(Of String, String) In sortedDict1
            kvpKey = kvp1.Key
            ' Rebuilds the address from the first 8 key characters, so a "_WARN" suffix is
            ' ignored.
            firstAddress =
                    ((CType("&H" & kvpKey.Substring(0, 2), UInteger) << 24) +
                     (CType("&H" & kvpKey.Substring(2, 2), UInteger) << 16) +
                     (CType("&H" & kvpKey.Substring(4, 2), UInteger) << 8) +
                     (CType("&H" & kvpKey.Substring(6, 2), UInteger)))
            subStr = Split(kvp1.Value)
            ' The value splits into leading empty entries (none for a four-digit length), then the
            ' length, then one more empty entry. For example, "  16  01 02" gives "", "", "16", "",
            ' "01", "02", so i stops at 2 and the data starts at 4.
            i = 0
            While subStr(i) = ""
                i += 1
            End While
            dataCount = CType(subStr(i), Integer)

            i += 2
            ' Offset inside the line; with a boundary of 16, address &H1003 gives linMod 3.
            linMod = firstAddress And (addrBoundary - 1)


            ' An aligned first entry only opens the line header here; its bytes are appended by
            ' the writeBack = firstAddress branch below.
            If (writeBack = 0) And (linMod = 0) Then
                writeBack = firstAddress
                outputStr = Hex(firstAddress)
                While outputStr.Length < 8
                    outputStr = "0" & outputStr
                End While
                outputStr &= " "
            End If

            ' An unaligned first entry starts its line at the rounded-down address and pads with
            ' FF: &H1003 gives a line at &H1000 with FF FF FF before the data.
            If (linMod <> 0) And (writeBack = 0) Then
                numOfAddresses = firstAddress - linMod
                writeBack = numOfAddresses
                '  initial instruction is not aligned
                outputStr = Hex(numOfAddresses)
                While outputStr.Length < 8
                    outputStr = "0" & outputStr
                End While
                outputStr &= " "
                For byteIndx = 0 To linMod - 1
                    outputStr &= "FF "
                    writeBack += 1
                    recLength += 1
                    ' A full line is saved and a new header is started at writeBack, which is
                    ' already aligned at that point.
                    If recLength >= addrBoundary Then
                        SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
                        outputStr = Hex(writeBack)
                        While outputStr.Length < 8
                            outputStr = "0" & outputStr
                        End While
                        outputStr &= " "
                        recLength = 0
                    End If
                Next

                For byteIndx = 0 To dataCount - 1
                    outputStr = outputStr & subStr(byteIndx + i) & " "
                    writeBack += 1
                    recLength += 1
                    If recLength >= addrBoundary Then
                        SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
                        outputStr = Hex(writeBack)
                        While outputStr.Length < 8
                            outputStr = "0" & outputStr
                        End While
                        outputStr &= " "
                        recLength = 0
                    End If
                Next

            ElseIf writeBack = firstAddress Then
                '  first or successive record, append value
                For byteIndx = 0 To dataCount - 1
                    ' Contiguous data goes straight into the current line.
                    outputStr = outputStr & subStr(byteIndx + i) & " "
                    writeBack += 1
                    recLength += 1
                    If recLength >= addrBoundary Then
                        SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
                        outputStr = Hex(writeBack)
                        While outputStr.Length < 8
                            outputStr = "0" & outputStr
                        End While
                        outputStr &= " "
                        recLength = 0
                    End If
                Next
            ElseIf (writeBack <> 0) And (writeBack < firstAddress) Then
                '  gap before the next record, filled with &hFF
                For byteIndx = 1 To firstAddress - writeBack
                    ' Fills the gap with FF: writeBack &H1005 and next entry &H1008 add three FF
                    ' bytes, so bytes keep their exact addresses.
                    outputStr &= "FF "
                    writeBack += 1
                    recLength += 1
                    If recLength >= addrBoundary Then
                        SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
                        outputStr = Hex(writeBack)
                        While outputStr.Length < 8
                            outputStr = "0" & outputStr
                        End While
                        outputStr &= " "
                        recLength = 0
                    End If
                Next

                ' After the fill, writeBack equals the entry's address and its bytes follow.
                For byteIndx = 0 To dataCount - 1
                    outputStr = outputStr & subStr(byteIndx + i) & " "
                    writeBack += 1
                    recLength += 1
                    If recLength >= addrBoundary Then
                        SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
                        outputStr = Hex(writeBack)
                        While outputStr.Length < 8
                            outputStr = "0" & outputStr
                        End While
                        outputStr &= " "
                        recLength = 0
                    End If
                Next

            End If
        Next

        ' Pads the last partial line with FF to a full line so every saved line has addrBoundary
        ' bytes.
        If recLength > 0 Then
            While recLength < addrBoundary
                outputStr &= "FF "
                recLength += 1
            End While
            SaveAndWrite_Adjusted_Record(outDir, Trim(outputStr), addrBoundary)
        End If

    End Sub
    ''' <summary>
    ''' Parses one "AAAAAAAA b0 b1 ..." line into a bundle whose length is recOffset, and appends it
    ''' to alignedDataToProgram.
    ''' </summary>
    Private Sub SaveAndWrite_Adjusted_Record(outDir As String, outStr1 As String, recOffset As Integer)
        Dim nData As Integer

        Dim instruction As ProgramLineData

        outStr1 = Trim(outStr1)
        instruction = New ProgramLineData
        instruction.length = recOffset
        ' ReDim takes an upper bound, so the array holds recOffset + 1 entries and the last one
        ' stays 0.
        ReDim instruction.data(recOffset)
        Dim subStr() As String
        subStr = Split(outStr1)
        instruction.address = CType("&H" & subStr(0), UInteger)

        For nData = 0 To subStr.Length - 2
            instruction.data(nData) = CType("&H" & subStr(nData + 1), Byte)

        Next
        ' Lines arrive in address order, so alignedDataToProgram stays sorted as long as
        ' sortedDict1 was sorted.
        alignedDataToProgram.Add(instruction)
    End Sub

    ''' <summary>
    ''' Returns the data byte at addr from the first bundle whose range covers it, as 0 to 255, or
    ''' -1 when no bundle covers it.
    ''' </summary>
    Public Function GetProgLineDataByte(addr As UInt32) As Integer
        '  search all lines for address
        '  if addres >= line.address
        '    and address < line.address+num_of_line_bytes
        '      return data_byte(address-line.address)
        '  fail code is -1
        Dim i As Integer

        For i = 0 To sortedDataToProgram.Count - 1
            If ((sortedDataToProgram(i).address <= addr) And
                ((sortedDataToProgram(i).address + sortedDataToProgram(i).length - 1) >= addr)) Then
                Return sortedDataToProgram(i).data(addr - sortedDataToProgram(i).address)
            End If
        Next

        Return -1
    End Function
    ''' <summary>
    ''' Writes into every bundle that covers addr, not only the first, and returns "OK" when at
    ''' least one matched.
    ''' </summary>
    Public Function SetProgLineDataByte(addr As UInt32, dataValue As Byte) As String
        '  search all lines for address
        '  if addres >= line.address
        '    and address < line.address+num_of_line_bytes
        '      set data_byte(address-line.address)
        '  fail code is "FAIL"
        Dim i As Integer
        Dim retVal As String = "FAIL"

        For i = 0 To sortedDataToProgram.Count - 1
            If ((sortedDataToProgram(i).address <= addr) And
                ((sortedDataToProgram(i).address + sortedDataToProgram(i).length - 1) >= addr)) Then
                ' The indexer returns a copy of the structure, but the copy shares its data array,
                ' so the byte lands in the list's bundle.
                sortedDataToProgram(i).data(addr - sortedDataToProgram(i).address) = dataValue
                retVal = "OK"
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Splits each bundle into consecutive records of at most dataSize bytes, in input order, with
    ''' addresses advancing by each record's length.
    ''' </summary>
    Public Function Reformat_Record_Data(record As List(Of ProgramLineData), dataSize As Integer) As List(Of ProgramLineData)
        '  create number of intel records of the requested size
        '  modify record dataset to reflect that number of records of the requested size
        Dim i As Integer
        Dim intelRecords As New List(Of ProgramLineData)
        Dim intelRecord As New ProgramLineData

        Dim nuAddress, rec_length As UInt32
        For Each rec As ProgramLineData In record
            nuAddress = rec.address
            rec_length = rec.length
            ' For example, 40 bytes at &H2000 with dataSize 16 give ceil(2.5) = 3 records: 16 at
            ' &H2000, 16 at &H2010 and 8 at &H2020.
            For i = 0 To CUInt(Math.Ceiling(rec.length / dataSize)) - 1
                intelRecord.length = Math.Min(dataSize, rec_length)
                intelRecord.address = nuAddress
                ' A new array per record keeps the records added earlier separate, even though one
                ' structure variable is reused; each array has length + 1 entries.
                ReDim intelRecord.data(intelRecord.length)

                Buffer.BlockCopy(rec.data, i * dataSize, intelRecord.data, 0, intelRecord.length)

                nuAddress += intelRecord.length
                intelRecords.Add(intelRecord)
                ' The remaining count drops only while it exceeds dataSize, so Math.Min yields the
                ' short tail on the last chunk.
                If rec_length > dataSize Then
                    rec_length -= dataSize
                End If

            Next

        Next
        Return intelRecords
    End Function

    ''' <summary>
    ''' Writes bundles as Intel hex: a type 04 record whenever the upper 16 address bits change, one
    ''' data record per bundle, and an end-of-file record when endOfFile is True.
    ''' </summary>
    Public Sub Make_IntelRecord_File(fileNm As String, myStrList As List(Of ProgramLineData), Optional append As Boolean = False, Optional endOfFile As Boolean = True)
        Dim addressWord As String
        Dim programLine As ProgramLineData
        Dim i As Integer
        Dim highAddress As UInt32
        Dim lowAddress As UInt32
        Dim logAddress As Integer

        Dim u8Coder As System.Text.UTF8Encoding = New System.Text.UTF8Encoding(True)
        Dim lStream As System.IO.StreamWriter
        Dim outLine As String = ""
        Dim checkSumString As String
        Dim extSegAddr As String = "0000"
        Dim startOfFile As Integer = 0
        addressWord = ""

        ' A Nothing list always recreates the file, leaving it empty even when append is
        ' requested.
        If Not append Or IsNothing(myStrList) Then
            lStream = System.IO.File.CreateText(fileNm)
        Else
            lStream = System.IO.File.AppendText(fileNm)
        End If
        ' logAddress starts at -1, which never equals the upper address bits, so the first bundle
        ' always emits a type 04 record.
        If Not IsNothing(myStrList) Then
            logAddress = -1
            For Each programLine In myStrList
                ' Address &H00081234 splits into high &H0008 for the type 04 record and low &H1234
                ' for the data record.
                highAddress = (programLine.address >> 16) And &HFFFF
                lowAddress = (programLine.address) And &HFFFF
                addressWord = Hex(highAddress)
                While addressWord.Length < 4
                    addressWord = "0" & addressWord
                End While
                If logAddress <> highAddress Then
                    outLine = ":02000004" & addressWord
                    checkSumString = Get_IntelRecord_CheckSum_For_String(outLine)
                    outLine &= checkSumString
                    lStream.WriteLine(outLine)
                    logAddress = highAddress
                End If

                ' The record starts with a two-digit byte count, then the 4-digit low address and
                ' type 00.
                addressWord = Hex(programLine.length)
                While addressWord.Length < 2
                    addressWord = "0" & addressWord
                End While
                outLine = ":" & addressWord
                addressWord = Hex(lowAddress)
                While addressWord.Length < 4
                    addressWord = "0" & addressWord
                End While
                outLine &= addressWord
                outLine &= "00"
                For i = 0 To programLine.length - 1
                    addressWord = Hex(programLine.data(i))
                    While addressWord.Length < 2
                        addressWord = "0" & addressWord
                    End While
                    outLine &= addressWord
                Next

                checkSumString = Get_IntelRecord_CheckSum_For_String(outLine)
                outLine &= checkSumString
                lStream.WriteLine(outLine)
            Next
            ' Leaving the end record off lets a later call with append continue the same file.
            If endOfFile Then
                outLine = ":00000001FF"
                lStream.WriteLine(outLine)
            End If
        End If
        lStream.Flush()
        lStream.Close()
    End Sub

    ''' <summary>
    ''' Computes the Intel hex checksum over the count, both address bytes, the type and the data
    ''' bytes of a line that does not yet hold its checksum, and returns it as two hex digits.
    ''' </summary>
    Private Function Get_IntelRecord_CheckSum_For_String(inputString As String) As String

        '01234567  indexer
        ':0400000      start code ':'  , address_high
        '   107B       address_low, number of databytes
        '     00
        '    07 xx xx xx xx xx xx xx     data bytes
        '      checksum xx
        Dim i As Integer, j As Integer
        Dim numOfBytes As Integer = CType("&H" & inputString.Substring(1, 2), Integer)
        Dim address_high As Integer = CType("&H" & inputString.Substring(3, 2), Integer)
        Dim address_low As Integer = CType("&H" & inputString.Substring(5, 2), Integer)
        Dim recType As Integer = CType("&H" & inputString.Substring(7, 2), Integer)
        Dim dataByte As Integer

        j = 0
        j += numOfBytes
        j += address_high
        j += address_low
        j += recType

        ' Data pairs start at character 9, since 7 + 1 * 2 = 9.
        For i = 1 To numOfBytes
            dataByte = CType("&H" & inputString.Substring(7 + i * 2, 2), Integer)
            j += dataByte
        Next
        If j > &HFF Then
            j = j Mod &H100
        End If
        ' Two's complement of the low byte: for ":020000040001" the sum is 7, and Not 7 + 1 masked
        ' with &HFF gives &HF9.
        j = Not j
        j += 1
        j = j And &HFF
        Get_IntelRecord_CheckSum_For_String = Hex(j).PadLeft(2, "0")
    End Function

    ''' <summary>
    ''' Resolves the target ECU by its address across all networks, builds a memory access request
    ''' from text arguments that may carry a "0x" prefix, and starts a read, erase or write session.
    ''' </summary>
    Public Sub LoadHexFile_With_MemoryAccess(targetAddress As String, memoryAddress As String, byteCount As String, spatialValue As String, myByteValues() As Byte, memAccessPtrType As MemAccess.MAPointerType, memAccessOperation As MemAccess.MACommandByteEnum)
        Dim maRequestData As New RavenVBJ1939Stack.MemAccess.MARequestStruct
        Dim requestedLength As Integer
        Dim sPtr As Integer
        Dim ecu1 As ECUPartner
        Dim network1 As Network = NetworkMgt.NetworkInfo(CByte(0))
        Dim compareAddress As Byte
        Dim lNetwork As Network
        Dim foundNetwork As Network = Nothing
        Dim foundEcu As ECUPartner = Nothing

        ' A "0x" prefix selects hexadecimal parsing; otherwise the text is read as a decimal byte.
        If targetAddress.Contains("0x") Then
            compareAddress = CType("&H" & targetAddress.Remove(0, 2), Byte)
        Else
            compareAddress = CType(targetAddress, Byte)
        End If
        ' Searches each network's address table and stops at the first ECU whose address matches;
        ' every non-matching address is printed to the console.
        If NetworkMgt.NetworkCount > 0 Then
            For Each netEntry As DictionaryEntry In NetworkMgt.Networks
                lNetwork = CType(netEntry.Value, Network)
                For Each ecuEntry As DictionaryEntry In lNetwork.MyAddressToECUPartnerTable
                    ecu1 = CType(ecuEntry.Value, ECUPartner)
                    If ecu1.address = compareAddress Then
                        foundNetwork = lNetwork
                        foundEcu = ecu1
                        Exit For
                    End If
                    Console.WriteLine(Hex(ecu1.address))
                Next
                If Not IsNothing(foundNetwork) Then
                    Exit For
                End If
            Next
        Else
            MsgBox("Network Interface Fail", MsgBoxStyle.OkOnly, "Not networks available!")
            Return
        End If
        ' Without a matching ECU the method shows a message and returns before building any
        ' request.
        ecu1 = foundEcu
        If IsNothing(ecu1) Then
            MsgBox("Target ECU not available", MsgBoxStyle.OkOnly, "No ECU at the target address!")
            Return
        End If

        If memoryAddress.Contains("0x") Then
            maRequestData.pointer = CType("&H" & memoryAddress.Remove(0, 2), Integer)
        Else
            maRequestData.pointer = CType(memoryAddress, Integer)
        End If
        sPtr = maRequestData.pointer
        ' DIRECT splits a 32-bit pointer: &H12345678 becomes pointerExtension &H12 and pointer
        ' &H345678.
        If memAccessPtrType = MemAccess.MAPointerType.DIRECT Then
            maRequestData.pointerType = MemAccess.MAPointerType.DIRECT
            maRequestData.pointerExtension = CType((maRequestData.pointer >> 24) And &HFF, Byte)
            maRequestData.pointer = maRequestData.pointer And &HFFFFFF
        Else
            ' SPATIAL keeps the whole pointer and takes the extension byte from spatialValue
            ' instead.
            maRequestData.pointerType = MemAccess.MAPointerType.SPATIAL
            If spatialValue.Contains("0x") Then
                maRequestData.pointerExtension = CType(Val("&H" & spatialValue.Remove(0, 2)), Byte)
            Else
                maRequestData.pointerExtension = CType(spatialValue, Byte)

            End If
        End If

        ' Byte count accepts the same hexadecimal or decimal forms as the other arguments.
        If byteCount.Contains("0x") Then
            requestedLength = CType(Val("&H" & byteCount.Remove(0, 2)), Integer)
        Else
            requestedLength = CType(byteCount, Integer)
        End If
        maRequestData.address = compareAddress
        maRequestData.lengthRequested = requestedLength

        ' Read and erase pass no data bytes; erase passes 6000 instead of 2000 as the second
        ' argument.
        If memAccessOperation = MemAccess.MACommandByteEnum.SET_READ Then
            maRequestData.command = MemAccess.MACommandByteEnum.SET_READ
            ecu1.ma.InitializeMAReqSession(maRequestData, 2000, Nothing, ecu1.Parent, Nothing)
        ElseIf memAccessOperation = MemAccess.MACommandByteEnum.ERASE_SECTORS Then
            maRequestData.command = MemAccess.MACommandByteEnum.ERASE_SECTORS
            ecu1.ma.InitializeMAReqSession(maRequestData, 6000, Nothing, ecu1.Parent, Nothing)
        Else
            ' Any operation other than read or erase is sent as SET_WRITE carrying myByteValues.
            maRequestData.command = MemAccess.MACommandByteEnum.SET_WRITE
            ecu1.ma.InitializeMAReqSession(maRequestData, 2000, myByteValues, ecu1.Parent, Nothing)
        End If

    End Sub
End Module
