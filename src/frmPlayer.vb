''' <summary>
''' A form holding a playback panel that always fills it. It can fade itself in, and it forwards
''' double clicks and key presses to Form1 depending on mainScreen, playScreen and remoter.
''' </summary>
Public Class frmPlayer

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adding &H80 (WS_EX_TOOLWINDOW) keeps the window out of the taskbar and the Alt+Tab
            ' list.
            cp.ExStyle = cp.ExStyle Or &H80
            Return cp
        End Get
    End Property

    Private speed As Integer = 5

    Private Sub frmPlayer_Load(sender As Object, e As EventArgs) Handles Me.Load
        playPanel.Top = 0
        playPanel.Left = 0
    End Sub

    Private Sub frmPlayer_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        playPanel.Width = Me.Width
        playPanel.Height = Me.Height
    End Sub


    Private Sub timerMarkee_Tick(sender As Object, e As EventArgs) Handles timerMarkee.Tick
    End Sub

    ''' <summary>
    ''' Opacity rises by 0.05 every 50 ms, so it takes about 20 ticks, roughly one second, to reach
    ''' 1. The timer then stops and disposes itself.
    ''' </summary>
    Public Sub fadein()
        Me.Opacity = 0
        Dim fadeinTimer As New Timer()
        fadeinTimer.Interval = 50

        AddHandler fadeinTimer.Tick, Sub(s, e)
                                         If Me.Opacity < 1 Then
                                             Me.Opacity += 0.05
                                         Else
                                             fadeinTimer.Stop()
                                             fadeinTimer.Dispose()
                                         End If
                                     End Sub
        fadeinTimer.Start()
    End Sub

    Private Sub playPanel_DoubleClick(sender As Object, e As EventArgs) Handles playPanel.DoubleClick
        ' This only brings Form1 forward when mainScreen equals playScreen.
        If mainScreen = playScreen Then Form1.Focus()
    End Sub

    Private Sub frmPlayer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Keys reach Form1.keyCheck only while remoter is False.
        If remoter = False Then Form1.keyCheck(e.KeyCode)
    End Sub
End Class
