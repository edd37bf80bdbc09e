Imports LongCanMsgLib
Imports RavenVBJ1939Stack

Public Class AutomationScriptClass

    ''' <summary>
    ''' Script progress state. ProcessAutomationScript reads it to refuse a new run while one is
    ''' active, and most commands check it to decide whether they may act.
    ''' </summary>
    Public Enum AUTOMATION_STATE_ENUM
        AS_SCRIPT_NOT_STARTED
        AS_WAITING_FOR_VERSION
        AS_TX_MSG_STARTED
        AS_TX_MSG_COMPLETED
        AS_IDLE
        AS_SCRIPT_FINISHED
        AS_ERROR
        AS_ON_EVENT
    End Enum

    Public Enum LOGGING_STATE_ENUM
        LS_NOT_STARTED
        LS_FILENAME_SET
        LS_LOGGING
        LS_STOPPED
    End Enum

    Public Enum EVENT_ACTION_ENUM
        TX_MSG
        MA_READ_REQ
    End Enum

    Public Enum ON_EVENT_ENUM
        ON_RX_MSG
        ON_TX_MSG
        ON_TIMER
    End Enum

    ''' <summary>
    ''' One OnRxMsg block: the filter that triggers it and the actions run in order on each match.
    ''' </summary>
    Public Structure EventTriggerStruct
        Dim eventTriggerType As ON_EVENT_ENUM
        Dim eventTrigger As Object
        Dim actions As List(Of EventActionStruct)
    End Structure

    ''' <summary>
    ''' thingToDo holds a LongCANMsg for TX_MSG or a List(Of MARequestStruct) for MA_READ_REQ, and
    ''' ProcessActions casts it by actionType.
    ''' </summary>
    Public Structure EventActionStruct
        Dim actionType As EVENT_ACTION_ENUM
        Dim thingToDo As Object
    End Structure
    ''' <summary>
    ''' Registered event blocks. The script thread clears and adds to it while RxMsgHandler walks
    ''' it, and both do so under SyncLock on this list.
    ''' </summary>
    Private onEventList As List(Of EventTriggerStruct)

    ''' <summary>
    ''' Receive filter built from an OnRxMsg line. The masks and the "X" characters in data mark the
    ''' parts CheckCANMsgFilter ignores.
    ''' </summary>
    Public Class CanMsgFilterClass
        Public channel As Object
        Public channelMask As Boolean
        Public msgID As Integer
        Public msgIDMask As Integer
        Public dataLength As Integer
        Public dataLengthMask As Integer
        Public data As String()
    End Class

    ''' <summary>
    ''' Logging is only requested through these events. Log Start raises RequestStartLogging with
    ''' the resolved file name, and the listener does the actual writing.
    ''' </summary>
    Public Event RequestStartLogging(ByVal fileName As String)
    Public Event RequestStopLogging()
    ''' <summary>
    ''' Set to AS_SCRIPT_FINISHED only at the end of the script thread, which lets
    ''' ProcessAutomationScript accept another run.
    ''' </summary>
    Private automationState As AUTOMATION_STATE_ENUM = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED
    Private loggingState As LOGGING_STATE_ENUM
    ''' <summary>
    ''' Target hex file for memory-read results. It is a single field set while Mem...ReadRequest
    ''' lines are parsed, so every completion writes to the name from the most recently parsed such
    ''' line.
    ''' </summary>
    Private mFileToWrite As String
    ''' <summary>
    ''' Session ID returned by InitializeMAReqSession. MemAccessOpCompleteWindow ignores completions
    ''' for any other ID, so only the latest started read is handled.
    ''' </summary>
    Private mMAActiveID As Integer = 0
    ''' <summary>
    ''' Path of the script file. Its folder is put in front of output file names that contain no
    ''' backslash.
    ''' </summary>
    Private mScriptFileName As String

    Private scriptName As String
    Public ReadOnly Property MyScriptName() As String
        Get
            Return scriptName
        End Get
    End Property
    Private automationScript As List(Of String)
    Private AutomationScriptThread As Threading.Thread

    Private mECUPartner As ECUPartner = Nothing
    ''' <summary>
    ''' The name is passed back unchanged in AutomationScriptComplete so listeners can tell which
    ''' script finished.
    ''' </summary>
    Public Sub New(Optional ByVal automationScriptName As String = Nothing)
        If IsNothing(automationScriptName) Then
            scriptName = Nothing
        Else
            scriptName = automationScriptName
        End If
        onEventList = New List(Of EventTriggerStruct)
    End Sub
    ''' <summary>
    ''' Starts a run only when no run is active and returns False otherwise. The list is read by
    ''' index on the new thread, so it should not be changed while the run is going.
    ''' </summary>
    Public Function ProcessAutomationScript(ByRef lAutomationScript As List(Of String), _
                                            Optional ByVal lECURef As ECUPartner = Nothing, _
                                            Optional ByVal lScriptFileName As String = Nothing) As Boolean
        If automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED Or automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED Then
            mECUPartner = lECURef
            automationScript = lAutomationScript
            mScriptFileName = lScriptFileName
            AutomationScriptThread = New Threading.Thread(AddressOf Thread_AutomationScriptThread)
            AutomationScriptThread.Name = "Automation Thread"
            AutomationScriptThread.Start()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Raised at the end of the script thread when successful is set, and also from
    ''' MemAccessOpCompleteWindow when a tracked read finishes or fails.
    ''' </summary>
    Public Event AutomationScriptComplete(ByVal scriptName As String, ByVal successful As Boolean, ByRef ecuRef As ECUPartner)

    ''' <summary>
    ''' Processes each script line once, in order. Exit For in the message commands ends the whole
    ''' script early, while Continue For and the skipThisMsgIfError label skip only the current
    ''' line.
    ''' </summary>
    Private Sub Thread_AutomationScriptThread()
        Dim lineTag As String
        Dim successful As Boolean = False
        Dim fileNameString As String = ""
        Dim lineToProcess As String
        ' Holds the block being built between an On... line and its End line. EvActTx and
        ' EvtMemDirectReadRequest add their actions to its actions list.
        Dim tempOnEvent As New EventTriggerStruct With {.actions = New List(Of EventActionStruct)}

        loggingState = LOGGING_STATE_ENUM.LS_NOT_STARTED

        For lineNumber = 0 To automationScript.Count - 1

            lineToProcess = automationScript(lineNumber)
            ' GetLineTag takes lineToProcess ByRef and strips the tag from it, so from here on
            ' lineToProcess holds only the trimmed arguments. For example, "<Sleep> 250" becomes
            ' tag "Sleep" and text "250". A line without angle brackets gives Nothing, matches no
            ' Case and is ignored.
            lineTag = GetLineTag(lineToProcess)


            'Process tags -commands
            Select Case lineTag
                Case "RunScript" 'Start of automation script tag, cannot start in the middle of another running script

                    ' Acts only before or after a run; within a run the tag is ignored and
                    ' onEventList keeps its entries.
                    If automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED Or automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED Then
                        SyncLock onEventList
                            onEventList.Clear()
                        End SyncLock
                        'we have to wait for version tag so we know that automation script understandable
                        automationState = AUTOMATION_STATE_ENUM.AS_WAITING_FOR_VERSION
                    End If
                Case "Version"
                    If automationState = AUTOMATION_STATE_ENUM.AS_WAITING_FOR_VERSION And lineToProcess = "1.0.0.0" Then
                        automationState = AUTOMATION_STATE_ENUM.AS_IDLE
                    End If


                Case "Log SaveAs Prompt"
                    If automationState = AUTOMATION_STATE_ENUM.AS_IDLE And _
                        (loggingState = LOGGING_STATE_ENUM.LS_NOT_STARTED Or loggingState = LOGGING_STATE_ENUM.LS_STOPPED) Then
                        ' Builds the name later used by Log Start. It is accepted only while idle
                        ' and not logging.
                        fileNameString = lineToProcess
                        ' The date comes from the current culture's short date with slashes turned
                        ' into dots. The time uses the hr-HR short time pattern with colons turned
                        ' into dots, so 14:05 becomes "14.05" and makes a valid file name.
                        fileNameString = fileNameString.Replace(":DATE:", Date.Today.ToString("d").Replace("/", "."))
                        fileNameString = fileNameString.Replace(":TIME:", TimeOfDay.ToString("t", Globalization.CultureInfo.CreateSpecificCulture("hr-HR")).Replace(":", "."))
                        successful = True
                    End If
                Case "Log Start"
                    'Execute command only if state is AS_IDLE
                    If automationState = AUTOMATION_STATE_ENUM.AS_IDLE Then
                        If loggingState <> LOGGING_STATE_ENUM.LS_LOGGING Then
                            If fileNameString = "" Then
                                ' Without a prior SaveAs line, the name is a fixed user-data
                                ' folder plus date and time with no separator between them and a
                                ' ".txt" extension.
                                fileNameString = "C:\JohnAlyzerUserData\" & Date.Today.ToString("d").Replace("/", ".") & TimeOfDay.ToString("t", Globalization.CultureInfo.CreateSpecificCulture("hr-HR")).Replace(":", ".") & ".txt"
                            End If
                            RaiseEvent RequestStartLogging(fileNameString)
                        End If
                        successful = True
                    End If

                Case "TxMsgDef"
                    ' Line format is channel (decimal), ID (hex without prefix), DLC (decimal),
                    ' then DLC data bytes in hex. For example, "1,18FF00,2,0A,FF" sends ID
                    ' &h18FF00 on network 1 with bytes 0A FF.
                    Dim lMsg As New LongCANMsg(1785, Nothing, LongCANMsg.IDTypeEnum.CAN_PASSIVE_MSG)

                    Dim msgStringData() As String = lineToProcess.Split(",")
                    'first entry is channel, just try to apply the values, if conversion fails we'll check for the reason and if
                    'we can recover or what msg to throw
                    If IsNumeric(msgStringData(0)) Then
                        lMsg.m_Network = CType(msgStringData(0), Integer)
                    Else
                        MsgBox("Error processing message channel in automation script.")
                        ' Exit For here leaves the script loop, so the remaining script lines are
                        ' not run and the thread goes straight to its finishing steps.
                        Exit For
                    End If

                    ' Adding the "&h" prefix lets IsNumeric and CType read the field as
                    ' hexadecimal.
                    If IsNumeric("&h" & msgStringData(1)) Then
                        lMsg.m_dwID = CType("&h" & msgStringData(1), Integer)
                    Else
                        MsgBox("Error processing message ID in automation script.")
                        Exit For
                    End If

                    If IsNumeric(msgStringData(2)) Then
                        lMsg.m_bDLC = CType(msgStringData(2), Integer)
                    Else
                        MsgBox("Error processing message datalength in automation script.")
                        Exit For
                    End If

                    ' Reads exactly DLC data fields after the first three, so a DLC of 2 uses
                    ' fields 3 and 4.
                    For loopIndexCounter = 0 To lMsg.m_bDLC - 1
                        If IsNumeric("&h" & msgStringData(3 + loopIndexCounter)) Then
                            lMsg.m_bData(loopIndexCounter) = CByte("&h" & msgStringData(3 + loopIndexCounter))
                        Else
                            MsgBox("Error processing message data in automation script.")
                            Exit For
                        End If
                    Next
                    'Msg done, transmit
                    NetworkMgt.TxMsgHandler(lMsg, mECUPartner, NetworkMgt.NetworkInfo(lMsg.m_Network), Nothing)
                    successful = True

                Case "Sleep"
                    ' Blocks only the script thread for the given number of milliseconds, which
                    ' delays the lines after it. Event reactions in RxMsgHandler keep running in
                    ' the meantime.
                    System.Threading.Thread.Sleep(CInt(lineToProcess))

                Case "OnRxMsg"
                    ' A block may open only from idle, so blocks cannot nest. The state stays
                    ' AS_ON_EVENT until EndOnRxMsg, even if this line fails to parse.
                    If automationState = AUTOMATION_STATE_ENUM.AS_IDLE Then
                        automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT 'On rx message start block
                        tempOnEvent = New EventTriggerStruct With {.eventTriggerType = ON_EVENT_ENUM.ON_RX_MSG, _
                                                                  .actions = New List(Of EventActionStruct)}
                        Dim tempCANMsgFilter As New CanMsgFilterClass

                        'extract data from event string

                        Dim lineData() As String = lineToProcess.Split(",")
                        'first entry is channel, just try to apply the values, if conversion fails we'll check for the reason and if
                        'we can recover or what msg to throw

                        If lineData(0) = "X" Then
                            tempCANMsgFilter.channelMask = False
                        Else
                            tempCANMsgFilter.channelMask = True
                            tempCANMsgFilter.channel = lineData(0)
                        End If

                        Dim cleanMsgIDMask As String = lineData(1)
                        ' Turns each fixed digit into F and each wildcard into 0 to form the AND
                        ' mask. For example, "18FX" becomes mask &hFFF0 and ID &h18F0, so a
                        ' received ID &h18F5 matches because &h18F5 And &hFFF0 = &h18F0.
                        For hexDigitCounter = 0 To cleanMsgIDMask.Length - 1
                            If cleanMsgIDMask(hexDigitCounter) <> "X" Then _
                                Mid(cleanMsgIDMask, hexDigitCounter + 1, 1) = "F"
                        Next
                        cleanMsgIDMask = cleanMsgIDMask.Replace("X", "0")

                        If IsNumeric("&h" & cleanMsgIDMask) Then
                            ' The AND with &H7FFFFFFF keeps the value within the positive Integer
                            ' range before it is stored in msgIDMask.
                            tempCANMsgFilter.msgIDMask = CUInt("&h" & cleanMsgIDMask) And &H7FFFFFFFUI
                        Else
                            MsgBox("Error creating MsgIDMask filter string at " & lineNumber)
                            Continue For
                        End If

                        ' Wildcards become 0 so the stored ID matches the masked received ID,
                        ' since masked-out bits are always 0 on both sides.
                        cleanMsgIDMask = lineData(1).Replace("X", "0")
                        If IsNumeric("&h" & cleanMsgIDMask) Then
                            tempCANMsgFilter.msgID = CInt("&h" & cleanMsgIDMask)
                        Else
                            MsgBox("Error creating MsgID filter string at " & lineNumber)
                            Continue For
                        End If

                        If lineData(2).Contains("X") Then
                            tempCANMsgFilter.dataLengthMask = 0
                        Else
                            ' &HFFFFFFFF as an Integer literal is used as a flag that the length
                            ' must match. CheckCANMsgFilter compares against the same literal, and
                            ' 0 means any length.
                            tempCANMsgFilter.dataLengthMask = &HFFFFFFFF
                            tempCANMsgFilter.dataLength = CInt(lineData(2))
                        End If

                        ' One slot per field after the third. A line with only three fields gives
                        ' an empty array, which matches any data.
                        ReDim tempCANMsgFilter.data(lineData.Length - 3 - 1)
                        For dataLoopCounter = 3 To lineData.Length - 1
                            If lineData(dataLoopCounter).Length = 2 Then
                                tempCANMsgFilter.data(dataLoopCounter - 3) = lineData(dataLoopCounter)
                            Else
                                MsgBox("Msg data length in 'OnRxMsg' must be 2 characters")
                                ' Jumps to the end of the loop body before eventTrigger is set.
                                ' The block stays open, but EndOnRxMsg will not register it.
                                GoTo skipThisMsgIfError
                            End If

                        Next
                        tempOnEvent.eventTrigger = tempCANMsgFilter


                    Else
                        ' Reached when OnRxMsg appears before a valid Version line or inside an
                        ' open block. lineNumber is the zero-based index in the script list.
                        MsgBox("Invalid command 'OnRxMsg' at line " & lineNumber)
                    End If

                Case "EvActTx"
                    ' Uses the same field format and hex parsing as TxMsgDef, but the message is
                    ' stored in the open block and sent each time the block's filter matches.
                    If automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT Then
                        'we are in on event block, add action
                        Dim lMsg As New LongCANMsg(1785, Nothing, LongCANMsg.IDTypeEnum.CAN_PASSIVE_MSG)

                        Dim msgStringData() As String = lineToProcess.Split(",")
                        'first entry is channel, just try to apply the values, if conversion fails we'll check for the reason and if
                        'we can recover or what msg to throw
                        If IsNumeric(msgStringData(0)) Then
                            lMsg.m_Network = CType(msgStringData(0), Integer)
                        Else
                            MsgBox("Error processing message channel in automation script.")
                            Exit For
                        End If

                        If IsNumeric("&h" & msgStringData(1)) Then
                            lMsg.m_dwID = CType("&h" & msgStringData(1), Integer)
                        Else
                            MsgBox("Error processing message ID in automation script.")
                            Exit For
                        End If

                        If IsNumeric(msgStringData(2)) Then
                            lMsg.m_bDLC = CType(msgStringData(2), Integer)
                        Else
                            MsgBox("Error processing message datalength in automation script.")
                            Exit For
                        End If

                        For loopIndexCounter = 0 To lMsg.m_bDLC - 1
                            If IsNumeric("&h" & msgStringData(3 + loopIndexCounter)) Then
                                lMsg.m_bData(loopIndexCounter) = CByte("&h" & msgStringData(3 + loopIndexCounter))
                            Else
                                MsgBox("Error processing message data in automation script.")
                                Exit For
                            End If
                        Next

                        Dim action As New EventActionStruct
                        action.actionType = EVENT_ACTION_ENUM.TX_MSG
                        action.thingToDo = lMsg
                        ' tempOnEvent is a structure, but actions is a list reference, so this Add
                        ' also reaches the copy stored later by EndOnRxMsg.
                        tempOnEvent.actions.Add(action)
                    Else
                        MsgBox("Invalid command 'EvActTx' at line " & lineNumber & ". This command must follow an 'On....' command.")
                    End If


                ' A block is registered only here, so an OnRxMsg block with no closing EndOnRxMsg
                ' never reacts to messages, nor does one whose OnRxMsg line had a bad field.
                Case "EndOnRxMsg"
                    If automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT Then
                        automationState = AUTOMATION_STATE_ENUM.AS_IDLE
                        SyncLock onEventList
                            ' Adds a copy of the structure that shares the same actions list. A
                            ' later OnRxMsg creates a new list, so earlier blocks are not
                            ' affected.
                            If Not IsNothing(tempOnEvent.eventTrigger) Then onEventList.Add(tempOnEvent)
                        End SyncLock
                    Else
                        MsgBox("Invalid command 'EndOnRxMsg' at line " & lineNumber)
                    End If


                Case "EvtMemDirectReadRequest"
                    If automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT Then
                        If Not IsNothing(mECUPartner) Then

                            'Direct read, extract data from string
                            If lineToProcess.Contains("""") Then
                                Dim filename As String = lineToProcess.Substring(lineToProcess.IndexOf(""""))
                                filename = filename.Remove(filename.LastIndexOf(""""))
                                filename = filename.Trim(""""c)
                                filename = filename.Replace(":TAG_ID_NUM_BASE:", CStr(Network.jGetSerialNo(mECUPartner.name) And &HFFFF))
                                filename = filename.Replace(":TAG_ID_NUM_FULL:", CStr(Network.jGetSerialNo(mECUPartner.name)))
                                filename = filename.Replace(":TAG_ISO_NAME:", Hex(mECUPartner.name))
                                filename = filename.Replace(":TAG_APP_SFT_VERSION:", mECUPartner.GetAppVersionFromSftID())
                                ' A name containing a backslash is used as written. Otherwise it
                                ' is placed in the script file's folder. If there is no backslash
                                ' and no script file name, mFileToWrite keeps its previous value.
                                If filename.Contains("\") Then
                                    mFileToWrite = filename
                                ElseIf Not IsNothing(mScriptFileName) Then
                                    Dim scriptPath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOfAny("\/".ToCharArray()) + 1)
                                    filename = scriptPath & filename
                                    mFileToWrite = filename
                                End If
                                ' Cuts the name at its last slash or backslash to get the folder,
                                ' so "C:\data\a.hex" gives "C:\data". Math.Max turns a missing
                                ' separator (-1) into 0, which leaves "".
                                filename = filename.Remove(Math.Max(filename.LastIndexOfAny("\/".ToCharArray()), 0))
                                If filename <> "" AndAlso Not System.IO.Directory.Exists(filename) Then
                                    System.IO.Directory.CreateDirectory(filename)
                                End If
                            End If

                            Dim tempMARequest As List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct)
                            tempMARequest = New List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct)

                            Dim dataOK As Boolean = True
                            Dim tempStartIndex As Integer = 0
                            Dim tempStopIndex As Integer = lineToProcess.Length

                            ' The address list is taken from between the first "{" and the last
                            ' "}".
                            If lineToProcess.Contains("{") And lineToProcess.Contains("}") Then
                                tempStartIndex = lineToProcess.IndexOf("{")
                                tempStopIndex = lineToProcess.LastIndexOf("}")
                            End If

                            ' Entries are separated by ";" and each is "address, length", with
                            ' "0x" rewritten to "&H" so CInt reads hex. For example, "0x1000, 16;
                            ' 0x2000,8" gives two requests: (&H1000, 16) and (&H2000, 8).
                            For Each MARequest As String In lineToProcess.Substring(tempStartIndex + 1 _
                                                                                    , tempStopIndex - tempStartIndex - 1).Split(";"c)
                                Dim tempRequest() As String = MARequest.Split(","c)
                                If tempRequest.Length >= 2 Then
                                    tempRequest(0) = tempRequest(0).Trim(" "c).Replace("0x", "&H")
                                    tempRequest(1) = tempRequest(1).Trim(" "c).Replace("0x", "&H")

                                    If IsNumeric(tempRequest(0)) AndAlso IsNumeric(tempRequest(1)) Then
                                        tempMARequest.Add(ExtractAndCreateMAReadRequest(CInt(tempRequest(0)), CInt(tempRequest(1))))
                                    Else
                                        dataOK = False
                                        MsgBox("Format Is 'Address, Length' for type '" _
                                                   & lineTag & "' at line " & lineNumber & " is not correct.")
                                    End If
                                Else
                                    dataOK = False
                                    MsgBox("String format following '" & lineTag & "' at line " _
                                           & lineNumber & " is not correct.")
                                End If
                            Next
                            ' One bad entry drops the whole action, even though the valid entries
                            ' before it were parsed.
                            If dataOK Then
                                ' The read is sent each time the block's message arrives.
                                Dim action As New EventActionStruct
                                action.actionType = EVENT_ACTION_ENUM.MA_READ_REQ
                                action.thingToDo = tempMARequest
                                tempOnEvent.actions.Add(action)
                            End If
                        Else
                            MsgBox("Memory access event in '" & lineTag & "' at line " & lineNumber & " must have a referenced ECU.")

                        End If
                    Else
                        MsgBox("Invalid command 'EvtMemDirectReadRequest' at line " & lineNumber & ". This command must follow an 'On....' command.")
                    End If

                Case "MemDirectReadRequest"

                    ' Same file name and address parsing as EvtMemDirectReadRequest, but the read
                    ' session starts right away instead of being attached to an event block.
                    If Not IsNothing(mECUPartner) Then
                        'Direct read, extract data from string
                        If lineToProcess.Contains("""") Then
                            Dim filename As String = lineToProcess.Substring(lineToProcess.IndexOf(""""))
                            filename = filename.Remove(filename.LastIndexOf(""""))
                            filename = filename.Trim(""""c)
                            filename = filename.Replace(":TAG_ID_NUM_BASE:", CStr(Network.jGetSerialNo(mECUPartner.name) And &HFFFF))
                            filename = filename.Replace(":TAG_ID_NUM_FULL:", CStr(Network.jGetSerialNo(mECUPartner.name)))
                            filename = filename.Replace(":TAG_ISO_NAME:", Hex(mECUPartner.name))
                            filename = filename.Replace(":TAG_APP_SFT_VERSION:", mECUPartner.GetAppVersionFromSftID())
                            If filename.Contains("\") Then
                                mFileToWrite = filename
                            ElseIf Not IsNothing(mScriptFileName) Then
                                Dim scriptPath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOfAny("\/".ToCharArray()) + 1)
                                filename = scriptPath & filename
                                mFileToWrite = filename
                            End If
                            ' Creates the output folder before the read starts so the hex file can
                            ' be written when data arrives; a name with no folder needs none.
                            filename = filename.Remove(Math.Max(filename.LastIndexOfAny("\/".ToCharArray()), 0))
                            If filename <> "" AndAlso Not System.IO.Directory.Exists(filename) Then
                                System.IO.Directory.CreateDirectory(filename)
                            End If
                        End If

                        Dim tempMARequest As List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct)
                        tempMARequest = New List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct)

                        Dim dataOK As Boolean = True
                        Dim tempStartIndex As Integer = 0
                        Dim tempStopIndex As Integer = lineToProcess.Length

                        If lineToProcess.Contains("{") And lineToProcess.Contains("}") Then
                            tempStartIndex = lineToProcess.IndexOf("{")
                            tempStopIndex = lineToProcess.LastIndexOf("}")
                        End If

                        For Each MARequest As String In lineToProcess.Substring(tempStartIndex + 1 _
                                                                                , tempStopIndex - tempStartIndex - 1).Split(";"c)
                            Dim tempRequest() As String = MARequest.Split(","c)
                            If tempRequest.Length >= 2 Then
                                tempRequest(0) = tempRequest(0).Trim(" "c).Replace("0x", "&H")
                                tempRequest(1) = tempRequest(1).Trim(" "c).Replace("0x", "&H")

                                If IsNumeric(tempRequest(0)) AndAlso IsNumeric(tempRequest(1)) Then
                                    tempMARequest.Add(ExtractAndCreateMAReadRequest(CInt(tempRequest(0)), CInt(tempRequest(1))))
                                Else
                                    dataOK = False
                                    MsgBox("Format Is 'Address, Length' for type '" _
                                               & lineTag & "' at line " & lineNumber & " is not correct.")
                                End If
                            Else
                                dataOK = False
                                MsgBox("String format following '" & lineTag & "' at line " _
                                            & lineNumber & " is not correct.")
                            End If
                        Next
                        If dataOK Then
                            ' Removing before adding keeps exactly one subscription even if this
                            ' instance already handles the event. RemoveHandler on a handler that
                            ' is not attached does nothing.
                            RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            AddHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            ' The returned ID is what MemAccessOpCompleteWindow checks, so it must
                            ' be stored before any completion for this session is handled.
                            mMAActiveID = mECUPartner.ma.InitializeMAReqSession(tempMARequest, 2000, Nothing, Nothing, Nothing)
                        End If
                    Else
                        MsgBox("Memory access event in '" & lineTag & "' at line " & lineNumber & " must have a referenced ECU.")

                End If
            End Select

skipThisMsgIfError:
        Next

        ' Keeps the state out of AS_SCRIPT_FINISHED for another second, so ProcessAutomationScript
        ' still refuses a new run during that time.
        Threading.Thread.Sleep(1000)
        automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED
        ' successful is set only by the logging and TxMsgDef commands. A script that only starts
        ' memory reads reports completion through MemAccessOpCompleteWindow instead.
        If successful Then RaiseEvent AutomationScriptComplete(scriptName, True, mECUPartner)
    End Sub
    ''' <summary>
    ''' Returns the text between the first "&lt;" and the next "&gt;", and rewrites the caller's
    ''' line to the trimmed text after the first "&gt;". A line missing either bracket returns
    ''' Nothing and is left unchanged.
    ''' </summary>
    Private Shared Function GetLineTag(ByRef line As String) As String

        Dim lineTag As String = Nothing
        If line.Contains("<") And line.Contains(">") Then
            lineTag = line.Substring(line.IndexOf("<") + 1)
            lineTag = lineTag.Remove(lineTag.IndexOf(">"))
            line = line.Substring(line.IndexOf(">") + 1)
            line = line.Trim
        End If

        Return lineTag
    End Function

    ''' <summary>
    ''' Runs every matching block's actions while holding the lock, so the script thread's Clear or
    ''' Add on onEventList waits until the actions are done. It always returns True.
    ''' </summary>
    Public Function RxMsgHandler(ByRef lMsg As LongCANMsg) As Boolean

        'Check if the details of each RxMsg event correspond to this message,
        'if so, execute its actions

        SyncLock onEventList
            For Each onEventCheck As EventTriggerStruct In onEventList
                ' Only ON_RX_MSG entries are checked, and their eventTrigger is always a
                ' CanMsgFilterClass, because only OnRxMsg registers blocks.
                If onEventCheck.eventTriggerType = ON_EVENT_ENUM.ON_RX_MSG Then


                    If CheckCANMsgFilter(lMsg, CType(onEventCheck.eventTrigger, CanMsgFilterClass)) Then
                        ProcessActions(onEventCheck.actions)
                    End If
                End If
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Checks channel, then length, then masked ID, then data, and stops at the first mismatch. The
    ''' channel is compared only when channelMask is True, and the length only when dataLengthMask
    ''' has the match flag.
    ''' </summary>
    Private Function CheckCANMsgFilter(ByRef lMsg As LongCANMsg, ByRef filter As CanMsgFilterClass) As Boolean
        Dim result As Boolean = True
        'Check for correspondence
        If filter.channelMask AndAlso Not lMsg.m_Network = filter.channel Then
            result = False
            'Channel does not correspond
        ElseIf filter.dataLengthMask = &HFFFFFFFF AndAlso Not lMsg.m_bDLC = filter.dataLength Then
            result = False
            'DL does exist and does not correspond
        ElseIf Not (lMsg.m_dwID And filter.msgIDMask) = filter.msgID Then
            result = False
            'ID does not correspond
        Else

            'Add extra variable if DLC is masked due to the possibility
            'of having MSG with shorter length, but identified with same ID...
            For i = 0 To filter.data.Length - 1
                If lMsg.m_bDLC > i Then
                    Dim dataByteChar As Char()
                    dataByteChar = filter.data(i).ToCharArray
                    Dim compareData As Char()
                    ' The received byte becomes two uppercase hex characters, so &h0A gives "0A".
                    ' Filter characters are compared case-sensitively, which means lowercase hex
                    ' digits in the script never match.
                    compareData = Hex(lMsg.m_bData(i)).PadLeft(2, "0"c).ToCharArray

                    'Check first nibble
                    If dataByteChar(0) <> "X" AndAlso Not dataByteChar(0) = compareData(0) Then
                        result = False
                        Exit For
                    End If
                    'Check second nibble
                    If dataByteChar(1) <> "X" AndAlso Not dataByteChar(1) = compareData(1) Then
                        result = False
                        Exit For
                    End If
                Else
                    'Msg too short
                    result = False
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Splits a 32-bit address into the pointer extension (top byte) and the 24-bit pointer. For
    ''' example, &amp;H12345678 gives extension &amp;H12 and pointer &amp;H345678, and
    ''' MemAccessOpCompleteWindow joins them back the same way.
    ''' </summary>
    Private Function ExtractAndCreateMAReadRequest(ByVal address As Integer, ByVal length As Integer) As RavenVBJ1939Stack.MemAccess.MARequestStruct
        Dim maReadRequest As New RavenVBJ1939Stack.MemAccess.MARequestStruct With
           {.command = RavenVBJ1939Stack.MemAccess.MACommandByteEnum.READ_KEY_WORD_FOR_2_BYTES,
            .pointerType = RavenVBJ1939Stack.MemAccess.MAPointerType.PHYSICAL_CONSTANT_ADDRESS,
            .pointer = address}
        maReadRequest.pointerExtension = CByte((maReadRequest.pointer >> 24) And &HFF)
        maReadRequest.pointer = maReadRequest.pointer And &HFFFFFF
        maReadRequest.lengthRequested = length
        Return maReadRequest
    End Function

    ''' <summary>
    ''' Process actions from event trigger
    ''' </summary>
    Private Function ProcessActions(ByRef actionList As List(Of EventActionStruct)) As Boolean
        ' Actions run in the order they appeared in the block. Each TX_MSG action sends the same
        ' stored message object every time the block matches.
        If actionList.Count > 0 Then
            For i = 0 To actionList.Count - 1
                Select Case actionList(i).actionType
                    Case EVENT_ACTION_ENUM.TX_MSG
                        Dim msg As LongCANMsg = CType(actionList(i).thingToDo, LongCANMsg)
                        NetworkMgt.TxMsgHandler(msg, mECUPartner, NetworkMgt.NetworkInfo(msg.m_Network), Nothing)
                    Case EVENT_ACTION_ENUM.MA_READ_REQ
                        Dim tempCMD As List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct) = CType(actionList(i).thingToDo, List(Of RavenVBJ1939Stack.MemAccess.MARequestStruct))
                        ' After a read finishes, mECUPartner is Nothing, so later event-triggered
                        ' reads are skipped until ProcessAutomationScript sets a partner again.
                        If Not IsNothing(mECUPartner) Then
                            RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            AddHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            mMAActiveID = mECUPartner.ma.InitializeMAReqSession(tempCMD, 2000, Nothing, Nothing, Nothing)
                        End If
                End Select

            Next
        End If
        Debug.WriteLine("Event returned value!")
        Return True
    End Function

    Private Sub MemAccessOpCompleteWindow(ByRef info As RavenVBJ1939Stack.MemAccess.MARequestStruct, _
                                          ByRef data As Byte(), _
                                          ByVal ID As Integer, ByVal status As RavenVBJ1939Stack.MemAccess.MAOpStatus)
        ' Completions for other sessions are ignored, because only the ID from the latest
        ' InitializeMAReqSession is kept.
        If ID = mMAActiveID Then
            Dim saveStartAddress As Boolean = False
            ' Only full content or a failure ends the session. It unsubscribes, reports the result
            ' and drops the ECU reference. Any other status keeps the handler attached.
            If status = RavenVBJ1939Stack.MemAccess.MAOpStatus.MA_OK_MSG_FULL_CONTENT_AVAILABLE Then
                RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                saveStartAddress = True
                RaiseEvent AutomationScriptComplete(scriptName, True, mECUPartner)
                mECUPartner = Nothing
            ElseIf status = RavenVBJ1939Stack.MemAccess.MAOpStatus.MA_FAIL_REQ Then
                RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                RaiseEvent AutomationScriptComplete(scriptName, False, mECUPartner)
                mECUPartner = Nothing
            End If
            'proccess data and add it to the storage

            Dim memoryBlock As New LoadHexFile.ProgramLineData
            Dim LineData As New List(Of LoadHexFile.ProgramLineData)

            ' Rebuilds the full address from the extension byte and 24-bit pointer set by
            ' ExtractAndCreateMAReadRequest. For example, &H12 shifted left 24 bits Or &H345678
            ' gives &H12345678.
            memoryBlock.address = (CUInt(info.pointerExtension) << 24) Or info.pointer
            memoryBlock.length = CUInt(info.lengthRequested)
            memoryBlock.data = data
            LineData.Add(memoryBlock)

            ' In VB a Nothing string equals String.Empty, so no file is written if no
            ' Mem...ReadRequest line ever set a file name.
            If mFileToWrite <> String.Empty Then
                LoadHexFile.Make_IntelRecord_File(mFileToWrite, LoadHexFile.Reformat_Record_Data(LineData, LoadHexFile.Record_Length.RECORD_LENGTH16), True, saveStartAddress)
            End If
            'clean up
            LineData.Clear()
        End If
    End Sub
End Class
