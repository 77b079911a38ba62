Imports System.ServiceModel

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' The data service that the shop-floor stations call.
    ''' </summary>
    <ServiceContract()>
    Public Interface IGalaxyTRACKData
        ''' <summary>
        ''' Each of the three lookups returns a single PartDetailRecord, keyed by from-part and
        ''' color code, by to-part and color code, or by painted part. GetPaintTable returns the
        ''' rows as an array.
        ''' </summary>
        <OperationContract()> Function GetPaintRecordbyFromPartColorCode(ByVal FromPart As String, ByVal ColorCode As Integer) As PartDetailRecord
        <OperationContract()> Function GetPaintRecordbyToPartColorCode(ByVal ToPart As String, ByVal ColorCode As Integer) As PartDetailRecord
        <OperationContract()> Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As String) As PartDetailRecord
        <OperationContract()> Function GetPaintTable() As PartDetailRecord()
        <OperationContract()> Function GetColorsRecord(ByVal ColorCode As Integer) As ColorsRecord
        <OperationContract()> Function GetColorsTable() As ColorsRecord()
        <OperationContract()> Function GetProcessCodesTable() As ProcessCodesRecord()
        <OperationContract()> Function GetVersion() As String
        ''' <summary>
        ''' The four status values are those of the StationStatus constructor that also sets
        ''' IsOnLine. No operation here takes a station name, and each station operation answers
        ''' with a StationReply.
        ''' </summary>
        <OperationContract()> Function SetStationStatus(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply
        <OperationContract()> Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply
        <OperationContract()> Function LogHookObservation(ByVal HookObsv As HookObservation) As StationReply
        <OperationContract()> Function StationLogOn() As StationReply
        <OperationContract()> Function StationLogOff() As StationReply
    End Interface

End Namespace
