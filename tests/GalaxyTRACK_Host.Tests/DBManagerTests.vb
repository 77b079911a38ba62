Imports System.IO
Imports GalaxyTRACK_Host
Imports GalaxyTRACKHostLibrary
Imports RenleTro.GalaxyTRACK.AIM

''' <summary>J11, J12, J13: DBManager with the connection string the service gives it.</summary>
Public Class DBManagerTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so this runs before every test and restores the
    ''' connection string that FailedInsertWritesTheDebugLine replaces with a failing one.
    ''' </summary>
    Public Sub New()
        RenleTro.Data.SqlConnectionManager.DefaultConnectionString = LocalDb
    End Sub

    <Fact>
    Public Sub StationRecordsAreAddedUpdatedListedAndDeleted()
        Dim Db As New DBManager()
        ' Removes any J11 left by an earlier run, so the first AddStation starts with no such row;
        ' this call's result is not checked.
        Db.DeleteStation("J11")
        Dim Stn As New StationConfig With {.Name = "J11", .Description = "Oven", .StationAlias = "OV", .Constants = "K1"}
        Assert.True(Db.AddStation(Stn, 1))
        Assert.Equal("K1", Sql(LocalDb, "SELECT Constants FROM StationConfig WHERE Name = 'J11'").ToString())
        ' A second add under the same name must fail, even with a different second argument.
        Assert.False(Db.AddStation(Stn, 2))
        Stn.Description = "Oven 2"
        Stn.Constants = "K2"
        Assert.True(Db.UpdateStation(Stn))
        Assert.False(Db.UpdateStation(New StationConfig With {.Name = "NoSuchStation"}))
        ' StationIP is written straight into the table, and the listing must return it as
        ' ReaderIPAdrs.
        Sql(LocalDb, "UPDATE StationConfig SET StationIP = '10.1.2.3' WHERE Name = 'J11'")

        Dim Listed = Db.GetStationList().Single(Function(s) s.Name = "J11")
        Assert.Equal("Oven 2", Listed.Description)
        Assert.Equal("OV", Listed.StationAlias)
        Assert.Equal("K2", Listed.Constants)
        Assert.Equal("10.1.2.3", Listed.ReaderIPAdrs)

        Assert.True(Db.DeleteStation("J11"))
        Assert.False(Db.DeleteStation("J11"))
        Assert.DoesNotContain(Db.GetStationList(), Function(s) s.Name = "J11")
    End Sub

    <Fact>
    Public Sub EventIsLogged()
        Assert.True(New DBManager().LogEvent(DateTime.Now, "Info", "J12 event"))
        Assert.Equal("Info", Sql(LocalDb, "SELECT Level FROM Galaxy_TRACK_Event_Log WHERE Message = 'J12 event'"))
    End Sub

    <Fact>
    Public Sub CapturedObservationsAreQueuedReadInOrderAndMarkedSent()
        Dim Db As New DBManager()
        ' Marks every row that is still unsent as sent, so earlier rows don't add to the expected
        ' count of 3.
        Sql(LocalDb, "UPDATE Galaxy_TRACK_Event_Log SET DateTimeSent = @p0 WHERE DateTimeSent IS NULL", DateTime.Now)
        Dim Data As New TagTransactionData With {.RouteId = "R7", .EventTime = DateTime.Now, .TranCode = 5}
        Assert.True(Db.InsertTagObservation(New TagObservation With {.RdgId = "A1", .StationName = "P1", .TagData = Data, .ChkSum = True, .Timestamp = DateTimeOffset.Now}))
        ' This observation has no TagData, yet it must still be stored and queued.
        Assert.True(Db.InsertTagObservation(New TagObservation With {.RdgId = "A2", .StationName = "P1", .Timestamp = DateTimeOffset.Now}))
        Assert.True(Db.InsertTagObservation(New TagObservation With {.RdgId = "A3", .StationName = "P1", .TagData = Data, .Antenna = 2}))
        Assert.Equal(3, Db.GetUnPostedTagObservationCount())

        Dim Unposted As List(Of TagObservation) = Nothing
        ' A limit of 2 must return only 2 of the 3 unsent rows.
        Assert.True(Db.GetUnpostedTagObservations(2, Unposted))
        Assert.Equal(2, Unposted.Count)

        ' Each call must give the oldest unsent row. Marking it sent lets the next call reach the
        ' following one, so the order A1, A2, A3 is checked.
        For Each Expected In {"A1", "A2", "A3"}
            Dim Obs As TagObservation = Nothing
            Assert.True(Db.GetNextUnpostedTagObservation(Obs))
            Assert.Equal(Expected, Obs.RdgId)
            Assert.Equal("P1", Obs.StationName)
            Assert.True(Db.UpdateTagObservationPostDate(Obs.RecordId))
        Next
        Assert.Equal(0, Db.GetUnPostedTagObservationCount())
        Assert.True(CBool(Sql(LocalDb, "SELECT ChkSum FROM Galaxy_TRACK_Event_Log WHERE RdgId = 'A1' AND RouteId = 'R7'")))
    End Sub

    <Fact>
    Public Sub FailedInsertWritesTheDebugLine()
        ' The debug log sits in a Debug folder beside the assembly, one file per day named by
        ' date. Its line count is taken before and after the insert.
        Dim DebugFile As String = Path.Combine(Path.GetDirectoryName(GetType(DBManager).Assembly.Location), "Debug", "_" & DateTime.Now.ToString("yyyyMMdd") & ".log")
        Dim Before As Integer = If(File.Exists(DebugFile), File.ReadAllLines(DebugFile).Length, 0)
        ' Points the connection at another port so that the insert fails.
        RenleTro.Data.SqlConnectionManager.DefaultConnectionString = LocalDb.Replace("14330", "14339")
        Assert.False(New DBManager().InsertTagObservation(New TagObservation With {.RdgId = "X"}))
        Assert.Equal(Before + 1, File.ReadAllLines(DebugFile).Length)
    End Sub
End Class
