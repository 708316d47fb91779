''' <summary>
''' Implements the Ski370 variant of the access-control interface as a thin dispatcher. Ride queries
''' go to GMRide, blocking and permission reads to GMPermission, and product, location and cash-desk
''' data to GMInventory; all three are built on this instance. Card encoding and barcode creation
''' are handed to GMEncodeCancel and GMBarCode. Most database-backed calls first run Connect, which
''' opens the SD370 database for the company only when the base type is DB370. When that fails they
''' return an empty collection, Nothing, an empty string or a failed ValidationView. Error texts
''' come from the message table that Init loads through GGlobal.Init.
''' </summary>
Public Class GAccessControlSki370
    Inherits GSDControl.GAccessControl

    ''' <summary>
    ''' The helper objects receive this instance at construction, so they live as long as the
    ''' control and are reused by every call on it.
    ''' </summary>
    Private MRide As New GMRide(Me)
    Private MPermission As New GMPermission(Me)
    Private MInventory As New GMInventory(Me)


    Public Sub New()
        ' Marks the instance as the Ski370 type for the base class; no connection is opened here,
        ' that happens per call in Connect.
        m_AccessControlType = GSDControl.GAccessControl.AccessControlTypeEnum.Ski370

    End Sub


    Public Overrides Function Init() As Boolean

        ' Delegates to the module-wide initialisation, which loads the message file once and
        ' returns True at once on later calls.
        Return GGlobal.Init()

    End Function
    Public Overrides Function ConnectDB() As Boolean
        ' No persistent connection is kept; operations that need the database call Connect or
        ' Connectsd themselves, so this only reports success.
        Return True
    End Function
    Public Overrides Sub DisconnectDB()

    End Sub
    Public Overrides Function GetRideForInvoicing(CompanyCode As String, StartDate As Date, EndDate As Date, Mode As GSDControl.IRide.RideForInvoicingModeEnum, RideFilters As GSDControl.GCollectionGRideFilter) As GSDControl.GCollectionGRideView

        ' A failed connection yields an empty collection rather than Nothing, unlike
        ' GetRideHistory, so callers can iterate the result either way.
        If Connect(CompanyCode).Value Then Return MRide.GetRideForInvoicing(CompanyCode, StartDate, EndDate, Mode, RideFilters)
        Return New GSDControl.GCollectionGRideView

    End Function
    ''' <summary>
    ''' Reads straight from the card data without calling Connect; CompanyCode is not used.
    ''' </summary>
    Public Overrides Function GetKeycardPermissions(CompanyCode As String, DataCarrier As GKDLibCS.RFDataCarrier) As GSDControl.PermissionResponseView

        ' return the response data

        Return MPermission.ReadPermissionKC(DataCarrier)

    End Function
    ''' <summary>
    ''' Also skips Connect; SerialNumber is passed by reference, so any value ReadPermissionBarCode
    ''' assigns reaches the caller.
    ''' </summary>
    Public Overrides Function GetBarCodePermissions(CompanyCode As String, BarCodeData As String, ByRef SerialNumber As GSDControl.DataCarrierIdView) As GSDControl.PermissionResponseView

        ' return the response data

        Return MPermission.ReadPermissionBarCode(CompanyCode, BarCodeData, SerialNumber)

    End Function
    Public Overrides Function GetPermissions(CompanyCode As String, DatacarrierId As String) As GSDControl.PermissionResponseView

        ' Always answers with a failed request status and the text "Not Implemented", whatever the
        ' identifier.
        Dim resp1 As New GSDControl.PermissionResponseView()
        resp1.RequestStatus = New GSDControl.ValidationView()
        resp1.RequestStatus.Value = False
        resp1.RequestStatus.ErrorMessage = "Not Implemented"
        Return resp1

    End Function
    Public Overrides Function BlockDataCarrier(CompanyCode As String, SerialNumber As GSDControl.DataCarrierIdView, StartDate As Date, EndDate As Date, message As String) As GSDControl.ValidationView

        ' The ValidationView from Connect is reused as the result. On a failed connection it
        ' already carries the database error text; on a failed block its Value is overwritten and
        ' the message replaced by the BlockingFailed text.
        Dim Resp1 As GSDControl.ValidationView = Connect(CompanyCode)
        If Resp1.Value Then
            Resp1.Value = MPermission.BlockDataCarrier(CompanyCode, SerialNumber, StartDate, EndDate, message)
            If Not Resp1.Value Then Resp1.ErrorMessage = FindMessage(ErrorMessagesEnum.BlockingFailed)
        End If

        Return Resp1

    End Function
    Public Overrides Function IsDataCarrierBlocked(CompanyCode As String, DatacarrierId As GSDControl.DataCarrierIdView) As GSDControl.DataCarrierStatusEnum

        Dim Status As GSDControl.DataCarrierStatusEnum
        Dim RequestStatus As GSDControl.ValidationView = Connect(CompanyCode)
        ' Result stays False when Connect fails, so that case is reported as NotBlocked, the same
        ' as a carrier found unblocked.
        Dim Result As Boolean = False

        If RequestStatus.Value Then
            Result = MPermission.IsDataCarrierBlocked(DatacarrierId)
        Else
            RequestStatus.ErrorMessage = FindMessage(ErrorMessagesEnum.IsDataCarrierBlocked)
        End If
        Status = If(Result, GSDControl.DataCarrierStatusEnum.Blocked, GSDControl.DataCarrierStatusEnum.NotBlocked)

        Return Status

    End Function
    Public Overrides Function GetBlockingMessage(CompanyCode As String, DatacarrierId As GSDControl.DataCarrierIdView) As String

        ' A failed connection returns an empty string instead of a message.
        If Not Connect(CompanyCode).Value Then Return String.Empty
        Return MPermission.GetBlockingMessage(CompanyCode, DatacarrierId)

    End Function
    Public Overrides Function BlockPermissions(CompanyCode As String, Permissions As GSDControl.GPermissionCollection, StartDate As Date, EndDate As Date, message As String) As GSDControl.ValidationView

        ' Blocking individual permissions always fails with "Not Implemented"; only whole data
        ' carriers are blocked through this class.
        Return New GSDControl.ValidationView With {.ErrorMessage = "Not Implemented", .Value = False}

    End Function
    Public Overrides Function UnblockDataCarrier(CompanyCode As String, DatacarrierId As GSDControl.DataCarrierIdView) As GSDControl.ValidationView

        ' Same pattern as BlockDataCarrier: connection errors pass through unchanged, and a False
        ' result from UnBlockDataCarrier gets the UnBlockingFailed message.
        Dim Resp As GSDControl.ValidationView = Connect(CompanyCode)
        If Resp.Value Then
            Resp.Value = MPermission.UnBlockDataCarrier(CompanyCode, DatacarrierId)
            If Not Resp.Value Then Resp.ErrorMessage = FindMessage(ErrorMessagesEnum.UnBlockingFailed)
        End If

        Return Resp

    End Function
    '----------------------------------------------------
    ' Dtacontrol Permission
    '    Cancel Permission
    ' Dtacontrol Permission
    '----------------------------------------------------

    Public Overrides Function UnblockPermission(CompanyCode As String, DatacarrierId As GSDControl.DataCarrierIdView, PermissionId As String) As GSDControl.ValidationView
        ' Unblocking, cancelling and revoking a single permission, here and in the three methods
        ' below, all return Value False with "Not Implemented" and touch no database.
        Return New GSDControl.ValidationView With {.ErrorMessage = "Not Implemented", .Value = False}

    End Function
    Public Overrides Function CancelPermission(CompanyCode As String, Permission As GSDControl.PermissionView) As GSDControl.ValidationView
        Return New GSDControl.ValidationView With {.ErrorMessage = "Not Implemented", .Value = False}
    End Function
    Public Overrides Function CancelPermissionById(CompanyCode As String, DataCarrier As GSDControl.DataCarrierIdView, PermissionId As String, EndDate As Date) As GSDControl.ValidationView
        Return New GSDControl.ValidationView With {.ErrorMessage = "Not Implemented", .Value = False}
    End Function

    Public Overrides Function RevokePermission(PermissionId As String, Reason As String) As GSDControl.ValidationView
        Return New GSDControl.ValidationView With {.ErrorMessage = "Not Implemented", .Value = False}
    End Function

    Public Overrides Function GetRideHistory(CompanyCode As String, StartDate As Date, EndDate As Date, RideFilter As GSDControl.GRideFilter, IncludeErroneous As Boolean) As GSDControl.GCollectionGRideView
        ' Returns Nothing on a failed connection; IncludeErroneous is not passed on to
        ' GetRideHistory.
        If Connect(CompanyCode).Value Then Return MRide.GetRideHistory(CompanyCode, StartDate, EndDate, RideFilter) Else Return Nothing
    End Function
    Public Overrides Function GetProductDTAProperties(Filter As GSDControl.GProductFilter) As GSDControl.GCollectionDTAProperty
        Dim Items As GSDControl.GCollectionDTAProperty
        ' The company code comes from the filter's ticket, so Filter.Ticket must be set. Nothing
        ' is returned both when the connection fails and when GetDTAProductProperties reports
        ' False, even if items were already added.
        If Connect(Filter.Ticket.CompanyCode.Value).Value Then

            Items = New GSDControl.GCollectionDTAProperty
            If MInventory.GetDTAProductProperties(Filter, Items) Then
                Return Items
            End If
        End If
        Return Nothing
    End Function

    Public Overrides Function IsProductControlled(Filter As GSDControl.GProductFilter) As Boolean

        ' This and the next two product checks go straight to GMInventory without calling Connect.
        Return MInventory.IsProductControlled(Filter)

    End Function
    Public Overrides Function GetAccessControlProduct(Filter As GSDControl.GProductFilter) As GSDControl.GProductView

        Return MInventory.GetProductView(Filter)

    End Function
    Public Overrides Function IsProductDeposit(Filter As GSDControl.GProductFilter) As Boolean
        Return MInventory.IsProductDeposit(Filter)
    End Function
    Public Overrides Function GetEncodingProductProperties(SupportedChipIds As Integer(), Filter As GSDControl.GProductFilter) As GSDControl.GCollectionDTAProperty

        Dim Items As GSDControl.GCollectionDTAProperty
        ' Same flow as GetProductDTAProperties, with the supported chip identifiers passed on to
        ' the inventory.
        If Connect(Filter.Ticket.CompanyCode.Value).Value Then

            Items = New GSDControl.GCollectionDTAProperty
            If MInventory.GetDTAPermissionProperties(SupportedChipIds, Filter, Items) Then
                Return Items
            End If
        End If
        Return Nothing

    End Function
    ' --------------------------------------------------------------------------
    '
    '  Return the collection of locations existing in the reference data
    '   The right to access these locations is based on default UserAccess
    '
    ' --------------------------------------------------------------------------
    Public Overrides Function GetDTALocations(CompanyCode As String) As GSDControl.GCollectionLocationView

        If Connect(CompanyCode).Value Then

            ' Unlike the product-property methods, no collection is created before the call; the
            ' result is whatever Items holds once GetDTALocationDescriptors returns True.
            Dim Items As GSDControl.GCollectionLocationView = Nothing


            If MInventory.GetDTALocationDescriptors(CompanyCode, Items) Then
                Return Items
            End If
        End If
        Return Nothing

    End Function
    Public Overrides Function CheckDTAProductConfiguration(CompanyCode As String, ProductFilter As GSDControl.GProductFilter, ClientId As Integer) As GSDControl.ValidationView
        Dim resp As GSDControl.ValidationView = Connect(CompanyCode)
        ' A failed connection returns Connect's own response with its error text; otherwise the
        ' inventory check produces the result.
        If Not resp.Value Then Return resp
        Return MInventory.CheckDTAParameters(CompanyCode, ProductFilter, ClientId)
    End Function

    Public Overrides Function GetDTACatalogId(DefaultValue As String) As String
        ' Fixed identifier; DefaultValue is ignored.
        Return "63"
    End Function
    Public Overrides Function GetDTAContractorId(CompanyCode As String) As String
        Dim _MyDomain As New GSDControl.GACSkiDomain
        Dim _MyCompany As New GSDControl.GACSkiCompany

        ' Two lookups in order: the company by its code, then the domain by that company's
        ' SDCompanyCode. AndAlso skips the domain lookup when the company is missing, and either
        ' miss yields an empty string; no Connect is made first.
        If _MyCompany.Find(New GBasic.GBString(CompanyCode)) AndAlso _MyDomain.Find(_MyCompany.SDCompanyCode) Then
            Return _MyDomain.SDCompanyID.ToString
        Else
            Return String.Empty
        End If
    End Function

    Protected Overrides Function GetAccessControlFeatures() As Integer

        ' Fixed feature value, independent of company and connection state.
        Return 236

    End Function
    Public Overrides Function Connect(CompanyCode As String) As GSDControl.ValidationView
        ' Public entry point; internal callers that work with the global company code call
        ' Connectsd directly.
        Return Connectsd(CompanyCode)
    End Function

    Private Function Connectsd(CompanyCode As String) As GSDControl.ValidationView

        Dim Resp As New GSDControl.ValidationView
        ' Only a DB370 base type opens the SD370 database for the company; any other base type
        ' counts as connected without doing anything. On failure the error text is read from
        ' GGSDC.Error.
        If GGSD370.BaseType = GBasic.GDeclaration.EDBDriverType.DB370 Then
            Resp.Value = GGSD370.InitSD370(CompanyCode)
            If Not Resp.Value Then Resp.ErrorMessage = GGSDC.Error.message.Message
        Else
            Resp.Value = True
        End If

        Return Resp

    End Function
    Public Overrides Function Disconnect(CompanyCode As String) As GSDControl.ValidationView

        Dim Resp As New GSDControl.ValidationView
        ' CompanyCode is ignored; the single SD370 connection is closed and its result returned
        ' with no error message.
        Resp.Value = GGSD370.DisconnectSD370
        Return Resp

    End Function
    Public Overrides Function GetG7PermissionId(DTAReservationId As GSDControl.DTAReservationIdView, AccessControlReservationId As String) As GSDControl.G7PermissionIdView
        Dim resp As New GSDControl.G7PermissionIdView
        ' Connects with the global data company code, not one from the arguments, and returns an
        ' empty view on failure; AccessControlReservationId is not used.
        If Connectsd(GGlobal.GD.CompanyCode.Value).Value Then
            Dim companyCode As String = ""
            ' companyCode is handed to GetDTACashDeskOfPermission, and whatever it holds
            ' afterwards is copied into the response.
            Dim cashDeskCode As Integer = MInventory.GetDTACashDeskOfPermission(DTAReservationId.ClientId, companyCode)
            ' Format "00" pads to two digits: 5 becomes "05", while 123 stays "123".
            resp.CashDeskCode = cashDeskCode.ToString("00")
            ' The permission ID from the permission helper is converted with CInt, which throws if
            ' it is not numeric.
            resp.SerialNumber = CInt(MPermission.GetDTAPermissionID(DTAReservationId.ClientId, DTAReservationId.TicketItemId))
            resp.CompanyCode = companyCode
        End If
        Return resp
    End Function
    Public Overrides Function GetDTACashDeskId(TicketSellerName As String, ByRef EmitterId As String, ByRef CashDeskId As Integer) As GSDControl.ValidationView
        Dim resp As GSDControl.ValidationView = Connectsd(GD.CompanyCode.Value)
        If resp.Value Then
            Dim companyCode As String = ""
            Dim cashDeskCode As Integer = MInventory.GetDTACashDeskId(TicketSellerName, companyCode)
            ' Only a positive cash-desk code counts as found; otherwise Value becomes False with
            ' no error message, and the ByRef outputs keep their incoming values.
            If cashDeskCode > 0 Then
                CashDeskId = cashDeskCode
                EmitterId = companyCode
            Else
                resp.Value = False
            End If
        End If
        Return resp
    End Function

    Public Overrides Function GetWebCashDeskConfig(EmitterId As String, ClientId As String, TicketSellerId As String, ByRef TicketSellerName As String) As GSDControl.ValidationView
        Dim resp As GSDControl.ValidationView = Connectsd(GD.CompanyCode.Value)
        If resp.Value Then
            Dim cashDesk As String = MInventory.GetWebCashDeskConfig(EmitterId, ClientId, TicketSellerId)
            ' A null or empty configuration string is treated as not found, leaving
            ' TicketSellerName as passed in.
            If String.IsNullOrEmpty(cashDesk) Then
                resp.Value = False
            Else
                TicketSellerName = cashDesk
            End If
        End If
        Return resp
    End Function

    Public Overrides Function CheckOnlineServer(CompanyCode As String) As GSDControl.ValidationView
        ' Reports the current SD370 connection flag only; it does not try to connect, and
        ' CompanyCode is unused.
        Return New GSDControl.ValidationView With {.Value = GGSD370.IsConnected}
    End Function

    Public Overrides Sub DecodePermissionId(PermissionId As String, ByRef CashDeskCode As Integer, ByRef TicketNumber As Integer)
        ' Expects exactly three underscore-separated parts, the shape GMBarCode writes into
        ' PermissionUPID. For example "12_3_456" gives CashDeskCode 3 and TicketNumber 456, and
        ' the first part is not checked. "12_3" or "12_x_456" throws ArgumentException, and when
        ' only the last part fails, CashDeskCode has already been assigned.
        Dim tokens() As String = PermissionId.Split("_"c)
        If tokens.Length <> 3 OrElse Not Integer.TryParse(tokens(1), CashDeskCode) OrElse Not Integer.TryParse(tokens(2), TicketNumber) Then
            Throw New ArgumentException("Invalid permissionId format", "PermissionId")
        End If
    End Sub

    Public Overrides Function CountPendingPermissions(CompanyCode As String) As Integer
        ' not implemented
        Return 0
    End Function
    ''' <summary>
    ''' These values are message numbers in the SelbeRen message domain; changing them changes
    ''' which text FindMessage returns.
    ''' </summary>
    Private Enum ErrorMessagesEnum
        BlockingFailed = 0
        UnBlockingFailed = 1
        IsDataCarrierBlocked = 2
    End Enum
    Private Function FindMessage(num As ErrorMessagesEnum) As String

        ' Reads from GGlobal.MMessage, which GGlobal.Init loads from the configured message file.
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.SelbeRen, num)

    End Function
    Public Overrides Function EncodeKeycard(BLLDevice As GKDLibCS.IDataCarrierUpdater,
                                            dc As GKDLibCS.RFDataCarrier,
                                            Request As GDevice.GRequest,
                                            AutoRecycle As Boolean,
                                            DeleteExpiredLevels As Boolean,
                                            IsBatch As Boolean) As GSDControl.EncodeKeycardResponseView

        ' A new GMEncodeCancel is built for each call, bound to this control and the given device.
        Dim mCancel As GMEncodeCancel = New GMEncodeCancel(Me, BLLDevice)
        Return mCancel.EncodeKeycard(dc, Request, AutoRecycle, DeleteExpiredLevels, IsBatch)

    End Function

    Public Overrides Function CancelKeycard(BLLDevice As GKDLibCS.BLLDevice,
                                            dc As GKDLibCS.RFDataCarrier,
                                            Request As GDevice.GRequest) As Boolean

        Dim mCancel As GMEncodeCancel = New GMEncodeCancel(Me, BLLDevice)
        Return mCancel.CancelKeycard(dc, Request)

    End Function
    Public Overrides Function CreateBarcodePermissions(request As GDevice.GRequest) As GSDControl.CreateBarcodePermissionsView
        ' Delegates to GMBarCode's shared method, which decides whether a barcode field is
        ' produced at all.
        Return GMBarCode.CreateBarcodePermissions(request)
    End Function

    Public Overrides Function AddBarcodePermissions(request As GDevice.GRequest, barcodeData As String) As GSDControl.CreateBarcodePermissionsStatusEnum
        ' Always reports None, so no barcode data is added through this route.
        Return GSDControl.CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusNone
    End Function

    Public Overrides Function EncodingMode() As EncodingModeEnum
        Return EncodingModeEnum.EncodingModeSingleCard
    End Function

    Public Overrides Function DeletePermissionOnDataCarrier(companyCode As String, bllDevice As GKDLibCS.BLLDevice, directory As GKDLibCS.Directory, permission As GSDControl.PermissionView) As GSDControl.ValidationView
        ' A layer number of zero or below is rejected before the directory is searched.
        If permission.LayerNumber <= 0 Then
            Return New GSDControl.ValidationView(False, "DeletePermissionOnDataCarrier error: LayerNumber is null")
        Else
            Dim entry As GKDLibCS.DirectoryEntry = directory.FindEntry(permission.LayerNumber)
            ' A missing directory entry counts as success, since there is nothing left to delete
            ' on the card.
            If entry Is Nothing Then
                Return New GSDControl.ValidationView(True)
            Else
                ' Any exception from the device becomes a failed result carrying its message
                ' instead of propagating.
                Try
                    bllDevice.DeleteDirectoryEntry(entry)
                Catch ex As Exception
                    Return New GSDControl.ValidationView(False, ex.Message)
                End Try
                Return New GSDControl.ValidationView(True)
            End If
        End If
    End Function

    Public Overrides Function RecycleDataCarrier(companyCode As String, bllDevice As GKDLibCS.BLLDevice, directory As GKDLibCS.Directory) As GSDControl.ValidationView

        ' The carrier identity comes from the directory descriptor. Only a carrier reported as
        ' Blocked is unblocked, and any other status returns success. Because IsDataCarrierBlocked
        ' reports NotBlocked when Connect fails, a failed connection also ends in success here.
        Dim dataCarrierId As New GSDControl.DataCarrierIdView(directory.Descriptor)
        Dim result As GSDControl.ValidationView
        If IsDataCarrierBlocked(companyCode, dataCarrierId) = GSDControl.DataCarrierStatusEnum.Blocked Then
            result = UnblockDataCarrier(companyCode, dataCarrierId)
        Else
            result = New GSDControl.ValidationView(True)
        End If
        Return result
    End Function

    Public Overrides Function GetCounters(CompanyCode As String, flags As GSDControl.CounterTypeEnum) As GSDControl.CounterView()
        ' No counters are provided; callers get Nothing rather than an empty array.
        Return Nothing
    End Function

    Public Overrides Function AllowOnCardCompatibility() As Boolean
        ' Whether on-card compatibility is allowed comes from the shared GGSDC setting, not from
        ' this class.
        Return GGSDC.UseOcc
    End Function

End Class
