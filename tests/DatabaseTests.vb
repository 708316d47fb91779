Imports Xunit
Imports GSDControl

Public Class DatabaseTests
    <Fact>
    Public Sub ConnectDisconnectAndMissingDatabase()
        Dim ac = TestDb.Fresh()
        Assert.True(ac.Connect("RES1").Value)
        Assert.True(ac.CheckOnlineServer("RES1").Value)
        Assert.True(ac.Disconnect("RES1").Value)
        ' DisconnectSD370 closes the shared connection and clears the Connected flag, and the
        ' online check is then expected to fail.
        Assert.False(ac.CheckOnlineServer("RES1").Value)
        ' DatabaseFile is Shared, and the disconnect above left no open connection. The next
        ' Connect therefore makes Open test this path and throw FileNotFoundException with the
        ' path in its message. InitSD370 catches it, and the test expects that message in
        ' ErrorMessage.
        GGSD370.DatabaseFile = IO.Path.Combine(IO.Path.GetTempPath(), "no-such-sd370.db")
        Dim failed As ValidationView = ac.Connect("RES1")
        Assert.False(failed.Value)
        Assert.Contains("no-such-sd370.db", failed.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Each card serial gets the same permission and ticket. AddNewEntryInTmp_Filter splits
    ''' "1-4711" into chid 1 and kcnr 4711, and turns 5_03_1207 into psnr 1-5-3-1207. When OCC is on
    ''' and region 5 is the RegionId, it gives 5-3-1207 instead.
    ''' </summary>
    Private Shared Function Filters(ParamArray Cards() As String) As GCollectionGRideFilter
        Dim list As New GCollectionGRideFilter
        For Each c As String In Cards
            list.Add(New GRideFilter With {.CardSerialNumber = c, .PermissionId = "5_03_1207", .TicketCode = "D5", .TicketCompanyCode = "RES1", .Usage = 1, .PriceGroupCode = "PG", .PriceGroupCompanyCode = "RES1"})
        Next
        Return list
    End Function

    <Fact>
    Public Sub RidesForInvoicingPerDayOrPerCombination()
        Dim ac = TestDb.Fresh()
        Dim perDay = ac.GetRideForInvoicing("RES1", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.AllDay, Filters("1-4711"))
        ' AllDay mode is expected to give one row per day with rides, here two days of the
        ' three-day range.
        Assert.Equal({#12/1/2026#, #12/2/2026#}, perDay.Select(Function(r) r.RideDate).ToArray())
        Assert.Equal("1-4711", perDay(1).CardSerialNumber)
        Assert.Equal("D5", perDay(1).TicketCode)
        Assert.Equal("5_03_1207", perDay(1).PermissionId)
        ' Combination mode with two cards is expected to give one row, dated the first day of the
        ' range.
        Dim combined = ac.GetRideForInvoicing("RES1", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.Combination, Filters("1-4711", "1-999"))
        Assert.Equal(1, combined.Count)
        Assert.Equal(#12/1/2026#, combined(1).RideDate)
        ' The RES2 filter goes to its own table, tmp_Filter_RES2, since GetNomTable keeps only the
        ' letters and digits of the company code.
        Assert.Equal(2, ac.GetRideForInvoicing("RES2", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.AllDay, Filters("1-4711")).Count)
        Assert.Null(ac.GetRideForInvoicing("RES1", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.AllDay, Nothing))
        ' "5002" has no hyphen, so the split gives one part and AddNewEntryInTmp_Filter returns
        ' False. The call is expected to give Nothing, while an empty filter collection gives an
        ' empty result.
        Assert.Null(ac.GetRideForInvoicing("RES1", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.AllDay, Filters("5002")))
        Assert.Equal(0, ac.GetRideForInvoicing("RES1", #12/1/2026#, #12/3/2026#, IRide.RideForInvoicingModeEnum.AllDay, New GCollectionGRideFilter).Count)
    End Sub

    <Fact>
    Public Sub RideHistoryOfCardAndBarcode()
        ' The added EEL row carries psnr 1-7-3-1300, which the permission filter 7_03_1300 below
        ' gives under the psnr rule: chid 1, region 7, company 3 without its zero, and ticket
        ' 1300.
        Dim ac = TestDb.Fresh("INSERT INTO EEL VALUES ('2026-12-03 10:00:00', 1, '4711', 0, '1-7-3-1300', 113, 1, 50, 20, '0', '1', 3)")
        Dim all = ac.GetRideHistory("RES1", #12/1/2026#, #12/31/2026#, New GRideFilter With {.CardSerialNumber = "1-4711"}, False)
        Assert.Equal(4, all.Count)
        Assert.Equal({"Lift A", "1", "4", "5_3_1207", "D5"}, {all(1).Location, all(1).DebitCredit, all(1).Remaining, all(1).PermissionId, all(1).TicketCode})
        ' The second ride is expected to have empty strings, not Nothing, for debit or credit and
        ' remaining.
        Assert.Equal({"", ""}, {all(2).DebitCredit, all(2).Remaining})
        ' Every filter field is set, and only the ride from the added EEL row is expected to
        ' match.
        Dim one = ac.GetRideHistory("RES1", #12/1/2026#, #12/31/2026#, New GRideFilter With {.CardSerialNumber = "1-4711", .PermissionId = "7_03_1300", .TicketCode = "X", .TicketCompanyCode = "RES2", .Usage = 2}, False)
        Assert.Equal(1, one.Count)
        Assert.Equal({"Valley chair", "7_03_1300", "X", "RES2"}, {one(1).Location, one(1).PermissionId, one(1).TicketCode, one(1).TicketCompanyCode})
        Dim barcode = ac.GetRideHistory("RES1", #12/1/2026#, #12/31/2026#, New GRideFilter With {.CardSerialNumber = "12-5003001208", .PermissionId = "5_03_1208"}, False)
        Assert.Equal(1, barcode.Count)
        Assert.Equal("DAY", barcode(1).TicketCode)
        ' The serial splits into two parts and chid 1 parses, yet a serial number with a letter is
        ' expected to give Nothing.
        Assert.Null(ac.GetRideHistory("RES1", #12/1/2026#, #12/31/2026#, New GRideFilter With {.CardSerialNumber = "1-47a"}, False))
    End Sub

    <Fact>
    Public Sub BlockAskAndUnblockCard()
        Dim ac = TestDb.Fresh()
        Dim card As New DataCarrierIdView(GDevice.GDeclaration.EChipType.Keycard, "4711")
        Assert.Equal(DataCarrierStatusEnum.NotBlocked, ac.IsDataCarrierBlocked("RES1", card))
        ' The block window runs from an hour ago to a day ahead, so it is in force at the check
        ' below.
        Assert.True(ac.BlockDataCarrier("RES1", card, Now.AddHours(-1), Now.AddDays(1), "Lost").Value)
        Assert.Equal(DataCarrierStatusEnum.Blocked, ac.IsDataCarrierBlocked("RES1", card))
        Assert.Equal("Lost", ac.GetBlockingMessage("RES1", card))
        ' A block is expected to apply to its own serial only.
        Assert.Equal(DataCarrierStatusEnum.NotBlocked, ac.IsDataCarrierBlocked("RES1", New DataCarrierIdView(GDevice.GDeclaration.EChipType.Keycard, "4712")))
        Assert.True(ac.UnblockDataCarrier("RES1", card).Value)
        Assert.Equal(DataCarrierStatusEnum.NotBlocked, ac.IsDataCarrierBlocked("RES1", card))
        ' After unblocking, the message is expected to be an empty string rather than Nothing.
        Assert.Equal("", ac.GetBlockingMessage("RES1", card))
    End Sub

    <Fact>
    Public Sub LocationsOfResort()
        Dim ac = TestDb.Fresh()
        Dim all = ac.GetDTALocations("RES1")
        Assert.Equal({"1", "2", "3", "10", "11", "12"}, all.Select(Function(l) l.Id).ToArray())
        Assert.Equal({"Gate", "LA", "Alpine Lift A"}, {all(1).Type, all(1).Name, all(1).Description})
        Assert.Equal({"Area", "Summit area"}, {all(5).Type, all(5).Name})
        Dim own = ac.GetDTALocations("RES2")
        Assert.Equal({"3", "20"}, own.Select(Function(l) l.Id).ToArray())
        ' An unknown company is expected to give Nothing, while an unknown contractor below gives
        ' an empty string.
        Assert.Null(ac.GetDTALocations("NONE"))
    End Sub

    <Fact>
    Public Sub ContractorCashDesksAndPermissionId()
        Dim ac = TestDb.Fresh()
        Assert.Equal("5", ac.GetDTAContractorId("RES1"))
        Assert.Equal("", ac.GetDTAContractorId("NONE"))
        Dim id = ac.GetG7PermissionId(New DTAReservationIdView With {.ClientId = "42", .TicketItemId = "T-1"}, "")
        ' The cash desk code keeps its leading zero as text, unlike the integer cash desk that
        ' GetDTACashDeskId returns below.
        Assert.Equal({"5", "03", "1207"}, {id.CompanyCode, id.CashDeskCode, id.SerialNumber.ToString()})
        Dim emitter As String = "", cashDesk As Integer = 0
        Assert.True(ac.GetDTACashDeskId("100", emitter, cashDesk).Value)
        Assert.Equal({"5", "3"}, {emitter, cashDesk.ToString()})
        Assert.False(ac.GetDTACashDeskId("1", emitter, cashDesk).Value)
        Dim seller As String = "none"
        ' A refused call is expected to leave the ByRef seller as it was.
        Assert.True(ac.GetWebCashDeskConfig("5", "1", "3", seller).Value)
        Assert.Equal("100", seller)
        Assert.False(ac.GetWebCashDeskConfig("7", "1", "3", seller).Value)
        Assert.Equal("100", seller)
    End Sub
End Class
