''' <summary>
''' Scrolls one outlined text label from right to left across a see-through window as a marquee. A
''' timer shifts the label on each tick. Once the label has fully passed the left edge, it wraps to
''' the right edge and takes a random colour from markeeColor. While nowPlayTitle is set, it
''' alternates that title with the welcome text ktvMarkee. Load must run first, to build the label
''' from the hidden designer label labMarkeeX and fill the colour table.
''' </summary>
Public Class frmMarkee
    Public labMarkee As New OutlineLabel
    Dim speed As Integer = 5

    Public nowPlayTitle As String = "" '當前播放曲目名
    Public ktvMarkee As String = "歡迎使用JetKTV 2025 卡拉OK系統，與你共度美好時光。 "
    Public nextTitle As String = "" '即將播放曲目名

    ''' <summary>
    ''' Eleven entries, indexes 0 to 10, filled in frmMarkee_Load.
    ''' </summary>
    Private markeeColor(10) As Color    '跑馬燈色彩
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Adds an extra extended-style bit to the parameters used when the window handle is
            ' created.
            Dim parameters As CreateParams = MyBase.CreateParams
            parameters.ExStyle = parameters.ExStyle Or &H80
            Return parameters
        End Get
    End Property
    Private Sub frmMarkee_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' After a resize, the label restarts from just beyond the right edge.
        labMarkee.Left = Me.Width
        ' Rnd() is in [0, 1), so 10 * Rnd() + 1 truncates to an index from 1 to 10.
        Dim i As Integer = Int(10 * Rnd() + 1)
        labMarkee.ForeColor = markeeColor(i)
    End Sub
    Private Sub timerMarkee_Tick(sender As Object, e As EventArgs) Handles timerMarkee.Tick
        With Me.labMarkee
            .Left -= speed
            ' For a label 600 wide, it wraps once Left drops below -600, meaning its right edge
            ' has passed the window's left edge.
            If .Left < -.Width Then
                .Left = Me.Width
                Dim i As Integer = Int(10 * Rnd() + 1)
                .ForeColor = markeeColor(i)
                ' When a title is set, the text that just finished is swapped, so the title and
                ' the welcome text alternate on each pass.
                If nowPlayTitle <> "" Then
                    '0814 歡迎跑馬燈與當前曲目間隔一輪
                    If labMarkee.Text = nowPlayTitle Then
                        labMarkee.Text = ktvMarkee
                    Else
                        labMarkee.Text = nowPlayTitle
                    End If
                Else
                    labMarkee.Text = ktvMarkee
                End If
            End If
        End With
    End Sub

    Private Sub frmMarkee_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Gray is used as the transparency key, so the form background vanishes and only the label
        ' shows.
        Me.BackColor = Color.Gray
        Me.TransparencyKey = Color.Gray

        labMarkee.Text = ktvMarkee
        labMarkee.AutoSize = True
        ' Takes font, size and position from the designer label labMarkeeX, which is then hidden
        ' and replaced by this OutlineLabel.
        labMarkee.Font = labMarkeeX.Font
        labMarkee.Size = labMarkeeX.Size
        labMarkee.Left = labMarkeeX.Left
        labMarkee.Top = labMarkeeX.Top

        Me.Controls.Add(labMarkee)
        labMarkeeX.Visible = False
        With labMarkee
            ' The font scales with screenScale; for example, 40 * 1.5 gives 60 points.
            .Font = New Drawing.Font(labMarkeeX.Font.FontFamily, 40 * screenScale, FontStyle.Bold)
        End With

        markeeColor(0) = Drawing.ColorTranslator.FromHtml("#B80D48")
        markeeColor(1) = Drawing.ColorTranslator.FromHtml("#F29724")
        markeeColor(2) = Drawing.ColorTranslator.FromHtml("#FFFFFF")
        markeeColor(3) = Drawing.ColorTranslator.FromHtml("#CD557F")
        markeeColor(4) = Drawing.ColorTranslator.FromHtml("#40797A")
        markeeColor(5) = Drawing.ColorTranslator.FromHtml("#D1CB9F")
        markeeColor(6) = Drawing.ColorTranslator.FromHtml("#5E8F8C")
        markeeColor(7) = Drawing.ColorTranslator.FromHtml("#73EBEC")
        markeeColor(8) = Drawing.ColorTranslator.FromHtml("#FFFF80")
        markeeColor(9) = Drawing.ColorTranslator.FromHtml("#C0DF68")
        markeeColor(10) = Drawing.ColorTranslator.FromHtml("#C69EB8")
    End Sub
End Class
