<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUpdatePrompt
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
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.btnUpdateNow = New System.Windows.Forms.Button()
        Me.btnNo = New System.Windows.Forms.Button()
        Me.GroupBoxPospone = New System.Windows.Forms.GroupBox()
        Me.chkNeverAskAgain = New System.Windows.Forms.CheckBox()
        Me.cboSnoozeUnit = New System.Windows.Forms.ComboBox()
        Me.nudSnoozeValue = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBoxPospone.SuspendLayout()
        CType(Me.nudSnoozeValue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Location = New System.Drawing.Point(6, 8)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(66, 15)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "UpdateInfo"
        '
        'btnUpdateNow
        '
        Me.btnUpdateNow.Location = New System.Drawing.Point(19, 173)
        Me.btnUpdateNow.Name = "btnUpdateNow"
        Me.btnUpdateNow.Size = New System.Drawing.Size(89, 23)
        Me.btnUpdateNow.TabIndex = 4
        Me.btnUpdateNow.Text = "Update Now"
        Me.btnUpdateNow.UseVisualStyleBackColor = True
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(119, 173)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(119, 23)
        Me.btnNo.TabIndex = 5
        Me.btnNo.Text = "Do not update now"
        Me.btnNo.UseVisualStyleBackColor = True
        '
        'GroupBoxPospone
        '
        Me.GroupBoxPospone.Controls.Add(Me.chkNeverAskAgain)
        Me.GroupBoxPospone.Controls.Add(Me.cboSnoozeUnit)
        Me.GroupBoxPospone.Controls.Add(Me.nudSnoozeValue)
        Me.GroupBoxPospone.Location = New System.Drawing.Point(20, 76)
        Me.GroupBoxPospone.Name = "GroupBoxPospone"
        Me.GroupBoxPospone.Size = New System.Drawing.Size(209, 84)
        Me.GroupBoxPospone.TabIndex = 6
        Me.GroupBoxPospone.TabStop = False
        Me.GroupBoxPospone.Text = " Postpone update for: "
        '
        'chkNeverAskAgain
        '
        Me.chkNeverAskAgain.AutoSize = True
        Me.chkNeverAskAgain.Location = New System.Drawing.Point(12, 51)
        Me.chkNeverAskAgain.Name = "chkNeverAskAgain"
        Me.chkNeverAskAgain.Size = New System.Drawing.Size(188, 19)
        Me.chkNeverAskAgain.TabIndex = 6
        Me.chkNeverAskAgain.Text = "Never ask about updates again"
        Me.chkNeverAskAgain.UseVisualStyleBackColor = True
        '
        'cboSnoozeUnit
        '
        Me.cboSnoozeUnit.FormattingEnabled = True
        Me.cboSnoozeUnit.Location = New System.Drawing.Point(99, 22)
        Me.cboSnoozeUnit.Name = "cboSnoozeUnit"
        Me.cboSnoozeUnit.Size = New System.Drawing.Size(64, 23)
        Me.cboSnoozeUnit.TabIndex = 5
        '
        'nudSnoozeValue
        '
        Me.nudSnoozeValue.Location = New System.Drawing.Point(43, 22)
        Me.nudSnoozeValue.Name = "nudSnoozeValue"
        Me.nudSnoozeValue.Size = New System.Drawing.Size(45, 23)
        Me.nudSnoozeValue.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(212, 15)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "_________________________________________"
        '
        'FormUpdatePrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(256, 204)
        Me.Controls.Add(Me.GroupBoxPospone)
        Me.Controls.Add(Me.btnNo)
        Me.Controls.Add(Me.btnUpdateNow)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "FormUpdatePrompt"
        Me.Text = "Update available"
        Me.GroupBoxPospone.ResumeLayout(False)
        Me.GroupBoxPospone.PerformLayout()
        CType(Me.nudSnoozeValue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblMessage As Label
    Friend WithEvents btnUpdateNow As Button
    Friend WithEvents btnNo As Button
    Friend WithEvents GroupBoxPospone As GroupBox
    Friend WithEvents chkNeverAskAgain As CheckBox
    Friend WithEvents cboSnoozeUnit As ComboBox
    Friend WithEvents nudSnoozeValue As NumericUpDown
    Friend WithEvents Label1 As Label
End Class
