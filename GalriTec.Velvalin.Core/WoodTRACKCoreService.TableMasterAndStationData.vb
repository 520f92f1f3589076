' Reads and writes rows of the TABLE_MASTER lookup table and the KDM_MODU_MASTER station table for
' the core service, using parameterized ADO.NET commands. The table-master readers take an already
' open SqlConnection. They build one TableMaster per row and report the outcome through a Boolean
' plus ByRef error text. The insert and update instead work on a caller-supplied SqlCommand and
' its connection. Station lookups return a StationMaster whose error state carries the outcome,
' UpdateStationAuth writes a station's address, token and timestamp, and MarkStationOffLine opens
' its own connection so ClearStationToken can null the token and restamp the row.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports RenleTro.Logger
Imports RenleTro.Data
Imports RenleTro.Velvalin.Core

Partial Public Class WoodTRACKCoreService

    Implements ICoreService

#Region "Tables"

    ''' <summary>
    ''' Inserts one TABLE_MASTER row from item on the caller's command, clearing its parameters
    ''' first so a reused command carries nothing over. The connection is opened here if needed but
    ''' never closed, so the caller keeps ownership of it. On an exception errorMessage gets the
    ''' exception text; if the caller omits the optional argument that text is lost to it, though it
    ''' is still logged at Critical.
    ''' </summary>
    Friend Shared Function AddTableMaster(cmd As SqlClient.SqlCommand, item As TableMaster, Optional ByRef errorMessage As String = Nothing) As Boolean
        Dim success As Boolean = False
        Try
            AppLogger.LogMsg(LogLevel.Diagnostic, "adding table master")
            cmd.Parameters.Clear()
            cmd.CommandText = "INSERT INTO TABLE_MASTER ([TM_RECORD_ID], [TM_TABLE_NAME], [TM_TABLE_ENTRY], [TM_DESC], [TM_STATUS], [TM_TIMESTAMP]) VALUES (@Id, @TableName, @TableEntry, @Description, @Status, @TimeStamp);"
            'add parameters
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Id", item.RecordId))
            ' The lengths 50, 50, 150 and 10 given for the string fields are repeated in
            ' UpdateTableMaster; keep the two methods in step when changing them.
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TableName", item.TableName, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TableEntry", item.TableEntry, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Description", item.Description, 150, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Status", item.Status, 10, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TimeStamp", item.TimeStamp, False))
            cmd.CommandText = "INSERT INTO TABLE_MASTER ([TM_RECORD_ID], [TM_TABLE_NAME], [TM_TABLE_ENTRY], [TM_DESC], [TM_STATUS], [TM_TIMESTAMP]) VALUES (@Id, @TableName, @TableEntry, @Description, @Status, @TimeStamp);"
            Dim result As Integer = 0
            ' Only the insert opens the connection itself; UpdateTableMaster relies on the
            ' connection already being open.
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            result = cmd.ExecuteNonQuery()
            ' These diagnostic entries are written only after the execute returned without
            ' throwing.
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " -- Command text: ""{0}""", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " -- Result: {0}", result.ToString)
            ' A row count of 0 with no exception returns False but leaves errorMessage untouched,
            ' so callers cannot tell it apart from an earlier message by the text alone.
            If result > 0 Then
                success = True
            End If
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " ---> exit {0}", success.ToString)
        Catch ex As Exception
            success = False
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Critical, "failed to add table master to the database: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Rewrites the lookup rows with the item's record id on the caller's command, which may be
    ''' reused, so the parameters are cleared first. Any positive row count counts as success.
    ''' (CreateTableScheduleUpdate has this shape but inserts into TableSchedule, which no lookup
    ''' reads, so an update made there would never reach TableMaster_Get*.)
    ''' </summary>
    Friend Shared Function UpdateTableMaster(cmd As SqlClient.SqlCommand, item As TableMaster, ByRef errorMessage As String) As Boolean
        Dim success As Boolean = False
        Try
            cmd.Parameters.Clear()
            ' The WHERE clause matches on item.RecordId, so the id itself is never changed here;
            ' every other column is overwritten from item.
            cmd.CommandText = "UPDATE TABLE_MASTER SET [TM_TABLE_NAME] = @TableName, [TM_TABLE_ENTRY] = @TableEntry, [TM_DESC] = @Description, [TM_STATUS] = @Status, [TM_TIMESTAMP] = @TimeStamp WHERE [TM_RECORD_ID] = @Id;"
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Id", item.RecordId))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TableName", item.TableName, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TableEntry", item.TableEntry, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Description", item.Description, 150, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Status", item.Status, 10, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TimeStamp", item.TimeStamp, False))
            ' No Open is attempted, so a closed connection makes ExecuteNonQuery throw and the
            ' text lands in errorMessage. An id matching no row gives 0 affected rows and returns
            ' False with errorMessage unchanged.
            success = cmd.ExecuteNonQuery() > 0
        Catch ex As Exception
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Critical, "failed to update table master in the database: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Fills tables with the TABLE_MASTER rows whose TM_RECORD_ID equals id. tables is replaced
    ''' with a new list before the query, so an old list is never appended to and even a failed call
    ''' hands back a list rather than Nothing. The connection must already be open, since
    ''' CreateCommand does not open it.
    ''' </summary>
    Friend Shared Function GetTableMasters(en As SqlConnection, id As Int32, ByRef errorMessage As String, ByRef tables As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False    'return value
        tables = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = en.CreateCommand
                cmd.CommandText = "SELECT [TM_RECORD_ID], [TM_TABLE_NAME], [TM_TABLE_ENTRY], [TM_DESC], [TM_STATUS], [TM_TIMESTAMP] FROM TABLE_MASTER WHERE [TM_RECORD_ID] = @Id;"
                'add parameters
                cmd.Parameters.AddWithValue("@Id", id)
                'execute command
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        Dim table As New TableMaster()
                        ' All three TABLE_MASTER readers map a row with identical code, so a new
                        ' column has to be added to each SELECT and to each of these blocks.
                        table.RecordId = SqlConnectionManager.GetIntegerValue(reader("TM_RECORD_ID"), 0)
                        table.TableName = SqlConnectionManager.GetStringValue(reader("TM_TABLE_NAME"), String.Empty, True)
                        table.TableEntry = SqlConnectionManager.GetStringValue(reader("TM_TABLE_ENTRY"), String.Empty, True)
                        table.Description = SqlConnectionManager.GetStringValue(reader("TM_DESC"), String.Empty, True)
                        table.Status = SqlConnectionManager.GetStringValue(reader("TM_STATUS"), String.Empty, True)
                        table.TimeStamp = SqlConnectionManager.GetDateValue(reader("TM_TIMESTAMP"), #1/1/1900#)
                        'done
                        tables.Add(table)
                        ' Success means at least one row was read. An empty result returns False,
                        ' just like an exception does; only an exception sets errorMessage.
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' errorMessage is written only here; on success it keeps whatever value the caller
            ' passed in.
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Severe, "Couldn't get table masters by id: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Same read as the id lookup, but filtered on TM_TABLE_NAME, so all entries sharing one table
    ''' name come back together. The query has no ORDER BY, so their order in the list is whatever
    ''' the server returns.
    ''' </summary>
    Friend Shared Function GetTableMasterByName(en As SqlConnection, aName As String, ByRef errorMessage As String, ByRef tables As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False    'return value
        tables = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = en.CreateCommand
                cmd.CommandText = "SELECT [TM_RECORD_ID], [TM_TABLE_NAME], [TM_TABLE_ENTRY], [TM_DESC], [TM_STATUS], [TM_TIMESTAMP] FROM TABLE_MASTER WHERE [TM_TABLE_NAME] = @TableName;"
                'add parameters
                cmd.Parameters.AddWithValue("@TableName", aName)
                'execute command
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        Dim table As New TableMaster()
                        table.RecordId = SqlConnectionManager.GetIntegerValue(reader("TM_RECORD_ID"), 0)
                        table.TableName = SqlConnectionManager.GetStringValue(reader("TM_TABLE_NAME"), String.Empty, True)
                        table.TableEntry = SqlConnectionManager.GetStringValue(reader("TM_TABLE_ENTRY"), String.Empty, True)
                        table.Description = SqlConnectionManager.GetStringValue(reader("TM_DESC"), String.Empty, True)
                        table.Status = SqlConnectionManager.GetStringValue(reader("TM_STATUS"), String.Empty, True)
                        table.TimeStamp = SqlConnectionManager.GetDateValue(reader("TM_TIMESTAMP"), #1/1/1900#)
                        'done
                        tables.Add(table)
                        ' False when no row matches, as for a failed query; only a failed query
                        ' sets errorMessage.
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Severe, "Couldn't get table masters by name: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Unfiltered variant that loads every TABLE_MASTER row. An empty table returns False with an
    ''' empty list and no errorMessage, the same result the filtered versions give for no match.
    ''' </summary>
    Friend Shared Function GetTableMasters(en As SqlConnection, ByRef errorMessage As String, ByRef tables As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False    'return value
        tables = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = en.CreateCommand
                cmd.CommandText = "SELECT [TM_RECORD_ID], [TM_TABLE_NAME], [TM_TABLE_ENTRY], [TM_DESC], [TM_STATUS], [TM_TIMESTAMP] FROM TABLE_MASTER;"
                'execute command
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        Dim table As New TableMaster()
                        table.RecordId = SqlConnectionManager.GetIntegerValue(reader("TM_RECORD_ID"), 0)
                        table.TableName = SqlConnectionManager.GetStringValue(reader("TM_TABLE_NAME"), String.Empty, True)
                        table.TableEntry = SqlConnectionManager.GetStringValue(reader("TM_TABLE_ENTRY"), String.Empty, True)
                        table.Description = SqlConnectionManager.GetStringValue(reader("TM_DESC"), String.Empty, True)
                        table.Status = SqlConnectionManager.GetStringValue(reader("TM_STATUS"), String.Empty, True)
                        table.TimeStamp = SqlConnectionManager.GetDateValue(reader("TM_TIMESTAMP"), #1/1/1900#)
                        'done
                        tables.Add(table)
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Severe, "Couldn't get table masters: {0}", ex.Message)
        End Try

        Return success
    End Function

#End Region

    ''' <summary>
    ''' Looks a station up by activation key and returns a StationMaster object on every path, never
    ''' Nothing; the outcome lives in its error state. It starts as NOT_HANDLED_EXCEPTION, is
    ''' cleared when a row is found, becomes NO_STATION_BY_NAME when none is, and EXCEPTION with the
    ''' exception text when the query fails. If several rows share the key, only the first one read
    ''' is used.
    ''' </summary>
    Friend Shared Function GetStationByActivationKey(en As SqlConnection, activationKey As String) As StationMaster
        Dim station As New StationMaster(ErrorCode.NOT_HANDLED_EXCEPTION, "no result")
        Try
            Using cmd As SqlCommand = en.CreateCommand
                ' KDM_DESC is aliased to TM_DESC and the reader asks for that alias; renaming one
                ' side without the other makes the column lookup throw, which then surfaces as an
                ' EXCEPTION result.
                cmd.CommandText = "SELECT [KDM_STATION], [KDM_LOC_TYPE], [KDM_DESC] AS [TM_DESC], [KDM_CR_DATE], [KDM_AKEY], [KDM_IPADDR], [KDM_AUTH_TOKEN], [KDM_TIMESTAMP], [KDM_LKEY] FROM [KDM_MODU_MASTER] WHERE ([KDM_AKEY] = @Key)"
                'add parameters
                cmd.Parameters.AddWithValue("@Key", activationKey)
                'execute command
                Using reader As SqlDataReader = cmd.ExecuteReader
                    ' A found row clears the initial error before the fields are filled; without
                    ' that ClearError call a found station would still report
                    ' NOT_HANDLED_EXCEPTION.
                    If reader.Read Then
                        'IMPORTANT
                        station.ClearError()
                        ' Station fields are read with Nothing and Date.MinValue as the second
                        ' arguments, unlike the 0, String.Empty and 1/1/1900 used for TABLE_MASTER
                        ' rows.
                        station.Name = SqlConnectionManager.GetStringValue(reader("KDM_STATION"), Nothing, False)
                        station.StationType = SqlConnectionManager.GetStringValue(reader("KDM_LOC_TYPE"), Nothing, False)
                        station.Description = SqlConnectionManager.GetStringValue(reader("TM_DESC"), Nothing, False)
                        station.CreationDate = SqlConnectionManager.GetDateValue(reader("KDM_CR_DATE"), Date.MinValue)
                        station.ActivationKey = SqlConnectionManager.GetStringValue(reader("KDM_AKEY"), Nothing, False)
                        station.IPAddress = SqlConnectionManager.GetStringValue(reader("KDM_IPADDR"), Nothing, False)
                        station.AuthToken = SqlConnectionManager.GetStringValue(reader("KDM_AUTH_TOKEN"), Nothing, False)
                        station.AuthTimestamp = SqlConnectionManager.GetDateValue(reader("KDM_TIMESTAMP"), Date.MinValue)
                        station.LicenseKey = SqlConnectionManager.GetStringValue(reader("KDM_LKEY"), Nothing, False)
                    Else
                        station.SetError(ErrorCode.NO_STATION_BY_NAME, "no station found by id")
                    End If
                End Using
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Severe, "Couldn't get station by key: {0}", ex)
            station.SetError(ErrorCode.EXCEPTION, ex.Message)
        End Try
        Return station
    End Function

    ''' <summary>
    ''' Looks a workstation up by its authentication token (KDM_AUTH_TOKEN).
    ''' </summary>
    Private Shared Function GetStationByToken(en As SqlConnection, authToken As String) As StationMaster
        ' Unlike the activation-key lookup, the result object is replaced rather than cleared. A
        ' found row yields a new StationMaster() from the parameterless constructor, and no row
        ' yields NO_STATION_BY_NAME. An exception is only logged, leaving this initial
        ' NOT_HANDLED_EXCEPTION object as the result instead of an EXCEPTION code.
        Dim station As StationMaster = New StationMaster(ErrorCode.NOT_HANDLED_EXCEPTION, "reached end of function without result")
        Try
            Using cmd As SqlCommand = en.CreateCommand
                cmd.CommandText = "SELECT [KDM_STATION], [KDM_LOC_TYPE], [KDM_DESC] AS [TM_DESC], [KDM_CR_DATE], [KDM_AKEY], [KDM_IPADDR], [KDM_AUTH_TOKEN], [KDM_TIMESTAMP], [KDM_LKEY] FROM [KDM_MODU_MASTER] WHERE ([KDM_AUTH_TOKEN] = @Token)"
                'add parameters
                cmd.Parameters.AddWithValue("@Token", authToken)
                'execute command
                Using reader As SqlDataReader = cmd.ExecuteReader
                    If reader.Read Then
                        station = New StationMaster()
                        station.Name = SqlConnectionManager.GetStringValue(reader("KDM_STATION"), Nothing, False)
                        station.StationType = SqlConnectionManager.GetStringValue(reader("KDM_LOC_TYPE"), Nothing, False)
                        station.Description = SqlConnectionManager.GetStringValue(reader("TM_DESC"), Nothing, False)
                        station.CreationDate = SqlConnectionManager.GetDateValue(reader("KDM_CR_DATE"), Date.MinValue)
                        station.ActivationKey = SqlConnectionManager.GetStringValue(reader("KDM_AKEY"), Nothing, False)
                        station.IPAddress = SqlConnectionManager.GetStringValue(reader("KDM_IPADDR"), Nothing, False)
                        station.AuthToken = SqlConnectionManager.GetStringValue(reader("KDM_AUTH_TOKEN"), Nothing, False)
                        station.AuthTimestamp = SqlConnectionManager.GetDateValue(reader("KDM_TIMESTAMP"), Date.MinValue)
                        station.LicenseKey = SqlConnectionManager.GetStringValue(reader("KDM_LKEY"), Nothing, False)
                    Else
                        station = New StationMaster(ErrorCode.NO_STATION_BY_NAME, "no station found by name")
                    End If
                End Using
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Severe, "can't find station by key: {0}", ex)
        End Try
        Return station
    End Function

    ''' <summary>
    ''' Nulls KDM_AUTH_TOKEN and sets KDM_TIMESTAMP to the current time on the row whose KDM_STATION
    ''' equals item.Name, on an already open connection. item is changed in memory before the
    ''' update, so it shows the cleared token and new time even when the update fails or matches no
    ''' row. Success needs exactly one affected row; zero or several both give False.
    ''' </summary>
    Private Shared Function ClearStationToken(en As SqlConnection, ByRef item As StationMaster) As Boolean
        Dim success As Boolean = False
        item.AuthToken = Nothing
        item.AuthTimestamp = Date.Now
        Try
            Using cmd As SqlCommand = en.CreateCommand
                'nuke the old token, reset the timestamp to current datetime
                cmd.CommandText = "UPDATE [KDM_MODU_MASTER] SET [KDM_AUTH_TOKEN]=NULL, [KDM_TIMESTAMP]=@Stamp WHERE [KDM_STATION]=@Station"
                ' The same Date.Now value goes to the row and stays on item, so the stored and
                ' in-memory timestamps agree.
                cmd.Parameters.AddWithValue("@Stamp", item.AuthTimestamp)
                cmd.Parameters.AddWithValue("@Station", item.Name)
                success = (cmd.ExecuteNonQuery = 1)
            End Using
        Catch ex As Exception
            success = False
            AppLogger.LogMsg(LogLevel.Severe, "can't update {0}: {1}", item.ToString, ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Writes the IP address, token and timestamp held on item to the station row matched by
    ''' item.Name, on a connection the caller has already opened. Only exactly one affected row
    ''' counts as success; an exception is logged at Severe and returns False.
    ''' </summary>
    Friend Shared Function UpdateStationAuth(en As SqlConnection, item As StationMaster) As Boolean
        Dim success As Boolean = False
        Try
            Using cmd As SqlCommand = en.CreateCommand
                cmd.CommandText = "UPDATE [KDM_MODU_MASTER] SET [KDM_IPADDR]=@Ip,[KDM_AUTH_TOKEN]=@Token,[KDM_TIMESTAMP]=@Stamp WHERE [KDM_STATION]=@Station"
                'use given data as bound parameters in the SQL
                cmd.Parameters.AddWithValue("@Ip", item.IPAddress)
                cmd.Parameters.AddWithValue("@Token", item.AuthToken)
                cmd.Parameters.AddWithValue("@Stamp", item.AuthTimestamp)
                cmd.Parameters.AddWithValue("@Station", item.Name)
                success = (cmd.ExecuteNonQuery = 1)
            End Using
            AppLogger.LogMsg(LogLevel.Diagnostic, "committed updated tokens for station")
        Catch ex As Exception
            success = False
            AppLogger.LogMsg(LogLevel.Severe, "failed to commit tokens to database: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Inserts a KDM_MODU_MASTER row on the caller's command, opening its connection if needed and
    ''' leaving it open afterwards. KDM_CR_DATE is not in the column list, so its value is whatever
    ''' the table supplies. Parameters are added without clearing the collection, so the command
    ''' must arrive without parameters of these names. Returns True only when exactly one row is
    ''' inserted, and sets errorMessage only on an exception.
    ''' </summary>
    Friend Shared Function AddStationWith(cmd As SqlClient.SqlCommand, item As StationMaster, Optional ByRef errorMessage As String = Nothing) As Boolean
        Dim success As Boolean = False
        Try
            cmd.CommandText = "INSERT INTO [KDM_MODU_MASTER] ([KDM_DESC],[KDM_AKEY],[KDM_IPADDR], [KDM_AUTH_TOKEN], [KDM_TIMESTAMP], [KDM_LKEY], [KDM_STATION], [KDM_LOC_TYPE]) VALUES (@Description,@Key,@Ip,@Token,@Stamp,@LicenseKey,@Station,@Type)"
            'add a parameter for activation key
            cmd.Parameters.AddWithValue("@Description", item.Description)
            cmd.Parameters.AddWithValue("@Key", item.ActivationKey)
            cmd.Parameters.AddWithValue("@Ip", item.IPAddress)
            cmd.Parameters.AddWithValue("@Token", item.AuthToken)
            cmd.Parameters.AddWithValue("@Stamp", item.AuthTimestamp)
            cmd.Parameters.AddWithValue("@LicenseKey", item.LicenseKey)
            cmd.Parameters.AddWithValue("@Station", item.Name)
            cmd.Parameters.AddWithValue("@Type", item.StationType)
            'just execute non query
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            success = (cmd.ExecuteNonQuery = 1)
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " -- Station command text: ""{0}""", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " -- Success: {0}", success.ToString)
            AppLogger.LogMsgUncond(LogLevel.Diagnostic, " ---> exit station add {0}", success.ToString)
        Catch ex As Exception
            success = False
            errorMessage = ex.Message
            AppLogger.LogMsg(LogLevel.Critical, "failed to add station {0} to database: {1}", item.Name, ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Opens its own connection and clears the station's token through ClearStationToken.
    ''' </summary>
    Friend Shared Function MarkStationOffLine(aStation As StationMaster) As Boolean
        Dim result As Boolean = False
        Try
            ' The connection is built from GlobalFunctions.CreateSQLWoodTRACKConnectionString, and
            ' Using disposes it even when an exception leaves the block.
            Using en As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
                'open the connection for this session
                ' The error text from OpenConnection is discarded. A failed open simply leaves
                ' the result False.
                If OpenConnection(en) Then
                    ' aStation is handed on ByRef, and ClearStationToken sets its token to Nothing
                    ' and its timestamp to now before writing the row.
                    result = ClearStationToken(en, aStation)
                End If
                'close the connection
                If en.State = ConnectionState.Open Then
                    en.Close()
                End If
            End Using
        Catch ex As Exception
            ' Any exception, including one from building or opening the connection, is logged at
            ' Severe and returns False.
            result = False
            AppLogger.LogMsg(LogLevel.Severe, "can't check if remote user is logged in: {0}", ex)
        End Try
        Return result
    End Function

End Class
