-- The GalaxyTRACK database: the tables and the procedure that the host reads and writes.
-- Batches are separated by GO.

CREATE TABLE StationConfig (
    Name nvarchar(50) NOT NULL PRIMARY KEY,
    Description nvarchar(50) NULL,
    Constants nvarchar(75) NULL,
    Alias nvarchar(10) NULL,
    StationIP nvarchar(50) NULL
);

CREATE TABLE Galaxy_TRACK_Event_Log (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Timestamp datetime2 NULL,
    Level nvarchar(10) NULL,
    Message nvarchar(128) NULL,
    RdgId nvarchar(3) NULL,
    RdgSubType int NULL,
    RdgStatus int NULL,
    [Index] int NULL,
    RouteId nvarchar(12) NULL,
    TranType int NULL,
    Code2 int NULL,
    EventTime datetime2 NULL,
    Code3 int NULL,
    TranCode int NULL,
    RdrName nvarchar(50) NULL,
    RdrAlias int NULL,
    AntAlias int NULL,
    ChkSum bit NOT NULL DEFAULT 0,
    ErrCode int NULL,
    Code1 nvarchar(10) NULL,
    DateTimeSent datetime2 NULL
);

CREATE TABLE EventLog (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Timestamp datetime2 NOT NULL,
    Message nvarchar(256) NULL
);

CREATE TABLE TagObservationLog (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Timestamp datetimeoffset NOT NULL,
    PartNumber nvarchar(50) NULL,
    GoodRead smallint NULL,
    StationGMT smallint NULL,
    ReaderGMT smallint NULL,
    ErrorMsg nvarchar(128) NULL,
    ReaderStatus smallint NULL,
    AntennaStatus smallint NULL,
    ReadTime datetimeoffset NULL,
    TagCount smallint NULL,
    SignalStrength float NULL,
    StationName nvarchar(50) NULL,
    ReaderID varchar(10) NULL,
    Antenna varchar(10) NULL,
    Exiting bit NULL,
    ErrorCode varchar(10) NULL,
    Code1 nvarchar(10) NULL
);

CREATE TABLE HookObservationLog (
    RecordId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Timestamp datetimeoffset NOT NULL,
    PartNumber nvarchar(50) NULL,
    ReaderStatus smallint NULL,
    HookNumber smallint NULL,
    HookCode smallint NULL,
    StationName nvarchar(50) NULL,
    ReaderID varchar(10) NULL,
    Antenna varchar(10) NULL,
    Exiting bit NULL,
    ErrorCode varchar(10) NULL,
    Code1 nvarchar(10) NULL
);

CREATE TABLE PartDetail (
    Timestamp datetime2 NULL,
    FromPart nvarchar(50) NOT NULL,
    ToPart nvarchar(50) NOT NULL,
    Description nvarchar(100) NULL,
    ColorCode int NOT NULL,
    Status int NULL,
    ProcessCode int NULL
);

CREATE TABLE Colors (
    ColorCode int NOT NULL PRIMARY KEY,
    ColorDesc nvarchar(50) NULL,
    ColorShortDesc nvarchar(10) NULL
);

CREATE TABLE ProcessCodes (
    ProcessCode int NOT NULL PRIMARY KEY,
    ProcessDesc nvarchar(50) NULL,
    ProcessShortDesc nvarchar(10) NULL
);
GO

CREATE PROCEDURE spiCapturedTagObservations
    @Timestamp datetime2, @RdgId nvarchar(3), @RdgSubType int, @RdgStatus int, @Index int,
    @RouteId nvarchar(12), @TranType int, @Code2 int, @EventTime datetime2, @Code3 int, @TranCode int,
    @RdrName nvarchar(50), @RdrAlias int, @AntAlias int, @ChkSum bit, @ErrCode int, @Code1 nvarchar(10)
AS
BEGIN
    INSERT INTO Galaxy_TRACK_Event_Log (Timestamp, RdgId, RdgSubType, RdgStatus, [Index], RouteId, TranType, Code2,
        EventTime, Code3, TranCode, RdrName, RdrAlias, AntAlias, ChkSum, ErrCode, Code1)
    VALUES (@Timestamp, @RdgId, @RdgSubType, @RdgStatus, @Index, @RouteId, @TranType, @Code2,
        @EventTime, @Code3, @TranCode, @RdrName, @RdrAlias, @AntAlias, @ChkSum, @ErrCode, @Code1)
END
GO
