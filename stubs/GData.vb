' Stand-in for the host's library GData: the G7 side of the ticketing system (company, season,
' cash desks, tickets), read from the host's settings and from tables of the SQLite database.
Imports GBasic

Namespace GData

    Public Class GDGlobal
        Private Shared ReadOnly Shared_GD As New GGData
        Public ReadOnly Property GD As GGData
            Get
                Return Shared_GD
            End Get
        End Property
    End Class

    Public Class GDeclaration
        Public Enum ETicketPermissionType
            _Undefined = -1
            TTP_None = 0
            TTP_TimeLimited = 1
            TTP_Point = 2
            TTP_Hours = 3
            Time = 4
            Point = 5
            Period = 6
        End Enum

        Public Enum ELinkTicketType
            None = 0
            Linked = 1
        End Enum
    End Class

    Public Class GDConfigData
        Public StartDate As New GBDate
        Public EndDate As New GBDate
    End Class

    Public Class GGData
        Public CompanyCode As New GBString
        Public GDConfig As New GDConfigData

        Public Sub New()
            Dim config As GConfig = GUI.HostSettings.Load()
            CompanyCode.Value = config.ReadString("G7", "CompanyCode", "")
            GDConfig.StartDate.Value = Date.Parse(config.ReadString("Season", "Start", "2000-01-01"), Globalization.CultureInfo.InvariantCulture)
            GDConfig.EndDate.Value = Date.Parse(config.ReadString("Season", "End", "2000-01-01"), Globalization.CultureInfo.InvariantCulture)
        End Sub

        Public Function FindCashDesk(ByVal CompanyCode As GBString, ByVal Code As GBString, ByRef CashDesk As GCashDesk) As Boolean
            Dim rs As GMDBResultSet = GSDControl.GGSD370.Query("SELECT Label FROM G7CashDesk WHERE CompanyCode=@p0 AND Code=@p1", CompanyCode.Value, Code.Value)
            If rs Is Nothing OrElse rs.EOF Then Return False
            CashDesk.Label.SQLToVB(rs.rdoColumns("Label").Value)
            Return True
        End Function

        Public Function FindTicketWithoutKey(ByVal CompanyCode As GBString, ByVal Code As GBString, ByVal Usage As Short, ByRef Ticket As GTicket) As Boolean
            Dim found As GTicket = GTicket.Load(CompanyCode.Value, Code.Value)
            If found Is Nothing Then Return False
            Ticket = found
            Return True
        End Function
    End Class

    Public Class GCashDesk
        Public Label As New GBString
    End Class

    Public Class GCompany
        Public Code As New GBString
        Public Name As New GBString
    End Class

    Public Class GPriceGroup
        Public CompanyCode As New GBString
        Public Code As New GBString
    End Class

    Public Class GContractCustomer
        Public CompanyCode As New GBString
        Public Code As New GBString
    End Class

    ''' <summary>A G7 ticket (table G7Ticket).</summary>
    Public Class GTicket
        Public CompanyCode As New GBString
        Public Code As New GBString
        Public Label As New GBString
        Public MinUnit As Integer
        Public MaxUnit As Integer

        Friend Shared Function Load(ByVal CompanyCode As String, ByVal Code As String) As GTicket
            Dim rs As GMDBResultSet = GSDControl.GGSD370.Query("SELECT * FROM G7Ticket WHERE CompanyCode=@p0 AND Code=@p1", CompanyCode, Code)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Dim t As New GTicket
            t.CompanyCode.Value = CompanyCode
            t.Code.Value = Code
            t.Label.SQLToVB(rs.rdoColumns("Label").Value)
            t.MinUnit = CInt(rs.rdoColumns("MinUnit").Value)
            t.MaxUnit = CInt(rs.rdoColumns("MaxUnit").Value)
            Return t
        End Function

        ''' <summary>The reload tickets offered for this ticket in a price group at a cash desk model (table G7ReloadTicket); Nothing when none.</summary>
        Public Function GetReloadTicketsSki370(ByVal PriceGroup As GPriceGroup, ByVal CashDeskModelCode As String) As GItemList
            Dim rs As GMDBResultSet = GSDControl.GGSD370.Query("SELECT ReloadCompanyCode, ReloadCode FROM G7ReloadTicket WHERE CompanyCode=@p0 AND TicketCode=@p1 AND PriceGroupCode=@p2 AND CashDeskModelCode=@p3 ORDER BY ReloadCode",
                                                               CompanyCode.Value, Code.Value, PriceGroup.Code.Value, CashDeskModelCode)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Dim items As New GItemList
            While Not rs.EOF
                items.Add(New GItem With {.Suffix = CStr(rs.rdoColumns("ReloadCompanyCode").Value), .Code = CStr(rs.rdoColumns("ReloadCode").Value)})
                rs.MoveNext()
            End While
            Return items
        End Function

        Private LinkRows As GMDBResultSet

        ''' <summary>The first ticket linked to this one in the price group (table G7LinkTicket).</summary>
        Public Function FindFirstLinkTicketInPG(ByVal PriceGroup As GPriceGroup, ByRef Target As GTicket, ByRef LinkType As GDeclaration.ELinkTicketType, ByVal DeleteTicket As GBBoolean, ByVal FixedTicketCode As GBBoolean, ByVal DefaultUsage As GBBoolean, ByRef ByUsage As Short, ByVal OnFreeTime As GBBoolean, ByVal Deposit As GBBoolean) As Boolean
            LinkRows = GSDControl.GGSD370.Query("SELECT * FROM G7LinkTicket WHERE CompanyCode=@p0 AND TicketCode=@p1 AND PriceGroupCode=@p2 ORDER BY LinkedCode", CompanyCode.Value, Code.Value, PriceGroup.Code.Value)
            Return ReadLink(Target, LinkType, DeleteTicket, FixedTicketCode, DefaultUsage, ByUsage, OnFreeTime, Deposit)
        End Function

        Public Function FindNextLinkTicketInPG(ByRef Target As GTicket, ByRef LinkType As GDeclaration.ELinkTicketType, ByVal DeleteTicket As GBBoolean, ByVal FixedTicketCode As GBBoolean, ByVal DefaultUsage As GBBoolean, ByRef ByUsage As Short, ByVal OnFreeTime As GBBoolean, ByVal Deposit As GBBoolean) As Boolean
            If LinkRows Is Nothing Then Return False
            LinkRows.MoveNext()
            Return ReadLink(Target, LinkType, DeleteTicket, FixedTicketCode, DefaultUsage, ByUsage, OnFreeTime, Deposit)
        End Function

        Private Function ReadLink(ByRef Target As GTicket, ByRef LinkType As GDeclaration.ELinkTicketType, ByVal DeleteTicket As GBBoolean, ByVal FixedTicketCode As GBBoolean, ByVal DefaultUsage As GBBoolean, ByRef ByUsage As Short, ByVal OnFreeTime As GBBoolean, ByVal Deposit As GBBoolean) As Boolean
            If LinkRows Is Nothing OrElse LinkRows.EOF Then Return False
            Dim linked As GTicket = Load(CompanyCode.Value, CStr(LinkRows.rdoColumns("LinkedCode").Value))
            If linked Is Nothing Then Return False
            Target = linked
            LinkType = CType(CInt(LinkRows.rdoColumns("LinkType").Value), GDeclaration.ELinkTicketType)
            DeleteTicket.Value = CLng(LinkRows.rdoColumns("DeleteTicket").Value) <> 0
            FixedTicketCode.Value = CLng(LinkRows.rdoColumns("FixedTicketCode").Value) <> 0
            DefaultUsage.Value = CLng(LinkRows.rdoColumns("DefaultUsage").Value) <> 0
            ByUsage = CShort(LinkRows.rdoColumns("ByUsage").Value)
            OnFreeTime.Value = CLng(LinkRows.rdoColumns("OnFreeTime").Value) <> 0
            Deposit.Value = CLng(LinkRows.rdoColumns("Deposit").Value) <> 0
            Return True
        End Function
    End Class

    Public Class GDataProxy
        Public Shared Function GetCompany(ByVal Code As String) As GCompany
            Dim rs As GMDBResultSet = GSDControl.GGSD370.Query("SELECT Name FROM G7Company WHERE Code=@p0", Code)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Dim c As New GCompany
            c.Code.Value = Code
            c.Name.SQLToVB(rs.rdoColumns("Name").Value)
            Return c
        End Function

        ''' <summary>The G7 ticket of a code and usage; Nothing when it does not exist.</summary>
        Public Shared Function GetTicket(ByVal PriceGroup As GCodeAndCompany, ByVal Ticket As GTicketCodeUsage) As GTicket
            Return GTicket.Load(Ticket.CompanyCode, Ticket.Code)
        End Function
    End Class
End Namespace
