<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMemAccess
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
        Me.txtStartAddress = New System.Windows.Forms.TextBox()
        Me.txtMemAccessLength = New System.Windows.Forms.TextBox()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.lblLength = New System.Windows.Forms.Label()
        Me.gbCommandType = New System.Windows.Forms.GroupBox()
        Me.rbErase = New System.Windows.Forms.RadioButton()
        Me.rbWrite = New System.Windows.Forms.RadioButton()
        Me.rbRead = New System.Windows.Forms.RadioButton()
        Me.rbBootload = New System.Windows.Forms.RadioButton()
        Me.gbAccessType = New System.Windows.Forms.GroupBox()
        Me.rbSpatialAccess = New System.Windows.Forms.RadioButton()
        Me.rbDirectAccess = New System.Windows.Forms.RadioButton()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.lblSPACE = New System.Windows.Forms.Label()
        Me.txtSPACE = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDestAddress = New System.Windows.Forms.ComboBox()
        Me.txtDataToWrite = New System.Windows.Forms.TextBox()
        Me.lblDataToWrite = New System.Windows.Forms.Label()
        Me.memAccessSaveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.memAccessFileControls = New System.Windows.Forms.Panel()
        Me.memAccessFileName = New System.Windows.Forms.TextBox()
        Me.browseButton = New System.Windows.Forms.Button()
        Me.gbCommandType.SuspendLayout()
        Me.gbAccessType.SuspendLayout()
        Me.memAccessFileControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtStartAddress
        '
        Me.txtStartAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStartAddress.Location = New System.Drawing.Point(167, 42)
        Me.txtStartAddress.Margin = New System.Windows.Forms.Padding(4)
        Me.txtStartAddress.Name = "txtStartAddress"
        Me.txtStartAddress.Size = New System.Drawing.Size(140, 26)
        Me.txtStartAddress.TabIndex = 0
        '
        'txtMemAccessLength
        '
        Me.txtMemAccessLength.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMemAccessLength.Location = New System.Drawing.Point(167, 76)
        Me.txtMemAccessLength.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMemAccessLength.Name = "txtMemAccessLength"
        Me.txtMemAccessLength.Size = New System.Drawing.Size(140, 26)
        Me.txtMemAccessLength.TabIndex = 1
        '
        'lblAddress
        '
        Me.lblAddress.AutoSize = True
        Me.lblAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddress.Location = New System.Drawing.Point(15, 46)
        Me.lblAddress.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(134, 20)
        Me.lblAddress.TabIndex = 2
        Me.lblAddress.Text = "Starting Address"
        '
        'lblLength
        '
        Me.lblLength.AutoSize = True
        Me.lblLength.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLength.Location = New System.Drawing.Point(35, 80)
        Me.lblLength.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(117, 20)
        Me.lblLength.TabIndex = 3
        Me.lblLength.Text = "Length (bytes)"
        Me.lblLength.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'gbCommandType
        '
        Me.gbCommandType.Controls.Add(Me.rbErase)
        Me.gbCommandType.Controls.Add(Me.rbWrite)
        Me.gbCommandType.Controls.Add(Me.rbRead)
        Me.gbCommandType.Controls.Add(Me.rbBootload)
        Me.gbCommandType.Location = New System.Drawing.Point(17, 110)
        Me.gbCommandType.Margin = New System.Windows.Forms.Padding(4)
        Me.gbCommandType.Name = "gbCommandType"
        Me.gbCommandType.Padding = New System.Windows.Forms.Padding(4)
        Me.gbCommandType.Size = New System.Drawing.Size(96, 133)
        Me.gbCommandType.TabIndex = 4
        Me.gbCommandType.TabStop = False
        Me.gbCommandType.Text = "Command"
        '
        'rbErase
        '
        Me.rbErase.AutoSize = True
        Me.rbErase.Location = New System.Drawing.Point(8, 80)
        Me.rbErase.Margin = New System.Windows.Forms.Padding(4)
        Me.rbErase.Name = "rbErase"
        Me.rbErase.Size = New System.Drawing.Size(66, 21)
        Me.rbErase.TabIndex = 2
        Me.rbErase.Text = "Erase"
        Me.rbErase.UseVisualStyleBackColor = True
        '
        'rbWrite
        '
        Me.rbWrite.AutoSize = True
        Me.rbWrite.Location = New System.Drawing.Point(8, 52)
        Me.rbWrite.Margin = New System.Windows.Forms.Padding(4)
        Me.rbWrite.Name = "rbWrite"
        Me.rbWrite.Size = New System.Drawing.Size(62, 21)
        Me.rbWrite.TabIndex = 1
        Me.rbWrite.Text = "Write"
        Me.rbWrite.UseVisualStyleBackColor = True
        '
        'rbRead
        '
        Me.rbRead.AutoSize = True
        Me.rbRead.Checked = True
        Me.rbRead.Location = New System.Drawing.Point(8, 23)
        Me.rbRead.Margin = New System.Windows.Forms.Padding(4)
        Me.rbRead.Name = "rbRead"
        Me.rbRead.Size = New System.Drawing.Size(63, 21)
        Me.rbRead.TabIndex = 0
        Me.rbRead.TabStop = True
        Me.rbRead.Text = "Read"
        Me.rbRead.UseVisualStyleBackColor = True
        '
        'rbBootload
        '
        Me.rbBootload.AutoSize = True
        Me.rbBootload.Location = New System.Drawing.Point(8, 107)
        Me.rbBootload.Margin = New System.Windows.Forms.Padding(4)
        Me.rbBootload.Name = "rbBootload"
        Me.rbBootload.Size = New System.Drawing.Size(85, 21)
        Me.rbBootload.TabIndex = 3
        Me.rbBootload.Text = "Bootload"
        Me.rbBootload.UseVisualStyleBackColor = True
        '
        'gbAccessType
        '
        Me.gbAccessType.Controls.Add(Me.rbSpatialAccess)
        Me.gbAccessType.Controls.Add(Me.rbDirectAccess)
        Me.gbAccessType.Location = New System.Drawing.Point(143, 110)
        Me.gbAccessType.Margin = New System.Windows.Forms.Padding(4)
        Me.gbAccessType.Name = "gbAccessType"
        Me.gbAccessType.Padding = New System.Windows.Forms.Padding(4)
        Me.gbAccessType.Size = New System.Drawing.Size(167, 81)
        Me.gbAccessType.TabIndex = 5
        Me.gbAccessType.TabStop = False
        Me.gbAccessType.Text = "Access Type"
        '
        'rbSpatialAccess
        '
        Me.rbSpatialAccess.AutoSize = True
        Me.rbSpatialAccess.Location = New System.Drawing.Point(13, 52)
        Me.rbSpatialAccess.Margin = New System.Windows.Forms.Padding(4)
        Me.rbSpatialAccess.Name = "rbSpatialAccess"
        Me.rbSpatialAccess.Size = New System.Drawing.Size(121, 21)
        Me.rbSpatialAccess.TabIndex = 1
        Me.rbSpatialAccess.Text = "Spatial Access"
        Me.rbSpatialAccess.UseVisualStyleBackColor = True
        '
        'rbDirectAccess
        '
        Me.rbDirectAccess.AutoSize = True
        Me.rbDirectAccess.Checked = True
        Me.rbDirectAccess.Location = New System.Drawing.Point(13, 23)
        Me.rbDirectAccess.Margin = New System.Windows.Forms.Padding(4)
        Me.rbDirectAccess.Name = "rbDirectAccess"
        Me.rbDirectAccess.Size = New System.Drawing.Size(115, 21)
        Me.rbDirectAccess.TabIndex = 0
        Me.rbDirectAccess.TabStop = True
        Me.rbDirectAccess.Text = "Direct Access"
        Me.rbDirectAccess.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(92, 302)
        Me.btnStart.Margin = New System.Windows.Forms.Padding(4)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(163, 48)
        Me.btnStart.TabIndex = 6
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'lblSPACE
        '
        Me.lblSPACE.AutoSize = True
        Me.lblSPACE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSPACE.Location = New System.Drawing.Point(88, 11)
        Me.lblSPACE.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSPACE.Name = "lblSPACE"
        Me.lblSPACE.Size = New System.Drawing.Size(65, 20)
        Me.lblSPACE.TabIndex = 7
        Me.lblSPACE.Text = "SPACE"
        Me.lblSPACE.Visible = False
        '
        'txtSPACE
        '
        Me.txtSPACE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSPACE.Location = New System.Drawing.Point(167, 7)
        Me.txtSPACE.Margin = New System.Windows.Forms.Padding(4)
        Me.txtSPACE.Name = "txtSPACE"
        Me.txtSPACE.Size = New System.Drawing.Size(140, 26)
        Me.txtSPACE.TabIndex = 8
        Me.txtSPACE.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(121, 218)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 20)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Dest Address"
        '
        'txtDestAddress
        '
        Me.txtDestAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDestAddress.FormattingEnabled = True
        Me.txtDestAddress.Location = New System.Drawing.Point(237, 213)
        Me.txtDestAddress.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDestAddress.Name = "txtDestAddress"
        Me.txtDestAddress.Size = New System.Drawing.Size(71, 28)
        Me.txtDestAddress.TabIndex = 11
        '
        'txtDataToWrite
        '
        Me.txtDataToWrite.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataToWrite.Location = New System.Drawing.Point(184, 256)
        Me.txtDataToWrite.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDataToWrite.Name = "txtDataToWrite"
        Me.txtDataToWrite.Size = New System.Drawing.Size(140, 26)
        Me.txtDataToWrite.TabIndex = 12
        '
        'lblDataToWrite
        '
        Me.lblDataToWrite.AutoSize = True
        Me.lblDataToWrite.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataToWrite.Location = New System.Drawing.Point(16, 257)
        Me.lblDataToWrite.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDataToWrite.Name = "lblDataToWrite"
        Me.lblDataToWrite.Size = New System.Drawing.Size(150, 20)
        Me.lblDataToWrite.TabIndex = 13
        Me.lblDataToWrite.Text = "Data (comma-sep)"
        Me.lblDataToWrite.Visible = False
        '
        'memAccessSaveDialog
        '
        Me.memAccessSaveDialog.CreatePrompt = True
        Me.memAccessSaveDialog.Filter = """Hex file (*.hex)|*.hex"""
        Me.memAccessSaveDialog.Title = """Select Output File"""
        '
        'memAccessFileControls
        '
        Me.memAccessFileControls.Controls.Add(Me.memAccessFileName)
        Me.memAccessFileControls.Controls.Add(Me.browseButton)
        Me.memAccessFileControls.Location = New System.Drawing.Point(20, 250)
        Me.memAccessFileControls.Name = "memAccessFileControls"
        Me.memAccessFileControls.Size = New System.Drawing.Size(311, 35)
        Me.memAccessFileControls.TabIndex = 14
        '
        'memAccessFileName
        '
        Me.memAccessFileName.Location = New System.Drawing.Point(5, 7)
        Me.memAccessFileName.Name = "memAccessFileName"
        Me.memAccessFileName.ReadOnly = True
        Me.memAccessFileName.Size = New System.Drawing.Size(265, 22)
        Me.memAccessFileName.TabIndex = 1
        '
        'browseButton
        '
        Me.browseButton.Location = New System.Drawing.Point(276, 6)
        Me.browseButton.Name = "browseButton"
        Me.browseButton.Size = New System.Drawing.Size(32, 23)
        Me.browseButton.TabIndex = 0
        Me.browseButton.Text = "..."
        Me.browseButton.UseVisualStyleBackColor = True
        '
        'frmMemAccess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(340, 362)
        Me.Controls.Add(Me.memAccessFileControls)
        Me.Controls.Add(Me.lblDataToWrite)
        Me.Controls.Add(Me.txtDataToWrite)
        Me.Controls.Add(Me.gbCommandType)
        Me.Controls.Add(Me.txtDestAddress)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtSPACE)
        Me.Controls.Add(Me.lblSPACE)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.gbAccessType)
        Me.Controls.Add(Me.lblLength)
        Me.Controls.Add(Me.lblAddress)
        Me.Controls.Add(Me.txtMemAccessLength)
        Me.Controls.Add(Me.txtStartAddress)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmMemAccess"
        Me.Text = "MemAccess"
        Me.gbCommandType.ResumeLayout(False)
        Me.gbCommandType.PerformLayout()
        Me.gbAccessType.ResumeLayout(False)
        Me.gbAccessType.PerformLayout()
        Me.memAccessFileControls.ResumeLayout(False)
        Me.memAccessFileControls.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtStartAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtMemAccessLength As System.Windows.Forms.TextBox
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents lblLength As System.Windows.Forms.Label
    Friend WithEvents gbCommandType As System.Windows.Forms.GroupBox
    Friend WithEvents rbWrite As System.Windows.Forms.RadioButton
    Friend WithEvents rbRead As System.Windows.Forms.RadioButton
    Friend WithEvents gbAccessType As System.Windows.Forms.GroupBox
    Friend WithEvents rbSpatialAccess As System.Windows.Forms.RadioButton
    Friend WithEvents rbDirectAccess As System.Windows.Forms.RadioButton
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents lblSPACE As System.Windows.Forms.Label
    Friend WithEvents txtSPACE As System.Windows.Forms.TextBox
    Friend WithEvents rbErase As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDestAddress As System.Windows.Forms.ComboBox
    Friend WithEvents rbBootload As System.Windows.Forms.RadioButton
    Friend WithEvents txtDataToWrite As System.Windows.Forms.TextBox
    Friend WithEvents lblDataToWrite As System.Windows.Forms.Label
    Friend WithEvents memAccessSaveDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents memAccessFileControls As System.Windows.Forms.Panel
    Friend WithEvents browseButton As System.Windows.Forms.Button
    Friend WithEvents memAccessFileName As System.Windows.Forms.TextBox
End Class
