Imports RavenVBJ1939Stack

Public Class frmMemAccess
    ''' <summary>
    ''' Keeps the MemAccess object that the last read's completion handler was attached to, so a
    ''' later read or the completion itself can detach that same handler.
    ''' </summary>
    Private ma As MemAccess


    Private Sub rbSpatialAccess_CheckedChanged(sender As Object, e As EventArgs) Handles rbSpatialAccess.CheckedChanged
        DrawUI()
    End Sub

    Private Sub rbDirectAccess_CheckedChanged(sender As Object, e As EventArgs) Handles rbDirectAccess.CheckedChanged
        DrawUI()
    End Sub

    ''' <summary>
    ''' Checks the destination address, finds the ECU partner that has it, builds one request from
    ''' the form's fields and sends it as a read, erase, boot load or write. Each failed check shows
    ''' a message and returns before anything is sent.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Dim req As MemAccess.MARequestStruct = Nothing
        Dim lenCnt As Integer
        Dim ECU_Partner As RavenVBJ1939Stack.ECUPartner
        Dim foundNet As Network = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(0)
        Dim destAddr As Byte = 0


        If (txtDestAddress.Text <> "") Then
            ' Read as req.address is below: "0x" text as hex, so the list entry "0x1A" becomes 26,
            ' and other text as decimal.
            destAddr = CInt(txtDestAddress.Text.Replace("0x", "&H"))
        Else
            MsgBox("Destination address must be specified!", MsgBoxStyle.OkOnly, "Target Address Missing")
            Return
        End If

        Dim n As Network
        Dim FoundNetwork As Network = Nothing
        Dim FoundECUPartner As RavenVBJ1939Stack.ECUPartner = Nothing
        ' Searches networks in table order and takes the first partner whose address matches. The
        ' inner Exit For only leaves the partner loop, so the check after it is what stops the
        ' network loop.
        If NetworkMgt.NetworkCount > 0 Then
            For Each entry As DictionaryEntry In NetworkMgt.Networks
                n = CType(entry.Value, Network)
                For Each de As DictionaryEntry In n.MyAddressToECUPartnerTable
                    ECU_Partner = CType(de.Value, ECUPartner)
                    If ECU_Partner.address = destAddr Then
                        FoundNetwork = n
                        FoundECUPartner = ECU_Partner
                        Exit For
                    Else
                        ' Each partner passed over before a match is printed to the console in
                        ' hex.
                        Console.WriteLine(Hex(ECU_Partner.address))
                    End If
                Next
                If Not IsNothing(FoundNetwork) Then Exit For
            Next entry
        Else
            MsgBox("Network Interface Fail", MsgBoxStyle.OkOnly, "No networks available!")
            Return
        End If
        ECU_Partner = FoundECUPartner
        If ECU_Partner Is Nothing Then
            MsgBox("No ECU has the destination address!", MsgBoxStyle.OkOnly, "Target Address Not Found")
            Return
        End If

        ' The start address becomes VB hex text, for example "0x1000" becomes "&H1000", which is
        ' then converted on assignment to the pointer.
        If txtStartAddress.Text.Contains("0x") Then
            req.pointer = "&H" & txtStartAddress.Text.Remove(0, 2)
        Else
            req.pointer = txtStartAddress.Text
        End If

        Dim tmp As Integer = req.pointer
        ' Erase and boot load have no spatial form: they are always direct requests.
        Dim directRequest As Boolean = rbDirectAccess.Checked Or rbErase.Checked Or rbBootload.Checked
        If directRequest Then
            req.pointerType = MemAccess.MAPointerType.DIRECT
            ' Shift binds tighter than And, so a start address of &H12345678 gives extension &H12
            ' and pointer &H345678. The completion handler joins these two back into one address.
            req.pointerExtension = req.pointer >> 24 And &HFF
            req.pointer = req.pointer And &HFFFFFF
        Else
            req.pointerType = MemAccess.MAPointerType.SPATIAL
            ' The space box takes hex with "0x" or plain decimal. A blank or non-numeric entry
            ' stops the request.
            If txtSPACE.Text.Contains("0x") Then
                req.pointerExtension = Val("&H" & txtSPACE.Text.Remove(0, 2))
            ElseIf (Not (txtSPACE.Text = "")) And (IsNumeric(txtSPACE.Text)) Then
                req.pointerExtension = txtSPACE.Text
            Else
                MsgBox("The spatial access space must be specified", MsgBoxStyle.OkOnly, "Missing Request Parameter")
                Return
            End If
        End If

        If directRequest Then
            ' A direct length takes the same two forms, so "0x10" gives 16.
            If txtMemAccessLength.Text.Contains("0x") Then
                lenCnt = Val("&H" & txtMemAccessLength.Text.Remove(0, 2))
            Else
                lenCnt = txtMemAccessLength.Text
            End If
        Else
            ' Spatial reads and writes always request length 1, and the length box is ignored.
            lenCnt = 1
        End If
        ' The request address is parsed again from the same text, so it equals the address used in
        ' the partner search.
        If txtDestAddress.Text.Contains("0x") Then
            req.address = Val("&H" & txtDestAddress.Text.Remove(0, 2))
        Else
            req.address = CInt(txtDestAddress.Text)
        End If

        ' All four commands sit inside this check, so nothing is sent unless one of the two access
        ' modes is selected.
        If rbDirectAccess.Checked Or rbSpatialAccess.Checked Then
            req.lengthRequested = lenCnt
            If rbRead.Checked Then
                ' A handler is added on every read. The one of an earlier read that failed or never
                ' reported SUCCESS_FINISHED is removed first, so each record is written once.
                If ma IsNot Nothing Then RemoveHandler ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                AddHandler ECU_Partner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                ' File.Create makes an empty file, or empties an existing one, before the read
                ' starts. Closing it at once releases the handle, so the completion handler can
                ' then write the incoming records.
                If memAccessFileName.Text <> String.Empty Then
                    System.IO.File.Create(memAccessFileName.Text).Close()
                End If
                ' This must point at the partner whose event was just subscribed. The completion
                ' handler detaches itself through this field.
                ma = ECU_Partner.ma
                req.command = MemAccess.MACommandByteEnum.SET_READ
                ECU_Partner.ma.InitializeMAReqSession(req, 2000, Nothing, ECU_Partner.Parent, Nothing)
            ElseIf rbErase.Checked Then
                req.command = MemAccess.MACommandByteEnum.ERASE_SECTORS
                ECU_Partner.ma.InitializeMAReqSession(req, 2000, Nothing, ECU_Partner.Parent, Nothing)
            ElseIf rbBootload.Checked Then
                req.command = MemAccess.MACommandByteEnum.BOOTLOAD
                ECU_Partner.ma.InitializeMAReqSession(req, 2000, Nothing, ECU_Partner.Parent, Nothing)
            Else    ' Write Command selected
                ' Write data is a comma-separated list whose item count must equal the length box.
                ' For example "0x01, 2, 0xFF" with length 3 gives the bytes 1, 2 and 255.
                Dim t() As String = txtDataToWrite.Text.Split(New Char() {","c})
                If t.Length <> CInt(txtMemAccessLength.Text.Replace("0x", "&H")) Then
                    MsgBox("Assigned data length does not match data entered in input box!")
                    Exit Sub
                End If
                Dim data(t.Length - 1) As Byte
                For x As Integer = 0 To t.Length - 1
                    t(x) = t(x).Trim(New Char() {" "c})
                    If t(x).Contains("0x") Then
                        t(x) = t(x).Remove(0, 2)
                        ' Hex items are turned into their decimal value here. The numeric and
                        ' range checks below then work the same for both forms.
                        t(x) = CInt("&h" & t(x))
                    End If
                    If Not IsNumeric(t(x)) Then
                        MsgBox("Error in comma-separated data!")
                        Exit Sub
                    Else
                        ' Each item is still text here; the comparison converts it to a number.
                        If t(x) > 255 Then
                            MsgBox("Values must be less than 256!")
                            Exit Sub
                        End If
                    End If
                    data(x) = CByte(t(x))
                Next
                req.command = MemAccess.MACommandByteEnum.SET_WRITE
                ECU_Partner.ma.InitializeMAReqSession(req, 2000, data, ECU_Partner.Parent, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Network.AddressTableUpdate is subscribed through the type, not through an instance. Removing
    ''' the handler stops a closed form from being called when the address table changes.
    ''' </summary>
    Private Sub frmMemAccess_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RemoveHandler Network.AddressTableUpdate, AddressOf UpdateDestAddrBox
    End Sub
    Private Sub frmMemAccess_Load(sender As Object, e As EventArgs) Handles Me.Load
        DrawUI()
        ' Fills the list with the addresses already known before subscribing, so later updates
        ' only add new entries.
        UpdateDestAddrBox()
        AddHandler Network.AddressTableUpdate, AddressOf UpdateDestAddrBox
    End Sub

    Delegate Sub UpdateDestAddrBoxCallback()
    ''' <summary>
    ''' When the update event comes from another thread, the call is passed to the UI thread through
    ''' Invoke. On the UI thread, each partner on each network is added as "0x" plus at least two
    ''' hex digits, so address 10 shows as "0x0A", and an entry already in the list is skipped.
    ''' </summary>
    Public Sub UpdateDestAddrBox()
        'Adds the newly found address to the address list
        Dim pTo As ECUPartner
        If Me.txtDestAddress.InvokeRequired Then
            Dim d As New UpdateDestAddrBoxCallback(AddressOf UpdateDestAddrBox)
            Me.Invoke(d)
        Else
            For Each entry As DictionaryEntry In RavenVBJ1939Stack.NetworkMgt.Networks
                For Each dentry As DictionaryEntry In entry.Value.MyAddressToECUPartnerTable
                    pTo = CType(dentry.Value, ECUPartner)
                    If Not txtDestAddress.Items.Contains("0x" + Hex(pTo.address).PadLeft(2, "0"c)) Then
                        txtDestAddress.Items.Add("0x" + Hex(pTo.address).PadLeft(2, "0"c))
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub rbWrite_CheckedChanged(sender As Object, e As EventArgs) Handles rbWrite.CheckedChanged
        DrawUI()
    End Sub

    Private Sub rbErase_CheckedChanged(sender As Object, e As EventArgs) Handles rbErase.CheckedChanged
        ' The erase length is given in sectors; for every other command it is given in bytes.
        If rbErase.Checked Then
            lblLength.Text = "Length (sectors)"
        Else
            lblLength.Text = "Length (bytes)"
        End If
    End Sub

    ''' <summary>
    ''' Erase and boot load are checked first, so they take priority over the access mode. The other
    ''' four layouts each need one operation and one access mode.
    ''' </summary>
    Private Sub DrawUI()
        If rbErase.Checked Or rbBootload.Checked Then
            DrawErase_Bootload()
        ElseIf (rbRead.Checked And rbDirectAccess.Checked) Then
            DrawDirectRead()
        ElseIf (rbRead.Checked And rbSpatialAccess.Checked) Then
            DrawSpatialRead()
        ElseIf rbWrite.Checked And rbDirectAccess.Checked Then
            DrawDirectWrite()
        ElseIf rbWrite.Checked And rbSpatialAccess.Checked Then
            DrawSpatialWrite()
        End If
    End Sub

    ''' <summary>
    ''' Spatial layouts move the address label and rename it "Object Index". They show the space
    ''' box, and only the write layout shows the data box.
    ''' </summary>
    Private Sub DrawSpatialWrite()
        Me.lblAddress.Location = New Point(30, 37)
        lblAddress.Text = "Object Index"
        rbSpatialAccess.Enabled = True
        lblDataToWrite.Visible = True
        txtDataToWrite.Visible = True
        lblSPACE.Visible = True
        txtSPACE.Visible = True
        memAccessFileControls.Visible = False
    End Sub
    Private Sub DrawSpatialRead()
        Me.lblAddress.Location = New Point(30, 37)
        lblAddress.Text = "Object Index"
        rbSpatialAccess.Enabled = True
        lblDataToWrite.Visible = False
        txtDataToWrite.Visible = False
        lblSPACE.Visible = True
        txtSPACE.Visible = True
        memAccessFileControls.Visible = False
    End Sub

    ''' <summary>
    ''' Only the direct read layout shows the save-file controls, so a spatial read never shows a
    ''' file choice. The hidden name box can still hold a name chosen earlier.
    ''' </summary>
    Private Sub DrawDirectRead()
        Me.lblAddress.Location = New Point(11, 37)
        lblAddress.Text = "Starting Address"
        rbSpatialAccess.Enabled = True
        lblDataToWrite.Visible = False
        txtDataToWrite.Visible = False
        lblSPACE.Visible = False
        txtSPACE.Visible = False
        memAccessFileControls.Visible = True
    End Sub

    Private Sub DrawDirectWrite()
        Me.lblAddress.Location = New Point(11, 37)
        lblAddress.Text = "Starting Address"
        rbSpatialAccess.Enabled = True
        txtSPACE.Visible = False
        lblSPACE.Visible = False
        lblDataToWrite.Visible = True
        txtDataToWrite.Visible = True
        memAccessFileControls.Visible = False
    End Sub

    ''' <summary>
    ''' Spatial access is disabled here because erase and boot load are always sent as direct
    ''' requests. The address label keeps its last position and text.
    ''' </summary>
    Private Sub DrawErase_Bootload()
        txtSPACE.Visible = False
        lblSPACE.Visible = False
        lblDataToWrite.Visible = False
        txtDataToWrite.Visible = False
        rbSpatialAccess.Enabled = False
        memAccessFileControls.Visible = False
    End Sub

    Private Sub browseButton_Click(sender As Object, e As EventArgs) Handles browseButton.Click
        ' Lets the user pick the .hex file that read results are written to.
        memAccessSaveDialog.Filter = "Hex file (*.hex)|*.hex"
        memAccessSaveDialog.FilterIndex = 1
        memAccessSaveDialog.RestoreDirectory = True
        If memAccessSaveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            memAccessFileName.Text = memAccessSaveDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Runs for each completed read report. On SUCCESS_FINISHED it detaches itself, through the ma
    ''' field, and marks the end of the file. Each report becomes one program line whose address
    ''' joins the extension and pointer, so &amp;H12 and &amp;H345678 give &amp;H12345678. The line
    ''' is reformatted with the RECORD_LENGTH16 setting and written as an Intel record file when a
    ''' file name is set.
    ''' </summary>
    Private Sub MemAccessOpCompleteWindow(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, status As MemAccess.MAOpStatus)
        Dim endOfFile As Boolean = False
        If status = MemAccess.MAOpStatus.SUCCESS_FINISHED Then
            RemoveHandler ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
            endOfFile = True
        End If

        Dim dl As LoadHexFile.ProgramLineData = Nothing
        Dim pl As New List(Of LoadHexFile.ProgramLineData)

        ' The extension is converted to unsigned before the shift, so a value of &H80 or higher
        ' fills the top byte without going through a negative Integer.
        dl.address = CUInt((CUInt(info.pointerExtension) << 24) Or info.pointer)
        dl.length = info.lengthRequested
        dl.data = data
        pl.Add(dl)

        If memAccessFileName.Text <> String.Empty Then
            LoadHexFile.Make_IntelRecord_File(memAccessFileName.Text, LoadHexFile.Reformat_Record_Data(pl, LoadHexFile.Record_Length.RECORD_LENGTH16), True, endOfFile)
        End If
        pl.Clear()

    End Sub
End Class
