' Reads and writes station configuration rows and tag observation records in SQL Server, using the
' connection string from the inherited connection manager. Each public method opens its own
' connection, runs one command and disposes the connection before returning, so no connection is
' shared between calls. Nearly every method catches its exceptions, logs them and returns False or
' whatever list it had built; only GetUnPostedTagObservationCount lets SQL errors reach the
' caller. Observations go in through a stored procedure and are read back from
' Galaxy_TRACK_Event_Log while DateTimeSent is null. Passing a read record's RecordId to
' UpdateTagObservationPostDate stamps it so it is not read again.
Imports RenleTro.GalaxyTRACK.AIM
Imports GalaxyTRACKHostLibrary
Imports System.Data.SqlClient

Namespace GalaxyTRACK_Host
Public Class DBManager
    Inherits RenleTro.Data.SqlConnectionManager

    Private _DebugFlag As Boolean = False
    Private ReadOnly _DebugPath As String

    Public Sub New()
        ' The debug folder is fixed once here, as "Debug" under the application directory passed
        ' through DirForPath, and is reused for every debug-file write.
        _DebugPath = RenleTro.FileString.DirForPath(IO.Path.Combine(My.Application.Info.DirectoryPath, "Debug"))
    End Sub


    ''' <summary>
    ''' Returns a list even on failure, so an empty list can mean either no stations or an error
    ''' that was only logged.
    ''' </summary>
    Public Function GetStationList() As System.Collections.Generic.List(Of GalaxyTRACKHostLibrary.StationConfig)
        Dim funcResult As New System.Collections.Generic.List(Of GalaxyTRACKHostLibrary.StationConfig)

        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("SELECT * FROM StationConfig", DbConn)
                DbConn.Open()

                Using SqlRdr As SqlDataReader = DbRecs.ExecuteReader
                    While SqlRdr.Read
                        Dim NewSta As New GalaxyTRACKHostLibrary.StationConfig
                        With NewSta
                            ' Description falls back to "" while the other columns fall back to
                            ' vbNullString, so a caller can see an empty description but Nothing
                            ' in the other fields.
                            .Name = RenleTro.ObjectToString(SqlRdr("Name"), vbNullString, True)
                            .Description = RenleTro.ObjectToString(SqlRdr("Description"), "", True)
                            .Constants = RenleTro.ObjectToString(SqlRdr("Constants"), vbNullString, True)
                            .StationAlias = RenleTro.ObjectToString(SqlRdr("Alias"), vbNullString, True)
                            ' StationIP is only read here, because InsertStation and UpdateStation
                            ' never write that column.
                            .ReaderIPAdrs = RenleTro.ObjectToString(SqlRdr("StationIP"), vbNullString, True)
                        End With
                        funcResult.Add(NewSta)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The list returned after an exception holds only the rows read before the failure.
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "GetStationList Exception: {0}", ex)
        End Try

        GetStationList = funcResult
    End Function

    ''' <summary>
    ''' Writes one row to the same table the unposted-observation readers query, with DateTimeSent
    ''' left out of the insert.
    ''' </summary>
    Public Function LogEvent(ByVal Timestamp As DateTime, ByVal Level As String, ByVal Message As String) As Boolean
        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("INSERT INTO Galaxy_TRACK_Event_Log (Timestamp,Level,Message) VALUES (@Timestamp,@Level,@Message)", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Timestamp", Timestamp, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Level", Level, 10, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Message", Message, 128, False))

                DbConn.Open()
                ' The Return runs inside the Using, so the connection is disposed before the
                ' result reaches the caller; the False below is reached only after an exception.
                Return DbRecs.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "LogEvent Exception: {0}", ex)
        End Try

        LogEvent = False
    End Function


    ''' <summary>
    ''' Matches on Name and rewrites Description, Constants and Alias, so a station cannot be renamed
    ''' here. The result is False when no row matched, when more than one matched, or on any error.
    ''' </summary>
    Public Function UpdateStation(ByVal StnInfo As GalaxyTRACKHostLibrary.StationConfig) As Boolean
        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("UPDATE StationConfig SET [Description]=@Description,[Constants]=@Constants,[Alias]=@Alias WHERE Name=@Name", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Description", StnInfo.Description, 50, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Constants", StnInfo.Constants, 75, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Alias", StnInfo.StationAlias, 10, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Name", StnInfo.Name, 50, False))

                DbConn.Open()
                Return DbRecs.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "UpdateStation Exception: {0}", ex)
        End Try

        UpdateStation = False
    End Function

    ''' <summary>
    ''' The result is exactly InsertStation's result, and an insert that fails, for example on a
    ''' constraint, is logged there and gives False.
    ''' </summary>
    Public Function AddStation(ByVal StnInfo As GalaxyTRACKHostLibrary.StationConfig, ByVal SeqNum As Integer) As Boolean
        If InsertStation(StnInfo) Then
            AddStation = True
        Else
            AddStation = False
        End If
    End Function

    ''' <summary>
    ''' The result is False unless exactly one row was removed, so when several rows share a Name
    ''' they are all deleted but the call still reports False.
    ''' </summary>
    Public Function DeleteStation(ByVal Name As String) As Boolean
        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("DELETE FROM StationConfig Where Name=@Name", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Name", Name, 50, False))

                DbConn.Open()
                Return DbRecs.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "DeleteStation Exception: {0}", ex)
        End Try

        DeleteStation = False
    End Function


    ''' <summary>
    ''' Sends one observation to the stored procedure. Any failure, whether an exception or a row
    ''' count other than 1, is also appended to the debug file before False is returned.
    ''' </summary>
    Public Function InsertTagObservation(ByVal TagObs As TagObservation) As Boolean
        Dim FuncResult As Boolean = False
        Dim MyErrMsg As String = ""

        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("spiCapturedTagObservations", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Timestamp", TagObs.Timestamp, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RdgId", TagObs.RdgId, 3, False))

                ' Both branches add the same nine parameter names, so the procedure always gets
                ' the full parameter set, with real values or with DBNull when there is no tag
                ' data.
                If Not TagObs.TagData Is Nothing Then
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RdgSubType", TagObs.TagData.RdgSubType))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RdgStatus", TagObs.TagData.RdgStatus))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Index", TagObs.TagData.Index))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RouteId", TagObs.TagData.RouteId, 12, False))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("TranType", TagObs.TagData.TranType))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Code2", TagObs.TagData.Code2))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("EventTime", TagObs.TagData.EventTime, False))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Code3", TagObs.TagData.Code3))
                    DbRecs.Parameters.Add(RenleTro.Data.GetParameter("TranCode", TagObs.TagData.TranCode))
                Else
                    DbRecs.Parameters.AddWithValue("RdgSubType", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("RdgStatus", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("Index", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("RouteId", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("TranType", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("Code2", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("EventTime", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("Code3", DBNull.Value)
                    DbRecs.Parameters.AddWithValue("TranCode", DBNull.Value)
                End If

                ' These reader-side parameters are added after the branch and are sent whether
                ' TagData is present or not.
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RdrName", TagObs.StationName, 50, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RdrAlias", TagObs.ReaderId))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("AntAlias", TagObs.Antenna))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("ChkSum", TagObs.ChkSum, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("ErrCode", TagObs.ErrorCode))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Code1", TagObs.Code1, 10, False))

                DbConn.Open()
                ' Only a count of exactly 1 counts as success, so any other count returned by the
                ' procedure is treated as a failure.
                FuncResult = DbRecs.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "InsertTagObservation Exception: {0}", ex)
        End Try

        ' This check runs outside the Try, so exceptions and wrong row counts both end up in the
        ' debug log.
        If Not FuncResult Then
            ' log the failed tag observation before it is passed on
            MyErrMsg = "SP Error: [" & TagObs.ToString() & "]"
            LogInsertSPError(MyErrMsg)
        End If

        InsertTagObservation = FuncResult
    End Function


    ''' <summary>
    ''' There is no Try here, so connection or query errors reach the caller instead of being logged
    ''' and turned into 0.
    ''' </summary>
    Public Function GetUnPostedTagObservationCount() As Integer
        Dim RecCount As Integer = 0

        Using DbConn As New SqlConnection(Me.ConnectionString())
            ' It uses the same DateTimeSent IS NULL filter as both readers, so the count matches
            ' the rows they can return.
            Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("SELECT COUNT(*) FROM Galaxy_TRACK_Event_Log WHERE DateTimeSent IS NULL", DbConn)
            DbConn.Open()
            ' A null scalar result turns into 0 through the default argument.
            RecCount = RenleTro.ObjectToInt32(DbRecs.ExecuteScalar, 0)
        End Using

        GetUnPostedTagObservationCount = RecCount
    End Function


    ''' <summary>
    ''' UnpostedList is replaced before the query, so the caller never gets back the list it passed
    ''' in, even when the call fails.
    ''' </summary>
    Public Function GetUnpostedTagObservations(ByVal NumTransactions As Integer, ByRef UnpostedList As Collections.Generic.List(Of RenleTro.GalaxyTRACK.AIM.TagObservation)) As Boolean
        Try
            UnpostedList = New Collections.Generic.List(Of RenleTro.GalaxyTRACK.AIM.TagObservation)
            Using DbConn As New SqlClient.SqlConnection(Me.ConnectionString())
                ' Without an ORDER BY, the server decides which unposted rows TOP picks;
                ' GetNextUnpostedTagObservation orders by RecordId instead. A NumTransactions of 0
                ' returns no rows, and the result is then False.
                Dim DbRecs As SqlClient.SqlCommand = RenleTro.Data.GetCommand("SELECT TOP (@RecCount) * FROM Galaxy_TRACK_Event_Log WHERE DateTimeSent IS NULL", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RecCount", NumTransactions))
                DbConn.Open()

                Using SqlRdr As SqlClient.SqlDataReader = DbRecs.ExecuteReader
                    While SqlRdr.Read
                        Dim AimObsItem As New RenleTro.GalaxyTRACK.AIM.TagObservation

                        With AimObsItem
                            ' CLng and CBool here have no null fallback, so a DBNull RecordId or
                            ' ChkSum throws, the catch logs it, and the result is False with a
                            ' partly filled list.
                            .RecordId = CLng(SqlRdr("RecordId"))
                            .Timestamp = RenleTro.ObjectToDateTime(SqlRdr("Timestamp"), DateTime.MinValue)
                            .RdgId = RenleTro.ObjectToString(SqlRdr("RdgId"), vbNullString, True)
                            .StationName = RenleTro.ObjectToString(SqlRdr("RdrName"), vbNullString, True)
                            .ReaderId = RenleTro.ObjectToInt32(SqlRdr("RdrAlias"), 0)
                            .Antenna = RenleTro.ObjectToInt32(SqlRdr("AntAlias"), 0)
                            .ChkSum = CBool(SqlRdr("ChkSum"))
                            .ErrorCode = RenleTro.ObjectToInt32(SqlRdr("ErrCode"), 0)
                            .Code1 = RenleTro.ObjectToString(SqlRdr("Code1"), vbNullString, True)
                        End With

                        UnpostedList.Add(AimObsItem)
                    End While
                End Using

            End Using

            ' True only when at least one row was read.
            Return Not UnpostedList Is Nothing And UnpostedList.Count > 0

        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "GetUnpostedTagObservations Exception: {0}", ex)
        End Try

        GetUnpostedTagObservations = False
    End Function

    Public Function GetNextUnpostedTagObservation(ByRef TagObs As RenleTro.GalaxyTRACK.AIM.TagObservation) As Boolean
        Try
            ' TagObs is cleared first, so an empty table leaves it as Nothing with a False result;
            ' an exception while filling the fields returns False but leaves a partly filled
            ' object.
            TagObs = Nothing
            Using DbConn As New SqlClient.SqlConnection(Me.ConnectionString())
                ' Only the first row is read, which is the unposted record with the lowest
                ' RecordId.
                Dim DbRecs As SqlClient.SqlCommand = RenleTro.Data.GetCommand("SELECT * FROM Galaxy_TRACK_Event_Log WHERE DateTimeSent IS NULL ORDER BY RecordId", DbConn)
                DbConn.Open()

                Using SqlRdr As SqlClient.SqlDataReader = DbRecs.ExecuteReader
                    If SqlRdr.Read Then
                        TagObs = New RenleTro.GalaxyTRACK.AIM.TagObservation
                        With TagObs
                            .RecordId = CLng(SqlRdr("RecordId"))
                            .Timestamp = RenleTro.ObjectToDateTime(SqlRdr("Timestamp"), DateTime.MinValue)
                            .RdgId = RenleTro.ObjectToString(SqlRdr("RdgId"), vbNullString, True)
                            ' StationName falls back to "" here, whereas the batch reader uses
                            ' vbNullString for the same column.
                            .StationName = RenleTro.ObjectToString(SqlRdr("RdrName"), "", True)
                            .ReaderId = RenleTro.ObjectToInt32(SqlRdr("RdrAlias"), 0)
                            .Antenna = RenleTro.ObjectToInt32(SqlRdr("AntAlias"), 0)
                            .ChkSum = CBool(SqlRdr("ChkSum"))
                            .ErrorCode = RenleTro.ObjectToInt32(SqlRdr("ErrCode"), 0)
                            .Code1 = RenleTro.ObjectToString(SqlRdr("Code1"), vbNullString, True)
                        End With
                    End If
                End Using

            End Using

            Return Not TagObs Is Nothing

        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "GetUnpostedTagObservations Exception: {0}", ex)
        End Try

        GetNextUnpostedTagObservation = False
    End Function

    ''' <summary>
    ''' Stamps DateTimeSent on one record so the unposted queries skip it from then on; calling it
    ''' again for the same RecordId overwrites the earlier time.
    ''' </summary>
    Public Function UpdateTagObservationPostDate(ByVal RecordId As Long) As Boolean
        Try
            Using DbConn As New SqlClient.SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlClient.SqlCommand = RenleTro.Data.GetCommand("UPDATE Galaxy_TRACK_Event_Log Set DateTimeSent=@DateTimeSent WHERE RecordId=@RecordId", DbConn)
                ' The posted time comes from the helper's local clock on this host, not from the
                ' database server.
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("DateTimeSent", RenleTro.GetLocalCurrentDateTime, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("RecordId", RecordId))

                DbConn.Open()
                ' False when RecordId matches no row.
                Return DbRecs.ExecuteNonQuery = 1
            End Using

        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "UpdateTagObservationPostDate Exception: {0}", ex)
        End Try

        UpdateTagObservationPostDate = False
    End Function


    ''' <summary>
    ''' Only Name, Description, Constants and Alias are inserted, so StationIP keeps whatever the
    ''' table gives it by default.
    ''' </summary>
    Private Function InsertStation(ByVal StnInfo As GalaxyTRACKHostLibrary.StationConfig) As Boolean
        Try
            Using DbConn As New SqlConnection(Me.ConnectionString())
                Dim DbRecs As SqlCommand = RenleTro.Data.GetCommand("INSERT INTO StationConfig (Name,[Description],[Constants],[Alias]) VALUES (@Name,@Description,@Constants,@Alias)", DbConn)
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Name", StnInfo.Name, 50, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Description", StnInfo.Description, 50, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Constants", StnInfo.Constants, 75, False))
                DbRecs.Parameters.Add(RenleTro.Data.GetParameter("Alias", StnInfo.StationAlias, 10, False))

                DbConn.Open()
                Return DbRecs.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.Verbose, "InsertStation Exception: {0}", ex)
        End Try

        InsertStation = False
    End Function


    Private Sub LogInsertSPError(ByVal DebugText As String)
        ' An empty prefix makes the file name an underscore followed by the yyyyMMdd date, so each
        ' day's SP errors go to their own file.
        WriteToDbgFile("", DebugText)
    End Sub

    Private Sub WriteToDbgFile(ByVal DbgFile As String, ByVal DebugText As String)
        Try
            ' The folder is created on demand, so deleting it while the host runs does not stop
            ' later writes.
            If Not IO.Directory.Exists(_DebugPath) Then IO.Directory.CreateDirectory(_DebugPath)

            Dim OutFileNm As String = IO.Path.Combine(_DebugPath, DbgFile & "_" & RenleTro.GetLocalCurrentDateTime.ToString("yyyyMMdd") & ".log")

            ' The file is opened in append mode and closed after each line, and ASCII encoding
            ' turns any non-ASCII characters in the observation text into question marks.
            Using SwWriter As New IO.StreamWriter(OutFileNm, True, System.Text.Encoding.ASCII)
                SwWriter.WriteLine(DebugText)
            End Using
        Catch ex As Exception
            ' Failures here are logged with only the exception message and are never rethrown, so
            ' InsertTagObservation still returns its own result.
            RenleTro.WriteToLogFile(RenleTro.Logger.LogLevel.WarningLevel, "WriteToDbgFile Exception: " & ex.Message)
        End Try

    End Sub

End Class
End Namespace
