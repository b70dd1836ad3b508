''' <summary>
''' Drives the running program through keyCheck as a user at the keyboard would, and checks the menu
''' rows, the queue and the playing title it leaves behind. Each test starts from Fresh, and all
''' tests share one window and one database. Tests that depend on play counts set those rows first,
''' and songs added by a test are removed again. A dialog is answered by an Answer queued before the
''' key that opens it, inside the same Ui call.
''' </summary>
<Collection("App")>
Public Class MenuTests

    <Fact>
    Public Sub LanguageMenuLeadsToSongsThatEnterQueues()
        Dim f = Fresh()
        Press(Keys.Enter)
        Assert.Equal({"國　語", "台　語", "粵　語", "英　語"}, Rows())
        Press(Keys.Enter)
        Assert.Equal(10, Rows().Length)
        Press(Keys.Down, Keys.Enter)
        Assert.Equal({"晴天", "紅豆"}, Rows())
        Ui(Sub()
               ' Run in one Ui call so no timer tick plays on. The first Enter queues the first
               ' row; since nothing plays, enqueue starts it at once. The second Enter queues the
               ' next row, which waits in the queue.
               Array.ForEach({Keys.Enter, Keys.Down, Keys.Enter}, AddressOf f.keyCheck)
               Assert.Equal("晴天", nowTitle)
               Assert.Equal($"王菲{vbTab}1001{vbTab}0{vbTab}1{vbTab}紅豆", f.lstFilename.Items(0))
               ' A queued song leaves the selection on the row that was chosen.
               Assert.Equal(1, f.lstMenu.SelectedIndex)
               Assert.Contains("紅豆", playList4Web)
           End Sub)
    End Sub

    <Fact>
    Public Sub SingerMenuListsSingersByStrokeThenTheirSongs()
        Fresh()
        Press(Keys.Down, Keys.Enter)
        Assert.Equal({"女　歌　手", "男　歌　手", "團　體"}, Rows())
        Press(Keys.Enter)
        Assert.Equal({"王菲", "張惠妹"}, Rows())
        Assert.Equal("4劃", Ui(Function() Form1.Instance.lstMenu.Items(0).ToString.Split(vbTab)(1)))
        Press(Keys.Down, Keys.Enter)
        Assert.Equal({"磁碟歌", "不存在歌"}, Rows())
    End Sub

    <Fact>
    Public Sub RankingNewSongsAndHistoryAreOrdered()
        Fresh()
        ' Every song starts at count 1 with no last play. Song 1004 alone gets count 9, and 2001
        ' gets a later last play than 1001.
        Sql("update Tbl_Song set Song_Count=1, Song_LastPlay=NULL; update Tbl_Song set Song_Count=9 where Song_ID='1004';
             update Tbl_Song set Song_LastPlay='2030/01/01 10:00:00' where Song_ID='2001'; update Tbl_Song set Song_LastPlay='2029/01/01 10:00:00' where Song_ID='1001'")
        Press(Keys.Down, Keys.Down, Keys.Enter, Keys.Enter)
        Assert.Equal("磁碟歌", Rows()(0))
        Press(Keys.Home, Keys.Down, Keys.Down, Keys.Down, Keys.Enter, Keys.Enter)
        ' The new-song menu is ordered by the date column given at insert, newest first.
        Assert.Equal({"晴天", "紅豆", "磁碟歌"}, Rows())
        Press(Keys.Home, Keys.PageDown, Keys.Up, Keys.Enter)
        Assert.Equal({"愛拼才會贏", "紅豆"}, Rows())
    End Sub

    <Fact>
    Public Sub SearchFindsTitlesAndSingersAndBackReturns()
        Fresh()
        Press(Keys.Down)
        Ui(Sub()
               ' A singer's name finds that singer's song.
               Answer(True, "王")
               Form1.Instance.keyCheck(Keys.F1)
           End Sub)
        Assert.Equal({"紅豆"}, Rows())
        Ui(Sub()
               Answer(True, "拼")
               Form1.Instance.keyCheck(Keys.F1)
               ' A search of spaces leaves the previous results in place. The second search
               ' replaced the first one's level instead of adding another.
               Answer(True, "  ")
               Form1.Instance.keyCheck(Keys.F1)
           End Sub)
        Assert.Equal({"愛拼才會贏"}, Rows())
        Press(Keys.Back)
        ' So one Back reaches the main menu, with row 1 selected again from the Down pressed
        ' before the first search.
        Assert.Equal(7, Rows().Length)
        Assert.Equal(1, Ui(Function() Form1.Instance.lstMenu.SelectedIndex))
    End Sub

    <Fact>
    Public Sub RandomAddQueuesPlayedSongsOfTheLanguage()
        Dim f = Fresh()
        ' Only songs 1001, 1004 and 2001 count as played.
        Sql("update Tbl_Song set Song_Count=0; update Tbl_Song set Song_Count=2 where Song_ID in ('1001','1004','2001')")
        Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter)
        Assert.Equal(9, Rows().Length)
        Press(Keys.PageDown, Keys.Up, Keys.Up, Keys.Enter)
        ' One of the queued songs starts at once, so the playing title is added back before the
        ' titles are compared.
        Dim played = Queue().Concat({songTitle}).OrderBy(Function(x) x, StringComparer.Ordinal)
        Assert.Equal({"磁碟歌", "紅豆"}, played)
    End Sub

    <Fact>
    Public Sub BackAndHomeRestoreTheSelectionAtEveryDepth()
        Dim f = Fresh()
        ' Back at the top level changes nothing, since lastMenuPos is 1.
        Press(Keys.Back)
        Assert.Equal(7, Rows().Length)
        Press(Keys.Down, Keys.Enter, Keys.Enter, Keys.Down, Keys.Enter)
        Assert.Equal({"磁碟歌", "不存在歌"}, Rows())
        Press(Keys.Escape)
        Assert.Equal({"王菲", "張惠妹"}, Rows())
        Assert.Equal(1, Ui(Function() f.lstMenu.SelectedIndex))
        Press(Keys.Escape)
        Assert.Equal({"女　歌　手", "男　歌　手", "團　體"}, Rows())
        Press(Keys.Escape, Keys.Escape)
        Assert.Equal(7, Rows().Length)
        Assert.Equal(1, Ui(Function() f.lstMenu.SelectedIndex))
        Press(Keys.Enter, Keys.Enter, Keys.Home)
        Assert.Equal(7, Rows().Length)
    End Sub

    <Fact>
    Public Sub ListsOfMoreThan5000SongsAreWhole()
        Fresh()
        ' Adds 5001 songs named e1 to e5001.
        Sql("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 5001)
             INSERT INTO Tbl_Song SELECT 'e' || i, 1, 'e' || i, 4, 100, 1, 3, '五月天', '', 'e.wav', 0, '2020/01/01 00:00:00', 1, '', NULL FROM n")
        Try
            Press(Keys.Enter, Keys.Down, Keys.Down, Keys.Down, Keys.Enter, Keys.Enter)
            Assert.Equal(5001, Rows().Length)
            ' The web service's stroke menu lists the last of them too.
            Assert.Contains("getMenu('song_e5001')", Web("menu_stroke_1,4"))
        Finally
            ' Finally runs even when an assertion fails, so the extra rows never reach the other
            ' tests.
            Sql("delete from Tbl_Song where Song_Type=4")
        End Try
    End Sub

    <Fact>
    Public Sub ClearAndShuffleAskFirst()
        Dim f = Fresh()
        Ui(Sub()
               For Each id In {"1001", "1002", "2001", "1004"}
                   ' The first song starts playing and leaves the queue, so three titles remain.
                   f.addQueByID(id)
               Next
           End Sub)
        Dim before = Queue()
        Ui(Sub()
               Answer(False)
               f.keyCheck(Keys.F3)
               Assert.Contains("清空", Shown)
               Answer(False)
               f.keyCheck(Keys.F2)
           End Sub)
        Assert.Equal(before, Queue())
        Ui(Sub()
               Answer(True)
               f.keyCheck(Keys.F2)
           End Sub)
        ' Shuffling keeps the same titles, in any order.
        Assert.Equal(before.OrderBy(Function(x) x), Queue().OrderBy(Function(x) x))
        Ui(Sub()
               Answer(True)
               f.keyCheck(Keys.F3)
           End Sub)
        Assert.Empty(Queue())
        ' getPlaylist refreshed playList4Web when the queue was cleared.
        Assert.DoesNotContain("晴天", playList4Web)
    End Sub
End Class
