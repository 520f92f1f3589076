' Wraps each station operation in one call through the WCF CoreUIClient proxy. Each method opens a
' new client on the endpoint named in App.Configuration and makes a single call, then closes the
' client. On any exception the method logs at debug level and aborts the client. It then returns a
' failure value, Nothing or False, instead of throwing, so callers must check the result. All
' clients share one static InstanceContext.
Imports RenleTro.Evermark
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports System.ServiceModel
Public Class DBManager

    ''' <summary>
    ''' The single InstanceContext wraps one CoreUICallbackHandler, so callbacks from every client
    ''' created here reach that same handler.
    ''' </summary>
    Private Shared ReadOnly instanceContext As New InstanceContext(New CoreUICallbackHandler)
    ''' <summary>
    ''' Gets a list of stations from the db
    ''' </summary>
    ''' <returns>Station list or null if an error occurs</returns>
    ''' <remarks></remarks>
    Public Shared Function GetStationList() As List(Of StationMaster)
        Dim coreClient As CoreUIClient = Nothing

        Try
            coreClient = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            GetStationList = coreClient.GetStationList
            coreClient.Close()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.DEBUG, "{0}...Failed to get station list.", ex)
            ' The method aborts instead of closing, because Close on a faulted channel throws
            ' again; the check covers a constructor that failed before assignment.
            If coreClient IsNot Nothing Then coreClient.Abort()
            ' Nothing marks failure, which callers cannot tell apart from a missing result unless
            ' the service never returns Nothing.
            GetStationList = Nothing
        End Try

    End Function

    Public Shared Function UpdateStation(StnInfo As StationMaster) As Boolean
        Dim coreClient As CoreUIClient = Nothing
        ' Stays False if the client cannot be built or the call throws.
        Dim result As Boolean = False

        Try
            coreClient = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            result = coreClient.UpdateStation(StnInfo)
            coreClient.Close()
        Catch ex As Exception
            If coreClient IsNot Nothing Then coreClient.Abort()
            AppLogger.LogMsg(LogLevel.DEBUG, "{0}...Failed to update station.", ex)
        End Try

        Return result

    End Function

    Private Shared Function AddStation(StnInfo As StationMaster) As Boolean
        Dim coreClient As CoreUIClient = Nothing
        AddStation = False

        Try
            coreClient = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            AddStation = coreClient.InsertStation(StnInfo)
            coreClient.Close()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.DEBUG, "{0}...Failed to add new station.", ex)
            If coreClient IsNot Nothing Then coreClient.Abort()
        End Try

    End Function
    ''' <summary>
    ''' The station is identified by LineNumber, not by a StationMaster.
    ''' </summary>
    Public Shared Function DeleteStation(LineNumber As String) As Boolean
        Dim coreClient As CoreUIClient = Nothing
        DeleteStation = False

        Try
            coreClient = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            DeleteStation = coreClient.DeleteStation(LineNumber)
            coreClient.Close()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.DEBUG, "{0}...Failed to delete new station.", ex)
            If coreClient IsNot Nothing Then coreClient.Abort()
        End Try

    End Function

    ''' <summary>
    ''' This overload delegates to the private single-argument AddStation, which does the service
    ''' call.
    ''' </summary>
    Public Shared Function AddStation(StnInfo As StationMaster, SeqNum As Integer) As Boolean
        AddStation = AddStation(StnInfo)
    End Function

End Class
