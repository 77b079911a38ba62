' Serves a WCF data contract for shop-floor stations. It reads paint, color and process-code
' reference rows from a SQL Server database, and it accepts station status, logon/logoff and tag
' or hook observations. Every database call opens its own connection from
' My.Settings.GalaxyTrackConnectionString and takes its SQL text and column names from
' My.Resources, so the queries and the column mapping live outside the code. Station-facing calls
' first resolve the caller's remote IP from the WCF operation context and look that IP up as a
' registered station. Only then do they raise shared events or insert rows, and those events let
' host-side listeners follow traffic from every service instance.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Data.SqlClient
Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro
Imports RenleTro.Logger

Namespace GalaxyTRACK_Host
''' <summary>
''' Each public member answers one IGalaxyTRACKData operation and the class holds no instance
''' fields, so every call depends only on its arguments, the caller's IP and the database.
''' </summary>
Public Class GalaxyTRACKData
    Implements IGalaxyTRACKData

    ''' <summary>
    ''' Raised by SetStationStatus with the caller's IP and the values the station reported, and
    ''' only after that IP resolved to a reply without an error.
    ''' </summary>
    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal sender As Object, StationIP As String, ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
    ''' <summary>
    ''' Shared, so one handler attached anywhere in the host hears status updates from every service
    ''' instance; RaiseEvent runs handlers synchronously on the WCF call's thread before the reply
    ''' goes back.
    ''' </summary>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    Public Delegate Sub ClientTagObsReceivedDelegate(StationIP As String, ByVal TagObs As TagObservation)
    ''' <summary>
    ''' Raised by LogTagObservation before the database insert, so listeners see an observation even
    ''' when saving it then fails.
    ''' </summary>
    Public Shared Event ClientTagObsReceived As ClientTagObsReceivedDelegate
    Public Delegate Sub ClientHookObsReceivedDelegate(StationIP As String, ByVal HookObs As HookObservation)
    ''' <summary>
    ''' Raised by LogHookObservation before the hook row is inserted, with the same ordering
    ''' consequence as the tag event.
    ''' </summary>
    Public Shared Event ClientHookObsReceived As ClientHookObsReceivedDelegate
    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StationIP As String, IsLoggedOn As Boolean)
    ''' <summary>
    ''' IsLoggedOn is true from StationLogOn when the station lookup has no error, and always false
    ''' from StationLogOff.
    ''' </summary>
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate

#Region "Get Paint Information"

    ''' <summary>
    ''' Looks up one paint row by source part and color and reads only the first row the query
    ''' yields. When nothing matches, the caller gets a freshly constructed PartDetailRecord rather
    ''' than Nothing, so callers must test its fields instead of checking for null.
    ''' </summary>
    Public Function GetPaintRecordbyFromPartColorCode(ByVal FromPart As String, ByVal ColorCode As Integer) As PartDetailRecord Implements IGalaxyTRACKData.GetPaintRecordbyFromPartColorCode
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim record As New PartDetailRecord
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            ' The resource SQL must declare @FromPart and @ColorCode, the exact names bound below.
            cmd = New SqlCommand(My.Resources.strPaintSelectByFromPartColorCode, GalaxyTRACKConnection)
            cmd.Parameters.AddWithValue("@FromPart", FromPart)
            cmd.Parameters.AddWithValue("@ColorCode", ColorCode)
            GalaxyTRACKConnection.Open()
            Using sdrIndex As SqlDataReader = cmd.ExecuteReader()
                If (sdrIndex.Read()) Then
                    record = New PartDetailRecord
                    With record
                        ' DateTime.MinValue is passed as the fallback for the timestamp
                        ' conversion; the other columns go through their helpers with no explicit
                        ' fallback.
                        .Timestamp = CDbToDate(sdrIndex(My.Resources.ColumnTimestamp), DateTime.MinValue)
                        .FromPart = CDbToStr(sdrIndex(My.Resources.ColumnFromPart))
                        .ToPart = CDbToStr(sdrIndex(My.Resources.ColumnToPart))
                        .Description = CDbToStr(sdrIndex(My.Resources.ColumnDescription))
                        .ColorCode = CDbToInt32(sdrIndex(My.Resources.ColumnColorCode))
                        .Status = CDbToInt32(sdrIndex(My.Resources.ColumnStatus))
                        .ProcessCode = CDbToInt32(sdrIndex(My.Resources.ColumnProcessCode))
                    End With
                End If
            End Using
        End Using
        t1.Stop()
        Return record
    End Function

    ''' <summary>
    ''' Same shape as the FromPart lookup but keyed on the destination part; for example ToPart
    ''' "ABC" with ColorCode 7 returns the first matching row, or an empty record when none matches.
    ''' </summary>
    Public Function GetPaintRecordbyToPartColorCode(ByVal ToPart As String, ByVal ColorCode As Integer) As PartDetailRecord Implements IGalaxyTRACKData.GetPaintRecordbyToPartColorCode
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim record As New PartDetailRecord
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.strPaintSelectByToPartColorCode, GalaxyTRACKConnection)
            cmd.Parameters.AddWithValue("@ToPart", ToPart)
            cmd.Parameters.AddWithValue("@ColorCode", ColorCode)
            GalaxyTRACKConnection.Open()
            Using sdrIndex As SqlDataReader = cmd.ExecuteReader()
                If (sdrIndex.Read()) Then
                    record = New PartDetailRecord
                    With record
                        .Timestamp = CDbToDate(sdrIndex(My.Resources.ColumnTimestamp), DateTime.MinValue)
                        .FromPart = CDbToStr(sdrIndex(My.Resources.ColumnFromPart))
                        .ToPart = CDbToStr(sdrIndex(My.Resources.ColumnToPart))
                        .Description = CDbToStr(sdrIndex(My.Resources.ColumnDescription))
                        .ColorCode = CDbToInt32(sdrIndex(My.Resources.ColumnColorCode))
                        .Status = CDbToInt32(sdrIndex(My.Resources.ColumnStatus))
                        .ProcessCode = CDbToInt32(sdrIndex(My.Resources.ColumnProcessCode))
                    End With
                End If
            End Using
        End Using
        t1.Stop()
        Return record
    End Function

    ''' <summary>
    ''' Keyed only on the painted part number with no color filter, so when several rows share that
    ''' part, which one is returned depends on the resource query's ordering.
    ''' </summary>
    Public Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As String) As PartDetailRecord Implements IGalaxyTRACKData.GetPaintRecordbyPaintedPart
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim record As New PartDetailRecord
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.strPaintSelectByPaintedPart, GalaxyTRACKConnection)
            ' The painted part number is bound under the name @ToPart, so the resource query must
            ' use that parameter name, not one named after the argument.
            cmd.Parameters.AddWithValue("@ToPart", PartNbrPainted)
            GalaxyTRACKConnection.Open()
            Using sdrIndex As SqlDataReader = cmd.ExecuteReader()
                If (sdrIndex.Read()) Then
                    record = New PartDetailRecord
                    With record
                        .Timestamp = CDbToDate(sdrIndex(My.Resources.ColumnTimestamp), DateTime.MinValue)
                        .FromPart = CDbToStr(sdrIndex(My.Resources.ColumnFromPart))
                        .ToPart = CDbToStr(sdrIndex(My.Resources.ColumnToPart))
                        .Description = CDbToStr(sdrIndex(My.Resources.ColumnDescription))
                        .ColorCode = CDbToInt32(sdrIndex(My.Resources.ColumnColorCode))
                        .Status = CDbToInt32(sdrIndex(My.Resources.ColumnStatus))
                        .ProcessCode = CDbToInt32(sdrIndex(My.Resources.ColumnProcessCode))
                    End With
                End If
            End Using
        End Using
        t1.Stop()
        Return record
    End Function

    ''' <summary>
    ''' Copies every row the paint query returns into a list and hands back an array; an empty table
    ''' yields a zero-length array, never Nothing.
    ''' </summary>
    Public Function GetPaintTable() As PartDetailRecord() Implements IGalaxyTRACKData.GetPaintTable
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim lstRecord As New List(Of PartDetailRecord)
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.str_Paint_SELECT, GalaxyTRACKConnection)
            GalaxyTRACKConnection.Open()
            Using sdr As SqlDataReader = cmd.ExecuteReader()
                ' The reader is forward-only, so records are added in the order the resource query
                ' returns them.
                While sdr.Read()
                    ' A new record is built inside the loop so each list entry holds its own row's
                    ' values.
                    Dim record As New PartDetailRecord
                    With record
                        .Timestamp = CDbToDate(sdr(My.Resources.ColumnTimestamp), DateTime.MinValue)
                        .FromPart = CDbToStr(sdr(My.Resources.ColumnFromPart))
                        .ToPart = CDbToStr(sdr(My.Resources.ColumnToPart))
                        .Description = CDbToStr(sdr(My.Resources.ColumnDescription))
                        .ColorCode = CDbToInt32(sdr(My.Resources.ColumnColorCode))
                        .Status = CDbToInt32(sdr(My.Resources.ColumnStatus))
                        .ProcessCode = CDbToInt32(sdr(My.Resources.ColumnProcessCode))
                    End With
                    lstRecord.Add(record)
                End While
            End Using
        End Using
        t1.Stop()
        Return lstRecord.ToArray()
    End Function

