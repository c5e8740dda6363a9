<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RuleWarningMsgBox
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
        Me.moreDetailslabel = New System.Windows.Forms.Label()
        Me.noBtn = New System.Windows.Forms.Button()
        Me.addBtn = New System.Windows.Forms.Button()
        Me.yesBtn = New System.Windows.Forms.Button()
        Me.greyBox = New System.Windows.Forms.Label()
        Me.ContainerBox = New System.Windows.Forms.Panel()
        Me.messageBox2 = New System.Windows.Forms.Label()
        Me.lblJustification = New System.Windows.Forms.Label()
        Me.tbxJustification = New System.Windows.Forms.TextBox()
        Me.cbOverride = New System.Windows.Forms.CheckBox()
        Me.ContainerBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'moreDetailslabel
        '
        Me.moreDetailslabel.AutoSize = True
        Me.moreDetailslabel.BackColor = System.Drawing.Color.Transparent
        Me.moreDetailslabel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.moreDetailslabel.ForeColor = System.Drawing.Color.Blue
        Me.moreDetailslabel.Location = New System.Drawing.Point(48, 181)
        Me.moreDetailslabel.Margin = New System.Windows.Forms.Padding(0)
        Me.moreDetailslabel.Name = "moreDetailslabel"
        Me.moreDetailslabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.moreDetailslabel.Size = New System.Drawing.Size(301, 18)
        Me.moreDetailslabel.TabIndex = 10
        Me.moreDetailslabel.Text = "Why has Zenbetra flagged this email?"
        Me.moreDetailslabel.UseCompatibleTextRendering = True
        '
        'noBtn
        '
        Me.noBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.noBtn.AutoSize = True
        Me.noBtn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.noBtn.Location = New System.Drawing.Point(472, 323)
        Me.noBtn.MinimumSize = New System.Drawing.Size(105, 40)
        Me.noBtn.Name = "noBtn"
        Me.noBtn.Size = New System.Drawing.Size(105, 40)
        Me.noBtn.TabIndex = 9
        Me.noBtn.Text = "&No"
        Me.noBtn.UseCompatibleTextRendering = True
        Me.noBtn.UseVisualStyleBackColor = True
        '
        'addBtn
        '
        Me.addBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.addBtn.AutoSize = True
        Me.addBtn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.addBtn.Location = New System.Drawing.Point(128, 323)
        Me.addBtn.MinimumSize = New System.Drawing.Size(105, 40)
        Me.addBtn.Name = "addBtn"
        Me.addBtn.Size = New System.Drawing.Size(134, 40)
        Me.addBtn.TabIndex = 8
        Me.addBtn.Text = "Yes + &Add Addresses"
        Me.addBtn.UseCompatibleTextRendering = True
        Me.addBtn.UseVisualStyleBackColor = True
        Me.addBtn.Visible = False
        '
        'yesBtn
        '
        Me.yesBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.yesBtn.AutoSize = True
        Me.yesBtn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.yesBtn.Location = New System.Drawing.Point(16, 323)
        Me.yesBtn.MinimumSize = New System.Drawing.Size(105, 40)
        Me.yesBtn.Name = "yesBtn"
        Me.yesBtn.Size = New System.Drawing.Size(105, 40)
        Me.yesBtn.TabIndex = 7
        Me.yesBtn.Text = "&Yes"
        Me.yesBtn.UseCompatibleTextRendering = True
        Me.yesBtn.UseVisualStyleBackColor = True
        '
        'greyBox
        '
        Me.greyBox.BackColor = System.Drawing.SystemColors.Control
        Me.greyBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.greyBox.Location = New System.Drawing.Point(0, 310)
        Me.greyBox.Name = "greyBox"
        Me.greyBox.Size = New System.Drawing.Size(651, 65)
        Me.greyBox.TabIndex = 11
        '
        'ContainerBox
        '
        Me.ContainerBox.AutoScroll = True
        Me.ContainerBox.BackColor = System.Drawing.SystemColors.Window
        Me.ContainerBox.Controls.Add(Me.messageBox2)
        Me.ContainerBox.Location = New System.Drawing.Point(6, 3)
        Me.ContainerBox.Name = "ContainerBox"
        Me.ContainerBox.Size = New System.Drawing.Size(571, 160)
        Me.ContainerBox.TabIndex = 12
        '
        'messageBox2
        '
        Me.messageBox2.BackColor = System.Drawing.SystemColors.Window
        Me.messageBox2.Location = New System.Drawing.Point(24, 12)
        Me.messageBox2.Name = "messageBox2"
        Me.messageBox2.Size = New System.Drawing.Size(500, 20)
        Me.messageBox2.TabIndex = 1
        Me.messageBox2.Text = "Label2"
        '
        'lblJustification
        '
        Me.lblJustification.AutoSize = True
        Me.lblJustification.Location = New System.Drawing.Point(34, 220)
        Me.lblJustification.Name = "lblJustification"
        Me.lblJustification.Size = New System.Drawing.Size(224, 13)
        Me.lblJustification.TabIndex = 13
        Me.lblJustification.Text = "Please explain why you are sending this email:"
        '
        'tbxJustification
        '
        Me.tbxJustification.Location = New System.Drawing.Point(34, 244)
        Me.tbxJustification.Name = "tbxJustification"
        Me.tbxJustification.Size = New System.Drawing.Size(531, 20)
        Me.tbxJustification.TabIndex = 14
        '
        'cbOverride
        '
        Me.cbOverride.AutoSize = True
        Me.cbOverride.Location = New System.Drawing.Point(34, 277)
        Me.cbOverride.Name = "cbOverride"
        Me.cbOverride.Size = New System.Drawing.Size(609, 17)
        Me.cbOverride.TabIndex = 15
        Me.cbOverride.Text = "Mark this email as business correspondence and request the above unauthorised clas" &
    "sification to be overridden (whitelisted)"
        Me.cbOverride.UseVisualStyleBackColor = True
        '
        'RuleWarningMsgBox
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(651, 375)
        Me.ControlBox = False
        Me.Controls.Add(Me.cbOverride)
        Me.Controls.Add(Me.tbxJustification)
        Me.Controls.Add(Me.lblJustification)
        Me.Controls.Add(Me.moreDetailslabel)
        Me.Controls.Add(Me.noBtn)
        Me.Controls.Add(Me.addBtn)
        Me.Controls.Add(Me.yesBtn)
        Me.Controls.Add(Me.greyBox)
        Me.Controls.Add(Me.ContainerBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = My.Resources.Resources.transparent
        Me.MinimizeBox = False
        Me.Name = "RuleWarningMsgBox"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Warning"
        Me.TopMost = True
        Me.ContainerBox.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents moreDetailslabel As System.Windows.Forms.Label
    Friend WithEvents noBtn As System.Windows.Forms.Button
    Friend WithEvents addBtn As System.Windows.Forms.Button
    Friend WithEvents yesBtn As System.Windows.Forms.Button
    Friend WithEvents greyBox As System.Windows.Forms.Label
    Friend WithEvents ContainerBox As System.Windows.Forms.Panel
    Friend WithEvents messageBox2 As System.Windows.Forms.Label
    Friend WithEvents lblJustification As Label
    Friend WithEvents tbxJustification As TextBox
    Friend WithEvents cbOverride As CheckBox
End Class
