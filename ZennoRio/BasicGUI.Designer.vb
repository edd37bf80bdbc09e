<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BasicGUI
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblECUCount = New System.Windows.Forms.Label()
        Me.lblECUList = New System.Windows.Forms.Label()
        Me.lblProgrammingFile = New System.Windows.Forms.Label()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblECUCount
        '
        Me.lblECUCount.AutoSize = True
        Me.lblECUCount.Location = New System.Drawing.Point(190, 18)
        Me.lblECUCount.Name = "lblECUCount"
        Me.lblECUCount.TabIndex = 0
        Me.lblECUCount.Text = "ECU count:"
        '
        'lblECUList
        '
        Me.lblECUList.AutoSize = True
        Me.lblECUList.Location = New System.Drawing.Point(10, 62)
        Me.lblECUList.Name = "lblECUList"
        Me.lblECUList.TabIndex = 1
        Me.lblECUList.Text = "ECUs on the bus (right-click an ECU to program it):"
        '
        'lblProgrammingFile
        '
        Me.lblProgrammingFile.AutoSize = True
        Me.lblProgrammingFile.Location = New System.Drawing.Point(10, 322)
        Me.lblProgrammingFile.Name = "lblProgrammingFile"
        Me.lblProgrammingFile.TabIndex = 2
        Me.lblProgrammingFile.Text = "Programming file:"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(251, 338)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.TabIndex = 3
        Me.btnBrowse.Text = "Browse..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'BasicGUI
        '
        Me.ClientSize = New System.Drawing.Size(470, 400)
        Me.Controls.Add(Me.lblECUCount)
        Me.Controls.Add(Me.lblECUList)
        Me.Controls.Add(Me.lblProgrammingFile)
        Me.Controls.Add(Me.btnBrowse)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "BasicGUI"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblECUCount As System.Windows.Forms.Label
    Friend WithEvents lblECUList As System.Windows.Forms.Label
    Friend WithEvents lblProgrammingFile As System.Windows.Forms.Label
    Friend WithEvents btnBrowse As System.Windows.Forms.Button

End Class