#End Region

#Region "Get Color Information"

    ''' <summary>
    ''' Returns the first color row matching ColorCode, or a default ColorsRecord when the code is
    ''' unknown, mirroring the paint lookups.
    ''' </summary>
    Public Function GetColorsRecord(ByVal ColorCode As Integer) As ColorsRecord Implements IGalaxyTRACKData.GetColorsRecord
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim record As New ColorsRecord
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.str_Colors_SELECT_ByColorCode, GalaxyTRACKConnection)
            cmd.Parameters.AddWithValue("@ColorCode", ColorCode)
            GalaxyTRACKConnection.Open()
            Using sdrIndex As SqlDataReader = cmd.ExecuteReader()
                If (sdrIndex.Read()) Then
                    record = New ColorsRecord
                    With record
                        .ColorCode = CDbToInt32(sdrIndex(My.Resources.ColumnColorCode))
                        .ColorDesc = CDbToStr(sdrIndex(My.Resources.ColumnColorDesc))
                        .ColorShortDesc = CDbToStr(sdrIndex(My.Resources.ColumnColorShortDesc))
                    End With

                End If
            End Using
        End Using
        t1.Stop()
        Return record
    End Function

    ''' <summary>
    ''' Returns the full color list as an array, which is empty when the query yields no rows.
    ''' </summary>
    Public Function GetColorsTable() As ColorsRecord() Implements IGalaxyTRACKData.GetColorsTable
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim lstRecord As New List(Of ColorsRecord)
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.str_Colors_SELECT, GalaxyTRACKConnection)
            GalaxyTRACKConnection.Open()
            Using sdr As SqlDataReader = cmd.ExecuteReader()
                While sdr.Read()
                    Dim record As New ColorsRecord
                    With record
                        .ColorCode = CDbToInt32(sdr(My.Resources.ColumnColorCode))
                        .ColorDesc = CDbToStr(sdr(My.Resources.ColumnColorDesc))
                        .ColorShortDesc = CDbToStr(sdr(My.Resources.ColumnColorShortDesc))
                    End With
                    lstRecord.Add(record)
                End While
            End Using
        End Using
        t1.Stop()
        Return lstRecord.ToArray
    End Function

    ''' <summary>
    ''' Loads the process-code lookup the same way; it reads ProcessCode through the same
    ''' column-name resource that the paint records use.
    ''' </summary>
    Public Function GetProcessCodesTable() As ProcessCodesRecord() Implements IGalaxyTRACKData.GetProcessCodesTable
        Dim t1 As Stopwatch = Stopwatch.StartNew()
        Dim lstRecord As New List(Of ProcessCodesRecord)
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd As SqlCommand
            cmd = New SqlCommand(My.Resources.str_ProcessCodes_SELECT, GalaxyTRACKConnection)
            GalaxyTRACKConnection.Open()
            Using sdr As SqlDataReader = cmd.ExecuteReader()
                While sdr.Read()
                    Dim record As New ProcessCodesRecord
                    With record
                        .ProcessCode = CDbToInt32(sdr(My.Resources.ColumnProcessCode))
                        .ProcessDesc = CDbToStr(sdr(My.Resources.ColumnProcessDesc))
                        .ProcessShortDesc = CDbToStr(sdr(My.Resources.ColumnProcessShortDesc))
                    End With
                    lstRecord.Add(record)
                End While
            End Using
        End Using
        t1.Stop()
        Return lstRecord.ToArray
    End Function

#End Region

    Public Function GetVersion() As String Implements IGalaxyTRACKData.GetVersion
        ' Reports the host application's assembly version as text, independent of any database
        ' call.
        Return My.Application.Info.Version.ToString()
    End Function

    ''' <summary>
    ''' Handles a station heartbeat by identifying the caller by IP, confirming it is registered and
    ''' raising ClientStatusUpdate. Nothing is written to the database. The reply carries the
    ''' station details or the lookup error, plus the host's current time.
    ''' </summary>
    Public Function SetStationStatus(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply Implements IGalaxyTRACKData.SetStationStatus
        Dim t1 As Stopwatch
        t1 = Stopwatch.StartNew()
        Dim StationIP As String = GetClientIP()
        Dim reply As StationReply = GetStationRecord(StationIP)
        If (reply IsNot Nothing) Then
            ' Select Case True runs the first Case whose expression is True, so an error reply
            ' takes the empty branch and goes back unchanged apart from CurrentTime.
            Select Case True
                Case reply.IsError
                    ' Do Nothing
                Case Else
                    RaiseEvent ClientStatusUpdate(Me, StationIP, UpTime, IsEnabled, IsRunning, ReaderOnLine)
            End Select
        End If
        t1.Stop()
        ' CurrentTime is stamped on every reply, success or error, giving the station the host
        ' clock with its UTC offset.
        reply.CurrentTime = DateTimeOffset.Now
        Return reply
    End Function

    ''' <summary>
    ''' Records a tag read: for a registered caller it raises the event and inserts a row, and the
    ''' reply's error flag then reflects whether exactly one row was written.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply Implements IGalaxyTRACKData.LogTagObservation
        Dim t1 As Stopwatch
        t1 = Stopwatch.StartNew()
        Dim StationIP As String = GetClientIP()
        Dim reply As StationReply = GetStationRecord(StationIP)
        If (reply Is Nothing) Then
            ' A lookup that gives back Nothing becomes a reply built from
            ' ErrorCodes.NO_CONNECTION.
            reply = New StationReply(ErrorCodes.NO_CONNECTION)
        Else
            Select Case True
                Case reply.IsError
                    ' Do Nothing
                Case Else
                    RaiseEvent ClientTagObsReceived(StationIP, TagObs)
                    ' CreateTagObservationRecord catches database failures itself, so False is the
                    ' only signal here, and the reply then carries the resource message for a
                    ' query that did not run.
                    If (CreateTagObservationRecord(TagObs)) Then
                        ' Clearing ErrorMsg and IsError explicitly makes the success state
                        ' independent of whatever the lookup put into the reply.
                        reply.ErrorMsg = ""
                        reply.IsError = False
                    Else
                        reply.IsError = True
                        reply.ErrorMsg = My.Resources.ERROR_MSG_QUERY_NOT_RUN
                    End If
            End Select
        End If
        t1.Stop()
        reply.CurrentTime = DateTimeOffset.Now
        Return reply
    End Function

    ''' <summary>
    ''' Builds the tag INSERT from resource SQL and returns True only when ExecuteNonQuery reports
    ''' exactly one affected row. Any exception, from building parameters through execution, is
    ''' logged under ChannelError and turns into False.
    ''' </summary>
    Private Function CreateTagObservationRecord(ByVal TagObservationToCreate As TagObservation) As Boolean
        Dim ReturnValue As Boolean = False
        Dim ObservationID As String = ""
        Try
            Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
                Dim cmd As SqlCommand
                cmd = New SqlCommand(My.Resources.str_TagObservation_INSERT, GalaxyTRACKConnection)
                cmd.Parameters.Add(NewDateTimeOffsetParam("@Timestamp", TagObservationToCreate.Timestamp, True))
                cmd.Parameters.Add(NewNVarcharParam("@PartNumber", TagObservationToCreate.PartNumber, CLPTagID_LENGTH, True))
                ' Read details come from TagInRange when present, otherwise from TagOutOfRange,
                ' otherwise all nine columns are NULL, and TagInRange wins when both are set. Each
                ' branch adds the same nine parameter names, so the INSERT text finds every
                ' parameter whichever case applies.
                If TagObservationToCreate.TagInRange IsNot Nothing Then
                    ' CUShort is applied before binding as a small integer; if the value cannot
                    ' convert, the exception lands in the Catch below and the save reports False.
                    cmd.Parameters.Add(NewSmallIntParam("@GoodRead", CUShort(TagObservationToCreate.TagInRange.GoodRead)))
                    cmd.Parameters.Add(NewSmallIntParam("@StationGMT", TagObservationToCreate.TagInRange.StationGMT))
                    cmd.Parameters.Add(NewSmallIntParam("@ReaderGMT", TagObservationToCreate.TagInRange.ReaderGMT))
                    cmd.Parameters.Add(NewNVarcharParam("@ErrorMsg", TagObservationToCreate.TagInRange.ErrorMsg, ErrorMsg_LENGTH, True))
                    cmd.Parameters.Add(NewSmallIntParam("@ReaderStatus", TagObservationToCreate.TagInRange.ReaderStatus))
                    cmd.Parameters.Add(NewSmallIntParam("@AntennaStatus", TagObservationToCreate.TagInRange.AntennaStatus))
                    cmd.Parameters.Add(NewDateTimeOffsetParam("@ReadTime", TagObservationToCreate.TagInRange.ReadTime, True))
                    cmd.Parameters.Add(NewSmallIntParam("@TagCount", TagObservationToCreate.TagInRange.TagCount))
                    cmd.Parameters.Add(NewFloatParam("@SignalStrength", TagObservationToCreate.TagInRange.SignalStrength))
                ElseIf TagObservationToCreate.TagOutOfRange IsNot Nothing Then
                    cmd.Parameters.Add(NewSmallIntParam("@GoodRead", CUShort(TagObservationToCreate.TagOutOfRange.GoodRead)))
                    cmd.Parameters.Add(NewSmallIntParam("@StationGMT", CUShort(TagObservationToCreate.TagOutOfRange.StationGMT)))
                    cmd.Parameters.Add(NewSmallIntParam("@ReaderGMT", TagObservationToCreate.TagOutOfRange.ReaderGMT))
                    cmd.Parameters.Add(NewNVarcharParam("@ErrorMsg", TagObservationToCreate.TagOutOfRange.ErrorMsg))
                    cmd.Parameters.Add(NewSmallIntParam("@ReaderStatus", TagObservationToCreate.TagOutOfRange.ReaderStatus))
                    cmd.Parameters.Add(NewSmallIntParam("@AntennaStatus", TagObservationToCreate.TagOutOfRange.AntennaStatus))
                    cmd.Parameters.Add(NewDateTimeOffsetParam("@ReadTime", TagObservationToCreate.TagOutOfRange.ReadTime, True))
                    cmd.Parameters.Add(NewSmallIntParam("@TagCount", TagObservationToCreate.TagOutOfRange.TagCount))
                    cmd.Parameters.Add(NewFloatParam("@SignalStrength", TagObservationToCreate.TagOutOfRange.SignalStrength))
                Else
                    ' AddWithValue with DBNull.Value sends SQL NULL for each read column when the
                    ' observation carries neither detail object.
                    cmd.Parameters.AddWithValue("@GoodRead", DBNull.Value)
                    cmd.Parameters.AddWithValue("@StationGMT", DBNull.Value)
                    cmd.Parameters.AddWithValue("@ReaderGMT", DBNull.Value)
                    cmd.Parameters.AddWithValue("@ErrorMsg", DBNull.Value)
                    cmd.Parameters.AddWithValue("@ReaderStatus", DBNull.Value)
                    cmd.Parameters.AddWithValue("@AntennaStatus", DBNull.Value)
                    cmd.Parameters.AddWithValue("@ReadTime", DBNull.Value)
                    cmd.Parameters.AddWithValue("@TagCount", DBNull.Value)
                    cmd.Parameters.AddWithValue("@SignalStrength", DBNull.Value)
                End If
                ' The station, reader, antenna, exit flag, error code and Code1 parameters are
                ' bound in every case, whichever detail branch ran above.
                cmd.Parameters.Add(NewNVarcharParam("@StationName", TagObservationToCreate.StationName, StationName_LENGTH, True))
                cmd.Parameters.Add(NewVarcharParam("@ReaderID", TagObservationToCreate.ReaderId))
                cmd.Parameters.Add(NewVarcharParam("@Antenna", TagObservationToCreate.Antenna))
                cmd.Parameters.Add(NewLogicalParam("@Exiting", TagObservationToCreate.Exiting, True))
                cmd.Parameters.Add(NewVarcharParam("@ErrorCode", TagObservationToCreate.ErrorCode))
                cmd.Parameters.Add(NewNVarcharParam("@Code1", TagObservationToCreate.Code1, Code1_LENGTH, True))
                ObservationID = cmd.ToString()
                ' The connection opens only after every parameter is built, so a conversion
                ' failure above never opens a connection.
                GalaxyTRACKConnection.Open()
                ' Zero affected rows and several affected rows both count as failure, even when no
                ' exception is thrown.
                ReturnValue = (cmd.ExecuteNonQuery() = 1)
            End Using
        Catch ex As Exception
            ' Catching the exception here keeps the WCF call from faulting; the caller learns of
            ' the failure only through the False result.
            Logger.Log(LogLevel.Exception, My.Resources.ChannelError, ex)
        End Try
        If ReturnValue = False AndAlso ObservationID Is Nothing Then
            ObservationID = "Observation not saved, ID:  " & TagObservationToCreate.TagID & " Check Application Log by Service ID"
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Applies the same registered-station check as tag observations, but first logs the received
    ''' hook code at Info level.
    ''' </summary>
    Public Function LogHookObservation(ByVal HookObsv As HookObservation) As StationReply Implements IGalaxyTRACKData.LogHookObservation
        Dim t1 As Stopwatch
        t1 = Stopwatch.StartNew()
        Dim StationIP As String = GetClientIP()
        Dim reply As StationReply = GetStationRecord(StationIP)
        ' Runs before the station check, so codes from unregistered callers are logged too;
        ' HookData must not be Nothing, or this line throws before any reply is built.
        Logger.Log(LogLevel.Info, My.Resources.ChannelReceivedCode, HookObsv.HookData.HookCode.ToString())
        If (reply Is Nothing) Then
            reply = New StationReply(ErrorCodes.NO_CONNECTION)
        Else
            Select Case True
                Case reply.IsError

                    ' Do Nothing
                Case Else
                    RaiseEvent ClientHookObsReceived(StationIP, HookObsv)
                    If (CreateHookObservationRecord(HookObsv)) Then
                        reply.ErrorMsg = ""
                        reply.IsError = False
                    Else
                        reply.IsError = True
                        reply.ErrorMsg = My.Resources.ERROR_MSG_QUERY_NOT_RUN
                    End If
            End Select

        End If
        t1.Stop()
        reply.CurrentTime = DateTimeOffset.Now
        Return reply
    End Function

    ''' <summary>
    ''' Inserts one hook row, binding every HookData field directly with no branch for missing
    ''' detail. Exactly one affected row means True; any exception is logged under ChannelHookError
    ''' and yields False.
    ''' </summary>
    Private Function CreateHookObservationRecord(ByVal HookObservationToCreate As HookObservation) As Boolean
        Dim ReturnValue As Boolean = False
        Dim ObservationID As String = ""
        Try
            Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
                Dim cmd As SqlCommand

                cmd = New SqlCommand(My.Resources.str_HookObservation_INSERT, GalaxyTRACKConnection)

                cmd.Parameters.Add(NewDateTimeOffsetParam("@Timestamp", HookObservationToCreate.Timestamp, True))
                cmd.Parameters.Add(NewNVarcharParam("@PartNumber", HookObservationToCreate.PartNumber, CLPTagID_LENGTH, True))
                cmd.Parameters.Add(NewSmallIntParam("@ReaderStatus", HookObservationToCreate.HookData.ReaderStatus))
                cmd.Parameters.Add(NewSmallIntParam("@HookNumber", HookObservationToCreate.HookData.HookNumber))
                cmd.Parameters.Add(NewSmallIntParam("@HookCode", HookObservationToCreate.HookData.HookCode))
                cmd.Parameters.Add(NewNVarcharParam("@StationName", HookObservationToCreate.StationName, StationName_LENGTH, True))
                cmd.Parameters.Add(NewVarcharParam("@ReaderID", HookObservationToCreate.ReaderId))
                cmd.Parameters.Add(NewVarcharParam("@Antenna", HookObservationToCreate.Antenna))
                cmd.Parameters.Add(NewLogicalParam("@Exiting", HookObservationToCreate.Exiting, True))
                cmd.Parameters.Add(NewVarcharParam("@ErrorCode", HookObservationToCreate.ErrorCode))
                cmd.Parameters.Add(NewNVarcharParam("@Code1", HookObservationToCreate.Code1, Code1_LENGTH, True))

                ObservationID = cmd.ToString()
                GalaxyTRACKConnection.Open()
                ReturnValue = (cmd.ExecuteNonQuery() = 1)

            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Exception, My.Resources.ChannelHookError, ex)
        End Try
        If ReturnValue = False AndAlso ObservationID Is Nothing Then
            ObservationID = "Observation not saved, ID:  " & HookObservationToCreate.PartID & " Check Application Log by Service ID"
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Raises ClientConnectionChanged with IsLoggedOn true only when the lookup reported no error.
    ''' The function name serves as the return variable, so the reply is returned implicitly at End
    ''' Function.
    ''' </summary>
    Public Function StationLogOn() As StationReply Implements IGalaxyTRACKData.StationLogOn
        Dim t1 As Stopwatch
        t1 = Stopwatch.StartNew()
        Dim StationIP As String = GetClientIP()
        StationLogOn = GetStationRecord(StationIP)
        t1.Stop()
        RaiseEvent ClientConnectionChanged(StationIP, StationLogOn.IsError = False)
        StationLogOn.CurrentTime = DateTimeOffset.Now
    End Function

    Public Function StationLogOff() As StationReply Implements IGalaxyTRACKData.StationLogOff
        Dim t1 As Stopwatch
        t1 = Stopwatch.StartNew()
        Dim StationIP As String = GetClientIP()
        ' Performs the same lookup so the reply still carries station details or the
        ' not-registered message, yet the event below announces the station as logged off even for
        ' an unknown IP.
        Dim reply As StationReply = GetStationRecord(StationIP)
        t1.Stop()
        RaiseEvent ClientConnectionChanged(StationIP, False)
        reply.CurrentTime = DateTimeOffset.Now
        Return reply
    End Function

    ''' <summary>
    ''' Runs the station logon query for one IP and reads only the first row. A match yields name,
    ''' description and IP, with empty strings for NULL columns; no match yields a reply built from
    ''' a not-registered message containing the IP. Both paths assign a reply, so every lookup that
    ''' completes returns an object.
    ''' </summary>
    Private Function GetStationRecord(ByVal StationIP As String) As StationReply
        Dim reply As StationReply = Nothing
        Using GalaxyTRACKConnection As New SqlConnection(My.Settings.GalaxyTrackConnectionString)
            Dim cmd = New SqlCommand(My.Resources.str_Station_LogOn, GalaxyTRACKConnection)
            cmd.Parameters.AddWithValue("@StationIP", StationIP)
            GalaxyTRACKConnection.Open()
            Using sdr As SqlDataReader = cmd.ExecuteReader()
                If sdr.Read Then
                    reply = New StationReply
                    reply.StationName = CDbToStr(sdr(My.Resources.ColumnStationName), "")
                    ' Description reads the same column-name resource as the paint records, so
                    ' both queries must expose it under that name.
                    reply.StationDescription = CDbToStr(sdr(My.Resources.ColumnDescription), "")
                    reply.StationIPAddress = CDbToStr(sdr(My.Resources.ColumnStationIP), "")
                Else
                    reply = New StationReply("Station IP " & StationIP & " is not registered.")
                End If
            End Using
        End Using
        Return reply
    End Function

    Private Function GetClientIP() As String
        ' Works only while a WCF operation is executing, because OperationContext.Current is set
        ' only then; the remote address text it returns is the key GetStationRecord matches
        ' against registered stations.
        Return TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address
    End Function

End Class
End Namespace
