''' <summary>
''' The main window: the song menus that Main.loadMenu fills, the queue, the status line and the
''' players. Keys from this window and from the player window go through keyCheck.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' The running main window. The web service's listener thread reaches it through this, since
    ''' My.Forms gives each thread a default instance of its own.
    ''' </summary>
    Public Shared Instance As Form1
    Friend player, effectPlayer As MpvPlayer
    ''' <summary>The Channel field of the song playing: 1 or 2 names the accompaniment channel.</summary>
    Private nowChannel As String = ""

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StartAPP()
        ' StartAPP has shown its message when the database could not be opened; the program ends.
        If Not isDBOpen Then
            Me.Close()
            Return
        End If
        Dim playBounds = screenBounds(playScreen)
        frmPlayer.Show()
        frmPlayer.Bounds = playBounds
        frmPlayer.fadein()
        frmMarkee.Show()
        frmMarkee.SetBounds(playBounds.Left, playBounds.Bottom - frmMarkee.Height, playBounds.Width, frmMarkee.Height)
        osdLogo.Show()
        osdLogo.Location = New Point(If(logoAtRight, playBounds.Right - osdLogo.Width, playBounds.Left), playBounds.Top)
        Dim mainBounds = screenBounds(mainScreen)
        Me.Location = New Point(mainBounds.Left + (mainBounds.Width - Me.Width) \ 2, mainBounds.Top + (mainBounds.Height - Me.Height) \ 2)
        Me.TopMost = (topmostSetting = "Yes")
        player = New MpvPlayer("wid", frmPlayer.playPanel.Handle.ToString, "vo", videoRender, "deinterlace", If(deInterlace, "yes", "no"), "volume", nowVolume.ToString, "idle", "yes")
        effectPlayer = New MpvPlayer("vid", "no", "idle", "yes", "volume", CInt(soundVolume * 100).ToString)
        If webService Then StartWebService()
        goHome()
        showStatus()
        Instance = Me
    End Sub

    ''' <summary>A screen number past the last screen means the primary screen.</summary>
    Private Function screenBounds(n As Integer) As Rectangle
        Return If(n < Screen.AllScreens.Length, Screen.AllScreens(n), Screen.PrimaryScreen).Bounds
    End Function

    ''' <summary>When both windows share a screen, the main window starts in front.</summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.BringToFront()
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Instance Is Me Then
            player.Command("stop")
            If webService Then webServer.Stop()
            dbClose()
        End If
    End Sub

    '選單
    Private Sub listMenu()
        lstMenu.BeginUpdate()
        lstMenu.Items.Clear()
        For i As Integer = 1 To menuItem
            Dim f = Main.menu(i).Split(vbTab)
            ' Title, singer and number: fields 4, 0 and 1 of the row.
            lstMenu.Items.Add($"{f(4)}{vbTab}{f(0)}{vbTab}{f(1)}")
        Next
        lstMenu.EndUpdate()
        If menuItem > 0 Then lstMenu.SelectedIndex = If(isBackMenu, Math.Max(0, Math.Min(lastMenuSelect(lastMenuPos), menuItem - 1)), 0)
    End Sub

    Public Sub doLostFocus()
        If needListMenu Then
            listMenu()
            needListMenu = False
        End If
        lstMenu.Focus()
    End Sub

    ''' <summary>
    ''' The fixed menus return from loadMenu before it lists them, so this lists after it; a menu
    ''' that loadMenu has listed already is not listed again.
    ''' </summary>
    Private Sub showMenu(func As String)
        loadMenu(func)
        doLostFocus()
    End Sub

    Public Sub goHome()
        showMenu("main")
    End Sub

    Private Sub moveSelection(n As Integer)
        If lstMenu.Items.Count > 0 Then lstMenu.SelectedIndex = Math.Max(0, Math.Min(lstMenu.Items.Count - 1, lstMenu.SelectedIndex + n))
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        keyCheck(e.KeyCode)
        e.Handled = True
    End Sub

    Public Sub keyCheck(keyCode As Keys)
        Dim i As Integer = lstMenu.SelectedIndex
        Dim page As Integer = lstMenu.ClientSize.Height \ lstMenu.ItemHeight
        Select Case keyCode
            Case Keys.Up : moveSelection(-1)
            Case Keys.Down : moveSelection(1)
            Case Keys.PageUp : moveSelection(-page)
            Case Keys.PageDown : moveSelection(page)
            Case Keys.Enter
                If i < 0 Then Return
                Dim func As String = menuFunction(i + 1)
                lastMenuSelect(lastMenuPos) = i
                showMenu(func)
                ' A queued song leaves the list as it was, with the same row selected.
                If Mid(func, 1, 5) = "song" & vbTab Then lstMenu.SelectedIndex = i
            Case Keys.Escape, Keys.Back
                If lastMenuPos > 1 Then
                    lastMenuPos -= 1
                    isBackMenu = True
                    showMenu(lastMenu(lastMenuPos))
                    isBackMenu = False
                End If
            Case Keys.Home : goHome()
            Case Keys.F1
                If frmDialog.showSearch() = DialogResult.OK AndAlso searchText <> "" Then
                    ' The results take a level of their own (an empty lastMenu), so Back returns to
                    ' the menu shown before; a search from the results replaces them.
                    If lastMenu(lastMenuPos) <> "" Then
                        lastMenuSelect(lastMenuPos) = i
                        lastMenuPos = Math.Min(10, lastMenuPos + 1)
                        lastMenu(lastMenuPos) = ""
                    End If
                    SearchSong(searchText)
                    needListMenu = True
                    doLostFocus()
                End If
            Case Keys.F2
                If frmDialog.showShuffle() = DialogResult.OK Then
                    Dim r As New Random
                    Dim items = lstFilename.Items.Cast(Of Object).OrderBy(Function(x) r.Next()).ToArray()
                    lstFilename.Items.Clear()
                    lstFilename.Items.AddRange(items)
                    getPlaylist()
                End If
            Case Keys.F3
                If frmDialog.showClean() = DialogResult.OK Then
                    lstFilename.Items.Clear()
                    getPlaylist()
                End If
            Case Keys.F4 : cutSong()
            Case Keys.F5 : replay()
            Case Keys.F6 : doPause()
            Case Keys.F7 : karaokeModeToggle()
            Case Keys.F8 : setZoomMode()
            Case Keys.F9 : pitchDown()
            Case Keys.F10 : pitchReset()
            Case Keys.F11 : pitchUp()
            Case Keys.Add : volUp()
            Case Keys.Subtract : volDown()
            Case Keys.Multiply : volMute()
            Case Keys.D1 To Keys.D5 : bgSound(SoundFile(keyCode - Keys.D0))
        End Select
    End Sub

    '待播清單
    ''' <summary>func: song, Title, Path, FileName, Channel, SingerList, ID, Sex, SingerID.</summary>
    Public Sub addQue(func As String)
        Dim f = func.Split(vbTab)
        enqueue($"{f(5)}{vbTab}{f(6)}{vbTab}{f(7)}{vbTab}{f(4)}{vbTab}{f(1)}")
    End Sub

    ''' <summary>A pasted address is queued with the address as its title and no number.</summary>
    Public Sub pasteURL(url As String)
        enqueue($"{vbTab}{vbTab}{vbTab}{vbTab}{url}")
    End Sub

    Private Sub enqueue(row As String)
        lstFilename.Items.Add(row)
        getPlaylist()
        If Not isPlaying Then playNext()
    End Sub

    Private Function findSong(id As String) As OleDb.OleDbDataReader
        Dim commd As New OleDb.OleDbCommand("Select * from qty_songnew where ID=?", conn)
        commd.Parameters.AddWithValue("?", id)
        Return commd.ExecuteReader()
    End Function

    Public Sub addQueByID(id As String)
        Dim rs = findSong(id)
        If rs.Read Then addQue($"song{vbTab}{rs("Title")}{vbTab}{rs("Path")}{vbTab}{rs("FileName")}{vbTab}{rs("Channel")}{vbTab}{rs("SingerList")}{vbTab}{rs("ID")}{vbTab}{rs("Sex")}{vbTab}{rs("SingerID")}")
        rs.Close()
    End Sub

    Public Sub autoPlay4Web(s As String)
        doAutoPlay(s)
    End Sub

    Public Sub autoAdd4Web(s As String)
        doAutoAdd(s)
    End Sub

    '播放
    Public Sub playNext()
        Dim rs As OleDb.OleDbDataReader = Nothing
        Dim file As String = ""
        If lstFilename.Items.Count > 0 Then
            Dim f = lstFilename.Items(0).ToString.Split(vbTab)
            lstFilename.Items.RemoveAt(0)
            youtube = (f(1) = "")
            If youtube Then
                file = f(4)
                songTitle = f(4)
                nowChannel = ""
            Else
                rs = findSong(f(1))
            End If
        ElseIf autoPlayMode Then
            youtube = False
            rs = New OleDb.OleDbCommand(autoPlaySQL, conn).ExecuteReader()
        End If
        If rs IsNot Nothing Then
            If rs.Read Then
                file = rs("Path").ToString & rs("FileName").ToString
                ' A path that begins with a drive letter is moved to the songs' drive.
                If file Like "[A-Za-z]:*" Then file = songFixPath & Mid(file, 2)
                songTitle = rs("Title").ToString
                nowChannel = rs("Channel").ToString
                updatePlayCount(rs("ID").ToString)
            End If
            rs.Close()
        End If
        getPlaylist()
        If file = "" Then
            stopPlaying()
            Return
        End If
        isPlaying = True
        isPaused = False
        nowPos = 0
        nowTitle = songTitle
        frmMarkee.nowPlayTitle = songTitle
        zoomMode = zoomModeStd
        player("pause") = "no"
        applyAudio()
        applyZoom()
        player.EndReason() ' the ends of the files before this one are not its end
        player.Command("loadfile", file)
        osdLogo.FadeIn()
        showStatus()
    End Sub

    Private Sub stopPlaying()
        player.Command("stop")
        isPlaying = False
        isPaused = False
        songTitle = ""
        nowTitle = ""
        nowTime = "--:-- / --:--"
        frmMarkee.nowPlayTitle = ""
        frmMarkee.labMarkee.Text = frmMarkee.ktvMarkee
        osdLogo.FadeOut()
        showStatus()
    End Sub

    Private Sub showStatus()
        labStatus.Text = $"{nowTitle}    {nowTime}"
    End Sub

    Private Function mmss(seconds As Long) As String
        Return $"{seconds \ 60:00}:{seconds Mod 60:00}"
    End Function

    ''' <summary>Keeps the time current and moves on when a song ends or cannot be played.</summary>
    Private Sub timerPlay_Tick(sender As Object, e As EventArgs) Handles timerPlay.Tick
        If player Is Nothing Then Return
        Dim reason = player.EndReason()
        If isPlaying AndAlso (reason = 0 Or reason = 4) Then
            playNext()
        ElseIf isPlaying Then
            nowPos = Val(player("time-pos"))
            nowDuration = CLng(Val(player("duration")))
            nowTime = $"{mmss(Int(nowPos))} / {mmss(nowDuration)}"
            showStatus()
        End If
    End Sub

    Public Sub cutSong()
        playNext()
    End Sub

    Public Sub replay()
        player.Command("seek", "0", "absolute")
    End Sub

    Public Sub doPause()
        isPaused = Not isPaused
        player("pause") = If(isPaused, "yes", "no")
    End Sub

    '音量
    Private Sub setVolume(v As Integer)
        nowVolume = v
        player("volume") = v.ToString
        writeIni("Settings", "volume", v.ToString)
    End Sub

    Public Sub volUp()
        setVolume(Math.Min(100, nowVolume + 5))
    End Sub

    Public Sub volDown()
        setVolume(Math.Max(0, nowVolume - 5))
    End Sub

    Public Sub volMute()
        If nowVolume > 0 Then
            lastVolume = nowVolume
            setVolume(0)
        Else
            setVolume(lastVolume)
        End If
    End Sub

    '音調與聲道
    ''' <summary>
    ''' Mode 3 plays both channels; 2 only the accompaniment channel that Channel names (1 left,
    ''' 2 right), 1 only the other one. The pitch shift keeps the tempo.
    ''' </summary>
    Private Sub applyAudio()
        Dim filters As New List(Of String)
        Dim ch As Integer = Val(nowChannel)
        If Not StereoMode AndAlso (ch = 1 Or ch = 2) Then
            Dim c As Integer = If(karaokeMode, ch - 1, 2 - ch)
            filters.Add($"lavfi=[pan=stereo|c0=c{c}|c1=c{c}]")
        End If
        If nowPitch <> 0 Then filters.Add($"rubberband=pitch-scale={Str(2 ^ (nowPitch / 12)).Trim}")
        player("af") = String.Join(",", filters)
    End Sub

    Public Sub pitchUp()
        nowPitch += 1
        applyAudio()
    End Sub

    Public Sub pitchDown()
        nowPitch -= 1
        applyAudio()
    End Sub

    Public Sub pitchReset()
        nowPitch = 0
        applyAudio()
    End Sub

    Public Sub karaokeModeToggle()
        If StereoMode Then
            StereoMode = False
            karaokeMode = True
        ElseIf karaokeMode Then
            karaokeMode = False
        Else
            StereoMode = True
        End If
        applyAudio()
    End Sub

    '畫面縮放
    ''' <summary>1 the video as it is, 2 filled to the screen, 3 zoomed by zoomRatio and moved by zoomAdjValue.</summary>
    Private Sub applyZoom()
        player("panscan") = If(zoomMode = 2, "1", "0")
        player("video-zoom") = If(zoomMode = 3, zoomRatio, "0")
        player("video-pan-y") = If(zoomMode = 3, zoomAdjValue, "0")
    End Sub

    Public Sub setZoomMode()
        zoomMode = zoomMode Mod 3 + 1
        applyZoom()
    End Sub

    Public Sub bgSound(fileName As String)
        effectPlayer.Command("loadfile", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sound", fileName))
    End Sub
End Class
