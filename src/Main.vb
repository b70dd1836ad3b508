' Shared application state and startup for a song library player. StartAPP loads the settings from
' an INI file, resolves the drive placeholders, opens the OLE DB song database and fills the
' language list. Menu navigation runs through the parallel arrays menu and menuFunction. loadMenu
' fills them with fixed entries or with rows from loadSong and loadSinger, and each menuFunction
' string is later passed back to loadMenu as func when the entry is chosen. A chosen
' "song<tab>..." entry is sent to the queue on Form1. The connection must be open before any query
' here runs, and getPlaylist renders that queue as HTML for the web side.
Imports System.Runtime.InteropServices
Imports System.Text.Encodings
Imports System.Windows.Forms.LinkLabel
Imports AxWMPLib
Imports Microsoft.Win32
Imports NAudio.Utils
Imports NAudio.Wave.Asio.AsioInterop
Imports WMPLib

Module Main

    Public version = Application.ProductVersion

    '搖控器設定
    Public mainScreen As Integer = 0, playScreen As Integer = 1
    ''' <summary>
    ''' lastVolume takes nowVolume's initializer value (100) because nowVolume is declared first in
    ''' the same statement.
    ''' </summary>
    Public nowVolume As Integer = 100, lastVolume As Integer = nowVolume
    Public isPaused As Boolean = False
    Public nowDuration As Long = -1
    Public nowPos As Decimal = 0
    Public songTitle As String = ""
    Public isPlaying As Boolean = False
    Public isLoading As Boolean = False
    Public canZoom As Boolean = True
    Public firstEnter As Boolean = False
    Public youtube As Boolean = False
    Public nowPitch = 0
    Public fixSingerMode As Boolean = False
    Public karaokeMode As Boolean = True
    Public StereoMode As Boolean = True
    Public multiChannel As Integer = 0
    ''' <summary>
    ''' zoomModeStd comes from the INI key "zoomMode", while zoomMode itself is reset to 3 on every
    ''' StartAPP.
    ''' </summary>
    Public zoomMode As Integer = 3, zoomModeStd As Integer = 3

    '設定值
    Public iniFileName As String = ".\config.ini" '設定值檔案
    ''' <summary>
    ''' This is a folder prefix, not a file: dbOpen appends "song.mdb" directly, so the value needs
    ''' a trailing separator. StartAPP replaces a "{appDrive}" inside it with the drive letter.
    ''' </summary>
    Public songDB As String = ".\" '歌庫MDB 路徑檔案名稱(不含song.db本體)
    ''' <summary>
    ''' StartAPP turns the "{appDrive}" value into the bare drive letter, e.g. "D" with no colon or
    ''' backslash.
    ''' </summary>
    Public songFixPath As String = "{appDrive}" ''歌曲路徑起始
    Public isDBOpen As Boolean = False '資料庫狀態
    Public conn As New OleDb.OleDbConnection
    ''' <summary>
    ''' Both arrays use indexes 1..menuItem, and index 0 stays unused. loadSong and loadSinger
    ''' enlarge both together, so they keep the same bounds.
    ''' </summary>
    Public menu(5000), menuFunction(5000) As String, menuItem As Integer = 0
    Public nowLang As String = ""
    ''' <summary>
    ''' languageSetting fills indexes 1..langItem with Tbl_type titles in Type_ID order. The ranking
    ''' and newsong menus read the first four.
    ''' </summary>
    Public langMenu(200) As String, langItem As Integer = 0
    Public searchText As String = ""
    Public topmostSetting As String = "No"
    Public menuX As Integer = 0
    Public autoPlaySQL As String = ""
    Public autoPlayMode As Boolean = False
    ''' <summary>
    ''' Only indexes 1 to 5 are used. StartAPP fills them with built-in names, and the
    ''' [SoundEffects] INI section may override them.
    ''' </summary>
    Public SoundButton(5) As String
    Public SoundFile(5) As String
    ''' <summary>
    ''' Defaults are reset first so that a missing INI key falls back to them. Settings are read
    ''' next, then placeholders are resolved, and only then is the database opened, since dbOpen
    ''' builds its path from songDB. If the database cannot be opened, the method returns early, so
    ''' the language list, sound effects and localIp are never set.
    ''' </summary>
    Public Sub StartAPP()
        '不易出問題的設定
        mainScreen = 0
        playScreen = 0
        nowVolume = 100
        isPaused = False
        nowDuration = -1
        nowPos = 0
        songTitle = ""
        zoomMode = 3
        zoomModeStd = 3
        fixSingerMode = False
        songFixPath = "{appDrive}"
        logoAtRight = True
        zoomAdjValue = "-0.028"
        zoomRatio = "0.35"
        soundVolume = 0.7
        videoRender = "gpu"
        ' A fresh config file gets only these three keys. playScreen is seeded as "1", so a first
        ' run reads 1 even though the read default below is 0.
        If Not IO.File.Exists(iniFileName) Then
            writeIni("Settings", "mainScreen", "0")
            writeIni("Settings", "playScreen", "1")
            writeIni("Settings", "volume", "100")
        End If
        ' readIniValue and readIniString write a missing key back with its default. After one run,
        ' the file therefore holds every key read here.
        mainScreen = readIniValue("Settings", "mainScreen", 0)
        playScreen = readIniValue("Settings", "playScreen", 0)
        nowVolume = readIniValue("Settings", "Volume", 100)
        topmostSetting = readIniString("Settings", "Topmost", "No")
        logoAtRight = (readIniString("Settings", "logoAtRight", "Yes") = "Yes")
        deInterlace = (readIniString("Settings", "deInterlace", "No") = "Yes")
        zoomModeStd = readIniValue("Settings", "zoomMode", 3)
        loadingLimit = readIniValue("Settings", "loadingLimit", 10)
        fixSingerMode = (readIniString("Settings", "FixSingerMode", "No") = "Yes")
        mixMode = (readIniString("Settings", "MixMode", "No") = "Yes")
        mixRatio = readIniValue("Settings", "MixRatio", 0.3)
        songDB = readIniString("Settings", "SongDB", songDB)
        songFixPath = readIniString("Settings", "SongPath", "{appDrive}")
        recordPath = readIniString("Settings", "RecordPath", recordPath)
        recordType = LCase(readIniString("Settings", "RecordType", "mp3"))
        ' Any record type other than mp3 or wav, after lowercasing, falls back to mp3.
        If recordType <> "mp3" And recordType <> "wav" Then
            recordType = "mp3"
        End If
        ' Example: a start path of D:\Player gives a root of "D:\", and Mid(appDrive, 1, 1) then
        ' gives "D".
        Dim appDrive = IO.Path.GetPathRoot(Application.StartupPath)
        If songFixPath = "{appDrive}" Then
            songFixPath = Mid(appDrive, 1, 1)
        End If
        zoomAdjValue = readIniString("Adjustment", "zoomAdjValue", zoomAdjValue)
        zoomRatio = readIniString("Adjustment", "zoomRatio", zoomRatio)
        soundVolume = readIniValue("Adjustment", "soundVolume", soundVolume)
        videoRender = readIniString("Adjustment", "videoRender", videoRender)
        remoter = (readIniString("Adjustment", "remoter", "No") = "Yes")
        webService = (readIniString("Adjustment", "webWervice", "Yes") = "Yes")
        webServicePort = readIniValue("Adjustment", "webport", webServicePort)
        ' The placeholder becomes only the drive letter, so the configured text around it supplies
        ' any colon and separator.
        If InStr(songDB, "{appDrive}") > 0 Then
            songDB = Replace(songDB, "{appDrive}", Mid(appDrive, 1, 1))
        End If
        If InStr(recordPath, "{appDrive}") > 0 Then
            recordPath = Replace(recordPath, "{appDrive}", Mid(appDrive, 1, 1))
        End If


        ' The connection is opened only once. On failure the user sees a message, and nothing
        ' after this block runs.
        If Not isDBOpen Then
            Try
                dbOpen()
            Catch ex As Exception
                MsgBox("無法開啟資料庫連線，請檢查 song.mdb 是否存在或路徑是否正確。", vbCritical, "錯誤")
                Return
            End Try

        End If

        '音效設定
        languageSetting() '語言列表
        SoundButton(1) = "進場"
        SoundButton(2) = "緊張"
        SoundButton(3) = "金馬奔騰"
        SoundButton(4) = "噓聲"
        SoundButton(5) = "歡呼"
        SoundFile(1) = "Enter01.mp3"
        SoundFile(2) = "MIF.mp3"
        SoundFile(3) = "Gift03.mp3"
        SoundFile(4) = "FX10.wav"
        SoundFile(5) = "FX02.wav"
        ' These are read with ReadUtf8Ini, which decodes the file as UTF-8 and, unlike
        ' readIniString, never writes a missing key back. The built-in names above are the
        ' defaults.
        For i As Integer = 1 To 5
            SoundButton(i) = ReadUtf8Ini(iniFileName, "SoundEffects", $"soundButton_{i}", SoundButton(i))
            SoundFile(i) = ReadUtf8Ini(iniFileName, "SoundEffects", $"soundFile_{i}", SoundFile(i))
        Next
        localIp = GetIpWithGateway()

    End Sub
    Public Function GetIpWithGateway() As String
        For Each nic In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If nic.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Then
                Dim ipProps = nic.GetIPProperties()
                If ipProps.GatewayAddresses.Count > 0 Then
                    ' Only the first gateway of each interface is considered.
                    Dim gateway = ipProps.GatewayAddresses.FirstOrDefault()?.Address
                    ' 確保是 IPv4
                    If gateway IsNot Nothing AndAlso gateway.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        For Each ipInfo In ipProps.UnicastAddresses
                            If ipInfo.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                ' 檢查子網遮罩與閘道是否在同一子網
                                If InSameSubnet(ipInfo.Address, gateway, ipInfo.IPv4Mask) Then
                                    Return ipInfo.Address.ToString()
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        Return "無有效 IP"
    End Function
    Private Function InSameSubnet(ip1 As System.Net.IPAddress, ip2 As System.Net.IPAddress, mask As System.Net.IPAddress) As Boolean
        Dim ip1Bytes = ip1.GetAddressBytes()
        Dim ip2Bytes = ip2.GetAddressBytes()
        Dim maskBytes = mask.GetAddressBytes()
        For i = 0 To 3
            If (ip1Bytes(i) And maskBytes(i)) <> (ip2Bytes(i) And maskBytes(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the connection string from songDB and opens it, then probes the column count of
    ''' tbl_Song. A 14-column table gets a Song_LastPlay column and the qty_SongNew view that every
    ''' song query in this module uses. After the ALTER the table has 15 columns, so later opens
    ''' skip the upgrade.
    ''' </summary>
    Public Sub dbOpen()
        Dim commd As New OleDb.OleDbCommand
        conn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & songDB & "song.mdb;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
        conn.Open()
        ' The flag is set only after Open succeeds. An exception from Open reaches StartAPP's Try
        ' block with isDBOpen still False.
        isDBOpen = True
        commd.CommandText = "Select * From tbl_Song"
        commd.Connection = conn
        Dim reader As OleDb.OleDbDataReader = commd.ExecuteReader()
        Dim fieldCount As Integer = reader.FieldCount
        ' The reader is closed before the schema commands run on the same connection.
        reader.Close()
        If fieldCount = 14 Then
            commd.CommandText = "ALTER TABLE Tbl_Song ADD COLUMN Song_LastPlay DateTime"
            commd.Connection = conn
            commd.ExecuteNonQuery()
            ' The view renames columns to ID, Title, TypeID, Count, LastPlay and the others that
            ' loadSong, doAutoPlay and doAutoAdd read. Its inner join leaves out songs with no
            ' matching Singer_ID.
            commd.CommandText = "CREATE VIEW qty_SongNew AS SELECT Tbl_Song.Song_ID AS ID, Tbl_Song.Song_Word AS Word, Tbl_Song.Song_Title AS Title, Tbl_Song.Song_Type AS TypeID, Tbl_Song.Song_Volume AS Volume, Tbl_Song.Song_Channel AS Channel, Tbl_Singer.Singer_ID AS SingerID, Tbl_Singer.Singer_Name AS Singer, Tbl_Song.Song_SingerList AS SingerList, Tbl_Song.Song_Path AS Path, Tbl_Song.Song_FileName AS FileName, Tbl_Singer.Singer_Sex AS Sex, Tbl_Song.Song_Count AS [Count], Tbl_Song.Song_CreateDate AS CreateDate, Tbl_Song.Song_LastPlay AS LastPlay, Tbl_Song.Song_Stroke AS Stroke, Tbl_Song.Song_Juyin AS Juyin FROM (Tbl_Singer INNER JOIN Tbl_Song ON Tbl_Singer.Singer_ID = Tbl_Song.Song_Singer) "
            commd.ExecuteNonQuery()
        End If

    End Sub
    Public Sub dbClose()
        If isDBOpen Then

            conn.Close()
            isDBOpen = False
        End If
    End Sub

    '語言相關
    Public Sub languageSetting()
        ' Loads every type title into langMenu in Type_ID order and sets langItem to the row
        ' count. With no rows, langItem becomes 0 and the language menu is empty.
        Dim rs As OleDb.OleDbDataReader
        Dim commd As OleDb.OleDbCommand
        commd = New OleDb.OleDbCommand("Select * from Tbl_type order by Type_ID", conn)
        rs = commd.ExecuteReader()
        Dim x As Integer = 0
        Do While rs.Read
            x += 1
            langMenu(x) = rs("Type_Title").ToString
        Loop
        rs.Close()
        langItem = x
    End Sub
    ''' <summary>
    ''' Builds the fixed ten-entry menu shown after a language is picked. loadMenu turns strok_N
    ''' into a query on Word = N, and strok_10 into Word &gt;= 10.
    ''' </summary>
    Public Sub strokeSetting()
        menu(1) = $"{vbTab}{vbTab}{vbTab}{vbTab}一字部"
        menu(2) = $"{vbTab}{vbTab}{vbTab}{vbTab}二字部"
        menu(3) = $"{vbTab}{vbTab}{vbTab}{vbTab}三字部"
        menu(4) = $"{vbTab}{vbTab}{vbTab}{vbTab}四字部"
        menu(5) = $"{vbTab}{vbTab}{vbTab}{vbTab}五字部"
        menu(6) = $"{vbTab}{vbTab}{vbTab}{vbTab}六字部"
        menu(7) = $"{vbTab}{vbTab}{vbTab}{vbTab}七字部"
        menu(8) = $"{vbTab}{vbTab}{vbTab}{vbTab}八字部"
        menu(9) = $"{vbTab}{vbTab}{vbTab}{vbTab}九字部"
        menu(10) = $"{vbTab}{vbTab}{vbTab}{vbTab}十字部以上"
        menuFunction(1) = "strok_1"
        menuFunction(2) = "strok_2"
        menuFunction(3) = "strok_3"
        menuFunction(4) = "strok_4"
        menuFunction(5) = "strok_5"
        menuFunction(6) = "strok_6"
        menuFunction(7) = "strok_7"
        menuFunction(8) = "strok_8"
        menuFunction(9) = "strok_9"
        menuFunction(10) = "strok_10"
        menuItem = 10
    End Sub
    '自播
    Public lastMenu(10) As String, lastMenuSelect(10) As Integer, lastMenuPos As Integer = 1, isBackMenu As Boolean = False
    ''' <summary>
    ''' loadMenu sets this to True on each call. Only the branch that queues a song clears it.
    ''' </summary>
    Public needListMenu As Boolean = True
    ''' <summary>
    ''' func is "autoplay_N". The prefix is nine characters, so Mid(func, 10, 1) reads N; for
    ''' example, "autoplay_3" selects case 3. Cases 1 to 3 keep only songs with Count &gt; 0, and
    ''' cases 4 to 6 take every song of the type.
    ''' </summary>
    Public Sub doAutoPlay(ByVal func As String)
        Randomize()
        Dim ix As Integer = Mid(func, 10, 1)
        Select Case ix
            Case 1
                ' Rnd with a negative argument derived from the time and each row's ID gives each
                ' row its own value, so the order changes between calls.
                autoPlaySQL = "Select * from qty_songnew where TypeID=1 and Count>0 order by Rnd(-Timer()*[ID])"
            Case 2
                autoPlaySQL = "Select * from qty_songnew where TypeID=2 and Count>0 order by Rnd(-Timer()*[ID])"
            Case 3
                autoPlaySQL = "Select * from qty_songnew where (TypeID=1 or TypeID=2) and Count>0 order by Rnd(-Timer()*[ID])"
            Case 4
                autoPlaySQL = "Select * from qty_songnew where TypeID=1 order by Rnd(-Timer()*[ID])"
            Case 5
                autoPlaySQL = "Select * from qty_songnew where TypeID=2 order by Rnd(-Timer()*[ID])"
            Case 6
                autoPlaySQL = "Select * from qty_songnew where TypeID=1 or TypeID=2 order by Rnd(-Timer()*[ID])"

        End Select

        Dim query As OleDb.OleDbCommand, reader As OleDb.OleDbDataReader
        query = New OleDb.OleDbCommand(autoPlaySQL, conn)
        reader = query.ExecuteReader()
        ' The query is kept in autoPlaySQL; here it is run only to check that it returns at least
        ' one row.
        Dim hasRecord As Boolean = reader.Read
        reader.Close()
        ' Auto-play starts only when the queue is empty, either nothing is playing or auto-play is
        ' already on, and the query found a song. A queue with items, or a manual song that is
        ' playing, leaves everything unchanged.
        If Form1.lstFilename.Items.Count = 0 And (Not isPlaying Or autoPlayMode) And hasRecord Then '如果狀態是未自播而且沒有播放Play，設為自播開始
            autoPlayMode = True
            Form1.playNext()
            Form1.goHome()
        End If
    End Sub
    ''' <summary>
    ''' func is "autoadd_N", so Mid(func, 9, 1) reads N. Up to ten random songs with Count &gt; 0 of
    ''' the chosen type are added to the queue.
    ''' </summary>
    Public Sub doAutoAdd(ByVal func As String)
        Randomize()
        Dim ix As Integer = Mid(func, 9, 1)
        Dim sql As String = ""
        Select Case ix
            Case 1
                sql = "Select * from qty_songnew where TypeID=1 and Count>0 order by Rnd(-Timer()*[ID])"
            Case 2
                sql = "Select * from qty_songnew where TypeID=2 and Count>0 order by Rnd(-Timer()*[ID])"
            Case 3
                sql = "Select * from qty_songnew where (TypeID=1 or TypeID=2) and Count>0 order by Rnd(-Timer()*[ID])"
        End Select

        Dim query As OleDb.OleDbCommand, reader As OleDb.OleDbDataReader
        query = New OleDb.OleDbCommand(sql, conn)
        reader = query.ExecuteReader()
        Dim added As Integer = 0
        Do While reader.Read And added < 10
            added += 1
            ' The field order matches loadSong's menuFunction entries: "song", Title, Path,
            ' FileName, Channel, SingerList, ID, Sex, SingerID. addQue therefore receives one
            ' format from both paths.
            Form1.addQue($"song{vbTab}{reader("Title").ToString()}{vbTab}{reader("Path").ToString()}{vbTab}{reader("FileName").ToString()}{vbTab}{reader("Channel").ToString()}{vbTab}{reader("SingerList").ToString()}{vbTab}{reader("ID").ToString()}{vbTab}{reader("Sex")}{vbTab}{reader("SingerID").ToString()}")
        Loop
        reader.Close()
    End Sub

    '載入選單
    Public Sub loadMenu(ByVal func As String)
        ' Fixed menus set the arrays and record func at their history slot, then return. Any other
        ' func is dispatched by its prefix, pushed onto the history unless isBackMenu is set, and
        ' followed by Form1.doLostFocus.
        Dim isFixedMenu As Boolean = False
        needListMenu = True
        Select Case func
            Case "main"
                menu(1) = $"{vbTab}{vbTab}{vbTab}{vbTab}語　系　點　歌"
                menu(2) = $"{vbTab}{vbTab}{vbTab}{vbTab}歌　手　點　歌"
                menu(3) = $"{vbTab}{vbTab}{vbTab}{vbTab}排　行　點　歌"
                menu(4) = $"{vbTab}{vbTab}{vbTab}{vbTab}新　進　歌　曲"
                menu(5) = $"{vbTab}{vbTab}{vbTab}{vbTab}自　播　專　區"
                menu(6) = $"{vbTab}{vbTab}{vbTab}{vbTab}點　播　記　錄"
                menuItem = 6
                ' menuFunction(7) is always set, but menuItem hides the seventh entry when
                ' webService is off.
                If webService Then
                    menu(7) = $"{vbTab}{vbTab}{vbTab}{vbTab}手　機　點　歌"
                    menuItem = 7
                End If

                menuFunction(1) = "language"
                menuFunction(2) = "singer"
                menuFunction(3) = "ranking"
                menuFunction(4) = "newsong"
                menuFunction(5) = "autoplay"
                menuFunction(6) = "history"
                menuFunction(7) = "qrcode"
                isFixedMenu = True
                lastMenuPos = 1
            Case "language"
                For i As Integer = 1 To langItem
                    menu(i) = $"{vbTab}{vbTab}{vbTab}{vbTab}{langMenu(i)}"
                    menuFunction(i) = $"lang_{i}"
                Next
                menuItem = langItem
                isFixedMenu = True
                lastMenuPos = 2
            Case "singer"
                menu(1) = $"{vbTab}{vbTab}{vbTab}{vbTab}女　歌　手"
                menu(2) = $"{vbTab}{vbTab}{vbTab}{vbTab}男　歌　手"
                menu(3) = $"{vbTab}{vbTab}{vbTab}{vbTab}團　體"
                menuFunction(1) = "sex_0"
                menuFunction(2) = "sex_1"
                menuFunction(3) = "sex_2"
                menuItem = 3
                isFixedMenu = True
                lastMenuPos = 2
            Case "ranking"
                For i As Integer = 1 To 4
                    menu(i) = $"{vbTab}{vbTab}{vbTab}{vbTab}{langMenu(i).Replace("　", "")}排行榜"
                    menuFunction(i) = $"ranking_{i}"
                Next
                menuItem = 4
                isFixedMenu = True
                lastMenuPos = 2
            Case "newsong"
                For i As Integer = 1 To 4
                    menu(i) = $"{vbTab}{vbTab}{vbTab}{vbTab}新進{langMenu(i).Replace("　", "")}歌曲"
                    menuFunction(i) = $"newsong_{i}"
                Next
                menuItem = 4
                isFixedMenu = True
                lastMenuPos = 2
            Case "autoplay"
                menu(1) = $"{vbTab}{vbTab}{vbTab}{vbTab}國語排行自播"
                menu(2) = $"{vbTab}{vbTab}{vbTab}{vbTab}台語排行自播"
                menu(3) = $"{vbTab}{vbTab}{vbTab}{vbTab}國台語排行自播"
                menu(4) = $"{vbTab}{vbTab}{vbTab}{vbTab}全部國語自播"
                menu(5) = $"{vbTab}{vbTab}{vbTab}{vbTab}全部台語自播"
                menu(6) = $"{vbTab}{vbTab}{vbTab}{vbTab}全部國台語自播"
                menu(7) = $"{vbTab}{vbTab}{vbTab}{vbTab}國語排行隨機點歌"
                menu(8) = $"{vbTab}{vbTab}{vbTab}{vbTab}台語排行隨機點歌"
                menu(9) = $"{vbTab}{vbTab}{vbTab}{vbTab}國台語排行隨機點歌"
                menuFunction(1) = "autoplay_1"
                menuFunction(2) = "autoplay_2"
                menuFunction(3) = "autoplay_3"
                menuFunction(4) = "autoplay_4"
                menuFunction(5) = "autoplay_5"
                menuFunction(6) = "autoplay_6"
                menuFunction(7) = "autoadd_1"
                menuFunction(8) = "autoadd_2"
                menuFunction(9) = "autoadd_3"
                menuItem = 9
                isFixedMenu = True
                lastMenuPos = 2
            ' isFixedMenu stays False here. After the dialog, "qrcode" falls through every prefix
            ' test, is pushed onto the history and calls doLostFocus, while the menu arrays stay
            ' unchanged.
            Case "qrcode"

                frmDialog.showQRCode()

            Case Else
                isFixedMenu = False

        End Select

        If isFixedMenu Then
            lastMenu(lastMenuPos) = func
            Return
        End If
        If Mid(func, 1, 4) = "sex_" Then
            ' sex_0, sex_1 and sex_2 come from the singer menu above, and the digit is passed as
            ' the singer_sex filter.
            menuItem = loadSinger(Mid(func, 5, 1))
        ElseIf Mid(func, 1, 7) = "singer_" Then
            menuItem = loadSong($"Select * from qty_songnew where SingerID={Mid(func, 8)} order by Word, Title", -1)
        ElseIf Mid(func, 1, 5) = "lang_" Then
            ' nowLang holds the Type_ID that the following strok_ queries filter on.
            nowLang = Mid(func, 6)
            strokeSetting()
        ElseIf Mid(func, 1, 6) = "strok_" Then
            ' strok_10 also matches Word values above 10. For example, a song with Word = 12
            ' appears only under this entry.
            If Mid(func, 7).Trim = "10" Then
                menuItem = loadSong($"Select * from qty_songnew where TypeID={nowLang} and Word>={Mid(func, 7)} order by Word, Title", -1)
            Else
                menuItem = loadSong($"Select * from qty_songnew where TypeID={nowLang} and Word={Mid(func, 7)} order by Title", -1)
            End If
        ElseIf Mid(func, 1, 8) = "ranking_" Then
            ' Mid(func, 9, 1) reads a single digit, so ranking_ and newsong_ only cover type IDs 1
            ' to 9. Ranking lists up to 200 songs, while new songs and history list up to 100.
            menuItem = loadSong($"Select  * from qty_songnew where TypeID={Mid(func, 9, 1)} order by Count desc", 200)
        ElseIf Mid(func, 1, 8) = "newsong_" Then
            menuItem = loadSong($"Select  * from qty_songnew where TypeID={Mid(func, 9, 1)} order by CreateDate desc", 100)
        ElseIf func = "history" Then
            menuItem = loadSong($"Select  * from qty_songnew where LastPlay is not NULL order by LastPlay desc", 100)
        ElseIf Mid(func, 1, 5) = "song" & vbTab Then
            Form1.addQue(func)
            Form1.doLostFocus()
            needListMenu = False
            Return
        ElseIf Mid(func, 1, 9) = "autoplay_" Then
            doAutoPlay(func)
        ElseIf Mid(func, 1, 8) = "autoadd_" Then
            doAutoAdd(func)
        End If
        ' The position is capped at 10. Once at 10, each deeper menu overwrites slot 10; for
        ' example, Min(10, 11) = 10.
        If Not isBackMenu Then
            lastMenuPos = Math.Min(10, lastMenuPos + 1)
            lastMenu(lastMenuPos) = func
        End If
        Form1.doLostFocus()
    End Sub

    ''' <summary>
    ''' Doubling single quotes keeps the text inside the quoted SQL literal, so O'Neil becomes
    ''' O''Neil. Songs match on title or singer list, and up to 200 are loaded.
    ''' </summary>
    Public Sub SearchSong(ByVal SearchStr As String)
        Dim safeStr As String = Replace(SearchStr, "'", "''")
        menuItem = loadSong($"Select  * from qty_songnew where InStr(Title, '{safeStr}') > 0 or Instr(SingerList,'{safeStr}')>0  order by Word, TypeID, Stroke, Title", 200)
    End Sub

    Public Function loadSong(ByVal sql As String, n As Integer) As Integer
        Dim rs As OleDb.OleDbDataReader

        Dim commd As OleDb.OleDbCommand
        commd = New OleDb.OleDbCommand(sql, conn)
        rs = commd.ExecuteReader()

        Dim x As Integer = 0
        ' n = -1 means no limit; otherwise at most n rows are loaded. Rows fill menu from index 1,
        ' and the count is returned; the arrays grow when the rows outnumber them.
        Do While rs.Read And (n = -1 Or x < n)
            x += 1
            ' Example: the 5001st row exceeds the upper bound of 5000, so both arrays grow to an
            ' upper bound of 10002.
            If x > UBound(menu) Then ReDim Preserve menu(2 * x), menuFunction(2 * x)
            ' The display text is SingerList, ID, Sex, Channel and Title, separated by tabs.
            ' getPlaylist reads fields 0, 1, 2 and 4 of the queue items in this order.
            menu(x) = $"{rs("SingerList").ToString()}{vbTab}{rs("ID").ToString()}{vbTab}{rs("Sex").ToString()}{vbTab}{rs("Channel").ToString()}{vbTab}{rs("Title").ToString()}"
            menuFunction(x) = $"song{vbTab}{rs("Title").ToString()}{vbTab}{rs("Path").ToString()}{vbTab}{rs("FileName").ToString()}{vbTab}{rs("Channel").ToString()}{vbTab}{rs("SingerList").ToString()}{vbTab}{rs("ID").ToString()}{vbTab}{rs("Sex").ToString()}{vbTab}{rs("SingerID").ToString()}"
        Loop
        rs.Close()
        Return x
    End Function

    ''' <summary>
    ''' Loads every singer of one sex value, ordered by stroke count, with no row limit. Each
    ''' entry's function "singer_&lt;id&gt;" leads back to loadMenu for that singer's songs.
    ''' </summary>
    Public Function loadSinger(ByVal sex As Integer) As Integer
        Dim rs As OleDb.OleDbDataReader

        Dim commd As OleDb.OleDbCommand
        commd = New OleDb.OleDbCommand($"Select * from tbl_singer where singer_sex={sex} order by singer_stroke", conn)
        rs = commd.ExecuteReader()

        Dim x As Integer = 0
        Do While rs.Read
            x += 1
            If x > UBound(menu) Then ReDim Preserve menu(2 * x), menuFunction(2 * x)
            ' The text is the stroke count, "劃", four tabs and the name.
            menu(x) = rs("singer_Stroke") & "劃" & vbTab & vbTab & vbTab & vbTab & rs("singer_name").ToString()
            menuFunction(x) = $"singer_{rs("singer_id").ToString()}"
        Loop
        rs.Close()
        Return x
    End Function

    ''' <summary>
    ''' Increments the play count and stamps the current time, using invariant culture inside # date
    ''' delimiters. These two columns drive the ranking and history menus and the Count &gt; 0
    ''' filter of auto-play.
    ''' </summary>
    Public Sub updatePlayCount(songID As String)
        Dim commd As OleDb.OleDbCommand
        commd = New OleDb.OleDbCommand($"Update Tbl_song set Song_Count=Song_Count+1, Song_lastPlay=#{Date.Now.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)}# where Song_ID='{Replace(songID, "'", "''")}'", conn)
        commd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Scans the file line by line. Section names and keys match case-insensitively, and the first
    ''' matching key in the section wins. Splitting at the first "=" only keeps later equals signs
    ''' in the value; for example, "k = a=b" returns "a=b". A missing file, section or key returns
    ''' defaultValue.
    ''' </summary>
    Public Function ReadUtf8Ini(path As String, section As String, key As String, Optional defaultValue As String = "") As String
        If Not IO.File.Exists(path) Then Return defaultValue
        Dim lines As String() = IO.File.ReadAllLines(path, System.Text.Encoding.UTF8)
        Dim currentSection As String = ""
        Dim inSection As Boolean = False
        For Each line In lines
            Dim trimmed = line.Trim()
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                currentSection = trimmed.Substring(1, trimmed.Length - 2)
                inSection = currentSection.Equals(section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso trimmed.Contains("=") Then
                Dim parts = trimmed.Split({"="c}, 2)
                If parts(0).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    Return parts(1).Trim()
                End If
            End If
        Next
        Return defaultValue
    End Function

    Public Sub writeIni(Section As String, ParamName As String, ParamVal As String)
        WritePrivateProfileString(Section, ParamName, ParamVal, iniFileName)


    End Sub
    ''' <summary>
    ''' The buffer holds 1024 characters, so longer values come back truncated. The default is
    ''' returned when the key is absent.
    ''' </summary>
    Public Function ReadIni(Section As String, ParamName As String, ParamDefault As String) As String
        Dim sTemp As New Text.StringBuilder(1024)
        GetPrivateProfileString(Section, ParamName, ParamDefault, sTemp, sTemp.Capacity, iniFileName)
        Return sTemp.ToString
    End Function
    ''' <summary>
    ''' "ERR" serves as a sentinel for a missing key. A stored value that is literally "ERR" is also
    ''' treated as missing and replaced by the default.
    ''' </summary>
    Public Function readIniString(Section As String, ParamName As String, ParamDefault As String) As String
        Dim ret As String = ""
        ret = ReadIni(Section, ParamName, "ERR")
        If ret = "ERR" Then
            ret = ParamDefault
            writeIni(Section, ParamName, ret)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' "-1" is the sentinel here, so a stored -1 is replaced by the default and rewritten. The text
    ''' is converted to Decimal implicitly, and non-numeric text raises a conversion exception.
    ''' Example: a missing Volume key returns 100 and writes "100".
    ''' </summary>
    Public Function readIniValue(Section As String, ParamName As String, ParamDefault As Decimal) As Decimal
        Dim ret As Decimal = 0
        ret = ReadIni(Section, ParamName, "-1")
        If ret = -1 Then
            ret = ParamDefault
            writeIni(Section, ParamName, ret.ToString)
        End If
        Return ret
    End Function

    Public zoomAdjValue As String = "-0.028"
    Public zoomRatio As String = "0.35"
    Public soundVolume As Decimal = 0.7
    Public videoRender As String = "gpu"
    ''' <summary>
    ''' StartAPP replaces "{appDrive}" with the drive letter, and the INI key RecordPath can
    ''' override the value.
    ''' </summary>
    Public recordPath As String = "{appDrive}\JetKTV_Record\"
    Public recordRestart As Boolean = True
    Public recordType As String = "mp3"
    Public mixMode As Boolean = False
    Public mixRatio As Decimal = 0.2
    Public logoAtRight As Boolean = True
    Public deInterlace As Boolean = False
    Public screenScale As Decimal = 1
    Public remoter As Boolean = False
    Public loadingLimit As Integer = 10
    Public nowTitle As String = ""
    Public nowTime As String = "--:-- / --:--"
    ''' <summary>
    ''' Holds the last HTML produced by getPlaylist.
    ''' </summary>
    Public playList4Web As String = ""
    Public localIp As String = ""
    ''' <summary>
    ''' Each queue item becomes one table row with id songlist_&lt;i&gt;. When the queue has fewer
    ''' than ten items, blank rows without that id pad the table to ten; for example, 3 items get 7
    ''' blank rows.
    ''' </summary>
    Public Function getPlaylist() As String
        Dim s As String = $"<table id=""tbl_playlist"" cellpadding=0 cellspacing=0>"
        Dim singer, song, sex, number As String

        Dim arr
        Dim r As Integer = 0
        ' Queue items are split by tab: field 0 is the singer, 1 the number, 2 the sex (the
        ' CSS class suffix), 4 the title. Missing fields become empty.
        For i As Integer = 0 To Form1.lstFilename.Items.Count - 1
            arr = Form1.lstFilename.Items(i).ToString.Split(vbTab)
            singer = If(arr.Length > 0, arr(0), "")
            number = If(arr.Length > 1, arr(1), "")
            sex = If(arr.Length > 2, arr(2), "")
            song = If(arr.Length > 4, arr(4), "")
            s += $"<tr id=""songlist_{i}"" class=""songlist""><td class=""rowItem"">"
            s += $"<table cellpadding=0 cellspacing=0><tr class=""rowItem""><td class=""singer{sex}"">{singer}</td><td class=""title"" rowspan=2>{song}</td></tr>"
            s += $"<tr><td class=""number"">{number}</td></tr></table>"
            s += $"</td></tr>"
            r += 1
        Next
        ' When r is 10 or more, this loop does not run, so long queues get no padding.
        For i As Integer = r + 1 To 10
            s += $"<tr><td class=""rowItem"">"
            s += $"<table cellpadding=0 cellspacing=0><tr class=""rowItem""><td >&nbsp;</td><td class=""title"" rowspan=2>&nbsp;</td></tr>"
            s += $"<tr><td class=""number"">&nbsp;</td></tr></table>"
            s += $"</td></tr>"
        Next

        s += "</table>"
        playList4Web = s
        Return s
    End Function

    ''' <summary>
    ''' StartAPP overrides this with the INI key "webport".
    ''' </summary>
    Public webServicePort As Long = 6126
    Public webPasteURL As String = ""
    ''' <summary>
    ''' This also decides whether the main menu shows its seventh entry.
    ''' </summary>
    Public webService As Boolean = True
End Module
