<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCoffee
    Inherits Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormCoffee))
        PictureBoxBuyButton = New PictureBox()
        PicQR = New PictureBox()
        LblLikethisWIthCoffee = New Label()
        LblArgument = New Label()
        CType(PictureBoxBuyButton, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(PicQR, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PictureBoxBuyButton
        ' 
        PictureBoxBuyButton.BackgroundImageLayout = ImageLayout.Center
        PictureBoxBuyButton.Image = CType(resources.GetObject("PictureBoxBuyButton.Image"), Image)
        PictureBoxBuyButton.InitialImage = CType(resources.GetObject("PictureBoxBuyButton.InitialImage"), Image)
        PictureBoxBuyButton.Location = New Point(62, 264)
        PictureBoxBuyButton.Name = "PictureBoxBuyButton"
        PictureBoxBuyButton.Size = New Size(130, 28)
        PictureBoxBuyButton.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBoxBuyButton.TabIndex = 25
        PictureBoxBuyButton.TabStop = False
        ' 
        ' PicQR
        ' 
        PicQR.Image = CType(resources.GetObject("PicQR.Image"), Image)
        PicQR.InitialImage = CType(resources.GetObject("PicQR.InitialImage"), Image)
        PicQR.Location = New Point(12, 50)
        PicQR.Name = "PicQR"
        PicQR.Size = New Size(236, 208)
        PicQR.SizeMode = PictureBoxSizeMode.StretchImage
        PicQR.TabIndex = 24
        PicQR.TabStop = False
        ' 
        ' LblLikethisWIthCoffee
        ' 
        LblLikethisWIthCoffee.AutoSize = True
        LblLikethisWIthCoffee.Location = New Point(33, 21)
        LblLikethisWIthCoffee.Name = "LblLikethisWIthCoffee"
        LblLikethisWIthCoffee.Size = New Size(0, 15)
        LblLikethisWIthCoffee.TabIndex = 26
        ' 
        ' LblArgument
        ' 
        LblArgument.AutoSize = True
        LblArgument.Location = New Point(2, 9)
        LblArgument.Name = "LblArgument"
        LblArgument.Size = New Size(12, 15)
        LblArgument.TabIndex = 28
        LblArgument.Text = "-"
        ' 
        ' FormCoffee
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(260, 300)
        Controls.Add(LblArgument)
        Controls.Add(LblLikethisWIthCoffee)
        Controls.Add(PictureBoxBuyButton)
        Controls.Add(PicQR)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "FormCoffee"
        Opacity = 0.92R
        RightToLeftLayout = True
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.WindowsDefaultBounds
        Text = "FormCoffee"
        TopMost = True
        CType(PictureBoxBuyButton, System.ComponentModel.ISupportInitialize).EndInit()
        CType(PicQR, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents PictureBoxBuyButton As PictureBox
    Friend WithEvents PicQR As PictureBox
    Friend WithEvents LblLikethisWIthCoffee As Label
    Friend WithEvents LblArgument As Label
End Class
