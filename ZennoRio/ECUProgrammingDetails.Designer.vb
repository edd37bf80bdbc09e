<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ECUProgrammingDetails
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
        Me.lvECUProgDetails = New DBListView1.DBListView1()
        Me.clmField = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmTarget = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmActual = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SuspendLayout()
        '
        'lvECUProgDetails
        '
        Me.lvECUProgDetails.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmField, Me.clmTarget, Me.clmActual})
        Me.lvECUProgDetails.FullRowSelect = True
        Me.lvECUProgDetails.GridLines = True
        Me.lvECUProgDetails.Location = New System.Drawing.Point(7, 6)
        Me.lvECUProgDetails.Name = "lvECUProgDetails"
        Me.lvECUProgDetails.Size = New System.Drawing.Size(320, 386)
        Me.lvECUProgDetails.TabIndex = 0
        Me.lvECUProgDetails.UseCompatibleStateImageBehavior = False
        Me.lvECUProgDetails.View = System.Windows.Forms.View.Details
        '
        'clmField
        '
        Me.clmField.Text = "Field"
        Me.clmField.Width = 119
        '
        'clmTarget
        '
        Me.clmTarget.Text = "Target"
        Me.clmTarget.Width = 102
        '
        'clmActual
        '
        Me.clmActual.Text = "Actual"
        Me.clmActual.Width = 95
        '
        'ECUProgrammingDetails
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(781, 399)
        Me.Controls.Add(Me.lvECUProgDetails)
        Me.Name = "ECUProgrammingDetails"
        Me.Text = "ECU/Sft Compatibility"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvECUProgDetails As DBListView1.DBListView1
    Friend WithEvents clmField As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmTarget As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmActual As System.Windows.Forms.ColumnHeader
End Class
