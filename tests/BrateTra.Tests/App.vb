Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Every test class shares the one running program, closed as the last test ends.</summary>
<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppCollection), IDisposable

    ''' <summary>
    ''' Closing runs on the window's own thread. Since Instance is that window, Form1_FormClosed
    ''' stops the player and the web server and closes the database.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Form1.Instance IsNot Nothing Then Ui(Sub() Form1.Instance.Close())
    End Sub
End Class

''' <summary>
''' Starts the real program once: a folder with config.ini, song.mdb made from song.sql and short
''' WAV files, and Form1 running its message loop on a thread of its own.
''' </summary>
Public Module App
    ''' <summary>
    ''' Both are set when the module is first touched, before Start writes Port into config.ini as
    ''' the web port.
    ''' </summary>
    Public Dir As String = NewDir()
    Public Port As Integer = FreePort()
    Private started As Boolean

    ''' <summary>
    ''' Port 0 lets the system pick an unused loopback port. The listener is stopped at once so the
    ''' program can bind that number itself.
    ''' </summary>
    Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Function NewDir() As String
        NewDir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(NewDir)
    End Function

    ''' <summary>A silent 8 kHz mono WAV of the given length.</summary>
    Sub WriteWav(path As String, seconds As Integer)
        ' For 30 seconds, n = 16000 × 30 = 480000 data bytes, and the RIFF size is 36 + n =
        ' 480036.
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            Dim n = 16000 * seconds
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + n) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk: size 16, PCM format 1, one channel, 8000 samples/s, 16000 bytes/s,
            ' 2-byte blocks, 16 bits. This is why n counts 16000 bytes per second.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            ' The data bytes are all zero, which is silence in 16-bit PCM.
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(n) : w.Write(New Byte(n - 1) {})
        End Using
    End Sub

    Sub MakeDb(folder As String, data As String)
        Using c As New SqliteConnection($"Data Source={folder}/song.mdb")
            c.Open()
            ' song.sql, copied next to the test assembly, creates the tables; data is appended to
            ' it and runs as the same batch.
            Call New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "song.sql")) & data, c).ExecuteNonQuery()
        End Using
    End Sub

    Function Sql(text As String) As Object
        Dim c = New SqliteCommand(text, conn.Inner)
        ' Text starting with lower-case "select" returns one value; anything else returns the
        ' changed-row count. It runs on the window's thread, on the program's own open connection.
        Return Ui(Function() If(text.StartsWith("select"), c.ExecuteScalar(), c.ExecuteNonQuery()))
    End Function

    Sub Start()
        If started Then Return
        started = True
        WriteWav(Dir & "/short.wav", 1)
        WriteWav(Dir & "/long.wav", 30)
        ' playNext keeps everything after a path's drive letter (for song 1004, ":/d/long.wav")
        ' and puts songFixPath before it. When that prefix is Dir & "/x", this folder named "x:"
        ' gives the song a real file.
        IO.Directory.CreateDirectory(Dir & "/x:/d")
        IO.File.Copy(Dir & "/long.wav", Dir & "/x:/d/long.wav")
        ' Song 2002 names missing.wav, which is never written.
        MakeDb(Dir, $"INSERT INTO Tbl_Singer VALUES (1,'王菲',0,4),(2,'周杰倫',1,8),(3,'五月天',2,4),(4,'張惠妹',0,11);
            INSERT INTO Tbl_Song VALUES ('1001',2,'紅豆',1,100,1,1,'王菲','{Dir}/','long.wav',3,'2024/01/02 10:00:00',9,''),
            ('1002',2,'晴天',1,100,2,2,'周杰倫','{Dir}/','short.wav',5,'2024/03/02 10:00:00',12,''),
            ('1004',3,'磁碟歌',1,100,1,4,'張惠妹','C:/d/','long.wav',0,'2023/01/01 10:00:00',9,''),
            ('2001',5,'愛拼才會贏',2,100,1,3,'五月天','{Dir}/','long.wav',1,'2024/02/02 10:00:00',9,''),
            ('2002',4,'不存在歌',2,100,1,4,'張惠妹','{Dir}/','missing.wav',0,'2022/02/02 10:00:00',9,'');")
        ' An mpv video output of "null" draws nothing, so no video window is needed.
        IO.File.WriteAllText(Dir & "/config.ini", $"[Settings]{vbLf}playScreen=0{vbLf}SongPath={Dir}/x{vbLf}[Adjustment]{vbLf}videoRender=null{vbLf}webport={Port}{vbLf}[SoundEffects]{vbLf}soundButton_1=開場{vbLf}")
        ' From here on, relative file names resolve against the new folder.
        Environment.CurrentDirectory = Dir
        Environment.SetEnvironmentVariable("NETSH_STATE", Dir & "/netsh.state")
        ' Form1 is created by the My.Forms default instance on this thread, the one that pumps its
        ' messages. Being a background thread, it does not keep the test host alive.
        Dim ui As New Thread(Sub() Application.Run(Global.BrateTra.My.MyProject.Forms.Form1)) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Form1_Load sets Instance only at its end, so this waits up to 30 seconds for the whole
        ' start-up.
        WaitFor(Function() Form1.Instance IsNot Nothing, 30)
    End Sub

    ''' <summary>
    ''' Controls may only be touched on the thread that made them. Every helper goes through here,
    ''' so whichever test runs first starts the program.
    ''' </summary>
    Function Ui(Of T)(fn As Func(Of T)) As T
        Start()
        Return CType(Form1.Instance.Invoke(fn), T)
    End Function

    Sub Ui(action As Action)
        Ui(Function()
               action()
               Return 0
           End Function)
    End Sub

    ''' <summary>The main window; a Form1 test begins at the main menu with nothing queued or playing.</summary>
    Function Fresh() As Form1
        ' autoPlayMode is turned off before cutSong. With it off and the queue emptied first,
        ' playNext finds nothing to load and stops playing.
        Ui(Sub()
               autoPlayMode = False
               Form1.Instance.lstFilename.Items.Clear()
               Form1.Instance.cutSong()
               Form1.Instance.goHome()
           End Sub)
        Return Form1.Instance
    End Function

    Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until = Now.AddSeconds(seconds)
        Do Until Now > until
            ' Once the window exists, cond runs on its thread. Before that, it runs on the
            ' caller's thread.
            If If(started AndAlso Form1.Instance IsNot Nothing, Form1.Instance.Invoke(cond), cond()) Then Return True
            Thread.Sleep(100)
        Loop
        Return False
    End Function

    ''' <summary>Presses the keys one after another on the main window.</summary>
    Sub Press(ParamArray k() As Keys)
        ' All keys go in one Invoke, so no timer tick or other window event runs between them.
        Ui(Sub() Array.ForEach(k, Sub(x) Form1.Instance.keyCheck(x)))
    End Sub

    ''' <summary>
    ''' The first tab field is the title in song lists, because listMenu puts the title first.
    ''' </summary>
    Function Rows() As String()
        Return Ui(Function() Form1.Instance.lstMenu.Items.Cast(Of Object).Select(Function(x) x.ToString.Split(vbTab)(0)).ToArray())
    End Function

    Function Queue() As String()
        ' Queue rows are singers, ID, sex, channel, title, so field 4 is the title, or the address
        ' for a pasted one.
        Return Ui(Function() Form1.Instance.lstFilename.Items.Cast(Of Object).Select(Function(x) x.ToString.Split(vbTab)(4)).ToArray())
    End Function

    Public Shown As String

    ''' <summary>Answers the next frmDialog from a timer on the window's thread, as a user would, and keeps its text in Shown.</summary>
    Sub Answer(ok As Boolean, Optional text As String = "")
        ' Call this on the window's thread before the key that opens the dialog. The WinForms
        ' timer ticks inside the dialog's modal loop. Each call stops its own timer at the first
        ' dialog it finds, so each answers one dialog.
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim d = Application.OpenForms.OfType(Of frmDialog).FirstOrDefault()
                               If d Is Nothing Then Return
                               t.Stop()
                               Shown = d.labTitle.Text & d.labURL.Text
                               d.txtSearch.Text = text
                               If ok Then d.btnOK.PerformClick() Else d.btnCancel.PerformClick()
                           End Sub
        t.Start()
    End Sub

    Function Web(f As String) As String
        Start()
        ' UTF-8 decoding keeps the Chinese titles in the reply intact.
        Using c As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Return c.DownloadString($"http://127.0.0.1:{Port}/dofunc?f={Uri.EscapeDataString(f)}")
        End Using
    End Function
End Module
