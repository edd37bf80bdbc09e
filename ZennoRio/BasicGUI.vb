''' <summary>
''' The basic-mode window. MainForm.GUIConfig moves the ECU list, the status strip, the ECU count
''' and the programming file name here, and hides itself.
''' </summary>
Public Class BasicGUI

    Private Sub BasicGUI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = MainForm.Text
        ' GUIConfig places the connect button at its spot in this window.
        Controls.Add(MainForm.but_ConnectChannel1)
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        MainForm.btnBrowseProgrammingFileName_Click(sender, e)
    End Sub

    Private Sub BasicGUI_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The main form is only hidden in basic mode; closing it ends the program.
        MainForm.Close()
    End Sub

End Class
