Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports GalaxyTRACKHostLibrary

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The two SQL Server stand-in instances that the test command starts (the program's database, and
''' the snapshot's master), and ways to reach the running program.
''' </summary>
Public Module TestSupport
    ''' <summary>
    ''' Both strings use a 5-second connect timeout so that an unreachable server fails fast, and
    ''' Enlist=false keeps connections out of any ambient transaction.
    ''' </summary>
    Public Const LocalDb As String = "Data Source=127.0.0.1,14330;User ID=galaxy;Password=galaxy;Connect Timeout=5;Enlist=false"
    ''' <summary>
    ''' The master string differs only in its port, which lets the snapshot tests swap the port to
    ''' make the master unreachable.
    ''' </summary>
    Public Const MasterDb As String = "Data Source=127.0.0.1,14331;User ID=galaxy;Password=galaxy;Connect Timeout=5;Enlist=false"

    ''' <summary>Runs SQL with the values as @p0, @p1, ...; returns the first column of the first row.</summary>
    Public Function Sql(ByVal Db As String, ByVal Text As String, ByVal ParamArray Values() As Object) As Object
        ' Each call opens and disposes its own connection, so calls share no session state.
        Using Conn As New SqlConnection(Db), Cmd As New SqlCommand(Text, Conn)
            For I As Integer = 0 To Values.Length - 1
                ' A Nothing value is sent as DBNull, because a parameter whose value is null
                ' counts as not supplied and the server rejects the command.
                Cmd.Parameters.AddWithValue("@p" & I, If(Values(I), DBNull.Value))
            Next
            Conn.Open()
            ' ExecuteScalar gives Nothing when the statement returns no rows, as with a plain
            ' INSERT or DELETE, and DBNull when the first value is NULL.
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Count(ByVal Db As String, ByVal Text As String, ByVal ParamArray Values() As Object) As Integer
        ' Convert.ToInt32 turns Nothing into 0, so a statement with no result set counts as 0.
        Return Convert.ToInt32(Sql(Db, Text, Values))
    End Function

    ''' <summary>Waits up to Seconds for the condition.</summary>
    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        ' The deadline is fixed once, so the whole wait is Seconds plus at most one sleep and one
        ' call of the condition.
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        ' The condition is checked before any sleep, so one that is already true returns at once;
        ' any exception it throws is not caught.
        While Not Condition()
            If DateTime.Now > Until Then Return False
            ' Polling every 100 ms gives about 100 checks in the default 10 seconds.
            Thread.Sleep(100)
        End While
        Return True
    End Function

    ''' <summary>A SOAP call to the data service from the given loopback address; the reply's Body.</summary>
    Public Function Soap(ByVal Action As String, Optional ByVal Args As String = "", Optional ByVal FromIp As String = "127.0.0.1") As XElement
        Dim Body As Byte() = Encoding.UTF8.GetBytes(
            "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><" & Action &
            " xmlns=""http://tempuri.org/"">" & Args & "</" & Action & "></s:Body></s:Envelope>")
        ' Binding the local end to FromIp with port 0 lets the system pick a free port while the
        ' service sees FromIp as the caller's address, which is how the tests speak as different
        ' stations.
        Using Client As New TcpClient(New IPEndPoint(IPAddress.Parse(FromIp), 0))
            Client.Connect("127.0.0.1", 8523)
            Dim Stream As NetworkStream = Client.GetStream()
            ' Connection: close makes the service end the connection after it replies, which is
            ' what lets ReadToEnd below return.
            Dim Head As Byte() = Encoding.ASCII.GetBytes(
                "POST /GalaxyTRACKData HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:8523" & vbCrLf &
                "Content-Type: text/xml; charset=utf-8" & vbCrLf & "SOAPAction: ""http://tempuri.org/IGalaxyTRACKData/" & Action & """" & vbCrLf &
                "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Stream.Write(Head, 0, Head.Length)
            Stream.Write(Body, 0, Body.Length)
            Dim Reply As String = New StreamReader(Stream, Encoding.UTF8).ReadToEnd()
            ' IndexOf skips the HTTP status line and headers; a reply with no envelope gives -1,
            ' and Substring then throws.
            Dim Xml As String = Reply.Substring(Reply.IndexOf("<s:Envelope"))
            ' Cutting after the last '>' drops anything that follows the closing envelope tag
            ' before the text is parsed.
            Return XElement.Parse(Xml.Substring(0, Xml.LastIndexOf(">") + 1))
        End Using
    End Function

    ''' <summary>The text of the first element of that local name, or Nothing.</summary>
    Public Function Field(ByVal Reply As XElement, ByVal Name As String) As String
        ' Matching on the local name ignores namespaces, so the first element with that name
        ' anywhere in the reply wins, even when there are several.
        Dim Found As XElement = Reply.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = Name)
        ' An element marked nil comes back as Nothing, the same as a missing one, while an empty
        ' element gives an empty string.
        Return If(Found Is Nothing OrElse Found.Attributes().Any(Function(a) a.Name.LocalName = "nil"), Nothing, Found.Value)
    End Function

    ''' <summary>An element in the data contracts' namespace, for SOAP arguments.</summary>
    Public Function Member(ByVal Name As String, ByVal Value As String) As String
        ' The service's data contract members are matched by namespace as well as by name, so each
        ' argument element carries the contract namespace.
        Return "<" & Name & " xmlns=""http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTRACK.AIM"">" & Value & "</" & Name & ">"
    End Function

    Public Function Offset(ByVal Name As String, ByVal Utc As String) As String
        ' A DateTimeOffset is serialized as a DateTime plus an offset in minutes; the offset is
        ' always 0 here, so the text passed in should be UTC.
        Return Member(Name, "<DateTime xmlns=""http://schemas.datacontract.org/2004/07/System"">" & Utc &
                      "</DateTime><OffsetMinutes xmlns=""http://schemas.datacontract.org/2004/07/System"">0</OffsetMinutes>")
    End Function
End Module

''' <summary>Counts the host service's callbacks.</summary>
Public Class CallbackCounter
    Implements IGalaxyTRACKHostServiceCallback
    ''' <summary>
    ''' This is a public field so that tests can read it while callbacks raise it.
    ''' </summary>
    Public Calls As Integer

    ''' <summary>
    ''' One handler serves all five callback operations, so the count rises for any of them and does
    ''' not tell which one arrived.
    ''' </summary>
    Private Sub Called(ByVal station As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationAdded,
        IGalaxyTRACKHostServiceCallback.StationConnected, IGalaxyTRACKHostServiceCallback.StationDisconnected,
        IGalaxyTRACKHostServiceCallback.StationStatusChanged, IGalaxyTRACKHostServiceCallback.StationConnectionStatusChanged
        ' Interlocked is used because callbacks can run on threads other than the test thread that
        ' reads Calls.
        Interlocked.Increment(Calls)
    End Sub

    Public Function Connect() As IGalaxyTRACKHostService
        ' The InstanceContext wraps this counter, so callbacks on the returned channel raise this
        ' object's Calls; each Connect builds a new factory with no security on the TCP binding.
        Dim Factory As New DuplexChannelFactory(Of IGalaxyTRACKHostService)(New InstanceContext(Me), New NetTcpBinding(SecurityMode.None),
                                                                          "net.tcp://127.0.0.1:8524/GalaxyTRACKHostService")
        ' The channel opens on its first call, and closing it is left to the caller, which the
        ' tests do with Abort.
        Return Factory.CreateChannel()
    End Function
End Class

''' <summary>
''' The program as a user starts it: mono-service in the foreground, with its own configuration,
''' from the test's output folder. Stations: PAINT1 (alias P1) at 127.0.0.1, HOST1 at 127.0.0.3.
''' </summary>
Public Class RunningProgram
    Implements IDisposable
    ''' <summary>
    ''' This collects the program's standard output and error, appended from the process's reader
    ''' threads under a lock on the builder itself.
    ''' </summary>
    Public ReadOnly Log As New StringBuilder
    Private ReadOnly mProcess As Process
    Private ReadOnly mLockFile As String = Path.Combine(Path.GetTempPath(), "GalaxyTRACK_Host.tests.lock")

    Public Sub New()
        ' Deleting by address first lets the inserts run again on every start without duplicates,
        ' and it also clears the NEW1 address used by the host service tests.
        Sql(LocalDb, "DELETE FROM StationConfig WHERE StationIP IN ('127.0.0.1', '127.0.0.3', '127.0.0.4')")
        Sql(LocalDb, "INSERT INTO StationConfig (Name, Description, Alias, StationIP) VALUES ('PAINT1', 'Paint line 1', 'P1', '127.0.0.1')")
        Sql(LocalDb, "INSERT INTO StationConfig (Name, Description, StationIP) VALUES ('HOST1', 'Hanger line', '127.0.0.3')")
        ' A lock file left by an earlier run is removed before mono-service is given the same
        ' path.
        File.Delete(mLockFile)
        ' The -d option makes the program run from the test's output folder, where its executable
        ' and configuration sit.
        Dim Info As New ProcessStartInfo("mono-service", "--debug -d:" & AppDomain.CurrentDomain.BaseDirectory & " -l:" & mLockFile & " GalaxyTRACK_Host.exe") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        mProcess = New Process With {.StartInfo = Info}
        ' Both streams feed the same log, so output and error lines are interleaved in the order
        ' they arrive.
        AddHandler mProcess.OutputDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        AddHandler mProcess.ErrorDataReceived, Sub(s, e) SyncLockAppend(e.Data)
        mProcess.Start()
        mProcess.BeginOutputReadLine()
        mProcess.BeginErrorReadLine()
        ' The program counts as started only once both ports accept connections; on timeout, the
        ' log so far goes into the failure message.
        Assert.True(WaitFor(Function() Listening(8523) AndAlso Listening(8524), 30), "the program did not open its endpoints: " & Text)
    End Sub

    Private Sub SyncLockAppend(ByVal Line As String)
        SyncLock Log
            ' A Nothing line, which marks the end of a stream, adds an empty line.
            Log.AppendLine(Line)
        End SyncLock
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock Log
                Return Log.ToString()
            End SyncLock
        End Get
    End Property

    Private Shared Function Listening(ByVal Port As Integer) As Boolean
        Try
            ' The connection is closed at once, since only whether it was accepted matters.
            Using Client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            ' Only a refused or failed connect counts as not listening; other exceptions
            ' propagate.
            Return False
        End Try
    End Function

    ''' <summary>SIGTERM, as the service is stopped; True when it has ended within 20 seconds.</summary>
    Public Function [Stop]() As Boolean
        If mProcess.HasExited Then Return True
        ' The kill command sends SIGTERM, as a normal service stop does, and waiting for kill to
        ' exit makes sure the signal is sent before the 20-second wait begins.
        Process.Start("kill", "-TERM " & mProcess.Id).WaitForExit()
        Return mProcess.WaitForExit(20000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' If SIGTERM does not end the program in time it is killed, so a hung program does not
        ' outlive the tests.
        If Not [Stop]() Then mProcess.Kill()
        ' The output is appended to a file in the temp folder so that it can be read after the
        ' run, and each run adds to it.
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "galaxytrack-program.log"), Text)
    End Sub
End Class

''' <summary>
''' This names the "Program" collection, so xUnit creates one RunningProgram before the first test
''' of any class in it, passes it to their constructors, and disposes it after the last test.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of RunningProgram)
End Class
