<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDialog))
        labTitle = New Label()
        btnCancel = New Button()
        btnOK = New Button()
        txtSearch = New TextBox()
        picQRCode = New PictureBox()
        picQRCodeBG = New PictureBox()
        labURL = New Label()
        CType(picQRCode, ComponentModel.ISupportInitialize).BeginInit()
        CType(picQRCodeBG, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' labTitle
        ' 
        labTitle.BackColor = Color.Transparent
        labTitle.Font = New Font("微軟正黑體", 20F, FontStyle.Bold)
        labTitle.ForeColor = Color.Yellow
        labTitle.Location = New Point(12, 9)
        labTitle.Name = "labTitle"
        labTitle.Size = New Size(356, 44)
        labTitle.TabIndex = 0
        labTitle.Text = "曲名/歌手關鍵字搜尋"
        labTitle.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' btnCancel
        ' 
        btnCancel.BackColor = Color.Cornsilk
        btnCancel.Font = New Font("微軟正黑體", 14.25F, FontStyle.Bold)
        btnCancel.Location = New Point(57, 136)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(107, 38)
        btnCancel.TabIndex = 1
        btnCancel.Text = "取消"
        btnCancel.UseVisualStyleBackColor = False
        ' 
        ' btnOK
        ' 
        btnOK.BackColor = Color.Cornsilk
        btnOK.Font = New Font("微軟正黑體", 14.25F, FontStyle.Bold)
        btnOK.Location = New Point(210, 136)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(107, 38)
        btnOK.TabIndex = 1
        btnOK.Text = "確認"
        btnOK.UseVisualStyleBackColor = False
        ' 
        ' txtSearch
        ' 
        txtSearch.Font = New Font("微軟正黑體", 15.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(136))
        txtSearch.Location = New Point(79, 77)
        txtSearch.Name = "txtSearch"
        txtSearch.Size = New Size(220, 35)
        txtSearch.TabIndex = 2
        ' 
        ' picQRCode
        ' 
        picQRCode.Location = New Point(49, 35)
        picQRCode.Name = "picQRCode"
        picQRCode.Size = New Size(115, 115)
        picQRCode.SizeMode = PictureBoxSizeMode.StretchImage
        picQRCode.TabIndex = 3
        picQRCode.TabStop = False
        picQRCode.Visible = False
        ' 
        ' picQRCodeBG
        ' 
        picQRCodeBG.BackColor = Color.Transparent
        picQRCodeBG.BackgroundImage = CType(resources.GetObject("picQRCodeBG.BackgroundImage"), Image)
        picQRCodeBG.BackgroundImageLayout = ImageLayout.Center
        picQRCodeBG.Location = New Point(35, 21)
        picQRCodeBG.Name = "picQRCodeBG"
        picQRCodeBG.Size = New Size(142, 142)
        picQRCodeBG.SizeMode = PictureBoxSizeMode.StretchImage
        picQRCodeBG.TabIndex = 3
        picQRCodeBG.TabStop = False
        ' 
        ' labURL
        ' 
        labURL.BackColor = Color.Transparent
        labURL.Font = New Font("微軟正黑體", 13F, FontStyle.Bold)
        labURL.ForeColor = Color.Navy
        labURL.Location = New Point(12, 167)
        labURL.Name = "labURL"
        labURL.Size = New Size(356, 28)
        labURL.TabIndex = 0
        labURL.Text = "曲名/歌手關鍵字搜尋"
        labURL.TextAlign = ContentAlignment.MiddleCenter
        labURL.Visible = False
        ' 
        ' frmDialog
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Lavender
        BackgroundImage = My.Resources.Resources.dialogBG21
        ClientSize = New Size(380, 200)
        Controls.Add(picQRCode)
        Controls.Add(picQRCodeBG)
        Controls.Add(txtSearch)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        Controls.Add(labURL)
        Controls.Add(labTitle)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmDialog"
        ShowIcon = False
        ShowInTaskbar = False
        Text = "frmDialog"
        TopMost = True
        TransparencyKey = Color.Fuchsia
        CType(picQRCode, ComponentModel.ISupportInitialize).EndInit()
        CType(picQRCodeBG, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents labTitle As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents picQRCode As PictureBox
    Friend WithEvents picQRCodeBG As PictureBox
    Friend WithEvents labURL As Label
End Class
