' SQL Server stand-in for PriceUpdate: the server process that stands in for the suite's SQL Server.
' It listens on 127.0.0.1, speaks TDS 7.4 to System.Data.SqlClient and keeps each database
' in a SQLite file under data\ beside the exe, made from RPOS7.sql on first use.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module Program
    Public LoginUser As String = "sa"
    Public LoginPassword As String = "pwd"
    Public ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly CreateLock As New Object

    Public Function Main(args As String()) As Integer
        ' The default port is 14330 rather than SQL Server's 1433, and the listener accepts
        ' connections only on the loopback address.
        Dim port As Integer = 14330
        Dim s As String = ConfigurationManager.AppSettings("Port")
        If Not String.IsNullOrEmpty(s) Then port = CInt(s)
        If args.Length > 0 Then port = CInt(args(0))
        s = ConfigurationManager.AppSettings("User")
        If s IsNot Nothing Then LoginUser = s
        s = ConfigurationManager.AppSettings("Password")
        If s IsNot Nothing Then LoginPassword = s
        Directory.CreateDirectory(Path.Combine(BaseDir, "data"))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ''' <summary>The SQLite file of a database, made from RPOS7.sql when it does not exist yet.</summary>
    Public Function DatabaseFile(name As String) As String
        If String.IsNullOrEmpty(name) Then name = "master"
        If Not Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z0-9_.\-]{1,100}$") OrElse name.StartsWith(".") Then Return Nothing
        Dim file As String = Path.Combine(BaseDir, "data", name.ToLowerInvariant() & ".db")
        SyncLock CreateLock
            ' When a database name has no file yet, a new database is built from RPOS7.sql, where
            ' SQL Server would refuse the login with error 4060.
            If Not IO.File.Exists(file) Then
                Dim tmp As String = file & ".new"
                If IO.File.Exists(tmp) Then IO.File.Delete(tmp)
                Using con As New SqliteConnection("Data Source=" & tmp)
                    con.Open()
                    Using cmd As New SqliteCommand("PRAGMA journal_mode=WAL", con)
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = IO.File.ReadAllText(Path.Combine(BaseDir, "RPOS7.sql"))
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim eng As New SqlEngine(con)
                    eng.Execute("exec SP_PriceUpdate 0")
                End Using
                IO.File.Move(tmp, file)
            End If
        End SyncLock
        Return file
    End Function

    Public Function OpenDatabase(file As String) As SqliteConnection
        Dim con As New SqliteConnection("Data Source=" & file)
        con.Open()
        Using cmd As New SqliteCommand("PRAGMA busy_timeout=30000", con)
            cmd.ExecuteNonQuery()
        End Using
        Return con
    End Function
End Module
