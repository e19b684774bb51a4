<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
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
        LblUserName = New System.Windows.Forms.Label()
        ComboBoxUserName = New System.Windows.Forms.ComboBox()
        chkTopMost = New System.Windows.Forms.CheckBox()
        BtnHelpSet = New System.Windows.Forms.Button()
        BtnImpExp = New System.Windows.Forms.Button()
        BtnCoffee = New System.Windows.Forms.Button()
        SuspendLayout()
        ' 
        ' LblUserName
        ' 
        LblUserName.AutoSize = True
        LblUserName.Location = New System.Drawing.Point(12, 15)
        LblUserName.Name = "LblUserName"
        LblUserName.Size = New System.Drawing.Size(65, 15)
        LblUserName.TabIndex = 0
        LblUserName.Text = "User name"
        ' 
        ' ComboBoxUserName
        ' 
        ComboBoxUserName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        ComboBoxUserName.FormattingEnabled = True
        ComboBoxUserName.Location = New System.Drawing.Point(12, 35)
        ComboBoxUserName.Name = "ComboBoxUserName"
        ComboBoxUserName.Size = New System.Drawing.Size(260, 23)
        ComboBoxUserName.TabIndex = 1
        ' 
        ' chkTopMost
        ' 
        chkTopMost.AutoSize = True
        chkTopMost.Location = New System.Drawing.Point(12, 68)
        chkTopMost.Name = "chkTopMost"
        chkTopMost.Size = New System.Drawing.Size(101, 19)
        chkTopMost.TabIndex = 2
        chkTopMost.Text = "Always on top"
        chkTopMost.UseVisualStyleBackColor = True
        ' 
        ' BtnHelpSet
        ' 
        BtnHelpSet.Location = New System.Drawing.Point(12, 100)
        BtnHelpSet.Name = "BtnHelpSet"
        BtnHelpSet.Size = New System.Drawing.Size(125, 27)
        BtnHelpSet.TabIndex = 3
        BtnHelpSet.Text = "Help and settings"
        BtnHelpSet.UseVisualStyleBackColor = True
        ' 
        ' BtnImpExp
        ' 
        BtnImpExp.Location = New System.Drawing.Point(147, 100)
        BtnImpExp.Name = "BtnImpExp"
        BtnImpExp.Size = New System.Drawing.Size(125, 27)
        BtnImpExp.TabIndex = 4
        BtnImpExp.Text = "Export/Import"
        BtnImpExp.UseVisualStyleBackColor = True
        ' 
        ' BtnCoffee
        ' 
        BtnCoffee.Location = New System.Drawing.Point(12, 133)
        BtnCoffee.Name = "BtnCoffee"
        BtnCoffee.Size = New System.Drawing.Size(260, 27)
        BtnCoffee.TabIndex = 5
        BtnCoffee.Text = "Buy me a coffee"
        BtnCoffee.UseVisualStyleBackColor = True
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(7.0F, 15.0F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(284, 172)
        Controls.Add(BtnCoffee)
        Controls.Add(BtnImpExp)
        Controls.Add(BtnHelpSet)
        Controls.Add(chkTopMost)
        Controls.Add(ComboBoxUserName)
        Controls.Add(LblUserName)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        MaximizeBox = False
        Name = "Form1"
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "BrineRia"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents LblUserName As System.Windows.Forms.Label
    Friend WithEvents ComboBoxUserName As System.Windows.Forms.ComboBox
    Friend WithEvents chkTopMost As System.Windows.Forms.CheckBox
    Friend WithEvents BtnHelpSet As System.Windows.Forms.Button
    Friend WithEvents BtnImpExp As System.Windows.Forms.Button
    Friend WithEvents BtnCoffee As System.Windows.Forms.Button
End Class
