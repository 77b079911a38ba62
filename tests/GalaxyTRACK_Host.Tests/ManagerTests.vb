Imports System.Data.SqlClient
Imports GalaxyTRACK_Host

''' <summary>J9: the database purge.</summary>
Public Class DatabasePurgeTests
    ''' <summary>
    ''' The manager reads these settings, so they are set before each test: the local database, and
    ''' a 200-day limit for tag observations.
    ''' </summary>
    Public Sub New()
        My.MySettings.Default("GalaxyTrackConnectionString") = LocalDb
        My.MySettings.Default("TagObservationLogPurgeDays") = 200
    End Sub

    <Fact>
    Public Sub FirstPurgeOneMinuteAfterStartDeletesOnlyTheOldRows()
        ' Both tables are emptied so that the counts below include only the rows this test adds.
        Sql(LocalDb, "DELETE FROM EventLog")
        Sql(LocalDb, "DELETE FROM TagObservationLog")
        For I As Integer = 1 To 150
            ' I Mod 7 runs from 0 to 6, so these 150 rows are 181 to 187 days old, and the test
            ' expects every one of them to be deleted.
            Sql(LocalDb, "INSERT INTO EventLog (Timestamp, Message) VALUES (@p0, 'old')", DateTime.Today.AddDays(-181 - I Mod 7))
        Next
        For I As Integer = 1 To 5
            ' These five event rows at 170 days must survive, so the total of 5 checked below also
            ' shows that no recent row was deleted.
            Sql(LocalDb, "INSERT INTO EventLog (Timestamp, Message) VALUES (@p0, 'recent')", DateTime.Today.AddDays(-170))
            ' With the 200-day setting, the three tag rows at 250 days are past the limit and the
            ' two at 190 days are not, which is why the wait looks for 2 rows.
            Sql(LocalDb, "INSERT INTO TagObservationLog (Timestamp, PartNumber) VALUES (@p0, @p1)", DateTimeOffset.Now.AddDays(If(I <= 3, -250, -190)), If(I <= 3, "old", "recent"))
        Next

        Dim Manager As New DatabasePurgeManager()
        Dim Started As DateTime = DateTime.Now
        Manager.Start()
        Try
            ' The wait is raised from the default 10 seconds to 90 because the first purge is
            ' expected about a minute after Start.
            Assert.True(WaitFor(Function() Count(LocalDb, "SELECT COUNT(*) FROM TagObservationLog") = 2, 90), "no purge within 90 seconds")
            ' Finishing in under 59 seconds would mean the purge ran less than a minute after
            ' Start, so the lower bound is part of the check.
            Assert.InRange((DateTime.Now - Started).TotalSeconds, 59, 90)
            Assert.Equal(5, Count(LocalDb, "SELECT COUNT(*) FROM EventLog"))
            Assert.Equal(0, Count(LocalDb, "SELECT COUNT(*) FROM EventLog WHERE Message = 'old'"))
            Assert.Equal(0, Count(LocalDb, "SELECT COUNT(*) FROM TagObservationLog WHERE PartNumber = 'old'"))
        Finally
            Manager.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FailedPurgeDeletesNothingAndStopDoesNotWaitForThePurgeTimer()
        Sql(LocalDb, "INSERT INTO EventLog (Timestamp, Message) VALUES (@p0, 'old')", DateTime.Today.AddDays(-400))
        Dim Before As Integer = Count(LocalDb, "SELECT COUNT(*) FROM EventLog")
        Using Conn As New SqlConnection(LocalDb)
            ' The statement names a column that EventLog does not have, so the server rejects it;
            ' PurgeTable must report False rather than throw, and the count after it shows that
            ' nothing was deleted.
            Assert.False(DatabasePurgeManager.PurgeTable(Conn, "DELETE TOP (@batch) EventLog WHERE NoSuchColumn < @purgeDate SELECT @rowCnt=@@ROWCOUNT", 100, DateTime.Today))
        End Using
        Assert.Equal(Before, Count(LocalDb, "SELECT COUNT(*) FROM EventLog"))

        Dim Manager As New DatabasePurgeManager()
        Manager.Start()
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Manager.Stop()
        ' Stop comes right after Start, long before the first purge, and must return within 5
        ' seconds instead of waiting for the purge timer.
        Assert.InRange(Watch.Elapsed.TotalSeconds, 0, 5)
    End Sub
End Class

''' <summary>J10: the table snapshot from the master's database into the local one.</summary>
Public Class DataSnapshotTests
    ''' <summary>
    ''' These are the tables that every snapshot test copies from the master database into the local
    ''' one.
    ''' </summary>
    Private Shared ReadOnly Tables As New List(Of String) From {"Colors", "ProcessCodes", "PartDetail"}

    <Fact>
    Public Sub ForcedSnapshotReplacesTheLocalTablesWithTheMasters()
        For Each Table In Tables
            ' Emptying the master first makes its contents exactly the rows inserted next.
            Sql(MasterDb, "DELETE FROM " & Table)
        Next
        Sql(MasterDb, "INSERT INTO Colors VALUES (501, 'Master red', 'MR')")
        Sql(MasterDb, "INSERT INTO Colors VALUES (502, 'Master blue', 'MB')")
        Sql(MasterDb, "INSERT INTO ProcessCodes VALUES (503, 'Master coat', 'MC')")
        Sql(MasterDb, "INSERT INTO PartDetail VALUES (@p0, 'M-FROM', 'M-TO', NULL, 501, 1, 503)", New DateTime(2026, 11, 30, 6, 30, 0))
        ' This local row has no match on the master; the snapshot must remove it, which shows that
        ' tables are replaced and not merged.
        Sql(LocalDb, "INSERT INTO Colors VALUES (601, 'Local only', 'LO')")

        Dim Manager As New DataSnapshotManager(MasterDb, LocalDb, Tables)
        Manager.Start()
        Try
            Manager.PerformDataSnapshotNow()
            ' The test polls for the copied PartDetail row instead of treating the snapshot as
            ' done when PerformDataSnapshotNow returns.
            Assert.True(WaitFor(Function() Count(LocalDb, "SELECT COUNT(*) FROM PartDetail WHERE ToPart = 'M-TO'") = 1))
        Finally
            Manager.Stop()
        End Try
        Assert.Equal(0, Count(LocalDb, "SELECT COUNT(*) FROM Colors WHERE ColorCode = 601"))
        Assert.Equal(2, Count(LocalDb, "SELECT COUNT(*) FROM Colors"))
        Assert.Equal("Master coat", Sql(LocalDb, "SELECT ProcessDesc FROM ProcessCodes"))
        ' The timestamp must read back equal to the one written to the master, so the copy must
        ' not shift it.
        Assert.Equal(New DateTime(2026, 11, 30, 6, 30, 0), Sql(LocalDb, "SELECT Timestamp FROM PartDetail"))
    End Sub

    <Fact>
    Public Sub EachSnapshotGivesBothConnectionsBack()
        ' With a pool of one connection per database, the second GetTableSnapshots can open its
        ' connections only if the first gave them back; otherwise it would wait for a free
        ' connection until the connect timeout.
        Dim Manager As New DataSnapshotManager(MasterDb & ";Max Pool Size=1", LocalDb & ";Max Pool Size=1", Tables)
        Assert.True(Manager.GetTableSnapshots())
        Assert.True(Manager.GetTableSnapshots())
    End Sub

    <Fact>
    Public Sub MissingTableOrUnreachableSourceCountsAsFailure()
        Sql(MasterDb, "DELETE FROM Colors")
        Sql(MasterDb, "INSERT INTO Colors VALUES (701, 'After the missing table', 'AM')")
        Dim Manager As New DataSnapshotManager(MasterDb, LocalDb, New List(Of String) From {"NoSuchTable", "Colors"})
        ' NoSuchTable fails, so the run reports False, yet the check below shows that Colors,
        ' listed after it, was still copied.
        Assert.False(Manager.GetTableSnapshots())
        Assert.Equal(1, Count(LocalDb, "SELECT COUNT(*) FROM Colors WHERE ColorCode = 701"))

        ' This points the master connection at another port, where the test expects no server, and
        ' leaves the local database unchanged.
        Manager.SetSqlConnectionStrings(MasterDb.Replace("14331", "14339"), LocalDb)
        Assert.False(Manager.GetTableSnapshots())
        ' With the source unreachable, the local Colors table keeps the row from the earlier copy,
        ' so a failed connection does not clear local data.
        Assert.Equal(1, Count(LocalDb, "SELECT COUNT(*) FROM Colors WHERE ColorCode = 701"))
    End Sub
End Class
