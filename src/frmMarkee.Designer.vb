<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMarkee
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
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMarkee))
        labMarkeeX = New Label()
        timerMarkee = New Timer(components)
        SuspendLayout()
        ' 
        ' labMarkeeX
        ' 
        labMarkeeX.AutoSize = True
        labMarkeeX.BackColor = Color.Transparent
        labMarkeeX.Font = New Drawing.Font("微軟正黑體", 40F, FontStyle.Bold, GraphicsUnit.Point, 136)
        labMarkeeX.ForeColor = Color.Navy
        labMarkeeX.Location = New Point(118, 9)
        labMarkeeX.Name = "labMarkeeX"
        labMarkeeX.Size = New Drawing.Size(1415, 68)
        labMarkeeX.TabIndex = 7
        labMarkeeX.Text = "歡迎使用JetKTV 2025 卡拉OK系統，與你共度美好時光。"
        labMarkeeX.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' timerMarkee
        ' 
        timerMarkee.Enabled = True
        timerMarkee.Interval = 40
        ' 
        ' frmMarkee
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CausesValidation = False
        ClientSize = New Size(1363, 79)
        ControlBox = False
        Controls.Add(labMarkeeX)
        FormBorderStyle = FormBorderStyle.None
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        Name = "frmMarkee"
        Opacity = 0.8R
        ShowInTaskbar = False
        SizeGripStyle = SizeGripStyle.Hide
        Text = "frmMarkee"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents labMarkeeX As Label
    Friend WithEvents timerMarkee As Timer
End Class
