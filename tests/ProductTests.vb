Imports Xunit
Imports GSDControl

Public Class ProductTests
    ''' <summary>
    ''' Builds a filter for a ticket code of company RES1 with usage 1, the shape every product
    ''' lookup here takes.
    ''' </summary>
    Private Shared Function Product(ByVal Code As String) As GProductFilter
        Dim ticket As New GData.GTicket
        ticket.CompanyCode.Value = "RES1"
        ticket.Code.Value = Code
        Return New GProductFilter With {.Ticket = ticket, .TicketUsage = 1}
    End Function

    Private Shared Function AsDictionary(ByVal Items As GCollectionDTAProperty) As Dictionary(Of String, String)
        ' ToDictionary throws on a repeated key, so the test would also fail if a property were
        ' returned twice.
        Return Items.ToDictionary(Function(p) p.Key, Function(p) p.Value)
    End Function

    <Fact>
    Public Sub ProductChecksByLawControl()
        Dim ac = TestDb.Fresh()
        ' D5 is a 5-day ticket counted in days, and a code with no configuration, XX, is not
        ' controlled.
        Assert.True(ac.IsProductControlled(Product("D5")))
        Assert.False(ac.IsProductControlled(Product("XX")))
        Dim days = ac.GetAccessControlProduct(Product("D5"))
        Assert.Equal({CInt(GDeclaration.ELawControl.eSkiTicketDayType), 5, CInt(GDeclaration.ESDRefUnit.eRuDay)}, {CInt(days.DurationType), days.Duration, CInt(days.SDRefUnit)})
        Assert.False(days.IsDepotAllowed)
        Assert.Equal(100, ac.GetAccessControlProduct(Product("PTS")).Duration)
        Assert.Equal(GDeclaration.ESDRefUnit.eRuHour, ac.GetAccessControlProduct(Product("HRS")).SDRefUnit)
        ' FREE has no cap, so both its duration and its unit are 0.
        Dim noCap = ac.GetAccessControlProduct(Product("FREE"))
        Assert.Equal({0, 0}, {noCap.Duration, CInt(noCap.SDRefUnit)})
        Assert.True(ac.GetAccessControlProduct(Product("DEP")).IsDepotAllowed)
        ' An unknown code yields Nothing here, and IsProductDeposit gives False for it rather than
        ' failing.
        Assert.Null(ac.GetAccessControlProduct(Product("XX")))
        Assert.True(ac.IsProductDeposit(Product("DEP")))
        Assert.False(ac.IsProductDeposit(Product("D5")))
        Assert.False(ac.IsProductDeposit(Product("XX")))
    End Sub

    <Fact>
    Public Sub DTAPropertiesOfProduct()
        Dim ac = TestDb.Fresh()
        Dim props = AsDictionary(ac.GetProductDTAProperties(Product("D5")))
        ' D5 carries domain 5, consumer 1 and validity 104 as 370- properties; an unknown product
        ' yields Nothing.
        Assert.Equal({"5", "1", "104"}, {props("370-Domain"), props("370-Consumer"), props("370-Validity")})
        Assert.Null(ac.GetProductDTAProperties(Product("XX")))
    End Sub

    <Fact>
    Public Sub EncodingPropertiesOfProduct()
        ' Restriction 210 is cleared before the lookup. Chip 99 is absent from SupportedChipId, so
        ' only supported chip ids are joined with semicolons, with one reusable flag per chip in
        ' SupportedChipIdReusable.
        Dim ac = TestDb.Fresh("UPDATE GACSkiTicket SET RestrictionId = NULL WHERE SDInternalRef = 210")
        Dim area = AsDictionary(ac.GetEncodingProductProperties({1, 12, 99}, Product("AREA")))
        Assert.Equal({"1", "False", "54", "48", "3", "20", "12", "1", "3", "10", "1;12", "1;0", "0;1;2;3;4;5", "200"},
                     {area("RECHTS_TYP"), area("OnCardCompatibility"), area("WERTTYP"), area("APPL_ID"), area("BITS_REGION_1"), area("LIMIT_REGION_1"), area("GEBIET_2"),
                      area("DATENFORMAT_ISO"), area("STATUS_BITMASK"), area("POOL_ID"), area("SupportedChipId"), area("SupportedChipIdReusable"), area("FlexSpaceStructureId"), area("WERT")})
        ' Only the first ten characters of the season end are compared, in dd.MM.yyyy form.
        Assert.Equal("30.04.2027", area("SAISONENDE").Substring(0, 10))
        Dim sections = AsDictionary(ac.GetEncodingProductProperties({12}, Product("SEC")))
        Assert.Equal({"10", "2"}, {sections("PUNKTE_SEKTION_1"), sections("BITS_SEKTION_2")})
        ' A section product has section keys but no region or flex-space keys.
        Assert.False(sections.ContainsKey("BITS_REGION_1") OrElse sections.ContainsKey("FlexSpaceStructure"))
        Dim occ = AsDictionary(ac.GetEncodingProductProperties({}, Product("OCCM")))
        Assert.Equal({"True", "5", "1", "911", "1", "901", "1"}, {occ("OnCardCompatibility"), occ("OCC_TARGETREGION"), occ("OCC_USAGEDOMAIN"), occ("OCC_DEPOTTICKETID"), occ("OCC_RESTRICTIONID"), occ("OCC_TICKETID"), occ("OCC_USERTYPE")})
        ' OCCM yields OCC_ keys, while OCCP yields Nothing.
        Assert.Null(ac.GetEncodingProductProperties({}, Product("OCCP")))
    End Sub

    <Fact>
    Public Sub ConfigurationCheckCodes()
        ' The extra rows link client 43 to 104 and client 42 to 110, and add 110 to KLI, so each
        ' error code can be reached from a single call.
        Dim ac = TestDb.Fresh("INSERT INTO TTU (ggnr, ktnr) VALUES (43, 104)", "UPDATE GACSkiTicket SET RestrictionId = NULL WHERE SDInternalRef = 210", "INSERT INTO TTU (ggnr, ktnr) VALUES (42, 110)", "INSERT INTO KLI (ktnr) VALUES (110)")
        Dim check = Function(code As String, client As Integer) ac.CheckDTAProductConfiguration("RES1", Product(code), client)
        Assert.True(check("D5", 42).Value)
        Assert.Equal("0", check("D5", 42).ErrorCode)
        Assert.Equal("0", check("OCCM", 42).ErrorCode)
        ' The expected codes are: 2 for an unknown ticket, 3 for HRS, 4 for client 99, 6 for
        ' client 43 and 7 for OCCP. A passing check reports 0.
        Assert.Equal({"2", "3", "4", "6", "7"}, {check("XX", 42).ErrorCode, check("HRS", 42).ErrorCode, check("D5", 99).ErrorCode, check("D5", 43).ErrorCode, check("OCCP", 42).ErrorCode})
        Assert.False(check("XX", 42).Value)
        ' Changing the emitter domain of ref 209 leaves OCCM passing.
        Assert.True(GGlobal.GGSD370.ExecuteQueryWithResultNoNbr("UPDATE GACSkiTicket SET SDEmiterDomain = 20 WHERE SDInternalRef = 209", Nothing))
        Assert.Equal("0", check("OCCM", 42).ErrorCode)
        Assert.True(GGlobal.GGSD370.ExecuteQueryWithResultNoNbr("DELETE FROM KRE", Nothing))
        ' With all KRE rows deleted, D5 fails with code 5.
        Assert.Equal("5", check("D5", 42).ErrorCode)
    End Sub
End Class
