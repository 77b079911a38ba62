Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro.Threading

Namespace GalaxyTRACKHostLibrary

    ''' <summary>
    ''' Passes one station's status changes and observations to the station manager's queue.
    ''' </summary>
    Public Class StationController
        Implements IDisposable

        Private mStnConfig As StationConfig
        Private ReadOnly mDataQueue As BlockingQueue(Of Object)
        ''' <summary>
        ''' Starts with every flag False, so the first status with any flag True counts as a change.
        ''' One example is a status from the reporting constructor, which sets IsOnLine True.
        ''' </summary>
        Private mLastStatus As New StationStatus()
        ''' <summary>
        ''' False until Start, and again after Close or Dispose; while False, Post adds nothing to
        ''' the queue.
        ''' </summary>
        Private mRunning As Boolean

        Public Sub New(ByVal StnConfig As StationConfig, ByVal DataQueue As BlockingQueue(Of Object))
            mStnConfig = StnConfig
            mDataQueue = DataQueue
        End Sub

        Public Sub UpdateStationConfig(ByVal StnConfig As StationConfig)
            ' Events posted after this carry the new config; events already queued keep the object
            ' they were built with.
            mStnConfig = StnConfig
        End Sub

        Public Sub Start()
            mRunning = True
        End Sub

        Public Function Close(ByVal TimeoutMs As Integer) As Boolean
            mRunning = False
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mRunning = False
        End Sub

        ''' <summary>
        ''' Posts a StationStatusEvent when the status differs from the last one; True when posted.
        ''' </summary>
        Public Function SendStatusChangedUpdate(ByVal NewStatus As StationStatus) As Boolean
            ' The event is built before mLastStatus is overwritten, so each flag compares the new
            ' status with the previous one. UpTime is not compared, so a status that differs only
            ' in UpTime posts nothing.
            Dim StatusEvent As New StationStatusEvent With {
                .StnConfig = mStnConfig,
                .NewStatus = NewStatus,
                .IsOnLineChanged = NewStatus.IsOnLine <> mLastStatus.IsOnLine,
                .IsEnabledChanged = NewStatus.IsEnabled <> mLastStatus.IsEnabled,
                .IsRunningChanged = NewStatus.IsRunning <> mLastStatus.IsRunning,
                .ReaderOnLineChanged = NewStatus.ReaderIsOnLine <> mLastStatus.ReaderIsOnLine}
            ' The last status is replaced even when nothing is posted or the post fails, so a
            ' change lost that way is not sent again by a later identical status.
            mLastStatus = NewStatus
            If Not (StatusEvent.IsOnLineChanged Or StatusEvent.IsEnabledChanged Or StatusEvent.IsRunningChanged Or StatusEvent.ReaderOnLineChanged) Then Return False
            Return Post(StatusEvent)
        End Function

        Public Function SendTagObservation(ByVal TagObs As TagObservation) As Boolean
            Return Post(TagObs)
        End Function

        Public Function SendHookObservation(ByVal HkObs As HookObservation) As Boolean
            Return Post(HkObs)
        End Function

        Private Function Post(ByVal DataPkt As Object) As Boolean
            ' AndAlso leaves the queue untouched when the controller is not running; otherwise the
            ' result is whatever the queue's Enqueue returns.
            Return mRunning AndAlso mDataQueue.Enqueue(DataPkt)
        End Function
    End Class

End Namespace
