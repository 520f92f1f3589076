''' <summary>
''' The stations' service: each operation from its contract method to the stand-in and back.
''' The jobs behind sign-in start from a station row that already holds a token.
''' </summary>
<Collection("core")>
Public Class StationServiceTests
    Private ReadOnly mHost As CoreHost

    ''' <summary>
    ''' xUnit injects the CoreHost shared by the "core" collection, so database rows persist between
    ''' these tests.
    ''' </summary>
    Public Sub New(host As CoreHost)
        mHost = host
    End Sub

    ''' <summary>
    ''' Each call opens a fresh station client, runs exactly one operation and aborts the client
    ''' even when the operation throws. The operation's result is returned unchanged, so every
    ''' operation in a test runs on its own client.
    ''' </summary>
    Private Function Run(Of T)(action As Func(Of ICoreService, T)) As T
        Dim station = CoreHost.Station()
        Try
            Return action(station)
        Finally
            CoreHost.Abort(station)
        End Try
    End Function

    <Fact>
    Public Sub SignInLooksUpTheActivationKeyAndTheLicenceCheckRefuses()
        ' One key has no licence (NULL) and the other has licence text. This lets each refusal
        ' path be reached.
        mHost.Sql("INSERT INTO [KDM_MODU_MASTER] ([KDM_STATION], [KDM_AKEY], [KDM_LKEY]) VALUES ('AUTH-NOLIC', 'AK-NOLIC', NULL), ('AUTH-LIC', 'AK-LIC', 'LICENCE-TEXT')")
        ' An unknown key answers StationNotAuthorized with "Activation Key Not Found".
        Dim unknown = Run(Function(s) s.AuthenticateStation("AK-NOBODY"))
        Assert.Equal(ErrorCode.StationNotAuthorized, unknown.ErrCode)
        Assert.Contains("Activation Key Not Found", unknown.ErrMsg)
        ' A known key whose licence column is NULL gets the same StationNotAuthorized code.
        Assert.Equal(ErrorCode.StationNotAuthorized, Run(Function(s) s.AuthenticateStation("AK-NOLIC")).ErrCode)
        ' A licence that is present but refused gives InvalidLicenseKey and no token.
        Dim refused = Run(Function(s) s.AuthenticateStation("AK-LIC"))
        Assert.Equal(ErrorCode.InvalidLicenseKey, refused.ErrCode)
        Assert.Null(refused.AuthToken)
        ' The token column stays NULL, so a refused sign-in stores nothing.
        Assert.Equal(DBNull.Value, mHost.Scalar("SELECT [KDM_AUTH_TOKEN] FROM [KDM_MODU_MASTER] WHERE [KDM_STATION] = 'AUTH-LIC'"))
    End Sub

    <Fact>
    Public Sub LogOffClearsTheTokenAndTellsTheMonitors()
        Dim token = mHost.SignedInStation("LOGOFF-1")
        Dim events As New MonitorCallbacks()
        Dim ui = CoreHost.Monitor(events)
        Dim station = CoreHost.Station()
        Try
            ' The monitor subscribes before asking for the station list, so the StationAdded
            ' callback reaches events. Station events are only awaited after LOGOFF-1 is known.
            ui.Subscribe()
            ui.UpdateStationList()
            events.WaitForStation(StationEventType.StationAdded, "LOGOFF-1")
            Assert.Equal("1.0.0.0", station.GetVersion())
            station.Subscribe()
            ' An empty status is enough to produce StationLoggedOn with IsOnLine True.
            Assert.False(station.SetStationStatus(token, New StationStatus()).IsError)
            Assert.True(events.WaitForStation(StationEventType.StationLoggedOn, "LOGOFF-1").IsOnLine)
            station.StationLogOff(token)
            ' Log-off raises the same StationLoggedOn event type, this time with IsOnLine False.
            events.WaitForStation(StationEventType.StationLoggedOn, "LOGOFF-1", Function(s) Not s.IsOnLine)
            Assert.Equal(DBNull.Value, mHost.Scalar("SELECT [KDM_AUTH_TOKEN] FROM [KDM_MODU_MASTER] WHERE [KDM_STATION] = 'LOGOFF-1'"))
            ' After log-off the old token finds no station and gets NO_STATION_BY_NAME rather than
            ' an authentication code.
            Assert.Equal(ErrorCode.NO_STATION_BY_NAME, station.SetStationStatus(token, New StationStatus()).ErrCode)
        Finally
            CoreHost.Abort(ui)
            CoreHost.Abort(station)
        End Try
    End Sub

    ''' <summary>
    ''' Every field except number, direction and item code is fixed. DateField has zero seconds, so
    ''' a round trip can compare it exactly.
    ''' </summary>
    Private Shared Function Label(number As String, direction As String, item As String) As VelvalinLabel
        Return New VelvalinLabel With {.LabelNum = number, .Direction = direction, .ItemCode = item, .Species = "Oak", .Grade = "Select",
            .DateField = New DateTime(2026, 12, 1, 7, 30, 0), .UMCost = 1.25D}
    End Function

    <Fact>
    Public Sub TicketLabelsAreStoredWithTheirLinesAndTheHighestNumberIsPadded()
        Dim token = mHost.SignedInStation("TICKET-1")
        Dim fg = Label("41", "FG", "IC-OAK")
        fg.FGDetails = New List(Of VelvalinFGDetails) From {
            New VelvalinFGDetails With {.LabelNum = "41", .Length = "8", .Pieces = "12", .LF = "96"},
            New VelvalinFGDetails With {.LabelNum = "41", .Length = "10", .Pieces = "3", .LF = "30"}}
        ' TicketLog_Insert stores label 41 with its two detail lines. TicketLogRecord_Insert
        ' stores only the label, which is why label 42 comes back with no details.
        Assert.False(Run(Function(s) s.TicketLog_Insert(token, fg)).IsError)
        Assert.False(Run(Function(s) s.TicketLogRecord_Insert(token, Label("42", "FG", "IC-ASH"))).IsError)
        Assert.False(Run(Function(s) s.TicketLogRecord_Insert(token, Label("7", "CB", "IC-ELM"))).IsError)

        Dim found = Run(Function(s) s.TicketLog_GetByLabelNum(token, "41"))
        Assert.False(found.IsError)
        Assert.Equal("IC-OAK", found.TicketResponse.ItemCode)
        Assert.Equal(New DateTime(2026, 12, 1, 7, 30, 0), found.TicketResponse.DateField)
        ' CInt orders the lengths numerically, so "8" comes before "10"; a string sort would put
        ' "10" first.
        Assert.Equal({"8", "10"}, found.TicketResponse.FGDetails.Select(Function(d) d.Length).OrderBy(Function(l) CInt(l)))
        Assert.Empty(Run(Function(s) s.TicketLog_GetByLabelNum(token, "42")).TicketResponse.FGDetails)

        ' The highest number is found per direction. FG holds 41 and 42 and answers "000042" with
        ' six digits, while CB holds only 7 and answers "00007" with five.
        Assert.Equal("000042", Run(Function(s) s.TicketLog_GetHighestLabelNum(token, "FG")).LabelNum)
        Assert.Equal("00007", Run(Function(s) s.TicketLog_GetHighestLabelNum(token, "CB")).LabelNum)

        Dim codes = Run(Function(s) s.FGItemCode_GetAll(token))
        Assert.False(codes.IsError)
        ' The codes come back sorted, and IC-ELM, stored under CB, is absent from the exact list.
        Assert.Equal({"IC-ASH", "IC-OAK"}, codes.FGItemCodeList.Select(Function(c) c.ItemCode))
    End Sub

    <Fact>
    Public Sub EveryStationOperationRefusesABadToken()
        ' No row holds this token. The operations answer with different codes, and each is pinned
        ' here so a change to any one of them fails the test.
        Dim bad = "no-such-token"
        Assert.Equal(ErrorCode.UserAuthenticationFailed, Run(Function(s) s.TicketLog_GetByLabelNum(bad, "1")).ErrCode)
        Assert.Equal(ErrorCode.UserAuthenticationFailed, Run(Function(s) s.UnitMaster_Insert(bad, New UnitMaster())).ErrCode)
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.MachineCenterInfo_GetAll(bad)).ErrCode)
        Assert.Equal(CoreRetMsgs.SecurityMessages.InvalidCredentials, Run(Function(s) s.ProductionRunMaster_Insert(bad, New ProductionRunMaster())).ErrMsg)
        Assert.Equal(ErrorCode.NO_STATION_BY_NAME, Run(Function(s) s.TableMaster_GetAll(bad)).ErrCode)
        Assert.Equal(ErrorCode.NO_STATION_BY_NAME, Run(Function(s) s.TicketLog_Insert(bad, Label("1", "FG", "X"))).ErrCode)
    End Sub

    ''' <summary>
    ''' Only the inbound unit, outbound unit and timestamp vary; every other field is fixed.
    ''' </summary>
    Private Shared Function Unit(inbound As String, outbound As String, stamp As DateTime) As UnitMaster
        Return New UnitMaster With {.ProdRun = "PR-1", .InboundUnit = inbound, .OutboundUnit = outbound, .UMCost = 2.5D, .TotalMaterialCost = 25D,
            .CountedBy = "kim", .UnusedMaterialAmt = 3, .MaterialUM = "BF", .ItemCode = "IC-OAK", .Lengths = 8, .TimeStamp = stamp}
    End Function

    <Fact>
    Public Sub UnitMastersAreInsertedUpdatedAndFound()
        Dim token = mHost.SignedInStation("UNIT-1")
        ' Both units share inbound 5001 and differ in outbound unit and date.
        Assert.False(Run(Function(s) s.UnitMaster_Insert(token, Unit("5001", "6001", New DateTime(2026, 3, 2)))).IsError)
        Assert.False(Run(Function(s) s.UnitMaster_Insert(token, Unit("5001", "6002", New DateTime(2026, 3, 9)))).IsError)
        Dim changed = Unit("5001", "6002", New DateTime(2026, 3, 9))
        changed.CountedBy = "lee"
        Assert.False(Run(Function(s) s.UnitMaster_Update(token, changed)).IsError)
        ' An update that matches no unit answers TransactionError instead of succeeding with
        ' nothing changed.
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.UnitMaster_Update(token, Unit("5009", "6009", New DateTime(2026, 3, 9)))).ErrCode)

        ' The inbound lookup returns both rows. The pair lookup returns only 6002, showing the
        ' updated CountedBy and the original cost.
        Assert.Equal(2, Run(Function(s) s.UnitMaster_GetByInboundUnit(token, 5001)).UnitMasterList.Count)
        Dim pair = Run(Function(s) s.UnitMaster_GetByInboundAndOutboundUnit(token, 5001, 6002)).UnitMasterList.Single()
        Assert.Equal("lee", pair.CountedBy)
        Assert.Equal(2.5D, pair.UMCost)
        ' The range from March 1 to March 5 holds only the March 2 unit, whose outbound unit is
        ' 6001.
        Dim march = Run(Function(s) s.UnitMaster_GetByDateRange(token, New DateTime(2026, 3, 1), New DateTime(2026, 3, 5)))
        Assert.False(march.IsError)
        Assert.Equal("6001", march.UnitMasterList.Single().OutboundUnit)

        ' The date is passed as the value of @p0.
        mHost.Sql("INSERT INTO [SageUnitMaster] ([LotSerial], [PurchaseOrderNo], [UnitCost], [LotQtyReceived], [ProcessDateTime], [Species]) VALUES ('LOT-9', 'PO-1', 3.1250, 40, @p0, 'Oak')", New DateTime(2026, 2, 1))
        Dim sage = Run(Function(s) s.SageUnitMaster_GetByUnitID(token, "LOT-9")).SageUnitMasterList.Single()
        ' The stored 3.1250 compares equal to 3.125D, because Decimal equality ignores trailing
        ' zeros.
        Assert.Equal(3.125D, sage.UnitCost)
        Assert.Equal("PO-1", sage.PurchaseOrderNo)
    End Sub

    <Fact>
    Public Sub ProductionRunsAreSavedUpdatedAndFoundByMachine()
        Dim token = mHost.SignedInStation("RUN-1")
        Dim prodRun As New ProductionRunMaster With {.ProdRun = "PR-77", .MachineCenter = "RIP", .MachineID = "RIP-2", .StationName = "RUN-1",
            .InboundUnits = "5001", .User = "kim", .OpenDate = New DateTime(2026, 4, 1, 6, 0, 0), .Status = "Open", .MaterialUM = "BF"}
        Assert.False(Run(Function(s) s.ProductionRunMaster_Insert(token, prodRun)).IsError)
        ' Changing InboundUnits and updating must be visible through the machine-center lookup.
        prodRun.InboundUnits = "5001,5002"
        Assert.False(Run(Function(s) s.ProductionRunMaster_Update(token, prodRun)).IsError)
        Assert.Equal("5001,5002", Run(Function(s) s.ProductionRunMaster_GetByMachineCenterAndMachineID(token, "RIP", "RIP-2")).ProductionRunList.Single().InboundUnits)
        prodRun.Status = "Closed"
        prodRun.CloseDate = New DateTime(2026, 4, 1, 14, 0, 0)
        ' Closing the run sets Status and the nullable CloseDate. User must survive both updates.
        Assert.False(Run(Function(s) s.ProductionRunMaster_Update(token, prodRun)).IsError)

        Dim found = Run(Function(s) s.ProductionRunMaster_GetByMachineCenterAndMachineID(token, "RIP", "RIP-2")).ProductionRunList.Single()
        Assert.Equal("Closed", found.Status)
        Assert.Equal(New DateTime(2026, 4, 1, 14, 0, 0), found.CloseDate.Value)
        Assert.Equal("kim", found.User)
        prodRun.ProdRun = "PR-NONE"
        ' With an unknown ProdRun the update matches nothing and answers TransactionError.
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.ProductionRunMaster_Update(token, prodRun)).ErrCode)
    End Sub

    <Fact>
    Public Sub MachineCentersAndLookupTablesAreServedToStations()
        Dim token = mHost.SignedInStation("LOOKUP-1")
        ' The bit columns come back as Booleans. PLANER requires a machine ID but not a grade.
        mHost.Sql("INSERT INTO [MachineCenterFieldRequirements] ([MachineCenter], [MachineIdRequired], [GradeRequired], [ItemCodes]) VALUES ('PLANER', 1, 0, 'IC-OAK'), ('SAW', 0, 1, NULL)")
        Dim planer = Run(Function(s) s.MachineCenterInfo_GetByMachineCenter(token, "PLANER")).MachineCenterList.Single()
        Assert.True(planer.MachineIDRequired)
        Assert.False(planer.GradeRequired)
        ' The count is exact, so the table must hold only these two rows.
        Assert.Equal(2, Run(Function(s) s.MachineCenterInfo_GetAll(token)).MachineCenterList.Count)

        Dim entry As New TableMaster With {.RecordId = 901, .TableName = "Species", .TableEntry = "OAK", .Description = "Red oak", .Status = "A", .TimeStamp = New DateTime(2026, 1, 1)}
        Assert.False(Run(Function(s) s.TableMaster_Insert(token, entry)).IsError)
        Assert.False(Run(Function(s) s.TableMaster_Insert(token, New TableMaster With {.RecordId = 902, .TableName = "Species", .TableEntry = "ASH", .TimeStamp = New DateTime(2026, 1, 1)})).IsError)
        entry.Description = "White oak"
        Assert.False(Run(Function(s) s.TableMaster_Update(token, entry)).IsError)
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.TableMaster_Update(token, New TableMaster With {.RecordId = 999, .TableName = "Species", .TimeStamp = New DateTime(2026, 1, 1)})).ErrCode)
        ' The same kind of insert succeeds for 902 with a TimeStamp and fails for 903 without one.
        ' An update of the unknown RecordId 999 fails as well.
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.TableMaster_Insert(token, New TableMaster With {.RecordId = 903, .TableName = "Species", .TableEntry = "ELM"})).ErrCode)
        Assert.Equal("White oak", Run(Function(s) s.TableMaster_GetByRecordId(token, 901)).TableMasterList.Single().Description)
        ' Species holds 901 and 902 only. The unfiltered count uses >= because other tests may add
        ' entries.
        Assert.Equal(2, Run(Function(s) s.TableMaster_GetByTableName(token, "Species")).TableMasterList.Count)
        Assert.True(Run(Function(s) s.TableMaster_GetAll(token)).TableMasterList.Count >= 2)
    End Sub

    <Fact>
    Public Sub EmptyResultsAnswerTheErrorCodeEachOperationSets()
        Dim token = mHost.SignedInStation("EMPTY-1")
        ' Empty results do not share one code. Depending on the operation they give
        ' NoRecordsFound, DatabaseNullResults or TransactionError, no error at all, or an empty
        ' list.
        Dim missingLabel = Run(Function(s) s.TicketLog_GetByLabelNum(token, "NO-SUCH-LABEL"))
        Assert.Equal(ErrorCode.NoRecordsFound, missingLabel.ErrCode)
        Assert.Contains("found no matching records", missingLabel.ErrMsg)
        Assert.Equal(ErrorCode.DatabaseNullResults, Run(Function(s) s.TicketLog_GetHighestLabelNum(token, "XX")).ErrCode)
        Assert.Equal(ErrorCode.NoRecordsFound, Run(Function(s) s.UnitMaster_GetByInboundUnit(token, 999999)).ErrCode)
        ' The pair lookup with no match is not an error.
        Assert.False(Run(Function(s) s.UnitMaster_GetByInboundAndOutboundUnit(token, 999999, 1)).IsError)
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.UnitMaster_GetByDateRange(token, New DateTime(1990, 1, 1), New DateTime(1990, 1, 2))).ErrCode)
        ' The Sage lookup returns an empty list instead of an error code.
        Assert.Empty(Run(Function(s) s.SageUnitMaster_GetByUnitID(token, "NO-LOT")).SageUnitMasterList)
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.ProductionRunMaster_GetByMachineCenterAndMachineID(token, "NONE", "NONE")).ErrCode)
        Assert.Equal(ErrorCode.TransactionError, Run(Function(s) s.MachineCenterInfo_GetByMachineCenter(token, "NONE")).ErrCode)
        Assert.Equal(ErrorCode.NoRecordsFound, Run(Function(s) s.TableMaster_GetByRecordId(token, -5)).ErrCode)
    End Sub

    <Fact>
    Public Sub StationTransactionsReachTheStationTracking()
        Dim token = mHost.SignedInStation("TX-1")
        Dim events As New MonitorCallbacks()
        Dim ui = CoreHost.Monitor(events)
        Try
            ui.Subscribe()
            ui.UpdateStationList()
            events.WaitForStation(StationEventType.StationAdded, "TX-1")
            ' The result is ignored; only the station's LastTransaction matters. After one call it
            ' names the internal operation, "InternalFGItemCode_GetAll".
            Run(Function(s) s.FGItemCode_GetAll(token))
            Assert.Equal("InternalFGItemCode_GetAll", ui.GetAllStations().Single(Function(s) s.Name = "TX-1").LastTransaction)
        Finally
            CoreHost.Abort(ui)
        End Try
    End Sub

End Class
