Imports System.Runtime.Serialization

Namespace GalaxyTRACKHostLibrary

    ''' <summary>
    ''' One StationConfig row. ReaderIPAdrs is the station's IP address, by which it is found.
    ''' </summary>
    <DataContract()>
    Public Class StationConfig
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property Constants As String
        <DataMember()> Public Property StationAlias As String
        <DataMember()> Public Property ReaderIPAdrs As String

        Public Shared Operator =(ByVal Left As StationConfig, ByVal Right As StationConfig) As Boolean
            If Left Is Nothing OrElse Right Is Nothing Then Return Left Is Right
            Return Left.Name = Right.Name AndAlso Left.Description = Right.Description AndAlso
                Left.Constants = Right.Constants AndAlso Left.StationAlias = Right.StationAlias AndAlso
                Left.ReaderIPAdrs = Right.ReaderIPAdrs
        End Operator

        Public Shared Operator <>(ByVal Left As StationConfig, ByVal Right As StationConfig) As Boolean
            Return Not Left = Right
        End Operator
    End Class

    ''' <summary>
    ''' A station's state. A status built from the station's own report counts it as on line.
    ''' </summary>
    <DataContract()>
    Public Class StationStatus
        <DataMember()> Public Property UpTime As TimeSpan
        <DataMember()> Public Property IsEnabled As Boolean
        <DataMember()> Public Property IsRunning As Boolean
        <DataMember()> Public Property ReaderIsOnLine As Boolean
        <DataMember()> Public Property IsOnLine As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderIsOnLine As Boolean)
            Me.UpTime = UpTime
            Me.IsEnabled = IsEnabled
            Me.IsRunning = IsRunning
            Me.ReaderIsOnLine = ReaderIsOnLine
            Me.IsOnLine = True
        End Sub
    End Class

    ''' <summary>
    ''' What the host clients see of a station; its controller stays on the host.
    ''' </summary>
    <DataContract()>
    Public Class StationInfo
        <DataMember()> Public Property StnConfig As StationConfig
        <DataMember()> Public Property StnStatus As StationStatus
        Public Property StnCtrl As StationController

        Public Sub New(ByVal StnConfig As StationConfig)
            Me.StnConfig = StnConfig
            Me.StnStatus = New StationStatus()
        End Sub
    End Class

    ''' <summary>
    ''' A station's new status and which of its flags changed.
    ''' </summary>
    Public Class StationStatusEvent
        Public Property StnConfig As StationConfig
        Public Property NewStatus As StationStatus
        Public Property IsOnLineChanged As Boolean
        Public Property IsEnabledChanged As Boolean
        Public Property IsRunningChanged As Boolean
        Public Property ReaderOnLineChanged As Boolean
    End Class

End Namespace
