' Stand-in for the maker's RenleTro framework library (not to be had): a manager that runs ThreadMain on
' its own thread, and the blocking queue the managers share.
Imports System.Runtime.CompilerServices
Imports RenleTro.Logger

Namespace RenleTro.Threading

    Public MustInherit Class ThreadManager

        Private ReadOnly mExitEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        ''' <summary>One exit event under the three names the managers use.</summary>
        Protected ReadOnly Property ThreadMain_Exit As WaitHandle
            Get
                Return mExitEvent
            End Get
        End Property

        Protected ReadOnly Property ManagerShutdownRequest As WaitHandle
            Get
                Return mExitEvent
            End Get
        End Property

        Protected ReadOnly Property ThreadShouldExitWaitHandle As WaitHandle
            Get
                Return mExitEvent
            End Get
        End Property

        Protected Function TimedWaitForExitRequest(ByVal Milliseconds As Integer) As Boolean
            Return mExitEvent.WaitOne(Milliseconds)
        End Function

        Public Sub Start()
            mExitEvent.Reset()
            mThread = New Thread(AddressOf Run) With {.Name = Name, .IsBackground = True}
            mThread.Start()
            Logger.Log(LogLevel.Information, "[{0}] started", LogName)
        End Sub

        Public Sub [Stop]()
            mExitEvent.Set()
            If mThread IsNot Nothing Then mThread.Join()
            mThread = Nothing
            Logger.Log(LogLevel.Information, "[{0}] stopped", LogName)
        End Sub

        Private ReadOnly Property LogName As String
            Get
                Return If(String.IsNullOrEmpty(Name), Me.GetType().Name, Name)
            End Get
        End Property

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                LogException(LogLevel.Exception, ex)
            End Try
        End Sub

        Protected Sub LogMessage(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Logger.Log(Level, "[" & LogName & "] " & Format, Args)
        End Sub

        Protected Sub LogException(ByVal Level As LogLevel, ByVal ex As Exception)
            Logger.Log(Level, "[" & LogName & "] " & ex.ToString())
        End Sub

        Protected Sub LogException(ByVal Level As LogLevel, ByVal ex As Exception, ByVal Format As String, ByVal ParamArray Args() As Object)
            LogMessage(Level, Format & ": " & ex.Message.Replace("{", "{{").Replace("}", "}}"), Args)
        End Sub

    End Class

    Public Module ThreadManagerExtensions
        <Extension()>
        Public Sub MarkThreadStart(ByVal Manager As ThreadManager)
            Logger.Log(LogLevel.Information, "[{0}] thread started", Manager.Name)
        End Sub

        <Extension()>
        Public Sub MarkThreadStop(ByVal Manager As ThreadManager)
            Logger.Log(LogLevel.Information, "[{0}] thread stopped", Manager.Name)
        End Sub
    End Module

    ''' <summary>A bounded queue that is a WaitHandle, signalled while it holds data.</summary>
    Public Class BlockingQueue(Of T)
        Inherits WaitHandle

        Private ReadOnly mQueue As New Queue(Of T)
        Private ReadOnly mHasData As New ManualResetEvent(False)
        Private ReadOnly mCapacity As Integer

        Public Sub New(ByVal Capacity As Integer)
            mCapacity = Capacity
            SafeWaitHandle = mHasData.SafeWaitHandle
        End Sub

        Public ReadOnly Property HasData As Boolean
            Get
                SyncLock mQueue
                    Return mQueue.Count > 0
                End SyncLock
            End Get
        End Property

        ''' <summary>False when the queue is full.</summary>
        Public Function Enqueue(ByVal Item As T) As Boolean
            SyncLock mQueue
                If mQueue.Count >= mCapacity Then Return False
                mQueue.Enqueue(Item)
                mHasData.Set()
                Return True
            End SyncLock
        End Function

        ''' <summary>Waits for an item.</summary>
        Public Function Dequeue() As T
            Do
                SyncLock mQueue
                    If mQueue.Count > 0 Then
                        Dequeue = mQueue.Dequeue()
                        If mQueue.Count = 0 Then mHasData.Reset()
                        Return Dequeue
                    End If
                End SyncLock
                mHasData.WaitOne()
            Loop
        End Function
    End Class

End Namespace
