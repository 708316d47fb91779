' Stand-in for the host's library GSDControl, part three: the catalogue (GGSDControl's look-ups and
' the GACSki... record classes), each record class reading its own table of the SQLite database.
Imports GBasic

Namespace GSDControl

    ''' <summary>The host's settings of the access control (Host.ini, section [AccessControl]).</summary>
    Public Class GCommonConfig
        Public UseBarCode As Boolean
        Public SecureMode As GDeclaration.SecureModeEnum
        Public RegionId As Integer
        Public SeasonUniqueNumber As Integer

        Public Sub New()
            Dim config As GConfig = GUI.HostSettings.Load()
            UseBarCode = config.ReadString("AccessControl", "UseBarCode", "0") = "1"
            SecureMode = CType(CInt(config.ReadString("AccessControl", "SecureMode", "0")), GDeclaration.SecureModeEnum)
            RegionId = CInt(config.ReadString("AccessControl", "RegionId", "0"))
            SeasonUniqueNumber = CInt(config.ReadString("AccessControl", "SeasonUniqueNumber", "0"))
        End Sub

        Public Function GetSeasonUniqueNumber() As Integer
            Return SeasonUniqueNumber
        End Function
    End Class

    Public Class GCConfig
        Public Shared OpenBitmapsV3 As Boolean = GUI.HostSettings.Read("AccessControl", "OpenBitmapsV3", "0") = "1"
    End Class

    Public Class GFindControlDataSki370Answer
        Public ACSkiTicket As GACSkiTicket
        Public ACSkiValidity As GACSkiValidity
        Public ACSkiCustomerType As GACSkiCustomerType
        Public ACSkiDomainEmit As GACSkiDomain
        Public ACSkiDomainTicket As GACSkiDomain
        Public EmitCompanyId As Integer
        Public ApplicationId As Integer
    End Class

    Public Class GGSDControl
        Public [Error] As New GSDError
        Public CommonConfig As New GCommonConfig
        Public UseOcc As Boolean = GUI.HostSettings.Read("AccessControl", "UseOcc", "0") = "1"

        ''' <summary>The link of the request's company, ticket code (with usage), price group and contract customer.</summary>
        Public Function FindControlData(ByVal Request As GDevice.GRequest, ByVal TicketCode As String, ByRef Answer As GFindControlDataSki370Answer) As Boolean
            Return FindControlDataFromG7(Request.CompanyCode, New GBString(TicketCode), Request.ContractCustomerCode, Request.PriceGroupCode, Nothing, Nothing, Answer)
        End Function

        Public Function FindControlDataFromG7(ByVal CompanyCode As GBString, ByVal TicketCode As GBString, ByVal ContractCustomerCode As GBString, ByVal PriceGroupCode As GBString, ByVal Reserved1 As Object, ByVal Reserved2 As Object, ByRef Answer As GFindControlDataSki370Answer) As Boolean
            Dim link As New G7Link
            If Not Record.Load(link, "SELECT * FROM G7Link WHERE CompanyCode=@p0 AND TicketCode || Usage=@p1 AND PriceGroupCode IN (@p2, '') AND ContractCustomerCode IN (@p3, '') ORDER BY PriceGroupCode DESC, ContractCustomerCode DESC",
                               CompanyCode.Value, TicketCode.Value, If(PriceGroupCode?.Value, ""), If(ContractCustomerCode?.Value, "")) Then Return False
            Dim a As New GFindControlDataSki370Answer With {.ACSkiTicket = New GACSkiTicket, .ACSkiValidity = New GACSkiValidity, .ACSkiCustomerType = New GACSkiCustomerType, .ACSkiDomainEmit = New GACSkiDomain, .ACSkiDomainTicket = New GACSkiDomain}
            If Not (a.ACSkiTicket.Find(link.TicketRef) AndAlso a.ACSkiValidity.Find(link.ValidityRef) AndAlso a.ACSkiCustomerType.Find(link.CustomerTypeRef) AndAlso
                    a.ACSkiDomainEmit.Find(a.ACSkiTicket.SDEmiterDomain) AndAlso a.ACSkiDomainTicket.Find(a.ACSkiValidity.SDDomainCode)) Then Return False
            a.EmitCompanyId = a.ACSkiDomainEmit.SDCompanyID
            a.ApplicationId = a.ACSkiValidity.ApplicationId
            Answer = a
            Return True
        End Function

        ''' <summary>The G7 tickets linked to a customer type and validity.</summary>
        Public Function FindG7Link(ByVal CustomerTypeRef As Integer, ByVal ValidityRef As Integer) As GDeclaration.FindG7LinkAnswer
            Dim answer As New GDeclaration.FindG7LinkAnswer With {.Tickets = New List(Of GTicketCodeUsage)}
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT * FROM G7Link WHERE CustomerTypeRef=@p0 AND ValidityRef=@p1 ORDER BY TicketCode, Usage", CustomerTypeRef, ValidityRef)
            If rs Is Nothing Then Return answer
            While Not rs.EOF
                Dim link As New G7Link
                Record.Fill(link, rs)
                answer.Tickets.Add(New GTicketCodeUsage With {.CompanyCode = link.CompanyCode, .Code = link.TicketCode, .Usage = link.Usage})
                If Not answer.Success Then
                    answer.Success = True
                    answer.PriceGroupCode = link.PriceGroupCode
                    answer.PriceGroupCompanyCode = If(link.PriceGroupCode = "", "", link.CompanyCode)
                    answer.B2BCode = link.ContractCustomerCode
                    answer.B2BCompanyCode = If(link.ContractCustomerCode = "", "", link.CompanyCode)
                End If
                rs.MoveNext()
            End While
            Return answer
        End Function

        ''' <summary>The ticket of the issuer's domain whose validity has the left code and whose customer type has the right code;
        ''' Domain is the validity's domain.</summary>
        Public Function FindTicketByLeftRightCode(ByVal Issuer As Integer, ByVal LeftCode As Integer, ByVal RightCode As Integer, ByRef CustomerType As GACSkiCustomerType, ByRef Validity As GACSkiValidity, ByRef Ticket As GACSkiTicket, ByRef Domain As GACSkiDomain) As Boolean
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT t.SDInternalRef AS t, v.SDInternalRef AS v, c.SDInternalRef AS c, v.SDDomainCode AS d FROM GACSkiTicket t, GACSkiValidity v, GACSkiCustomerType c, GACSkiDomain d " &
                "WHERE t.ACSkiValidity_SDInternalRef=v.SDInternalRef AND t.ACSkiCustomerType_SDInternalRef=c.SDInternalRef AND t.SDEmiterDomain=d.SDDomainCode AND d.SDCompanyID=@p0 AND v.SDLeftCode=@p1 AND c.SDRightCode=@p2 ORDER BY t.SDInternalRef", Issuer, LeftCode, RightCode)
            If rs Is Nothing OrElse rs.EOF Then Return False
            Return LoadTicket(rs, CustomerType, Validity, Ticket, Domain)
        End Function

        ''' <summary>The ticket whose OCC TicketId (DepotTicketId when delayed) is given; Domain is the validity's domain.</summary>
        Public Function FindOccTicket(ByVal TicketId As Integer, ByVal Delayed As Boolean, ByRef CustomerType As GACSkiCustomerType, ByRef Validity As GACSkiValidity, ByRef Ticket As GACSkiTicket, ByRef Domain As GACSkiDomain) As Boolean
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT t.SDInternalRef AS t, v.SDInternalRef AS v, t.ACSkiCustomerType_SDInternalRef AS c, v.SDDomainCode AS d FROM GACSkiTicket t, GACSkiValidity v WHERE t.ACSkiValidity_SDInternalRef=v.SDInternalRef AND " &
                If(Delayed, "t.DepotTicketId", "t.TicketId") & "=@p0 ORDER BY t.SDInternalRef", TicketId)
            If rs Is Nothing OrElse rs.EOF Then Return False
            Return LoadTicket(rs, CustomerType, Validity, Ticket, Domain)
        End Function

        Private Function LoadTicket(ByVal rs As GMDBResultSet, ByRef CustomerType As GACSkiCustomerType, ByRef Validity As GACSkiValidity, ByRef Ticket As GACSkiTicket, ByRef Domain As GACSkiDomain) As Boolean
            CustomerType = New GACSkiCustomerType
            Validity = New GACSkiValidity
            Ticket = New GACSkiTicket
            Domain = New GACSkiDomain
            Return Ticket.Find(CInt(rs.rdoColumns("t").Value)) AndAlso Validity.Find(CInt(rs.rdoColumns("v").Value)) AndAlso
                CustomerType.Find(CInt(rs.rdoColumns("c").Value)) AndAlso Domain.Find(CShort(rs.rdoColumns("d").Value))
        End Function

        Public Function FindTicket(ByVal SDInternalRef As Integer, ByRef Ticket As GACSkiTicket) As Boolean
            Ticket = New GACSkiTicket
            Return Ticket.Find(SDInternalRef)
        End Function

        ''' <summary>Reloadable when the ticket's standard code record has the expand bit.</summary>
        Public Function IsTicketReloadable(ByVal Ticket As GACSkiTicket) As Boolean
            Dim standard As New GACSkiTicketCodeStandard
            Return standard.Find(Ticket.SDInternalRef) AndAlso standard.IsCodeTypeExpand
        End Function

        ''' <summary>Same emitter domain and same right code.</summary>
        Public Function IsReloadCompatible(ByVal Ticket As GACSkiTicket, ByVal Validity As GACSkiValidity, ByVal CustomerType As GACSkiCustomerType, ByVal SourceEmiterDomain As Short, ByVal LeftCode As Integer, ByVal RightCode As Integer, ByVal CheckLeft As Boolean) As Boolean
            Return Ticket.SDEmiterDomain = SourceEmiterDomain AndAlso CustomerType.SDRightCode = RightCode
        End Function

        Public Function FindChipTypeByCompany(ByVal CompanyCode As String, ByRef ChipTypes As GCollectionGChipTypes) As Boolean
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT * FROM GChipType WHERE CompanyCode=@p0", CompanyCode)
            If rs Is Nothing OrElse rs.EOF Then Return False
            While Not rs.EOF
                Dim ct As New GChipType
                Record.Fill(ct, rs)
                ChipTypes.Add(ct)
                rs.MoveNext()
            End While
            Return True
        End Function

        ''' <summary>Places the barcode field by the style of Host.ini ([BarCode] Style Horiz/Vert, X, Y); False without one.</summary>
        Public Shared Function SDBCPosition(ByVal Request As GDevice.GRequest, ByVal Field As GDevice.GRField) As Boolean
            Dim config As GConfig = GUI.HostSettings.Load()
            Dim style As String = config.ReadString("BarCode", "Style", "")
            If style = "" Then Return False
            Field.Style = CType([Enum].Parse(GetType(GDevice.GDeclaration.EFieldStyle), "FieldStyle_" & style), GDevice.GDeclaration.EFieldStyle)
            Field.X = CInt(config.ReadString("BarCode", "X", "0"))
            Field.Y = CInt(config.ReadString("BarCode", "Y", "0"))
            Return True
        End Function
    End Class

    ''' <summary>A row of the link table between G7 tickets and the SD370 catalogue.</summary>
    Friend Class G7Link
        Public CompanyCode As String = ""
        Public TicketCode As String = ""
        Public Usage As Short
        Public PriceGroupCode As String = ""
        Public ContractCustomerCode As String = ""
        Public TicketRef As Integer
        Public ValidityRef As Integer
        Public CustomerTypeRef As Integer
    End Class

    Public Class GACSkiCompany
        Public CompanyCode As String
        Public SDCompanyCode As Short

        Public Function Find(ByVal Code As GBString) As Boolean
            Return Record.Load(Me, "SELECT * FROM GACSkiCompany WHERE CompanyCode=@p0", Code.Value)
        End Function
    End Class

    Public Class GACSkiDomain
        Public SDDomainCode As Short
        Public SDCompanyID As Integer
        Public SDLabel As String = ""
        Public RegionId As Integer?
        Public UsageDomain As Integer?

        Public Function Find(ByVal DomainCode As Short) As Boolean
            Return Record.Load(Me, "SELECT * FROM GACSkiDomain WHERE SDDomainCode=@p0", DomainCode)
        End Function

        Public Function FindByCompanyID(ByVal CompanyID As Integer) As Boolean
            Return Record.Load(Me, "SELECT * FROM GACSkiDomain WHERE SDCompanyID=@p0 ORDER BY SDDomainCode", CompanyID)
        End Function
    End Class

    Public Class GACSkiPool
        ''' <summary>The G7 company that owns a domain's flexible tickets; Nothing when there is none.</summary>
        Public Shared Function GetFlexibleCompanyCode(ByVal DomainCode As Short) As GBString
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT FlexibleCompanyCode FROM GACSkiPool WHERE SDDomainCode=@p0", DomainCode)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Return New GBString(GBString.ConvertFromSQL(rs.rdoColumns("FlexibleCompanyCode").Value))
        End Function
    End Class

    ''' <summary>The blocking list: one row per block; a block is in force while SDBlocked and its dates cover now.</summary>
    Public Class GACSkiBlockKeycard
        Public SDInternalRef As Integer
        Public SDCurrentCode As Integer
        Public SDChid As Short
        Public SDSerialNumber As New GBString
        Public SDBlockDate As New GBDate
        Public SDEndDate As New GBDate
        Public SDBlockLabel As New GBString

        Public Function Block(ByVal Save As Boolean) As Boolean
            Return GGSD370.Execute("INSERT INTO GACSkiBlockKeycard (SDInternalRef, SDCurrentCode, SDChid, SDSerialNumber, SDBlockDate, SDEndDate, SDBlockLabel, SDBlocked) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1)",
                                   SDInternalRef + 1, SDCurrentCode + 1, SDChid, SDSerialNumber.Value, SQLDate(SDBlockDate), SQLDate(SDEndDate), SDBlockLabel.Value)
        End Function

        Public Function Unblock(ByVal Save As Boolean) As Boolean
            Return GGSD370.Execute("UPDATE GACSkiBlockKeycard SET SDBlocked=0 WHERE SDChid=@p0 AND SDSerialNumber=@p1 AND SDInternalRef<=@p2", SDChid, SDSerialNumber.Value, SDInternalRef)
        End Function

        Public Function IsKeycardBlocked() As Boolean
            Dim rs As GMDBResultSet = GGSD370.Query("SELECT 1 FROM GACSkiBlockKeycard WHERE SDChid=@p0 AND SDSerialNumber=@p1 AND SDBlocked=1 AND SDBlockDate<=@p2 AND SDEndDate>=@p2", SDChid, SDSerialNumber.Value, SQLDate(New GBDate(Now)))
            Return rs IsNot Nothing AndAlso Not rs.EOF
        End Function

        Private Shared Function SQLDate(ByVal d As GBDate) As String
            Return d.Value.ToString(GBDate.SQLFormat, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class GACSkiTicket
        Inherits GACSkiRecord
        Public ACSkiValidity_SDInternalRef As Integer
        Public ACSkiCustomerType_SDInternalRef As Integer
        Public SDEmiterDomain As Short
        Public GCodeType As GDeclaration.EGCodeType
        Public TicketId As Integer?
        Public DepotTicketId As Integer?
        Public RestrictionId As Integer?
    End Class

    Public Class GACSkiValidity
        Inherits GACSkiRecord
        Public SDLabel As New GBString
        Public SDLawControl As GDeclaration.ELawControl
        Public SDLeftCode As Byte
        Public SDDeposit As GDeclaration.ESDDeposit
        Public IsOcc As Boolean
        Public ApplicationId As Integer
        Public SDHourPeriod As Byte
        Public SDDomainCode As Short

        Public ReadOnly Property IsDeposit As Boolean
            Get
                Return SDDeposit = GDeclaration.ESDDeposit.Yes
            End Get
        End Property
    End Class

    Public Class GACSkiCustomerType
        Inherits GACSkiRecord
        Public SDLabel As New GBString
        Public SDRightCode As Byte
        Public SDDomainCode As Short
        Public UserType As Integer?
    End Class

    ''' <summary>Base of the records found by their SDInternalRef in the table of the class's name.</summary>
    Public MustInherit Class GACSkiRecord
        Public SDInternalRef As Integer

        Public Function Find(ByVal Ref As Integer) As Boolean
            Return Record.Load(Me, "SELECT * FROM " & Me.GetType().Name & " WHERE SDInternalRef=@p0", Ref)
        End Function
    End Class

    ''' <summary>Base of the credit records, found by their validity's SDInternalRef.</summary>
    Public MustInherit Class GACSkiCredit
        Inherits GACSkiRecord
        Public SDRefUnit As GDeclaration.ESDRefUnit
        Public SDNumberOfUnit As Integer
    End Class

    Public Class GACSkiTimeCredit
        Inherits GACSkiCredit
    End Class

    Public Class GACSkiNoConsTimeCredit
        Inherits GACSkiCredit
        Public SDTotalNumberOfUnit As Integer
        Public SDHourByDay As Integer
    End Class

    Public Class GACSkiPointCredit
        Inherits GACSkiCredit
        Public SDNumberOfPoint As Integer
    End Class

    Public Class GACSkiHourCredit
        Inherits GACSkiCredit
        Public SDNumberOfHour As Integer
    End Class

    Public Class GACSkiFreetimeCredit
        Inherits GACSkiCredit
        Public SDInsuranceCredit As Integer
        Public SDWithInsurance As Byte
    End Class

    Public Class GACSkiSectionCredit
        Inherits GACSkiCredit
        Public SDSection() As Integer = New Integer(6) {}
        Public SDNumSection() As Integer = New Integer(6) {}
    End Class

    Public Class GACSkiMultiCredit
        Inherits GACSkiCredit
        Public SDPool() As Short = New Short(4) {}
        Public SDLen() As Integer = New Integer(4) {}
        Public SDDays() As Integer = New Integer(4) {}
        Public SDInitDays() As Integer = New Integer(4) {}
        Public InitialDays() As Integer = New Integer(4) {}
        Public SDDays2 As Integer
        Public SDNumZoneExtension As Integer
    End Class

    ''' <summary>The standard code record of a ticket (by the ticket's SDInternalRef).</summary>
    Public Class GACSkiTicketCodeStandard
        Inherits GACSkiRecord
        Public Enum EStandardEndValidity
            None = 0
            eDefineValue = 1
            eExtendExistingValidity = 2
        End Enum

        ''' <summary>Bit 1: initial code, bit 2: expand code.</summary>
        Public CodeType As Integer
        Public EndValidity As EStandardEndValidity
        Public KeepOriginalTicketCode As New GBBoolean
        Public CheckCustomerCategory As New GBBoolean
        Public CheckValidity As New GBBoolean
        Public DeleteIfEmpty As New GBBoolean

        Public ReadOnly Property IsCodeTypeInitial As Boolean
            Get
                Return (CodeType And 1) <> 0
            End Get
        End Property

        Public ReadOnly Property IsCodeTypeExpand As Boolean
            Get
                Return (CodeType And 2) <> 0
            End Get
        End Property
    End Class

    Public Class GACSkiTicketCodeFreetime
        Inherits GACSkiRecord
        Public SDPointCredit As Integer?
    End Class

    Public Class GACSkiSection
        Inherits GACSkiRecord
        Public SDLabel As New GBString
    End Class

    Public Class GChipType
        Public CompanyCode As String
        Public ChipTypeCode As GDevice.GDeclaration.EChipType
    End Class

    Public Class GCollectionGChipTypes
        Inherits GGenericCollection(Of GChipType)
    End Class

    ''' <summary>An OCC workstation and the G7 company and cash desk it stands for.</summary>
    Public Class GOccCashDesk
        Public WorkstationId As Integer
        Public G7CompanyCode As String
        Public G7CashDeskCode As String

        Public Shared Function FindByWorkstationId(ByVal WorkstationId As Integer) As GOccCashDesk
            Dim c As New GOccCashDesk
            Return If(Record.Load(c, "SELECT * FROM GOccCashDesk WHERE WorkstationId=@p0", WorkstationId), c, Nothing)
        End Function

        Public Shared Function FindByG7Code(ByVal CompanyCode As String, ByVal CashDeskCode As String) As GOccCashDesk
            Dim c As New GOccCashDesk
            Return If(Record.Load(c, "SELECT * FROM GOccCashDesk WHERE G7CompanyCode=@p0 AND G7CashDeskCode=@p1", CompanyCode, CashDeskCode), c, Nothing)
        End Function
    End Class

    Public Enum OccKeyType
        Ski = 1
    End Enum

    ''' <summary>The OCC keys, one per club and workstation.</summary>
    Public Class GOccKey
        Public ClubId As Integer
        Public WorkstationId As Integer
        Public KeyType As OccKeyType
        Public KeyValue As String

        Public Shared Function GetKeyValue(ByVal ClubId As Integer, ByVal WorkstationId As Integer, ByVal KeyType As OccKeyType) As String
            Dim k As New GOccKey
            Return If(Record.Load(k, "SELECT * FROM GOccKey WHERE ClubId=@p0 AND WorkstationId=@p1 AND KeyType=@p2", ClubId, WorkstationId, CInt(KeyType)), k.KeyValue, Nothing)
        End Function
    End Class

    ''' <summary>What the card decoder asks for an OCC layer's key.</summary>
    Public Class GOccKeyFinder
        Implements GKDLibCS.Coding.Ski.IOccKeyFinder

        Public Shared ReadOnly MyInstance As New GOccKeyFinder

        Public Function FindKey(ByVal ClubId As Integer, ByVal WorkstationId As Integer) As String Implements GKDLibCS.Coding.Ski.IOccKeyFinder.FindKey
            Return GOccKey.GetKeyValue(ClubId, WorkstationId, OccKeyType.Ski)
        End Function
    End Class
End Namespace
