Imports Xunit
Imports GSDControl

Public Class ReloadTests
    ''' <summary>
    ''' Reads the single permission of a one-layer card and asks for its reload tickets for the
    ''' given code, price group PG1 and CDM. It returns the codes, or Nothing when no list comes
    ''' back.
    ''' </summary>
    Private Shared Function Offered(ByVal Mask As Byte, ByVal LeftCode As Byte, ByVal TicketCode As String) As String()
        Dim card = NewCard()
        Cards.SkiLayer(card, Mask, LeftCode)
        Dim p = GAccessControl.CurrentAccessControl.GetKeycardPermissions("RES1", Written(card).Card).Permissions.Single()
        Dim ticket As New GData.GTicket
        ticket.CompanyCode.Value = "RES1"
        ticket.Code.Value = TicketCode
        Dim priceGroup As New GData.GPriceGroup
        priceGroup.CompanyCode.Value = "RES1"
        priceGroup.Code.Value = "PG1"
        Dim list = p.FindReloadTickets("RES1", "CDM", ticket, priceGroup, Nothing)
        Return If(list Is Nothing, Nothing, list.Select(Function(i) i.Code).ToArray())
    End Function

    <Fact>
    Public Sub ReloadTicketsOfPermission()
        ' The inserted row offers FRL1 for FREE in PG1 and CDM, which appears next to NOCAT1 for
        ' the freetime layer.
        TestDb.Fresh("INSERT INTO G7ReloadTicket VALUES ('RES1', 'FREE', 'PG1', 'CDM', 'RES1', 'FRL1')")
        Assert.Equal({"R51"}, Offered(51, 51, "D5"))
        Assert.Equal({"FRL1", "NOCAT1"}, Offered(25, 25, "FREE"))
        ' An unknown layer and a time layer yield Nothing, not an empty list.
        Assert.Null(Offered(51, 40, "D5"))
        Assert.Null(Offered(50, 50, "D5"))
        Assert.Equal({"RP1"}, Offered(52, 52, "D5"))
    End Sub
End Class
