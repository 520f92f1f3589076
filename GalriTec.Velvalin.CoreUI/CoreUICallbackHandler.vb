Imports System.ServiceModel
Imports RenleTro.Velvalin.Core

''' <summary>
''' Receives the core's callbacks and raises them as shared events. The events are raised on a WCF
''' thread, not on the UI thread.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class CoreUICallbackHandler
    Implements ICoreUIServiceEvents

    Public Shared Event StationEvent As StationChangedDelegate
    Public Shared Event ServiceStateStateChanged As ServiceStateChangedDelegate

    Public Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        RaiseEvent StationEvent(EventType, StnInfo)
    End Sub

    Public Sub ServiceStateChanged(Status As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        RaiseEvent ServiceStateStateChanged(Status)
    End Sub
End Class
