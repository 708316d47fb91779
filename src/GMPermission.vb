' Turns barcode strings and RF data-carrier layers into permission views, and also blocks and
' unblocks data carriers, looks up a permission record by SQL and lists the tickets that can
' reload a permission. A carrier read runs ReadPermissionKC, then DecodeLayer, then
' DecodeNonOccLayer, then the reader for the mask, then DecodeCommonDataSkiKC.
' DecodeCommonDataSkiKC calls InitPermissionSkiKC and DecodeCommonSki370, and DecodeCommonSki370
' ends in SetG7Link. The barcode path fills its permission directly and joins at
' DecodeCommonSki370. The mask readers read ACSkiValidity_SDInternalRef, so they must run after
' the common decode has set it. Ticket, domain and link lookups all go through the shared GGlobal
' objects.
Imports System.Globalization
Imports GKDLibCS
Imports GBasic
Imports GData
Imports GDevice
Imports GSDControl

''' <summary>
''' Class to create an adapt permissions created on SD370.
''' </summary>
Friend Class GMPermission
	''' <summary>
	''' Error key
	''' </summary>
	Friend Enum ELabel As Integer
		''' <summary>
		''' Each value except ELInvalidVarData becomes both Label and StatusMsg of an invalid
		''' placeholder permission. ELInvalidVarData only sets StatusMsg on a decoded permission,
		''' and DecodeCommonSki370 also uses ELUnknownPermission as the label when the ticket lookup
		''' finds nothing.
		''' </summary>
		ELInvalidFixData = 1
		ELInvalidVarData = 2
		ELUnknownPermission = 3
		ElUnknownMask = 4
		ELMissingPublicKey = 5
	End Enum

	Dim m_AC As GAccessControlSki370

       ''' <summary>
       ''' The text is looked up in the GMPermission message domain, keyed by the ELabel value.
       ''' </summary>
       Friend Shared Function FindMsg(ByVal num As GMPermission.ELabel) As String
           Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GMPermission, num)
       End Function

       ''' <summary>
       ''' Default constructor
       ''' </summary>
       ''' <param name="AccessControl">access to DB </param>
       Public Sub New(ByVal AccessControl As GAccessControlSki370)
		m_AC = AccessControl
	End Sub

       ''' <summary>
       ''' Convert barcode to SSD370 permission 
       ''' </summary>
       ''' <param name="BarCodeData">barcode to analyze</param>
       ''' <returns>Kxz or error message</returns>
       Public Function ReadPermissionBarCode(ByVal CompanyCode As String, ByVal BarCodeData As String, ByRef SerialNumber As GSDControl.DataCarrierIdView) As GSDControl.PermissionResponseView
           Dim MyBarCode As Coding.SkiBarcode.bm_barcode

           ' Only strings whose first character is "5" are decoded. Any other string gets a
           ' response with a failed status and no permission list, and SerialNumber stays as the
           ' caller passed it.
           If Microsoft.VisualBasic.Left$(BarCodeData, 1) <> "5" Then
               Return New GSDControl.PermissionResponseView() With {.RequestStatus = New GSDControl.ValidationView(False)}
           End If

           ' SerialNumber is assigned from the parsed barcode before any ticket lookup, so the
           ' caller gets it back even when the ticket later turns out to be unknown.
           MyBarCode = Coding.SkiBarcode.bm_barcode.FromBarcodeString(BarCodeData)
           SerialNumber = New GSDControl.DataCarrierIdView(GDevice.GDeclaration.EChipType.BarCode,
               MyBarCode.GetDataCarrierSerialNumber(Coding.SkiBarcode.SD_BARCODE_TYPE.BAR_SIMPLE))

           ' The barcode holds only a short year code. ConvertExpirationYearBarCode turns it into
           ' a full year close to the current date.
           Dim year As Integer = ConvertExpirationYearBarCode(MyBarCode.ExpYear)
           Dim month As Integer = MyBarCode.ExpMonth
           Dim day As Integer = MyBarCode.ExpDay
           ' An expiry day of 0 marks a deposit ticket. The day is then replaced by the last day
           ' of the month, so month 2 of 2024 becomes 29 February 2024. A month outside 1-12 keeps
           ' day 0, which the invalid-date rule below handles.
           Dim IsDeposit As Boolean = (MyBarCode.ExpDay = 0)
           If day = 0 AndAlso month >= 1 AndAlso month <= 12 Then day = DateTime.DaysInMonth(year, month)

           ' A barcode permission has no start date, no last-use data and no hour-precise
           ' validity, so the matching flags are cleared.
           Dim P As New GPermissionSkiBarCode(SerialNumber)
           With P
               .IsCapableLastUse = False
               .IsValidityDateAndHour = False
               .IsKnownStartValididityDate = False
               .CashDeskCode = MyBarCode.CashComputer.ToString("00")
               .IssuerControlId = MyBarCode.CompanyNumber
               .DeliveryTimeHour = MyBarCode.DTHour
               .DeliveryTimeMinute = MyBarCode.DTMinute
               .IsDeposit = IsDeposit
               ' New DateTime throws for impossible dates such as 31 April, or day 0 left by an
               ' out-of-range month. The exception is swallowed and EndValidityDate keeps whatever
               ' value it already had.
               Try
                   .EndValidityDate = New DateTime(year, month, day)
               Catch
               End Try
               .LeftNumber = MyBarCode.LeftNumber
               .RightNumber = MyBarCode.RightNumber
               .TicketNumber = MyBarCode.NoProg
               .TicketNumberHour = MyBarCode.NoProgHour
               .BarCode = BarCodeData
               ' With issuer 12, cash computer 3 and ticket 456, Id becomes "12_03_456".
               ' AccessControlPermId becomes the BarCode chip-type number followed by "-12-3-456",
               ' where the cash computer is not zero-padded.
               .Id = String.Format("{0}_{1}_{2}",
                   .IssuerControlId, MyBarCode.CashComputer.ToString("00"), .TicketNumber)
               .AccessControlPermId = String.Format("{0}-{1}-{2}-{3}", CInt(GDevice.GDeclaration.EChipType.BarCode),
                   .IssuerControlId, MyBarCode.CashComputer, .TicketNumber)
               .InfoDetail = "R:" & .RightNumber & " - L:" & .LeftNumber & " - BC:" & .BarCode
           End With
           ' This fills the configuration references, labels and link data from the issuer and the
           ' left and right numbers. On an unknown ticket it leaves the unknown-permission label,
           ' and the response below still reports success.
           DecodeCommonSki370(P)

           Return New GSDControl.PermissionResponseView() With {
                   .Permissions = New GSDControl.GPermissionCollection() From {P},
                   .RequestStatus = New GSDControl.ValidationView(True)}

       End Function

       ''' <summary>
       ''' Convert barcode expiration year to full year
       ''' </summary>
       Private Function ConvertExpirationYearBarCode(ByVal Modulo As Byte) As Short
           Dim Result As Short
           ' Only the year of the local clock is used. The result therefore shifts at the turn of
           ' the year, not with the expiry month.
           Dim year As Integer = DateAndTime.DatePart(DateInterval.Year, DateAndTime.Now)
           ' current moves in steps of 4 from 2000, so it always stays a multiple of 4. The loop
           ' stops at the block of four years that contains the current year. When the clock year
           ' is before 2000 the branch is skipped and the result stays 0.
           Dim current As Integer = 2000

           If year >= current Then
               Do Until (year >= current) And (year <= current + 3)
                   current += 4
               Loop

               Dim Candidate As Integer
               ' The code is read as the year modulo 4, and the result is the matching year from
               ' one year before now to two years after. With now 2026, current is 2024: code 0
               ' gives 2028, 1 gives 2025, 2 gives 2026 and 3 gives 2027. With now 2024, code 3
               ' gives 2023. A code above 3 gives current.
               Select Case Modulo
                   Case 0
                       If year - current < 2 Then
                           Candidate = current
                       Else
                           Candidate = current + 4
                       End If
                   Case 1
                       If year - current < 3 Then
                           Candidate = current + 1
                       Else
                           Candidate = current + 1 + 4
                       End If
                   Case 2
                       Candidate = current + 2
                   Case 3
                       If year - current >= 1 Then
                           Candidate = current + 3
                       Else
                           Candidate = current - 1
                       End If
                   Case Else
                       Candidate = current
               End Select
               Result = CShort(Candidate)
           End If

           Return Result
       End Function

       ''' <summary>
       ''' Convert RFDataCarrier to permission of SSD370
       ''' </summary>
       ''' <param name="DataCarrier">Data carrier to analyse</param>
       ''' <returns>Kxz or error message</returns>
       Public Function ReadPermissionKC(ByVal DataCarrier As RFDataCarrier) As GSDControl.PermissionResponseView
           ' A missing carrier or layer list yields Nothing instead of a response object, so
           ' callers must check for Nothing.
           If (DataCarrier Is Nothing) OrElse (DataCarrier.Layers Is Nothing) Then
               Return Nothing
           End If

           Dim TabPermission As New GSDControl.GPermissionCollection
           For Each Layer As RFLayer In DataCarrier.Layers
               Dim AppNumber As Integer = Layer.ApplicationNumber
               Dim P As GSDControl.PermissionView = Nothing

               ' Ski applications are decoded. Application &H1B is skipped without a trace. Every
               ' other application becomes an invalid placeholder so that it still shows up in the
               ' list.
               If KDHelper.IsApplicationSki(AppNumber) Then
                   P = DecodeLayer(Layer)
               ElseIf (AppNumber <> &H1B) Then 'file system
                   P = MakeUnknownPermission(Layer, ELabel.ELUnknownPermission)
               End If
               ' DecodeLayer returns Nothing for masks that DecodeNonOccLayer does not handle, and
               ' those layers are left out here.
               If (P IsNot Nothing) Then TabPermission.Add(P)
           Next

           ' The status is valid even when the list is empty or holds only invalid placeholders.
           ' Each permission's own StatusCode carries the result for that layer.
           Return New GSDControl.PermissionResponseView() With {
               .RequestStatus = New GSDControl.ValidationView(True),
               .Permissions = TabPermission
           }
       End Function

       ''' <summary>
       ''' Load data of Ski Layer
       ''' </summary>
       ''' <param name="layer">Ski layer to analyse</param>
       ''' <returns>permission or error message</returns>
       Friend Function DecodeLayer(ByVal layer As RFLayer) As GSDControl.PermissionView
           ' The key finder instance is handed to the decoder, and missing keys are reported
           ' through data.Status and not as an exception.
           Dim data As Coding.Ski.DecodeBase = Coding.Ski.DecodeBase.Decode(layer, GSDControl.GOccKeyFinder.MyInstance)
           ' The fixed-part checks come first. After them, a status of PublicKeyNotFound or
           ' UnknownMaskNumber is turned into its own placeholder before any cast to a concrete
           ' decode type.
           If (Not data.IsChecksumFixOK) Or (data.Status = Coding.Ski.DecodeStatus.UnknownFixData) Then
               Return MakeUnknownPermission(layer, ELabel.ELInvalidFixData)
           End If

           Select Case data.Status
               Case Coding.Ski.DecodeStatus.PublicKeyNotFound
                   Return MakeUnknownPermission(layer, ELabel.ELMissingPublicKey)
               Case Coding.Ski.DecodeStatus.UnknownMaskNumber
                   Return MakeUnknownPermission(layer, ELabel.ElUnknownMask)
           End Select

           ' Occ-coded layers get their own permission type and skip all of the Ski370 enrichment
           ' below.
           If (data.Coding = Coding.Ski.Coding.Occ) Then
               Return New GPermissionOcc(CType(data, Coding.Ski.DecodeOcc))
           End If
           ' Every layer that is not Occ and got past the status checks is treated as a DecodeSki.
           ' This cast depends on the decoder producing that type for such layers.
           Return DecodeNonOccLayer(CType(data, Coding.Ski.DecodeSki))
       End Function

       ''' <summary>
       ''' Create unknown permission
       ''' </summary>
       Private Function MakeUnknownPermission(ByVal layer As RFLayer, ByVal statusMsg As ELabel) As GPermissionSkiKC
           ' The placeholder carries only the layer-level data from InitPermissionSkiKC, with no
           ' mask fields and no ticket lookup.
           Dim P As GPermissionSkiKC = New GPermissionSkiUnknown(layer.DataCarrier)
           InitPermissionSkiKC(P, layer)

           P.Label = FindMsg(statusMsg)
           ' The Id is only the issuer number, so two unknown layers from the same issuer share an
           ' Id.
           P.Id = P.IssuerControlId.ToString
           P.StatusCode = GSDControl.PermissionView.StatusCodeEnum.Invalid
           P.StatusMsg = FindMsg(statusMsg)
           Return P
       End Function

       ''' <summary>
       ''' Load data for non-Occ Ski layer
       ''' </summary>
       ''' <param name="data">Ski layer data to analyse</param>
       ''' <returns>permission or error message</returns>
       Private Function DecodeNonOccLayer(ByVal data As Coding.Ski.DecodeSki) As GPermissionSkiKC
           ' Each mask number selects a reader that first runs the common decode and then adds its
           ' mask-specific fields.
           Select Case (data.bm.MaskNumber)
               Case 50 : Return ReadPermissionSkiTime(data)
               Case 51 : Return ReadPermissionSkiLimited(data)
               Case 52 : Return ReadPermissionSkiPoint(data)
               Case 53 : Return ReadPermissionSkiSections(data)
               Case 54 : Return ReadPermissionSkiAreaLimited(data)
               Case 14 : Return ReadPermissionSkiHour(data)
               Case 25 : Return ReadPermissionSkiFreetime(data)
           End Select
           ' Any other mask gives Nothing, and ReadPermissionKC drops that layer.
           Return Nothing
       End Function

       ''' <summary>
       ''' Initialize permission data only by Ski layer structure
       ''' </summary>
       ''' <param name="P">permission to initialize</param>
       ''' <param name="layer">Ski layer to analyse</param>
       Private Sub InitPermissionSkiKC(ByVal P As GPermissionSkiKC, ByVal layer As RFLayer)
           With P
               .IsValidityDateAndHour = False
               .IsKnownStartValididityDate = False
               ' IsKnownStartValididityDate starts False. DecodeCommonDataSkiKC sets it to True
               ' only for decoded, non-deposit time types.
               .IsDeleteable = True

               .LayerNumber = layer.LayerNumber
               .ApplicationID = layer.ApplicationNumber
               .IssuerControlId = layer.CompanyNumber
               .NullInfo = layer.Invalidated
               ' An invalidated layer counts as cancelled only on chip id &H1A. On other chips
               ' only NullInfo shows the invalidation.
               If (.NullInfo = True) And (layer.DataCarrier.Descriptor.ChipId = &H1A) Then
                   .IsCanceled = True
               End If

               ' These layer-level values are defaults for placeholders. DecodeCommonDataSkiKC
               ' replaces them with the decoded expiry date and deposit flag.
               .EndValidityDate = layer.ExpiryDate
               .IsDeposit = layer.Deposit
               .InfoDetail = "Appl:" & .ApplicationID
           End With
       End Sub


       '--------------------------------------------------------------------------------------------------
       ' Ski Layer
       '--------------------------------------------------------------------------------------------------
       ''' <summary>
       ''' Load data of Ski Layer
       ''' </summary>
       ''' <param name="P">permission result</param>
       ''' <param name="Data">Ski layer data</param>
       Private Sub DecodeCommonDataSkiKC(ByVal P As GPermissionSkiKC, ByVal Data As Coding.Ski.DecodeSki)
           ' This must run first, because the assignments below overwrite its EndValidityDate,
           ' IsDeposit and InfoDetail.
           InitPermissionSkiKC(P, Data.Layer)

           With P
               .MaskNumber = Data.bm.MaskNumber
               .IsDeposit = Data.IsDepot
               .EndValidityDate = Data.ExpirationDate

               ' The permission starts as valid. A failed variable-part checksum or unknown
               ' variable data lowers it to InvalidCheckSum, and the fields are still filled.
               .StatusCode = PermissionView.StatusCodeEnum.Valid
               .InfoDetail = "Appl:" & .ApplicationID & " - M:" & .MaskNumber
               If Not Data.IsChecksumVarOK Or (Data.Status = Coding.Ski.DecodeStatus.UnknownVarData) Then
                   .StatusCode = PermissionView.StatusCodeEnum.InvalidCheckSum
                   .StatusMsg = FindMsg(ELabel.ELInvalidVarData)
               End If

               Dim bm As Coding.Ski.bm_skidata = Data.bm
               .CashDeskCode = bm.CashComputer.ToString("00")
               .Graduation = bm.Graduation
               .HSLS = bm.PsLsBits
               .LeftNumber = bm.LeftNumber
               .RightNumber = bm.RightNumber
               .TicketNumber = bm.NoProg
               .TimeType = bm.TimeType
               .TimeValue = bm.TimeValue
               .Transaction = bm.Transaction
               .VIP = bm.Vip
               .IsAlreadyUsed = Data.IsAlreadyUsed

               'compute end validity Start and End date
               If Not .IsDeposit Then
                   .IsKnownStartValididityDate = True
                   Select Case CType(.TimeType, Coding.Ski.GKD_TIME_TYPE)
                       Case Coding.Ski.GKD_TIME_TYPE.Day
                           ' For Day the end day counts as one of the days. An end date of 10
                           ' January with TimeValue 3 gives a start of 8 January.
                           .StartValididityDate = .EndValidityDate.AddDays(1 - .TimeValue)
                       Case Coding.Ski.GKD_TIME_TYPE.Month
                           ' AddMonths clamps to the month's length. An end of 31 March with
                           ' TimeValue 1 gives 28 or 29 February.
                           .StartValididityDate = .EndValidityDate.AddMonths(-.TimeValue)
                       Case Coding.Ski.GKD_TIME_TYPE.Year
                           .StartValididityDate = .EndValidityDate.AddYears(-.TimeValue)
                       Case Coding.Ski.GKD_TIME_TYPE.HHMM
                           'end validity date only.
                           .StartValididityDate = .EndValidityDate
                       Case Else
                           .IsKnownStartValididityDate = False
                   End Select
               End If

               ' The Id pads the cash computer to two digits. The access-control id below does
               ' not.
               .Id = String.Format("{0}_{1}_{2}",
                       .IssuerControlId, bm.CashComputer.ToString("00"), .TicketNumber)
               ' When Occ is in use and the issuer is the configured region, the id has no chip-id
               ' prefix. With issuer 12, cash computer 3 and ticket 456 that is "12-3-456".
               ' Otherwise the chip id comes first, as in "<chipId>-12-3-456".
               If (GGlobal.GGSDC.UseOcc AndAlso (.IssuerControlId = GGlobal.GGSDC.CommonConfig.RegionId)) Then
                   .AccessControlPermId = String.Format("{0}-{1}-{2}",
                        .IssuerControlId, bm.CashComputer, .TicketNumber)
               Else
                   .AccessControlPermId = String.Format("{0}-{1}-{2}-{3}",
                       Data.Layer.DataCarrier.Descriptor.ChipId,
                       .IssuerControlId, bm.CashComputer, .TicketNumber)
               End If

               .IsCapableLastUse = False
               ' Mask 53 does not take blocking-time, offset, position or use-counter fields, so
               ' those keep their defaults and IsCapableLastUse stays False.
               If bm.MaskNumber <> 53 Then
                   .BlockingTimeDay = bm.BTDay
                   .BlockingTimeHour = bm.BTHour
                   .BlockingTimeMinute = bm.BTMinute
                   .BlockingTimeMonth = bm.BTMonth
                   .CompanyOffset = bm.CompanyOffset
                   .Position = bm.Position
                   .UseCounter = bm.UseCounter
                   ' A last-use date is taken only when both blocking month and blocking day are
                   ' non-zero.
                   If (.BlockingTimeMonth <> 0) And (.BlockingTimeDay <> 0) Then
                       .LastUseDate = Data.LastUseDate
                       .IsCapableLastUse = True
                   Else
                       .IsCapableLastUse = False
                   End If
               End If

               ' This replaces the shorter InfoDetail set above. It has to happen before
               ' DecodeCommonSki370, because SetG7Link may append a ticket list to it.
               .InfoDetail = "Appl:" & .ApplicationID & " - R:" & .RightNumber & " - L:" & .LeftNumber & " - M:" & .MaskNumber & " - Gr:" & .Graduation & " - TT:" & .TimeType & " - TV:" & .TimeValue & " - V3:" & Data.OpenBitmapV3
           End With

           ' This runs before the reload check, which needs the ACSkiTicket that
           ' DecodeCommonSki370 finds or clears.
           DecodeCommonSki370(P)
           ' When the ticket lookup failed, m_IsReloadable is not assigned here.
           If (P.ACSkiTicket IsNot Nothing) Then
               Select Case (P.MaskNumber)
                   Case 14, 25, 51, 52, 54
                       ' Masks 14, 25, 51, 52 and 54 can be reloaded only if the permission is not
                       ' cancelled and the global configuration accepts the ticket. Every other
                       ' mask, 53 included, is not reloadable.
                       P.m_IsReloadable = Not P.IsCanceled AndAlso GGlobal.GGSDC.IsTicketReloadable(P.ACSkiTicket)
                   Case 53
                       P.m_IsReloadable = False
                   Case Else
                       P.m_IsReloadable = False
               End Select
           End If
       End Sub

       ''' <summary>
       ''' Load SSD370 data in permission
       ''' </summary>
       ''' <param name="P">permission to analyze</param>
       Private Sub DecodeCommonSki370(ByVal P As GPermissionSki370)
           ' FindTicketByLeftRightCode fills this ByRef domain together with the three ACSki
           ' references on the permission.
           Dim forcedDomain As GACSkiDomain = Nothing
           If Not GGlobal.GGSDC.FindTicketByLeftRightCode(P.IssuerControlId, P.LeftNumber, P.RightNumber,
                                                  P.ACSkiCustomerType, P.ACSkiValidity, P.ACSkiTicket,
                                                  forcedDomain) Then
               ' On failure the references are cleared and the SDInternalRef fields are not
               ' assigned here. The mask readers and FindReloadTickets test those refs for 0
               ' before using them.
               P.Label = FindMsg(ELabel.ELUnknownPermission)
               P.ACSkiValidity = Nothing
               P.ACSkiCustomerType = Nothing
               P.ACSkiTicket = Nothing
               Return
           End If

           'set internal reference number to history BD
           P.ACSkiTicket_SDInternalRef = P.ACSkiTicket.SDInternalRef
           ' These internal references are what the mask readers use later to find the credit
           ' records for the validity.
           P.ACSkiValidity_SDInternalRef = P.ACSkiValidity.SDInternalRef
           P.ACSkiCustomerType_SDInternalRef = P.ACSkiCustomerType.SDInternalRef

           'print Ski370 label (validity - customer type)
           P.Label = P.ACSkiCustomerType.SDLabel.Value & " " & P.ACSkiValidity.SDLabel.Value

           'print common data
           'set product label
           P.DomainLabel = forcedDomain.SDLabel & " (" & forcedDomain.SDDomainCode & ")"
           ' The domain label has the form "label (code)".
           P.DomainNumber = forcedDomain.SDDomainCode

           'get issuer company label
           Dim ACSkiDomain As GACSkiDomain = New GACSkiDomain()
           ' Without a domain for the issuer company, the issuer label and the whole link step are
           ' skipped.
           If Not ACSkiDomain.FindByCompanyID(P.IssuerControlId) Then
               Return
           End If
           ' The issuer label has the same "label (id)" form, with the issuer number inside the
           ' brackets.
           P.IssuerCompanyLabel = ACSkiDomain.SDLabel & " (" & P.IssuerControlId & ")"

           'get nominative G7 link (the customer type has been converted into customer)
           Dim GbNom As GBString = GSDControl.GACSkiPool.GetFlexibleCompanyCode(ACSkiDomain.SDDomainCode)
           ' A flexible company code for the issuer's domain becomes IssuerG7CompanyCode and
           ' always triggers the link lookup. Otherwise the lookup runs only when the forced
           ' domain has a non-zero company id.
           If (Not GbNom Is Nothing) Then
               P.IssuerG7CompanyCode = GbNom.Value

               'find G7 link local code
               SetG7Link(P, P.ACSkiCustomerType, P.ACSkiValidity)
               Return
           End If

           If (forcedDomain.SDCompanyID <> 0) Then
               'find G7 link local code
               SetG7Link(P, P.ACSkiCustomerType, P.ACSkiValidity)
           End If
       End Sub

       ''' <summary>
       ''' find G7 link
       ''' </summary>
       Friend Shared Sub SetG7Link(P As PermissionView, ACSkiCustomerType As GSDControl.GACSkiCustomerType, ACSkiValidity As GSDControl.GACSkiValidity)
           ' Both flags are reset first, because this shared method can be called on a permission
           ' that already holds link data. Nothing here sets the B2C flag back to True.
           P.IsKnownB2BCustomer = False
           P.IsKnownB2CCustomer = False
           Dim AnswerFind As GSDControl.GDeclaration.FindG7LinkAnswer =
               GGlobal.GGSDC.FindG7Link(ACSkiCustomerType.SDInternalRef, ACSkiValidity.SDInternalRef)

           ' When the lookup does not succeed, the permission keeps its ticket codes, price group
           ' and labels as they were.
           If AnswerFind.Success Then
               ' A single linked ticket fills TicketCode, TicketCompanyCode and TicketUsage. Any
               ' other count keeps the whole list in TicketCodes instead.
               If AnswerFind.Tickets.Count = 1 Then
                   Dim G7TicketCode As GBasic.GTicketCodeUsage = AnswerFind.Tickets(0)
                   Dim Ticket As New GData.GTicket()
                   ' The label is replaced only when the ticket exists in GD. It becomes code,
                   ' usage, a space and then the ticket label, for example "ABC3 Day pass".
                   If GGlobal.GD.FindTicketWithoutKey(New GBasic.GBString(G7TicketCode.CompanyCode), New GBasic.GBString(G7TicketCode.Code), G7TicketCode.Usage, Ticket) Then
                       P.TicketCode = G7TicketCode.Code
                       P.TicketCompanyCode = G7TicketCode.CompanyCode
                       P.TicketUsage = G7TicketCode.Usage
                       P.Label = P.TicketCode & P.TicketUsage.ToString() & " " & Ticket.Label.Value
                   End If
                   ' The price group and B2B fields are copied even when the ticket itself was not
                   ' found.
                   P.PriceGroupCode = AnswerFind.PriceGroupCode
                   P.PriceGroupCompanyCode = AnswerFind.PriceGroupCompanyCode
                   P.B2BCustomerCode = AnswerFind.B2BCode
                   P.B2BCustomerCompanyCode = AnswerFind.B2BCompanyCode
                   P.IsKnownB2BCustomer = (P.B2BCustomerCode <> "")
                   ' A company code already set from the flexible company code wins over the one
                   ' from the ticket.
                   If P.IssuerG7CompanyCode = "" Then
                       P.IssuerG7CompanyCode = P.TicketCompanyCode
                   End If
               Else
                   'several tickets in list => G7 link on professional
                   P.TicketCodes = AnswerFind.Tickets
                   If P.IssuerG7CompanyCode = "" Then
                       P.IssuerG7CompanyCode = AnswerFind.Tickets(0).CompanyCode
                   End If

                   ' Each code is followed by its usage and the entries are joined by commas.
                   ' Codes "A" usage 1 and "B" usage 2 append " [A1,B2]" to InfoDetail.
                   Dim LabelTicket As String = ""
                   For Each G7TicketCode As GBasic.GTicketCodeUsage In AnswerFind.Tickets
                       If LabelTicket <> "" Then
                           LabelTicket &= ","
                       End If
                       LabelTicket &= G7TicketCode.Code & G7TicketCode.Usage.ToString()
                   Next
                   P.InfoDetail &= " [" & LabelTicket & "]"
               End If
           End If
       End Sub

       ''' <summary>
       ''' Load data for Ski layer for Time Based Accounting
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiTime(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiTime
           ' Each mask reader follows the same order: build the typed permission, run the common
           ' decode, then copy the fields specific to its mask.
           Dim P As GPermissionSkiTime = New GPermissionSkiTime(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)

           With Data.bm50
               P.IssueTimeHour = .DTHour
               P.IssueTimeMinute = .DTMinute
           End With
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for Limited Calendar Ticket
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiLimited(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiLimited
           Dim P As GPermissionSkiLimited = New GPermissionSkiLimited(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)

           With Data.bm51
               P.FirstEntry = .FirstEntry
               P.RemainingDays = .RemainingDays
           End With
           ' A validity ref of 0 means DecodeCommonSki370 did not find the ticket, so the hours
           ' per day stay unset.
           If P.ACSkiValidity_SDInternalRef <> 0 Then
               Dim ACSkiNoConsTimeCredit As GACSkiNoConsTimeCredit = New GACSkiNoConsTimeCredit()
               If ACSkiNoConsTimeCredit.Find(P.ACSkiValidity_SDInternalRef) Then
                   P.SDHourByDay = ACSkiNoConsTimeCredit.SDHourByDay
               End If
           End If
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for Limited Points Ticket
       ''' Also GPermissionSkiLimited
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiPoint(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiPoint
           Dim P As GPermissionSkiPoint = New GPermissionSkiPoint(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)

           With Data.bm52
               P.RemainingPoints = .RemainingPoints
           End With
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for bookable Ticket
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiSections(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiSections
           Dim P As GPermissionSkiSections = New GPermissionSkiSections(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)

           ' The section counters always come from the card. The initial counters, ids and names
           ' are added only when a section credit exists for the validity.
           Dim bm As Coding.Ski.bm_mask53 = Data.bm53
           Dim ACSkiSectionCredit As GACSkiSectionCredit = Nothing
           If P.ACSkiValidity_SDInternalRef <> 0 Then
               ACSkiSectionCredit = New GACSkiSectionCredit()
               If Not ACSkiSectionCredit.Find(P.ACSkiValidity_SDInternalRef) Then
                   ACSkiSectionCredit = Nothing
               End If
           End If
           ' Sections 0 to 6 are filled, so both P.Sections and the credit arrays are indexed up
           ' to 6.
           For i As Integer = 0 To 6
               With P.Sections(i)
                   .Counter = bm.Sections(i)
                   If (ACSkiSectionCredit IsNot Nothing) Then
                       .InitialCounter = ACSkiSectionCredit.SDSection(i)
                       .SectionId = ACSkiSectionCredit.SDNumSection(i)
                       Dim ACSkiSection As New GACSkiSection()
                       ' A section id that is not found leaves SectionName unset, and the counters
                       ' remain.
                       If ACSkiSection.Find(.SectionId) Then
                           .SectionName = ACSkiSection.SDLabel.Value
                       End If
                   End If
               End With
           Next
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for time or point limited Ticket
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiAreaLimited(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiAreaLimited
           Dim P As GPermissionSkiAreaLimited = New GPermissionSkiAreaLimited(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)
           Dim bm As Coding.Ski.bm_mask54 = Data.bm54
           ' The raw area bytes are always kept, so the data can still be read when the area
           ' layout is unknown.
           P.RemainingDaysAndDebitNotes = bm.RawData
           Dim ACSkiMultiCredit As New GACSkiMultiCredit()
           ' The areas can be decoded only when the multi-credit record for the validity exists.
           ' Without it IsKnownAreas is False and P.Areas is not filled.
           If P.ACSkiValidity_SDInternalRef = 0 Then
               P.IsKnownAreas = False
           ElseIf ACSkiMultiCredit.Find(P.ACSkiValidity_SDInternalRef) = False Then
               P.IsKnownAreas = False
           Else
               P.BaseArea = ACSkiMultiCredit.SDNumZoneExtension
               Dim Zones(4) As Coding.Ski.sd_mask54_area
               For i As Integer = 0 To 4
                   ' A negative configured initial day count falls back to the maximum days. With
                   ' SDInitDays -1 and SDDays 5, InitialDays becomes 5.
                   Dim InitialDays As Integer = ACSkiMultiCredit.SDInitDays(i)
                   If (InitialDays < 0) Then
                       InitialDays = ACSkiMultiCredit.SDDays(i)
                   End If
                   Dim SkiPool As New GSDControl.GACSkiDomain()
                   With P.Areas(i)
                       .InitialDays = InitialDays
                       .Len = ACSkiMultiCredit.SDLen(i)
                       .Pool = CInt(ACSkiMultiCredit.SDPool(i))
                       .MaxDays = ACSkiMultiCredit.SDDays(i)
                       ' Pool 0 or less means no pool, and then PoolName stays unset.
                       If (.Pool > 0) AndAlso SkiPool.Find(CShort(.Pool)) Then
                           .PoolName = SkiPool.SDLabel
                       End If
                   End With
               Next
               For i As Integer = 0 To 4
                   ' The zone lengths steer how CodeMask54.Decode splits the raw data. A negative
                   ' configured length is therefore clamped to 0 before decoding.
                   Zones(i).Len = ACSkiMultiCredit.SDLen(i)
                   If Zones(i).Len < 0 Then Zones(i).Len = 0
               Next
               ' Decode fills Marker and Days for each of the five zones from RawData, using the
               ' lengths set just above.
               Coding.Ski.CodeMask54.Decode(Zones, bm.RawData)
               For i As Integer = 0 To 4
                   With P.Areas(i)
                       .Marker = Zones(i).Marker
                       .Days = Zones(i).Days
                   End With
               Next
               P.IsKnownAreas = True
           End If
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for free time Ticket
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiFreetime(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiFreetime
           Dim P As GPermissionSkiFreetime = New GPermissionSkiFreetime(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)

           With Data.bm25
               P.Account1 = .Account1
               P.Account2 = .Account2
               P.Account3 = .Account3
               P.FirstEntryToday = .FirstEntry
               P.HourAccountToday = .HourAccountToday
               P.IssueTimeHour = .DTHour
               P.IssueTimeMinute = .DTMinute
               P.LastDebitHour = .LastDebitHour
           End With
           Return P
       End Function

       ''' <summary>
       ''' Load data for Ski layer for hourly calendar Ticket
       ''' </summary>
       ''' <param name="Data">file system data to analyse</param>
       ''' <returns>analyzed data</returns>
       Private Function ReadPermissionSkiHour(ByVal Data As Coding.Ski.DecodeSki) As GPermissionSkiHour
           Dim P As GPermissionSkiHour = New GPermissionSkiHour(Data.Layer.DataCarrier)
           DecodeCommonDataSkiKC(P, Data)
           ' Mask 14 adds only the hour account to the common data.
           P.HourAccount = Data.bm14.HoursAccount
           Return P
       End Function


#Region "KeyCard"
       ''' <summary>
       ''' Block Data carrier
       ''' </summary>
       ''' <param name="CompanyCode">cash desk company key</param>
       ''' <param name="SerialNumber">keycard UID/serial number</param>
       ''' <param name="StartDate">start block date</param>
       ''' <param name="EndDate">end block end</param>
       ''' <param name="message">block reason message</param>
       ''' <returns>true = OK</returns>
       Function BlockDataCarrier(ByVal CompanyCode As String, ByVal SerialNumber As DataCarrierIdView,
                             ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal message As String) As Boolean
           ' A block record is built from the carrier's chip type and serial number together with
           ' the block period and the reason text.
           Dim Data As GSDControl.GACSkiBlockKeycard = New GSDControl.GACSkiBlockKeycard()
           With Data
               .SDBlockDate.Value = StartDate
               .SDEndDate.Value = EndDate
               .SDBlockLabel.Value = message
               .SDChid = CShort(SerialNumber.ChipType)
               .SDSerialNumber.Value = SerialNumber.SerialNumber
               Dim lastInRef As Integer
               Dim lastCode As Integer
               ' The last internal reference and code for this company and carrier are fetched and
               ' stored on the record before Block(True) is called.
               GGlobal.GGSD370.FindLastCodeBlockKeycard(New GBasic.GBString(CompanyCode), .SDChid, .SDSerialNumber, lastInRef, lastCode)
               .SDInternalRef = lastInRef
               .SDCurrentCode = lastCode
           End With
           Return Data.Block(True)
       End Function

       ''' <summary>
       ''' Indicates that data carrier is blocked ot unbloked
       ''' </summary>
       ''' <param name="SerialNumber">keycard UID/serial number</param>
       ''' <returns>info</returns>
       Function IsDataCarrierBlocked(ByVal SerialNumber As DataCarrierIdView) As Boolean
           ' The check uses only chip type and serial number, so it does not depend on a company.
           Dim Data As GSDControl.GACSkiBlockKeycard = New GSDControl.GACSkiBlockKeycard()
           With Data
               .SDChid = CShort(SerialNumber.ChipType)
               .SDSerialNumber.Value = SerialNumber.SerialNumber
           End With
           Return Data.IsKeycardBlocked()
       End Function

       ''' <summary>
       ''' unblock data carrier
       ''' </summary>
       ''' <param name="CompanyCode">cash desk company key</param>
       ''' <param name="SerialNumber">keycard UID/serial number</param>
       ''' <returns>true = OK</returns>
       Function UnBlockDataCarrier(ByVal CompanyCode As String, ByVal SerialNumber As DataCarrierIdView) As Boolean
           Dim Data As GSDControl.GACSkiBlockKeycard = New GSDControl.GACSkiBlockKeycard()
           Dim lastInRef As Integer = 0
           Dim lastCode As Integer = 0
           With Data
               .SDChid = CShort(SerialNumber.ChipType)
               .SDSerialNumber.Value = SerialNumber.SerialNumber
               ' Unblocking takes over only the last internal reference. SDCurrentCode stays as
               ' the new record sets it.
               GGlobal.GGSD370.FindLastCodeBlockKeycard(New GBasic.GBString(CompanyCode), .SDChid, .SDSerialNumber, lastInRef, lastCode)
               .SDInternalRef = lastInRef
           End With
           Return Data.Unblock(True)
       End Function

       Friend Function GetBlockingMessage(ByVal CompanyCode As String, ByVal SerialNumber As DataCarrierIdView) As String
           Dim data As New GSDControl.GACSkiBlockKeycard()
           ' The chip type and serial number identify the block. The result is an empty string
           ' when there is no block record.
           If GGlobal.GGSD370.FindBlockKeyCard(CShort(SerialNumber.ChipType), New GBasic.GBString(SerialNumber.SerialNumber), data) Then
               Return data.SDBlockLabel.Value
           End If
           Return String.Empty
       End Function
#End Region

       ''' <summary>
       ''' search permission 
       ''' </summary>
       ''' <returns>-1 = error, 0 = not found, else found record</returns>
       Public Function GetDTAPermissionID(ByVal CashDeskOfPermission As String, ByVal TicketItemId As String) As Long
           Dim sql As String
           Dim rst As GBasic.GMDBResultSet = Nothing
           Dim RowsCount As Integer = 0
           Dim CompanyId As Long

           ' A non-numeric value returns -1 before any query is run. The parsed number is matched
           ' against GLO.coid.
           If Not Long.TryParse(CashDeskOfPermission, CompanyId) Then
               Return -1
           End If

           ' Find record in bdd370 (xkv)
           sql = " SELECT WDL.rsrn"
           sql &= " FROM  XKV,WDL,GLO"
           sql &= " WHERE  XKV.lfnr = WDL.lfnr AND XKV.grnr = GLO.grnr AND GLO.coid = " & CompanyId.ToString(CultureInfo.InvariantCulture)
           ' Single quotes in the ticket item id are doubled so that the value stays inside the
           ' SQL string literal. For example, AB'C becomes 'AB''C'.
           sql &= " AND XKV.grnr=WDL.grnr AND XKV.vkid = '" & Replace(TicketItemId, "'", "''") & "'"

           ' Exactly one row returns its rsrn. No rows returns 0. Several rows or a failed query
           ' return -1.
           If GGlobal.GGSD370.ExecuteQueryWithResult(sql, rst, RowsCount) Then
               If RowsCount = 1 Then
                   Return CLng(rst.rdoColumns("rsrn").Value)
               ElseIf RowsCount = 0 Then
                   Return 0
               End If
           End If
           Return -1
       End Function


       ''' <summary>
       ''' Find reload Ticket for permission
       ''' </summary>
       ''' <param name="P">permission to reload</param>
       ''' <param name="CompanyCode">company code of buying the new permission</param>
       ''' <param name="CashDeskModelCode">cash desk used to buy the new permission</param>
       ''' <param name="Ticket">ticket sold</param>
       ''' <returns>tickets list</returns>
       Public Shared Function FindReloadTickets(ByVal P As GPermissionSkiKC, ByVal CompanyCode As String,
                                                ByVal CashDeskModelCode As String,
                                                ByVal Ticket As GData.GTicket,
                                                ByVal PriceGroup As GData.GPriceGroup,
                                                ByVal B2BCustomer As GData.GContractCustomer) As GBasic.GItemList
           ' Both references must have been set by DecodeCommonSki370, or there is nothing to
           ' match against.
           If (P.ACSkiTicket_SDInternalRef = 0) Or (P.ACSkiValidity_SDInternalRef = 0) Then Return Nothing
           Dim FreeTimeCall As Boolean
           ' The mask number is read directly as an ELawControl value. Four values lead to reload
           ' matching, the free-time value leads to free-time matching, and anything else ends the
           ' search.
           Dim LawControl As GSDControl.GDeclaration.ELawControl = CType(P.MaskNumber, GSDControl.GDeclaration.ELawControl)
           Select Case LawControl
               Case GSDControl.GDeclaration.ELawControl.HourlyCalendarTicket,
                    GSDControl.GDeclaration.ELawControl.LimitedDaysCalendar,
                    GSDControl.GDeclaration.ELawControl.LimitedPointsTicket,
                    GSDControl.GDeclaration.ELawControl.LimitedDaysTicket
                   FreeTimeCall = False

               Case GSDControl.GDeclaration.ELawControl.FreetimeControlLimited
                   FreeTimeCall = True

               Case Else
                   Return Nothing

           End Select

           ' The candidates are the reload tickets that the sold ticket allows for this price
           ' group and cash desk model.
           Dim ti As GItemList = Ticket.GetReloadTicketsSki370(PriceGroup, CashDeskModelCode)
           If (ti Is Nothing) Then Return Nothing

           Dim ACSkiTicketSource As GSDControl.GACSkiTicket = New GSDControl.GACSkiTicket()
           ' The source ticket gives the emitter domain used in the compatibility check.
           If Not GGlobal.GGSDC.FindTicket(P.ACSkiTicket_SDInternalRef, ACSkiTicketSource) Then
               Return Nothing
           End If

           ' The list is returned even when it ends up empty. Nothing is returned only on the
           ' early exits.
           Dim ListT As New GItemList(True, True)
           For Each it As GBasic.GItem In ti
               ' The customer code is empty when there is no B2B customer, and the control data
               ' lookup still receives it.
               Dim B2BCustomerCode As New GBasic.GBString()
               If B2BCustomer IsNot Nothing Then
                   B2BCustomerCode.Value = B2BCustomer.Code.Value
               End If
               Dim Destination As GSDControl.GFindControlDataSki370Answer = Nothing
               Dim AnswerFind As Boolean = GGlobal.GGSDC.FindControlDataFromG7(New GBasic.GBString(it.Suffix), New GBasic.GBString(it.Code), B2BCustomerCode, PriceGroup.Code, Nothing, Nothing, Destination)
               ' A candidate that has control data but a different law control from the permission
               ' is skipped in both modes.
               If AnswerFind AndAlso Not (Destination.ACSkiValidity.SDLawControl = LawControl) Then Continue For

               ' Outside free-time mode, a candidate must have control data. Its ticket must be of
               ' Reload type and reload-compatible with the source domain and the left and right
               ' numbers, and it must have a standard ticket code record.
               If AnswerFind And (Not FreeTimeCall) Then
                   'search the source ticket code for reload into the link to the destination ticket
                   If Destination.ACSkiTicket.GCodeType <> GSDControl.GDeclaration.EGCodeType.Reload OrElse
                       Not GGlobal.GGSDC.IsReloadCompatible(Destination.ACSkiTicket, Destination.ACSkiValidity, Destination.ACSkiCustomerType, ACSkiTicketSource.SDEmiterDomain, P.LeftNumber, P.RightNumber, False) Then
                       Continue For
                   End If
                   Dim TicketCodeStandardSource As New GSDControl.GACSkiTicketCodeStandard()
                   If Not TicketCodeStandardSource.Find(Destination.ACSkiTicket.SDInternalRef) Then Continue For
                   ' The original code is kept only when the standard record asks for it and
                   ' defines no end validity of its own.
                   Dim KeepOriginalCode As Boolean = TicketCodeStandardSource.KeepOriginalTicketCode.Value And (TicketCodeStandardSource.EndValidity = GSDControl.GACSkiTicketCodeStandard.EStandardEndValidity.None)
                   ' A carrier of chip type CBARCODEA can be reloaded only with a destination that
                   ' keeps the original ticket code.
                   If (P.DataCarrierId IsNot Nothing) AndAlso TypeOf P.DataCarrierId Is DataCarrierIdView AndAlso CType(P.DataCarrierId, DataCarrierIdView).ChipType = GDevice.GDeclaration.EChipType.CBARCODEA AndAlso Not KeepOriginalCode Then
                       Continue For
                   End If

               ElseIf FreeTimeCall Then
                   ' In free-time mode, a candidate with control data must be Freetime or
                   ' LimitedFreetime. A candidate without control data is accepted only if its
                   ' ticket has a linked free-time ticket in the price group.
                   If AnswerFind Then
                       If Not (Destination.ACSkiTicket.GCodeType = GSDControl.GDeclaration.EGCodeType.Freetime Or Destination.ACSkiTicket.GCodeType = GSDControl.GDeclaration.EGCodeType.LimitedFreetime) Then
                           Continue For
                       End If
                   Else                    'search the source ticket code for reload into the link to the destination ticket
                       Dim TicketCodeUsage As GBasic.GTicketCodeUsage = New GBasic.GTicketCodeUsage(it.Suffix, it.Code)
                       Dim TicketTarget As GData.GTicket = GData.GDataProxy.GetTicket(New GBasic.GCodeAndCompany(PriceGroup.CompanyCode.Value, PriceGroup.Code.Value),
                                                                                      TicketCodeUsage)
                       If (TicketTarget Is Nothing) OrElse Not CheckLinkTicketFreeTime(TicketTarget, TicketCodeUsage, PriceGroup, B2BCustomerCode) Then Continue For
                   End If
               Else
                   ' A candidate without control data outside free-time mode is dropped.
                   Continue For
               End If

               ListT.Add(it)
           Next
           Return ListT
       End Function

       ''' <summary>
       ''' Check if there is a free time ticket sold with the reference as target the ticket
       ''' </summary>
       Private Shared Function CheckLinkTicketFreeTime(ByVal Ticket As GData.GTicket, ByVal ticketCodeUsage As GBasic.GTicketCodeUsage, ByVal PriceGroup As GData.GPriceGroup, ByVal B2BCustomerCode As GBasic.GBString) As Boolean
           Dim TicketTarget As New GData.GTicket()
           Dim LinkTicketType As GData.GDeclaration.ELinkTicketType = Nothing
           Dim DeleteTicket As New GBasic.GBBoolean()
           Dim FixedTicketCode As New GBasic.GBBoolean()
           Dim DefaultUsage As New GBasic.GBBoolean()
           Dim OnFreeTime As New GBasic.GBBoolean()
           Dim Deposit As New GBasic.GBBoolean()
           Dim byUsage As Short

           ' The linked tickets of the price group are walked with FindFirst and FindNext until
           ' one of them maps to free-time control data. With no linked ticket at all, the result
           ' is False.
           If Not Ticket.FindFirstLinkTicketInPG(PriceGroup, TicketTarget, LinkTicketType, DeleteTicket, FixedTicketCode, DefaultUsage, byUsage, OnFreeTime, Deposit) Then Return False
           Do
               Dim usage As Integer
               ' With default usage, the requested usage is used if it fits the target's maximum,
               ' and otherwise the target's minimum is used. Usage 3 on a target with MaxUnit 2
               ' and MinUnit 1 gives 1.
               If DefaultUsage.Value Then
                   If ticketCodeUsage.Usage <= TicketTarget.MaxUnit Then
                       usage = ticketCodeUsage.Usage
                   Else
                       usage = TicketTarget.MinUnit
                   End If
               Else
                   usage = TicketTarget.MinUnit
               End If
               ' The code is the target code followed by the usage, so "SKI" with usage 3 becomes
               ' "SKI3".
               Dim TicketCodeTarget As String = String.Concat(TicketTarget.Code.Value, usage.ToString())

               Dim AnswerFind As GSDControl.GFindControlDataSki370Answer = Nothing
               ' The lookup uses the source ticket's company code and matches only Freetime or
               ' LimitedFreetime types.
               If GGlobal.GGSDC.FindControlDataFromG7(Ticket.CompanyCode, New GBasic.GBString(TicketCodeTarget), B2BCustomerCode, PriceGroup.Code, Nothing, Nothing, AnswerFind) AndAlso
                   (AnswerFind.ACSkiTicket.GCodeType = GSDControl.GDeclaration.EGCodeType.Freetime Or AnswerFind.ACSkiTicket.GCodeType = GSDControl.GDeclaration.EGCodeType.LimitedFreetime) Then
                   Return True
               End If
           Loop While Ticket.FindNextLinkTicketInPG(TicketTarget, LinkTicketType, DeleteTicket, FixedTicketCode, DefaultUsage, byUsage, OnFreeTime, Deposit)
           Return False
       End Function

   End Class
