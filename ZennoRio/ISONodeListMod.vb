' Fills a list view with one row per ECU partner found on every managed network, then marks each
' row by whether the currently loaded hex file can be flashed to it. UpdateAddressTable builds an
' 18-cell string array per ECU from its claimed NAME fields, software ID, boot ID and ECU ID. It
' adds a row or refreshes the row whose Tag is that same ECU object, then calls
' CheckProgramECUCompatibility to set the row colours. Afterwards it drops rows whose address no
' longer maps to the tagged ECU. The compatibility check reads the shared currentHexFile,
' FileName, FileLineCount, CANDef.propPIDTable and the advanced-mode menu state.
Imports RavenVBJ1939Stack
Public Module ISONodeListMod
    ''' <summary>
    ''' Column indices into the per-ECU string array; index 0 becomes the row text and indices 1 to
    ''' 17 become sub items in this order, so the array and the list view columns must stay aligned.
    ''' </summary>
    Private Const ADDRESS_CLM As Integer = 0
    Private Const MANU_CLM As Integer = 1
    Private Const FUNC_CODE_CLM As Integer = 2
    Private Const PROD_FAM_CLM As Integer = 3
    Private Const ID_CLM As Integer = 4
    Private Const IND_GROUP_CLM As Integer = 5
    Private Const FUNC_INST_CLM As Integer = 6
    Private Const VEH_SYS_CLM As Integer = 7
    Private Const VEH_SYS_INST_CLM As Integer = 8
    Private Const ECU_INST_CLM As Integer = 9
    Private Const SFT_PN_CLM As Integer = 10
    Private Const SFT_VER_CLM As Integer = 11
    Private Const BOOT_SFT_PN_CLM As Integer = 12
    Private Const BOOT_SFT_VER_CLM As Integer = 13
    Private Const ECU_PN_CLM As Integer = 14
    Private Const ECU_VER_CLM As Integer = 15
    Private Const ECU_DESC_CLM As Integer = 16
    Private Const ECU_STATUS_CLM As Integer = 17
    ''' <summary>
    ''' Safe to call repeatedly: rows are matched to ECUs by their Tag object, so existing rows are
    ''' updated in place rather than duplicated.
    ''' </summary>
    <CLSCompliant(False)> Public Sub UpdateAddressTable(ByRef lListView As DBListView1.DBListView1)
        ' Loop all selfaddress, getting ECUPartner at that address
        Dim lECU As ECUPartner
        Dim Node As DictionaryEntry
        Dim lArray() As String
        Dim lcan As Integer
        Dim lNet As Network
        Dim counter As Integer
        Dim lECUItem As ListViewItem
        Dim lECUSub As ListViewItem.ListViewSubItem
        Dim ii As Integer
        Dim addExisting As Boolean
        Dim templen1 As Integer
        Dim i As Integer
        Dim str As String
        Dim strSplitOnComma() As String
        Dim strSplitBuild As String
        Dim strSplitOnBuildComma() As String
        Dim strSplitECUIDAsterisk() As String
        Dim strSplitECUIDComma() As String
        Dim z As Integer

        If Not IsNothing(lListView) Then
            For Each Node In NetworkMgt.Networks()


                ' Indices 0 to 17 give one slot per column constant; every slot is rewritten for
                ' each ECU, so reusing the array across ECUs leaves no stale values.
                ReDim lArray(17)
                lcan = 0

                lNet = Node.Value

                ' counts failed passes over this network's ECU list; a failure restarts the whole
                ' For Each, and the third failure shows a message and moves on to the next
                ' network.
                counter = 0
                Do
                    Try

                        For Each lECU In lNet.MyECUList
                            ' Address in hex padded to two characters with a leading space, e.g.
                            ' 15 gives " F"; the removal pass trims this before parsing it back.
                            lArray(ADDRESS_CLM) = Hex(lECU.address).PadLeft(2)
                            lArray(ECU_DESC_CLM) = lECU.MyDescription
                            lArray(ECU_STATUS_CLM) = lECU.GetECUStatus()

                            If lECU.addressClaimed Then
                                ' Name breakdown
                                lArray(MANU_CLM) = Network.jGetManfCode(lECU.name)
                                lArray(FUNC_CODE_CLM) = Network.jGetFuncCode(lECU.name)
                                ' Product family is bits 16 to 20 of the serial number and ID is
                                ' its low 16 bits, e.g. serial &H1F1234 gives family 31 and ID
                                ' 4660.
                                lArray(PROD_FAM_CLM) = (Network.jGetSerialNo(lECU.name) >> 16) And 31
                                lArray(ID_CLM) = (Network.jGetSerialNo(lECU.name)) And 65535
                                lArray(IND_GROUP_CLM) = Network.jGetIndGrp(lECU.name)
                                lArray(FUNC_INST_CLM) = Network.jGetFuncInst(lECU.name)
                                lArray(VEH_SYS_CLM) = Network.jGetVehSyst(lECU.name)
                                lArray(VEH_SYS_INST_CLM) = Network.jGetVehSystInst(lECU.name)
                                lArray(ECU_INST_CLM) = Network.jGetECUInst(lECU.name)
                            Else
                                ' No address known
                                For z = 1 To ECU_INST_CLM
                                    lArray(z) = "N/A"
                                Next
                            End If
                            lArray(SFT_PN_CLM) = "N/A"
                            lArray(SFT_VER_CLM) = "N/A"
                            If lECU.SoftwareID <> Nothing AndAlso lECU.SoftwareID <> Nothing Then
                                ' Takes the text from "APP" up to the first "*" and splits it on
                                ' commas, e.g. "..APP,P12345,1.2*.." gives part number "12345"
                                ' (leading P removed) and version "1.2"; with no "*" both stay
                                ' N/A.
                                str = lECU.SoftwareID
                                If str.Contains("APP") Then
                                    str = str.Substring(str.IndexOf("APP"))
                                    If str.Contains("*") Then
                                        str = str.Remove(str.IndexOf("*"))
                                        strSplitOnComma = str.Split(",")
                                        If strSplitOnComma.Length > 1 Then
                                            If strSplitOnComma(1).StartsWith("P") Then
                                                strSplitOnComma(1) = strSplitOnComma(1).Remove(0, 1)
                                            End If
                                            lArray(SFT_PN_CLM) = strSplitOnComma(1)
                                        End If
                                        If strSplitOnComma.Length > 2 Then
                                            lArray(SFT_VER_CLM) = strSplitOnComma(2)
                                        End If

                                    End If
                                End If
                            End If
                            lArray(BOOT_SFT_PN_CLM) = "N/A"
                            lArray(BOOT_SFT_VER_CLM) = "N/A"
                            If lECU.SoftwareID <> Nothing AndAlso lECU.SoftwareID <> Nothing Then
                                ' Same parsing as the application part, starting at "BLD", to fill
                                ' the boot software part number and version.
                                strSplitBuild = lECU.SoftwareID
                                If strSplitBuild.Contains("BLD") Then
                                    strSplitBuild = strSplitBuild.Substring(strSplitBuild.IndexOf("BLD"))
                                    If strSplitBuild.Contains("*") Then
                                        strSplitBuild = strSplitBuild.Remove(strSplitBuild.IndexOf("*"))
                                        strSplitOnBuildComma = strSplitBuild.Split(",")
                                        If strSplitOnBuildComma.Length > 1 Then
                                            If strSplitOnBuildComma(1).StartsWith("P") Then
                                                strSplitOnBuildComma(1) = strSplitOnBuildComma(1).Remove(0, 1)
                                            End If
                                            lArray(BOOT_SFT_PN_CLM) = strSplitOnBuildComma(1)
                                        End If
                                        If strSplitOnBuildComma.Length > 2 Then
                                            lArray(BOOT_SFT_VER_CLM) = strSplitOnBuildComma(2)
                                        End If
                                    End If
                                End If

                            End If

                            lArray(ECU_PN_CLM) = "N/A"
                            lArray(ECU_VER_CLM) = "N/A"
                            If lECU.ECUID <> Nothing AndAlso lECU.ECUID <> Nothing Then
                                ' Text before the first "*" holds part number and version, e.g.
                                ' "P9876,3*55" gives "9876" and "3"; any text after the "*"
                                ' replaces the ID column taken from the NAME, here with "55".
                                strSplitECUIDAsterisk = lECU.ECUID.Split("*")
                                If strSplitECUIDAsterisk.Length > 0 Then
                                    strSplitECUIDComma = strSplitECUIDAsterisk(0).Split(",")
                                    If strSplitECUIDComma(0).StartsWith("P") Then
                                        strSplitECUIDComma(0) = strSplitECUIDComma(0).Remove(0, 1)
                                    End If
                                    lArray(ECU_PN_CLM) = strSplitECUIDComma(0)
                                    If strSplitECUIDComma.Length > 1 Then
                                        lArray(ECU_VER_CLM) = strSplitECUIDComma(1)
                                    End If
                                    If strSplitECUIDAsterisk.Length > 1 Then
                                        strSplitECUIDComma = strSplitECUIDAsterisk(1).Split(",")
                                        lArray(ID_CLM) = strSplitECUIDComma(0)
                                    End If
                                End If
                            End If
                            ' Cleared so that CheckProgramECUCompatibility gets the row just added
                            ' or matched for this ECU.
                            lECUItem = Nothing
                            If lListView.Items.Count > 0 Then
                                addExisting = False
                                ' Match is by Equals on the ECUPartner stored in Tag, not by
                                ' address, so a new partner object at an old address gets its own
                                ' row.
                                For Each lECUItem In lListView.Items
                                    If lECUItem.Tag.Equals(lECU) Then
                                        addExisting = True
                                        Exit For
                                    End If
                                Next
                                If Not addExisting Then
                                    lECUItem = New ListViewItem()
                                    lECUItem.Tag = lECU
                                    lECUItem.Text = lArray(ADDRESS_CLM)
                                    templen1 = lArray.GetUpperBound(0)
                                    For ii = 1 To templen1
                                        lECUSub = New ListViewItem.ListViewSubItem()
                                        lECUSub.Text = lArray(ii)
                                        lECUItem.SubItems.Add(lECUSub)
                                    Next
                                    lListView.Items.Add(lECUItem)
                                Else
                                    ' Go through the sub items and update the new values
                                    If Not IsNothing(lECUItem) Then
                                        templen1 = lArray.GetUpperBound(0)
                                        ' Starts at 0 because SubItems(0) is the row text (the
                                        ' address); only changed cells are written.
                                        For i = 0 To templen1
                                            lECUSub = lECUItem.SubItems(i)
                                            If lECUSub.Text <> lArray(i) Then
                                                lECUSub.Text = lArray(i)
                                            End If
                                        Next
                                    End If
                                End If
                            Else
                                'creating list view item for first ECU partner b/c list view item has no subitems
                                lECUItem = New ListViewItem()
                                lECUItem.Tag = lECU
                                lECUItem.Text = lArray(ADDRESS_CLM)
                                templen1 = lArray.GetUpperBound(0)
                                For ii = 1 To templen1
                                    lECUSub = New ListViewItem.ListViewSubItem()
                                    lECUSub.Text = lArray(ii)
                                    lECUItem.SubItems.Add(lECUSub)
                                Next
                                lListView.Items.Add(lECUItem)
                            End If
                            'checking is ECUPartner is programmable again but isn't added as a sub item to lListListView
                            CheckProgramECUCompatibility(lECU, lECUItem, lListView)
                        Next
                    Catch

                        ' Errors while enumerating the ECU list retry the pass up to twice; after
                        ' the third failure the message box is shown and the network is skipped.
                        counter += 1
                        If counter < 3 Then Continue Do
                        MsgBox("Error in UpdateAddressTable() in ISONodeListMod in For Each lECU As ECUPartner In myNet.MyECUList", MsgBoxStyle.Critical, "App Error!")
                    End Try
                    Exit Do
                Loop
                ' Column widths are refitted after each network's rows are written.
                lListView.AutosizeColumnWidthToMaxSize()
            Next

            ' Lets delete any address's which used to have nodes, and rows of units a network
            ' reset has replaced.
            For Each lECUItem In lListView.Items.Cast(Of ListViewItem).ToList()
                addExisting = False

                For Each Node In NetworkMgt.Networks()
                    lNet = Node.Value

                    ' Parses the trimmed address text as hex and keeps the row only if some
                    ' network's address table returns that very same ECUPartner object for it;
                    ' rows for vanished nodes or replaced partners are removed.
                    If lNet.MyAddressToECUPartnerTable(CByte("&H" + lECUItem.Text.Trim)) Is lECUItem.Tag Then
                        addExisting = True
                        Exit For
                    End If
                Next
                If Not addExisting Then
                    lECUItem.Remove()
                End If
            Next
        End If   ' End of nothing check
    End Sub
    <CLSCompliant(False)> Public Sub CheckProgramECUCompatibility(ByRef lECU As ECUPartner, ByRef lvi As ListViewItem, ByRef lListView As DBListView1.DBListView1)  '7.0
        ' Stays False when no hex file is loaded, so the row then gets a white or yellow
        ' background only.
        Dim flashReady As Boolean = False
        'sets flashReady to true if the ECUPartner matches anywhere in the table in the HEX File regardless of column
        ' uses ID numbers from the HEX file on which ECUs the SYW file applies to and checks ECUPartners in BL to see if they are applicable
        If Not IsNothing(currentHexFile) Then
            ' When the hex file carries a config table, its keys are column header texts and its
            ' values are comma-separated lists of accepted cell values.
            If Not IsNothing(lvi) AndAlso Not IsNothing(currentHexFile.configStringToDataTable) AndAlso currentHexFile.configStringToDataTable.Count > 0 Then
                Dim currentFileText As Hashtable = currentHexFile.configStringToDataTable
                ' Starts True; each column whose header is a key resets it and must find a
                ' matching entry. Once one column fails, the "And flashReady" test skips the
                ' remaining columns, so the result is an AND across columns and an OR within each
                ' list.
                flashReady = True
                Dim str As String
                Dim sArray() As String
                Dim lowerLimit As ULong
                Dim upperLimit As ULong
                For columnNumber As Integer = 0 To lListView.Columns.Count - 1
                    str = lListView.Columns.Item(columnNumber).Text
                    If currentFileText.ContainsKey(str) And flashReady Then
                        flashReady = False
                        str = CStr(currentFileText.Item(str))
                        sArray = str.Split(",")
                        For i As Integer = 0 To sArray.GetUpperBound(0)
                            ' ECU P/N special case: cell and entry match when both start with 32
                            ' characters of Chr(255); a longer cell that fails this test does not
                            ' fall through to the other comparisons.
                            If lListView.Columns.Item(columnNumber).Text = "ECU P/N" And lvi.SubItems(columnNumber).Text.Length > 32 And sArray(i).Length >= 32 Then
                                Dim padding As String = New String(Chr(255), 32)
                                If lvi.SubItems(columnNumber).Text.Substring(0, 32) = padding And sArray(i).Substring(0, 32) = padding Then
                                    flashReady = True
                                End If
                            ElseIf sArray(i).Contains("-") Then
                                ' An entry "lo-hi" is an inclusive numeric range, e.g. "100-200"
                                ' accepts a cell "150" but rejects "201"; non-numeric parts or a
                                ' non-numeric cell make the entry not match.
                                If IsNumeric(sArray(i).Split("-")(0)) And IsNumeric(sArray(i).Split("-")(1)) And IsNumeric(lvi.SubItems(columnNumber).Text) Then
                                    lowerLimit = CULng(sArray(i).Split("-")(0))
                                    upperLimit = CULng(sArray(i).Split("-")(1))
                                    If CULng(lvi.SubItems(columnNumber).Text) <= upperLimit And CULng(lvi.SubItems(columnNumber).Text) >= lowerLimit Then
                                        flashReady = True
                                    End If
                                End If
                            ElseIf lvi.SubItems(columnNumber).Text = sArray(i) Then
                                flashReady = True
                            End If
                        Next
                    End If
                Next
                If currentFileText.Contains("ID") And flashReady Then
                    ' The ID of the unit's NAME (low 16 bits of its serial number) must match too.
                    flashReady = False
                    ' Accepted IDs use the same single-value or "lo-hi" forms, checked against the
                    ' low 16 bits of the NAME serial number rather than the ID column, which may
                    ' hold the ECU ID suffix.
                    str = CStr(currentFileText.Item("ID"))
                    sArray = str.Split(",")
                    For i As Integer = 0 To sArray.GetUpperBound(0)
                        If sArray(i).Contains("-") Then
                            lowerLimit = CULng(sArray(i).Split("-")(0))
                            upperLimit = CULng(sArray(i).Split("-")(1))
                            If CULng(Network.jGetSerialNo(lECU.name) And 65535) <= upperLimit And CULng(Network.jGetSerialNo(lECU.name) And 65535) >= lowerLimit Then
                                flashReady = True
                            End If
                        ElseIf (Network.jGetSerialNo(lECU.name) And 65535) = sArray(i) Then
                            flashReady = True
                        End If
                    Next
                End If
            ElseIf Not IsNothing(lvi) And (IsNothing(currentHexFile.configStringToDataTable) Or (Not IsNothing(currentHexFile.configStringToDataTable) AndAlso currentHexFile.configStringToDataTable.Count = 0)) Then
                If Not lECU.addressClaimed And FileLineCount > 0 Then
                    ' Address 241 is always accepted.
                    If lECU.address = 241 Then
                        flashReady = True
                    ElseIf Not MainForm.AdvancedModeToolStripMenuItem.Checked AndAlso lECU.PID = FileName.Substring(1, 3) Then
                        flashReady = True
                    ElseIf Not IsNothing(CANDef.propPIDTable) AndAlso CANDef.propPIDTable.ContainsKey(lECU.address) AndAlso CANDef.propPIDTable.Item(lECU.address) = FileName.Substring(1, 3) Then
                        flashReady = True
                    ElseIf IsNothing(CANDef.propPIDTable) And MainForm.AdvancedModeToolStripMenuItem.Checked Then
                        flashReady = True
                    Else
                        flashReady = False
                    End If
                Else
                    flashReady = False
                End If
            End If
        End If
        ' colors ECUs black if they are J1939 ECUs or the self address
        If lECU.status = ECUPartner.ECUStatus.J1939 Or lECU.address = lECU.Parent.MyAddress Or lECU.status = ECUPartner.ECUStatus.Self Then        '7.0
            lvi.ForeColor = Color.Black
        ElseIf lECU.status = ECUPartner.ECUStatus.ConfigDSequenceError Then              '7.0.10
            lvi.ForeColor = Color.Red

        ElseIf lECU.status = ECUPartner.ECUStatus.OTH Then
            lvi.ForeColor = Color.Blue
        End If

        ' Background: cyan when ready to flash (never for OTH), which takes priority over yellow
        ' for a unit currently being flashed; white otherwise.
        If flashReady And lECU.status <> ECUPartner.ECUStatus.OTH Then
            lvi.BackColor = Color.Cyan
        ElseIf lECU.status = ECUPartner.ECUStatus.CurrentlyFlashed Then                  '  5 Equals CurrentlyFlashed Color.Yellow
            lvi.BackColor = Color.Yellow
        Else
            lvi.BackColor = Color.White
        End If
    End Sub
End Module
