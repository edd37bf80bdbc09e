' Loads CAN transmit scripts from a tagged text file into an in-memory list, lets callers find a
' script by name and rewrite its messages' IDs and data bytes, and writes the list back out in the
' current file format. InitializeTXScripting empties the list and hands the file to
' DecodeTxMesssageScriptFile. That method reads the <Version> tag in a first pass, then parses the
' file line by line with a three-state machine that stores a script only when its matching end tag
' arrives. Every other member reads or changes the same l_txScripts list, and SaveScript rebuilds
' the whole file from its valid entries. A version 3 file that loads without failure is rewritten
' through SaveScript, which targets TxScriptFileName rather than the loaded path, so that property
' must already hold a path containing a backslash. Load results are strings, and the loader treats
' any result containing FAIL as an error.
Imports System.IO
Imports LongCanMsgLib

Public Class clsRavenServiceToolTxScripts

    ''' <summary>
    ''' Written as the &lt;Version&gt; value of every saved file and compared as text with the
    ''' loaded file's version number; a mismatch on a load without failure triggers the rewrite to
    ''' this format.
    ''' </summary>
    Private TX_SCRIPT_FILE_VERSION As String = "4"
    ''' <summary>
    ''' Scripts in the order their end tags appeared in the file, including any that SaveScript has
    ''' marked invalid. Entries are structure copies, so changing a field other than the message
    ''' list means reading the element, changing it and storing it back.
    ''' </summary>
    Private l_txScripts As New List(Of TransmitScript)
    ''' <summary>
    ''' Name list handed out by TransmitScriptList; the getter clears and refills it from
    ''' l_txScripts on each read, and the loader also appends to it after a load.
    ''' </summary>
    Private l_TxScriptNameList As New List(Of String)
    Private txScriptSelected As Integer
    ''' <summary>
    ''' Backing field of TxScriptFileName: the path SaveScript writes, split at its last backslash
    ''' into folder and file name.
    ''' </summary>
    Private l_txScriptFileName As String

    ''' <summary>
    ''' Where the parser is: between scripts, inside a &lt;StartTxScript&gt; block, or inside a
    ''' &lt;StartMsgDef&gt; block. &lt;StartTxScript&gt; needs the first state, script-level tags
    ''' the middle one and message-level tags the last; most tags met in the wrong state yield a
    ''' FAIL string.
    ''' </summary>
    Private Enum TxMsgScriptFileProcessingState
        NOT_STARTED
        TX_SCRIPT_PROCESSING
        MSG_PROCESSING
    End Enum


    ''' <summary>
    ''' A structure, so For Each and GetTransmitScriptFromName hand out copies. txScriptCANMessages
    ''' is a List reference shared by every copy, so message edits made through a copy reach the
    ''' stored script, while assignments to the other fields of a copy do not.
    ''' </summary>
    Public Structure TransmitScript
        Dim txScriptName As String
        ''' <summary>
        ''' Zero-based: the number after &lt;StartTxScript&gt; minus one, used only to check that
        ''' &lt;EndTxScript&gt; carries the same number.
        ''' </summary>
        Dim txScriptIndex As Integer
        Dim txScriptCANMessages As List(Of LongCANMsg)
        ''' <summary>
        ''' Set True when the script's end tag is read; SaveScript sets it False to drop the script
        ''' from the saved file, and the empty result of a failed name lookup also has it False.
        ''' </summary>
        Dim txScriptValid As Boolean
        ''' <summary>
        ''' Set only when the &lt;Sequential&gt; value is 1; left False for 0 or any other number.
        ''' </summary>
        Dim txScriptRunAsSequence As Boolean
        ''' <summary>
        ''' Set only when the &lt;Loop&gt; value is 1, the same rule as txScriptRunAsSequence.
        ''' </summary>
        Dim txScriptLoopBack As Boolean
    End Structure

    ''' <summary>
    ''' The file SaveScript writes. InitializeTXScripting does not set it, so it can differ from the
    ''' file that was loaded.
    ''' </summary>
    Public Property TxScriptFileName As String
        Get
            Return l_txScriptFileName
        End Get
        Set(ByVal value As String)
            l_txScriptFileName = value
        End Set
    End Property

    Public ReadOnly Property TxScriptingVersion As String
        Get
            Return TX_SCRIPT_FILE_VERSION
        End Get
    End Property

    ''' <summary>
    ''' Rewrites the low two bytes of every message ID in each script named txScriptName, all
    ''' scripts with that name rather than only the first: destPartner goes into bits 8 to 15 and
    ''' sourcePartner into bits 0 to 7. IDs whose bits 16 to 23 match neither test are left alone.
    ''' sourcePartner must be 0 to 255, or CByte throws OverflowException once a message qualifies;
    ''' destPartner is not limited, so values above 255 also set bits from 16 up.
    ''' </summary>
    Public Function UpdateTransmitScriptSrcAndDest(ByVal txScriptName As String, ByVal sourcePartner As Integer, ByVal destPartner As Integer) As String

        Dim returnString As String = "SUCCESS"

        For Each lTxScript As TransmitScript In l_txScripts

            If lTxScript.txScriptName = txScriptName Then

                For Each lLCM As LongCANMsg In lTxScript.txScriptCANMessages

                    ' Both tests require every bit of the pattern in bits 16 to 23, and the &HD9
                    ' test runs first, so a byte of &HFF, which contains both patterns, takes this
                    ' branch. The mask then clears the bits outside &HD9 in that byte, turning
                    ' &HFF into &HD9.
                    If (lLCM.m_dwID And &HD90000) = &HD90000 Then
                        ' Example: ID &H18D9F1A2 with destPartner &H10 and sourcePartner &H33
                        ' masks to &H18D90000, then ORs in &H1000 and &H33, giving &H18D91033.
                        lLCM.m_dwID = (lLCM.m_dwID And &HFFD90000) Or (destPartner << 8) Or CByte(sourcePartner)
                    ElseIf (lLCM.m_dwID And &HEA0000) = &HEA0000 Then
                        ' Same rule for the &HEA pattern: ID &H18EAFFF9 with destPartner 0 and
                        ' sourcePartner &H1E becomes &H18EA001E.
                        lLCM.m_dwID = (lLCM.m_dwID And &HFFEA0000) Or (destPartner << 8) Or CByte(sourcePartner)
                    End If

                Next

            End If
        Next

        ' The only value returned, even when no script has the given name; problems show up only
        ' as exceptions.
        Return returnString

    End Function

    ''' <summary>
    ''' Copies msgBytes into the message at zero-based position msgIndex of each script named
    ''' txScriptName and sets that message's length to msgBytes.Length. The index must exist in
    ''' every matching script, or the list indexer throws ArgumentOutOfRangeException, and m_bData
    ''' must be able to hold all of msgBytes.
    ''' </summary>
    Public Function UpdateTransmitScriptMsgDataBytes(ByVal txScriptName As String, ByVal msgIndex As Integer, ByVal msgBytes() As Byte) As String

        Dim returnString As String = "SUCCESS"

        For Each lTxScript As TransmitScript In l_txScripts

            If lTxScript.txScriptName = txScriptName Then
                ' The bound is read only for a matching script, so a Nothing msgBytes fails only
                ' when the name is found.
                For x As Integer = 0 To msgBytes.Length - 1
                    lTxScript.txScriptCANMessages(msgIndex).m_bData(x) = msgBytes(x)
                Next

                ' Bytes of m_bData past the new length keep their old values but lie outside the
                ' length, so SaveScript does not write them.
                lTxScript.txScriptCANMessages(msgIndex).m_bDLC = msgBytes.Length
            End If
        Next

        Return returnString

    End Function


    ''' <summary>
    ''' Returns a copy of the first script with this name in load order, including one SaveScript
    ''' has marked invalid. With no match it returns an empty structure whose name and message list
    ''' are Nothing and whose txScriptValid is False, so check before touching txScriptCANMessages.
    ''' </summary>
    Public Function GetTransmitScriptFromName(ByVal ScriptName As String) As TransmitScript

        Dim returnScript As New TransmitScript

        For x As Integer = 0 To l_txScripts.Count - 1

            If l_txScripts(x).txScriptName = ScriptName Then
                returnScript = l_txScripts(x)
                Exit For
            End If

        Next

        Return returnScript

    End Function

    ''' <summary>
    ''' The getter clears l_TxScriptNameList and refills it with the names of all scripts in
    ''' l_txScripts, invalid ones and duplicates included, returning the same list object each time.
    ''' A list given to the setter becomes that object, so its contents are replaced on the next
    ''' read.
    ''' </summary>
    Public Property TransmitScriptList As List(Of String)

        Get

            l_TxScriptNameList.Clear()

            If (l_txScripts.Count > 0) Then

                For x As Integer = 0 To l_txScripts.Count - 1
                    l_TxScriptNameList.Add(l_txScripts(x).txScriptName)
                Next

            End If

            Return l_TxScriptNameList

        End Get
        Set(ByVal value As List(Of String))
            l_TxScriptNameList = value
        End Set
    End Property


    ''' <summary>
    ''' Entry point for loading: empties l_txScripts first so scripts from an earlier file never mix
    ''' with the new ones, rejects a blank or missing name, and otherwise returns whatever the
    ''' decoder reports. After a FAIL the list can still hold the scripts whose end tags came before
    ''' the failing line.
    ''' </summary>
    Public Function InitializeTXScripting(ByVal fileName As String) As String

        InitializeTXScripting = "SUCCESS: Loaded specified transmit script file"
        l_txScripts.Clear()

        If Not fileName = "" Then
            If File.Exists(fileName) Then
                ' The decoder's string becomes the result, and the decoder may also rewrite the
                ' file in the current version.
                InitializeTXScripting = DecodeTxMesssageScriptFile(fileName)
            Else
                InitializeTXScripting = "FAIL: Specified filename does not exist"
            End If
        Else
            InitializeTXScripting = "FAIL: Blank filename"
        End If

    End Function

    ''' <summary>
    ''' Loads the scripts from fileName into l_txScripts. A first reader finds the version; a second
    ''' reader starts again from the top and runs the state machine for version 3 or 4. Afterwards
    ''' it appends the loaded names to l_TxScriptNameList and, if the version differs from
    ''' TX_SCRIPT_FILE_VERSION and nothing failed, rewrites the file through SaveScript. Scripts
    ''' still open when the file ends are dropped without an error.
    ''' </summary>
    Private Function DecodeTxMesssageScriptFile(ByVal fileName As String) As String

        Dim myTxMessageStreamReader As StreamReader, versionLine As String, dataFields As String()
        Dim versionIdxIdentifier As String, strCurrLine As String
        Dim fileVersion As Integer, myScriptIndex As Integer, scriptLineStateMachine As TxMsgScriptFileProcessingState
        Dim myTxScript As TransmitScript
        Dim myFilePath As String
        Dim returnString As String = "SUCCESS: "

        ' The path must contain a backslash: LastIndexOf returns -1 otherwise and Substring
        ' throws. Example: C:\Scripts\tx.txt gives C:\Scripts.
        myFilePath = fileName.Substring(0, fileName.LastIndexOf("\"))

        If Directory.Exists(myFilePath) Then

            'Open script file
            If File.Exists(fileName) Then

                'Open file, read only until the version line to get the version number
                myTxMessageStreamReader = File.OpenText(fileName)

                'Looking for file version parameter
                Do While Not myTxMessageStreamReader.EndOfStream

                    'Get next line in reader
                    versionLine = myTxMessageStreamReader.ReadLine()
                    ' <Version> must begin the line, because Remove strips the first nine
                    ' characters and CInt converts the rest. The tag may be the last line. An
                    ' empty file, or a file without the tag, gives version 0.
                    versionIdxIdentifier = "<Version>"

                    'Read until the end of the file or until the version line is found
                    Do While Not myTxMessageStreamReader.EndOfStream And Not versionLine.Contains(versionIdxIdentifier)
                        'Get next line in reader
                        versionLine = myTxMessageStreamReader.ReadLine()
                    Loop

                    ' If the end of the file is reached without finding the file version then assume version 0
                    If Not versionLine.Contains(versionIdxIdentifier) Then
                        fileVersion = 0
                        ' Both branches leave this loop, so its body runs at most once and is
                        ' skipped for an empty file. Text after the tag that CInt cannot convert
                        ' throws InvalidCastException instead of returning a FAIL string.
                        Exit Do
                    Else
                        'Store file version number
                        fileVersion = CInt(versionLine.Remove(0, versionIdxIdentifier.Length))

                        'End reader once version information has been extracted
                        Exit Do
                    End If

                Loop

                'Close reader
                myTxMessageStreamReader.Close()


                'Open file again...this time read all lines in file and populate transmit message script objects
                myTxMessageStreamReader = File.OpenText(fileName)

                ' Versions 1 and 2 are refused. A file with no <Version> line gives 0, and 0, 5 or
                ' any other unlisted number matches no case, so nothing is loaded and the result
                ' stays SUCCESS: with an empty list; the rewrite step below then finds no scripts
                ' to save.
                Select Case fileVersion

                    Case 1, 2
                        returnString = "FAIL: Version obsolete...reformat to at least version 4"

                    ' Version 3 knows every tag version 4 does except <MsgChannel>, and gives each
                    ' message network 0 when its definition ends. A failing line only sets
                    ' returnString; the check at the bottom of the loop closes the reader and
                    ' stops.
                    Case 3

                        scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED

                        Do While Not myTxMessageStreamReader.EndOfStream

                            ' Tags are found with Contains, anywhere on the line, and tested in
                            ' the order of this ElseIf chain, so only the first listed tag on a
                            ' line is handled, and lines with no known tag, such as the <Version>
                            ' line, are skipped. A tag's value is everything after the first > on
                            ' the line, trimmed: '      <MsgLength>   8' gives 8.
                            strCurrLine = myTxMessageStreamReader.ReadLine()

                            If strCurrLine.Contains("<StartTxScript>") Then

                                ' If we have not yet started processing a transmit script, then this line starts one.  If we are already processing a 
                                ' transmit script, then the file is corrupt, and a failure is returned.
                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    ' Convert next characters to an integer.  Fail if no integer follows the
                                    ' <StartTxScript> identifier.
                                    If IsNumeric(strCurrLine) Then
                                        myTxScript = New TransmitScript
                                        myTxScript.txScriptCANMessages = New List(Of LongCANMsg)
                                        ' File numbers are one-based and stored zero-based, so
                                        ' <StartTxScript>2 gives index 1; the number only has to
                                        ' match the end tag and does not decide the script's
                                        ' position.
                                        myTxScript.txScriptIndex = CInt(strCurrLine) - 1
                                        myTxScript.txScriptValid = False
                                        scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<StartTxScript>' must be followed by an integer."
                                    End If
                                Else
                                    returnString = "FAIL: Error processing " & fileName & ". '<StartTxScript>' cannot occur before '<EndTxScript>'"
                                End If

                            ElseIf strCurrLine.Contains("<EndTxScript>") Then

                                ' This line ends the transmit script being processed.  If no transmit script is being processed,
                                ' then the file is corrupt, and a failure is returned.
                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    ' Convert next characters to an integer.  Fail if no integer follows the
                                    ' <EndTxScript> identifier.
                                    If IsNumeric(strCurrLine) Then
                                        If (myTxScript.txScriptIndex = CInt(strCurrLine) - 1) Then
                                            myTxScript.txScriptValid = True
                                            ' The only place a script is stored, as a copy of
                                            ' myTxScript taken now. A script whose end tag never
                                            ' comes is lost when the file ends, with no failure
                                            ' reported.
                                            l_txScripts.Add(myTxScript)
                                            scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED
                                        Else
                                            returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' index must match '<StartTxScript> index."
                                        End If
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' must be followed by an integer."
                                    End If
                                Else
                                    returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' cannot occur before '<StartTxScript>'"
                                End If

                            ElseIf strCurrLine.Contains("<Script Name>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    ' Any text is accepted, including an empty name or one already
                                    ' used; name lookups then take the first script in load order.
                                    myTxScript.txScriptName = strCurrLine

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Script Name>' cannot occur outside of '<Start/EndTxScript> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<Sequential>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    ' CInt is applied without an IsNumeric check, so a non-numeric
                                    ' value throws InvalidCastException rather than giving a FAIL
                                    ' string.
                                    If CInt(strCurrLine) = 1 Then
                                        myTxScript.txScriptRunAsSequence = True
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Sequential>' cannot occur outside of '<Start/EndTxScript> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<Loop>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If CInt(strCurrLine) = 1 Then
                                        myTxScript.txScriptLoopBack = True
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Loop>' cannot occur outside of '<Start/EndTxScript> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<StartMsgDef>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    If IsNumeric(strCurrLine) Then
                                        ' The message is appended to the end of the list, but the
                                        ' later tags address position myScriptIndex, so message
                                        ' numbers must count 1, 2, 3 in file order. Example: a
                                        ' script whose first message is <StartMsgDef>2 has one
                                        ' message at position 0 while myScriptIndex is 1, and its
                                        ' <MsgID> line throws ArgumentOutOfRangeException.
                                        myScriptIndex = CInt(strCurrLine) - 1
                                        ' Each new message starts with ID &H6F9 until a <MsgID>
                                        ' line replaces it.
                                        myTxScript.txScriptCANMessages.Add(New LongCANMsg(&H6F9, Nothing, LongCANMsg.IDTypeEnum.Source))
                                        scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<StartMsgDef>' must be followed by an integer."
                                    End If

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<StartMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<EndMsgDef>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        If (myScriptIndex = CInt(strCurrLine) - 1) Then
                                            ' Version 3 files have no channel tag, so every
                                            ' message is placed on network 0 here.
                                            myTxScript.txScriptCANMessages(myScriptIndex).m_Network = 0   ' default to CAN0 (CAN 1)
                                            scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                        Else
                                            returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' index must match '<StartMsgDef> index."
                                        End If
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' must be followed by an integer."
                                    End If

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<MsgID>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    ' The file holds the ID as bare hex; &H is prepended so
                                    ' IsNumeric and CInt read it as hex, turning 18DA10F1 into
                                    ' &H18DA10F1.
                                    If IsNumeric("&H" & strCurrLine) Then
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_dwID = CInt("&H" & strCurrLine)

                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgID>' must be followed by a hex integer."
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgID>' cannot occur outside of '<Start/EndMsgDef> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<MsgLength>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        ' IsNumeric accepts values such as 300 that CByte then
                                        ' rejects with OverflowException, so lengths must be 0 to
                                        ' 255.
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_bDLC = CByte(strCurrLine)
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgLength>' must be followed by an integer."
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgLength>' cannot occur outside of '<Start/EndMsgDef> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<MsgTag>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    ' Stored as the trimmed text, which SaveScript writes back
                                    ' through ToString.
                                    myTxScript.txScriptCANMessages(myScriptIndex).MyTag = strCurrLine
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgTag>' cannot occur outside of '<Start/EndMsgDef> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<MsgInterval>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        ' The file gives milliseconds and the message stores the
                                        ' value divided by 1000: an interval of 100 becomes 0.1,
                                        ' and SaveScript multiplies by 1000 to write 100 back.
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_dblTime = CDbl(strCurrLine) / 1000.0
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgInterval>' must be followed by an integer."
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgInterval>' cannot occur outside of '<Start/EndMsgDef> blocks."

                                End If

                            ElseIf strCurrLine.Contains("<MsgData>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = Trim(strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1))
                                    ' Fields are bare hex bytes separated by commas, stored from
                                    ' m_bData(0) on; 01,AB,0F fills bytes 0 to 2 with 1, &HAB and
                                    ' &H0F. The length comes only from <MsgLength>, not from the
                                    ' field count. A field above FF passes IsNumeric but CByte
                                    ' throws OverflowException, and more fields than m_bData holds
                                    ' also throw.
                                    dataFields = strCurrLine.Split(","c)
                                    For y = 0 To dataFields.Length - 1
                                        If IsNumeric("&H" & dataFields(y)) Then
                                            myTxScript.txScriptCANMessages(myScriptIndex).m_bData(y) = CByte("&H" & dataFields(y))
                                        Else
                                            returnString = "FAIL: Error processing " & fileName & ". '<MsgData>' must be followed by comma-separated hex bytes."
                                            ' Version 3 stops at the first bad field; bytes before
                                            ' it are already stored.
                                            Exit For
                                        End If
                                    Next
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgData>' cannot occur outside of '<Start/EndMsgDef> blocks."

                                End If

                            End If

                            ' If a return string contains "FAIL", then close the file, and exit the while command, returning the string 
                            If returnString.Contains("FAIL") Then
                                ' Closing here and again after the Select does no harm, since a
                                ' second Close on a StreamReader does nothing.
                                myTxMessageStreamReader.Close()
                                Exit Do
                            End If

                        Loop


                    ' Version 4 adds <MsgChannel> and no longer forces network 0 at <EndMsgDef>.
                    ' Each failing line closes the reader itself before the check at the end of
                    ' the loop stops reading.
                    Case 4

                        scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED

                        Do While Not myTxMessageStreamReader.EndOfStream

                            strCurrLine = myTxMessageStreamReader.ReadLine()

                            If strCurrLine.Contains("<StartTxScript>") Then

                                ' If we have not yet started processing a transmit script, then this line starts one.  If we are already processing a 
                                ' transmit script, then the file is corrupt, and a failure is returned.
                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    ' Convert next characters to an integer.  Fail if no integer follows the
                                    ' <StartTxScript> identifier.
                                    If IsNumeric(strCurrLine) Then
                                        myTxScript = New TransmitScript
                                        myTxScript.txScriptCANMessages = New List(Of LongCANMsg)
                                        myTxScript.txScriptIndex = CInt(strCurrLine) - 1
                                        myTxScript.txScriptValid = False
                                        scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<StartTxScript>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If
                                Else
                                    returnString = "FAIL: Error processing " & fileName & ". '<StartTxScript>' cannot occur before '<EndTxScript>'"
                                    myTxMessageStreamReader.Close()
                                End If

                            ElseIf strCurrLine.Contains("<EndTxScript>") Then

                                ' This line ends the transmit script being processed.  If no transmit script is being processed,
                                ' then the file is corrupt, and a failure is returned.
                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    ' Convert next characters to an integer.  Fail if no integer follows the
                                    ' <EndTxScript> identifier.
                                    If IsNumeric(strCurrLine) Then
                                        If (myTxScript.txScriptIndex = CInt(strCurrLine) - 1) Then
                                            myTxScript.txScriptValid = True
                                            ' Stored only here, as in version 3; an unterminated
                                            ' script is dropped at end of file.
                                            l_txScripts.Add(myTxScript)
                                            scriptLineStateMachine = TxMsgScriptFileProcessingState.NOT_STARTED
                                        Else
                                            returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' index must match '<StartTxScript> index."
                                            myTxMessageStreamReader.Close()
                                        End If
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If
                                Else
                                    returnString = "FAIL: Error processing " & fileName & ". '<EndTxScript>' cannot occur before '<StartTxScript>'"
                                    myTxMessageStreamReader.Close()
                                End If

                            ElseIf strCurrLine.Contains("<Script Name>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    myTxScript.txScriptName = strCurrLine

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Script Name>' cannot occur outside of '<Start/EndTxScript> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<Sequential>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If CInt(strCurrLine) = 1 Then
                                        myTxScript.txScriptRunAsSequence = True
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Sequential>' cannot occur outside of '<Start/EndTxScript> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<Loop>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then

                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If CInt(strCurrLine) = 1 Then
                                        myTxScript.txScriptLoopBack = True
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<Loop>' cannot occur outside of '<Start/EndTxScript> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<StartMsgDef>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)

                                    If IsNumeric(strCurrLine) Then
                                        ' As in version 3, message numbers must follow list order,
                                        ' because the new message is appended while later tags
                                        ' address position myScriptIndex.
                                        myScriptIndex = CInt(strCurrLine) - 1
                                        myTxScript.txScriptCANMessages.Add(New LongCANMsg(&H6F9, Nothing, LongCANMsg.IDTypeEnum.Source))
                                        scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<StartMsgDef>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<StartMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<EndMsgDef>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        If (myScriptIndex = CInt(strCurrLine) - 1) Then
                                            ' Unlike version 3, the network is not reset here: it
                                            ' comes from a <MsgChannel> line, or else stays as the
                                            ' LongCANMsg constructor left it.
                                            scriptLineStateMachine = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                        Else
                                            returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' index must match '<StartMsgDef> index."
                                            myTxMessageStreamReader.Close()
                                        End If
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If

                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<EndMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<MsgID>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric("&H" & strCurrLine) Then
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_dwID = CInt("&H" & strCurrLine)

                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgID>' must be followed by a hex integer."
                                        myTxMessageStreamReader.Close()
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgID>' cannot occur outside of '<Start/EndMsgDef> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<MsgLength>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_bDLC = CByte(strCurrLine)
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgLength>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgLength>' cannot occur outside of '<Start/EndMsgDef> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<MsgTag>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    myTxScript.txScriptCANMessages(myScriptIndex).MyTag = strCurrLine
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgTag>' cannot occur outside of '<Start/EndMsgDef> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<MsgInterval>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1)
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_dblTime = CDbl(strCurrLine) / 1000.0
                                    Else
                                        returnString = "FAIL: Error processing " & fileName & ". '<MsgInterval>' must be followed by an integer."
                                        myTxMessageStreamReader.Close()
                                    End If
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgInterval>' cannot occur outside of '<Start/EndMsgDef> blocks."
                                    myTxMessageStreamReader.Close()

                                End If

                            ElseIf strCurrLine.Contains("<MsgData>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    strCurrLine = Trim(strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1))
                                    dataFields = strCurrLine.Split(","c)
                                    For y = 0 To dataFields.Length - 1
                                        If IsNumeric("&H" & dataFields(y)) Then
                                            myTxScript.txScriptCANMessages(myScriptIndex).m_bData(y) = CByte("&H" & dataFields(y))
                                        Else
                                            ' Unlike version 3, a bad field does not end this
                                            ' loop: later good fields are still stored, and the
                                            ' reader is closed again for each bad one before the
                                            ' FAIL check stops reading.
                                            returnString = "FAIL: Error processing " & fileName & ". '<MsgData>' must be followed by comma-separated hex bytes."
                                            myTxMessageStreamReader.Close()
                                        End If
                                    Next
                                Else

                                    returnString = "FAIL: Error processing " & fileName & ". '<MsgData>' cannot occur outside of '<Start/EndMsgDef> blocks."
                                    myTxMessageStreamReader.Close()

                                End If


                            ElseIf strCurrLine.Contains("<MsgChannel>") Then

                                If scriptLineStateMachine = TxMsgScriptFileProcessingState.MSG_PROCESSING Then

                                    strCurrLine = Trim(strCurrLine.Remove(0, strCurrLine.IndexOf(">") + 1))
                                    strCurrLine = Trim(strCurrLine)
                                    If IsNumeric(strCurrLine) Then
                                        ' The channel number is stored as written; SaveScript
                                        ' writes m_Network back as an integer.
                                        myTxScript.txScriptCANMessages(myScriptIndex).m_Network = CInt(strCurrLine)
                                    Else
                                        ' Unlike the other errors, a bad <MsgChannel> shows a
                                        ' message box and returns at once with the text False,
                                        ' which contains no FAIL. The name list and rewrite steps
                                        ' are skipped, while scripts already ended remain in
                                        ' l_txScripts.
                                        MsgBox("Error processing " & fileName & ". '<MsgChannel>' must be followed by an integer.")
                                        myTxMessageStreamReader.Close()
                                        Return CStr(False)
                                    End If
                                Else

                                    MsgBox("Error processing " & fileName & ". '<MsgChannel>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    myTxMessageStreamReader.Close()
                                    Return CStr(False)

                                End If

                            End If

                            ' As in version 3, processing stops at the first failure, whose line
                            ' has closed the reader.
                            If returnString.Contains("FAIL") Then
                                ' Needed because the failing line has already closed the reader:
                                ' looping on would call EndOfStream on a closed reader, which
                                ' throws ObjectDisposedException.
                                Exit Do
                            End If

                        Loop

                End Select


                ' Reached after every case; for a reader already closed by a failure this does
                ' nothing.
                myTxMessageStreamReader.Close()

                ' Appends, without clearing first, the names of every script in l_txScripts,
                ' including those stored before a FAIL; reading TransmitScriptList rebuilds the
                ' list anyway.
                If l_txScripts.Count > 0 Then

                    For x As Integer = 0 To l_txScripts.Count - 1
                        l_TxScriptNameList.Add(l_txScripts(x).txScriptName)
                    Next

                End If

                ' If the current version is not the file version, then convert the file and save in the current version
                ' A file that failed to load is left as it is.
                If Not CStr(fileVersion) = TX_SCRIPT_FILE_VERSION And Not returnString.Contains("FAIL") Then
                    ' Each SaveScript call rewrites the whole file from every valid script, and
                    ' removeAdd True leaves validity unchanged, so the first call already produces
                    ' the full version 4 file. The file written is TxScriptFileName, not fileName.
                    For y As Integer = 0 To l_txScripts.Count - 1
                        If l_txScripts(y).txScriptValid Then
                            SaveScript(l_txScripts(y).txScriptName, y + 1, True, l_txScripts(y).txScriptRunAsSequence, l_txScripts(y).txScriptLoopBack)
                        End If
                    Next
                End If
            End If

        Else
            ' Reached when the folder part of fileName does not exist; no reader has been opened.
            returnString = "FAIL: Directory " & myFilePath & " does not exist"
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Writes every valid script in l_txScripts to TxScriptFileName in the version 4 format,
    ''' replacing the file. With removeAdd False and index 1 or more, it first marks the script at
    ''' one-based position index invalid, which removes it from the written file but not from
    ''' l_txScripts. Returns True whenever it finishes; I/O and indexing problems surface as
    ''' exceptions.
    ''' </summary>
    Public Function SaveScript(ByVal scriptName As String, ByVal index As Integer, ByVal removeAdd As Boolean, ByVal sequential As Boolean, ByVal loopBack As Boolean) As Boolean

        ' The folder is everything before the last backslash and the file name keeps that
        ' backslash, so joining them restores the path: C:\Scripts\tx.txt splits into C:\Scripts
        ' and \tx.txt. A path without a backslash makes Substring throw.
        Dim myTxMesssageStreamWriter As StreamWriter, scriptFolder As String = l_txScriptFileName.Substring(0, TxScriptFileName.LastIndexOf("\"))
        Dim scriptFileName As String = l_txScriptFileName.Substring(TxScriptFileName.LastIndexOf("\"))
        Dim x As Integer, i As Integer, k As Integer
        Dim csvLine As String

        ' TransmitScript is a structure, so the element is copied out, changed and stored back;
        ' changing the copy alone would leave the list untouched. An index above the script count
        ' throws ArgumentOutOfRangeException.
        If (Not removeAdd) And (index > 0) Then
            Dim myTxScript As TransmitScript = l_txScripts(index - 1)
            myTxScript.txScriptValid = False
            l_txScripts(index - 1) = myTxScript
        End If

        ' Creates the folder when missing, so File.CreateText below has somewhere to write.
        If Not Directory.Exists(scriptFolder) Then
            Directory.CreateDirectory(scriptFolder)

        End If

        ' CreateText replaces any existing file, so the whole script set is rewritten on every
        ' save.
        myTxMesssageStreamWriter = File.CreateText(scriptFolder & scriptFileName)

        'Populate Version Information
        myTxMesssageStreamWriter.WriteLine("<Version>" & TX_SCRIPT_FILE_VERSION)

        If l_txScripts.Count > 0 Then

            For x = 0 To l_txScripts.Count - 1
                ' Invalid scripts are skipped, so marked scripts vanish from the file while
                ' staying in l_txScripts and in TransmitScriptList.
                If l_txScripts(x).txScriptValid Then
                    myTxMesssageStreamWriter.WriteLine("")
                    myTxMesssageStreamWriter.WriteLine("<StartTxScript>" & i + 1)
                    myTxMesssageStreamWriter.WriteLine("   <Script Name>" & l_txScripts(x).txScriptName)
                    If l_txScripts(x).txScriptRunAsSequence Then
                        myTxMesssageStreamWriter.WriteLine("   <Sequential>1")
                    Else
                        myTxMesssageStreamWriter.WriteLine("   <Sequential>0")
                    End If
                    If l_txScripts(x).txScriptLoopBack Then
                        myTxMesssageStreamWriter.WriteLine("   <Loop>1")
                    Else
                        myTxMesssageStreamWriter.WriteLine("   <Loop>0")
                    End If

                    For y = 0 To l_txScripts(x).txScriptCANMessages.Count - 1

                        ' Messages are numbered 1, 2, 3 in list order, which is what the loader's
                        ' position rule requires when the file is read back.
                        myTxMesssageStreamWriter.WriteLine("   <StartMsgDef>" & y + 1)
                        ' Written as bare hex without padding; the loader adds the &H prefix when
                        ' reading.
                        myTxMesssageStreamWriter.WriteLine("      <MsgID>       " & Hex(l_txScripts(x).txScriptCANMessages(y).m_dwID))
                        myTxMesssageStreamWriter.WriteLine("      <MsgLength>   " & l_txScripts(x).txScriptCANMessages(y).m_bDLC.ToString)
                        ' m_dblTime is turned back into whole milliseconds, with CInt rounding, so
                        ' 0.1 becomes 100.
                        myTxMesssageStreamWriter.WriteLine("      <MsgInterval> " & CInt(l_txScripts(x).txScriptCANMessages(y).m_dblTime * 1000.0).ToString)
                        myTxMesssageStreamWriter.WriteLine("      <MsgTag>      " & l_txScripts(x).txScriptCANMessages(y).MyTag.ToString)
                        ' A message without a channel is written on channel 0.
                        myTxMesssageStreamWriter.WriteLine("      <MsgChannel>  " & CInt(l_txScripts(x).txScriptCANMessages(y).m_Network).ToString)

                        ' Each of the first m_bDLC bytes is written as two hex digits followed by
                        ' a comma: bytes 1, &HAB and &H0F give 01,AB,0F once the last comma is
                        ' removed.
                        csvLine = "      <MsgData>     "
                        For k = 0 To l_txScripts(x).txScriptCANMessages(y).m_bDLC - 1
                            csvLine &= Hex(l_txScripts(x).txScriptCANMessages(y).m_bData(k)).PadLeft(2, "0"c) & ","
                        Next
                        ' Drops the comma after the last byte, since the loader splits on commas
                        ' and would read an empty last field as a bad hex byte.
                        csvLine = csvLine.Remove(csvLine.Length - 1)
                        myTxMesssageStreamWriter.WriteLine(csvLine)

                        myTxMesssageStreamWriter.WriteLine("   <EndMsgDef>" & y + 1)

                    Next

                    myTxMesssageStreamWriter.WriteLine("<EndTxScript>" & i + 1)
                End If

            Next

        End If

        myTxMesssageStreamWriter.Flush()
        myTxMesssageStreamWriter.Close()

        Return True

    End Function

End Class
