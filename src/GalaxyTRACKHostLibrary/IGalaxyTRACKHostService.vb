Imports System.ServiceModel

Namespace GalaxyTRACKHostLibrary

    ''' <summary>
    ''' The duplex service of the host clients.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IGalaxyTRACKHostServiceCallback))>
    Public Interface IGalaxyTRACKHostService
        <OperationContract()> Function GetVersion() As String
        <OperationContract()> Sub RegisterForStationStatus()
        ''' <summary>
        ''' Each StationInfo carries StnConfig and StnStatus. StnCtrl has no DataMember, so clients
        ''' receive it as Nothing.
        ''' </summary>
        <OperationContract()> Function GetAllStations() As List(Of StationInfo)
        <OperationContract()> Function UpdateStationList() As Boolean
    End Interface

    ''' <summary>
    ''' Every callback is one-way: the host's call returns without waiting for the client to handle
    ''' it and gets no result or fault back, which is why each is a Sub.
    ''' </summary>
    Public Interface IGalaxyTRACKHostServiceCallback
        <OperationContract(IsOneWay:=True)> Sub StationAdded(ByVal station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub StationConnected(ByVal station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub StationDisconnected(ByVal station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub StationStatusChanged(ByVal station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub StationConnectionStatusChanged(ByVal station As StationInfo)
    End Interface

End Namespace
