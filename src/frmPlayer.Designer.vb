<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlayer
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmPlayer))
        playPanel = New Panel()
        timerMarkee = New Timer(components)
        SuspendLayout()
        ' 
        ' playPanel
        ' 
        playPanel.BackColor = SystemColors.ActiveCaptionText
        playPanel.BackgroundImage = CType(resources.GetObject("playPanel.BackgroundImage"), Image)
        playPanel.BackgroundImageLayout = ImageLayout.Zoom
        playPanel.Location = New Point(56, 125)
        playPanel.Name = "playPanel"
        playPanel.Size = New Size(1055, 301)
        playPanel.TabIndex = 0
        ' 
        ' timerMarkee
        ' 
        timerMarkee.Interval = 40
        ' 
        ' frmPlayer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1229, 607)
        Controls.Add(playPanel)
        FormBorderStyle = FormBorderStyle.None
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        KeyPreview = True
        Name = "frmPlayer"
        Opacity = 0R
        ShowInTaskbar = False
        Text = "frmPlayer"
        ResumeLayout(False)
    End Sub

    Friend WithEvents playPanel As Panel
    Friend WithEvents timerMarkee As Timer
End Class
