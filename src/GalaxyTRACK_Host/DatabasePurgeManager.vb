' Deletes old rows from two log tables in small batches on a dedicated manager thread. ThreadMain
' waits on shutdown, config-change and purge signals. A one-shot timer sets the purge signal,
' first after one minute. Each purge run then re-arms the timer for the next 04:00. UpdateConfig
' only signals, so the list of delete commands is rebuilt on the manager thread. The watchdog
' event is held reset while a purge runs, and ShutdownManager waits on it before disposing the
' timer.
Imports System.Threading
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading


Namespace GalaxyTRACK_Host

	Public Class DatabasePurgeManager
		Inherits ThreadManager

		Private _purgeTimer As Timers.Timer
		Private _purging As Boolean = False
		Private _watchdogEvt As ManualResetEvent
		Private _configChangedEvent As New AutoResetEvent(False)
		Private _purge As New AutoResetEvent(False)
		''' <summary>
		''' Maps each delete command to its retention in days. It is keyed by the SQL text, so each
		''' table appears at most once. ValidateConfig rebuilds it and PurgeDatabase reads it.
		''' </summary>
		Private _configChanges As New SortedList(Of String, Integer)

		Private Const EVENT_LOG_DELETE_SQL_CMD As String = _
		 "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate " & _
		 "SELECT @rowCnt=@@ROWCOUNT"

		Private Const OBS_LOG_DELETE_SQL_CMD As String = _
		 "DELETE TOP (@batch) TagObservationLog WHERE Timestamp < @purgeDate " & _
		 "SELECT @rowCnt=@@ROWCOUNT"

		Public Overrides ReadOnly Property Name As String
			Get
				Return My.Resources.DBPurgeManager
			End Get
		End Property

		Public Sub UpdateConfig()
			_configChangedEvent.Set()
		End Sub

		Protected Overrides Sub ThreadMain()
			ThreadManagerExtensions.MarkThreadStart(Me)
			InitManager()
			' WaitAny returns the lowest signaled index, so shutdown (0) wins over a config change
			' (1) and a purge (2) when several are set at once.
			Dim arrWaitHandles() As WaitHandle = {ManagerShutdownRequest, _configChangedEvent, _purge}
			Dim waitResult As Integer = WaitHandle.WaitTimeout

			Do Until ManagerShutdownRequest.WaitOne(0, True)

				waitResult = WaitHandle.WaitAny(arrWaitHandles)

				Select Case waitResult
					Case 0
						' Shutdown
					Case 1
						ValidateConfig()
					Case 2
						PurgeDatabase()
				End Select

			Loop

			ShutdownManager()
			ThreadManagerExtensions.MarkThreadStop(Me)
		End Sub

		Protected Sub InitManager()

			Logger.Log(LogLevel.Information, My.Resources.DBPurgeManagerThreadStarting)

			' Validate configuration
			ValidateConfig()

			'----------------------------
			' Set up purge operation timer
			'----------------------------
			_watchdogEvt = New ManualResetEvent(True)

			' AutoReset is False, so the timer fires once. PurgeDatabase re-enables it with a new
			' interval after each run.
			_purgeTimer = New Timers.Timer(60000)
			_purgeTimer.AutoReset = False
			AddHandler _purgeTimer.Elapsed, AddressOf OnPurgeTimerElapsed

			_purgeTimer.Enabled = True

		End Sub

		Protected Sub ShutdownManager()

			Logger.Log(LogLevel.Information, My.Resources.DBPurgeManagerThreadShuttingDown)

			' PurgeDatabase resets this event only for the span of a purge.
			_watchdogEvt.WaitOne()
			_purgeTimer.Dispose()
		End Sub

		Private Sub ValidateConfig()

			'-------------------------------------------------
			' This service is designed to run multiple tables.  
			' It will run in batches to avoid locking a single 
			' table for a large block of time. 
			'-------------------------------------------------

			_configChanges.Clear()

			' A table is purged only when its retention is above a floor: more than 10 days for
			' the event log and more than 100 for observations. A lower setting leaves that table
			' out rather than purging with the low value.
			If My.Settings.EventLogPurgeDays > 10 Then
				_configChanges.Add(EVENT_LOG_DELETE_SQL_CMD, My.Settings.EventLogPurgeDays)
			End If

			If My.Settings.TagObservationLogPurgeDays > 100 Then
				_configChanges.Add(OBS_LOG_DELETE_SQL_CMD, My.Settings.TagObservationLogPurgeDays)
			End If

		End Sub

		Private Sub PurgeDatabase()

			' Lock the watchdog timer.  
			_watchdogEvt.Reset()
			_purging = True

			Using dBConn As SqlClient.SqlConnection = GalDatabaseHelper.GetNewGalSqlConnection(My.Settings.GalaxyTrackConnectionString)
				Dim kvp As KeyValuePair(Of String, Integer)
				For Each kvp In _configChanges

					' The cutoff is midnight today minus the retention, and the batch size is
					' fixed at 100. PurgeTable opens the connection if it is closed and closes it
					' on exit, so each table reopens it.
					PurgeTable(dBConn, kvp.Key, 100, DateTime.Today.AddDays(-kvp.Value))

				Next

			End Using

			Dim nextStart As DateTime = DateTime.Now
			Dim timSpan As TimeSpan = DateTime.Now.TimeOfDay

			' At 03:00 the next start is 04:00 today, one hour away. At 04:00 or later it is 04:00
			' tomorrow, so a run at 22:30 waits 5.5 hours.
			If timSpan.CompareTo(New TimeSpan(4, 0, 0)) >= 0 Then

				nextStart = DateTime.Now.AddDays(1).Date.AddHours(4)

			Else
				nextStart = DateTime.Now.Date.AddHours(4)

			End If

			Dim nextPurgeIn As TimeSpan = nextStart.Subtract(DateTime.Now)
			_purgeTimer.Interval = nextPurgeIn.TotalMilliseconds
			_purgeTimer.Enabled = True

			' Release watchdog timer
			_watchdogEvt.Set()
			_purging = False

		End Sub

		''' <summary>
		''' Only sets the signal, so the purge itself runs on the manager thread and not on the
		''' timer's thread.
		''' </summary>
		Private Sub OnPurgeTimerElapsed(sender As Object, ee As Timers.ElapsedEventArgs)
			_purge.Set()
		End Sub

		''' <summary>
		''' Returns True once every batch has committed. Failures are logged and fall through to the
		''' default False, and Source is closed on every exit.
		''' </summary>
		Public Shared Function PurgeTable(ByVal Source As IDbConnection, ByVal DeleteSqlCmd As String, ByVal BatchCount As Integer, ByVal PurgeDate As Date) As Boolean
			Try

				If ConnectionState.Closed = Source.State Then Source.Open()
				Dim cmd As IDbCommand = Source.CreateCommand

				cmd.CommandText = DeleteSqlCmd
				Dim batchSize As IDbDataParameter = cmd.CreateParameter
				batchSize.ParameterName = "@batch"
				batchSize.Value = BatchCount
				Dim purgePars As IDbDataParameter = cmd.CreateParameter
				purgePars.ParameterName = "@purgeDate"
				purgePars.DbType = DbType.DateTime2
				purgePars.Value = PurgeDate
				Dim rowCount As IDbDataParameter = cmd.CreateParameter
				rowCount.ParameterName = "@rowCnt"
				rowCount.Direction = ParameterDirection.Output
				rowCount.Value = BatchCount

				cmd.Parameters.Add(batchSize)
				cmd.Parameters.Add(purgePars)
				cmd.Parameters.Add(rowCount)

				' Starting equal to BatchCount makes the loop run at least once. With 250 matching
				' rows and batches of 100, the counts are 100, 100 and 50, so the loop stops after
				' the third batch.
				Dim lastval As Integer = BatchCount
				Dim trn As IDbTransaction = Source.BeginTransaction

				Try

					cmd.Transaction = trn

					' A full batch means more rows may match, so it deletes again; a shorter batch
					' ends the loop. Each batch is committed on its own, so the table is locked for
					' one batch at a time.
					Do While BatchCount = lastval
						cmd.ExecuteNonQuery()
						lastval = Convert.ToInt32(rowCount.Value)
						trn.Commit()
						trn = Source.BeginTransaction
						cmd.Transaction = trn
					Loop

					trn.Commit()
					Return True

				Catch ex As Exception

					' Rollback undoes only the failed batch; the batches already committed stay
					' deleted, and the function returns False.
					Logger.Log(LogLevel.Error, My.Resources.DatabasePurgeError, ex)
					Try
						trn.Rollback()
					Catch ex2 As Exception
						Logger.Log(LogLevel.Error, My.Resources.DatabasePurgeError, ex2)
					End Try

				End Try

			Catch ex As Exception
				Logger.Log(LogLevel.Error, My.Resources.DatabasePurgeError, ex)
			Finally
				Source.Close()
			End Try

		End Function

	End Class

End Namespace
