' Keeps the host's in-memory roster of reader stations, loaded through DBManager and keyed by
' reader IP address, and runs a worker thread that serves it. ThreadMain retries InitManager every
' five seconds until stations load or exit is signalled, then waits on three handles: queued data
' packets come first, then a station-list reload request, then the exit signal. GalaxyTRACKData
' events arrive on other threads. They find a station by IP and either forward to its
' StationController or create and start one that feeds the shared data queue. The list is guarded
' by SyncLock on itself, and changes are announced through the station events.
Imports System.Net
Imports System.Threading
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.GalaxyTRACK.AIM
Imports GalaxyTRACKHostLibrary
Imports App.Instances


Namespace GalaxyTRACK_Host
Public Class StationManager
    Inherits ThreadManager

    Protected mShutdownInProgress As Boolean
    Protected mDBMgr As DBManager
    ''' <summary>
    ''' Shared roster, also used as the lock object by every reader and writer; ReaderIPAdrs is the
    ''' key used to match entries.
    ''' </summary>
    Protected mStnInfoList As New List(Of StationInfo)
    ''' <summary>
    ''' Created signalled, so the first pass of the main loop after a successful init reloads the
    ''' list once, unless queued packets are drained first.
    ''' </summary>
    Protected mUpdateStationList As New ManualResetEvent(True)
    ''' <summary>
    ''' Filled by each StationController created in the data handlers and drained only by
    ''' ThreadMain. It is created in InitManager and is also one of the wait handles.
    ''' </summary>
    Protected mDataQueue As BlockingQueue(Of Object)
    Const DEFAULT_BLOCKING_QUEUE_CAPACITY As Integer = 50000

    ''' <summary>
    ''' Returns a snapshot copy so callers can enumerate without holding the lock; the StationInfo
    ''' objects themselves are shared with the roster, not cloned.
    ''' </summary>
    Public Function GetStationList() As List(Of StationInfo)
        GetStationList = New List(Of StationInfo)
        SyncLock mStnInfoList
            GetStationList.AddRange(mStnInfoList)
        End SyncLock
    End Function

    ''' <summary>
    ''' Only raises a flag, so any thread may call it; the reload runs later on the worker thread,
    ''' and several calls before it wakes collapse into one reload.
    ''' </summary>
    Public Sub UpdateStationList()
        mUpdateStationList.Set()
    End Sub


