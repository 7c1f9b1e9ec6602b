' Stand-in for SQL Server, for the SQL and SAGE500 exports. It listens on 127.0.0.1 and speaks as
' much of TDS 7.4 as Mono's SqlClient needs (see TdsSession.vb); the statements run on SQLite
' (Mono.Data.Sqlite) in the database file named on the command line. A new database file gets the
' tables of the T-SQL schema files given after it.
'
' Usage: mono SqlServer.exe PORT DATABASE_FILE [SCHEMA.sql ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Private lastSpid As Integer = 50

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: mono SqlServer.exe PORT DATABASE_FILE [SCHEMA.sql ...]")
            Return 2
        End If
        Dim connectionString As String = "Data Source=" & args(1) & ";Default Timeout=30"
        If Not File.Exists(args(1)) Then
            Using db As New SqliteConnection(connectionString)
                db.Open()
                For Each schema As String In args.Skip(2)
                    Using create As New SqliteCommand(TdsSession.Rewrite(File.ReadAllText(schema), 0), db)
                        create.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", database " & args(1))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), connectionString, Interlocked.Increment(lastSpid))
            Call New Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        Loop
    End Function
End Module
