<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ECUSupplementalInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tvECUSupplementalInfo = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'tvECUSupplementalInfo
        '
        Me.tvECUSupplementalInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvECUSupplementalInfo.Location = New System.Drawing.Point(12, 12)
        Me.tvECUSupplementalInfo.Name = "tvECUSupplementalInfo"
        Me.tvECUSupplementalInfo.Size = New System.Drawing.Size(561, 487)
        Me.tvECUSupplementalInfo.TabIndex = 0
        '
        'ECUSupplementalInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(585, 511)
        Me.Controls.Add(Me.tvECUSupplementalInfo)
        Me.Name = "ECUSupplementalInfo"
        Me.Text = "ECUSupplementalInfo"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvECUSupplementalInfo As System.Windows.Forms.TreeView
End Class