#Region "Base Overrides & Overloads"
    Public Overrides ReadOnly Property Name As String
        Get
            Name = StringResources.DecodeString(8947)
        End Get
    End Property


    Protected Overrides Sub ThreadMain()
        Dim Shutdown As Boolean = False
        Dim InitAttempted As Boolean = False
        Dim WaitHandles(2) As WaitHandle

        ' For example, an empty station table makes InitManager return False, so the loop waits up
        ' to 5000 ms on the exit event and tries again; an exit during that wait skips the main
        ' loop.
        Do While Not InitAttempted And Not Shutdown
            InitAttempted = InitManager()

            If Not InitAttempted Then
                If ThreadMain_Exit.WaitOne(5000, False) Then
                    Shutdown = True
                End If
            End If
        Loop

        ' The order here does not set priority; WaitAny only wakes the loop, and the If chain
        ' below decides what is handled first.
        WaitHandles(0) = mDataQueue
        WaitHandles(1) = mUpdateStationList
        WaitHandles(2) = ThreadMain_Exit

        Do While Not Shutdown
            ' The queue is drained one packet per pass before anything else is checked, so a
            ' steady flood of packets delays both reloads and shutdown until it empties.
            If mDataQueue.HasData Then
                OnDataPacketReceived(mDataQueue.Dequeue)
            ElseIf mUpdateStationList.WaitOne(0, False) Then
                ' Resetting before the reload means a request that arrives while ResetAllStations
                ' runs sets the event again and causes another pass instead of being lost.
                mUpdateStationList.Reset()
                ResetAllStations()
            ElseIf ThreadMain_Exit.WaitOne(0, False) Then
                Shutdown = True
            Else
                ' Blocks until any handle is signalled, then the loop rechecks the conditions in
                ' priority order.
                WaitHandle.WaitAny(WaitHandles)
            End If
        Loop

        ' Runs whether the loop ended normally or init never succeeded.
        ShutdownManager()
    End Sub


    ''' <summary>
    ''' Builds a fresh DBManager and queue on each attempt and clears both when no stations load, so
    ''' a retry starts clean. Handlers are subscribed only after the roster exists, so their IP
    ''' lookups have something to find.
    ''' </summary>
    Protected Function InitManager() As Boolean
        Dim InitSuccess As Boolean = False

        mDBMgr = New DBManager()
        LogMessage(LogLevel.Message, StringResources.DecodeString(8976))

        mDataQueue = New BlockingQueue(Of Object)(DEFAULT_BLOCKING_QUEUE_CAPACITY)

        If Not (InitializeAllStations()) Then
            mDBMgr = Nothing
            mDataQueue = Nothing
            InitSuccess = False
        Else
            AddHandler GalaxyTRACKData.ClientStatusUpdate, AddressOf SendStationStatusUpdate_Handler
            AddHandler GalaxyTRACKData.ClientTagObsReceived, AddressOf SendTagObservation_Handler
            AddHandler GalaxyTRACKData.ClientHookObsReceived, AddressOf SendHookObservation_Handler
            AddHandler GalaxyTRACKData.ClientConnectionChanged, AddressOf SendStationConnectionChange_Handler
            InitSuccess = True
        End If

        InitManager = InitSuccess
    End Function

    ''' <summary>
    ''' Unsubscribes first so no new controllers can be created while existing ones are closed, then
    ''' closes controllers, then empties the roster with a StationRemoved event for each entry.
    ''' </summary>
    Protected Sub ShutdownManager()
        mShutdownInProgress = True
        RemoveHandler GalaxyTRACKData.ClientStatusUpdate, AddressOf SendStationStatusUpdate_Handler
        RemoveHandler GalaxyTRACKData.ClientTagObsReceived, AddressOf SendTagObservation_Handler
        RemoveHandler GalaxyTRACKData.ClientHookObsReceived, AddressOf SendHookObservation_Handler
        RemoveHandler GalaxyTRACKData.ClientConnectionChanged, AddressOf SendStationConnectionChange_Handler

        CloseAllStations()
        RemoveAllStations()

        LogMessage(LogLevel.Message, StringResources.DecodeString(9025))
        mDBMgr = Nothing

    End Sub

    ''' <summary>
    ''' Replaces the roster with a new list built from the database. An empty result or any
    ''' exception counts as failure, which makes ThreadMain retry.
    ''' </summary>
    Protected Function InitializeAllStations() As Boolean
        Dim InitSuccess As Boolean = False
        Try
            Dim StnCfgList As List(Of StationConfig)

            StnCfgList = mDBMgr.GetStationList
            If (StnCfgList.Count > 0) Then
                mStnInfoList = New List(Of StationInfo)()
                For Each StnCfg As StationConfig In StnCfgList
                    Dim StnInfo As StationInfo = New StationInfo(StnCfg)

                    mStnInfoList.Add(StnInfo)

                    RaiseEvent StationAdded(StnInfo)
                Next

                InitSuccess = True
            Else
                InitSuccess = False
            End If
        Catch ex As Exception

            LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9084), ex)
            InitSuccess = False

        End Try

        InitializeAllStations = InitSuccess
    End Function

    Protected Sub ResetAllStations()

        Try
            SyncLock mStnInfoList
                Dim StnCfgList As List(Of StationConfig)
                Dim RemoveList As New List(Of StationInfo)

                StnCfgList = mDBMgr.GetStationList

                For Each cStnInfo As StationInfo In mStnInfoList
                    Dim matchFound As Boolean = False

                    For Each StnCfg As StationConfig In StnCfgList

                        If StnCfg.ReaderIPAdrs = cStnInfo.StnConfig.ReaderIPAdrs Then
                            ' Because IP is the key, only Name, Description and StationAlias are
                            ' copied onto the existing entry; any other differing fields are left
                            ' as they were.
                            If StnCfg <> cStnInfo.StnConfig Then
                                'The station may have been modified.
                                '   Send a NewStatus update.
                                cStnInfo.StnConfig.Name = StnCfg.Name
                                cStnInfo.StnConfig.Description = StnCfg.Description
                                cStnInfo.StnConfig.StationAlias = StnCfg.StationAlias
                                If cStnInfo.StnCtrl IsNot Nothing Then
                                    cStnInfo.StnCtrl.UpdateStationConfig(cStnInfo.StnConfig)
                                End If
                            End If
                            'Send the Station Info for each matched station to be refreshed in the host's station tab
                            RaiseEvent StationModified(cStnInfo)

                            matchFound = True
                            Exit For
                        End If

                    Next

                    ' Removals are collected and applied after the loop because removing from
                    ' mStnInfoList inside its own For Each would break the enumeration.
                    If Not matchFound Then
                        'This station was not found in the DB so it must have been removed.
                        RemoveList.Add(cStnInfo)
                    End If
                Next
                'Remove the deleted stations by closing/shutting-down their connection.
                For Each cStnInfo As StationInfo In RemoveList
                    If cStnInfo.StnCtrl IsNot Nothing Then
                        cStnInfo.StnCtrl.Dispose()
                        cStnInfo.StnCtrl = Nothing
                    End If
                    'Remove the StationInfo from the list
                    mStnInfoList.Remove(cStnInfo)

                    RaiseEvent StationRemoved(cStnInfo)
                Next
                'Add any new stations to the list
                For Each StnCfg As StationConfig In StnCfgList
                    Dim matchFound As Boolean = False

                    ' This pass runs after removals, so it compares against the roster as it now
                    ' stands.
                    For Each cStnInfo As StationInfo In mStnInfoList

                        If StnCfg.ReaderIPAdrs = cStnInfo.StnConfig.ReaderIPAdrs Then
                            'A matching StationInfo already exists. Just exit.
                            matchFound = True
                            Exit For
                        End If

                    Next
                    'The StationInfo was not in the list yet. Add it now.
                    If Not matchFound Then
                        Dim StnInfo As New StationInfo(StnCfg)

                        mStnInfoList.Add(StnInfo)

                        RaiseEvent StationAdded(StnInfo)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9195), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Calls Close with a 20000 argument on each controller but leaves StnCtrl set. One Try wraps
    ''' the whole loop, so an exception from one controller skips closing the rest.
    ''' </summary>
    Protected Sub CloseAllStations()
        Try
            SyncLock mStnInfoList
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnCtrl IsNot Nothing Then
                        LogMessage(LogLevel.Message, StringResources.DecodeString(9296), StnInfo.StnCtrl.ToString())
                        StnInfo.StnCtrl.Close(20000)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9385), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Repeatedly takes the head entry, raising StationRemoved before removing it, so handlers
    ''' still see the station in the list. Controllers are not disposed here.
    ''' </summary>
    Protected Sub RemoveAllStations()

        SyncLock mStnInfoList
            Do Until (mStnInfoList.Count <= 0)

                RaiseEvent StationRemoved(mStnInfoList(0))
                mStnInfoList.RemoveAt(0)
            Loop
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parsing and reformatting lets textually different spellings of one address compare equal to
    ''' the stored ReaderIPAdrs text. Input that fails to parse becomes the text of IPAddress.None.
    ''' The result is Nothing when no station matches.
    ''' </summary>
    Protected Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
        Dim SearchStnInfo As StationInfo

        Try
            IPAdrs = (IPAddress.Parse(IPAdrs)).ToString
        Catch ex As Exception
            IPAdrs = (IPAddress.None).ToString
        End Try

        Try
            SyncLock mStnInfoList
                'Do a linear search for the station info with the specified IP Address
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnConfig.ReaderIPAdrs = IPAdrs Then
                        'We found a match.
                        SearchStnInfo = StnInfo
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9486), ex)
        End Try

        LookupStationByIPAddress = SearchStnInfo
    End Function

    ''' <summary>
    ''' Dispatches queued packets by runtime type. StationStatusEvent packets update station state;
    ''' types other than TagObservation are logged as unknown, and Nothing is ignored.
    ''' </summary>
    Protected Sub OnDataPacketReceived(ByVal DataPkt As Object)
        If DataPkt IsNot Nothing Then
            Try
                If TypeOf DataPkt Is TagObservation Then
                ElseIf TypeOf DataPkt Is StationStatusEvent Then
                    OnStationStatusEvent(CType(DataPkt, StationStatusEvent))
                Else
                    OnUnknownDataPacket(DataPkt)
                End If
            Catch ex As Exception
                LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9603), ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the new status on the matching station, logs the changes, then raises events.
    ''' Enabled, running or reader-online changes raise StationStatusChanged. An online change
    ''' raises StationConnectionStatusChanged followed by StationConnected or StationDisconnected,
    ''' chosen by the new IsOnLine. Events for an unknown IP are dropped.
    ''' </summary>
    Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
        If StnStatusEvent IsNot Nothing Then
            Try
                Dim StnCfg As StationConfig = StnStatusEvent.StnConfig
                Dim StnInfo As StationInfo = LookupStationByIPAddress(StnCfg.ReaderIPAdrs)

                If StnInfo IsNot Nothing Then
                    StnInfo.StnStatus = StnStatusEvent.NewStatus
                    LogStationStatusEvent(StnStatusEvent)

                    If StnStatusEvent.IsEnabledChanged _
                            Or StnStatusEvent.IsRunningChanged _
                                Or StnStatusEvent.ReaderOnLineChanged Then
                        RaiseEvent StationStatusChanged(StnInfo)
                    End If

                    If StnStatusEvent.IsOnLineChanged Then
                        RaiseEvent StationConnectionStatusChanged(StnInfo)
                        If StnInfo.StnStatus.IsOnLine Then
                            RaiseEvent StationConnected(StnInfo)
                        Else
                            RaiseEvent StationDisconnected(StnInfo)
                        End If
                    End If

                End If
            Catch ex As Exception
                LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9712), ex)
            End Try
        End If
    End Sub

    Protected Sub OnUnknownDataPacket(ByVal DataPkt As Object)
        If DataPkt IsNot Nothing Then
            Try
                ' Truncated so a long description cannot flood the log; for example, a
                ' 55-character string is logged as its first 40 characters.
                Dim DataPktTypeName As String = DataPkt.ToString()
                If DataPktTypeName.Length > 40 Then
                    DataPktTypeName = DataPktTypeName.Substring(0, 40)
                End If
                LogMessage(LogLevel.Warning, StringResources.DecodeString(9821), DataPktTypeName)
            Catch ex As Exception
                LogMessage(Logger.LogLevel.Error, StringResources.DecodeString(9904), ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The four checks are independent, so one event can write up to four Notice lines, one per
    ''' changed flag, each with the station's name.
    ''' </summary>
    Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
        Dim EventMsg As String

        If StnStatusEvent.IsOnLineChanged Then
            If StnStatusEvent.NewStatus.IsOnLine Then
                EventMsg = String.Format(StringResources.DecodeString(10011), StnStatusEvent.StnConfig.Name)
            Else
                EventMsg = String.Format(StringResources.DecodeString(10084), StnStatusEvent.StnConfig.Name)
            End If
            LogMessage(LogLevel.Notice, EventMsg)
        End If

        If StnStatusEvent.IsEnabledChanged Then
            If StnStatusEvent.NewStatus.IsEnabled Then
                EventMsg = String.Format(StringResources.DecodeString(10159), StnStatusEvent.StnConfig.Name)
            Else
                EventMsg = String.Format(StringResources.DecodeString(10232), StnStatusEvent.StnConfig.Name)
            End If
            LogMessage(LogLevel.Notice, EventMsg)

        End If

        If StnStatusEvent.IsRunningChanged Then
            If StnStatusEvent.NewStatus.IsRunning Then
                EventMsg = String.Format(StringResources.DecodeString(10307), StnStatusEvent.StnConfig.Name)
            Else
                EventMsg = String.Format(StringResources.DecodeString(10386), StnStatusEvent.StnConfig.Name)
            End If
            LogMessage(LogLevel.Notice, EventMsg)

        End If

        If StnStatusEvent.ReaderOnLineChanged Then
            If StnStatusEvent.NewStatus.ReaderIsOnLine Then
                EventMsg = String.Format(StringResources.DecodeString(10449), StnStatusEvent.StnConfig.Name)
            Else
                EventMsg = String.Format(StringResources.DecodeString(10546), StnStatusEvent.StnConfig.Name)
            End If
            LogMessage(LogLevel.Notice, EventMsg)
        End If

    End Sub

    Protected Sub SendStatusChangedEmail(ByVal StnStatusEvent As StationStatusEvent)

    End Sub
#End Region


#Region "Station Events"
    Public Delegate Sub StationConnectionStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationUpdateDelegate(ByVal StnInfo As StationInfo)

    ''' <summary>
    ''' All of these are raised on the manager's worker thread. Handlers run there, and queue
    ''' processing waits for them to return.
    ''' </summary>
    Public Event StationAdded As StationUpdateDelegate
    Public Event StationModified As StationUpdateDelegate
    Public Event StationRemoved As StationUpdateDelegate
    Public Event StationConnectionStatusChanged As StationConnectionStatusChangedDelegate
    Public Event StationStatusChanged As StationStatusChangedDelegate
    Public Event StationConnected As StationUpdateDelegate
    Public Event StationDisconnected As StationUpdateDelegate
#End Region


#Region "Galaxy Track Data Events"
    ''' <summary>
    ''' When the station already has a controller, a StationStatus built from the arguments is
    ''' forwarded. Otherwise the first status report for a known station creates and starts a
    ''' controller that writes into mDataQueue, which feeds ThreadMain.
    ''' </summary>
    Private Sub SendStationStatusUpdate_Handler(ByVal sender As Object,
                                                ByVal IPAdrs As String,
                                                ByVal CurrentTime As TimeSpan,
                                                ByVal IsRunning As Boolean,
                                                ByVal IsEnabled As Boolean,
                                                ByVal IsOnline As Boolean)

        Dim StnInfo As StationInfo = LookupStationByIPAddress(IPAdrs)

        If StnInfo IsNot Nothing Then

            If Not (StnInfo.StnCtrl Is Nothing) Then
                Dim StnStatus As StationStatus
                StnStatus = New StationStatus(CurrentTime, IsRunning, IsEnabled, IsOnline)
                StnInfo.StnCtrl.SendStatusChangedUpdate(StnStatus)
            Else
                ' Under the list's lock, so a racing event or a reload cannot leave a second
                ' controller, or one for a station already removed.
                SyncLock mStnInfoList
                    ' The second Is Nothing check under the lock stops two racing events from both
                    ' creating controllers. The Contains check stops a controller being attached
                    ' to an entry that a reload just removed.
                    If StnInfo.StnCtrl Is Nothing AndAlso mStnInfoList.Contains(StnInfo) Then
                        StnInfo.StnCtrl = New StationController(StnInfo.StnConfig, mDataQueue)
                        Call StnInfo.StnCtrl.Start()
                    End If
                End SyncLock
            End If


        End If
    End Sub

    ''' <summary>
    ''' Stamps the observation with the station's alias when one is set, else its Name, and forwards
    ''' it only if a controller exists. An unknown IP leaves TagObs untouched.
    ''' </summary>
    Private Sub SendTagObservation_Handler(ByVal IPAdrs As String, ByVal TagObs As RenleTro.GalaxyTRACK.AIM.TagObservation)
        Dim StnInfo As StationInfo = LookupStationByIPAddress(IPAdrs)

        If StnInfo IsNot Nothing Then
            If Not (String.IsNullOrEmpty(StnInfo.StnConfig.StationAlias)) Then
                TagObs.StationName = StnInfo.StnConfig.StationAlias
            Else
                TagObs.StationName = StnInfo.StnConfig.Name
            End If
            If StnInfo.StnCtrl IsNot Nothing Then
                StnInfo.StnCtrl.SendTagObservation(TagObs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same stamping and forwarding rule as for tag observations, applied to hook observations.
    ''' </summary>
    Private Sub SendHookObservation_Handler(ByVal IPAdrs As String, ByVal HkObs As RenleTro.GalaxyTRACK.AIM.HookObservation)
        Dim StnInfo As StationInfo = LookupStationByIPAddress(IPAdrs)

        If StnInfo IsNot Nothing Then
            If Not (String.IsNullOrEmpty(StnInfo.StnConfig.StationAlias)) Then
                HkObs.StationName = StnInfo.StnConfig.StationAlias
            Else
                HkObs.StationName = StnInfo.StnConfig.Name
            End If
            If StnInfo.StnCtrl IsNot Nothing Then
                StnInfo.StnCtrl.SendHookObservation(HkObs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards a fresh StationStatus with only IsOnLine set and the other fields left at their
    ''' defaults. When there is no controller, one is created only on an online report; an offline
    ''' report for such a station does nothing.
    ''' </summary>
    Private Sub SendStationConnectionChange_Handler(ByVal IPAdrs As String, ByVal IsOnline As Boolean)
        Dim StnInfo As StationInfo = LookupStationByIPAddress(IPAdrs)

        If StnInfo IsNot Nothing Then

            If StnInfo.StnCtrl IsNot Nothing Then
                Dim StnStatus As StationStatus = New StationStatus()
                StnStatus.IsOnLine = IsOnline
                StnInfo.StnCtrl.SendStatusChangedUpdate(StnStatus)
            Else
                SyncLock mStnInfoList
                    ' Rechecked under the lock for the same race and removal reasons as in the
                    ' status handler.
                    If IsOnline AndAlso StnInfo.StnCtrl Is Nothing AndAlso mStnInfoList.Contains(StnInfo) Then
                        StnInfo.StnCtrl = New StationController(StnInfo.StnConfig, mDataQueue)
                        Call StnInfo.StnCtrl.Start()
                    End If
                End SyncLock
            End If


        End If
    End Sub

#End Region

End Class
End Namespace
