' Loads transmit scripts from a text file into the form's per-slot script arrays: names, CAN
' message definitions, and the sequence, loop and valid flags. The file is read twice. A first
' pass scans for a version tag, then the file is reopened and parsed by the reader for that
' version: a line-oriented layout for versions 1 and 2, and a tag-per-line state machine for
' version 3 and for versions 4 to 6, which add extended-ID and channel tags. Each script that
' closes with a matching end tag is flagged valid and gets its display controls through
' SetTxDisplayControls. After parsing, a file whose version differs from SCRIPT_FILE_VERSION is
' written back through SaveScript for each valid slot.
Option Explicit On
Option Strict On

Imports System.IO
Imports LongCanMsgLib
Imports GraphingClass
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns False when the folder is missing, or when a version 3 to 6 file breaks a structural
    ''' rule (after a message box). Otherwise it returns True, even when the folder exists but the
    ''' file does not, in which case nothing is read. The path must contain a slash or backslash:
    ''' with neither, LastIndexOfAny gives -1 and Substring throws. Script number n in the file
    ''' fills slot n-1 of txScriptName, txScriptMsgArray and the flag arrays, so n must lie within
    ''' those arrays' bounds.
    ''' </summary>
    Private Function DecodeTxMesssageScriptFile(ByVal fileName As String) As Boolean
        ' The folder is the part of the path before the last backslash or slash.
        Dim folderName As String = fileName.Substring(0, fileName.LastIndexOfAny("\/".ToCharArray()))

        ' Does the folder exist?
        If Directory.Exists(folderName) Then

            ' Does the file exist?
            If IO.File.Exists(fileName) Then
                ' The reader is opened for the version scan, closed, and opened again for parsing.
                ' The scan consumes lines up to the version tag, and every parser needs to start
                ' from the top.
                Dim sr As System.IO.StreamReader
                sr = IO.File.OpenText(fileName)
                Dim s As String

                ' i holds the current script's zero-based slot and j the current message's
                ' zero-based index. Both persist across lines, so later tags in the same block
                ' write into the same message.
                Dim strTmp() As String
                Dim i As Integer
                Dim j As Integer
                Dim k As Integer
                ' fileVersion keeps the Integer default of 0 when the file is empty, because the
                ' scan loop below then never runs.
                Dim fileVersion As Integer
                Dim strToFind As String
                Dim loopcount As Integer

                ' Find the File Version
                While (sr.EndOfStream = False)
                    s = sr.ReadLine
                    strToFind = "<Version>"
                    ' The inner loop also stops at end of stream, so s may be the last line
                    ' without the tag; the check that follows treats that as version 0.
                    While (Not (sr.EndOfStream) And Not (s.Contains(strToFind)))
                        s = sr.ReadLine
                    End While

                    ' A file without the tag has version 0. The tag may be its last line.
                    If Not s.Contains(strToFind) Then
                        fileVersion = 0
                        Exit While
                    End If

                    ' The tag must start the line, because Remove drops exactly its nine
                    ' characters and CInt parses the rest, so "<Version>4" gives 4. Non-numeric
                    ' text after the tag makes CInt throw.
                    fileVersion = CInt(s.Remove(0, strToFind.Length))
                    Exit While
                End While
                sr.Close()

                ' Parsing starts again from the first line. The version line matches none of the
                ' tags any parser looks for, so it is passed over.
                sr = IO.File.OpenText(fileName)
                ' Then read the script file based upon the extracted version
                Select Case fileVersion
                    ' In the legacy layout, each script is found by forward scans in this order: a
                    ' <StartTxScript> line, a <Script Name> line, a run of <Line N> message lines
                    ' with optional <Comment> lines, a <Sequential> line and an <EndTxScript>
                    ' line. Reaching end of stream during any scan ends parsing without an error
                    ' message.
                    Case 1, 2

                        ' Each pass of this loop handles one script block; after a block, scanning
                        ' resumes at the line after its end tag.
                        While (sr.EndOfStream = False)
                            s = sr.ReadLine
                            strToFind = "<StartTxScript>"
                            While (Not (sr.EndOfStream) And Not (s.Contains(strToFind)))
                                s = sr.ReadLine
                            End While

                            ' Once the start tag is found, its number, counted from 1, becomes
                            ' slot i. The tag must begin the line because exactly its length is
                            ' removed, so "<StartTxScript>2" selects slot 1.
                            If sr.EndOfStream Then
                                Exit While
                            End If

                            ' Found "<StartTxScript>". Read until "<Script Name>".
                            ' The string after the "<>" delimiter will be 
                            ' the script number.

                            i = CInt(s.Remove(0, strToFind.Length)) - 1

                            ' The name is everything after the first '>' and is not trimmed, so
                            ' "<Script Name> Engine" is stored with its leading space.
                            strToFind = "<Script Name>"

                            While (Not (sr.EndOfStream) And Not (s.Contains(strToFind)))
                                s = sr.ReadLine
                            End While

                            If sr.EndOfStream Then
                                Exit While
                            End If
                            ' Found "<Script Name>". The string after the "<>" delimiter will be 
                            ' the script name.

                            txScriptName(i) = s.Remove(0, s.IndexOf(">") + 1)

                            ' Scanning for "<Line " also skips any lines between the name and the
                            ' first message line.
                            strToFind = "<Line "
                            While (Not (sr.EndOfStream) And Not (s.Contains(strToFind)))
                                s = sr.ReadLine
                            End While

                            If sr.EndOfStream Then
                                Exit While
                            End If
                            ' Found "<Line ". The string before the delimiter will be 
                            ' the script line number.

                            Do
                                ' Comment lines inside the run are passed over without touching
                                ' the message array.
                                If s.Contains("<Comment>") Then

                                Else
                                    s = s.Replace("<Line ", "")
                                    s = Trim(s)
                                    j = CInt(Mid(s, 1, s.IndexOf(">"))) - 1
                                    s = s.Remove(0, s.IndexOf(">") + 1)

                                    strTmp = s.Split(" "c)

                                    ' ReDim Preserve sets the script's message array upper bound
                                    ' to j and keeps earlier entries. Message lines are therefore
                                    ' expected in ascending order, since a lower number after a
                                    ' higher one shortens the array.
                                    ReDim Preserve txScriptMsgArray(i)(j)
                                    ' A new message object replaces any earlier one at this index.
                                    ' Its ID type is then overwritten, and its ID, length,
                                    ' network, data and time are filled from the split fields.
                                    txScriptMsgArray(i)(j) = New LongCANMsg(1785, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended)
                                    txScriptMsgArray(i)(j).m_idType = CType(1, LongCanMsgLib.LongCANMsg.IDTypeEnum)
                                    txScriptMsgArray(i)(j).m_dwID = CInt(strTmp(1))
                                    txScriptMsgArray(i)(j).m_bDLC = CByte(strTmp(2))
                                    txScriptMsgArray(i)(j).m_Network = 0

                                    ' One data byte is read per unit of declared length, so a line
                                    ' needs at least length plus four entries, counting the
                                    ' leading empty one. The time field comes right after the last
                                    ' byte.
                                    For k = 0 To txScriptMsgArray(i)(j).m_bDLC - 1 Step 1
                                        txScriptMsgArray(i)(j).m_bData(k) = CByte(strTmp(k + 3))
                                    Next
                                    txScriptMsgArray(i)(j).m_dblTime = CDbl(strTmp(txScriptMsgArray(i)(j).m_bDLC + 3)) / 1000

                                End If
                                ' The run ends at the first line that is neither a message nor a
                                ' comment, leaving it in s for the next scan, or when the stream
                                ' ends.
                                s = sr.ReadLine
                            Loop While (s.Contains("<Line ") Or s.Contains("<Comment>")) And Not sr.EndOfStream

                            ' The <Sequential> scan first tests the line that ended the message
                            ' run, before reading any new one.
                            If fileVersion > 0 Then
                                ' Read until "<Sequential>".
                                strToFind = "<Sequential>"
                                While (Not (sr.EndOfStream) And Not (s.Contains(strToFind)))
                                    s = sr.ReadLine
                                End While

                                If sr.EndOfStream Then
                                    Exit While
                                End If

                                ' Found "<Sequential>".
                                loopcount = CInt(s.Remove(0, s.IndexOf(">") + 1))
                                ' Only a value of exactly 1 sets the flag; any other value leaves
                                ' txScriptRunAsSequence(i) as it was.
                                If loopcount = 1 Then
                                    txScriptRunAsSequence(i) = True
                                End If
                            End If
                            ' The end tag must be on the line right after <Sequential>, and its
                            ' number must equal the start number, so "<EndTxScript>2" closes the
                            ' block opened by "<StartTxScript>2". If either check fails, the
                            ' script is not flagged valid, no controls are added, and the outer
                            ' loop moves on to the next start tag.
                            s = sr.ReadLine
                            strToFind = "<EndTxScript>"
                            If s.Contains(strToFind) Then
                                s = s.Remove(0, strToFind.Length)
                                If CInt(s) = i + 1 Then
                                    txScriptValid(i) = True

                                    ' Add the script enable checkbox
                                    ' and the run button to the form.
                                    SetTxDisplayControls(i, True)

                                End If
                            End If

                        End While

                    ' The version 3 layout has one tag per line. Each line is matched by the first
                    ' tag in this ElseIf chain that it contains, and lines with no known tag,
                    ' blank ones included, are skipped. The state goes from NOT_STARTED to
                    ' TX_SCRIPT_PROCESSING at <StartTxScript>, to MSG_PROCESSING at <StartMsgDef>,
                    ' back at <EndMsgDef>, and to NOT_STARTED at <EndTxScript>. A tag in the wrong
                    ' state shows a message box, closes the reader and returns False.
                    Case 3

                        ' Read the script file. Process the msg and loops.
                        Dim state As TxMsgScriptFileProcessingState = TxMsgScriptFileProcessingState.NOT_STARTED
                        ' scriptLoopCount is shared scratch for <Sequential> and <Loop>; only its
                        ' value from the current line is used.
                        Dim scriptLoopCount As Integer
                        While (sr.EndOfStream = False)
                            s = sr.ReadLine

                            ' Look for a specific string
                            If s.Contains("<StartTxScript>") Then
                                ' Nested script blocks are rejected: a start tag is accepted only
                                ' after the previous block has ended.
                                If state = TxMsgScriptFileProcessingState.NOT_STARTED Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    ' The tag may appear anywhere in the line, and the number is
                                    ' taken from after its '>' and trimmed, so "  <StartTxScript>
                                    ' 4 " selects slot 3.
                                    If IsNumeric(s) Then
                                        i = CInt(s) - 1
                                        state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                    Else
                                        ' Every error path closes the reader before returning
                                        ' False. Scripts already closed earlier in the file keep
                                        ' their valid flag and display controls, and the version
                                        ' rewrite at the end is not reached.
                                        MsgBox("Error processing " & fileName & ". '<StartTxScript>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<StartTxScript>' cannot occur before '<EndTxScript>'")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<EndTxScript>") Then
                                ' The end tag is accepted only while a script is open and no
                                ' message definition is; inside a definition it takes the else
                                ' branch and reports that it came before a start tag.
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        ' A script becomes valid only when the end number matches
                                        ' the open start number. If the file ends with a block
                                        ' still open, that script stays invalid and the method
                                        ' still returns True.
                                        If i = CInt(s) - 1 Then
                                            txScriptValid(i) = True

                                            ' Add the script enable checkbox
                                            ' and the run button to the form.
                                            SetTxDisplayControls(i, True)
                                            state = TxMsgScriptFileProcessingState.NOT_STARTED
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<EndTxScript>' index must match '<StartTxScript> index.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<EndTxScript>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<EndTxScript>' cannot occur before '<StartTxScript>'")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Script Name>") Then
                                ' Script-level tags (<Script Name>, <Sequential>, <Loop>) are
                                ' rejected inside a message definition, because the state must be
                                ' exactly TX_SCRIPT_PROCESSING. The name is trimmed here, and a
                                ' second name tag in the same block replaces the first.
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    txScriptName(i) = s
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Script Name>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Sequential>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    ' <Sequential> and <Loop> convert with CInt without the
                                    ' IsNumeric test used elsewhere, so non-numeric text throws
                                    ' instead of reaching a message box. Only 1 sets the flag;
                                    ' other values leave it unchanged.
                                    scriptLoopCount = CInt(s)
                                    If scriptLoopCount = 1 Then
                                        txScriptRunAsSequence(i) = True
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Sequential>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Loop>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    ' A value of 1 sets txScriptLoopBack(i); as with <Sequential>,
                                    ' a 0 does not clear a flag that is already set.
                                    scriptLoopCount = CInt(s)
                                    If scriptLoopCount = 1 Then
                                        txScriptLoopBack(i) = True
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Loop>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<StartMsgDef>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        j = CInt(s) - 1
                                        ' Messages are addressed by their own 1-based number, so
                                        ' "<StartMsgDef> 3" makes j 2 and grows the script's array
                                        ' to three entries, keeping the existing ones. Numbering
                                        ' definitions in ascending order avoids shortening the
                                        ' array.
                                        ReDim Preserve txScriptMsgArray(i)(j)
                                        ' Each definition starts from a freshly constructed
                                        ' message, so a field with no tag in the block keeps the
                                        ' constructor's value.
                                        txScriptMsgArray(i)(j) = New LongCANMsg(1785, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended)
                                        state = TxMsgScriptFileProcessingState.MSG_PROCESSING
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<StartMsgDef>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<StartMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<EndMsgDef>") Then
                                ' <EndMsgDef> must carry the same number as the open
                                ' <StartMsgDef>. Because a definition can only start in script
                                ' state, a second <StartMsgDef> inside an open definition is
                                ' rejected.
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        If j = CInt(s) - 1 Then
                                            ' Version 3 has no channel tag, so each message closed
                                            ' here gets network 0; versions 4 to 6 take the value
                                            ' from <MsgChannel> instead.
                                            txScriptMsgArray(i)(j).m_Network = 0 ' pre-assign a Network instance
                                            state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<EndMsgDef>' index must match '<StartMsgDef> index.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<EndMsgDef>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<EndMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgID>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    ' The ID is read as hexadecimal by prefixing &H for both the
                                    ' check and the conversion, so "<MsgID> 1A0" stores 416.
                                    If IsNumeric("&H" & s) Then
                                        txScriptMsgArray(i)(j).m_dwID = CInt("&H" & s)
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgID>' must be followed by a hex integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgID>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If

                            ElseIf s.Contains("<MsgLength>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        ' The length is decimal and stored as a byte, so a value
                                        ' above 255 makes CByte throw. It is not compared with the
                                        ' number of bytes listed in <MsgData>.
                                        txScriptMsgArray(i)(j).m_bDLC = CByte(s)
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgLength>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgLength>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgTag>") Then
                                ' The tag text is stored after trimming with no validation, so an
                                ' empty value stores an empty string.
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    txScriptMsgArray(i)(j).MyTag = s
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgTag>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgInterval>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        ' The interval is given in milliseconds and stored in
                                        ' seconds: "<MsgInterval> 250" stores 0.25.
                                        txScriptMsgArray(i)(j).m_dblTime = CDbl(s) / 1000
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgInterval>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgInterval>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgData>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    ' Bytes are comma-separated hex values written to m_bData from
                                    ' index 0 in order, so "<MsgData> 01,FF,10" stores 1, 255 and
                                    ' 16. An invalid entry aborts the load after the earlier bytes
                                    ' have already been written.
                                    strTmp = s.Split(","c)
                                    For k = 0 To strTmp.Count - 1 Step 1
                                        If IsNumeric("&H" & strTmp(k)) Then
                                            txScriptMsgArray(i)(j).m_bData(k) = CByte("&H" & strTmp(k))
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<MsgData>' must be followed by comma-separated hex bytes.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Next
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgData>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If

                            End If

                        End While

                    ' Versions 4 to 6 share a reader that matches the version 3 reader tag for
                    ' tag, with three differences: <EndMsgDef> no longer sets the network, and two
                    ' tags are added, <MsgExtID> and <MsgChannel>.
                    Case 4, 5, 6

                        ' Read the script file. Process the msg and loops.
                        Dim state As TxMsgScriptFileProcessingState = TxMsgScriptFileProcessingState.NOT_STARTED
                        Dim scriptLoopCount As Integer
                        While (sr.EndOfStream = False)
                            s = sr.ReadLine

                            ' Look for a specific string
                            If s.Contains("<StartTxScript>") Then
                                If state = TxMsgScriptFileProcessingState.NOT_STARTED Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        i = CInt(s) - 1
                                        state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<StartTxScript>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<StartTxScript>' cannot occur before '<EndTxScript>'")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<EndTxScript>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        If i = CInt(s) - 1 Then
                                            txScriptValid(i) = True

                                            ' Add the script enable checkbox
                                            ' and the run button to the form.
                                            SetTxDisplayControls(i, True)
                                            state = TxMsgScriptFileProcessingState.NOT_STARTED
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<EndTxScript>' index must match '<StartTxScript> index.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<EndTxScript>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<EndTxScript>' cannot occur before '<StartTxScript>'")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Script Name>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    txScriptName(i) = s
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Script Name>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Sequential>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    scriptLoopCount = CInt(s)
                                    If scriptLoopCount = 1 Then
                                        txScriptRunAsSequence(i) = True
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Sequential>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<Loop>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    scriptLoopCount = CInt(s)
                                    If scriptLoopCount = 1 Then
                                        txScriptLoopBack(i) = True
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<Loop>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<StartMsgDef>") Then
                                If state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        j = CInt(s) - 1
                                        ReDim Preserve txScriptMsgArray(i)(j)
                                        txScriptMsgArray(i)(j) = New LongCANMsg(1785, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended)
                                        state = TxMsgScriptFileProcessingState.MSG_PROCESSING
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<StartMsgDef>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<StartMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<EndMsgDef>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        If j = CInt(s) - 1 Then
                                            ' Closing a message only returns to script state. The
                                            ' network stays as <MsgChannel> set it, or as
                                            ' constructed if the block had no channel tag.
                                            state = TxMsgScriptFileProcessingState.TX_SCRIPT_PROCESSING
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<EndMsgDef>' index must match '<StartMsgDef> index.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<EndMsgDef>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<EndMsgDef>' cannot occur outside of '<Start/EndTxScript> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgID>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric("&H" & s) Then
                                        txScriptMsgArray(i)(j).m_dwID = CInt("&H" & s)
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgID>' must be followed by a hex integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgID>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If

                            ElseIf s.Contains("<MsgExtID>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric("&H" & s) Then
                                        ' Only a zero value changes the message, setting m_idType
                                        ' to E_ID; any other valid hex value leaves the ID type as
                                        ' constructed.
                                        If CDbl("&H" & s) = 0 Then
                                            txScriptMsgArray(i)(j).m_idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.E_ID
                                        End If

                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgExtID>' must be followed by a hex integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgExtID>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If

                            ElseIf s.Contains("<MsgLength>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        txScriptMsgArray(i)(j).m_bDLC = CByte(s)
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgLength>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgLength>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgTag>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    txScriptMsgArray(i)(j).MyTag = s
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgTag>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgInterval>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = s.Remove(0, s.IndexOf(">") + 1)
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        txScriptMsgArray(i)(j).m_dblTime = CDbl(s) / 1000
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgInterval>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgInterval>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgData>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    strTmp = s.Split(","c)
                                    For k = 0 To strTmp.Count - 1 Step 1
                                        If IsNumeric("&H" & strTmp(k)) Then
                                            txScriptMsgArray(i)(j).m_bData(k) = CByte("&H" & strTmp(k))
                                        Else
                                            MsgBox("Error processing " & fileName & ". '<MsgData>' must be followed by comma-separated hex bytes.")
                                            sr.Close()
                                            Return False
                                        End If
                                    Next
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgData>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If
                            ElseIf s.Contains("<MsgChannel>") Then
                                If state = TxMsgScriptFileProcessingState.MSG_PROCESSING Then
                                    s = Trim(s.Remove(0, s.IndexOf(">") + 1))
                                    s = Trim(s)
                                    If IsNumeric(s) Then
                                        ' The channel is decimal and stored in m_Network, so
                                        ' "<MsgChannel> 2" stores 2.
                                        txScriptMsgArray(i)(j).m_Network = CInt(s)
                                    Else
                                        MsgBox("Error processing " & fileName & ". '<MsgChannel>' must be followed by an integer.")
                                        sr.Close()
                                        Return False
                                    End If
                                Else
                                    MsgBox("Error processing " & fileName & ". '<MsgChannel>' cannot occur outside of '<Start/EndMsgDef> blocks.")
                                    sr.Close()
                                    Return False
                                End If

                            End If
                        End While

                    ' Version 0 (which covers files with no version tag) and any version not
                    ' listed read no scripts from the file, yet still reach the version check
                    ' below.
                    Case Else

                End Select
                ' The reader is closed before the rewrite step, so the file is no longer held open
                ' by this method when SaveScript is called.
                sr.Close()
                ' Re-write the script file to update it to the newest version.
                If CStr(fileVersion) <> SCRIPT_FILE_VERSION Then
                    ' The file is rewritten when its version, compared as text with
                    ' SCRIPT_FILE_VERSION, differs. Slots 0 to 8 are checked, so script numbers 1
                    ' to 9 are saved, each with its name, 1-based number, and sequence and loop
                    ' flags. i is reused as the slot counter because parsing has finished with it.
                    For i = 0 To 8
                        ' The check reads the form-level flag for each slot, so a slot flagged
                        ' valid before this call is saved as well.
                        If txScriptValid(i) Then
                            SaveScript(txScriptName(i), i + 1, True, txScriptRunAsSequence(i), txScriptLoopBack(i))
                        End If
                    Next
                End If
            End If
        Else
            ' A missing folder is the only case that returns False without a message box.
            Return False
        End If

        ' True is returned whenever no structural error was reported, which includes a missing
        ' file and a version with no reader.
        Return True
    End Function


End Class
