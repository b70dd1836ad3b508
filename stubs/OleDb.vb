' Stand-in for the Access engine (System.Data.OleDb with the ACE provider), which Mono does not
' implement. Declared in the same namespace, these classes take precedence over System.Data's and
' hand the work on to SQLite through Mono.Data.Sqlite. Only the members the program calls are here.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String = ""
        Friend Inner As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(RndFunction))
            SqliteFunction.RegisterFunction(GetType(TimerFunction))
        End Sub

        ''' <summary>Opens the file named by Data Source; like Access, a missing file is an error.</summary>
        Public Sub Open()
            Dim source = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            source = source.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(source) Then Throw New IO.FileNotFoundException("Could not find file.", source)
            Inner = New SqliteConnection($"Data Source={source}")
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner?.Close()
            Inner = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            Me.Inner = inner
        End Sub

        ''' <summary>OleDb parameters are positional (?), so the name is not used.</summary>
        Public Sub AddWithValue(name As String, value As Object)
            Inner.Add(New SqliteParameter With {.Value = value})
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String = ""
        Public Property Connection As OleDbConnection
        Private ReadOnly inner As New SqliteCommand
        Public ReadOnly Property Parameters As New OleDbParameterCollection(inner.Parameters)

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ''' <summary>Access date literals #yyyy/MM/dd HH:mm:ss# become quoted text for SQLite.</summary>
        Private Function Prepare() As SqliteCommand
            inner.Connection = Connection.Inner
            inner.CommandText = Regex.Replace(CommandText, "#(\d{4}/\d{2}/\d{2}[ \d:]*)#", "'$1'")
            Return inner
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepare().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly inner As SqliteDataReader

        Friend Sub New(inner As SqliteDataReader)
            Me.inner = inner
        End Sub

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Public Sub Close() Implements IDisposable.Dispose
            inner.Close()
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return inner.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return inner(name)
            End Get
        End Property
    End Class

    ''' <summary>Access's Rnd(x): a negative x gives the same number for the same x.</summary>
    <SqliteFunction(Name:="Rnd", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class RndFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            Return CDbl(Rnd(CSng(args(0))))
        End Function
    End Class

    ''' <summary>Access's Timer(): seconds since midnight.</summary>
    <SqliteFunction(Name:="Timer", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class TimerFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            Return DateAndTime.Timer
        End Function
    End Class
End Namespace
