<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormHelpSet
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormHelpSet))
        Me.txtHotkey = New System.Windows.Forms.TextBox()
        Me.BtnEULA = New System.Windows.Forms.Button()
        Me.cboTheme = New System.Windows.Forms.ComboBox()
        Me.LblSelectTheme = New System.Windows.Forms.Label()
        Me.LblRecallHotKey = New System.Windows.Forms.Label()
        Me.BtnDeleteAllCreds = New System.Windows.Forms.Button()
        Me.PanelEULA = New System.Windows.Forms.Panel()
        Me.WebViewEULA = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.PanelAcceptEULA = New System.Windows.Forms.Panel()
        Me.BtnEULA_OK = New System.Windows.Forms.Button()
        Me.LinkLabelBuyCoffee = New System.Windows.Forms.LinkLabel()
        Me.ComboBoxTopics = New System.Windows.Forms.ComboBox()
        Me.ChkboxCallPW = New System.Windows.Forms.CheckBox()
        Me.WebViewHelp = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.BtnChkUpdate = New System.Windows.Forms.Button()
        Me.GroupBoxCoffee = New System.Windows.Forms.GroupBox()
        Me.PictureBoxBuyButton = New System.Windows.Forms.PictureBox()
        Me.PicQR = New System.Windows.Forms.PictureBox()
        Me.PanelEULA.SuspendLayout()
        CType(Me.WebViewEULA, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelAcceptEULA.SuspendLayout()
        CType(Me.WebViewHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxCoffee.SuspendLayout()
        CType(Me.PictureBoxBuyButton, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicQR, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtHotkey
        '
        Me.txtHotkey.Location = New System.Drawing.Point(597, 83)
        Me.txtHotkey.Name = "txtHotkey"
        Me.txtHotkey.ReadOnly = True
        Me.txtHotkey.Size = New System.Drawing.Size(142, 23)
        Me.txtHotkey.TabIndex = 1
        '
        'BtnEULA
        '
        Me.BtnEULA.Location = New System.Drawing.Point(611, 184)
        Me.BtnEULA.Name = "BtnEULA"
        Me.BtnEULA.Size = New System.Drawing.Size(142, 23)
        Me.BtnEULA.TabIndex = 4
        Me.BtnEULA.Text = "LICENSE TERMS"
        Me.BtnEULA.UseVisualStyleBackColor = True
        '
        'cboTheme
        '
        Me.cboTheme.FormattingEnabled = True
        Me.cboTheme.Location = New System.Drawing.Point(597, 31)
        Me.cboTheme.Name = "cboTheme"
        Me.cboTheme.Size = New System.Drawing.Size(142, 23)
        Me.cboTheme.TabIndex = 16
        '
        'LblSelectTheme
        '
        Me.LblSelectTheme.AutoSize = True
        Me.LblSelectTheme.Location = New System.Drawing.Point(597, 9)
        Me.LblSelectTheme.Name = "LblSelectTheme"
        Me.LblSelectTheme.Size = New System.Drawing.Size(75, 15)
        Me.LblSelectTheme.TabIndex = 17
        Me.LblSelectTheme.Text = "Select theme"
        '
        'LblRecallHotKey
        '
        Me.LblRecallHotKey.AutoSize = True
        Me.LblRecallHotKey.Location = New System.Drawing.Point(597, 61)
        Me.LblRecallHotKey.Name = "LblRecallHotKey"
        Me.LblRecallHotKey.Size = New System.Drawing.Size(46, 15)
        Me.LblRecallHotKey.TabIndex = 18
        Me.LblRecallHotKey.Text = "HotKey"
        '
        'BtnDeleteAllCreds
        '
        Me.BtnDeleteAllCreds.Location = New System.Drawing.Point(611, 214)
        Me.BtnDeleteAllCreds.Name = "BtnDeleteAllCreds"
        Me.BtnDeleteAllCreds.Size = New System.Drawing.Size(142, 23)
        Me.BtnDeleteAllCreds.TabIndex = 19
        Me.BtnDeleteAllCreds.Text = "Delete all credentials"
        Me.BtnDeleteAllCreds.UseVisualStyleBackColor = True
        '
        'PanelEULA
        '
        Me.PanelEULA.Controls.Add(Me.WebViewEULA)
        Me.PanelEULA.Location = New System.Drawing.Point(814, 20)
        Me.PanelEULA.Name = "PanelEULA"
        Me.PanelEULA.Size = New System.Drawing.Size(279, 124)
        Me.PanelEULA.TabIndex = 20
        '
        'WebViewEULA
        '
        Me.WebViewEULA.AllowExternalDrop = True
        Me.WebViewEULA.CreationProperties = Nothing
        Me.WebViewEULA.DefaultBackgroundColor = System.Drawing.Color.White
        Me.WebViewEULA.Location = New System.Drawing.Point(71, 55)
        Me.WebViewEULA.Name = "WebViewEULA"
        Me.WebViewEULA.Size = New System.Drawing.Size(75, 23)
        Me.WebViewEULA.TabIndex = 0
        Me.WebViewEULA.ZoomFactor = 1.0R
        '
        'PanelAcceptEULA
        '
        Me.PanelAcceptEULA.Controls.Add(Me.BtnEULA_OK)
        Me.PanelAcceptEULA.Location = New System.Drawing.Point(814, 165)
        Me.PanelAcceptEULA.Name = "PanelAcceptEULA"
        Me.PanelAcceptEULA.Size = New System.Drawing.Size(226, 34)
        Me.PanelAcceptEULA.TabIndex = 1
        '
        'BtnEULA_OK
        '
        Me.BtnEULA_OK.Location = New System.Drawing.Point(13, 6)
        Me.BtnEULA_OK.Name = "BtnEULA_OK"
        Me.BtnEULA_OK.Size = New System.Drawing.Size(201, 23)
        Me.BtnEULA_OK.TabIndex = 1
        Me.BtnEULA_OK.Text = "I understand and accept EULA"
        Me.BtnEULA_OK.UseVisualStyleBackColor = True
        '
        'LinkLabelBuyCoffee
        '
        Me.LinkLabelBuyCoffee.ActiveLinkColor = System.Drawing.SystemColors.WindowText
        Me.LinkLabelBuyCoffee.AllowDrop = True
        Me.LinkLabelBuyCoffee.AutoSize = True
        Me.LinkLabelBuyCoffee.ForeColor = System.Drawing.SystemColors.WindowText
        Me.LinkLabelBuyCoffee.LinkColor = System.Drawing.SystemColors.WindowText
        Me.LinkLabelBuyCoffee.Location = New System.Drawing.Point(331, 346)
        Me.LinkLabelBuyCoffee.Name = "LinkLabelBuyCoffee"
        Me.LinkLabelBuyCoffee.Size = New System.Drawing.Size(0, 15)
        Me.LinkLabelBuyCoffee.TabIndex = 22
        Me.LinkLabelBuyCoffee.VisitedLinkColor = System.Drawing.SystemColors.WindowText
        '
        'ComboBoxTopics
        '
        Me.ComboBoxTopics.FormattingEnabled = True
        Me.ComboBoxTopics.Location = New System.Drawing.Point(12, 31)
        Me.ComboBoxTopics.Name = "ComboBoxTopics"
        Me.ComboBoxTopics.Size = New System.Drawing.Size(563, 23)
        Me.ComboBoxTopics.TabIndex = 25
        '
        'ChkboxCallPW
        '
        Me.ChkboxCallPW.Location = New System.Drawing.Point(603, 113)
        Me.ChkboxCallPW.Name = "ChkboxCallPW"
        Me.ChkboxCallPW.Size = New System.Drawing.Size(150, 34)
        Me.ChkboxCallPW.TabIndex = 26
        Me.ChkboxCallPW.Text = "Retrive last PW with " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Hotkey"
        Me.ChkboxCallPW.UseVisualStyleBackColor = True
        '
        'WebViewHelp
        '
        Me.WebViewHelp.AllowExternalDrop = True
        Me.WebViewHelp.CreationProperties = Nothing
        Me.WebViewHelp.DefaultBackgroundColor = System.Drawing.Color.White
        Me.WebViewHelp.Location = New System.Drawing.Point(12, 61)
        Me.WebViewHelp.Name = "WebViewHelp"
        Me.WebViewHelp.Size = New System.Drawing.Size(563, 389)
        Me.WebViewHelp.TabIndex = 27
        Me.WebViewHelp.ZoomFactor = 1.0R
        '
        'BtnChkUpdate
        '
        Me.BtnChkUpdate.Location = New System.Drawing.Point(611, 154)
        Me.BtnChkUpdate.Name = "BtnChkUpdate"
        Me.BtnChkUpdate.Size = New System.Drawing.Size(142, 23)
        Me.BtnChkUpdate.TabIndex = 28
        Me.BtnChkUpdate.Text = "Check for Updates"
        Me.BtnChkUpdate.UseVisualStyleBackColor = True
        '
        'GroupBoxCoffee
        '
        Me.GroupBoxCoffee.Controls.Add(Me.PictureBoxBuyButton)
        Me.GroupBoxCoffee.Controls.Add(Me.PicQR)
        Me.GroupBoxCoffee.Location = New System.Drawing.Point(597, 244)
        Me.GroupBoxCoffee.Name = "GroupBoxCoffee"
        Me.GroupBoxCoffee.Size = New System.Drawing.Size(162, 212)
        Me.GroupBoxCoffee.TabIndex = 29
        Me.GroupBoxCoffee.TabStop = False
        Me.GroupBoxCoffee.Text = "Support Developer"
        '
        'PictureBoxBuyButton
        '
        Me.PictureBoxBuyButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBoxBuyButton.Image = CType(resources.GetObject("PictureBoxBuyButton.Image"), System.Drawing.Image)
        Me.PictureBoxBuyButton.InitialImage = CType(resources.GetObject("PictureBoxBuyButton.InitialImage"), System.Drawing.Image)
        Me.PictureBoxBuyButton.Location = New System.Drawing.Point(14, 178)
        Me.PictureBoxBuyButton.Name = "PictureBoxBuyButton"
        Me.PictureBoxBuyButton.Size = New System.Drawing.Size(130, 28)
        Me.PictureBoxBuyButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxBuyButton.TabIndex = 25
        Me.PictureBoxBuyButton.TabStop = False
        '
        'PicQR
        '
        Me.PicQR.Image = CType(resources.GetObject("PicQR.Image"), System.Drawing.Image)
        Me.PicQR.InitialImage = CType(resources.GetObject("PicQR.InitialImage"), System.Drawing.Image)
        Me.PicQR.Location = New System.Drawing.Point(6, 22)
        Me.PicQR.Name = "PicQR"
        Me.PicQR.Size = New System.Drawing.Size(150, 150)
        Me.PicQR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PicQR.TabIndex = 24
        Me.PicQR.TabStop = False
        '
        'FormHelpSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(765, 466)
        Me.Controls.Add(Me.GroupBoxCoffee)
        Me.Controls.Add(Me.BtnChkUpdate)
        Me.Controls.Add(Me.WebViewHelp)
        Me.Controls.Add(Me.ChkboxCallPW)
        Me.Controls.Add(Me.ComboBoxTopics)
        Me.Controls.Add(Me.LinkLabelBuyCoffee)
        Me.Controls.Add(Me.PanelAcceptEULA)
        Me.Controls.Add(Me.PanelEULA)
        Me.Controls.Add(Me.BtnDeleteAllCreds)
        Me.Controls.Add(Me.LblRecallHotKey)
        Me.Controls.Add(Me.LblSelectTheme)
        Me.Controls.Add(Me.cboTheme)
        Me.Controls.Add(Me.BtnEULA)
        Me.Controls.Add(Me.txtHotkey)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormHelpSet"
        Me.Text = "Help and settings"
        Me.PanelEULA.ResumeLayout(False)
        CType(Me.WebViewEULA, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelAcceptEULA.ResumeLayout(False)
        CType(Me.WebViewHelp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxCoffee.ResumeLayout(False)
        CType(Me.PictureBoxBuyButton, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicQR, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtHotkey As TextBox
    Friend WithEvents BtnEULA As Button
    Friend WithEvents cboTheme As ComboBox
    Friend WithEvents LblSelectTheme As Label
    Friend WithEvents LblRecallHotKey As Label
    Friend WithEvents BtnDeleteAllCreds As Button
    Friend WithEvents PanelEULA As Panel
    Friend WithEvents PanelAcceptEULA As Panel
    Friend WithEvents BtnEULA_OK As Button
    Friend WithEvents LinkLabelBuyCoffee As LinkLabel
    Friend WithEvents ComboBoxTopics As ComboBox
    Friend WithEvents ChkboxCallPW As CheckBox
    Friend WithEvents WebViewHelp As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents WebViewEULA As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents BtnChkUpdate As Button
    Friend WithEvents GroupBoxCoffee As GroupBox
    Friend WithEvents PictureBoxBuyButton As PictureBox
    Friend WithEvents PicQR As PictureBox
End Class
