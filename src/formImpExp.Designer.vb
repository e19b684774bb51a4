<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class formImpExp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(formImpExp))
        ButtonExport = New System.Windows.Forms.Button()
        ButtonImport = New System.Windows.Forms.Button()
        Label1 = New System.Windows.Forms.Label()
        RichTextBox1 = New System.Windows.Forms.RichTextBox()
        SuspendLayout()
        ' 
        ' ButtonExport
        ' 
        ButtonExport.Location = New System.Drawing.Point(356, 12)
        ButtonExport.Name = "ButtonExport"
        ButtonExport.Size = New System.Drawing.Size(75, 23)
        ButtonExport.TabIndex = 0
        ButtonExport.Text = "Export passwords"
        ButtonExport.UseVisualStyleBackColor = True
        ' 
        ' ButtonImport
        ' 
        ButtonImport.Location = New System.Drawing.Point(356, 41)
        ButtonImport.Name = "ButtonImport"
        ButtonImport.Size = New System.Drawing.Size(75, 23)
        ButtonImport.TabIndex = 1
        ButtonImport.Text = "Import"
        ButtonImport.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(148, 28)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(0, 15)
        Label1.TabIndex = 2
        ' 
        ' RichTextBox1
        ' 
        RichTextBox1.Location = New System.Drawing.Point(12, 12)
        RichTextBox1.Name = "RichTextBox1"
        RichTextBox1.Size = New System.Drawing.Size(338, 231)
        RichTextBox1.TabIndex = 3
        RichTextBox1.Text = resources.GetString("RichTextBox1.Text")
        ' 
        ' FormImpExp
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(7.0F, 15.0F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(438, 255)
        Controls.Add(RichTextBox1)
        Controls.Add(Label1)
        Controls.Add(ButtonImport)
        Controls.Add(ButtonExport)
        Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Name = "FormImpExp"
        Text = "Export/Import list"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ButtonExport As System.Windows.Forms.Button
    Friend WithEvents ButtonImport As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
End Class
