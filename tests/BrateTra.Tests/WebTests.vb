''' <summary>
''' Checks the phone web service over HTTP: page rendering, menu navigation and its back history,
''' search, player controls, URL playback, auto modes, error replies, and the URL reservation and
''' firewall rule. Commands go through Web() and their replies are compared with what the form and
''' player then hold.
''' </summary>
<Collection("App")>
Public Class WebTests

    <Fact>
    Public Sub PageHasItsHeadEffectButtonsAndVersion()
        Dim page As String
        Using c As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            ' Start() runs before the download, so the server is listening.
            Start()
            page = c.DownloadString($"http://127.0.0.1:{Port}/")
        End Using
        Assert.Contains("<script type=""text/javascript"" src=""/js/main.js""></script>", page)
        Assert.Contains("layout_m.css", page)
        ' The page carries five effect buttons, and no template markers may be left in it.
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(page, "class=""btnEffect""").Count)
        Assert.Contains(">開場</button>", page)
        Assert.Contains("Version 1.0.0", page)
        Assert.DoesNotContain("<%", page)
    End Sub

    <Fact>
    Public Sub MenusBrowseDownToASongThatATapQueues()
        Fresh()
        ' Each menu reply links to the next level: language, language 2, stroke group 5,2, then
        ' song 2001.
        Assert.Contains("getMenu('language')", Web("menu_main"))
        Assert.Contains("getMenu('lang_2')", Web("menu_language"))
        Assert.Contains("getMenu('stroke_5,2')", Web("menu_lang_2"))
        Assert.Contains("getMenu('song_2001')", Web("menu_stroke_5,2"))
        ' Tapping a song queues it, and with nothing playing it starts at once.
        Assert.Equal("OK", Web("menu_song_2001"))
        Assert.Equal("愛拼才會贏", nowTitle)
        Assert.Equal("OK", Web("menu_song_1001"))
        Assert.Contains("紅豆", Web("playlist"))
        Assert.StartsWith("愛拼才會贏|", Web("status"))
    End Sub

    <Fact>
    Public Sub BackNamesTheMenuAboveAndMainAtTheFirstLevel()
        Web("menu_main")
        Web("menu_singer")
        ' Each menu visited is pushed on the history, and "back" names the entry before the
        ' current one.
        Assert.Contains("getMenu('singer_4')", Web("menu_sex_0"))
        Assert.Contains("getMenu('song_1004')", Web("menu_singer_4"))
        Assert.Equal("sex_0", Web("back"))
        Web("menu_sex_0")
        Assert.Equal("singer", Web("back"))
        Web("menu_singer")
        Assert.Equal("main", Web("back"))
        ' At the first level, "back" keeps answering main.
        Assert.Equal("main", Web("back"))
        ' A singer's link tapped again and again goes no deeper than the ten levels kept.
        For i As Integer = 1 To 12
            Web("menu_singer_4")
        Next
        Assert.Equal("singer_4", Web("back"))
    End Sub

    <Fact>
    Public Sub SearchFindsByTitleSingerOrNumber()
        Assert.Contains("song_1001", Web("search_紅"))
        Assert.Contains("song_1002", Web("search_周"))
        Assert.Contains("song_2002", Web("search_2002"))
        ' A quote in the term must not break the query, and the reply lists no songs.
        Assert.DoesNotContain("song_", Web("search_'x"))
    End Sub

    <Fact>
    Public Sub ControlButtonsActOnThePlayer()
        Dim f = Fresh()
        Ui(Sub()
               nowVolume = 50
               nowPitch = 0
               StereoMode = True
               f.addQueByID("1001")
               f.addQueByID("2001")
               f.addQueByID("1004")
           End Sub)
        ' Volume 50+5+5-5 gives 55, pitch 0+1+1-1 gives 1, and one mode press from stereo gives 2.
        ' The status ends with mode, pitch and volume.
        For Each c In {"volup", "volup", "voldown", "keyup", "keyup", "keydown", "mode", "zoom"}
            Assert.Equal("OK", Web(c))
        Next
        Assert.Matches("^紅豆\|.*\|2\|1\|55$", Web("status"))
        Assert.Equal(1, zoomMode)
        Assert.Equal("OK", Web("volmute"))
        Assert.Equal(0, nowVolume)
        Assert.Equal("OK", Web("keyreset"))
        Assert.Equal(0, nowPitch)
        ' The pause command answers with the new state.
        Assert.Equal("pause", Web("pause"))
        Assert.Equal("play", Web("pause"))
        Assert.True(WaitFor(Function() nowPos > 1))
        Assert.Equal("OK", Web("replay"))
        Assert.True(WaitFor(Function() Val(f.player("time-pos")) < 1))
        Assert.Equal("OK", Web("cut"))
        Assert.Equal("愛拼才會贏", nowTitle)
        Ui(Sub() autoPlayMode = True)
        ' Stop clears autoplay, and the title changes to the third queued song, 1004.
        Assert.Equal("OK", Web("stop"))
        Assert.False(autoPlayMode)
        Assert.Equal("磁碟歌", nowTitle)
    End Sub

    <Fact>
    Public Sub UrlIsQueuedAndPlayedWithoutACount()
        Fresh()
        Dim total = Sql("select sum(Song_Count) from Tbl_Song")
        ' A URL command queues the path as given and plays it under that path as the title,
        ' without touching any song's play count.
        Assert.Equal("OK", Web("url_" & Dir & "/long.wav"))
        Assert.True(youtube)
        Assert.Equal(Dir & "/long.wav", nowTitle)
        Assert.True(WaitFor(Function() nowPos > 0.3))
        Assert.Equal(total, Sql("select sum(Song_Count) from Tbl_Song"))
    End Sub

    <Fact>
    Public Sub AutoPlayAndAutoAddFromThePhone()
        Fresh()
        Sql("update Tbl_Song set Song_Count=0; update Tbl_Song set Song_Count=1 where Song_ID in ('1001','2001')")
        ' Only 1001 and 2001 have a play count. Auto-add answers goList and leaves one entry
        ' queued.
        Assert.Equal("goList", Web("menu_autoadd_3"))
        Assert.Equal(1, Queue().Length)
        Fresh()
        ' Autoplay answers goHome and starts playing at once.
        Assert.Equal("goHome", Web("menu_autoplay_5"))
        Assert.True(autoPlayMode)
        Assert.True(isPlaying)
    End Sub

    <Fact>
    Public Sub UnknownCommandAndMissingFile()
        Assert.Equal("無此命令", Web("nothing"))
        ' An unknown file gives 404, while an unknown command gives the text reply.
        Dim ex = Assert.Throws(Of Net.WebException)(Sub() Call New Net.WebClient().DownloadString($"http://127.0.0.1:{Port}/none.html"))
        Assert.Equal(Net.HttpStatusCode.NotFound, CType(ex.Response, Net.HttpWebResponse).StatusCode)
        ' A request without a command, and a stroke group without its language, leave the server answering.
        Assert.Equal("無此命令", New Net.WebClient With {.Encoding = Text.Encoding.UTF8}.DownloadString($"http://127.0.0.1:{Port}/dofunc"))
        ex = Assert.Throws(Of Net.WebException)(Sub() Web("menu_stroke_5"))
        ' A stroke group without its language fails with 500, and the next command still gets its
        ' normal reply.
        Assert.Equal(Net.HttpStatusCode.InternalServerError, CType(ex.Response, Net.HttpWebResponse).StatusCode)
        Assert.Equal("無此命令", Web("nothing"))
    End Sub

    <Fact>
    Public Sub ReservationAndRuleAreFoundOnASecondStart()
        Start()
        ' On a second start the URL reservation and the firewall rule for the port are found, and
        ' the rule name is matched exactly.
        Assert.True(IsUrlAclRegistered($"http://+:{Port}/"))
        Assert.True(IsFirewallRuleExists($"BrateTra WebService {Port}"))
        Assert.False(IsFirewallRuleExists("BrateTra WebService 1"))
    End Sub

    <Fact>
    Public Sub MainMenuOffersThePhoneQRCode()
        Fresh()
        Ui(Sub()
               ' The prepared answer is given to the prompt that follows, so PageDown and Enter on
               ' the main menu reach the QR-code entry without blocking.
               Answer(True)
               Form1.Instance.keyCheck(Keys.PageDown)
               Form1.Instance.keyCheck(Keys.Enter)
           End Sub)
        ' The address shown ends with the local IP and the service port, and the menu still has
        ' seven rows.
        Assert.EndsWith($"http://{localIp}:{Port}", Shown)
        Assert.Equal(7, Rows().Length)
    End Sub
End Class
