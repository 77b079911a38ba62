Imports System.ServiceModel
Imports GalaxyTRACKHostLibrary

''' <summary>Stations to the station manager and on to the host clients: J4, J5, J8.</summary>
<Collection("Program")>
Public Class HostServiceTests
    ''' <summary>
    ''' The fixture registers this loopback address as station HOST1, and Soap binds its socket to
    ''' it, so calls sent with it reach the host as coming from that station.
    ''' </summary>
    Private Const HostStation As String = "127.0.0.3"

    ''' <summary>
    ''' xUnit passes in the collection's shared RunningProgram, so the program is running before any
    ''' test here starts, even though the constructor keeps nothing.
    ''' </summary>
    Public Sub New(ByVal Program As RunningProgram)
    End Sub

    Private Shared Function Station(ByVal Client As IGalaxyTRACKHostService, ByVal Name As String) As StationInfo
        ' SingleOrDefault gives Nothing when no station has that name, which the waits below rely
        ' on, and throws if two stations share the name.
        Return Client.GetAllStations().SingleOrDefault(Function(s) s.StnConfig.Name = Name)
    End Function

    <Fact>
    Public Sub LogOnStatusAndLogOffReachTheRegisteredClient()
        Dim Counter As New CallbackCounter()
        Dim Client = Counter.Connect()
        Try
            ' The client registers before the log-on so that the status changes below are sent to
            ' it.
            Client.RegisterForStationStatus()
            Assert.Equal("false", Field(Soap("StationLogOn", "", HostStation), "IsError"))
            Soap("SetStationStatus", "<UpTime>PT1H</UpTime><IsEnabled>true</IsEnabled><IsRunning>false</IsRunning><ReaderOnLine>true</ReaderOnLine>", HostStation)
            Assert.True(WaitFor(Function() Counter.Calls > 0), "no callback for the status report")
            Dim Status = Station(Client, "HOST1").StnStatus
            Assert.True(Status.IsOnLine AndAlso Status.IsEnabled AndAlso Status.ReaderIsOnLine AndAlso Not Status.IsRunning)

            ' The count is taken before each step, so the wait after it passes only on a callback
            ' caused by that step and not by an earlier one.
            Dim Calls = Counter.Calls
            Soap("StationLogOff", "", HostStation)
            Assert.True(WaitFor(Function() Counter.Calls > Calls), "no callback for the log-off")
            Assert.False(Station(Client, "HOST1").StnStatus.IsOnLine)

            Calls = Counter.Calls
            Soap("StationLogOn", "", HostStation)
            Assert.True(WaitFor(Function() Counter.Calls > Calls), "no callback for the second log-on")
            Assert.True(Station(Client, "HOST1").StnStatus.IsOnLine)
        Finally
            ' Abort drops the channel at once without a close exchange, so a failed assertion does
            ' not leave the test waiting on the service.
            CType(Client, ICommunicationObject).Abort()
        End Try
    End Sub

    <Fact>
    Public Sub AGoneClientDoesNotStopTheCallbacksToTheOthers()
        Dim Gone = New CallbackCounter().Connect()
        ' This client registers and then goes away without unregistering, leaving the host with a
        ' callback to a dead channel.
        Gone.RegisterForStationStatus()
        CType(Gone, ICommunicationObject).Abort()
        Dim Counter As New CallbackCounter()
        Dim Client = Counter.Connect()
        Try
            Client.RegisterForStationStatus()
            ' Three log actions give the host several reasons to call the gone client first; the
            ' surviving client must still get at least one callback.
            For Each Action In {"StationLogOn", "StationLogOff", "StationLogOn"}
                Soap(Action, "", HostStation)
            Next
            Assert.True(WaitFor(Function() Counter.Calls > 0), "no callback after a gone client's")
        Finally
            CType(Client, ICommunicationObject).Abort()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateStationListReloadsAddedChangedAndRemovedStations()
        Dim Client = New CallbackCounter().Connect()
        Try
            Assert.Equal("P1", Station(Client, "PAINT1").StnConfig.StationAlias)
            Sql(LocalDb, "INSERT INTO StationConfig (Name, Description, StationIP) VALUES ('NEW1', 'Added', '127.0.0.4')")
            Sql(LocalDb, "UPDATE StationConfig SET Description = 'Hanger line 2' WHERE Name = 'HOST1'")
            ' The insert and the update both come before a single reload, so one UpdateStationList
            ' must pick up both an added row and a changed one.
            Client.UpdateStationList()
            Assert.True(WaitFor(Function() Station(Client, "NEW1") IsNot Nothing))
            ' This is checked as soon as NEW1 appears, so the reload must apply a changed station
            ' no later than an added one.
            Assert.Equal("Hanger line 2", Station(Client, "HOST1").StnConfig.Description)

            Sql(LocalDb, "DELETE FROM StationConfig WHERE Name = 'NEW1'")
            Client.UpdateStationList()
            ' After the delete, the reload must drop the station, so Station returns Nothing.
            Assert.True(WaitFor(Function() Station(Client, "NEW1") Is Nothing))
        Finally
            CType(Client, ICommunicationObject).Abort()
        End Try
    End Sub
End Class
