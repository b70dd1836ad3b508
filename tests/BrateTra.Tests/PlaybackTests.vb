''' <summary>
''' Checks playback end to end by queueing songs on the form's thread, pressing keys and reading the
''' player's properties, the song table and the ini file. Each test begins from Fresh() and then
''' waits on the player's position or title, because playback advances on its own. The tests share
''' one collection, so they run one after another against the same application state.
''' </summary>
<Collection("App")>
Public Class PlaybackTests

    ''' <summary>
    ''' Reads a named player property as a string on the form's thread. Used to check what actually
    ''' reached the player rather than the form's own variables.
    ''' </summary>
    Private Function Prop(name As String) As String
        Return Ui(Function() Form1.Instance.player(name))
    End Function

    ''' <summary>
    ''' Reads a song's stored play count. The id is pasted straight into the SQL text, so only fixed
    ''' test ids are passed.
    ''' </summary>
    Private Function Count(id As String) As Long
        Return CLng(Sql($"select Song_Count from Tbl_Song where Song_ID='{id}'"))
    End Function

    <Fact>
    Public Sub SongEndStartsTheNextAndCountsThePlay()
        Dim f = Fresh()
        ' Taking the count before queueing lets the check below hold whatever earlier tests left
        ' in the table.
        Dim before = Count("1002")
        Ui(Sub()
               f.addQueByID("1002")
               f.addQueByID("1001")
           End Sub)
        ' The first queued song starts at once, so 1002 is playing and its count has already gone
        ' up by one.
        Assert.Equal("晴天", nowTitle)
        Assert.Equal(before + 1, Count("1002"))
        ' LastPlay is compared as text, so the result is 1 only when the song was stamped when it
        ' started.
        Assert.Equal(1L, Sql("select Song_LastPlay > '2026' from Tbl_Song where Song_ID='1002'"))
        ' Song 1001 plays only after 1002 ends on its own, and the queue is empty by then.
        Assert.True(WaitFor(Function() songTitle = "紅豆" AndAlso nowPos > 0.5))
        ' The pattern expects a 30-second song in its first ten seconds.
        Assert.Matches("^00:0\d / 00:30$", nowTime)
        Assert.Empty(Queue())
    End Sub

    <Fact>
    Public Sub DriveLetterIsReplacedBySongPath()
        Dim f = Fresh()
        Ui(Sub() f.addQueByID("1004"))
        Assert.True(WaitFor(Function() nowPos > 0.3))
        ' The path handed to the player is the test folder, a slash, and the path stored for 1004.
        Assert.Equal(Dir & "/x:/d/long.wav", Prop("path"))
    End Sub

    <Fact>
    Public Sub MissingFileIsSkippedAndNothingLeftStops()
        Dim f = Fresh()
        Ui(Sub()
               ' Song 2002 has no file, so it must be skipped and 1002 played in its place.
               f.addQueByID("2002")
               f.addQueByID("1002")
           End Sub)
        Assert.True(WaitFor(Function() songTitle = "晴天"))
        ' With the queue used up, playback stops and the title and time fall back to their idle
        ' texts.
        Assert.True(WaitFor(Function() Not isPlaying))
        Assert.Equal("", nowTitle)
        Assert.Equal("--:-- / --:--", nowTime)
        ' The marquee label goes back to the ktvMarkee text once nothing is playing.
        Assert.Equal(Ui(Function() Global.BrateTra.My.MyProject.Forms.frmMarkee.ktvMarkee), Ui(Function() Global.BrateTra.My.MyProject.Forms.frmMarkee.labMarkee.Text))
        ' Beside its text, the status line shows the window's colour, not what was drawn before.
        Assert.True(Ui(Function()
                           Dim l = Form1.Instance.labStatus
                           Using b As New Drawing.Bitmap(l.Width, l.Height)
                               l.DrawToBitmap(b, l.ClientRectangle)
                               Return b.GetPixel(l.Width - 2, l.Height - 2).ToArgb = Form1.Instance.BackColor.ToArgb
                           End Using
                       End Function))
    End Sub

    <Fact>
    Public Sub CutReplayAndPauseKeys()
        Dim f = Fresh()
        Ui(Sub()
               f.addQueByID("1001")
               f.addQueByID("2001")
           End Sub)
        ' Playback must pass one second first, so the replay below visibly rewinds to under one
        ' second.
        Assert.True(WaitFor(Function() nowPos > 1))
        Press(Keys.F5)
        Assert.True(WaitFor(Function() Val(Form1.Instance.player("time-pos")) < 1))
        ' F6 toggles pause, and the player's pause property must follow each press.
        Press(Keys.F6)
        Assert.True(isPaused)
        Assert.Equal("yes", Prop("pause"))
        Press(Keys.F6)
        Assert.Equal("no", Prop("pause"))
        ' F4 cuts to the next queued song, 2001.
        Press(Keys.F4)
        Assert.Equal("愛拼才會贏", nowTitle)
    End Sub

    <Fact>
    Public Sub VolumeKeysStayWithinBoundsAndAreSaved()
        Dim f = Fresh()
        Ui(Sub() nowVolume = 95)
        ' The volume step is 5: 95 plus 5 reaches 100, and the second press is clamped at 100.
        Press(Keys.Add, Keys.Add)
        Assert.Equal(100, nowVolume)
        ' Each volume change is written to the Settings section of the ini file.
        Assert.Equal("100", Ui(Function() ReadIni("Settings", "volume", "")))
        Press(Keys.Subtract)
        Assert.Equal(95, nowVolume)
        ' Multiply mutes to 0. Subtract at 0 stays at 0, and a second Multiply restores the volume
        ' from before the mute, 95.
        Press(Keys.Multiply)
        Assert.Equal(0, nowVolume)
        Assert.StartsWith("0", Prop("volume"))
        Press(Keys.Subtract)
        Assert.Equal(0, nowVolume)
        Press(Keys.Multiply)
        Assert.Equal(95, nowVolume)
        Assert.StartsWith("95", Prop("volume"))
        Assert.Equal("95", Ui(Function() ReadIni("Settings", "volume", "")))
    End Sub

    <Fact>
    Public Sub PitchKeysShiftTheKey()
        Fresh()
        ' F10 resets the pitch and each F11 raises it a semitone, so the pitch ends at 2. The
        ' scale 2^(2/12) is about 1.1224.
        Press(Keys.F10, Keys.F11, Keys.F11)
        Assert.Equal(2, nowPitch)
        Assert.Contains("pitch-scale=%16%1.1224", Prop("af"))
        ' From 2, three F9 presses reach -1, and 2^(-1/12) is about 0.9438.
        Press(Keys.F9, Keys.F9, Keys.F9)
        Assert.Contains("pitch-scale=%16%.9438", Prop("af"))
        ' At pitch 0 no audio filter is set, so the af property is empty.
        Press(Keys.F10)
        Assert.Equal(0, nowPitch)
        Assert.Equal("", Prop("af"))
    End Sub

    <Fact>
    Public Sub VocalModeCyclesAndHoldsForTheNextSong()
        Dim f = Fresh()
        Ui(Sub()
               ' Stereo mode at pitch 0 makes the filter hold only the channel mapping, so the
               ' checks below see one mode at a time.
               StereoMode = True
               nowPitch = 0
               f.addQueByID("1001")
               f.addQueByID("1002")
           End Sub)
        ' The third status field is the vocal mode. From stereo, F7 goes to 2, then 1, then 3, and
        ' 3 clears the filter.
        Press(Keys.F7)
        Assert.Equal("2", Web("status").Split("|")(2))
        Assert.Contains("c0=c0|c1=c0", Prop("af"))
        Press(Keys.F7)
        Assert.Equal("1", Web("status").Split("|")(2))
        Assert.Contains("c0=c1|c1=c1", Prop("af"))
        ' After cutting to 1002, the mode chosen before, 1, still gives the same channel mapping.
        Press(Keys.F4)
        Assert.Contains("c0=c0|c1=c0", Prop("af"))
        Press(Keys.F7)
        Assert.Equal("3", Web("status").Split("|")(2))
        Assert.Equal("", Prop("af"))
    End Sub

    <Fact>
    Public Sub ZoomCyclesAndEachSongStartsInTheStandardMode()
        Dim f = Fresh()
        Ui(Sub() f.addQueByID("1001"))
        ' A song starts in zoom mode 3 with zoom 0.35, the zoomRatio default written to
        ' config.ini.
        Assert.Equal(3, zoomMode)
        Assert.StartsWith("0.35", Prop("video-zoom"))
        ' F8 steps to mode 1 with zoom and panscan at 0. A second press sets panscan to 1.
        Press(Keys.F8)
        Assert.Equal(1, zoomMode)
        Assert.StartsWith("0.0", Prop("video-zoom"))
        Assert.StartsWith("0.0", Prop("panscan"))
        Press(Keys.F8)
        Assert.StartsWith("1.0", Prop("panscan"))
        ' Queueing 1001 again and cutting to it shows that a new song returns to mode 3.
        Ui(Sub() f.addQueByID("1001"))
        Press(Keys.F4)
        Assert.Equal(3, zoomMode)
    End Sub

    <Fact>
    Public Sub EffectKeyPlaysTheSoundOverTheSong()
        Dim f = Fresh()
        Ui(Sub() f.addQueByID("1001"))
        Press(Keys.D4)
        ' The number key plays its sound file in the separate effect player, while the song title
        ' stays the same.
        Assert.True(WaitFor(Function() f.effectPlayer("playlist/0/filename").EndsWith("sound/FX10.wav")))
        Assert.Equal("紅豆", nowTitle)
    End Sub

    <Fact>
    Public Sub AutoPlayStartsAtOnceAndKeepsGoing()
        Dim f = Fresh()
        ' Only 1002 has a play count, so it is the song autoplay picks.
        Sql("update Tbl_Song set Song_Count=0; update Tbl_Song set Song_Count=1 where Song_ID='1002'")
        ' Four Downs and two Enters reach the autoplay entry of the on-screen menu and confirm it.
        Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter, Keys.Enter)
        Assert.True(autoPlayMode)
        Assert.Equal("晴天", nowTitle)
        Assert.Equal(7, Rows().Length)
        ' The count starts at 1 and autoplay's own start makes it 2, so reaching 3 proves autoplay
        ' went on to play the song again.
        Assert.True(WaitFor(Function() Count("1002") = 3))
        Assert.True(isPlaying)
    End Sub
End Class
