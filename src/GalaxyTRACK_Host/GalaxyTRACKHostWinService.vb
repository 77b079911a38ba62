Imports System.ServiceModel
Imports System.ServiceProcess
Imports RenleTro.GalaxyTRACK.AIM.Managers

Namespace GalaxyTRACK_Host

    ''' <summary>
    ''' The Windows service: opens the host clients' and the stations' WCF services and runs the
    ''' managers beside them.
    ''' </summary>
    Public Class GalaxyTRACKHostWinService
        Inherits ServiceBase

        Private mSystemManager As SystemManager
        Private mHostServiceHost As ServiceHost
        Private mDataServiceHost As ServiceHost
        Private mPurgeManager As DatabasePurgeManager
        Private mSnapshotManager As DataSnapshotManager

        Public Shared Sub Main()
            ServiceBase.Run(New GalaxyTRACKHostWinService())
        End Sub

        Public Sub New()
            ServiceName = "GalaxyTRACK_Host"
        End Sub

        Protected Overrides Sub OnStart(ByVal args() As String)
            RenleTro.Data.SqlConnectionManager.DefaultConnectionString = My.Settings.GalaxyTrackConnectionString

            mSystemManager = New SystemManager()
            ' Hosting an instance makes WCF serve every client with this one object, which holds
            ' mSystemManager. WCF requires that instance's service behaviour to use
            ' InstanceContextMode.Single.
            mHostServiceHost = New ServiceHost(New GalaxyTRACKHostService(mSystemManager))
            mHostServiceHost.Open()
            ' Hosted by type, so WCF creates the GalaxyTRACKData objects itself, and none of them
            ' receives mSystemManager from here.
            mDataServiceHost = New ServiceHost(GetType(GalaxyTRACKData))
            mDataServiceHost.Open()

            mPurgeManager = New DatabasePurgeManager()
            mPurgeManager.Start()

            If Not My.Settings.IsMasterServer Then
                ' The split does not trim, so "A, B" gives the names "A" and " B". On the master
                ' server no snapshot manager is made and the field stays Nothing, which OnStop
                ' checks.
                mSnapshotManager = New DataSnapshotManager(My.Settings.SnapshotSrcSqlConnectionString, My.Settings.GalaxyTrackConnectionString,
                                                           My.Settings.SnapshotTableNames.Split(","c).ToList())
                mSnapshotManager.Start()
            End If
        End Sub

        Protected Overrides Sub OnStop()
            ' The stations' data host is closed first, waiting up to 5 seconds for calls in
            ' progress, and the client host is then aborted without waiting. The managers are
            ' stopped only after both hosts have stopped taking calls.
            mDataServiceHost.Close(TimeSpan.FromSeconds(5))
            mHostServiceHost.Abort()
            mSystemManager.StationManager.Stop()
            mPurgeManager.Stop()
            If mSnapshotManager IsNot Nothing Then mSnapshotManager.Stop()
        End Sub

    End Class

End Namespace
