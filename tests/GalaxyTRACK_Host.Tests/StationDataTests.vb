''' <summary>The data service as the stations call it: J2, J3, the replies of J4, J6 and J7.</summary>
<Collection("Program")>
Public Class StationDataTests
    ''' <summary>
    ''' No StationConfig row uses this loopback address, so calls sent from it come from an unknown
    ''' station.
    ''' </summary>
    Private Const NotRegistered As String = "127.0.0.2"

    ''' <summary>
    ''' Taking the shared RunningProgram makes xUnit start the program before these tests; nothing
    ''' is kept.
    ''' </summary>
    Public Sub New(ByVal Program As RunningProgram)
    End Sub

    <Fact>
    Public Sub PartDetailLookupsReturnTheDatabaseRows()
        ' The local database outlives a run, so the rows are deleted first to keep the lookups
        ' from matching leftovers.
        Sql(LocalDb, "DELETE FROM PartDetail WHERE FromPart = 'J2-A'")
        Sql(LocalDb, "INSERT INTO PartDetail VALUES (@p0, 'J2-A', 'J2-A-RED', 'Red door', 21, 1, 7)", New DateTime(2026, 12, 1, 8, 0, 0))
        Sql(LocalDb, "INSERT INTO PartDetail VALUES (@p0, 'J2-A', 'J2-A-BLUE', 'Blue door', 22, 2, 8)", New DateTime(2026, 12, 2))

        ' Both rows share this FromPart, so the color code is what picks the blue row.
        Dim ByFrom = Soap("GetPaintRecordbyFromPartColorCode", "<FromPart>J2-A</FromPart><ColorCode>22</ColorCode>")
        Assert.Equal("J2-A-BLUE", Field(ByFrom, "ToPart"))
        ' The reply's timestamp has no time zone suffix, so the stored value comes back unchanged.
        Assert.Equal("2026-12-02T00:00:00", Field(ByFrom, "Timestamp"))
        Dim ByTo = Soap("GetPaintRecordbyToPartColorCode", "<ToPart>J2-A-RED</ToPart><ColorCode>21</ColorCode>")
        Assert.Equal("Red door", Field(ByTo, "Description"))
        Assert.Equal("7", Field(ByTo, "ProcessCode"))
        ' The painted part number alone finds the blue row, and the reply gives its color code.
        Assert.Equal("22", Field(Soap("GetPaintRecordbyPaintedPart", "<PartNbrPainted>J2-A-BLUE</PartNbrPainted>"), "ColorCode"))
        Dim Table = Soap("GetPaintTable")
        ' The full table must include both rows added for this part.
        Assert.Equal(2, Table.Descendants().Count(Function(e) e.Name.LocalName = "FromPart" AndAlso e.Value = "J2-A"))

        ' No row has this color code, yet the service still replies with a record whose ToPart is
        ' nil, which Field turns into Nothing, and whose ColorCode is the integer default 0.
        Dim Unknown = Soap("GetPaintRecordbyToPartColorCode", "<ToPart>J2-A-RED</ToPart><ColorCode>99</ColorCode>")
        Assert.Null(Field(Unknown, "ToPart"))
        Assert.Equal("0", Field(Unknown, "ColorCode"))
    End Sub

    <Fact>
    Public Sub ColorAndProcessCodeLookupsAndVersion()
        Sql(LocalDb, "DELETE FROM Colors WHERE ColorCode = 31")
        Sql(LocalDb, "DELETE FROM ProcessCodes WHERE ProcessCode = 32")
        Sql(LocalDb, "INSERT INTO Colors VALUES (31, 'Signal blue', 'SBL')")
        Sql(LocalDb, "INSERT INTO ProcessCodes VALUES (32, 'Primer only', 'PRM')")

        Assert.Equal("Signal blue", Field(Soap("GetColorsRecord", "<ColorCode>31</ColorCode>"), "ColorDesc"))
        ' A code with no row gives a nil description instead of a fault.
        Assert.Null(Field(Soap("GetColorsRecord", "<ColorCode>-5</ColorCode>"), "ColorDesc"))
        Assert.Contains(Soap("GetColorsTable").Descendants(), Function(e) e.Name.LocalName = "ColorShortDesc" AndAlso e.Value = "SBL")
        Assert.Contains(Soap("GetProcessCodesTable").Descendants(), Function(e) e.Name.LocalName = "ProcessShortDesc" AndAlso e.Value = "PRM")
        Assert.Equal("3.0.1.0", Field(Soap("GetVersion"), "GetVersionResult"))
    End Sub

    <Fact>
    Public Sub StationCallsReplyWithTheCallersRecordOrNotRegistered()
        ' Soap sends from the fixture's PAINT1 address by default, so the reply carries that
        ' station's name and address.
        Dim LogOn = Soap("StationLogOn")
        Assert.Equal("false", Field(LogOn, "IsError"))
        Assert.Equal("PAINT1", Field(LogOn, "StationName"))
        Assert.Equal("127.0.0.1", Field(LogOn, "StationIPAddress"))

        ' Each of the three station calls from an unregistered address gets an error reply that
        ' names the address, not a fault.
        For Each Action In {"StationLogOn", "StationLogOff", "SetStationStatus"}
            Dim Reply = Soap(Action, "", NotRegistered)
            Assert.Equal("true", Field(Reply, "IsError"))
            Assert.Contains("127.0.0.2 is not registered", Field(Reply, "ErrorMsg"))
        Next
    End Sub

    <Fact>
    Public Sub TagObservationLandsWithTheStationsAlias()
        ' The reader data is a nested data contract, so its fields are written without Member and
        ' take on the namespace of the element around them.
        Dim Reading = Member("TagInRange", "<GoodRead>1</GoodRead><SignalStrength>-41.5</SignalStrength><TagCount>2</TagCount>")
        Dim Reply = Soap("LogTagObservation", "<TagObs>" & Member("Code1", "C1") & Member("PartNumber", "J6-PART") & Member("ReaderId", "3") &
                         Reading & Offset("Timestamp", "2026-12-15T10:00:00Z") & "</TagObs>")
        Assert.Equal("false", Field(Reply, "IsError"))
        ' The log row stores the station's alias P1, not its name PAINT1.
        Assert.Equal("P1", Sql(LocalDb, "SELECT StationName FROM TagObservationLog WHERE PartNumber = 'J6-PART'"))
        ' SignalStrength reads back as a number, so -41.5 must arrive exactly as sent.
        Assert.Equal(-41.5, Sql(LocalDb, "SELECT SignalStrength FROM TagObservationLog WHERE PartNumber = 'J6-PART'"))
        Assert.Equal("3", Sql(LocalDb, "SELECT ReaderID FROM TagObservationLog WHERE PartNumber = 'J6-PART'"))

        ' The same call from an unregistered address is refused and leaves no row.
        Reply = Soap("LogTagObservation", "<TagObs>" & Member("PartNumber", "J6-STRANGER") & Offset("Timestamp", "2026-12-15T10:00:00Z") & "</TagObs>", NotRegistered)
        Assert.Equal("true", Field(Reply, "IsError"))
        Assert.Equal(0, Count(LocalDb, "SELECT COUNT(*) FROM TagObservationLog WHERE PartNumber = 'J6-STRANGER'"))

        ' Without a timestamp the insert fails.
        Reply = Soap("LogTagObservation", "<TagObs>" & Member("PartNumber", "J6-NOTIME") & "</TagObs>")
        ' The failed insert is reported with a fixed message rather than the database's own error.
        Assert.Equal("true", Field(Reply, "IsError"))
        Assert.Equal("The observation could not be saved.", Field(Reply, "ErrorMsg"))
    End Sub

    <Fact>
    Public Sub HookObservationLandsWithTheStationsAlias()
        ' As built, HookData holds hook code 4 and hook number 12, and the number is checked
        ' below.
        Dim Hook = Member("HookData", "<HookCode>4</HookCode><HookNumber>12</HookNumber>")
        Dim Reply = Soap("LogHookObservation", "<HookObsv>" & Hook & Member("PartNumber", "J7-PART") & Offset("Timestamp", "2026-12-15T10:00:00Z") & "</HookObsv>")
        Assert.Equal("false", Field(Reply, "IsError"))
        Assert.Equal("P1", Sql(LocalDb, "SELECT StationName FROM HookObservationLog WHERE PartNumber = 'J7-PART'"))
        ' Count serves here only to turn the stored HookNumber into an Integer for the comparison
        ' with 12.
        Assert.Equal(12, Count(LocalDb, "SELECT HookNumber FROM HookObservationLog WHERE PartNumber = 'J7-PART'"))

        Reply = Soap("LogHookObservation", "<HookObsv>" & Hook & Member("PartNumber", "J7-STRANGER") & Offset("Timestamp", "2026-12-15T10:00:00Z") & "</HookObsv>", NotRegistered)
        Assert.Equal("true", Field(Reply, "IsError"))
        Assert.Equal(0, Count(LocalDb, "SELECT COUNT(*) FROM HookObservationLog WHERE PartNumber = 'J7-STRANGER'"))

        ' As with tags, a hook observation without a timestamp cannot be saved and gets the same
        ' fixed message.
        Reply = Soap("LogHookObservation", "<HookObsv>" & Hook & Member("PartNumber", "J7-NOTIME") & "</HookObsv>")
        Assert.Equal("The observation could not be saved.", Field(Reply, "ErrorMsg"))
    End Sub
End Class
