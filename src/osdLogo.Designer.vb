<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class osdLogo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(osdLogo))
        logoJetKTV = New PictureBox()
        CType(logoJetKTV, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' logoJetKTV
        ' 
        logoJetKTV.BackColor = Color.LightGray
        logoJetKTV.BackgroundImageLayout = ImageLayout.Center
        logoJetKTV.Image = CType(resources.GetObject("logoJetKTV.Image"), Image)
        logoJetKTV.Location = New Point(12, 12)
        logoJetKTV.Name = "logoJetKTV"
        logoJetKTV.Size = New Size(189, 188)
        logoJetKTV.SizeMode = PictureBoxSizeMode.Zoom
        logoJetKTV.TabIndex = 2
        logoJetKTV.TabStop = False
        ' 
        ' osdLogo
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.LightGray
        ClientSize = New Size(841, 387)
        ControlBox = False
        Controls.Add(logoJetKTV)
        FormBorderStyle = FormBorderStyle.None
        Name = "osdLogo"
        Opacity = 0.5R
        ShowIcon = False
        ShowInTaskbar = False
        Text = "osdLogo"
        TransparencyKey = Color.LightGray
        CType(logoJetKTV, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents logoJetKTV As PictureBox
End Class
