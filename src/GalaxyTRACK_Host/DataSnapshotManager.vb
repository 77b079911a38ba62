' Copies a configured list of tables from a source SQL Server database to a destination one on a
' background thread, either on a schedule or on demand. The constructor rebuilds both connection
' strings and seeds the table list, and the setters can replace them later under a shared lock.
' ThreadMain waits for an exit request, a forced-snapshot signal or the due time, then calls
' GetTableSnapshots, which opens both connections and copies each table through
' SqlCopyTableFromSrcToDst. A fully successful run schedules the next one after
' CopyHostTablesDelaySeconds, and any failure schedules it after CopyHostTablesRetrySeconds.
Imports System.Threading

Imports RenleTro.Logger
Imports RenleTro.ExceptionHelper
Imports RenleTro.Threading

Imports System.Data.SqlClient

Namespace GalaxyTRACK_Host
Public Class DataSnapshotManager
    Inherits ThreadManager

    ''' <summary>
    ''' GetTableSnapshots holds this lock for the whole copy, so callers of the setters block until
    ''' a running snapshot finishes.
    ''' </summary>
    Protected mLockObject As New Object
    ''' <summary>
    ''' A manual-reset event stays signalled until ThreadMain resets it, so several
    ''' PerformDataSnapshotNow calls made before the thread notices collapse into a single snapshot.
    ''' </summary>
    Protected mForceSnapshotEvent As New ManualResetEvent(False)

    Protected mSrcSqlConnStr As String
    Protected mDstSqlConnStr As String
    Protected mTableNames As List(Of String)
    Protected mNextCopyHostTableTime As DateTime
    Protected mCopyingTables As Boolean = False

    Public Sub New(ByVal SrcSqlConnStr As String, ByVal DstSqlConnStr As String, Optional ByVal InitTableNames As List(Of String) = Nothing)
        MyBase.New()

        Call SetSqlConnectionStrings(SrcSqlConnStr, DstSqlConnStr)
        Call SetTableNames(InitTableNames)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Data Snapshot Manager"
        End Get
    End Property

    Public ReadOnly Property NextCopyHostTableTime As DateTime
        Get
            Return mNextCopyHostTableTime
        End Get
    End Property
    Public ReadOnly Property CopyingTables As Boolean
        Get
            Return mCopyingTables
        End Get
    End Property

    Public Sub SetSqlConnectionStrings(ByVal SrcSqlConnStr As String, ByVal DstSqlConnStr As String)
        Dim SrcSqlConnBuilder = New SqlClient.SqlConnectionStringBuilder(SrcSqlConnStr)
        Dim DstSqlConnBuilder = New SqlClient.SqlConnectionStringBuilder(DstSqlConnStr)

        ' Whatever the caller passed, both strings end up with MultipleActiveResultSets enabled,
        ' and only the destination also gets its ConnectTimeout from SecondsToWaitForResponse.
        SrcSqlConnBuilder.MultipleActiveResultSets = True
        DstSqlConnBuilder.MultipleActiveResultSets = True
        DstSqlConnBuilder.ConnectTimeout = SecondsToWaitForResponse

        SyncLock mLockObject
            mSrcSqlConnStr = SrcSqlConnBuilder.ToString
            mDstSqlConnStr = DstSqlConnBuilder.ToString
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the whole list. Names are trimmed and exact duplicates are dropped, so {" A", "A ",
    ''' "B"} becomes {"A", "B"}, and Nothing yields an empty list.
    ''' </summary>
    Public Sub SetTableNames(ByVal TableNames As List(Of String))
        SyncLock mLockObject
            mTableNames = New List(Of String)
            If TableNames IsNot Nothing Then
                For Each TableName In TableNames
                    TableName = TableName.Trim
                    If Not mTableNames.Contains(TableName) Then
                        mTableNames.Add(TableName)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike SetTableNames, this does not trim the name, so "A " is added next to an existing "A".
    ''' </summary>
    Public Sub AddTable(ByVal TableName As String)
        SyncLock mLockObject
            If Not mTableNames.Contains(TableName) Then
                mTableNames.Add(TableName)
            End If
        End SyncLock
    End Sub

    Public Sub PerformDataSnapshotNow()
        mForceSnapshotEvent.Set()
    End Sub

    Protected Overrides Sub ThreadMain()
        LogMessage(LogLevel.InformationalMessage, "Thread starting...")

        ' WaitAny returns as soon as either handle signals, or after 250 ms, so the due time is
        ' rechecked about four times a second.
        Dim WaitHandles = {ThreadShouldExitWaitHandle, mForceSnapshotEvent}
        Dim ExitThread As Boolean = False

        ' The first snapshot waits the full delay instead of running as soon as the thread starts.
        mNextCopyHostTableTime = DateTime.Now.AddSeconds(CopyHostTablesDelaySeconds)

        Do
            Try
                ' The exit check comes first, so an exit request wins over a pending forced
                ' snapshot.
                If TimedWaitForExitRequest(0) Then
                    ExitThread = True
                ElseIf mForceSnapshotEvent.WaitOne(0) OrElse DateTime.Now >= mNextCopyHostTableTime Then
                    ' The event is reset before copying, so a request that arrives during the copy
                    ' stays set and triggers another run straight afterwards.
                    mForceSnapshotEvent.Reset()
                    If GetTableSnapshots() Then
                        mNextCopyHostTableTime = DateTime.Now.AddSeconds(CopyHostTablesDelaySeconds)
                    Else
                        mNextCopyHostTableTime = DateTime.Now.AddSeconds(CopyHostTablesRetrySeconds)
                    End If
                Else
                    WaitHandle.WaitAny(WaitHandles, 250)
                End If

            Catch ex As Exception
                ' The exception is logged and the loop keeps going, so only an exit request ends
                ' the thread.
                LogException(LogLevel.Exception, ex)
            End Try

        Loop While Not ExitThread

        LogMessage(LogLevel.InformationalMessage, "Thread ending...")
    End Sub

    ''' <summary>
    ''' Returns True only if both connections open and every table copies. A failed table is logged
    ''' and counted without stopping the others, and an empty table list returns True.
    ''' </summary>
    Public Function GetTableSnapshots() As Boolean
        mCopyingTables = True
        Dim SrcSqlConn As SqlConnection = Nothing
        Dim DstSqlConn As SqlConnection = Nothing
        Try
            Dim CopyFailures As Integer = 0

            SyncLock mLockObject
                SrcSqlConn = New SqlConnection(mSrcSqlConnStr)
                Try
                    SrcSqlConn.Open()
                Catch ex As Exception
                    LogException(LogLevel.Exception, ex, "Exception while opening source SQL connection to {0}", SrcSqlConn.DataSource)
                    ' Returning inside SyncLock still releases the lock.
                    Return False
                End Try

                DstSqlConn = New SqlConnection(mDstSqlConnStr)
                Try
                    DstSqlConn.Open()
                Catch ex As Exception
                    LogException(LogLevel.Exception, ex, "Exception while opening destination SQL connection to {0}", DstSqlConn.DataSource)
                    Return False
                End Try

                For Each TableName In mTableNames
                    If Not SqlCopyTableFromSrcToDst(SrcSqlConn, DstSqlConn, TableName) Then
                        CopyFailures += 1
                        LogMessage(LogLevel.Warning, "Failed to copy table '{0}'", TableName)
                    End If
                Next
            End SyncLock

            Return (CopyFailures = 0)

        Catch ex As Exception
            LogException(LogLevel.Exception, ex, "Exception while updating host tables")
            Return False
        Finally
            ' This runs on every early Return too, so the flag never stays set and both
            ' connections go back to the pool.
            mCopyingTables = False
            If SrcSqlConn IsNot Nothing Then SrcSqlConn.Dispose()
            If DstSqlConn IsNot Nothing Then DstSqlConn.Dispose()
        End Try
    End Function

End Class
End Namespace
