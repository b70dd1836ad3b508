' Shows one reusable modal dialog in four layouts: confirm clearing the queued songs, confirm
' shuffling them, show a QR code for the local song-request web address, and keyword search. Each
' shared show function builds a new form and centres it over Form1. It then sets which controls
' are visible, returns the ShowDialog result and disposes the form. The OK button copies the
' trimmed search text into searchText only when the search box is visible. Pressing Enter in that
' box triggers the OK click.
Imports QRCoder

Public Class frmDialog
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Setting DialogResult on a modal form already ends ShowDialog, and Close returns control
        ' to the calling show function.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK

        ' Only the search layout shows txtSearch, so the confirmation and QR dialogs leave
        ' searchText unchanged.
        If txtSearch.Visible Then
            searchText = txtSearch.Text.Trim
        End If

        Me.Close()
    End Sub

    Public Shared Function showClean() As DialogResult
        Dim showBox As New frmDialog
        showBox.StartPosition = FormStartPosition.Manual
        ' Centres the dialog over Form1. With Form1.Left 100, Width 800 and a 400-wide dialog, X =
        ' 100 + (800 - 400) / 2 = 300. The division gives a Double, which is converted to Integer
        ' for the Point.
        showBox.Location = New Point(Form1.Left + (Form1.Width - showBox.Width) / 2, Form1.Top + (Form1.Height - showBox.Height) / 2)  ' 顯示於Form的中央
        showBox.WindowState = FormWindowState.Normal
        showBox.BackgroundImage = My.Resources.dialogBG2

        showBox.labTitle.Location = New Point(12, 48)
        showBox.labTitle.Text = "!! 是否清空所有待播歌曲 !!"
        showBox.txtSearch.Visible = False
        showBox.btnOK.Text = "清空"
        showBox.btnCancel.Visible = True

        showBox.picQRCode.Visible = False
        showBox.picQRCodeBG.Visible = False
        ' A form shown with ShowDialog is not disposed when it closes, so Using disposes it after
        ' the result is taken.
        Using showBox
            Return showBox.ShowDialog
        End Using
    End Function

    Public Shared Function showShuffle() As DialogResult
        Dim showBox As New frmDialog
        showBox.StartPosition = FormStartPosition.Manual
        showBox.Location = New Point(Form1.Left + (Form1.Width - showBox.Width) / 2, Form1.Top + (Form1.Height - showBox.Height) / 2)  ' 顯示於Form的中央
        showBox.WindowState = FormWindowState.Normal
        showBox.BackgroundImage = My.Resources.dialogBG2

        showBox.labTitle.Location = New Point(12, 48)
        showBox.labTitle.Text = "是否要隨機重排待播歌曲？"
        showBox.txtSearch.Visible = False
        showBox.btnOK.Text = "確定"
        showBox.btnCancel.Visible = True

        showBox.picQRCode.Visible = False
        showBox.picQRCodeBG.Visible = False
        Using showBox
            Return showBox.ShowDialog
        End Using
    End Function
    Public Shared Function showQRCode() As DialogResult
        Dim showBox As New frmDialog
        showBox.StartPosition = FormStartPosition.Manual
        showBox.Location = New Point(Form1.Left + (Form1.Width - showBox.Width) / 2, Form1.Top + (Form1.Height - showBox.Height) / 2)  ' 顯示於Form的中央
        showBox.WindowState = FormWindowState.Normal
        showBox.BackgroundImage = My.Resources.dialogBG1

        showBox.labTitle.Location = New Point(195, 13)
        showBox.labTitle.Size = New Size(158, 89)
        showBox.labTitle.Text = "掃描QRCode 啟用手機點歌"
        showBox.labTitle.Font = New Drawing.Font(showBox.labTitle.Font.FontFamily, 16, FontStyle.Bold)
        showBox.txtSearch.Visible = False

        showBox.btnOK.Location = New Point(216, 110)
        showBox.btnOK.Text = "關閉"
        showBox.btnCancel.Visible = False

        ' The label text and the QR code carry the same address, built from localIp and
        ' webServicePort.
        showBox.labURL.Text = $"點歌網址: http://{localIp}:{webServicePort.ToString}"
        showBox.labURL.Font = New Drawing.Font(showBox.labTitle.Font.FontFamily, 13, FontStyle.Bold)
        Dim qrGenerator As New QRCodeGenerator()
        ' Error correction level Q lets the code still scan when part of it is hidden or damaged.
        Dim qrData As QRCodeData = qrGenerator.CreateQrCode($"http://{localIp}:{webServicePort.ToString}", QRCodeGenerator.ECCLevel.Q)
        Dim qrCode As New QRCode(qrData)
        ' Draws each module as 5 pixels, green on white, with no icon and no quiet-zone border.
        Dim bitmap As Bitmap = qrCode.GetGraphic(5, Color.Green, Color.White, Nothing, 0, 0, False)
        showBox.picQRCode.Image = bitmap

        showBox.picQRCode.Visible = True
        showBox.picQRCodeBG.Visible = True
        showBox.labURL.Visible = True

        ' picQRCode displays this bitmap while the dialog is open, so the bitmap is disposed only
        ' after ShowDialog returns.
        Using bitmap
            Using showBox
                Return showBox.ShowDialog
            End Using
        End Using
    End Function

    Public Shared Function showSearch() As DialogResult
        Dim showBox As New frmDialog
        showBox.StartPosition = FormStartPosition.Manual
        showBox.Location = New Point(Form1.Left + (Form1.Width - showBox.Width) / 2, Form1.Top + (Form1.Height - showBox.Height) / 2)  ' 顯示於Form的中央
        showBox.WindowState = FormWindowState.Normal
        showBox.BackgroundImage = My.Resources.dialogBG1

        showBox.labTitle.Location = New Point(12, 20)
        showBox.labTitle.Text = "編號/曲名/歌手關鍵字搜尋"
        showBox.txtSearch.Visible = True
        showBox.txtSearch.Text = ""
        showBox.btnOK.Text = "搜尋"
        showBox.btnCancel.Visible = True

        showBox.picQRCode.Visible = False
        showBox.picQRCodeBG.Visible = False

        showBox.txtSearch.Focus()
        Using showBox
            Return showBox.ShowDialog
        End Using
    End Function

    ''' <summary>
    ''' Focus is set here, once the form is visible, and SelectAll highlights any text so new typing
    ''' replaces it.
    ''' </summary>
    Private Sub frmDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If txtSearch.Visible Then
            txtSearch.Focus()
            txtSearch.SelectAll()
        End If
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Handled and SuppressKeyPress keep the Enter key out of the text box. PerformClick
            ' then runs btnOK_Click, so Enter submits the search.
            e.Handled = True
            e.SuppressKeyPress = True ' 阻止系統叮咚聲 
            btnOK.PerformClick()
        End If
    End Sub

End Class
