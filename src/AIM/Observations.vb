Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' A station's tag reading. TagInRange or TagOutOfRange carries the reading itself; TagData the
    ''' captured transaction fields that DBManager queues.
    ''' </summary>
    <DataContract()>
    Public Class TagObservation
        ''' <summary>
        ''' No DataMember sets a Name, so each wire name is the property name, and renaming a
        ''' property here changes the contract that stations send.
        ''' </summary>
        <DataMember()> Public Property RecordId As Long
        <DataMember()> Public Property Timestamp As DateTimeOffset
        <DataMember()> Public Property TagID As String
        <DataMember()> Public Property PartNumber As String
        <DataMember()> Public Property TagInRange As TagReading
        <DataMember()> Public Property TagOutOfRange As TagReading
        <DataMember()> Public Property TagData As TagTransactionData
        <DataMember()> Public Property RdgId As String
        <DataMember()> Public Property StationName As String
        <DataMember()> Public Property ReaderId As Integer
        <DataMember()> Public Property Antenna As Integer
        ''' <summary>
        ''' Exiting and ChkSum are Booleans with no IsRequired, so a message that leaves them out
        ''' deserializes them as False.
        ''' </summary>
        <DataMember()> Public Property Exiting As Boolean
        <DataMember()> Public Property ChkSum As Boolean
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property Code1 As String

        ''' <summary>The reading's own fields, for DBManager's debug file.</summary>
        Public Overrides Function ToString() As String
            ' String.Join formats each object by its ToString, so a Nothing StationName or Code1
            ' leaves an empty field between commas and ChkSum shows as True or False. TagID,
            ' PartNumber and the nested readings are left out.
            Return String.Join(",", Timestamp, RdgId, StationName, ReaderId, Antenna, ChkSum, ErrorCode, Code1)
        End Function
    End Class

    <DataContract()>
    Public Class TagReading
        ''' <summary>
        ''' These Short fields widen to Integer without loss, so DataHelpers.NewSmallIntParam's
        ''' CShort cannot overflow on them.
        ''' </summary>
        <DataMember()> Public Property GoodRead As Short
        <DataMember()> Public Property StationGMT As Short
        <DataMember()> Public Property ReaderGMT As Short
        <DataMember()> Public Property ErrorMsg As String
        <DataMember()> Public Property ReaderStatus As Short
        <DataMember()> Public Property AntennaStatus As Short
        <DataMember()> Public Property ReadTime As DateTimeOffset
        <DataMember()> Public Property TagCount As Short
        <DataMember()> Public Property SignalStrength As Double
    End Class

    <DataContract()>
    Public Class TagTransactionData
        <DataMember()> Public Property RdgSubType As Integer
        <DataMember()> Public Property RdgStatus As Integer
        <DataMember()> Public Property Index As Integer
        <DataMember()> Public Property RouteId As String
        <DataMember()> Public Property TranType As Integer
        <DataMember()> Public Property Code2 As Integer
        ''' <summary>
        ''' EventTime is a DateTime, not a DateTimeOffset like the other times in these contracts,
        ''' so it crosses the wire with its Kind but no offset.
        ''' </summary>
        <DataMember()> Public Property EventTime As DateTime
        <DataMember()> Public Property Code3 As Integer
        <DataMember()> Public Property TranCode As Integer
    End Class

    ''' <summary>
    ''' A station's hook reading.
    ''' </summary>
    <DataContract()>
    Public Class HookObservation
        ''' <summary>
        ''' Unlike TagObservation, a hook reading has no RecordId, TagID, RdgId or ChkSum. It has
        ''' one HookReading in place of two readings, and no ToString override.
        ''' </summary>
        <DataMember()> Public Property Timestamp As DateTimeOffset
        <DataMember()> Public Property PartID As String
        <DataMember()> Public Property PartNumber As String
        <DataMember()> Public Property HookData As HookReading
        <DataMember()> Public Property StationName As String
        <DataMember()> Public Property ReaderId As Integer
        <DataMember()> Public Property Antenna As Integer
        <DataMember()> Public Property Exiting As Boolean
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property Code1 As String
    End Class

    <DataContract()>
    Public Class HookReading
        <DataMember()> Public Property ReaderStatus As Short
        <DataMember()> Public Property HookNumber As Short
        <DataMember()> Public Property HookCode As Short
    End Class

End Namespace
