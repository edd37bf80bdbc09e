Imports RavenVBJ1939Stack

Public Class ECUSupplementalInfo
    Private myECU As ECUPartner

    Public Sub New(ByRef lECU As ECUPartner)
        InitializeComponent()
        myECU = lECU
    End Sub

    Private Sub ECUSupplementalInfo_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim tn As New TreeNode
        ' The title pads the address to two hex digits, so address 5 shows as "05", while the
        ' Address node below shows it unpadded.
        Me.Text = "Additional Information for ECU at Address: " & Hex(myECU.address).PadLeft(2, "0"c)
        'First the ECU addressing Info
        tn.Text = "ECU Addressing & NAME Info"
        tn.Nodes().Add("Address: " & Hex(myECU.address))
        ' The NAME is shown only after the address claim has completed; before that it is reported
        ' as UNKNOWN rather than printed.
        If Not myECU.addressClaimed Then
            tn.Nodes().Add("NAME: UNKNOWN")
        Else
            tn.Nodes().Add("NAME: " & Hex(myECU.name))
        End If
        tn.Nodes().Add("Channel: " & myECU.Parent.Key.ToString())
        tvECUSupplementalInfo.Nodes.Add(tn)

        'Next the message counter for the ecu
        tn = New TreeNode
        tn.Text = "CAN Messaging Information"
        tn.Nodes().Add("Total CAN Messages Sent: " & myECU.MyRawMsgCount)
        tvECUSupplementalInfo.Nodes.Add(tn)


        'Next is the Software  ID
        tn = New TreeNode
        tn.Text = "Software ID"
        ' A missing Software ID or ECU ID shows as UNKNOWN, so each of these sections always has
        ' exactly one child node.
        If Not IsNothing(myECU.SoftwareID) Then
            tn.Nodes().Add(myECU.SoftwareID)
        Else
            tn.Nodes().Add("UNKNOWN")
        End If
        tvECUSupplementalInfo.Nodes.Add(tn)

        'Next is the ECU ID
        tn = New TreeNode
        tn.Text = "ECU ID"
        If Not IsNothing(myECU.ECUID) Then
            tn.Nodes().Add(myECU.ECUID)
        Else
            tn.Nodes().Add("UNKNOWN")
        End If
        tvECUSupplementalInfo.Nodes.Add(tn)

        'And lastly, proprietary info
        If jGetManfCode(myECU.name) = J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE Then
            ' This section is added only for the MELVALIN_SERVICE manufacturer code and a non-empty
            ' PCB number; the revision line is optional.
            If myECU.GetPCBAssemblyNum <> "" Then
                tn = New TreeNode
                tn.Text = "Proprietary Information"
                tn.Nodes().Add("PCB Number: " & (myECU.GetPCBAssemblyNum))
                If myECU.GetPCBAssemblyRev <> "" Then tn.Nodes().Add("PCB Rev: " & myECU.GetPCBAssemblyRev)
                tvECUSupplementalInfo.Nodes.Add(tn)
            End If
        End If

    End Sub

End Class
