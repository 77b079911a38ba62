' Hosts a single-instance WCF duplex service that relays station events from a SystemManager's
' StationManager to every client that has registered a callback. The constructor wires five
' StationManager events to handlers. Each handler reads a component code from ResourceDataReader
' and passes it with the station to SubscriberIterator. SubscriberIterator calls the matching
' callback method on each subscriber under a lock and records subscribers whose channel fails. It
' removes them in bulk once the failure list grows past a threshold that is also read from
' resource data.
Imports System.ServiceModel
Imports System.ServiceProcess

Imports RenleTro
Imports RenleTro.GalaxyTRACK.AIM.Managers
Imports GalaxyTRACKHostLibrary
Imports RenleTro.GalaxyTRACK.AIM.SubSystems
Imports App.Instances

Namespace GalaxyTRACK_Host

	<ServiceBehavior(InstanceContextMode:=InstanceContextMode.[Single])> _
	Public Class GalaxyTRACKHostService
		Implements IGalaxyTRACKHostService
        ''' <summary>
        ''' Every access locks this list, so registration and event dispatch never modify or
        ''' enumerate it at the same time.
        ''' </summary>
        Private ReadOnly _callbacks As IList(Of IGalaxyTRACKHostServiceCallback) = New List(Of IGalaxyTRACKHostServiceCallback)()
        ''' <summary>
        ''' Collects callbacks whose calls failed. It persists between events and is emptied only
        ''' when the purge in SubscriberIterator runs.
        ''' </summary>
        Private Shared _failedSubs As List(Of IGalaxyTRACKHostServiceCallback) = New List(Of IGalaxyTRACKHostServiceCallback)()
        Private ReadOnly _scanMgr As SystemManager

		Public Sub New(ByVal ScanMgr As SystemManager)
			_scanMgr = ScanMgr

			' Monitor for STATION changes
			AddHandler _scanMgr.StationManager.StationConnected, AddressOf StationConnected
			AddHandler _scanMgr.StationManager.StationDisconnected, AddressOf StationDisconnected
			AddHandler _scanMgr.StationManager.StationAdded, AddressOf StationAdded
			AddHandler _scanMgr.StationManager.StationConnectionStatusChanged, AddressOf StationConnectionStatusChanged
			AddHandler _scanMgr.StationManager.StationStatusChanged, AddressOf StationStatusChanged

			' The handlers are attached before Start, so events raised once the manager starts
			' already reach this service.
			_scanMgr.StationManager.Start()
		End Sub

		#Region "IGalaxyTRACKService Methods"

		''' <summary>
		''' Returns the Version of the Service
		''' </summary>    
		Public Function GetVersion() As String Implements IGalaxyTRACKHostService.GetVersion
			' This is the version of the running application's assembly.
			Return My.Application.Info.Version.ToString()
		End Function

		''' <summary>
		''' Registers the user for Station changes
		''' </summary>    
		Public Sub RegisterForStationStatus() Implements IGalaxyTRACKHostService.RegisterForStationStatus
			' Takes the duplex channel of the calling client. Each call appends it again without
			' checking, so a client that registers twice receives every event twice.
			Dim callback As IGalaxyTRACKHostServiceCallback = OperationContext.Current.GetCallbackChannel(Of IGalaxyTRACKHostServiceCallback)()

			If callback IsNot Nothing Then
				SyncLock _callbacks
					_callbacks.Add(callback)
				End SyncLock
			End If
		End Sub

		''' <summary>
		''' Returns a list of all stations
		''' </summary>    
		Public Function GetAllStations() As List(Of StationInfo) Implements IGalaxyTRACKHostService.GetAllStations
			If _scanMgr IsNot Nothing Then
				Return _scanMgr.StationManager.GetStationList()
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Attempts to update STATIONS
		''' </summary>    
		Public Function UpdateStationList() As Boolean Implements IGalaxyTRACKHostService.UpdateStationList
			If _scanMgr IsNot Nothing Then
                _scanMgr.StationManager.UpdateStationList()
                ' The result comes from resource data, not from the outcome of the reload.
                Return ResourceDataReader.ReadInt32(1112) <> 0
			Else
                Return ResourceDataReader.ReadInt32(1116) <> 0
			End If
		End Function
        ''' <summary>
        ''' Codes 0 to 4 select StationAdded, StationConnected, StationDisconnected,
        ''' StationStatusChanged or StationConnectionStatusChanged, and any other value calls
        ''' nothing. The callbacks run while the lock is held, so a slow client delays new
        ''' registrations and later events.
        ''' </summary>
        Private Sub SubscriberIterator(ByVal component As Integer, ByVal station As StationInfo)
            SyncLock _callbacks
                For Each callback As IGalaxyTRACKHostServiceCallback In _callbacks
                    Try
                        Select Case component
                            Case 0
                                callback.StationAdded(station)
                            Case 1
                                callback.StationConnected(station)
                            Case 2
                                callback.StationDisconnected(station)
                            Case 3
                                callback.StationStatusChanged(station)
                            Case 4
                                callback.StationConnectionStatusChanged(station)
                        End Select
                    Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
                        ' Only communication faults, timeouts and disposed channels are caught
                        ' here. Any other exception leaves the loop and skips the remaining
                        ' subscribers. The log level, the message prefix and the size of the
                        ' argument array all come from resource data.
                        Logger.Log(CType(ResourceDataReader.ReadInt32(1120), Logger.LogLevel), StringResources.DecodeString(8876) & ex.Message & ex.StackTrace, New Object(ResourceDataReader.ReadInt32(1124) - 1) {})
                        ' A callback that fails in several events is added once per failure.
                        _failedSubs.Add(callback)
                    End Try
                Next

                ' Removal waits until the failure count exceeds the threshold stored at offset
                ' 1128, so a failing client keeps being called until then.
                If _failedSubs.Count > ResourceDataReader.ReadInt32(1128) Then
                    For Each failedSub As IGalaxyTRACKHostServiceCallback In _failedSubs
                        Try
                            ' Remove drops only the first matching entry and returns False when
                            ' none is left, so repeated entries for one callback do no harm.
                            _callbacks.Remove(failedSub)
                        Catch ex As Exception
                        End Try
                    Next

                    _failedSubs.Clear()
                End If
            End SyncLock
        End Sub

		''' <summary>
		''' Used to handle Station connected events
		''' </summary>    
		Private Sub StationConnected(ByVal station As StationInfo)
            ' The handlers differ only in the offset they read for the component code, so which
            ' callback method fires depends on the value stored there.
            SubscriberIterator(ResourceDataReader.ReadInt32(1132), station)
        End Sub

		''' <summary>
		''' Used to handle Station disconnected events
		''' </summary>    
		Private Sub StationDisconnected(ByVal station As StationInfo)
            SubscriberIterator(ResourceDataReader.ReadInt32(1136), station)
		End Sub

		''' <summary>
		''' Used to handle Station added events
		''' </summary>    
		Private Sub StationAdded(ByVal station As StationInfo)
            SubscriberIterator(ResourceDataReader.ReadInt32(1140), station)
        End Sub

		''' <summary>
		''' Used to handle Station Connection Status changed events
		''' </summary>    
		Private Sub StationConnectionStatusChanged(ByVal station As StationInfo)
            SubscriberIterator(ResourceDataReader.ReadInt32(1144), station)
		End Sub

		''' <summary>
		''' Used to handle Station status changed events
		''' </summary>    
		Private Sub StationStatusChanged(ByVal station As StationInfo)
            SubscriberIterator(ResourceDataReader.ReadInt32(1148), station)
		End Sub

		#End Region
	End Class
End Namespace
