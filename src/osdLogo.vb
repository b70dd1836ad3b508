' Shows the logo in a window sized to the logo and fades that window in or out with a 50 ms timer.
' FadeIn and FadeOut share the inFade flag, so a call made while either fade is running is ignored
' rather than queued.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Class osdLogo


    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' WS_EX_TOOLWINDOW (0x80) keeps the window off the taskbar and out of the Alt+Tab
            ' list.
            cp.ExStyle = cp.ExStyle Or &H80 ' WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

    Private inFade As Boolean = False

    Private Sub osdLogo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        logoJetKTV.Left = 0
        logoJetKTV.Top = 0
        ' The form takes the logo's unscaled size; the scaling below changes only the logo.
        Me.Width = logoJetKTV.Width
        Me.Height = logoJetKTV.Height
        logoJetKTV.Height = CInt(Main.screenScale * logoJetKTV.Height)
        logoJetKTV.Width = CInt(Main.screenScale * logoJetKTV.Width)
    End Sub

    Sub FadeIn()

        If inFade = False Then
            inFade = True
            Me.Opacity = 0

            ' 設置計時器頻率 (單位是毫秒)
            Dim timer As Timer
            timer = New Timer()
            timer.Interval = 50 ' 設定為 50 毫秒

            ' 設置 Tick 事件, 增加不透明度
            AddHandler timer.Tick,
            Sub(s As Object, e As EventArgs)
                ' 計算新的不透明度值
                If Me.Opacity < 0.5 Then
                    ' Starting from 0, opacity rises by 0.05 per tick and reaches 0.5 after about
                    ' ten ticks (about half a second).
                    Me.Opacity += 0.05
                Else
                    ' 到達目標不透明度後停止計時器並釋放資源
                    timer.Stop()
                    timer.Dispose()
                    ' The flag is cleared only when the fade ends, which is what lets the next
                    ' FadeIn or FadeOut start.
                    inFade = False
                End If
            End Sub

            ' 啟動計時器
            timer.Start()
        End If

    End Sub

    Sub FadeOut()
        If inFade = False Then
            inFade = True
            ' 設置計時器頻率 (單位是毫秒)
            Dim timer As Timer
            timer = New Timer()
            timer.Interval = 50 ' 設定為 50 毫秒

            ' 設置 Tick 事件, 減少不透明度
            AddHandler timer.Tick,
            Sub(s As Object, e As EventArgs)
                ' 計算新的不透明度值

                If Me.Opacity > 0 Then
                    ' The fade starts from the current opacity, so from 0.5 it takes about ten
                    ' ticks; the timer stops on the first tick after opacity reaches 0.
                    Me.Opacity -= 0.05
                Else
                    ' 到達目標不透明度後停止計時器並釋放資源
                    timer.Stop()
                    timer.Dispose()
                    inFade = False
                End If
            End Sub

            ' 啟動計時器
            timer.Start()
        End If
    End Sub


End Class
