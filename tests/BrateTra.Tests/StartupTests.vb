''' <summary>
''' Checks startup work: first-run ini defaults, the record-type fallback, a one-time database
''' upgrade, and the language menu order. Tests that move the working folder or the database restore
''' both in Finally and reopen them, so later tests in the collection still find the app's files.
''' </summary>
<Collection("App")>
Public Class StartupTests

    <Fact>
    Public Sub StartAppOnEmptyFolderWritesDefaultsAndRecordTypeFallsBack()
        Ui(Sub()
               Environment.CurrentDirectory = NewDir()
               Try
                   ' Starting in an empty folder must create config.ini with every default listed
                   ' below.
                   StartAPP()
                   Dim ini = IO.File.ReadAllText("config.ini")
                   For Each kv In {"[Settings]", "volume=100", "Topmost=No", "RecordType=mp3", "[Adjustment]", "zoomRatio=0.35", "webWervice=Yes", $"webport={Port}"}
                       Assert.Contains(kv, ini)
                   Next
                   ' Each pair is written value:expected value. The mp3 and wav names are kept
                   ' regardless of case, and any other name falls back to mp3.
                   For Each t In {"MP3:mp3", "ogg:mp3", "wav:wav"}
                       writeIni("Settings", "RecordType", t.Split(":")(0))
                       StartAPP()
                       Assert.Equal(t.Split(":")(1), recordType)
                   Next
               Finally
                   ' Switching back and restarting leaves the shared configuration as the other
                   ' tests expect.
                   Environment.CurrentDirectory = Dir
                   StartAPP()
               End Try
           End Sub)
    End Sub

    <Fact>
    Public Sub DbOpenUpgradesTheOldLayoutOnce()
        Dim folder = NewDir()
        MakeDb(folder, "")
        Ui(Sub()
               Dim saved = songDB
               dbClose()
               songDB = folder & "\"
               Try
                   ' Opening twice checks that the upgrade is not applied again and does not fail
                   ' on a table that is already upgraded.
                   For i As Integer = 1 To 2
                       dbOpen()
                       ' The upgraded song table has 15 columns, and the new query must give no
                       ' LastPlay values.
                       Assert.Equal(15, New Mono.Data.Sqlite.SqliteCommand("Select * From tbl_Song", conn.Inner).ExecuteReader().FieldCount)
                       Assert.Equal(0L, New Mono.Data.Sqlite.SqliteCommand("Select count(LastPlay) From qty_SongNew", conn.Inner).ExecuteScalar())
                       dbClose()
                   Next
               Finally
                   songDB = saved
                   dbOpen()
               End Try
           End Sub)
    End Sub

    <Fact>
    Public Sub LanguageSettingFillsLangMenuInTypeOrder()
        Ui(Sub() languageSetting())
        ' Four language entries fill the menu after its first slot, in language-type order.
        Assert.Equal(4, langItem)
        Assert.Equal({"國　語", "台　語", "粵　語", "英　語"}, langMenu.Skip(1).Take(4))
    End Sub
End Class
