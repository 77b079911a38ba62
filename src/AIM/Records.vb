Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' Timestamp here is a DateTime, while the observations and StationReply use DateTimeOffset, so
    ''' a record's time carries no offset.
    ''' </summary>
    <DataContract()>
    Public Class PartDetailRecord
        <DataMember()> Public Property Timestamp As DateTime
        <DataMember()> Public Property FromPart As String
        <DataMember()> Public Property ToPart As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property ColorCode As Integer
        <DataMember()> Public Property Status As Integer
        <DataMember()> Public Property ProcessCode As Integer
    End Class

    <DataContract()>
    Public Class ColorsRecord
        <DataMember()> Public Property ColorCode As Integer
        <DataMember()> Public Property ColorDesc As String
        <DataMember()> Public Property ColorShortDesc As String
    End Class

    <DataContract()>
    Public Class ProcessCodesRecord
        <DataMember()> Public Property ProcessCode As Integer
        <DataMember()> Public Property ProcessDesc As String
        <DataMember()> Public Property ProcessShortDesc As String
    End Class

    Public Enum ErrorCodes
        ''' <summary>
        ''' NONE is 0, the default of an ErrorCodes field, so a reply made by the parameterless or
        ''' the string constructor reports NONE.
        ''' </summary>
        NONE = 0
        NO_CONNECTION = 1
    End Enum

    ''' <summary>
    ''' The reply to a station: its record, or an error.
    ''' </summary>
    <DataContract()>
    Public Class StationReply
        <DataMember()> Public Property IsError As Boolean
        <DataMember()> Public Property ErrorCode As ErrorCodes
        <DataMember()> Public Property ErrorMsg As String
        <DataMember()> Public Property StationName As String
        <DataMember()> Public Property StationDescription As String
        <DataMember()> Public Property StationIPAddress As String
        <DataMember()> Public Property CurrentTime As DateTimeOffset

        ''' <summary>
        ''' A reply from this constructor is a success: IsError False, ErrorCode NONE, and every
        ''' string Nothing until set.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal ErrorCode As ErrorCodes)
            ' Me.New must come first, so the message is set from the enum name before ErrorCode is
            ' assigned. For example, NO_CONNECTION gives ErrorMsg "NO_CONNECTION", IsError True
            ' and ErrorCode 1.
            Me.New(ErrorCode.ToString())
            Me.ErrorCode = ErrorCode
        End Sub

        Public Sub New(ByVal ErrorMsg As String)
            ' ErrorCode stays NONE here, so an error made from a message alone differs from a
            ' success only by IsError.
            Me.IsError = True
            Me.ErrorMsg = ErrorMsg
        End Sub
    End Class

End Namespace
