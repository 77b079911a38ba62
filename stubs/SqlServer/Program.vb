' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1, speaks TDS 7.4 as Mono's
' SqlClient needs it (no TLS, MARS declined) and hands the SQL to one SQLite database per instance.
' Usage: SqlServerStandIn <port> <schema.sql> [more.sql ...]   (the files are run in order, split at GO)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    Friend DbPath As String
    ''' <summary>Stored procedures by name: the SQL of their bodies.</summary>
    Friend ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> [script.sql ...]")
            Return 2
        End If
        Dim Port As Integer = Integer.Parse(args(0))
        DbPath = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Port & ".db")
        For Each Leftover In {DbPath, DbPath & "-wal", DbPath & "-shm"}
            If File.Exists(Leftover) Then File.Delete(Leftover)
        Next

        Dim Loader As New Session(Nothing)
        Loader.Run("PRAGMA journal_mode=WAL")
        For Each Script In args.Skip(1)
            For Each Batch In Regex.Split(File.ReadAllText(Script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If Batch.Trim() = "" Then Continue For
                Dim Failure As String = Loader.Run(Batch)
                If Failure IsNot Nothing Then
                    Console.Error.WriteLine("{0}: {1}", Script, Failure)
                    Return 1
                End If
            Next
        Next

        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Client.NoDelay = True
            Dim Ses As New Session(Client.GetStream())
            Try
                Ses.Serve()
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            Finally
                Ses.Dispose()
            End Try
        End Using
    End Sub

End Module
