''' <summary>
''' Lets the user define a transmit CAN message, or edit the one held in MainForm.xMitMsgDef, and
''' passes the result to MainForm.AddXMitMessageToList. On load the form fills a private byte buffer
''' with 0xFF, copies in the stored message when editMode is set, and lists the keys of
''' NetworkMgt.Networks as channels. Eight hex boxes show an eight-byte window onto the buffer,
''' placed by startingDataIndex and moved by the previous and next buttons; leaving a box writes its
''' value back. editMode must be set before the form loads, since Load reads it once.
''' </summary>
Public Class XMitDeclaration
    Public editMode As Boolean
    Public editMsgNumber As Integer
    ''' <summary>
    ''' 1-based number of the first byte on the current page, moved only in steps of 8 from 1, so it
    ''' is always 1, 9, 17 and so on.
    ''' </summary>
    Public startingDataIndex As Integer
    Public msgTag As String
    ''' <summary>
    ''' Holds every data byte of the message from index 0. The eight text boxes show a window onto
    ''' it; the last page of a 1785-byte message starts at byte 1785 and shows up to data(1791).
    ''' </summary>
    Dim data(1791) As Byte

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        Dim id As UInt32
        Dim idType As LongCanMsgLib.LongCANMsg.IDTypeEnum
        Dim length As Int32
        Dim num As Int32
        Dim vData As Object = Nothing

        ' Extended 29-bit IDs are the default; only a checked standard-ID button switches to
        ' 11-bit.
        idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.Force_29Bit

        If rbStdID.Checked Then
            idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.Force_11Bit
        End If

        length = Val(txtLen.Text)

        ' MainForm.xMitMsgDef is reassigned to a new object each time, even in edit mode, rather
        ' than updating the one read in Load.
        MainForm.xMitMsgDef = New LongCanMsgLib.LongCANMsg(length, vData, idType)

        ' The ID box is read as hexadecimal, so "1A" gives 26.
        MainForm.xMitMsgDef.m_dwID = Val("&H" & UCase(txtID.Text))

        MainForm.xMitMsgDef.m_bDLC = Val(txtLen.Text)
        MainForm.xMitMsgDef.MyTag = txtMsgTag.Text
        MainForm.xMitMsgDef.m_Network = comboChannel.SelectedItem

        ' Only the first length bytes are copied, so bytes typed past the length are dropped; a
        ' length of 0 copies nothing.
        For num = 0 To Val(txtLen.Text) - 1
            MainForm.xMitMsgDef.m_bData(num) = data(num)
        Next

        ' Val reads leading digits only, so a non-numeric interval becomes 0.
        MainForm.xMitMsgDef.m_dblTime = Val(txtInterval.Text)

        MainForm.AddXMitMessageToList(MainForm.xMitMsgDef)

        Me.Close()

    End Sub

    Private Sub XMitDeclaration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim num As Int32
        Dim index As Int32
        Dim networkEnumerator As IDictionaryEnumerator

        ' Unset bytes therefore show as "FF" in the boxes.
        startingDataIndex = 1
        For num = 0 To 1791
            data(num) = 255
        Next

        If editMode Then

            ' Edit mode relies on MainForm.xMitMsgDef already holding the message to edit.
            txtID.Text = Hex(MainForm.xMitMsgDef.m_dwID)
            txtLen.Text = MainForm.xMitMsgDef.m_bDLC.ToString
            For index = 0 To MainForm.xMitMsgDef.m_bDLC - 1
                data(index) = MainForm.xMitMsgDef.m_bData(index)
            Next
            txtInterval.Text = MainForm.xMitMsgDef.m_dblTime.ToString

            txtMsgTag.Text = MainForm.xMitMsgDef.MyTag

            networkEnumerator = RavenVBJ1939Stack.NetworkMgt.Networks.GetEnumerator
            Do While networkEnumerator.MoveNext
                Dim myDE As DictionaryEntry = networkEnumerator.Current
                comboChannel.Items.Add(myDE.Key)
            Loop

            ' The saved channel is selected only if that network is still listed; otherwise
            ' nothing is selected.
            If comboChannel.Items.Contains(MainForm.xMitMsgDef.m_Network) Then
                comboChannel.SelectedItem = MainForm.xMitMsgDef.m_Network
            End If

            If MainForm.xMitMsgDef.m_idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.Force_29Bit Then
                rbExtID.Checked = True
                rbStdID.Checked = False
            Else
                rbStdID.Checked = True
                rbExtID.Checked = False
            End If
        Else
            networkEnumerator = RavenVBJ1939Stack.NetworkMgt.Networks.GetEnumerator
            While networkEnumerator.MoveNext
                Dim myDE As DictionaryEntry = networkEnumerator.Current
                comboChannel.Items.Add(myDE.Key)
            End While

            ' A single network is picked automatically; with several the user must choose.
            If comboChannel.Items.Count = 1 Then
                comboChannel.SelectedIndex = 0
            End If
            rbExtID.Checked = True
            rbStdID.Checked = False
        End If

        UpdateDataIndexDisplay()

    End Sub

    ''' <summary>
    ''' Runs on leaving the length box. A length of 8 or less resets the window to the first page; a
    ''' longer one keeps the page and only refreshes the buttons.
    ''' </summary>
    Private Sub txtLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLen.Leave
        If Val(Me.txtLen.Text) > 8 Then
            UpdateDataIndexDisplay()
        Else
            startingDataIndex = 1
            UpdateDataIndexDisplay()
        End If
    End Sub

    Private Sub btnChangeData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevData.Click _
        , btnNextData.Click
        ' The clicked button is told apart by its Name.
        If sender.name = "btnNextData" Then
            startingDataIndex += 8
        Else
            startingDataIndex -= 8
            If startingDataIndex < 1 Then
                startingDataIndex = 1
            End If
        End If
        UpdateDataIndexDisplay()
    End Sub

    Private Sub UpdateDataIndexDisplay()

        ' Labels show 1-based byte numbers while the buffer is 0-based.
        lblDataIndex1.Text = startingDataIndex
        lblDataIndex2.Text = startingDataIndex + 1
        lblDataIndex3.Text = startingDataIndex + 2
        lblDataIndex4.Text = startingDataIndex + 3
        lblDataIndex5.Text = startingDataIndex + 4
        lblDataIndex6.Text = startingDataIndex + 5
        lblDataIndex7.Text = startingDataIndex + 6
        lblDataIndex8.Text = startingDataIndex + 7

        ' Box 0 maps to data(startingDataIndex - 1); each later box is one byte further.
        Me.txtData0.Text = Hex(data(startingDataIndex - 1))
        Me.txtData1.Text = Hex(data(startingDataIndex))
        Me.txtData2.Text = Hex(data(startingDataIndex + 1))
        Me.txtData3.Text = Hex(data(startingDataIndex + 2))
        Me.txtData4.Text = Hex(data(startingDataIndex + 3))
        Me.txtData5.Text = Hex(data(startingDataIndex + 4))
        Me.txtData6.Text = Hex(data(startingDataIndex + 5))
        Me.txtData7.Text = Hex(data(startingDataIndex + 6))
        ' With length 20 and start 17, 24 >= 20 hides Next, so that is the last page, though bytes
        ' 21 to 24 still show.
        If startingDataIndex + 7 >= Val(txtLen.Text) Then
            btnNextData.Visible = False
        Else
            btnNextData.Visible = True
        End If
        If startingDataIndex = 1 Then
            btnPrevData.Visible = False
        Else
            btnPrevData.Visible = True
        End If

    End Sub


    ''' <summary>
    ''' Runs on leaving a data box and writes its hex value to the same buffer position
    ''' UpdateDataIndexDisplay used for that box.
    ''' </summary>
    Private Sub txtData_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles txtData0.Leave, txtData1.Leave, txtData2.Leave, txtData3.Leave, _
            txtData4.Leave, txtData5.Leave, txtData6.Leave, txtData7.Leave

        If sender.name = "txtData0" Then

            data(startingDataIndex - 1) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData1" Then
            data(startingDataIndex) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData2" Then
            data(startingDataIndex + 1) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData3" Then
            data(startingDataIndex + 2) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData4" Then
            data(startingDataIndex + 3) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData5" Then
            data(startingDataIndex + 4) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData6" Then
            data(startingDataIndex + 5) = Val("&H" & UCase(sender.text))

        ElseIf sender.name = "txtData7" Then
            data(startingDataIndex + 6) = Val("&H" & UCase(sender.text))


        End If

    End Sub


End Class
