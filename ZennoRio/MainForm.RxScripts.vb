' Keeps up to four receive scripts, each a saved pair of filter and trigger lists, in a tagged
' text file. InitializeRXScripting reads that file into the shared rxScriptName,
' rxScriptFilterArray, rxScriptTriggerArray and rxScriptValid arrays and shows each valid slot's
' controls. The load buttons copy a slot's lists into the filter and trigger list boxes.
' SaveRXScript updates one slot from those list boxes, or clears it, and then rewrites the whole
' file from every valid slot, so rxScriptFileName must be set before any save or remove. The same
' form code also gates trace playback messages through the filter list, copies list view rows to
' the clipboard, sets the preferred J1939 address, and writes an Intel hex file to an ECU chunk by
' chunk.
Option Explicit On
Imports System.IO
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports LongCanMsgLib
Imports CANInterfaceLib
Imports System.Text
Imports STCommDefs
Imports RavenIOClass
Imports RavenVBJ1939Stack
Imports STCANReadWrite
Imports ZedGraph

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' tObject is late bound, so any object with Columns and SelectedItems works. The header row
    ''' gets one extra tab after columns 5, 6 and 8 and three after column 7, while data rows get
    ''' one extra tab after sub-items 6 and 7, so the two row kinds are padded differently. The
    ''' result is tab-separated text with one line per selected row, and it replaces the clipboard
    ''' contents. With nothing selected, only the header line is copied.
    ''' </summary>
    Public Sub CopyTextFromCANMsgListView(tObject As Object)
        Dim copyString As New System.Text.StringBuilder
        ' This is the last column index, so a list with no columns skips the loop and leaves only
        ' the line break.
        Dim columnCount As Integer = tObject.Columns.Count - 1

        For i As Integer = 0 To columnCount
            copyString.Append(tObject.Columns(i).Text)
            copyString.Append(vbTab)
            Select Case i
                Case 5, 6, 8
                    copyString.Append(vbTab)
                Case 7
                    copyString.Append(vbTab)
                    copyString.Append(vbTab)
                    copyString.Append(vbTab)
            End Select
        Next
        copyString.Append(vbNewLine)

        Dim endIndex As Integer = tObject.SelectedItems.Count - 1
        For j As Integer = 0 To endIndex
            Dim subItemCount As Integer = tObject.SelectedItems(j).SubItems.Count - 1

            For i = 0 To subItemCount
                copyString.Append(tObject.SelectedItems(j).SubItems(i).Text)
                copyString.Append(vbTab)
                Select Case i
                    Case 6, 7
                        copyString.Append(vbTab)
                End Select
            Next
            copyString.Append(vbNewLine)
        Next

        My.Computer.Clipboard.SetText(copyString.ToString)

    End Sub

    ''' <summary>
    ''' Returns False at once when no CAN hardware is running; otherwise the result is whatever
    ''' TxMsgHandler reports.
    ''' </summary>
    Public Function TransmitMsgsFromTracePlayback(ByRef canMsgStruct_p As LongCANMsg) As Boolean
        TransmitMsgsFromTracePlayback = False

        If CANHardware.AnyHardwareRunning = True Then
            ' Filtering applies only when it is enabled and at least one filter exists. An enabled
            ' filter with an empty list lets every message through.
            If ckbx_EnableFiltering.CheckState = CheckState.Checked And cklstbx_Filters.Items.Count > 0 Then
                ' The matched filter name is not needed here, so a throwaway literal is passed for
                ' it.
                Dim filterListHit As Boolean = CheckFilterListBoxForMatch(canMsgStruct_p, cklstbx_Filters, "")
                ' Filter-in sends only messages that hit a checked filter, and filter-out sends
                ' only those that miss. For example, filter-out with a hit leaves the result
                ' False, so the message is not sent.
                If (radbut_FilterIn.Checked And filterListHit) Or (radbut_FilterOut.Checked And Not filterListHit) Then
                    TransmitMsgsFromTracePlayback = True
                End If
            Else
                TransmitMsgsFromTracePlayback = True
            End If

        End If
        If TransmitMsgsFromTracePlayback Then
            ' The message's own m_Network value picks the network info used for sending.
            TransmitMsgsFromTracePlayback = NetworkMgt.TxMsgHandler(canMsgStruct_p, Nothing, NetworkMgt.NetworkInfo(canMsgStruct_p.m_Network), Nothing)
        End If

    End Function

    ''' <summary>
    ''' True when canMsg matches a checked item of list; name then holds that item's PGN name part.
    ''' An item reads "Pri:p PF:ff PS:ss SA:aa D:d0,d1,d2,d3,d4,d5,d6,d7 Ch:c Name:text", each
    ''' value in hex, X or XX matching anything.
    ''' </summary>
    Private Function CheckFilterListBoxForMatch(ByVal canMsg As LongCANMsg, ByVal list As CheckedListBox, ByRef name As String) As Boolean
        ' Splits the 29-bit ID into priority (bits 26 to 28), PF (bits 16 to 23), PS (bits 8 to
        ' 15) and SA (bits 0 to 7), in the same order as the filter fields. For example, ID
        ' &H18FEF100 gives priority 6, PF &HFE, PS &HF1 and SA 0.
        Dim actual As New List(Of Long) From {(canMsg.m_dwID >> 26) And 7, (canMsg.m_dwID >> 16) And &HFF, (canMsg.m_dwID >> 8) And &HFF, canMsg.m_dwID And &HFF}
        For d As Integer = 0 To 7
            ' Bytes past the DLC become -1. A hex value in a filter can never equal -1, so on a
            ' short message only an X wildcard passes that byte.
            actual.Add(If(d < canMsg.m_bDLC, canMsg.m_bData(d), -1))
        Next
        For Each item As Object In list.CheckedItems
            ' Splitting into at most seven parts keeps spaces inside the trailing Name text. Only
            ' the text up to the first colon is stripped, so later colons stay in the value. Each
            ' checked item must have at least six fields, and seven if it matches.
            Dim fields() As String = CStr(item).Split(New Char() {" "c}, 7)
            For f As Integer = 0 To fields.Length - 1
                fields(f) = fields(f).Substring(fields(f).IndexOf(":") + 1)
            Next
            ' Positions line up with actual: four ID parts and then the comma-separated data
            ' bytes, so the data part is expected to hold eight values.
            Dim wanted As New List(Of String) From {fields(0), fields(1), fields(2), fields(3)}
            wanted.AddRange(fields(4).Split(","c))
            ' The channel is compared as text against CStr of m_Network rather than parsed as hex.
            Dim matches As Boolean = fields(5).StartsWith("X") OrElse fields(5) = CStr(canMsg.m_Network)
            For w As Integer = 0 To wanted.Count - 1
                ' A wildcard is detected only by an upper-case leading X. Every other value is
                ' parsed as hex, and any mismatch clears matches for this item.
                If Not wanted(w).StartsWith("X") AndAlso Convert.ToInt64(wanted(w), 16) <> actual(w) Then matches = False
            Next
            ' The first checked item that matches wins. When nothing matches, name is left
            ' unchanged.
            If matches Then
                name = fields(6)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each load button stores its 1-based slot number and replaces both list boxes with that
    ''' slot's saved lines.
    ''' </summary>
    Private Sub btnLDRxScript1_Click(sender As System.Object, e As System.EventArgs) Handles btnLDRxScript1.Click
        rxScriptSelected = 1
        UpdateRxListsFromScript(rxScriptSelected)
    End Sub
    Private Sub btnLDRxScript2_Click(sender As System.Object, e As System.EventArgs) Handles btnLDRxScript2.Click
        rxScriptSelected = 2
        UpdateRxListsFromScript(rxScriptSelected)
    End Sub
    Private Sub btnLDRxScript3_Click(sender As System.Object, e As System.EventArgs) Handles btnLDRxScript3.Click
        rxScriptSelected = 3
        UpdateRxListsFromScript(rxScriptSelected)
    End Sub
    Private Sub btnLDRxScript4_Click(sender As System.Object, e As System.EventArgs) Handles btnLDRxScript4.Click
        rxScriptSelected = 4
        UpdateRxListsFromScript(rxScriptSelected)
    End Sub

    ''' <summary>
    ''' index is the 0-based slot, and indexes outside 0 to 3 change nothing. The label text is
    ''' refreshed from rxScriptName even when the controls are being hidden.
    ''' </summary>
    Private Sub SetRxDisplayControls(index As Integer, status As Boolean)
        Select Case index
            Case 0
                lblRxScript1.Visible = status
                btnRemoveRxScript1.Visible = status
                btnLDRxScript1.Visible = status
                lblRxScript1.Text = rxScriptName(index)
            Case 1
                lblRxScript2.Visible = status
                btnRemoveRxScript2.Visible = status
                btnLDRxScript2.Visible = status
                lblRxScript2.Text = rxScriptName(index)
            Case 2
                lblRxScript3.Visible = status
                btnRemoveRxScript3.Visible = status
                btnLDRxScript3.Visible = status
                lblRxScript3.Text = rxScriptName(index)
            Case 3
                lblRxScript4.Visible = status
                btnRemoveRxScript4.Visible = status
                btnLDRxScript4.Visible = status
                lblRxScript4.Text = rxScriptName(index)
        End Select

    End Sub
    ''' <summary>
    ''' Hides all four slots first, so only slots that parse as valid end up visible. Returns False
    ''' only when the folder is missing; a missing file inside an existing folder still returns True
    ''' with nothing loaded. The shared arrays are not cleared beforehand, so entries not present in
    ''' the file stay in place.
    ''' </summary>
    Public Function InitializeRXScripting(fileName As String) As Boolean
        InitializeRXScripting = False
        Dim rxIndex As Integer
        Dim lineIndex As Integer
        lblRxScript1.Visible = False
        btnLDRxScript1.Visible = False
        btnRemoveRxScript1.Visible = False

        lblRxScript2.Visible = False
        btnLDRxScript2.Visible = False
        btnRemoveRxScript2.Visible = False

        lblRxScript3.Visible = False
        btnLDRxScript3.Visible = False
        btnRemoveRxScript3.Visible = False

        lblRxScript4.Visible = False
        btnLDRxScript4.Visible = False
        btnRemoveRxScript4.Visible = False

        ' fileName must contain a backslash, because the folder is taken as the text before the
        ' last one.
        Dim scriptFilePath As String = fileName.Substring(0, fileName.LastIndexOf("\"))

        If IO.Directory.Exists(scriptFilePath) Then

            If File.Exists(fileName) Then
                Dim sr As StreamReader = File.OpenText(fileName)

                '---------------------------------------------------
                ' Read file version of the selected file
                '---------------------------------------------------
                Dim fileVersion As Integer
                Dim line As String
                ' Because of the Exit While statements, this loop runs at most once. It scans
                ' forward to the first line containing the version tag.
                While Not sr.EndOfStream
                    line = sr.ReadLine
                    Dim searchString As String = "<Version>"
                    While (Not sr.EndOfStream) And (Not line.Contains(searchString))
                        line = sr.ReadLine
                    End While

                    ' Reaching the end of the stream here means no tag was found, or the tag was
                    ' the last line. Either case reads as version 0.
                    If sr.EndOfStream Then
                        ' Some kind of error; version info not found at start of file
                        fileVersion = 0
                        Exit While
                    Else
                        ' The tag is assumed to start the line, so "<Version>3" becomes 3.
                        fileVersion = CInt(line.Remove(0, searchString.Length))
                    End If
                    Exit While

                End While

                sr.Close()

                '------------------------------------------------
                ' Parse the file into the collection lists
                '-----------------------------------------------
                sr = File.OpenText(fileName)
                While Not sr.EndOfStream
                    line = sr.ReadLine

                    Dim hasScriptName As Boolean = False
                    Dim searchString As String = "<StartRxScript>"
                    ' Skips lines until a start tag is found. Running out of lines ends all
                    ' parsing.
                    While (Not sr.EndOfStream) And (Not line.Contains(searchString))
                        line = sr.ReadLine
                    End While

                    If sr.EndOfStream Then
                        ' No more scripts found
                        Exit While
                    Else
                        ' Slot numbers in the file are 1-based: "<StartRxScript>2" gives rxIndex
                        ' 1. The number must fall within the bounds of the shared arrays.
                        rxIndex = CInt(line.Remove(0, searchString.Length)) - 1
                    End If

                    ' Reads one line per pass until the matching end tag or the end of the file.
                    ' The start line itself is never re-examined.
                    While Not (line.Contains("<EndRxScript>") Or sr.EndOfStream)
                        'fill out the script here
                        line = sr.ReadLine
                        If line.Contains("<Script Name>") Then
                            ' Everything after the first ">" is the name, so leading indentation
                            ' does not matter.
                            rxScriptName(rxIndex) = line.Remove(0, line.IndexOf(">") + 1)
                            hasScriptName = True
                        End If

                        If line.Contains("<Filter Line ") Then
                            line = line.Replace("<Filter Line ", "")
                            lineIndex = CInt(Mid(line, 1, line.IndexOf(">"))) - 1
                            line = line.Remove(0, line.IndexOf(">") + 1)
                            ' Each line resizes the array to lineIndex + 1, so lines must come in
                            ' ascending order. A lower number after a higher one shrinks the array
                            ' and drops later entries, and numbering gaps leave Nothing entries.
                            ReDim Preserve rxScriptFilterArray(rxIndex)(lineIndex)
                            rxScriptFilterArray(rxIndex)(lineIndex) = line
                        End If

                        If line.Contains("<Trigger Line ") Then
                            line = line.Replace("<Trigger Line ", "")
                            ' Parsed the same way as filter lines, into the trigger array for this
                            ' slot.
                            lineIndex = CInt(Mid(line, 1, line.IndexOf(">"))) - 1
                            line = line.Remove(0, line.IndexOf(">") + 1)
                            ReDim Preserve rxScriptTriggerArray(rxIndex)(lineIndex)
                            rxScriptTriggerArray(rxIndex)(lineIndex) = line
                        End If

                        searchString = "<EndRxScript>"
                        If line.Contains(searchString) Then
                            ' The end tag is assumed to start the line, leaving only its number,
                            ' so this line no longer satisfies the outer loop's end test.
                            line = line.Remove(0, searchString.Length)
                            If hasScriptName = False Then
                                ' Without a name line, the slot is named by its 1-based number;
                                ' slot index 2 becomes "3".
                                rxScriptName(rxIndex) = CStr(rxIndex + 1)
                            End If

                            ' A slot counts as valid only when the end number matches its start
                            ' number. On a mismatch, reading continues in search of a matching end
                            ' tag.
                            If CInt(line) = rxIndex + 1 Then
                                ' This is End of Script not generated by hit on end of file 
                                rxScriptValid(rxIndex) = True
                                SetRxDisplayControls(rxIndex, True)
                                Exit While
                            End If
                        End If

                        If sr.EndOfStream Then
                            ' No more scripts found
                            Exit While
                        End If
                    End While

                    If sr.EndOfStream Then
                        ' No more scripts found
                        Exit While
                    End If

                End While

                '-------------------------------------------------------
                ' End of script parsing
                '-------------------------------------------------------
                sr.Close()
            End If


        Else
            ' No Script File Found


            Return False

        End If

        ' This point is reached whether or not the file existed.
        Return True
    End Function
    ''' <summary>
    ''' index is 1-based and accepted from 1 to 9, but only slots 1 to 4 are written to the file or
    ''' shown. removeAdd True copies the current list boxes into the slot; False marks the slot
    ''' invalid. Either way, the whole file is then rewritten.
    ''' </summary>
    Public Function SaveRXScript(scriptName As String, index As Integer, removeAdd As Boolean) As Boolean

        Dim scriptFilePath As String = rxScriptFileName.Substring(0, rxScriptFileName.LastIndexOf("\"))
        ' The file name part keeps its leading backslash, so joining it to the folder rebuilds the
        ' full path.
        Dim scriptFileName As String = rxScriptFileName.Substring(rxScriptFileName.LastIndexOf("\"))
        If (index > 0 And index < 10) Then

            If removeAdd Then
                If cklstbx_Filters.Items.Count > 0 Then
                    Dim filtercount As Integer
                    ' The slot array is resized to exactly the list count, so a shorter list drops
                    ' old trailing entries. An empty list box skips this, leaving the slot's
                    ' earlier lines in place.
                    ReDim Preserve rxScriptFilterArray(index - 1)(cklstbx_Filters.Items.Count - 1)
                    For filtercount = 0 To cklstbx_Filters.Items.Count - 1
                        rxScriptFilterArray(index - 1)(filtercount) = CStr(cklstbx_Filters.Items(filtercount))
                    Next
                End If
                If cklstbx_Triggers.Items.Count > 0 Then
                    Dim filtercount As Integer
                    ReDim Preserve rxScriptTriggerArray(index - 1)(cklstbx_Triggers.Items.Count - 1)
                    For filtercount = 0 To cklstbx_Triggers.Items.Count - 1
                        rxScriptTriggerArray(index - 1)(filtercount) = CStr(cklstbx_Triggers.Items(filtercount))
                    Next
                End If
                rxScriptValid(index - 1) = True
                rxScriptName(index - 1) = scriptName
                SetRxDisplayControls(index - 1, True)
            Else
                'remove script
                ReDim Preserve rxScriptFilterArray(index - 1)(0)
                ReDim Preserve rxScriptTriggerArray(index - 1)(0)
                rxScriptValid(index - 1) = False
                SetRxDisplayControls(index - 1, False)
            End If




            Dim FILE_NAME As String
            Dim lineIndex As Integer

            Dim targetDir As String = scriptFilePath
            ' When the folder is missing, it is created and the file is written without a version
            ' line, which InitializeRXScripting then reads as version 0.
            If Directory.Exists(targetDir) Then
                FILE_NAME = targetDir & scriptFileName
                ' CreateText replaces any existing file, so every valid slot has to be written
                ' again here.
                Dim objWriter As StreamWriter = File.CreateText(FILE_NAME)

                ' The layout matches what InitializeRXScripting expects: a start tag with the
                ' 1-based slot, an indented name, filter and trigger lines numbered from 1, and an
                ' end tag with the same slot number.
                objWriter.WriteLine("<Version>" & SCRIPT_FILE_VERSION)
                For rxIndex As Integer = 0 To 3
                    If rxScriptValid(rxIndex) Then

                        objWriter.WriteLine("<StartRxScript>" & CStr(rxIndex + 1))
                        objWriter.WriteLine("   <Script Name>" & rxScriptName(rxIndex))
                        Dim entry As String
                        ' Slots that were never filled have no array, so they write no filter
                        ' lines.
                        If Not IsNothing(rxScriptFilterArray(rxIndex)) Then
                            For lineIndex = 0 To rxScriptFilterArray(rxIndex).Length - 1
                                entry = "   <Filter Line " & CStr(lineIndex + 1) & ">"
                                ' A Nothing entry left by a numbering gap is written as an empty
                                ' line body after its tag.
                                entry = entry & (rxScriptFilterArray(rxIndex)(lineIndex))
                                objWriter.WriteLine(entry)
                            Next
                        End If
                        If Not IsNothing(rxScriptTriggerArray(rxIndex)) Then
                            For lineIndex = 0 To rxScriptTriggerArray(rxIndex).Length - 1
                                entry = "   <Trigger Line " & CStr(lineIndex + 1) & ">"
                                entry = entry & (rxScriptTriggerArray(rxIndex)(lineIndex))
                                objWriter.WriteLine(entry)
                            Next
                        End If
                        objWriter.WriteLine("<EndRxScript>" & CStr(rxIndex + 1))
                    End If
                Next


                objWriter.Flush()
                objWriter.Close()
            Else
                Directory.CreateDirectory(targetDir)
                FILE_NAME = targetDir & scriptFileName
                Dim objWriter As StreamWriter = File.CreateText(FILE_NAME)
                For rxIndex As Integer = 0 To 3
                    If rxScriptValid(rxIndex) Then

                        objWriter.WriteLine("<StartRxScript>" & CStr(rxIndex + 1))
                        objWriter.WriteLine("   <Script Name>" & rxScriptName(rxIndex))
                        Dim entry As String

                        If Not IsNothing(rxScriptFilterArray(rxIndex)) Then
                            For lineIndex = 0 To rxScriptFilterArray(rxIndex).Length - 1
                                entry = "   <Filter Line " & CStr(lineIndex + 1) & ">"
                                entry = entry & (rxScriptFilterArray(rxIndex)(lineIndex))
                                objWriter.WriteLine(entry)
                            Next
                        End If

                        If Not IsNothing(rxScriptTriggerArray(rxIndex)) Then
                            For lineIndex = 0 To rxScriptTriggerArray(rxIndex).Length - 1
                                entry = "   <Trigger Line " & CStr(lineIndex + 1) & ">"
                                entry = entry & (rxScriptTriggerArray(rxIndex)(lineIndex))
                                objWriter.WriteLine(entry)
                            Next
                        End If
                        objWriter.WriteLine("<EndRxScript>" & CStr(rxIndex + 1))
                    End If
                Next


                objWriter.Close()
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnSaveRxScript_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveRxScript.Click
        ' An empty reply, which is also what Cancel returns, abandons the save.
        Dim nameStr As String = InputBox("Please enter button index (1-4) that you want assigned to this script", "Assign Index", "", -1, -1)
        If nameStr = "" Then
            Exit Sub
        End If
        Dim tempIndex As Integer

        If IsNumeric(nameStr) Then
            tempIndex = CInt(nameStr)
        Else
            ' Non-numeric input becomes -99, which forces the range prompt below.
            tempIndex = -99
        End If


        ' This check lets 0 through. SaveRXScript then rejects 0 and returns False, so nothing is
        ' saved for it.
        While (tempIndex < 0 Or tempIndex > 4)
            nameStr = InputBox("Index entered was not in range. Please enter button index (1-4) that you want assigned to this script", "Assign Index", "", -1, -1)
            If nameStr = "" Then
                Exit Sub
            End If
            If IsNumeric(nameStr) Then
                tempIndex = CInt(nameStr)
            Else
                tempIndex = -99
            End If
        End While

        nameStr = InputBox("Please enter a name to associate with this script.", "Assign Name", "", -1, -1)
        ' An empty name abandons the save. The result of SaveRXScript is not checked.
        If nameStr <> "" Then
            SaveRXScript(nameStr, tempIndex, True)
        End If
        Exit Sub

    End Sub

    Private Sub btnRemoveRxScript1_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveRxScript1.Click
        ' Each remove button clears its own 1-based slot and rewrites the file. No name is needed
        ' for removal.
        SaveRXScript(Nothing, 1, False)
    End Sub

    Private Sub btnRemoveRxScript2_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveRxScript2.Click
        SaveRXScript(Nothing, 2, False)
    End Sub

    Private Sub btnRemoveRxScript3_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveRxScript3.Click
        SaveRXScript(Nothing, 3, False)
    End Sub

    Private Sub btnRemoveRxScript4_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveRxScript4.Click
        SaveRXScript(Nothing, 4, False)
    End Sub

    ''' <summary>
    ''' scriptNum is 1-based. Both list boxes are cleared even when the slot holds no lines, so
    ''' loading an empty slot leaves them empty.
    ''' </summary>
    Private Sub UpdateRxListsFromScript(scriptNum As Integer)
        cklstbx_Filters.Items.Clear()
        cklstbx_Triggers.Items.Clear()
        Dim lineIndex As Integer
        If Not IsNothing(rxScriptFilterArray(scriptNum - 1)) Then
            For lineIndex = 0 To rxScriptFilterArray(scriptNum - 1).Length - 1
                cklstbx_Filters.Items.Add(rxScriptFilterArray(scriptNum - 1)(lineIndex))
            Next
        End If
        If Not IsNothing(rxScriptTriggerArray(scriptNum - 1)) Then
            For lineIndex = 0 To rxScriptTriggerArray(scriptNum - 1).Length - 1
                cklstbx_Triggers.Items.Add(rxScriptTriggerArray(scriptNum - 1)(lineIndex))
            Next
        End If

    End Sub

    Private Sub txtPreferredAddress_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtPreferredAddress.KeyPress
        ' Only the Enter key commits the typed address.
        If e.KeyChar = Chr(13) Then

            Dim numString As String = txtPreferredAddress.Text
            Dim newNumber As Byte
            ' A four-character entry containing "0x" is read as hex: "0x1F" becomes "&h1F", which
            ' gives 31. Other input is read as decimal, so "200" gives 200. Values above 255 make
            ' CByte throw.
            If numString.Length = 4 And numString.Contains("0x") Then
                numString = numString.Remove(0, 2)
                numString = "&h" & numString
                If IsNumeric(numString) Then
                    newNumber = CByte(numString)
                    ' The J1939 info file for network 0 is rewritten only when the value actually
                    ' changes.
                    If newNumber <> NetworkMgt.NetworkInfo(0).PreferredAddress Then
                        NetworkMgt.NetworkInfo(0).PreferredAddress = newNumber
                        WriteJ1939InfoFile(0)
                    End If
                End If
            Else
                If IsNumeric(txtPreferredAddress.Text) Then
                    newNumber = CByte(numString)
                    If newNumber <> NetworkMgt.NetworkInfo(0).PreferredAddress Then
                        NetworkMgt.NetworkInfo(0).PreferredAddress = newNumber
                        WriteJ1939InfoFile(0)
                    End If
                End If
            End If

            ' The box is reformatted as unpadded hex, so 5 shows as "0x5". Pressing Enter again on
            ' that three-character text reads it as decimal, fails the numeric test, and changes
            ' nothing.
            txtPreferredAddress.Text = "0x" & Hex(NetworkMgt.NetworkInfo(0).PreferredAddress)

        End If
    End Sub


    Private Sub txtPreferredAddress_Leave(sender As Object, e As EventArgs) Handles txtPreferredAddress.Leave

    End Sub

    Private Sub btn_HexFileMemUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btn_HexFileMemUpdate.Click
        Dim hexFileName As String : hexFileName = ""
        Dim transferSize As ULong
        Dim hexFileInfo As New HexFileInfoClass
        Dim chunkIndex As Integer
        Dim ecuOfInterest As ECUPartner
        Dim nwOfInterest As Network = NetworkMgt.NetworkInfo(CByte(0))
        Dim destAddress As Byte
        If txtProgramDestAddress.Text <> "" Then
            ' Only the last two characters are parsed as hex, so "0x3D" and "3D" both give 61. The
            ' text needs at least two characters.
            destAddress = CByte("&H" & txtProgramDestAddress.Text.Substring(txtProgramDestAddress.Text.Length - 2))
        Else
            MsgBox("Destination address must be specified!", , "Destination address missing")
            Exit Sub
        End If
        Dim enumNetworks As IDictionaryEnumerator
        Dim curNW As Network
        Dim selectedNetwork As Network = Nothing
        ' Walks every network's address table and stops at the first ECU whose address equals
        ' destAddress. Addresses that do not match are printed to the console in hex.
        If NetworkMgt.NetworkCount > 0 Then
            enumNetworks = NetworkMgt.Networks.GetEnumerator
            While enumNetworks.MoveNext
                Dim pairNetwork As DictionaryEntry = CType(enumNetworks.Current, DictionaryEntry)
                curNW = CType(pairNetwork.Value, Network)
                Dim enumECU As IDictionaryEnumerator
                Dim curECU As ECUPartner
                enumECU = curNW.MyAddressToECUPartnerTable.GetEnumerator
                While enumECU.MoveNext
                    Dim pairECU As DictionaryEntry = CType(enumECU.Current, DictionaryEntry)
                    curECU = CType(pairECU.Value, ECUPartner)
                    If curECU.address = destAddress Then
                        selectedNetwork = curNW
                        ecuOfInterest = curECU
                        ' This leaves only the inner ECU loop. The check below then ends the
                        ' network loop as well.
                        Exit While
                    Else
                        Console.WriteLine(Hex(curECU.address))
                    End If
                End While
                If Not IsNothing(selectedNetwork) Then
                    Exit While
                End If

            End While
        Else
            MsgBox("Network Interface Fail", , "No networks available!")
            Exit Sub
        End If


        ' ecuOfInterest stays Nothing when no network lists the address, which leads to the
        ' connection message below.
        If CANHardware.AnyHardwareRunning And Not IsNothing(ecuOfInterest) Then

            ' With no file in the list yet, a newly chosen file is added and selected. Otherwise
            ' the selected entry is reloaded.
            If cmbx_HexFile.Items.Count = 0 Then
                SelectAndLoadHexFileToList(hexFileName, my_HexFile)
                If hexFileName <> "" Then
                    cmbx_HexFile.Items.Add(hexFileName)
                    cmbx_HexFile.SelectedIndex = 0
                End If
            ElseIf cmbx_HexFile.Items(cmbx_HexFile.SelectedIndex) <> "" Then
                hexFileName = CStr(cmbx_HexFile.Items(cmbx_HexFile.SelectedIndex))

                SelectAndLoadHexFileToList(hexFileName, my_HexFile)

            Else
                SelectAndLoadHexFileToList(hexFileName, my_HexFile)
            End If

            ' A nonzero record count counts as True. Both conditions are evaluated.
            If (hexFileName <> "") And my_HexFile.Count Then
                StatusStripProgBar1.Value = 0
                hexFileInfo = LoadIntelHexFileToServiceToolMemory(my_HexFile, hexFileName)
                ' Nothing means the file failed its checks, which the loader has already shown.
                If IsNothing(hexFileInfo) Then Exit Sub
                transferSize = hexFileInfo.totalByteCount
                ' The byte count is scaled up before sizing the progress bar. For example, 7140
                ' bytes gives 7140 + 1020 + 4 = 8164.
                transferSize = CULng(transferSize + transferSize / 7 + transferSize / 1785)

                StatusStripProgBar1.Maximum = CInt(transferSize)
                StatusStripProgBar1.ProgressBar.Refresh()

                Console.WriteLine("Hex File Byte Count: " & CStr(transferSize))

                ' Chunks are written in list order, each as a synchronous write with offset 0 and
                ' a hex pointer type. Address and length are passed as decimal text.
                For chunkIndex = 0 To hexFileInfo.ProgrammingData.Count - 1
                    LoadHexFile_With_MemoryAccess(
                                "0x" & txtProgramDestAddress.Text,
                                CStr(hexFileInfo.ProgrammingData(chunkIndex).address),
                                CStr(hexFileInfo.ProgrammingData(chunkIndex).length),
                                CStr(0),
                                hexFileInfo.ProgrammingData(chunkIndex).data,
                                MemAccess.MAPointerType.Hex,
                                MemAccess.MACommandByteEnum.WriteSync)

                Next

            Else
                MsgBox("File not selected or content may be invalid", , "File specification warning")
            End If

        Else
            MsgBox("CAN interface may not be connected or target ECU not available" & vbNewLine & "Please check the connnect status", , "CAN Probe Connection Status")
        End If

    End Sub


    ''' <summary>
    ''' During playback, the cursor's X position is mapped to a message index in proportion to the
    ''' bar width, and that message's time is shown. With a width of 200 and 1000 messages, X = 50
    ''' selects message 250.
    ''' </summary>
    Private Sub StatusStripProgBar1_MouseMove(sender As System.Object, e As System.EventArgs) Handles StatusStripProgBar1.MouseHover, StatusStripProgBar1.MouseMove
        If filePlaybackActive = True Then
            myToolTip.ShowAlways = True
            Dim mouseLoc As Point = StatusStripProgBar1.ProgressBar.PointToClient(Cursor.Position)
            Dim tempTime As Double
            StatusStrip1.ShowItemToolTips = True
            tempTime = fPlaybackMsgList(CInt(Fix(mouseLoc.X * (fPlaybackMsgList.Count) / (StatusStripProgBar1.Size.Width)))).m_dblTime
            myToolTip.SetToolTip(Me.StatusStrip1, tempTime.ToString & " s")
        End If
    End Sub

    ''' <summary>
    ''' Shows the About application form
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Shows the about box without blocking the main form.
        frmAboutBox.Show()
    End Sub

    '//*****************************************************************************
    '// Clear contents of download status list box
    '//*****************************************************************************
    Private Sub but_ClearProgStatus_Click(sender As System.Object, e As System.EventArgs) Handles but_ClearProgStatus.Click
        lbProgStatus.Items.Clear()
    End Sub

    ''' <summary>
    ''' Each click opens a new, non-modal memory access form, but only while CAN hardware is
    ''' running.
    ''' </summary>
    Private Sub btnMemAccess_Click(sender As System.Object, e As System.EventArgs) Handles btnMemAccess.Click
        If CANHardware.AnyHardwareRunning Then
            Dim memAccForm As New frmMemAccess
            memAccForm.Show()
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", , "CAN Probe Connection Status")
        End If
    End Sub

End Class
