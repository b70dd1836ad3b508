<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        lstMenu = New ListBox()
        lstFilename = New ListBox()
        labStatus = New TransparentLabel()
        timerPlay = New Timer(components)
        SuspendLayout()
        ' 
        ' lstMenu
        ' 
        lstMenu.BackColor = Color.MidnightBlue
        lstMenu.BorderStyle = BorderStyle.None
        lstMenu.Font = New Font("微軟正黑體", 18F, FontStyle.Bold)
        lstMenu.ForeColor = Color.White
        lstMenu.Location = New Point(12, 12)
        lstMenu.Name = "lstMenu"
        lstMenu.Size = New Size(640, 620)
        lstMenu.TabIndex = 0
        ' 
        ' lstFilename
        ' 
        lstFilename.BackColor = Color.Black
        lstFilename.BorderStyle = BorderStyle.None
        lstFilename.Font = New Font("微軟正黑體", 12F, FontStyle.Bold)
        lstFilename.ForeColor = Color.Gold
        lstFilename.Location = New Point(664, 12)
        lstFilename.Name = "lstFilename"
        lstFilename.Size = New Size(324, 620)
        lstFilename.TabIndex = 1
        lstFilename.TabStop = False
        ' 
        ' labStatus
        ' 
        labStatus.Font = New Font("微軟正黑體", 14F, FontStyle.Bold)
        labStatus.ForeColor = Color.Yellow
        labStatus.Location = New Point(12, 644)
        labStatus.Name = "labStatus"
        labStatus.Size = New Size(976, 32)
        labStatus.TabIndex = 2
        ' 
        ' timerPlay
        ' 
        timerPlay.Enabled = True
        timerPlay.Interval = 250
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Navy
        ClientSize = New Size(1000, 688)
        Controls.Add(labStatus)
        Controls.Add(lstFilename)
        Controls.Add(lstMenu)
        FormBorderStyle = FormBorderStyle.FixedSingle
        KeyPreview = True
        MaximizeBox = False
        Name = "Form1"
        StartPosition = FormStartPosition.Manual
        Text = "BrateTra 卡拉OK"
        ResumeLayout(False)
    End Sub

    Friend WithEvents lstMenu As ListBox
    Friend WithEvents lstFilename As ListBox
    Friend WithEvents labStatus As TransparentLabel
    Friend WithEvents timerPlay As Timer
End Class
