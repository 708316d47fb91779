Imports Xunit
Imports GKDLibCS
Imports GKDLibCS.Coding.Ski
Imports GSDControl
Imports GDevice
Imports Status = GDevice.GDeclaration.ERequestStatus
Imports Secure = GSDControl.GDeclaration.SecureModeEnum
Imports Notify = GDevice.GDeclaration.NotifyNotSecureEnum

Public Class EncodeTests
    ''' <summary>
    ''' The counter is shared by every caller of Sale, including BarcodeTests, so the control
    ''' numbers depend on test order. The first Sale gives Code RES1-03-2001.
    ''' </summary>
    Private Shared ControlNumber As Integer = 2000

    ''' <summary>
    ''' Units becomes the ticket code's NumberOfUnit, where zero is the default and negative values
    ''' are refunds. An EndValidity left as Nothing means six days from today.
    ''' </summary>
    Friend Shared Function Sale(ByVal Code As String, Optional ByVal Units As Integer = 0, Optional ByVal Deposit As Boolean = False, Optional ByVal EndValidity As Date = Nothing) As GRequest
        ControlNumber += 1
        Dim r As New GRequest With {.IsDeposit = Deposit}
        r.CompanyCode.Value = "RES1"
        r.CashDeskCode.Value = "03"
        r.Code.Value = "RES1-03-" & ControlNumber
        r.TicketCode.Value = Code
        r.StartValidityDate.Value = Today
        r.StopValidityDate.Value = Today.AddDays(6)
        ' A Date compared with Nothing is tested against Date.MinValue, so leaving out EndValidity
        ' and passing MinValue both give six days.
        r.RTicketsCodes.Add(New GRTicketCode With {.TicketCode = Code, .NumberOfUnit = Units, .StartValidity = Today, .EndValidity = If(EndValidity = Nothing, Today.AddDays(6), EndValidity)})
        Return r
    End Function

    Friend Shared Function Encode(ByVal Reader As BLLDevice, ByVal Request As GRequest, Optional ByVal Batch As Boolean = False, Optional ByVal AutoRecycle As Boolean = False, Optional ByVal DeleteExpired As Boolean = False) As EncodeKeycardResponseView
        Return GAccessControl.CurrentAccessControl.EncodeKeycard(Reader, Reader.Card, Request, AutoRecycle, DeleteExpired, Batch)
    End Function

    Friend Shared Function Permissions(ByVal Reader As BLLDevice) As GPermissionCollection
        Return GAccessControl.CurrentAccessControl.GetKeycardPermissions("RES1", Reader.Card).Permissions
    End Function

    <Fact>
    Public Sub NewLayerForEachLawControl()
        TestDb.Fresh()
        ' Each pair holds a ticket code and the permission class it must give on a blank card. The
        ' label must start with the code, and the id written back to the sale must equal the
        ' permission's Id.
        For Each c In {({"HRS1", "GPermissionSkiHour"}), ({"FREE1", "GPermissionSkiFreetime"}), ({"DAY1", "GPermissionSkiTime"}), ({"D51", "GPermissionSkiLimited"}),
                       ({"PTS1", "GPermissionSkiPoint"}), ({"SEC1", "GPermissionSkiSections"}), ({"AREA1", "GPermissionSkiAreaLimited"}), ({"OCCD1", "GPermissionOcc"})}
            Dim reader As New BLLDevice(NewCard())
            Dim request = Sale(c(0))
            Assert.True(Encode(reader, request).Success, c(0) & " " & request.Status.ToString())
            Dim p = Permissions(reader).Single()
            Assert.Equal(c(1), p.GetType().Name)
            Assert.StartsWith(c(0), p.Label)
            Assert.Equal(p.Id, request.RTicketsCodes(1).PermissionUPID)
        Next
    End Sub

    <Fact>
    Public Sub TopUpRefundAndExtension()
        TestDb.Fresh("INSERT INTO GACSkiTicket VALUES (220, 104, 1, 20, 0, NULL, NULL, NULL)", "INSERT INTO GACSkiTicketCodeStandard VALUES (220, 3, 1, 0, 1, 1, 0)")
        Dim reader As New BLLDevice(NewCard())
        Encode(reader, Sale("D51"))
        ' One D51 sale alone is expected to leave 5 days (RefusedSales checks this), so topping up
        ' by 3 must give 8.
        Assert.True(Encode(reader, Sale("D51", 3)).Success)
        Assert.Equal(8, CType(Permissions(reader).Single(), GPermissionSkiLimited).RemainingDays)
        Dim card = NewCard()
        ' The hand-written layer holds 5 remaining days for company 7. A refund of 2 must leave 3
        ' days, and the layer must keep issuer 7.
        Dim refundCard = Cards.SkiLayer(card, 51, 51, Sub(c) c.bm51.RemainingDays = 5)
        refundCard.CompanyNumber = 7
        Dim refundReader = Written(card)
        Assert.True(Encode(refundReader, Sale("D51", -2)).Success)
        Assert.Equal({7, 3}, {Permissions(refundReader).Single().IssuerControlId, CType(Permissions(refundReader).Single(), GPermissionSkiLimited).RemainingDays})
        Dim area As New BLLDevice(NewCard())
        Encode(area, Sale("AREA1"))
        ' Extending the AREA1 layer with EXT1 is expected to give 8 and 2 days on its first two
        ' areas.
        Assert.True(Encode(area, Sale("EXT1")).Success)
        Assert.Equal({8, 2}, CType(Permissions(area).Single(), GPermissionSkiAreaLimited).Areas.Take(2).Select(Function(a) a.Days).ToArray())
    End Sub

    <Fact>
    Public Sub AreaCreditJoinsLayerOfOtherCompanyHoldingItsPools()
        TestDb.Fresh("INSERT INTO GACSkiTicket VALUES (221, 107, 1, 20, 0, NULL, NULL, NULL)", "INSERT INTO GACSkiTicketCodeStandard VALUES (221, 3, 1, 0, 0, 0, 0)",
                     "INSERT INTO GACSkiValidity VALUES (118, 'Summit days', 54, 62, 0, 0, 48, 0, 10)", "INSERT INTO GACSkiMultiCredit VALUES (118, 2, 2, '0,11,0,0,0', '0,5,0,0,0', '0,20,0,0,0', '0,2,0,0,0', '0,2,0,0,0', 0, 0)",
                     "INSERT INTO GACSkiTicket VALUES (222, 118, 1, 10, 0, NULL, NULL, NULL)", "INSERT INTO GACSkiTicketCodeStandard VALUES (222, 3, 1, 1, 0, 0, 0)",
                     "INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'SUM', 1, 222, 118, 1)")
        Dim card = NewCard()
        ' Writes an area layer of company 7 with 6 and 2 days on its first two areas. Selling SUM1
        ' must add to that layer, keeping issuer 7 and raising the first area to 8, rather than
        ' add a layer.
        Cards.SkiLayer(card, 54, 54, Sub(c)
                                         c.mm54 = {New sd_mask54_area With {.Days = 6, .Len = 5}, New sd_mask54_area With {.Days = 2, .Len = 5}, Nothing, Nothing, Nothing}
                                         c.UpdateMask54RawData()
                                     End Sub).CompanyNumber = 7
        Dim reader = Written(card)
        Assert.True(Encode(reader, Sale("SUM1")).Success)
        Dim p = CType(Permissions(reader).Single(), GPermissionSkiAreaLimited)
        Assert.Equal({7, 8}, {p.IssuerControlId, p.Areas(0).Days})
    End Sub

    <Fact>
    Public Sub OccDepositAndSecureModes()
        ' With the time credit set to 3 units, the OCCM1 sale must encode an OCC duration of 3.
        TestDb.Fresh("UPDATE GACSkiTimeCredit SET SDRefUnit = 2, SDNumberOfUnit = 3 WHERE SDInternalRef = 109")
        Dim dayCredit As New BLLDevice(NewCard())
        Assert.True(Encode(dayCredit, Sale("OCCM1")).Success)
        Assert.Equal(3, CType(DecodeBase.Decode(dayCredit.Card.Layers(0), GOccKeyFinder.MyInstance), DecodeOcc).Data.Duration)
        Dim reader As New BLLDevice(NewCard())
        Assert.True(Encode(reader, Sale("OCCD1")).Success)
        Dim second = Sale("OCCP1")
        ' A second OCC sale on a card that already holds one must fail with eKDLayerAlreadyExists.
        Assert.False(Encode(reader, second).Success)
        Assert.Equal(Status.eKDLayerAlreadyExists, second.Status)
        Dim deposit As New BLLDevice(NewCard())
        Assert.True(Encode(deposit, Sale("DEP1", Deposit:=True)).Success)
        Dim p = Permissions(deposit).Single()
        Assert.True(p.IsDeposit)
        ' A deposit is expected to get a fixed end date, not the six days the sale asks for.
        Assert.Equal(#4/30/2027#, p.EndValidityDate)
        Dim config = GGlobal.GGSDC.CommonConfig
        Try
            ' Each row gives the secure mode, ticket, deposit flag, expected status and expected
            ' notice for a card that is not secure. Success is expected only where the status is
            ' eOK. With Deny, DAY1 still passes while D51 is refused. With NoCheck, DAY1 gives
            ' eKDNotSecureNoCheck and fails.
            For Each c In {({Secure.eSecureModeDeny, "D51", False, Status.eKDNotSecure, Notify.eNoNotify}),
                           ({Secure.eSecureModeDeny, "DEP1", True, Status.eKDSkiDeposit, Notify.eNoNotify}),
                           ({Secure.eSecureModeDeny, "DAY1", False, Status.eOK, Notify.eNoNotify}),
                           ({Secure.eSecureModeWarn, "D51", False, Status.eOK, Notify.eWarnNotSecure}),
                           ({Secure.eSecureModeLinkedToGACM, "D51", False, Status.eOK, Notify.eLinkToGACM}),
                           ({Secure.eSecureModeNoCheck, "DAY1", False, Status.eKDNotSecureNoCheck, Notify.eNoNotify})}
                config.SecureMode = CType(c(0), Secure)
                Dim request = Sale(CStr(c(1)), Deposit:=CBool(c(2)))
                Dim insecure As New BLLDevice(NewCard(Secure:=False))
                Assert.Equal(CType(c(3), Status) = Status.eOK, Encode(insecure, request).Success)
                Assert.Equal({c(3), c(4)}, {CObj(request.Status), CObj(request.NotifyNotSecure)})
            Next
        Finally
            ' SecureMode sits on shared config, so it is reset to Deny even when an assertion
            ' fails.
            config.SecureMode = Secure.eSecureModeDeny
        End Try
    End Sub

    <Fact>
    Public Sub BatchReplaceDeleteExpiredAndAutoRecycle()
        TestDb.Fresh()
        Dim reader As New BLLDevice(NewCard())
        Encode(reader, Sale("D51"))
        ' In batch mode the PTS1 sale must replace the D51 layer, leave only a point permission
        ' and report NeedRecycle.
        Dim replace = Encode(reader, Sale("PTS1"), Batch:=True)
        Assert.True(replace.Success AndAlso replace.NeedRecycle)
        Assert.IsType(Of GPermissionSkiPoint)(Permissions(reader).Single())
        Dim card = NewCard()
        ' The layer expired yesterday. With DeleteExpired it must be removed, and the new D51 must
        ' end six days ahead.
        Cards.SkiLayer(card, 51, 51, Sub(c) c.SetExpirationDate(Today.AddDays(-1), False))
        Dim expired = Written(card)
        Dim cleared = Encode(expired, Sale("D51"), DeleteExpired:=True)
        Assert.True(cleared.Success AndAlso cleared.NeedRecycle)
        Assert.Equal(Today.AddDays(6), Permissions(expired).Single().EndValidityDate)
        Dim card2 = NewCard()
        ' A card holding two layers must be recycled by AutoRecycle down to the one DAY1
        ' permission. The last call checks that AutoRecycle also succeeds on a blank card.
        Cards.SkiLayer(card2, 52, 52)
        Cards.SkiLayer(card2, 51, 51)
        Dim full = Written(card2)
        Dim recycled = Encode(full, Sale("DAY1"), AutoRecycle:=True)
        Assert.True(recycled.Success AndAlso recycled.NeedRecycle)
        Assert.IsType(Of GPermissionSkiTime)(Permissions(full).Single())
        Assert.True(Encode(New BLLDevice(NewCard()), Sale("DAY1"), AutoRecycle:=True).Success)
    End Sub

    <Fact>
    Public Sub RefusedSales()
        ' Unlike the tickets added in other tests, RLD gets no GACSkiTicketCodeStandard row, and
        ' its sale is expected to fail with eKDUnknowControlData.
        TestDb.Fresh("INSERT INTO GACSkiTicket VALUES (230, 104, 1, 10, 2, NULL, NULL, NULL)", "INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'RLD', 1, 230, 104, 1)")
        ' Each row gives a ticket, its units and the status expected. A refused sale must leave
        ' the blank card with no layer.
        For Each c In {({"RLD1", 0, Status.eKDUnknowControlData}), ({"D51", 64, Status.eKDSkiDaysExceed}), ({"D51", -1, Status.eKDInvalidValue}),
                       ({"PTS1", 70000, Status.eKDSkiPointsExceed}), ({"HRS1", 3000, Status.eKDSkiHoursExceed})}
            Dim request = Sale(CStr(c(0)), CInt(c(1)))
            Dim reader As New BLLDevice(NewCard())
            Assert.False(Encode(reader, request).Success)
            Assert.Equal(c(2), CObj(request.Status))
            Assert.Empty(reader.Card.AllLayers)
        Next
        ' An end validity long past is expected to fail with eKDStartValidDate.
        Dim old = Sale("D51", EndValidity:=#12/31/1999#)
        Assert.False(Encode(New BLLDevice(NewCard()), old).Success)
        Assert.Equal(Status.eKDStartValidDate, old.Status)
        Dim reader2 As New BLLDevice(NewCard())
        Encode(reader2, Sale("D51"))
        ' Adds 2 and 60 days to the 5 already on the card, 67 in all. The whole request must be
        ' refused with the card still at 5, so neither code is applied.
        Dim twoCodes = Sale("D51", 2)
        twoCodes.RTicketsCodes.Add(New GRTicketCode With {.TicketCode = "D51", .NumberOfUnit = 60, .StartValidity = Today, .EndValidity = Today.AddDays(6)})
        Assert.False(Encode(reader2, twoCodes).Success)
        Assert.Equal(Status.eKDSkiDaysExceed, twoCodes.Status)
        Assert.Equal(5, CType(Permissions(reader2).Single(), GPermissionSkiLimited).RemainingDays)
    End Sub

    <Fact>
    Public Sub CancelSkiOccAndExtensionDays()
        TestDb.Fresh("INSERT INTO GACSkiTicket VALUES (240, 112, 1, 10, 0, NULL, NULL, NULL)", "INSERT INTO GACSkiTicketCodeStandard VALUES (240, 2, 1, 1, 0, 0, 0)",
                     "INSERT INTO G7Link (CompanyCode, TicketCode, Usage, TicketRef, ValidityRef, CustomerTypeRef) VALUES ('RES1', 'XTD', 1, 240, 112, 1)")
        Dim ac = GAccessControl.CurrentAccessControl
        Dim reader As New BLLDevice(NewCard())
        Dim days = Sale("D51"), occ = Sale("OCCD1")
        Encode(reader, days)
        Encode(reader, occ)
        Dim cancel = Sale("D51")
        ' The added code carries only its ticket code. Both ids must be written back in request
        ' order, and both layers must be gone.
        cancel.RTicketsCodes.Add(New GRTicketCode With {.TicketCode = "OCCD1"})
        Assert.True(ac.CancelKeycard(reader, reader.Card, cancel))
        Assert.Equal({days.RTicketsCodes(1).PermissionUPID, occ.RTicketsCodes(1).PermissionUPID}, {cancel.RTicketsCodes(1).PermissionUPID, cancel.RTicketsCodes(2).PermissionUPID})
        Assert.Empty(reader.Card.AllLayers)
        Dim area As New BLLDevice(NewCard())
        Encode(area, Sale("AREA1"))
        ' XTD1 must raise the first area from 6 to 8 days, and cancelling XTD1 must bring it back
        ' to 6.
        Assert.True(Encode(area, Sale("XTD1")).Success)
        Assert.Equal(8, CType(Permissions(area).Single(), GPermissionSkiAreaLimited).Areas(0).Days)
        Assert.True(ac.CancelKeycard(area, area.Card, Sale("XTD1")))
        Assert.Equal(6, CType(Permissions(area).Single(), GPermissionSkiAreaLimited).Areas(0).Days)
        Dim card = NewCard()
        ' Cards.SkiLayer sets RightNumber to 1 by default. With 2, the cancel must fail with
        ' eKDLevelNumberWrong and leave the layer in place.
        Cards.SkiLayer(card, 51, 51, Sub(c) c.bm.RightNumber = 2)
        Dim child = Written(card)
        Dim wrong = Sale("D51")
        Assert.False(ac.CancelKeycard(child, child.Card, wrong))
        Assert.Equal(Status.eKDLevelNumberWrong, wrong.Status)
        Assert.Single(child.Card.AllLayers)
        Dim held As New BLLDevice(NewCard())
        Encode(held, Sale("D51"))
        Dim notHeld = Sale("D51")
        notHeld.RTicketsCodes.Add(New GRTicketCode With {.TicketCode = "OCCD1"})
        ' Asking to cancel an OCC permission the card lacks must fail with
        ' eKDInvalidDataCarrierStatus. The later OCCD1 sale gives two permissions, showing the D51
        ' layer was kept.
        Assert.False(ac.CancelKeycard(held, held.Card, notHeld))
        Assert.Equal(Status.eKDInvalidDataCarrierStatus, notHeld.Status)
        Encode(held, Sale("OCCD1"))
        Assert.Equal(2, Permissions(held).Count)
    End Sub
End Class
