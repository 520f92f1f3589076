Imports System.ServiceModel

Namespace RenleTro.Velvalin.Core

    ''' <summary>The service the stations on the floor call.</summary>
    <ServiceContract(CallbackContract:=GetType(ICoreServiceEvents))>
    Public Interface ICoreService
        ''' <summary>
        ''' Subscribe and Unsubscribe return nothing but are still request-reply, because IsOneWay
        ''' is left False, so the caller waits until the service has handled them. The callback
        ''' contract they concern, ICoreServiceEvents, declares no operations.
        ''' </summary>
        <OperationContract()> Sub Subscribe()
        <OperationContract()> Sub Unsubscribe()
        <OperationContract()> Function GetVersion() As String
        ''' <summary>
        ''' This operation takes an activation key instead of an AuthToken. Its CoreAuthResponse
        ''' carries an AuthToken field with the same name as the string that every later station
        ''' operation takes as its first argument.
        ''' </summary>
        <OperationContract()> Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse
        <OperationContract()> Sub StationLogOff(AuthToken As String)
        <OperationContract()> Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse
        ''' <summary>
        ''' TicketLog_Insert and TicketLogRecord_Insert take identical arguments. WCF tells them
        ''' apart only by operation name, which it takes from the method name, so renaming either
        ''' one changes the wire contract, and an overload would need an explicit Name.
        ''' </summary>
        <OperationContract()> Function TicketLog_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse
        <OperationContract()> Function TicketLogRecord_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse
        <OperationContract()> Function TicketLog_GetByLabelNum(AuthToken As String, LabelNum As String) As CoreTicketLogResponse
        <OperationContract()> Function TicketLog_GetHighestLabelNum(AuthToken As String, Direction As String) As CoreTicketLogResponse
        <OperationContract()> Function FGItemCode_GetAll(AuthToken As String) As CoreFGItemCodeLogResponse
        <OperationContract()> Function UnitMaster_Insert(AuthToken As String, pUnitMaster As UnitMaster) As CoreResponse
        <OperationContract()> Function UnitMaster_Update(AuthToken As String, pUnitMaster As UnitMaster) As CoreResponse
        ''' <summary>
        ''' Units are passed here as Long, while UnitMaster carries InboundUnit and OutboundUnit as
        ''' String, so a unit read from a UnitMaster must be converted before it is passed back.
        ''' </summary>
        <OperationContract()> Function UnitMaster_GetByInboundUnit(AuthToken As String, InboundUnit As Long) As CoreUnitMasterResponse
        <OperationContract()> Function UnitMaster_GetByInboundAndOutboundUnit(AuthToken As String, InboundUnit As Long, OutboundUnit As Long) As CoreUnitMasterResponse
        <OperationContract()> Function UnitMaster_GetByDateRange(AuthToken As String, StartDate As Date, EndDate As Date) As CoreUnitMasterResponse
        <OperationContract()> Function SageUnitMaster_GetByUnitID(AuthToken As String, UnitID As String) As CoreSageUnitMasterResponse
        <OperationContract()> Function ProductionRunMaster_Insert(AuthToken As String, pProductionRunMaster As ProductionRunMaster) As CoreResponse
        <OperationContract()> Function ProductionRunMaster_Update(AuthToken As String, pProductionRunMaster As ProductionRunMaster) As CoreResponse
        <OperationContract()> Function ProductionRunMaster_GetByMachineCenterAndMachineID(AuthToken As String, MachineCenter As String, MachineID As String) As CoreProductionRunMasterResponse
        <OperationContract()> Function MachineCenterInfo_GetByMachineCenter(AuthToken As String, MachineCenter As String) As CoreMachineCenterResponse
        <OperationContract()> Function MachineCenterInfo_GetAll(AuthToken As String) As CoreMachineCenterResponse
        <OperationContract()> Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse
        <OperationContract()> Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse
        <OperationContract()> Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse
        <OperationContract()> Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse
        <OperationContract()> Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse
    End Interface

    ''' <summary>The callback channel of a subscribed station.</summary>
    Public Interface ICoreServiceEvents
    End Interface

    ''' <summary>The service the monitor calls.</summary>
    <ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents))>
    Public Interface ICoreUIService
        ''' <summary>
        ''' None of this contract's operations takes an AuthToken. Results come back as Boolean or
        ''' plain lists rather than the Core*Response types, so they carry no error code or message.
        ''' </summary>
        <OperationContract()> Function GetVersion() As String
        <OperationContract()> Sub Subscribe()
        <OperationContract()> Sub Unsubscribe()
        <OperationContract()> Function GetAllStations() As List(Of StationInfo)
        <OperationContract()> Function UpdateStationList() As Boolean
        <OperationContract()> Function GetServiceStatuses() As List(Of ServiceStatus)
        <OperationContract()> Function GetStationList() As List(Of StationMaster)
        <OperationContract()> Function InsertStation(StnMaster As StationMaster) As Boolean
        <OperationContract()> Function UpdateStation(StnMaster As StationMaster) As Boolean
        <OperationContract()> Function DeleteStation(LineNumber As String) As Boolean
        ''' <summary>
        ''' These repeat ICoreService's TableMaster operations without the token. Inserts and
        ''' updates answer with Boolean, and lookups answer with a bare List(Of TableMaster).
        ''' </summary>
        <OperationContract()> Function TableMaster_Insert(pTableMaster As TableMaster) As Boolean
        <OperationContract()> Function TableMaster_Update(pTableMaster As TableMaster) As Boolean
        <OperationContract()> Function TableMaster_GetByRecordId(RecId As Integer) As List(Of TableMaster)
        <OperationContract()> Function TableMaster_GetByTableName(TblName As String) As List(Of TableMaster)
        <OperationContract()> Function TableMaster_GetAll() As List(Of TableMaster)
    End Interface

    ''' <summary>The callbacks a subscribed monitor receives.</summary>
    Public Interface ICoreUIServiceEvents
        ''' <summary>
        ''' IsOneWay lets the service send these without waiting for the monitor to answer, which is
        ''' why both are Subs, since a one-way operation cannot return a value.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub ServiceStateChanged(Status As ServiceStatus)
    End Interface

    ''' <summary>
    ''' Their signatures match the two callback operations above, so a handler of either type can
    ''' take a callback's arguments unchanged.
    ''' </summary>
    Public Delegate Sub StationChangedDelegate(EventType As StationEventType, StnInfo As StationInfo)
    Public Delegate Sub ServiceStateChangedDelegate(Status As ServiceStatus)

End Namespace
