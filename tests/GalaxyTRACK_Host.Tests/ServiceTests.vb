Imports System.ServiceModel

''' <summary>J1: the service starts both endpoints and its managers, and stops them on SIGTERM.</summary>
Public Class ServiceTests
    <Fact>
    Public Sub StartsBothEndpointsAndStopsEveryManagerOnSigterm()
        Using Program As New RunningProgram()
            Assert.Equal("3.0.1.0", Field(Soap("GetVersion"), "GetVersionResult"))
            Dim Client = New CallbackCounter().Connect()
            Assert.Equal("3.0.1.0", Client.GetVersion())
            ' The station manager has loaded the stations from the database.
            Assert.True(WaitFor(Function() Client.GetAllStations().Any(Function(s) s.StnConfig.Name = "PAINT1")))
            CType(Client, ICommunicationObject).Abort()

            Assert.True(Program.Stop(), "the service did not stop within 20 seconds")
            Assert.Contains("[StationManager] stopped", Program.Text)
            Assert.Contains("[Database Purge Manager] stopped", Program.Text)
        End Using
    End Sub
End Class
