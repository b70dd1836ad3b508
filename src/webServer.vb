Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Security.Principal

Module webServer
    ''' <summary>
    ''' The listener is created by StartWebService, read by ListenLoop and stopped by Stop; Stop
    ''' uses a null-conditional call, so calling it before any start does nothing.
    ''' </summary>
    Private listener As HttpListener
    Private serverThread As Thread
    ''' <summary>
    ''' Set to True only after the listener has started, and tested by ListenLoop on every pass;
    ''' Stop clears it before stopping the listener, so the resulting GetContext exception is taken
    ''' as shutdown.
    ''' </summary>
    Private isRunning As Boolean = False
    ''' <summary>
    ''' The absolute path of the web folder; every requested URL path is resolved against it and
    ''' must stay under it.
    ''' </summary>
    Private rootFolder As String
    ''' <summary>
    ''' doMenu resets this to False on every call and sets it only for screens that are navigation
    ''' levels; ListenLoop reads it afterwards to decide whether to record the command in its
    ''' back-history.
    ''' </summary>
    Private menuFunc As Boolean = False
    ''' <summary>
    ''' Rows are used from index 1 (index 0 stays unused), each a tab-separated record: command,
    ''' singer, number, sex, title, singer ID. loadSong, webLoadSinger and doMenu fill it;
    ''' webListResult renders it. Only the listener thread touches it.
    ''' </summary>
    Private webMenu(5000) As String

    ''' <summary>
    ''' The server starts only when both the URL reservation and the firewall rule exist, or once
    ''' setup creates them. Setup needs elevation, so a non-admin process relaunches elevated and
    ''' returns without listening. rootFolder is assigned before the thread starts because
    ''' ListenLoop reads it at once.
    ''' </summary>
    Sub StartWebService()
        Dim prefixes = $"http://+:{webServicePort.ToString}/" ' 監聽所有 IP、Port
        Dim wwwFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web") ' <-- 設定你的資料夾路徑
        Dim isUrlRegistered = JetServerSetup.IsUrlAclRegistered(prefixes)
        Dim isFirewallRuleExists = JetServerSetup.IsFirewallRuleExists($"BrateTra WebService {webServicePort.ToString}")
        If Not (isUrlRegistered) Or Not (isFirewallRuleExists) Then
            If JetServerSetup.IsRunAsAdmin = False Then
                JetServerSetup.RestartAsAdmin()
                Exit Sub
            End If

            ' The rule name passed here matches the one checked above, so the next start finds the
            ' rule and skips setup.
            JetServerSetup.EnsureServerEnvironment(prefixes, "Everyone", webServicePort, $"BrateTra WebService {webServicePort.ToString}")
        End If
        If Not HttpListener.IsSupported Then
            MsgBox("HttpListener 不支援這個系統。")
            Exit Sub
        End If

        If Not Directory.Exists(wwwFolder) Then
            MsgBox("找不到資料夾：" & wwwFolder)
            Exit Sub
        End If
        rootFolder = wwwFolder
        listener = New HttpListener()
        listener.Prefixes.Add(prefixes)
        listener.Start()
        isRunning = True
        serverThread = New Thread(AddressOf ListenLoop)
        ' As a background thread, the listener does not keep the process alive after the main form
        ' closes.
        serverThread.IsBackground = True
        serverThread.Start()
        Console.WriteLine("Web Server 啟動於：" & prefixes)
    End Sub

    ''' <summary>
    ''' The web commands run on the listener thread, so each wrapper hands its call to the UI thread
    ''' with Invoke. Invoke blocks until the form method returns, so the HTTP reply is sent after
    ''' the action has finished. With no form instance, the call is silently dropped and doMenu
    ''' still answers normally.
    ''' </summary>
    Sub webDoAutoplay(s As String)
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                ' The text arrives from doMenu with "menu_" already stripped, for example
                ' "autoplay_3".
                form.Invoke(Sub()
                                form.autoPlay4Web(s)
                            End Sub)
            Else
                form.autoPlay4Web(s)
            End If
        End If
    End Sub

    Sub webDoAutoAdd(s As String)
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                ' Receives text such as "autoadd_2", taken from "menu_autoadd_2" after "menu_" is
                ' dropped.
                form.Invoke(Sub()
                                form.autoAdd4Web(s)
                            End Sub)
            Else
                form.autoAdd4Web(s)
            End If
        End If
    End Sub

    Sub webPasteURL(url As String)
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.pasteURL(url)
                            End Sub)
            Else
                form.pasteURL(url)
            End If
        End If
    End Sub

    Sub webReplay()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.replay()
                            End Sub)
            Else
                form.replay()
            End If
        End If
    End Sub

    Sub webDoPause()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.doPause()
                            End Sub)
            Else
                form.doPause()
            End If
        End If
    End Sub

    Sub webCutSong()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.cutSong()
                            End Sub)
            Else
                form.cutSong()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The argument is the SoundFile entry chosen by an "effect_&lt;n&gt;" command.
    ''' </summary>
    Sub webBgSound(filename As String)
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.bgSound(filename)
                            End Sub)
            Else
                form.bgSound(filename)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The id is the text after "menu_song_" and is passed on unchanged, without conversion or
    ''' checking.
    ''' </summary>
    Sub webAddQue(id As String)
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.addQueByID(id)
                            End Sub)
            Else
                form.addQueByID(id)
            End If
        End If
    End Sub

    Sub webVolUp()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.volUp()
                            End Sub)
            Else
                form.volUp()
            End If
        End If
    End Sub

    Sub webVolDown()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.volDown()
                            End Sub)
            Else
                form.volDown()
            End If
        End If
    End Sub

    Sub webVolMute()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.volMute()
                            End Sub)
            Else
                form.volMute()
            End If
        End If
    End Sub

    Sub webPitchUp()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.pitchUp()
                            End Sub)
            Else
                form.pitchUp()
            End If
        End If
    End Sub

    Sub webPitchDown()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.pitchDown()
                            End Sub)
            Else
                form.pitchDown()
            End If
        End If
    End Sub

    Sub webPitchReset()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.pitchReset()
                            End Sub)
            Else
                form.pitchReset()
            End If
        End If
    End Sub

    Sub webKaraokeModeToggle()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.karaokeModeToggle()
                            End Sub)
            Else
                form.karaokeModeToggle()
            End If
        End If
    End Sub

    Sub webSetZoomMode()
        Dim form = Form1.Instance
        If form IsNot Nothing Then
            If form.InvokeRequired Then
                form.Invoke(Sub()
                                form.setZoomMode()
                            End Sub)
            Else
                form.setZoomMode()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs sql on the shared connection and writes each row into webMenu from index 1 upward,
    ''' returning the row count for webListResult. An n of -1 means no limit; otherwise at most n
    ''' rows are stored. For example, n = 100 on a 300-row result returns 100.
    ''' </summary>
    Function loadSong(sql As String, n As Integer) As Integer
        Dim c As Integer = 0
        Using dr As OleDbDataReader = New OleDbCommand(sql, conn).ExecuteReader
            Do While dr.Read = True And (n = -1 Or n > c)
                c += 1
                ' The array grows by doubling past its bound: row 5001 of a 5000-bound array
                ' resizes it to 10002 and keeps the existing rows.
                If c > UBound(webMenu) Then ReDim Preserve webMenu(2 * c)
                ' The song ID fills both the command and the number column. A numeric number later
                ' makes webListResult send the singer and number cells to the singer page and the
                ' title cell to "song_<ID>".
                webMenu(c) = $"song_{dr("ID").ToString}{vbTab}{dr("SingerList").ToString}{vbTab}{dr("ID").ToString}{vbTab}{dr("Sex").ToString}{vbTab}{dr("Title").ToString}{vbTab}{dr("SingerID").ToString}"
            Loop
        End Using
        Return c
    End Function

    ''' <summary>
    ''' Lists singers of one sex code, ordered by stroke count and then name, into webMenu. The
    ''' number and sex fields are left empty, so webListResult points every cell of a row at
    ''' "singer_&lt;id&gt;".
    ''' </summary>
    Function webLoadSinger(sex As Integer) As Integer
        Dim c As Integer = 0
        Using dr As OleDbDataReader = New OleDbCommand($"Select * from tbl_singer where singer_sex={sex} order by singer_stroke, singer_name", conn).ExecuteReader
            Do While dr.Read = True
                c += 1
                If c > UBound(webMenu) Then ReDim Preserve webMenu(2 * c)
                ' The stroke count followed by 劃 goes into the singer column, and the name goes
                ' into the title column.
                webMenu(c) = $"singer_{dr("singer_id").ToString}{vbTab}{dr("singer_Stroke")}劃{vbTab}{vbTab}{vbTab}{dr("singer_name").ToString}"
            Loop
        End Using
        Return c
    End Function

    ''' <summary>
    ''' Renders webMenu rows 1 to n as nested two-row tables and then pads with blank rows up to
    ''' ten. n = 3 gives 3 filled rows and 7 blank ones; n = 0 gives 10 blank rows; n above 10 gives
    ''' no padding. Missing trailing fields render as empty text.
    ''' </summary>
    Function webListResult(n As Integer) As String
        Dim result As New System.Text.StringBuilder("<table id=""tbl_menu"" cellpadding=0 cellspacing=0>")
        Dim singer, number, title, sex, singerId, func As String
        Dim fields As Object
        Dim t As Integer = 0
        For i As Integer = 1 To n
            fields = webMenu(i).Split(vbTab)
            func = If(fields.Length > 0, fields(0), "")
            singer = If(fields.Length > 1, fields(1), "")
            number = If(fields.Length > 2, fields(2), "")
            sex = If(fields.Length > 3, fields(3), "")
            title = If(fields.Length > 4, fields(4), "")
            singerId = If(fields.Length > 5, fields(5), "")
            result.Append("<tr ><td Class=""rowItem"">")
            ' The sex field becomes part of a class name, so "1" gives "singer1" and an empty
            ' field gives plain "singer".
            result.Append($"<table cellpadding=0 cellspacing=0><tr Class=""rowItem""><td Class=""singer{sex}""")
            ' Only song rows have a numeric number. Their singer and number cells go to the
            ' singer's song list, while menu and singer rows run their own command from every
            ' cell.
            If IsNumeric(number) Then
                result.Append($" onClick=""getMenu('singer_{singerId}');""")
            Else
                result.Append($" onClick=""getMenu('{func}');""")
            End If
            result.Append($">{singer}</td><td class=""title"" rowspan=2 onClick=""getMenu('{func}');"">{title}</td></tr>")
            result.Append($"<tr><td class=""number""")
            If IsNumeric(number) Then
                result.Append($" onClick=""getMenu('singer_{singerId}');""")
            Else
                result.Append($" onClick=""getMenu('{func}');""")
            End If
            result.Append($">{number}</td></tr></table>")
            result.Append("</td></tr>")
            t += 1
        Next
        For i As Integer = (t + 1) To 10
            result.Append("<tr><td class=""rowItem"">")
            result.Append("<table cellpadding=0 cellspacing=0><tr class=""rowItem""><td >&nbsp;</td><td class=""title"" rowspan=2>&nbsp;</td></tr>")
            result.Append("<tr><td class=""number"">&nbsp;</td></tr></table>")
            result.Append("</td></tr>")
        Next
        result.Append("</table>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Select Case True checks the cases top to bottom, and the first true one wins. Exact names
    ''' such as "effect" and "menu_autoplay" therefore come before the prefix cases that would also
    ''' match them. webPos is the caller's navigation depth: 1 for the main menu, 2 to 4 for deeper
    ''' lists, and singer song lists add one up to 10. Commands that only act reply "OK".
    ''' </summary>
    Function doMenu(func As String, ByRef webPos As Integer) As String
        Dim t As String = ""
        menuFunc = False

        Select Case True

            Case func = "status"
                ' The reply is title|time|mode|pitch|volume. The mode is 3 for stereo, which takes
                ' precedence over karaoke (2); otherwise it is 1.
                t = $"{nowTitle}|{nowTime}|{If(StereoMode, "3", If(karaokeMode, "2", "1"))}|{nowPitch.ToString}|{nowVolume.ToString}"

            Case func = "effect"
                t = ""
                ' Joins the five effect button labels with "|", with no leading or trailing
                ' separator.
                For i As Integer = 1 To 5
                    If i > 1 Then t &= "|"
                    t &= $"{SoundButton(i)}"
                Next

            Case func = "playlist"
                t = playList4Web

            Case func = "volup"
                webVolUp()
                t = "OK"

            Case func = "voldown"
                webVolDown()
                t = "OK"

            Case func = "volmute"
                webVolMute()
                t = "OK"

            Case func = "keyup"
                webPitchUp()
                t = "OK"

            Case func = "keydown"
                webPitchDown()
                t = "OK"

            Case func = "keyreset"
                webPitchReset()
                t = "OK"

            Case func = "mode"
                webKaraokeModeToggle()
                t = "OK"

            Case func = "zoom"
                webSetZoomMode()
                t = "OK"

            Case func = "cut"
                webCutSong()
                t = "OK"

            Case func = "stop"
                ' Unlike "cut", this clears autoPlayMode before skipping the song.
                autoPlayMode = False
                webCutSong()
                t = "OK"

            Case func = "replay"
                webReplay()
                t = "OK"

            Case func = "pause"
                webDoPause()
                ' Because Invoke waits for the form, isPaused is read after the toggle has
                ' happened.
                t = If(isPaused, "pause", "play")

            ' ListenLoop handles "back" itself. This case only keeps the word from reaching Case
            ' Else, and it returns an empty string.
            Case func = "back"

            Case func.StartsWith("effect_")
                ' Takes the text after "effect_", so "effect_3" selects SoundFile(3). Non-numeric
                ' text makes CInt throw, and ListenLoop turns that into a 500 reply.
                Dim i As Integer = CInt(Mid(func, 8))
                webBgSound(SoundFile(i))
                t = "OK"

            Case func.StartsWith("search_")
                ' Doubling single quotes keeps the term inside the SQL string literal, so O'Neil
                ' becomes O''Neil. The query matches title text, singer text or the exact ID, and
                ' keeps at most 200 rows.
                Dim s As String = Mid(func, 8).Replace("'", "''")
                t = webListResult(loadSong($"Select  * from qty_songnew where InStr(Title, '{s}') > 0 or Instr(SingerList,'{s}')>0 or ID='{s}' order by Word, TypeID, Stroke, Title", 200))
            Case func = "menu_main"
                ' Menu rows fill only the command and title fields, and the four tabs place the
                ' label in the title column.
                webMenu(1) = $"language{vbTab}{vbTab}{vbTab}{vbTab}語　系　點　歌"
                webMenu(2) = $"singer{vbTab}{vbTab}{vbTab}{vbTab}歌　手　點　歌"
                webMenu(3) = $"ranking{vbTab}{vbTab}{vbTab}{vbTab}排　行　點　歌"
                webMenu(4) = $"newsong{vbTab}{vbTab}{vbTab}{vbTab}新　進　歌　曲"
                webMenu(5) = $"autoplay{vbTab}{vbTab}{vbTab}{vbTab}自　播　專　區"
                webMenu(6) = $"history{vbTab}{vbTab}{vbTab}{vbTab}點　播　記　錄"
                t = webListResult(6)
                menuFunc = True
                webPos = 1

            Case func = "menu_language"
                ' One row per language, using langMenu(1) to langMenu(langItem) as labels and
                ' "lang_<i>" as the command.
                For i As Integer = 1 To langItem
                    webMenu(i) = $"lang_{i.ToString}{vbTab}{vbTab}{vbTab}{vbTab}{langMenu(i)}"
                Next
                webPos = 2
                menuFunc = True
                t = webListResult(langItem)

            Case func = "menu_singer"
                webMenu(1) = $"sex_0{vbTab}{vbTab}{vbTab}{vbTab}女　歌　手"
                webMenu(2) = $"sex_1{vbTab}{vbTab}{vbTab}{vbTab}男　歌　手"
                webMenu(3) = $"sex_2{vbTab}{vbTab}{vbTab}{vbTab}團　體"
                t = webListResult(3)
                webPos = 2
                menuFunc = True

            Case func = "menu_ranking"
                For i As Integer = 1 To 4
                    webMenu(i) = $"ranking_{i.ToString}{vbTab}{vbTab}{vbTab}{vbTab}{langMenu(i).Replace("　", "")}排行榜"
                Next
                webPos = 2
                menuFunc = True
                t = webListResult(4)

            Case func = "menu_newsong"
                For i As Integer = 1 To 4
                    webMenu(i) = $"newsong_{i.ToString}{vbTab}{vbTab}{vbTab}{vbTab}新進{langMenu(i).Replace("　", "")}歌曲"
                Next
                webPos = 2
                menuFunc = True
                t = webListResult(4)

            Case func = "menu_history"
                t = webListResult(loadSong("Select  * from qty_songnew where LastPlay is not NULL order by LastPlay desc", 100))
                webPos = 2
                menuFunc = True

            Case func = "menu_autoplay"
                webMenu(1) = $"autoplay_1{vbTab}{vbTab}{vbTab}{vbTab}國語排行自播"
                webMenu(2) = $"autoplay_2{vbTab}{vbTab}{vbTab}{vbTab}台語排行自播"
                webMenu(3) = $"autoplay_3{vbTab}{vbTab}{vbTab}{vbTab}國台語排行自播"
                webMenu(4) = $"autoplay_4{vbTab}{vbTab}{vbTab}{vbTab}全部國語自播"
                webMenu(5) = $"autoplay_5{vbTab}{vbTab}{vbTab}{vbTab}全部台語自播"
                webMenu(6) = $"autoplay_6{vbTab}{vbTab}{vbTab}{vbTab}全部國台語自播"
                webMenu(7) = $"autoadd_1{vbTab}{vbTab}{vbTab}{vbTab}國語排行隨機點歌"
                webMenu(8) = $"autoadd_2{vbTab}{vbTab}{vbTab}{vbTab}台語排行隨機點歌"
                webMenu(9) = $"autoadd_3{vbTab}{vbTab}{vbTab}{vbTab}國台語排行隨機點歌"
                webPos = 2
                menuFunc = True
                t = webListResult(9)
            Case func.StartsWith("menu_autoplay_")
                ' Answers "goHome" rather than "OK", as a reply distinct from the other commands.
                webDoAutoplay(Mid(func, 6))
                t = "goHome"
            Case func.StartsWith("menu_autoadd_")
                webDoAutoAdd(Mid(func, 6))
                t = "goList"
            Case func.StartsWith("menu_sex_")
                ' Reads the single character after "menu_sex_", so "menu_sex_1" loads sex code 1.
                ' A non-digit makes CInt throw, which ends in a 500 reply.
                t = webListResult(webLoadSinger(CInt(Mid(func, 10, 1))))
                webPos = 3
                menuFunc = True

            Case func.StartsWith("menu_newsong_")
                ' The language digit is the one character at position 14, just after
                ' "menu_newsong_". Val returns 0 for a non-digit instead of throwing.
                t = webListResult(loadSong($"Select  * from qty_songnew where TypeID={Val(Mid(func, 14, 1))} order by CreateDate desc", 100))
                webPos = 3
                menuFunc = True

            Case func.StartsWith("menu_ranking_")
                ' "menu_ranking_" is also 13 characters long, so position 14 is again the language
                ' digit. Up to 100 songs are listed by play count, highest first.
                t = webListResult(loadSong($"Select  * from qty_songnew where TypeID={Val(Mid(func, 14, 1))} order by Count desc", 100))
                webPos = 3
                menuFunc = True

            Case func.StartsWith("menu_singer_")
                ' Val reads the leading digits after "menu_singer_". The depth grows by one per
                ' visit but stops at 10, the highest slot of ListenLoop's history array.
                t = webListResult(loadSong($"Select * from qty_songnew where SingerID={Val(Mid(func, 13))} order by Word, Title", -1))
                webPos = Math.Min(10, webPos + 1)
                menuFunc = True

            Case func.StartsWith("menu_lang_")
                Dim lang As String = Mid(func, 11)
                ' The comma joins the word count and the language so that the "menu_stroke_" case
                ' can split them apart again.
                webMenu(1) = $"stroke_1,{lang}{vbTab}{vbTab}{vbTab}{vbTab}一字部"
                webMenu(2) = $"stroke_2,{lang}{vbTab}{vbTab}{vbTab}{vbTab}二字部"
                webMenu(3) = $"stroke_3,{lang}{vbTab}{vbTab}{vbTab}{vbTab}三字部"
                webMenu(4) = $"stroke_4,{lang}{vbTab}{vbTab}{vbTab}{vbTab}四字部"
                webMenu(5) = $"stroke_5,{lang}{vbTab}{vbTab}{vbTab}{vbTab}五字部"
                webMenu(6) = $"stroke_6,{lang}{vbTab}{vbTab}{vbTab}{vbTab}六字部"
                webMenu(7) = $"stroke_7,{lang}{vbTab}{vbTab}{vbTab}{vbTab}七字部"
                webMenu(8) = $"stroke_8,{lang}{vbTab}{vbTab}{vbTab}{vbTab}八字部"
                webMenu(9) = $"stroke_9,{lang}{vbTab}{vbTab}{vbTab}{vbTab}九字部"
                webMenu(10) = $"stroke_10,{lang}{vbTab}{vbTab}{vbTab}{vbTab}十字部以上"
                t = webListResult(10)
                webPos = 3
                menuFunc = True

            Case func.StartsWith("menu_stroke_")
                ' "menu_stroke_3,2" gives words "3" and lang "2". Without a comma, parts(1) is out
                ' of range and the request ends in a 500 reply.
                Dim parts As String() = Mid(func, 13).Split(",")
                Dim words As String = parts(0)
                Dim lang As String = parts(1)
                ' Only "10" matches ten or more words, to fit the row label 十字部以上; the other
                ' counts must match exactly.
                If words = "10" Then
                    t = webListResult(loadSong($"Select * from qty_songnew where TypeID={Val(lang)} and Word>={Val(words)} order by Word, Title", -1))
                Else
                    t = webListResult(loadSong($"Select * from qty_songnew where TypeID={Val(lang)} and Word={Val(words)} order by Title", -1))
                End If
                webPos = 4
                menuFunc = True
            Case func.StartsWith("menu_song_")
                webAddQue(Mid(func, 11))
                t = "OK"
            Case func.StartsWith("url_")
                ' The rest of the command after "url_" is passed on as it is; the query string
                ' value was already URL-decoded when read.
                webPasteURL(Mid(func, 5))
                t = "OK"
            Case Else
                t = "無此命令"
        End Select

        Return t
    End Function
    ''' <summary>
    ''' Builds a shared head and uses the &lt;%PCHEAD%&gt; marker in the page to choose between the
    ''' desktop and mobile stylesheets. Only the marker for the chosen layout is replaced. The
    ''' effect button and version markers are filled in both cases, and each button sends the
    ''' "effect_&lt;i&gt;" command that doMenu handles.
    ''' </summary>
    Function addHead(html As String)

        Dim sHead As String
        Dim bPCSite As Boolean
        Dim sEffectButton As String
        Dim sOutput As String
        Dim sVer As String
        Dim Sys_Ver As String = My.Application.Info.Version.ToString
        sHead = "<head>"
        bPCSite = InStr(html, "<%PCHEAD%>") > 0

        sHead &= "<meta charset=""utf-8"" />"
        sHead &= "<meta name=Copyright content=""本頁版權歸Northwind Labs所有。All Rights Reserved。"">"
        sHead &= "<title>BrateTra Karaoke System</title>"
        sHead &= "<meta name=""viewport"" content=""width=device-width, initial-scale=1.0, user-scalable=no, minimum-scale=1.0, maximum-scale=1.0"">"
        sHead &= "<script type=""text/javascript"" src=""/js/jquery.min.js""></script>"
        sHead &= "<script type=""text/javascript"" src=""/js/main.js""></script>"
        sHead &= "<link rel=stylesheet type=""text/css"" href=""/css/main.css"" >"

        If bPCSite Then
            sHead &= "<link rel=stylesheet type=""text/css"" href=""/css/layout.css"">"
        Else
            sHead &= "<link rel=stylesheet type=""text/css"" href=""/css/layout_m.css"">"
        End If
        sHead &= "<link rel=""icon"" href=""favicon.png"" type=""image/png"">"
        sHead &= "</head>"
        sEffectButton = ""
        For i As Integer = 1 To 5
            sEffectButton &= $"<button id=""btnEffect_{i.ToString}"" class=""btnEffect"" onclick=""doFunc('effect_{i.ToString}');"">{SoundButton(i)}</button>"
        Next
        sVer = $"<div id=""version"">Version {Sys_Ver}</div>"
        If bPCSite Then
            sOutput = html.Replace("<%PCHEAD%>", sHead)

        Else
            sOutput = html.Replace("<%MOBIHEAD%>", sHead)
        End If
        sOutput = sOutput.Replace("<%EFFECT_BUTTON%>", sEffectButton)
        sOutput = sOutput.Replace("<%VERSION%>", sVer)

        Return sOutput
    End Function

    ''' <summary>
    ''' Handles one request at a time on the server thread, so webMenu, menuFunc and the history are
    ''' never used concurrently. The history in funcArray (slots 0 to 10) and the depth in webPos
    ''' are local to this loop, so every client shares one navigation state.
    ''' </summary>
    Private Sub ListenLoop()

        Dim func As String = ""
        Dim webPos As Integer = 0
        Dim funcArray(10) As String

        While isRunning
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception When Not isRunning
                Exit While
            End Try
            Dim request = context.Request
            Dim response = context.Response
            Try
                If request.HttpMethod = "GET" Then
                    ' "/" maps to index.html. GetFullPath resolves ".." segments, and the root
                    ' gets a trailing separator before the prefix test, so a sibling folder such
                    ' as "web2" does not count as inside "web".
                    Dim relativePath = request.Url.AbsolutePath.TrimStart("/"c)
                    If relativePath = "" Then relativePath = "index.html" ' 預設首頁
                    Dim requestedPath = Path.GetFullPath(Path.Combine(rootFolder, relativePath))
                    Dim rootFull = Path.GetFullPath(rootFolder)
                    If Not rootFull.EndsWith(Path.DirectorySeparatorChar) Then rootFull &= Path.DirectorySeparatorChar
                    Dim isInRoot = requestedPath.StartsWith(rootFull, StringComparison.OrdinalIgnoreCase)
                    Dim fileName = Path.GetFileName(requestedPath).ToLower()
                    ' "dofunc" needs no file on disk: any in-root path whose last segment is
                    ' dofunc runs a menu command from the "f" query value.
                    If isInRoot AndAlso (File.Exists(requestedPath) OrElse fileName = "dofunc") Then
                        ' Page files and command replies are sent as UTF-8 text. Page files first
                        ' go through addHead, and every other existing file is streamed as raw
                        ' bytes with a type from GetMimeType.
                        If fileName = "dofunc" OrElse Path.GetExtension(requestedPath).ToLower() = ".htm" OrElse Path.GetExtension(requestedPath).ToLower() = ".html" OrElse Path.GetExtension(requestedPath).ToLower() = ".jet" Then
                            Dim result As String = ""
                            If fileName <> "dofunc" Then
                                result = addHead(File.ReadAllText(requestedPath, System.Text.Encoding.UTF8))
                            Else
                                func = If(request.QueryString.Item("f"), "")
                                ' Going back clears the current level's slot, moves up one level,
                                ' and returns the stored command without its five-character
                                ' "menu_" prefix. With funcArray(2) = "menu_lang_1" and webPos =
                                ' 3, the reply is "lang_1" and webPos becomes 2. At depth 1 or
                                ' below, the reply is "main".
                                If func = "back" Then
                                    If webPos > 1 Then
                                        funcArray(webPos) = ""
                                        webPos -= 1
                                        result = Mid(funcArray(webPos), 6)
                                    Else
                                        result = "main"
                                    End If
                                Else
                                    result = doMenu(func, webPos)
                                End If

                            End If
                            ' Records the command at the depth doMenu left in webPos, so that a
                            ' later "back" can return to it.
                            If menuFunc Then funcArray(webPos) = func
                            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(result)
                            response.ContentType = "text/html"
                            ' The length is the byte count, not the character count, because each
                            ' Chinese character takes three bytes in UTF-8.
                            response.ContentLength64 = buffer.Length
                            response.StatusCode = 200
                            response.OutputStream.Write(buffer, 0, buffer.Length)
                        Else
                            Dim buffer = File.ReadAllBytes(requestedPath)
                            response.ContentType = GetMimeType(requestedPath)
                            response.ContentLength64 = buffer.Length
                            response.StatusCode = 200
                            response.OutputStream.Write(buffer, 0, buffer.Length)
                        End If
                    Else
                        Dim msg = System.Text.Encoding.UTF8.GetBytes("<html><h1>BrateTra WebService<br><br><font color=red>404 - File Not Found</font></h1></html>")
                        response.StatusCode = 404
                        response.ContentType = "text/html"
                        response.ContentLength64 = msg.Length
                        response.OutputStream.Write(msg, 0, msg.Length)
                    End If
                    ' Closing the output stream completes the response for this client.
                    response.OutputStream.Close()
                Else
                    ' Any method other than GET is answered with 405 and an empty body.
                    response.StatusCode = 405 ' Method Not Allowed
                    response.Close()
                End If
            Catch ex As Exception
                ' A bad command or a failed read answers 500 and ends this request only; when the
                ' headers are already out (a client gone mid-write), the connection is dropped.
                Try
                    response.StatusCode = 500
                    response.Close()
                Catch
                    response.Abort()
                End Try
            End Try
        End While
    End Sub

    ''' <summary>
    ''' The flag is cleared before the listener stops, so ListenLoop's blocked GetContext failure is
    ''' recognised as shutdown and not as an error.
    ''' </summary>
    Sub [Stop]()
        isRunning = False
        listener?.Stop()
        Console.WriteLine("Web Server 已停止")
    End Sub

    ''' <summary>
    ''' Chooses the content type by lower-cased extension, and any extension not listed falls back
    ''' to application/octet-stream.
    ''' </summary>
    Private Function GetMimeType(filePath As String) As String
        Select Case Path.GetExtension(filePath).ToLower()
            ' ".inc" is labelled as HTML, but unlike .htm, .html and .jet it is sent as raw bytes
            ' and never goes through addHead.
            Case ".html", ".htm", ".jet", ".inc" : Return "text/html"
            Case ".css" : Return "text/css"
            Case ".js" : Return "application/javascript"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".txt" : Return "text/plain"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
End Module
