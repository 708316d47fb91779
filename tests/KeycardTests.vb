Imports Xunit
Imports GKDLibCS
Imports GKDLibCS.Coding.Ski
Imports GSDControl

Public Class KeycardTests
    <Fact>
    Public Sub ReadsEveryLayerAsPermission()
        Dim ac = TestDb.Fresh()
        Dim card = NewCard()
        SkiLayer(card, 14, 14, Sub(c) c.bm14.HoursAccount = 600)
        SkiLayer(card, 25, 25, Sub(c) c.bm25.Account1 = 125)
        SkiLayer(card, 50, 50)
        SkiLayer(card, 51, 51, Sub(c) c.bm51.RemainingDays = 5)
        SkiLayer(card, 52, 52, Sub(c) c.bm52.RemainingPoints = 100)
        SkiLayer(card, 53, 53, Sub(c) c.bm53.Sections = {10, 5, 0, 0, 0, 0, 0})
        SkiLayer(card, 54, 54, Sub(c)
                                   c.mm54 = {New sd_mask54_area With {.Days = 6, .Len = 5}, New sd_mask54_area With {.Days = 2, .Len = 5}, Nothing, Nothing, Nothing}
                                   c.UpdateMask54RawData()
                               End Sub)
        OccLayer(card, 77, 903, OccTicketType.Day, OccUnit.Day, 3)
        ' These two bare layers carry no ski coding: application 52 with company 7, and
        ' application &H1B.
        card.AddLayer(New RFLayer With {.ApplicationNumber = 52, .CompanyNumber = 7})
        card.AddLayer(New RFLayer With {.ApplicationNumber = &H1B})
        ' Byte 5 of an otherwise valid layer 51 is altered after it was built. CByte keeps the
        ' addition in Byte.
        SkiLayer(card, 51, 51).Data(5) += CByte(1)
        SkiLayer(card, 60, 51)
        OccLayer(card, 78, 903, OccTicketType.Day, OccUnit.Day, 3)
        CutOccLayer(card)
        Dim read = ac.GetKeycardPermissions("RES1", Written(card).Card)
        Assert.True(read.RequestStatus.Value)
        Dim p = read.Permissions
        Assert.Equal({GetType(GPermissionSkiHour), GetType(GPermissionSkiFreetime), GetType(GPermissionSkiTime), GetType(GPermissionSkiLimited), GetType(GPermissionSkiPoint),
                      GetType(GPermissionSkiSections), GetType(GPermissionSkiAreaLimited), GetType(GPermissionOcc), GetType(GPermissionSkiUnknown), GetType(GPermissionSkiUnknown),
                      GetType(GPermissionSkiUnknown), GetType(GPermissionSkiUnknown), GetType(GPermissionOcc)}, p.Select(Function(x) x.GetType()).ToArray())
        ' p(3) comes from the fourth layer added, layer 51, so its LayerNumber is 4. Its Id joins
        ' issuer company 5, cash desk 03 and ticket number 1207 with underscores.
        Dim days = p(3)
        Assert.Equal({"D51 5-day ticket", "Alpine (10)", "Alpine (5)", "03", "1207", "5_03_1207", "D5", "RES1", "4"},
                     {days.Label, days.DomainLabel, days.IssuerCompanyLabel, days.CashDeskCode, days.TicketNumber.ToString(), days.Id, days.TicketCode, days.IssuerG7CompanyCode, days.LayerNumber.ToString()})
        Assert.Equal({Today, Today.AddDays(2)}, {days.StartValididityDate, days.EndValidityDate})
        Assert.Equal("Remaining days", days.GetDisplayProperties()(0).Name)
        ' The OCC Id again starts with company 5, followed by the 77 passed to OccLayer.
        Assert.Equal({"OCCD1 OCC days", "Alpine (10)", "5_77_3001001", "03"}, {p(7).Label, p(7).DomainLabel, p(7).Id, p(7).CashDeskCode})
        ' The status messages line up, in layer order, with: the company-7 layer, the &H1B layer,
        ' layer 51 with byte 5 changed, the mask-60 layer with left code 51, and the cut OCC
        ' layer.
        Assert.Equal({"Unknown permission", "Invalid fixed data", "Unknown mask", "Missing public key", "Invalid variable data"}, p.Skip(8).Select(Function(x) x.StatusMsg).ToArray())
        Assert.Equal(PermissionView.StatusCodeEnum.NOK, p(12).StatusCode)
        ' A card with no layers yields Nothing rather than an empty result.
        Assert.Null(ac.GetKeycardPermissions("RES1", NewCard()))
    End Sub

    Private Shared Function ReadOne(ByVal Card As RFDataCarrier) As PermissionView
        ' Single throws unless exactly one permission is read, so every card passed here must hold
        ' exactly one layer. The tests that use it call TestDb.Fresh first.
        Return GAccessControl.CurrentAccessControl.GetKeycardPermissions("RES1", Written(Card).Card).Permissions.Single()
    End Function

    <Fact>
    Public Sub RulesOfDaysPointsHoursAndTime()
        TestDb.Fresh()
        Dim days = CType(ReadOne(Layer51(5)), GPermissionSkiLimited)
        Assert.True(days.IsValid(Now) AndAlso days.IsRefundable() AndAlso days.IsCancelable() AndAlso days.IsReloadable())
        ' Both values are cast to Integer so that they compare as one array.
        Assert.Equal({5, CInt(GData.GDeclaration.ETicketPermissionType.TTP_TimeLimited)}, {days.RemainingCredit, CInt(days.TicketPermissionType)})
        Dim used = CType(ReadOne(Layer51(4)), GPermissionSkiLimited)
        ' With 4 days left the layer is no longer cancelable, while 5 days was. At 0 days it is
        ' neither valid, refundable nor reloadable.
        Assert.False(used.IsCancelable())
        Dim empty = CType(ReadOne(Layer51(0)), GPermissionSkiLimited)
        Assert.False(empty.IsValid(Now) OrElse empty.IsRefundable() OrElse empty.IsReloadable())
        ' The 5-day layer is not valid three days ahead.
        Assert.False(days.IsValid(Today.AddDays(3)))

        Dim points = ReadOne(SkiCard(52, 52, Sub(c) c.bm52.RemainingPoints = 100))
        Assert.True(points.IsCancelable() AndAlso points.IsRefundable() AndAlso points.IsValid(Now))
        Assert.Equal("100", points.GetDisplayProperties()(0).Value)
        Assert.False(ReadOne(SkiCard(52, 52, Sub(c) c.bm52.RemainingPoints = 0)).IsValid(Now))

        Dim hours = ReadOne(SkiCard(14, 14, Sub(c) c.bm14.HoursAccount = 600))
        Assert.True(hours.IsCancelable())
        Assert.False(hours.IsRefundable())
        Assert.Equal("600 minutes", hours.GetDisplayProperties()(0).Value)
        ' 600 minutes is cancelable but 540 is not. The hours account is shown in minutes and is
        ' never refundable here.
        Assert.False(ReadOne(SkiCard(14, 14, Sub(c) c.bm14.HoursAccount = 540)).IsCancelable())

        ' A use counter of 1 makes a time layer neither cancelable, refundable nor reloadable; the
        ' default layer stays cancelable.
        Dim time = ReadOne(SkiCard(50, 50, Sub(c) c.bm.UseCounter = 1))
        Assert.False(time.IsCancelable() OrElse time.IsRefundable() OrElse time.IsReloadable())
        Assert.True(ReadOne(SkiCard(50, 50)).IsCancelable())

        Dim leapDay = ReadOne(SkiCard(52, 52, Sub(c)
                                                  ' The stored month and day 02-29 resolve to
                                                  ' 2028-02-29 for an expiration of 2029-01-31,
                                                  ' because 2029 has no 29 February.
                                                  c.SetExpirationDate(#1/31/2029#, False) : c.bm.BTMonth = 2 : c.bm.BTDay = 29
                                              End Sub))
        Assert.Equal(#2/29/2028#, leapDay.LastUseDate)

        ' The SQL passed to Fresh runs on the new database, setting SDHourByDay for validity 104,
        ' the one used by D5.
        TestDb.Fresh("UPDATE GACSkiNoConsTimeCredit SET SDHourByDay = 1 WHERE SDInternalRef = 104")
        Dim window = ReadOne(SkiCard(51, 51, Sub(c)
                                                 c.bm.UseCounter = 1 : c.bm.BTMonth = CByte(Today.Month) : c.bm.BTDay = CByte(Today.Day)
                                                 ' FirstEntry counts ten-minute steps since midnight.
                                                 ' At 09:35, 575 / 10 gives 57, and just after
                                                 ' midnight Max lifts 0 to 1. The second display row
                                                 ' then shows a window such as 09:30 ==> 13:00.
                                                 c.bm51.RemainingDays = 4 : c.bm51.FirstEntry = Math.Max(1, CInt(Int(Now.TimeOfDay.TotalMinutes / 10)))
                                             End Sub))
        Assert.Matches("^\d\d:\d\d ==> \d\d:\d\d$", window.GetDisplayProperties()(1).Value)
    End Sub

    <Fact>
    Public Sub RulesOfFreetimeSectionsAreasAndUnknown()
        TestDb.Fresh()
        Dim free = ReadOne(SkiCard(25, 25, Sub(c)
                                               ' Account1 is shown divided by ten with two
                                               ' decimals, so 125 becomes 12.50. The expected text
                                               ' is formatted the same way, so the decimal
                                               ' separator matches the current culture.
                                               c.bm25.Account1 = 125 : c.bm25.Account2 = 5 : c.bm.Vip = 1
                                           End Sub))
        Assert.True(free.IsValid(Now) AndAlso free.IsRefundable())
        Assert.False(free.IsCancelable() OrElse free.IsReloadable())
        Assert.Equal({(12.5).ToString("0.00"), "5"}, free.GetDisplayProperties().Select(Function(d) d.Value).ToArray())
        ' With both accounts at zero the layer is invalid, and its second row reads No insurance.
        Dim noCredit = ReadOne(SkiCard(25, 25))
        Assert.False(noCredit.IsValid(Now))
        Assert.Equal("No insurance", noCredit.GetDisplayProperties()(1).Value)

        Dim sections = ReadOne(SkiCard(53, 53, Sub(c) c.bm53.Sections = {10, 5, 0, 0, 0, 0, 0}))
        Assert.True(sections.IsCancelable() AndAlso sections.IsValid(Now))
        ' The first section holds 10 passages and is labelled Glacier. When all seven sections are
        ' zero, the layer is neither cancelable nor valid.
        Assert.Equal({"Glacier", "10 passages"}, {sections.GetDisplayProperties()(0).Name, sections.GetDisplayProperties()(0).Value})
        Dim usedSections = ReadOne(SkiCard(53, 53, Sub(c) c.bm53.Sections = {0, 0, 0, 0, 0, 0, 0}))
        Assert.False(usedSections.IsCancelable() OrElse usedSections.IsValid(Now))

        Dim areas = CType(ReadOne(Layer54(6, 2)), GPermissionSkiAreaLimited)
        Assert.True(areas.IsKnownAreas AndAlso areas.IsCancelable() AndAlso areas.IsValid(Now) AndAlso areas.IsReloadable())
        ' Each area contributes a name row and a days row, in area order. Unused entries left as
        ' Nothing add no rows.
        Assert.Equal({"Summit area", "6 days", "Restaurant", "2 days"}, areas.GetDisplayProperties().SelectMany(Function(d) {d.Name, d.Value}).ToArray())
        Dim usedAreas = ReadOne(Layer54(0, 0))
        Assert.False(usedAreas.IsCancelable() OrElse usedAreas.IsValid(Now))

        ' A layer whose left code 40 differs from its mask 51 reads as an unknown permission that
        ' allows nothing.
        Dim unknown = ReadOne(SkiCard(51, 40))
        Assert.Equal("Unknown permission", unknown.Label)
        Assert.False(unknown.IsCancelable() OrElse unknown.IsRefundable() OrElse unknown.IsReloadable())
    End Sub

    <Fact>
    Public Sub RulesOfOccPermissions()
        TestDb.Fresh()
        Dim card = NewCard()
        OccLayer(card, 77, 903, OccTicketType.Day, OccUnit.Day, 3)
        Dim days = ReadOne(card)
        ' An OCC day ticket maps to the Time type, with its 3 days as remaining credit. With 0
        ' days it is not valid tomorrow.
        Assert.Equal({CInt(GData.GDeclaration.ETicketPermissionType.Time), 3}, {CInt(days.TicketPermissionType), days.RemainingCredit})
        Assert.True(days.IsValid(Now) AndAlso days.IsCancelable())
        Assert.False(days.IsRefundable() OrElse days.IsReloadable())
        Assert.Equal("3", days.GetDisplayProperties()(0).Value)
        card = NewCard()
        OccLayer(card, 77, 903, OccTicketType.Day, OccUnit.Day, 0)
        Assert.False(ReadOne(card).IsValid(Today.AddDays(1)))
        card = NewCard()
        OccLayer(card, 77, 902, OccTicketType.Limited, OccUnit.Point, 0)
        Dim points = ReadOne(card)
        ' A limited ticket counted in points maps to the Point type and is invalid at 0 points.
        Assert.Equal(GData.GDeclaration.ETicketPermissionType.Point, points.TicketPermissionType)
        Assert.False(points.IsValid(Now))
        card = NewCard()
        OccLayer(card, 77, 901, OccTicketType.TimeInterval, OccUnit.None, 0)
        Dim period = ReadOne(card)
        ' A time-interval ticket maps to Period. It has no credit and no display rows, yet it is
        ' valid now.
        Assert.Equal({CInt(GData.GDeclaration.ETicketPermissionType.Period), 0, 0}, {CInt(period.TicketPermissionType), period.RemainingCredit, period.GetDisplayProperties().Length})
        Assert.True(period.IsValid(Now))
    End Sub

    ''' <summary>
    ''' Builds a card with one ski layer. Configure may be Nothing when the defaults are enough.
    ''' </summary>
    Private Shared Function SkiCard(ByVal Mask As Byte, ByVal LeftCode As Byte, Optional ByVal Configure As Action(Of CodeSki) = Nothing) As RFDataCarrier
        Dim card = NewCard()
        SkiLayer(card, Mask, LeftCode, Configure)
        Return card
    End Function

    Private Shared Function Layer51(ByVal RemainingDays As Integer) As RFDataCarrier
        Return SkiCard(51, 51, Sub(c) c.bm51.RemainingDays = RemainingDays)
    End Function

    Private Shared Function Layer54(ByVal Days1 As Integer, ByVal Days2 As Integer) As RFDataCarrier
        Return SkiCard(54, 54, Sub(c)
                                   c.mm54 = {New sd_mask54_area With {.Days = Days1, .Len = 5}, New sd_mask54_area With {.Days = Days2, .Len = 5}, Nothing, Nothing, Nothing}
                                   c.UpdateMask54RawData()
                               End Sub)
    End Function

    <Fact>
    Public Sub RecycleUnblocksBlockedCardOnly()
        Dim ac = TestDb.Fresh()
        Dim blocked = Written(NewCard("100"))
        Dim other = Written(NewCard("200"))
        Dim blockedId As New DataCarrierIdView(blocked.Card.Descriptor)
        ' The block runs from an hour ago to tomorrow, so it is in force when the card is
        ' recycled.
        ac.BlockDataCarrier("RES1", blockedId, Now.AddHours(-1), Now.AddDays(1), "Stolen")
        Assert.True(ac.RecycleDataCarrier("RES1", blocked, blocked.Directory()).Value)
        Assert.Equal(DataCarrierStatusEnum.NotBlocked, ac.IsDataCarrierBlocked("RES1", blockedId))
        ' Recycling a card that was never blocked also succeeds and leaves it not blocked.
        Assert.True(ac.RecycleDataCarrier("RES1", other, other.Directory()).Value)
        Assert.Equal(DataCarrierStatusEnum.NotBlocked, ac.IsDataCarrierBlocked("RES1", New DataCarrierIdView(other.Card.Descriptor)))
    End Sub

    <Fact>
    Public Sub DeletesOneLayer()
        Dim ac = TestDb.Fresh()
        Dim card = NewCard()
        SkiLayer(card, 51, 51)
        SkiLayer(card, 52, 52)
        Dim reader = Written(card)
        Dim permissions = ac.GetKeycardPermissions("RES1", reader.Card).Permissions
        Assert.True(ac.DeletePermissionOnDataCarrier("RES1", reader, reader.Directory(), permissions(0)).Value)
        ' Removing layer 1 leaves the other layer still numbered 2, so layers are not renumbered.
        Assert.Equal({2}, reader.Card.AllLayers.Select(Function(l) l.LayerNumber).ToArray())
        ' Deleting the same permission a second time still reports success.
        Assert.True(ac.DeletePermissionOnDataCarrier("RES1", reader, reader.Directory(), permissions(0)).Value)
        permissions(1).LayerNumber = 0
        ' A LayerNumber of 0 is refused with a message naming LayerNumber, and the card keeps its
        ' one layer.
        Dim refused = ac.DeletePermissionOnDataCarrier("RES1", reader, reader.Directory(), permissions(1))
        Assert.False(refused.Value)
        Assert.Contains("LayerNumber", refused.ErrorMessage)
        Assert.Equal(1, reader.Card.AllLayers.Count)
    End Sub
End Class
