Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The basic window's connect button: connects the first CAN adapter found, or, while one
    ''' runs, disconnects them all.
    ''' </summary>
    Private Sub but_ConnectChannel1_Click(sender As Object, e As EventArgs) Handles but_ConnectChannel1.Click
        If CANHardware.AnyHardwareRunning Then
            DisconnectAllCANProbes()
        Else
            ConnectToFirstAvailableCANProbe()
            If CANHardware.AnyHardwareRunning Then but_ConnectChannel1.BackColor = Color.Green
        End If
    End Sub

End Class
