Option Explicit On
Option Strict On
Public Class AddressClaim

    Private Sub btnSendAddrClaim_Click(sender As System.Object, e As System.EventArgs) Handles btnSendAddrClaim.Click
        Dim laData(7) As Byte       'For Address Claim we are creating the J1939Data Class.
        Dim lnLen As Integer = 8
        Dim J1939Data As New LongCanMsgLib.LongCANMsg(lnLen, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended)
        Dim lnIndex As Integer
        For lnIndex = 0 To 7
            laData(lnIndex) = &H0
        Next  'We are setting the default data bytes to ZERO.
        ' Only the source address is required; any other blank or non-numeric field leaves its
        ' bits zero. A number outside 0 to 255 in the source address or a one-byte field is refused.
        If IsNumeric(txtSA.Text) = False OrElse CDbl(txtSA.Text) < 0 OrElse CDbl(txtSA.Text) > 255 Then MsgBox("Invalid Source Address!", MsgBoxStyle.OkOnly, vbNullString) : Return
        For Each lField As TextBox In {txtAA, txtECUInst, txtFC, txtFI, txtIG, txtVS, txtVSI}
            If IsNumeric(lField.Text) AndAlso (CDbl(lField.Text) < 0 OrElse CDbl(lField.Text) > 255) Then MsgBox(lField.Text & " is outside 0 to 255!", MsgBoxStyle.OkOnly, vbNullString) : Return
        Next
        If IsNumeric(txtAA.Text) Then RavenVBJ1939Stack.Network.jSetArbCap(laData, CByte(txtAA.Text))
        If (IsNumeric(txtSN.Text)) And (IsNumeric(txtPF.Text)) Then
            ' Product Family goes above bit 16 of the serial value, e.g. serial 5 and family 2
            ' give &H20005.
            RavenVBJ1939Stack.Network.jSetSerialNo(laData, CInt(txtSN.Text) Or (CInt(txtPF.Text) << 16))
        ElseIf IsNumeric(txtSN.Text) Then
            RavenVBJ1939Stack.Network.jSetSerialNo(laData, CInt(txtSN.Text))
        ElseIf IsNumeric(txtPF.Text) Then
            RavenVBJ1939Stack.Network.jSetSerialNo(laData, CInt(txtPF.Text) << 16)
        End If
        If IsNumeric(txtECUInst.Text) Then RavenVBJ1939Stack.Network.jSetECUInst(laData, CByte(txtECUInst.Text))
        If IsNumeric(txtFC.Text) Then RavenVBJ1939Stack.Network.jSetFuncCode(laData, CByte(txtFC.Text))
        If IsNumeric(txtFI.Text) Then RavenVBJ1939Stack.Network.jSetFuncInst(laData, CByte(txtFI.Text))
        If IsNumeric(txtIG.Text) Then RavenVBJ1939Stack.Network.jSetIndGroup(laData, CByte(txtIG.Text))
        If IsNumeric(txtMC.Text) Then RavenVBJ1939Stack.Network.jSetManfCode(laData, CInt(txtMC.Text))
        If IsNumeric(txtVS.Text) Then RavenVBJ1939Stack.Network.jSetVehSys(laData, CByte(txtVS.Text))
        If IsNumeric(txtVSI.Text) Then RavenVBJ1939Stack.Network.jSetVehSysInst(laData, CByte(txtVSI.Text))
        For lnIndex = 0 To 7
            J1939Data.m_bData(lnIndex) = laData(lnIndex)   'Creating Final Payload.
        Next
        ' The identifier is priority 6, PGN EE00 (Address Claimed), destination FF (global), with
        ' the source address, checked above to be 0 to 255, in the low byte.
        J1939Data.m_dwID = (&H18EEFF00 Or CByte(txtSA.Text)) 'Creating Final Address.
        J1939Data.m_bDLC = 8
        Dim pPartner As RavenVBJ1939Stack.ECUPartner = Nothing
        ' The claim always goes out on the first network.
        Dim lpNetwork As RavenVBJ1939Stack.Network = RavenVBJ1939Stack.NetworkMgt.NetworkInfo(0)
        RavenVBJ1939Stack.NetworkMgt.TxMsgHandler(J1939Data, pPartner, lpNetwork, Nothing)
    End Sub
End Class
