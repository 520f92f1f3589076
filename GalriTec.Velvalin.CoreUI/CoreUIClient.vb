Imports System.ServiceModel
Imports RenleTro.Velvalin.Core

''' <summary>
''' Duplex proxy of the core's ICoreUIService; callbacks go to the InstanceContext given.
''' </summary>
Public Class CoreUIClient
    Inherits DuplexClientBase(Of ICoreUIService)
    Implements ICoreUIService

    ''' <summary>
    ''' Type.GetType("Mono.Runtime") finds a type only under the Mono runtime; the check runs once
    ''' per process and serves every instance.
    ''' </summary>
    Private Shared ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' endpointConfigurationName must name a client endpoint in the application configuration,
    ''' which supplies the binding and address; WCF throws from this constructor when none matches.
    ''' </summary>
    Public Sub New(callbackInstance As InstanceContext, endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' On Mono a duplex channel's Close waits for a signal that never comes and throws a
    ''' TimeoutException after 60 s, so there the channel is ended with Abort.
    ''' </summary>
    Public Shadows Sub Close()
        ' Shadows hides the base Close only for calls made through a CoreUIClient reference; a
        ' call through the base type or ICommunicationObject still runs the base Close.
        If IsMono Then
            ' Abort ends the channel at once, without the closing exchange with the service.
            Abort()
        Else
            MyBase.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each member forwards to the channel unchanged; on a faulted or closed channel the call
    ''' throws a communication exception, which the caller must catch.
    ''' </summary>
    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return Channel.GetVersion()
    End Function

    ''' <summary>
    ''' CoreUIClientControl calls this once, right after it creates the client and before it stores
    ''' it.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        Channel.Subscribe()
    End Sub

    ''' <summary>
    ''' CoreUIClientControl calls this only when its thread shuts down, and ignores any failure.
    ''' </summary>
    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        Channel.Unsubscribe()
    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return Channel.GetAllStations()
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return Channel.UpdateStationList()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return Channel.GetServiceStatuses()
    End Function

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return Channel.GetStationList()
    End Function

    Public Function InsertStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return Channel.InsertStation(StnMaster)
    End Function

    Public Function UpdateStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return Channel.UpdateStation(StnMaster)
    End Function

    Public Function DeleteStation(LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Return Channel.DeleteStation(LineNumber)
    End Function

    Public Function TableMaster_Insert(pTableMaster As TableMaster) As Boolean Implements ICoreUIService.TableMaster_Insert
        Return Channel.TableMaster_Insert(pTableMaster)
    End Function

    Public Function TableMaster_Update(pTableMaster As TableMaster) As Boolean Implements ICoreUIService.TableMaster_Update
        Return Channel.TableMaster_Update(pTableMaster)
    End Function

    Public Function TableMaster_GetByRecordId(RecId As Integer) As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetByRecordId
        Return Channel.TableMaster_GetByRecordId(RecId)
    End Function

    Public Function TableMaster_GetByTableName(TblName As String) As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetByTableName
        Return Channel.TableMaster_GetByTableName(TblName)
    End Function

    Public Function TableMaster_GetAll() As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetAll
        Return Channel.TableMaster_GetAll()
    End Function
End Class
