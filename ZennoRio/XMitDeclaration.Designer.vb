<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XMitDeclaration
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
        Me.txtData0 = New System.Windows.Forms.TextBox()
        Me.txtData1 = New System.Windows.Forms.TextBox()
        Me.txtData2 = New System.Windows.Forms.TextBox()
        Me.txtData3 = New System.Windows.Forms.TextBox()
        Me.txtData4 = New System.Windows.Forms.TextBox()
        Me.txtData5 = New System.Windows.Forms.TextBox()
        Me.txtData6 = New System.Windows.Forms.TextBox()
        Me.txtData7 = New System.Windows.Forms.TextBox()
        Me.txtID = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblDataIndex1 = New System.Windows.Forms.Label()
        Me.lblDataIndex2 = New System.Windows.Forms.Label()
        Me.lblDataIndex3 = New System.Windows.Forms.Label()
        Me.lblDataIndex4 = New System.Windows.Forms.Label()
        Me.lblDataIndex5 = New System.Windows.Forms.Label()
        Me.lblDataIndex6 = New System.Windows.Forms.Label()
        Me.lblDataIndex7 = New System.Windows.Forms.Label()
        Me.lblDataIndex8 = New System.Windows.Forms.Label()
        Me.txtLen = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.txtInterval = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnNextData = New System.Windows.Forms.Button()
        Me.btnPrevData = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMsgTag = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.comboChannel = New System.Windows.Forms.ComboBox()
        Me.rbExtID = New System.Windows.Forms.RadioButton()
        Me.rbStdID = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'txtData0
        '
        Me.txtData0.Location = New System.Drawing.Point(308, 27)
        Me.txtData0.MaxLength = 2
        Me.txtData0.Name = "txtData0"
        Me.txtData0.Size = New System.Drawing.Size(25, 20)
        Me.txtData0.TabIndex = 3
        '
        'txtData1
        '
        Me.txtData1.Location = New System.Drawing.Point(339, 27)
        Me.txtData1.MaxLength = 2
        Me.txtData1.Name = "txtData1"
        Me.txtData1.Size = New System.Drawing.Size(25, 20)
        Me.txtData1.TabIndex = 4
        '
        'txtData2
        '
        Me.txtData2.Location = New System.Drawing.Point(370, 27)
        Me.txtData2.MaxLength = 2
        Me.txtData2.Name = "txtData2"
        Me.txtData2.Size = New System.Drawing.Size(25, 20)
        Me.txtData2.TabIndex = 5
        '
        'txtData3
        '
        Me.txtData3.Location = New System.Drawing.Point(401, 27)
        Me.txtData3.MaxLength = 2
        Me.txtData3.Name = "txtData3"
        Me.txtData3.Size = New System.Drawing.Size(25, 20)
        Me.txtData3.TabIndex = 6
        '
        'txtData4
        '
        Me.txtData4.Location = New System.Drawing.Point(432, 27)
        Me.txtData4.MaxLength = 2
        Me.txtData4.Name = "txtData4"
        Me.txtData4.Size = New System.Drawing.Size(25, 20)
        Me.txtData4.TabIndex = 7
        '
        'txtData5
        '
        Me.txtData5.Location = New System.Drawing.Point(463, 27)
        Me.txtData5.MaxLength = 2
        Me.txtData5.Name = "txtData5"
        Me.txtData5.Size = New System.Drawing.Size(25, 20)
        Me.txtData5.TabIndex = 8
        '
        'txtData6
        '
        Me.txtData6.Location = New System.Drawing.Point(494, 27)
        Me.txtData6.MaxLength = 2
        Me.txtData6.Name = "txtData6"
        Me.txtData6.Size = New System.Drawing.Size(25, 20)
        Me.txtData6.TabIndex = 9
        '
        'txtData7
        '
        Me.txtData7.Location = New System.Drawing.Point(525, 27)
        Me.txtData7.MaxLength = 2
        Me.txtData7.Name = "txtData7"
        Me.txtData7.Size = New System.Drawing.Size(25, 20)
        Me.txtData7.TabIndex = 10
        '
        'txtID
        '
        Me.txtID.Location = New System.Drawing.Point(7, 26)
        Me.txtID.MaxLength = 8
        Me.txtID.Name = "txtID"
        Me.txtID.Size = New System.Drawing.Size(97, 20)
        Me.txtID.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 16)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Msg Identifier"
        '
        'lblDataIndex1
        '
        Me.lblDataIndex1.AutoSize = True
        Me.lblDataIndex1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex1.Location = New System.Drawing.Point(312, 8)
        Me.lblDataIndex1.Name = "lblDataIndex1"
        Me.lblDataIndex1.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex1.TabIndex = 10
        Me.lblDataIndex1.Text = " 1 "
        '
        'lblDataIndex2
        '
        Me.lblDataIndex2.AutoSize = True
        Me.lblDataIndex2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex2.Location = New System.Drawing.Point(343, 8)
        Me.lblDataIndex2.Name = "lblDataIndex2"
        Me.lblDataIndex2.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex2.TabIndex = 11
        Me.lblDataIndex2.Text = " 2 "
        '
        'lblDataIndex3
        '
        Me.lblDataIndex3.AutoSize = True
        Me.lblDataIndex3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex3.Location = New System.Drawing.Point(374, 8)
        Me.lblDataIndex3.Name = "lblDataIndex3"
        Me.lblDataIndex3.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex3.TabIndex = 12
        Me.lblDataIndex3.Text = " 3 "
        '
        'lblDataIndex4
        '
        Me.lblDataIndex4.AutoSize = True
        Me.lblDataIndex4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex4.Location = New System.Drawing.Point(405, 8)
        Me.lblDataIndex4.Name = "lblDataIndex4"
        Me.lblDataIndex4.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex4.TabIndex = 13
        Me.lblDataIndex4.Text = " 4 "
        '
        'lblDataIndex5
        '
        Me.lblDataIndex5.AutoSize = True
        Me.lblDataIndex5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex5.Location = New System.Drawing.Point(436, 8)
        Me.lblDataIndex5.Name = "lblDataIndex5"
        Me.lblDataIndex5.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex5.TabIndex = 14
        Me.lblDataIndex5.Text = " 5 "
        '
        'lblDataIndex6
        '
        Me.lblDataIndex6.AutoSize = True
        Me.lblDataIndex6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex6.Location = New System.Drawing.Point(467, 8)
        Me.lblDataIndex6.Name = "lblDataIndex6"
        Me.lblDataIndex6.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex6.TabIndex = 15
        Me.lblDataIndex6.Text = " 6 "
        '
        'lblDataIndex7
        '
        Me.lblDataIndex7.AutoSize = True
        Me.lblDataIndex7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex7.Location = New System.Drawing.Point(498, 8)
        Me.lblDataIndex7.Name = "lblDataIndex7"
        Me.lblDataIndex7.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex7.TabIndex = 16
        Me.lblDataIndex7.Text = " 7 "
        '
        'lblDataIndex8
        '
        Me.lblDataIndex8.AutoSize = True
        Me.lblDataIndex8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataIndex8.Location = New System.Drawing.Point(529, 8)
        Me.lblDataIndex8.Name = "lblDataIndex8"
        Me.lblDataIndex8.Size = New System.Drawing.Size(21, 16)
        Me.lblDataIndex8.TabIndex = 17
        Me.lblDataIndex8.Text = " 8 "
        '
        'txtLen
        '
        Me.txtLen.Location = New System.Drawing.Point(259, 27)
        Me.txtLen.MaxLength = 4
        Me.txtLen.Name = "txtLen"
        Me.txtLen.Size = New System.Drawing.Size(36, 20)
        Me.txtLen.TabIndex = 2
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(254, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(48, 16)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Length"
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(655, 19)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 35)
        Me.btnAdd.TabIndex = 13
        Me.btnAdd.Text = "Add Msg"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(566, 27)
        Me.txtInterval.MaxLength = 5
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(74, 20)
        Me.txtInterval.TabIndex = 11
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(560, 7)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(89, 16)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "TX Interval (s)"
        '
        'btnNextData
        '
        Me.btnNextData.Location = New System.Drawing.Point(464, 53)
        Me.btnNextData.Name = "btnNextData"
        Me.btnNextData.Size = New System.Drawing.Size(86, 21)
        Me.btnNextData.TabIndex = 23
        Me.btnNextData.Text = "Next Data Set"
        Me.btnNextData.UseVisualStyleBackColor = True
        Me.btnNextData.Visible = False
        '
        'btnPrevData
        '
        Me.btnPrevData.Location = New System.Drawing.Point(308, 53)
        Me.btnPrevData.Name = "btnPrevData"
        Me.btnPrevData.Size = New System.Drawing.Size(86, 21)
        Me.btnPrevData.TabIndex = 24
        Me.btnPrevData.Text = "Prev Data Set"
        Me.btnPrevData.UseVisualStyleBackColor = True
        Me.btnPrevData.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Msg Tag"
        '
        'txtMsgTag
        '
        Me.txtMsgTag.Location = New System.Drawing.Point(6, 69)
        Me.txtMsgTag.Name = "txtMsgTag"
        Me.txtMsgTag.Size = New System.Drawing.Size(181, 20)
        Me.txtMsgTag.TabIndex = 12
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(187, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 16)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Channel"
        '
        'comboChannel
        '
        Me.comboChannel.FormattingEnabled = True
        Me.comboChannel.Location = New System.Drawing.Point(179, 26)
        Me.comboChannel.Name = "comboChannel"
        Me.comboChannel.Size = New System.Drawing.Size(72, 21)
        Me.comboChannel.TabIndex = 1
        '
        'rbExtID
        '
        Me.rbExtID.AutoSize = True
        Me.rbExtID.Checked = True
        Me.rbExtID.Location = New System.Drawing.Point(110, 19)
        Me.rbExtID.Name = "rbExtID"
        Me.rbExtID.Size = New System.Drawing.Size(54, 17)
        Me.rbExtID.TabIndex = 28
        Me.rbExtID.TabStop = True
        Me.rbExtID.Text = "Ext ID"
        Me.rbExtID.UseVisualStyleBackColor = True
        '
        'rbStdID
        '
        Me.rbStdID.AutoSize = True
        Me.rbStdID.Location = New System.Drawing.Point(110, 37)
        Me.rbStdID.Name = "rbStdID"
        Me.rbStdID.Size = New System.Drawing.Size(55, 17)
        Me.rbStdID.TabIndex = 29
        Me.rbStdID.Text = "Std ID"
        Me.rbStdID.UseVisualStyleBackColor = True
        '
        'XMitDeclaration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(741, 94)
        Me.Controls.Add(Me.rbStdID)
        Me.Controls.Add(Me.rbExtID)
        Me.Controls.Add(Me.comboChannel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtMsgTag)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnPrevData)
        Me.Controls.Add(Me.btnNextData)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtInterval)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtLen)
        Me.Controls.Add(Me.lblDataIndex8)
        Me.Controls.Add(Me.lblDataIndex7)
        Me.Controls.Add(Me.lblDataIndex6)
        Me.Controls.Add(Me.lblDataIndex5)
        Me.Controls.Add(Me.lblDataIndex4)
        Me.Controls.Add(Me.lblDataIndex3)
        Me.Controls.Add(Me.lblDataIndex2)
        Me.Controls.Add(Me.lblDataIndex1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtID)
        Me.Controls.Add(Me.txtData7)
        Me.Controls.Add(Me.txtData6)
        Me.Controls.Add(Me.txtData5)
        Me.Controls.Add(Me.txtData4)
        Me.Controls.Add(Me.txtData3)
        Me.Controls.Add(Me.txtData2)
        Me.Controls.Add(Me.txtData1)
        Me.Controls.Add(Me.txtData0)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "XMitDeclaration"
        Me.Text = "Define Transmit Message"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtData0 As System.Windows.Forms.TextBox
    Friend WithEvents txtData1 As System.Windows.Forms.TextBox
    Friend WithEvents txtData2 As System.Windows.Forms.TextBox
    Friend WithEvents txtData3 As System.Windows.Forms.TextBox
    Friend WithEvents txtData4 As System.Windows.Forms.TextBox
    Friend WithEvents txtData5 As System.Windows.Forms.TextBox
    Friend WithEvents txtData6 As System.Windows.Forms.TextBox
    Friend WithEvents txtData7 As System.Windows.Forms.TextBox
    Friend WithEvents txtID As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex1 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex2 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex3 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex4 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex5 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex6 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex7 As System.Windows.Forms.Label
    Friend WithEvents lblDataIndex8 As System.Windows.Forms.Label
    Friend WithEvents txtLen As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents txtInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnNextData As System.Windows.Forms.Button
    Friend WithEvents btnPrevData As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMsgTag As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents comboChannel As System.Windows.Forms.ComboBox
    Friend WithEvents rbExtID As System.Windows.Forms.RadioButton
    Friend WithEvents rbStdID As System.Windows.Forms.RadioButton
End Class
