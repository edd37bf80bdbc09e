Imports RavenVBJ1939Stack

''' <summary>
''' Asks one ECU to set a parameter (SPN) to a value, with the same proprietary command that the
''' Parsing tab's Set Value button sends for a signal of the database.
''' </summary>
Public Class SPNValueChange

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim address, spn, value As Integer
        Try
            address = Convert.ToInt32(txtAddress.Text, 16)
            spn = CInt(txtSPN.Text)
            value = CInt(txtValue.Text)
        Catch
            MsgBox("Enter the ECU address in hex, and the SPN and value as numbers.", MsgBoxStyle.OkOnly, "SPN Change Request")
            Exit Sub
        End Try
        If address < 0 Or address > &HFD Or spn < 1 Or spn >= &H100000 Then
            MsgBox("The address must be 0 to FD and the SPN 1 to 1048575.", MsgBoxStyle.OkOnly, "SPN Change Request")
            Exit Sub
        End If

        ' Command byte B1 for SPNs up to 7FFFF and B5 above, then the SPN low byte first with
        ' 18h over its top byte from SPN 100h on, then the value low byte first.
        Dim msg As New LongCanMsgLib.LongCANMsg(8, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
        msg.m_bData(0) = If(spn <= &H7FFFF, &HB1, &HB5)
        msg.m_bData(1) = spn And &HFF
        msg.m_bData(2) = (spn >> 8) And &HFF
        msg.m_bData(3) = (spn >> 16) And &HFF
        If spn >= &H100 Then msg.m_bData(3) = msg.m_bData(3) Or &H18
        For b As Integer = 0 To 3
            msg.m_bData(4 + b) = (value >> (8 * b)) And &HFF
        Next
        msg.m_dwID = &H18EF0000UI Or CUInt(address << 8)
        msg.m_bDLC = 8

        Dim net As Network = NetworkMgt.NetworkInfo(0)
        Dim ecu As ECUPartner = Nothing
        If Not IsNothing(net) Then ecu = net.MyAddressToECUPartnerTable(CByte(address))
        NetworkMgt.TxMsgHandler(msg, ecu, net, Nothing)
    End Sub

End Class
