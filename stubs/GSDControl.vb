' Stand-in for the host's library GSDControl: the access-control base class that the host calls,
' the views it exchanges, and the declarations of the SD370 access control.
Imports GBasic

Namespace GSDControl

    Public Class GDeclaration
        Public Enum ELawControl
            eSkiPTicketAccessControl = 0
            eOccCompleteCredit = 1
            ELC_DURATION = 1
            eOccSkiPointCredit = 3
            ELC_NR_RUNS = 3
            eOccNoConsTimeCredit = 6
            ELC_NR_CONS_SLIDES = 6
            eSkiPTicketHourNumberAndPeriod = 14
            HourlyCalendarTicket = 14
            ELC_HOUR_CREDIT = 14
            FreetimeControlLimited = 25
            eHTCompleteCredit = 50
            LawControl_ACSkiTimeCredit = 50
            ELC_TIME_CREDIT = 50
            eHTNoConsTimeCredit = 51
            eSkiTicketDayType = 51
            LimitedDaysCalendar = 51
            LawControl_ACSkiNoConsTimeCredit = 51
            ELC_NR_CONS_RUNS = 51
            eHTSkiPointCredit = 52
            eSkiTicketPointsType = 52
            LimitedPointsTicket = 52
            LawControl_ACSkiPointCredit = 52
            ELC_POINT_CREDIT = 52
            eHTSkiTimeCredit = 53
            LawControl_ACSkiSectionCredit = 53
            ELC_SECTION_CREDIT = 53
            eSkiPTicketMultiDay = 54
            LimitedDaysTicket = 54
            LawControl_ACSkiMultiCredit = 54
            ELC_MULTI_CREDIT = 54
        End Enum

        Public Enum ESDRefUnit
            SRU_NOT_SPECIFIED = 0
            eRuHour = 1
            eRuDay = 2
            eRuWeek = 3
            eRuMonth = 4
            eRuYear = 5
        End Enum

        Public Enum ESDDeposit
            No = 0
            Yes = 1
        End Enum

        Public Enum EGCodeType
            eSimple = 0
            eExtension = 1
            Reload = 2
            Freetime = 3
            LimitedFreetime = 4
        End Enum

        Public Enum SecureModeEnum
            eSecureModeNoCheck = 0
            eSecureModeDeny = 1
            eSecureModeWarn = 2
            eSecureModeLinkedToGACM = 3
        End Enum

        Public Class FindG7LinkAnswer
            Public Success As Boolean
            Public Tickets As List(Of GTicketCodeUsage)
            Public PriceGroupCode As String = ""
            Public PriceGroupCompanyCode As String = ""
            Public B2BCode As String = ""
            Public B2BCompanyCode As String = ""
        End Class
    End Class

    Public Interface IRide
        Enum RideForInvoicingModeEnum
            AllDay = 0
            Combination = 1
        End Enum
    End Interface

    Public Enum DataCarrierStatusEnum
        NotBlocked = 0
        Blocked = 1
    End Enum

    Public Enum CounterTypeEnum
        None = 0
    End Enum

    Public Enum CreateBarcodePermissionsStatusEnum
        CreateBarcodePermissionsStatusNone = 0
        CreateBarcodePermissionsStatusCode = 1
    End Enum

    ''' <summary>The access-control plug-in as the host sees it.</summary>
    Public MustInherit Class GAccessControl
        Public Enum AccessControlTypeEnum
            Ac = 0
            Ski370 = 370
        End Enum

        Public Enum EncodingModeEnum
            EncodingModeSingleCard = 0
            EncodingModeBatch = 1
        End Enum

        Public Shared CurrentAccessControl As GAccessControl
        Protected m_AccessControlType As AccessControlTypeEnum

        Public ReadOnly Property AccessControlType As AccessControlTypeEnum
            Get
                Return m_AccessControlType
            End Get
        End Property

        Public ReadOnly Property Features As Integer
            Get
                Return GetAccessControlFeatures()
            End Get
        End Property

        Public MustOverride Function Init() As Boolean
        Public MustOverride Function ConnectDB() As Boolean
        Public MustOverride Sub DisconnectDB()
        Public MustOverride Function Connect(CompanyCode As String) As ValidationView
        Public MustOverride Function Disconnect(CompanyCode As String) As ValidationView
        Public MustOverride Function CheckOnlineServer(CompanyCode As String) As ValidationView
        Public MustOverride Function GetRideForInvoicing(CompanyCode As String, StartDate As Date, EndDate As Date, Mode As IRide.RideForInvoicingModeEnum, RideFilters As GCollectionGRideFilter) As GCollectionGRideView
        Public MustOverride Function GetRideHistory(CompanyCode As String, StartDate As Date, EndDate As Date, RideFilter As GRideFilter, IncludeErroneous As Boolean) As GCollectionGRideView
        Public MustOverride Function GetKeycardPermissions(CompanyCode As String, DataCarrier As GKDLibCS.RFDataCarrier) As PermissionResponseView
        Public MustOverride Function GetBarCodePermissions(CompanyCode As String, BarCodeData As String, ByRef SerialNumber As DataCarrierIdView) As PermissionResponseView
        Public MustOverride Function GetPermissions(CompanyCode As String, DatacarrierId As String) As PermissionResponseView
        Public MustOverride Function BlockDataCarrier(CompanyCode As String, SerialNumber As DataCarrierIdView, StartDate As Date, EndDate As Date, message As String) As ValidationView
        Public MustOverride Function IsDataCarrierBlocked(CompanyCode As String, DatacarrierId As DataCarrierIdView) As DataCarrierStatusEnum
        Public MustOverride Function GetBlockingMessage(CompanyCode As String, DatacarrierId As DataCarrierIdView) As String
        Public MustOverride Function BlockPermissions(CompanyCode As String, Permissions As GPermissionCollection, StartDate As Date, EndDate As Date, message As String) As ValidationView
        Public MustOverride Function UnblockDataCarrier(CompanyCode As String, DatacarrierId As DataCarrierIdView) As ValidationView
        Public MustOverride Function UnblockPermission(CompanyCode As String, DatacarrierId As DataCarrierIdView, PermissionId As String) As ValidationView
        Public MustOverride Function CancelPermission(CompanyCode As String, Permission As PermissionView) As ValidationView
        Public MustOverride Function CancelPermissionById(CompanyCode As String, DataCarrier As DataCarrierIdView, PermissionId As String, EndDate As Date) As ValidationView
        Public MustOverride Function RevokePermission(PermissionId As String, Reason As String) As ValidationView
        Public MustOverride Function GetProductDTAProperties(Filter As GProductFilter) As GCollectionDTAProperty
        Public MustOverride Function IsProductControlled(Filter As GProductFilter) As Boolean
        Public MustOverride Function GetAccessControlProduct(Filter As GProductFilter) As GProductView
        Public MustOverride Function IsProductDeposit(Filter As GProductFilter) As Boolean
        Public MustOverride Function GetEncodingProductProperties(SupportedChipIds As Integer(), Filter As GProductFilter) As GCollectionDTAProperty
        Public MustOverride Function GetDTALocations(CompanyCode As String) As GCollectionLocationView
        Public MustOverride Function CheckDTAProductConfiguration(CompanyCode As String, ProductFilter As GProductFilter, ClientId As Integer) As ValidationView
        Public MustOverride Function GetDTACatalogId(DefaultValue As String) As String
        Public MustOverride Function GetDTAContractorId(CompanyCode As String) As String
        Protected MustOverride Function GetAccessControlFeatures() As Integer
        Public MustOverride Function GetG7PermissionId(DTAReservationId As DTAReservationIdView, AccessControlReservationId As String) As G7PermissionIdView
        Public MustOverride Function GetDTACashDeskId(TicketSellerName As String, ByRef EmitterId As String, ByRef CashDeskId As Integer) As ValidationView
        Public MustOverride Function GetWebCashDeskConfig(EmitterId As String, ClientId As String, TicketSellerId As String, ByRef TicketSellerName As String) As ValidationView
        Public MustOverride Sub DecodePermissionId(PermissionId As String, ByRef CashDeskCode As Integer, ByRef TicketNumber As Integer)
        Public MustOverride Function CountPendingPermissions(CompanyCode As String) As Integer
        Public MustOverride Function EncodeKeycard(BLLDevice As GKDLibCS.IDataCarrierUpdater, dc As GKDLibCS.RFDataCarrier, Request As GDevice.GRequest, AutoRecycle As Boolean, DeleteExpiredLevels As Boolean, IsBatch As Boolean) As EncodeKeycardResponseView
        Public MustOverride Function CancelKeycard(BLLDevice As GKDLibCS.BLLDevice, dc As GKDLibCS.RFDataCarrier, Request As GDevice.GRequest) As Boolean
        Public MustOverride Function CreateBarcodePermissions(request As GDevice.GRequest) As CreateBarcodePermissionsView
        Public MustOverride Function AddBarcodePermissions(request As GDevice.GRequest, barcodeData As String) As CreateBarcodePermissionsStatusEnum
        Public MustOverride Function EncodingMode() As EncodingModeEnum
        Public MustOverride Function DeletePermissionOnDataCarrier(companyCode As String, bllDevice As GKDLibCS.BLLDevice, directory As GKDLibCS.Directory, permission As PermissionView) As ValidationView
        Public MustOverride Function RecycleDataCarrier(companyCode As String, bllDevice As GKDLibCS.BLLDevice, directory As GKDLibCS.Directory) As ValidationView
        Public MustOverride Function GetCounters(CompanyCode As String, flags As CounterTypeEnum) As CounterView()
        Public MustOverride Function AllowOnCardCompatibility() As Boolean
    End Class

    <Serializable>
    Public Class ValidationView
        Public Value As Boolean
        Public ErrorMessage As String = ""
        Public ErrorCode As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal Value As Boolean, Optional ByVal ErrorMessage As String = "")
            Me.Value = Value
            Me.ErrorMessage = ErrorMessage
        End Sub
    End Class

    ''' <summary>A data carrier: chip type and serial number.</summary>
    <Serializable>
    Public Class DataCarrierIdView
        Public ChipType As GDevice.GDeclaration.EChipType
        Public SerialNumber As String

        Public Sub New(ByVal ChipType As GDevice.GDeclaration.EChipType, ByVal SerialNumber As String)
            Me.ChipType = ChipType
            Me.SerialNumber = SerialNumber
        End Sub

        Public Sub New(ByVal Descriptor As GKDLibCS.Descriptor)
            Me.New(CType(Descriptor.ChipId, GDevice.GDeclaration.EChipType), Descriptor.SerialNumber)
        End Sub

        Public Overrides Function ToString() As String
            Return CInt(ChipType) & "-" & SerialNumber
        End Function
    End Class

    Public Class PermissionResponseView
        Public RequestStatus As ValidationView
        Public Permissions As GPermissionCollection
    End Class

    <Serializable>
    Public Class GPermissionCollection
        Inherits List(Of PermissionView)
    End Class

    <Serializable>
    Public Class PaylaterView
    End Class

    Public Class CounterView
        Public Name As String
        Public Value As Integer
    End Class

    ''' <summary>A permission read from a data carrier, as the cash desk shows it.</summary>
    <Serializable>
    Public MustInherit Class PermissionView
        Public Enum StatusCodeEnum
            TicketNoError = 0
            OK = 0
            Valid = 0
            Found = 0
            NOK = 1
            Invalid = 2
            InvalidCheckSum = 3
        End Enum

        <Serializable>
        Public Class DisplayProperty
            Public Name As String
            Public Value As String

            Public Sub New(ByVal Name As String, ByVal Value As String)
                Me.Name = Name
                Me.Value = Value
            End Sub
        End Class

        <Serializable>
        Public Class MoreInfoProperty
            Public Name As String
            Public Value As String
        End Class

        Public DataCarrierId As Object
        Public Id As String
        Public AccessControlPermId As String
        Public LayerNumber As Integer
        Public IssuerControlId As Integer
        Public IssuerCompanyLabel As String = ""
        Public IssuerG7CompanyCode As String = ""
        Public CashDeskCode As String = ""
        Public TicketNumber As Integer
        Public Label As String = ""
        Public DomainLabel As String = ""
        Public DomainNumber As Integer
        Public InfoDetail As String = ""
        Public StatusCode As StatusCodeEnum
        Public StatusMsg As String = ""
        Public IsDeposit As Boolean
        Public IsAlreadyUsed As Boolean
        Public IsCanceled As Boolean
        Public IsDeleteable As Boolean
        Public IsValidityDateAndHour As Boolean
        Public IsKnownStartValididityDate As Boolean
        Public StartValididityDate As Date
        Public EndValidityDate As Date
        Public IsCapableLastUse As Boolean
        Public LastUseDate As Date
        Public TicketCode As String = ""
        Public TicketCompanyCode As String = ""
        Public TicketUsage As Short
        Public TicketCodes As List(Of GTicketCodeUsage)
        Public PriceGroupCode As String = ""
        Public PriceGroupCompanyCode As String = ""
        Public B2BCustomerCode As String = ""
        Public B2BCustomerCompanyCode As String = ""
        Public IsKnownB2BCustomer As Boolean
        Public IsKnownB2CCustomer As Boolean

        Public Sub New(ByVal DataCarrierId As DataCarrierIdView)
            Me.DataCarrierId = DataCarrierId
        End Sub

        Public MustOverride ReadOnly Property AccessControlType As GAccessControl.AccessControlTypeEnum
        Public MustOverride ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Public MustOverride Function GetDisplayProperties() As DisplayProperty()
        Public MustOverride Function GetMoreInfoProperties() As MoreInfoProperty()
        Public MustOverride Function IsPaylaterAble() As Boolean
        Public MustOverride Function FindPaylaterData(Ticket As GData.GTicket, PriceGroup As GData.GPriceGroup) As PaylaterView
        Public MustOverride Function FindReloadTickets(CompanyCode As String, CashDeskModelCode As String, Ticket As GData.GTicket, PriceGroup As GData.GPriceGroup, B2BCustomer As GData.GContractCustomer) As GItemList
        Public MustOverride Function IsCancelable() As Boolean
        Public MustOverride Function IsRefundable() As Boolean
        Public MustOverride Function IsReloadable() As Boolean

        Public Overridable ReadOnly Property RemainingCredit As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>Not canceled, read without error, and the day lies within the validity dates.</summary>
        Public Overridable Function IsValid(ByVal DateHour As Date) As Boolean
            If IsCanceled OrElse StatusCode <> StatusCodeEnum.OK Then Return False
            If IsKnownStartValididityDate AndAlso DateHour.Date < StartValididityDate.Date Then Return False
            Return DateHour.Date <= EndValidityDate.Date
        End Function

        ''' <summary>The carrier passed a gate on the day of DateHour.</summary>
        Public Function IsUsedThisDay(ByVal DateHour As Date) As Boolean
            Return IsAlreadyUsed AndAlso IsCapableLastUse AndAlso LastUseDate.Date = DateHour.Date
        End Function
    End Class

    Public Class GRideFilter
        Public CardSerialNumber As String = ""
        Public PermissionId As String = ""
        Public TicketCode As String = ""
        Public TicketCompanyCode As String = ""
        Public Usage As Short
        Public PriceGroupCode As String = ""
        Public PriceGroupCompanyCode As String = ""
        Public Voucher As String
    End Class

    Public Class GRideView
        Public CompanyCode As String
        Public CardSerialNumber As String
        Public RideDate As Date
        Public Location As String
        Public DebitCredit As String
        Public Remaining As String
        Public PermissionId As String
        Public TicketCode As String
        Public TicketCompanyCode As String
        Public Usage As Short
        Public PriceGroupCode As String
        Public PriceGroupCompanyCode As String
        Public Voucher As String
    End Class

    Public Class GCollectionGRideFilter
        Inherits GGenericCollection(Of GRideFilter)
    End Class

    Public Class GCollectionGRideView
        Inherits GGenericCollection(Of GRideView)
    End Class

    Public Class GProductFilter
        Public Ticket As GData.GTicket
        Public TicketUsage As Short
        Public PriceGroup As GData.GPriceGroup
        Public ContractCustomer As GData.GContractCustomer
    End Class

    Public Class GProductView
        Public IsDepotAllowed As Boolean
        Public DurationType As GDeclaration.ELawControl
        Public Duration As Integer
        Public SDRefUnit As GDeclaration.ESDRefUnit
    End Class

    Public Class GDTAProperty
        Public Enum TypeEnum
            [TEXT] = 0
            NUMERIC = 1
            [BOOLEAN] = 2
            AMOUNT = 3
        End Enum

        Public Enum CategoryEnum
            UNPRIVATE = 0
            [PRIVATE] = 1
        End Enum

        Public Key As String
        Public Value As String
        Public Type As TypeEnum
        Public Category As CategoryEnum

        Public Sub New()
        End Sub

        Public Sub New(ByVal Key As String, ByVal Value As String, ByVal Type As TypeEnum, ByVal Category As CategoryEnum)
            Me.Key = Key
            Me.Value = Value
            Me.Type = Type
            Me.Category = Category
        End Sub
    End Class

    Public Class GCollectionDTAProperty
        Inherits GGenericCollection(Of GDTAProperty)
    End Class

    Public Class LocationView
        Public Id As String
        Public Name As String
        Public Description As String
        Public Type As String
    End Class

    Public Class GCollectionLocationView
        Inherits GGenericCollection(Of LocationView)
    End Class

    Public Class DTAReservationIdView
        Public ClientId As String
        Public TicketItemId As String
    End Class

    Public Class G7PermissionIdView
        Public CompanyCode As String = ""
        Public CashDeskCode As String = ""
        Public SerialNumber As Integer
    End Class

    Public Class EncodeKeycardResponseView
        Public Success As Boolean
        Public NeedRecycle As Boolean

        Public Sub New(ByVal Success As Boolean, ByVal NeedRecycle As Boolean)
            Me.Success = Success
            Me.NeedRecycle = NeedRecycle
        End Sub
    End Class

    Public Class CreateBarcodePermissionsView
        Public Status As CreateBarcodePermissionsStatusEnum
        Public Field As GDevice.GRField
        Public DataCarrierSerialNumber As String = ""

        Public Sub New(ByVal Status As CreateBarcodePermissionsStatusEnum)
            Me.Status = Status
        End Sub

        Public Sub New(ByVal Status As CreateBarcodePermissionsStatusEnum, ByVal Field As GDevice.GRField, ByVal DataCarrierSerialNumber As String)
            Me.Status = Status
            Me.Field = Field
            Me.DataCarrierSerialNumber = DataCarrierSerialNumber
        End Sub
    End Class
End Namespace
