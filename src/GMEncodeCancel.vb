' Writes and removes ski access permissions on an RF keycard that is held in memory as an
' RFDataCarrier, then saves the carrier through the injected IDataCarrierUpdater. EncodeKeycard
' can first clear old layers. It then looks up control data for each ticket code and sends the
' code to one of three encoders: the OCC encoder, the standard encoder (new layer, reload, refund
' or replace) or the extension encoder. CancelKeycard checks that each layer matches its ticket's
' control data, then marks the layer for deletion or subtracts extension days from it. The
' encoders only stage changes by creating, updating or marking layers, so nothing reaches the card
' until the single UpdateDataCarrier call at the end. Every failure returns before that call and
' leaves its reason in Request.Status. Existing layers are read through GMPermission and the
' GKDLibCS decoders, while new content is built in a CodeSki whose bm and mask parts are filled by
' the Create_bm_* helpers.
Imports GKDLibCS.Coding.Ski
Imports GBasic

''' <summary>
''' Fields are only assigned in the constructor and no method writes per-call state to them, so one
''' instance can handle successive encode and cancel calls on different carriers.
''' </summary>
Friend Class GMEncodeCancel

    ''' <summary>
    ''' Access-control object given to the constructor; MPermission is built from this same object.
    ''' </summary>
    Private m_AC As GAccessControlSki370

    ''' <summary>
    ''' Writes the staged carrier back; it is called once, at the very end of EncodeKeycard and of
    ''' CancelKeycard, after every ticket code has been processed.
    ''' </summary>
    Private _bll As GKDLibCS.IDataCarrierUpdater
    ''' <summary>
    ''' Decodes card layers into permission views (GPermissionSkiKC, GPermissionSkiAreaLimited).
    ''' CheckRefund, CheckExtension, the reload checks in DataEncode_Standard, DataEncode_Extension
    ''' and CancelExtension all use it.
    ''' </summary>
    Private MPermission As GMPermission


    Public Sub New(ByVal AccessControl As GAccessControlSki370, ByVal BLLDevice As GKDLibCS.IDataCarrierUpdater)
        m_AC = AccessControl
        _bll = BLLDevice
        MPermission = New GMPermission(AccessControl)
    End Sub

    ''' <summary>
    ''' Returns a response view whose first flag is overall success and whose second says the
    ''' carrier needs recycling. Every early failure returns (False, False) before
    ''' UpdateDataCarrier, so layers already marked or changed in memory are never written. isBatch
    ''' is passed down and decides whether a replacement is asked for or done automatically.
    ''' </summary>
    Public Function EncodeKeycard(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest, ByVal AutoRecycle As Boolean, ByVal DeleteExpiredLevels As Boolean, ByVal isBatch As Boolean) As GSDControl.EncodeKeycardResponseView

        ' Set from AutoRecycle or DeleteExpired before the loop. Inside the loop only a
        ' replacement made by the first successfully encoded code can add to it.
        Dim bNeedRecycle As Boolean = False
        ' Cleared after the first successful OCC, standard or extension code. A replacement caused
        ' by a later code therefore never sets the recycle flag.
        Dim bFirstCode As Boolean = True

        ' AutoRecycle takes precedence: every layer is marked for deletion whatever its content,
        ' and DeleteExpiredLevels is then ignored.
        If AutoRecycle Then
            bNeedRecycle = True
            For Each Layer As GKDLibCS.Layer In dc.Layers
                Layer.MarkLayerForDeletion()
            Next
        ElseIf DeleteExpiredLevels Then
            ' True only when the carrier had layers and every one of them was marked. Partly
            ' expired cards keep bNeedRecycle False.
            bNeedRecycle = DeleteExpired(dc, Request, isBatch)
        End If

        For Each Ticket As GDevice.GRTicketCode In Request.RTicketsCodes

            ' Blank codes are skipped without a status, and so are codes for which FindControlData
            ' returns False. A request made only of such codes still writes the possibly recycled
            ' carrier and reports success.
            If String.IsNullOrEmpty(Ticket.TicketCode) Then Continue For

            Dim controldata As GSDControl.GFindControlDataSki370Answer = Nothing

            If GGlobal.GGSDC.FindControlData(Request, Ticket.TicketCode, controldata) Then

                ' With the no-check secure mode, an insecure carrier is refused outright for every
                ' code, OCC included, before any law-control checks run.
                If GGlobal.GGSDC.CommonConfig.SecureMode = GSDControl.GDeclaration.SecureModeEnum.eSecureModeNoCheck And dc.Descriptor.IsSecure = False Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDNotSecureNoCheck
                    Return New GSDControl.EncodeKeycardResponseView(False, False)
                End If

                ' OCC codes skip the insecure-carrier policy and the identifier setup below.
                ' DataEncodeOcc fills the ticket's domain, UPID and serial itself from the OCC
                ' data it encodes.
                If controldata.ACSkiValidity.IsOcc Then
                    Dim dummy1 As Boolean = False
                    If DataEncodeOcc(dc, Request, Ticket, dummy1, controldata, isBatch) Then
                        bFirstCode = False
                    Else
                        Return New GSDControl.EncodeKeycardResponseView(False, False)
                    End If

                    Continue For
                End If

                ' The insecure-carrier policy applies to deposits and to every law control except
                ' eHTCompleteCredit (see IsLawControlValueRelated). Deny fails the request, Warn
                ' only sets a notification and continues encoding, and the linked mode keeps any
                ' notification already set.
                If dc.Descriptor.IsSecure = False And (Request.IsDeposit Or IsLawControlValueRelated(controldata.ACSkiValidity.SDLawControl)) Then

                    Select Case GGlobal.GGSDC.CommonConfig.SecureMode
                        Case GSDControl.GDeclaration.SecureModeEnum.eSecureModeDeny
                            If Request.IsDeposit Then
                                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiDeposit
                            Else
                                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDNotSecure
                            End If
                            Return New GSDControl.EncodeKeycardResponseView(False, False)
                        Case GSDControl.GDeclaration.SecureModeEnum.eSecureModeWarn
                            Request.NotifyNotSecure = GDevice.GDeclaration.NotifyNotSecureEnum.eWarnNotSecure
                        Case GSDControl.GDeclaration.SecureModeEnum.eSecureModeLinkedToGACM  '20170811
                            ' Only replaces eNoNotify, so a warning set by an earlier code in the
                            ' same request is not overwritten.
                            If Request.NotifyNotSecure = GDevice.GDeclaration.NotifyNotSecureEnum.eNoNotify Then Request.NotifyNotSecure = GDevice.GDeclaration.NotifyNotSecureEnum.eLinkToGACM
                    End Select

                End If

                ' Identifiers are assigned before encoding, and neither DataEncode_Standard nor
                ' DataEncode_Extension changes them. For company 12, cash desk 3 and control
                ' number 456 the UPID is 12_3_456.
                Ticket.DomainNumber = controldata.ACSkiCustomerType.SDDomainCode
                Ticket.PermissionUPID = controldata.ACSkiDomainEmit.SDCompanyID.ToString & "_" & Request.CashDeskCode.Value & "_" & Request.GetControlNumber().ToString
                ' The serial puts the chip ID first and joins the parts with hyphens. CByte
                ' requires the cash-desk code to fit in a byte, or the conversion raises an
                ' overflow exception.
                Ticket.PermissionSerialNumber = $"{dc.Descriptor.ChipId}-{controldata.ACSkiDomainEmit.SDCompanyID}-{CByte(Request.CashDeskCode.Value)}-{Request.GetControlNumber()}"
                Select Case controldata.ACSkiTicket.GCodeType
                    Case GSDControl.GDeclaration.EGCodeType.eSimple
                        Dim bReplaced As Boolean = False
                        ' bReplaced comes back True only when an existing, non-reloadable layer
                        ' was marked for deletion and re-encoded as a new one.
                        If Not DataEncode_Standard(dc, Request, Ticket, bReplaced, controldata, isBatch) Then
                            Return New GSDControl.EncodeKeycardResponseView(False, False)
                        Else ' ok
                            If bFirstCode Then
                                ' Only a replacement made by the first encoded code can request
                                ' recycling.
                                bNeedRecycle = bNeedRecycle Or bReplaced
                            End If
                        End If
                    Case GSDControl.GDeclaration.EGCodeType.eExtension
                        If Not DataEncode_Extension(dc, Request, Ticket, controldata, isBatch) Then
                            Return New GSDControl.EncodeKeycardResponseView(False, False)
                        End If
                    Case Else
                        ' Any code type other than simple or extension ends the whole request,
                        ' even if earlier codes were already staged.
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDUnknowControlData
                        Return New GSDControl.EncodeKeycardResponseView(False, False)
                End Select
                ' Reached only after a successful simple or extension encode.
                bFirstCode = False

            End If
        Next

        Try
            ' This single write commits all staged layer creations, updates and deletions. An
            ' exception is copied into the request by DevStatusAndInfo and the call reports
            ' failure.
            _bll.UpdateDataCarrier(dc)
        Catch ex As Exception
            GDevice.DevStatusAndInfo.UpdateRequestWithException(Request, ex)
            Return New GSDControl.EncodeKeycardResponseView(False, False)
        End Try

        Return New GSDControl.EncodeKeycardResponseView(True, bNeedRecycle)

    End Function

    ''' <summary>
    ''' Decides whether a law control falls under the insecure-carrier policy. Only
    ''' eHTCompleteCredit is exempt, and every other value, including ones added later to the enum,
    ''' returns True.
    ''' </summary>
    Private Function IsLawControlValueRelated(ByVal law As GSDControl.GDeclaration.ELawControl) As Boolean

        Select Case law
            Case GSDControl.GDeclaration.ELawControl.eHTCompleteCredit ' 50
                Return False
            Case Else
                Return True
        End Select

    End Function


    ''' <summary>
    ''' Builds an OCCData record from control data and request, encodes it with the club/workstation
    ''' key into a new layer, and on success overwrites the ticket identifiers from that record.
    ''' bReplace is reset to False and never set True here, so the caller's flag is only a
    ''' placeholder.
    ''' </summary>
    Private Function DataEncodeOcc(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest, ByVal Ticket As GDevice.GRTicketCode, ByRef bReplace As Boolean, ByVal controlData As GSDControl.GFindControlDataSki370Answer, ByVal isbatch As Boolean) As Boolean

        bReplace = False

        ' Rejects an end validity below the lower bound before any lookup is done.
        If Not CheckExpiryDate(Request, Ticket) Then
            Return False
        End If

        ' The emitting company ID is used as the club: it is the layer lookup key, the crypto-key
        ' lookup key and the fallback target region.
        Dim iClubId As Integer = controlData.EmitCompanyId

        Dim standard As New GSDControl.GACSkiTicketCodeStandard
        ' The ticket's standard record must exist for OCC codes too; a missing one fails with a
        ' not-configured status.
        If Not standard.Find(controlData.ACSkiTicket.SDInternalRef) Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Return False
        End If

        ' check not yet a layer
        '######################
        Dim existingLayer As GKDLibCS.RFLayer = dc.FindLayer(controlData.ACSkiValidity.ApplicationId, iClubId)
        ' OCC never reloads or replaces: a layer with the same application and club already on the
        ' card stops the encode.
        If Not existingLayer Is Nothing Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLayerAlreadyExists
            Return False
        End If

        ' map control data to GKDLibCS
        '#############################
        Dim occTicketType As GKDLibCS.Coding.Ski.OccTicketType
        Dim occDuration As Integer
        Dim occTotalDuration As Integer
        Dim occUnit As GKDLibCS.Coding.Ski.OccUnit
        Dim bDeposit As Boolean
        Dim occCashDesk As GSDControl.GOccCashDesk
        Dim workstation As Integer
        Dim key As String

        ' The deposit start mode is used only when both the request and the validity are marked as
        ' deposits.
        bDeposit = (Request.IsDeposit And controlData.ACSkiValidity.IsDeposit)

        ' Maps the law control onto OCC ticket type, unit, duration and remaining duration. Each
        ' branch first loads its credit record by the validity's internal reference and fails with
        ' a descriptive StatusText if that record is missing.
        Select Case controlData.ACSkiValidity.SDLawControl
            Case GSDControl.GDeclaration.ELawControl.eOccCompleteCredit '1
                Dim timeCredit As New GSDControl.GACSkiTimeCredit()
                If Not timeCredit.Find(controlData.ACSkiValidity.SDInternalRef) Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                    Request.StatusText = "OCC-CSkiTimeCredit not found. Law=" & controlData.ACSkiValidity.SDLawControl & _
                        " Ref=" & controlData.ACSkiValidity.SDInternalRef
                    Return False
                End If
                ' Complete credit is a time interval with no remaining-duration counter, so
                ' occTotalDuration stays 0.
                occTicketType = GKDLibCS.Coding.Ski.OccTicketType.TimeInterval
                occTotalDuration = 0
                ' Day-based credits use the DayOfWeek unit with the configured count as duration;
                ' other units go through CalculateDuration with no unit.
                If timeCredit.SDRefUnit = GSDControl.GDeclaration.ESDRefUnit.eRuDay Then
                    occUnit = GKDLibCS.Coding.Ski.OccUnit.DayOfWeek
                    occDuration = timeCredit.SDNumberOfUnit
                Else
                    occUnit = GKDLibCS.Coding.Ski.OccUnit.None
                    occDuration = Me.CalculateDuration(timeCredit.SDRefUnit, timeCredit.SDNumberOfUnit)
                End If
            Case GSDControl.GDeclaration.ELawControl.eOccNoConsTimeCredit '6
                Dim noCons As New GSDControl.GACSkiNoConsTimeCredit
                If Not noCons.Find(controlData.ACSkiValidity.SDInternalRef) Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                    Request.StatusText = "OCC-CSkiNoConsTimeCredit not found. Law=" & controlData.ACSkiValidity.SDLawControl & _
                        " Ref=" & controlData.ACSkiValidity.SDInternalRef
                    Return False
                End If
                occTicketType = GKDLibCS.Coding.Ski.OccTicketType.Limited
                occUnit = GKDLibCS.Coding.Ski.OccUnit.None
                ' Duration comes from the total number of units, while the remaining counter comes
                ' from the ticket or from the configured per-use units.
                occDuration = Me.CalculateDuration(noCons.SDRefUnit, noCons.SDTotalNumberOfUnit)
                ' A positive ticket unit count overrides the configured one; zero or negative
                ' falls back to the configuration.
                If Ticket.NumberOfUnit > 0 Then
                    occTotalDuration = Ticket.NumberOfUnit
                Else
                    occTotalDuration = noCons.SDNumberOfUnit
                End If
            Case GSDControl.GDeclaration.ELawControl.eOccSkiPointCredit '3
                Dim pointCredit As New GSDControl.GACSkiPointCredit
                If Not pointCredit.Find(controlData.ACSkiValidity.SDInternalRef) Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                    Request.StatusText = "OCC-SkiPointCredit not found. Law=" & controlData.ACSkiValidity.SDLawControl & _
                        " Ref=" & controlData.ACSkiValidity.SDInternalRef
                    Return False
                End If
                occTicketType = GKDLibCS.Coding.Ski.OccTicketType.Limited
                bDeposit = False ' for consistency and because not secure
                occUnit = GKDLibCS.Coding.Ski.OccUnit.Point
                ' For example, a ticket with 0 units and a credit of 100 points gives duration 100
                ' and remaining 100, while a ticket with 40 units gives 40 and 40.
                If Ticket.NumberOfUnit > 0 Then
                    occDuration = Ticket.NumberOfUnit
                Else
                    occDuration = pointCredit.SDNumberOfPoint
                End If
                occTotalDuration = occDuration
            Case Else
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                Request.StatusText = "OCC-Invalid SDLawControl. Law=" & controlData.ACSkiValidity.SDLawControl
                Return False
        End Select

        ' The OCC workstation comes from the cash desk found by company and cash-desk code; an
        ' unknown desk fails the encode.
        occCashDesk = GSDControl.GOccCashDesk.FindByG7Code(Request.CompanyCode.Value, Request.CashDeskCode.Value)
        If occCashDesk Is Nothing Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDUnknownCashDesk
            Return False
        End If
        workstation = occCashDesk.WorkstationId


        ' The encoding key is looked up per club and workstation for the ski key type; an empty
        ' result counts as missing.
        key = GSDControl.GOccKey.GetKeyValue(iClubId, workstation, GSDControl.OccKeyType.Ski)
        If String.IsNullOrEmpty(key) Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDCryptoKeyNotFound
            Return False
        End If

        ' These nullable settings are checked before the CInt conversions below, which would
        ' otherwise fail on Nothing.
        If controlData.ACSkiDomainTicket.UsageDomain Is Nothing Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Request.StatusText = "OCC-Pool.UsageDomain not set. Pool=" & controlData.ACSkiDomainTicket.SDDomainCode
            Return False
        End If
        If controlData.ACSkiCustomerType.UserType Is Nothing Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Request.StatusText = "OCC-controlData.ACSkiCustomerType.UserType not set. Ref=" & controlData.ACSkiCustomerType.SDInternalRef
            Return False
        End If
        Dim ticketId As Integer
        ' Deposit encodes use the depot ticket ID and all other encodes use the normal ticket ID.
        ' CancelKeycard later picks the same field from the stored start mode.
        If bDeposit Then
            If controlData.ACSkiTicket.DepotTicketId Is Nothing Then
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                Request.StatusText = "OCC-Ticket.DepotTicketId not set. Ref=" & controlData.ACSkiTicket.SDInternalRef
                Return False
            End If
            ticketId = CInt(controlData.ACSkiTicket.DepotTicketId)
        Else
            If controlData.ACSkiTicket.TicketId Is Nothing Then
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                Request.StatusText = "OCC-Ticket.TicketId not set. Ref=" & controlData.ACSkiTicket.SDInternalRef
                Return False
            End If
            ticketId = CInt(controlData.ACSkiTicket.TicketId)
        End If


        ' Set date code 
        ' ##############
        Dim occData As New GKDLibCS.Coding.Ski.OCCData
        With occData
            .IssuerRegion = GGlobal.GGSDC.CommonConfig.RegionId
            .UsageDomain = CInt(controlData.ACSkiDomainTicket.UsageDomain)
            .SubDomain = 0
            .Workstation = workstation
            ' Serial = control number + 1,000,000 × season number. For example, control 4711 in
            ' season 3 gives 3004711. CUInt raises an exception if the sum is negative or too
            ' large for an unsigned integer.
            .SerialNumberEx2 = CUInt(Request.GetControlNumber + 1000000 * GGlobal.GGSDC.CommonConfig.GetSeasonUniqueNumber)
            ' Both validity dates must have values; only their date parts are stored.
            .StartDate = Request.StartValidityDate.Value.Date
            .ExpiryDate = Request.StopValidityDate.Value.Date
            ' Issue time is taken from the local clock.
            .DateTimeIssued = Date.Now
            .CurrencyCode = "EUR"
            .Price = 0
            .TicketId = ticketId
            ' A missing restriction ID is encoded as 0.
            If controlData.ACSkiTicket.RestrictionId Is Nothing Then
                .Restrictions = 0
            Else
                .Restrictions = CInt(controlData.ACSkiTicket.RestrictionId)
            End If
            .UserType = CInt(controlData.ACSkiCustomerType.UserType)
            .UserIdRegion = 0
            .UserIdWorkstation = 0
            .UserId = 0

            ' Without a configured region the club ID is used as the target region.
            If controlData.ACSkiDomainTicket.RegionId Is Nothing Then
                .TargetRegion = iClubId
            Else
                .TargetRegion = CInt(controlData.ACSkiDomainTicket.RegionId)
            End If
            .TicketType = occTicketType
            .Unit = occUnit
            .Duration = occDuration

            ' A time of day is kept only for DayOfWeek units; every other unit starts at midnight.
            If occUnit = OccUnit.DayOfWeek Then
                .StartTime = Request.StartValidityDate.Value.TimeOfDay
            Else
                .StartTime = TimeSpan.Zero
            End If

            ' The start mode records whether this is a deposit, which also decides the ticket ID
            ' CancelKeycard compares against.
            If bDeposit Then
                .StartMode = OccStartMode.ContinueDepot
            Else
                .StartMode = OccStartMode.New
            End If
            ' The permission is written unused: not initialised, no first entry, day 0, and the
            ' remaining counter from the mapping above (0 for complete credit).
            .Initialized = False
            .TicketState = OccTicketState.ValidityEnd
            .FirstEntry = Nothing
            .CurrentDay = 0
            .RemainingDuration = occTotalDuration
        End With

        Try
            ' Any exception from the coder is reported as a missing crypto key, with the exception
            ' message kept in StatusText.
            GKDLibCS.Coding.Ski.CodeOcc.Code(dc, occData, key)
        Catch ex As Exception
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDCryptoKeyNotFound
            Request.StatusText = ex.Message
            Return False
        End Try

        ' OCC identifiers come from region, workstation and serial. Region 5, workstation 12 and
        ' serial 3004711 give 5_12_3004711 and 5-12-3004711.
        Ticket.DomainNumber = controlData.ACSkiCustomerType.SDDomainCode
        Ticket.PermissionUPID = occData.IssuerRegion & "_" & occData.Workstation & "_" & occData.SerialNumberEx2
        Ticket.PermissionSerialNumber = $"{occData.IssuerRegion}-{occData.Workstation}-{occData.SerialNumberEx2}"
        Return True

    End Function


    ''' <summary>
    ''' Converts a credit unit into the OCC duration value. Weeks pass the count through, months and
    ''' years both give 365 per unit (2 months gives 730), and any other unit gives 1.
    ''' </summary>
    Private Function CalculateDuration(ByVal SDRefUnit As GSDControl.GDeclaration.ESDRefUnit, ByVal SDNumberOfUnit As Integer) As Integer

        Select Case SDRefUnit
            Case GSDControl.GDeclaration.ESDRefUnit.eRuWeek '3
                Return SDNumberOfUnit
            Case GSDControl.GDeclaration.ESDRefUnit.eRuMonth, GSDControl.GDeclaration.ESDRefUnit.eRuYear '4, 5
                Return 365 * SDNumberOfUnit ' leap years are ignored
            Case Else
                Return 1
        End Select
    End Function

    '20180410
    Private Function DeleteExpired(ByVal dc As GKDLibCS.RFDataCarrier, ByVal request As GDevice.GRequest, ByVal isbatch As Boolean) As Boolean

        ' Layers are judged against today, except in batch runs for a request starting tomorrow or
        ' later, where they are judged against tomorrow. A card prepared in advance then drops
        ' layers that will already have expired when it is used.
        Dim ActionDay = Today

        If (isbatch = True) And request.StartValidityDate.Value >= Today.AddDays(1) Then
            ActionDay = Today.AddDays(1)
        End If

        ' c counts marked layers and n is the total, so the result can tell whether the whole card
        ' was cleared.
        Dim c As Integer = 0
        Dim n As Integer = dc.Layers.Length
        For Each L As GKDLibCS.RFLayer In dc.Layers
            Dim AppNumber As Integer = L.ApplicationNumber
            Dim bMark As Boolean = False
            ' Ski application layers are decoded, with the OCC key finder, and marked only if the
            ' decoder allows deletion of an expired level at ActionDay.
            If GKDLibCS.KDHelper.IsApplicationSki(AppNumber) Then
                Dim bm As GKDLibCS.Coding.Ski.DecodeBase = GKDLibCS.Coding.Ski.DecodeBase.Decode(L, GSDControl.GOccKeyFinder.MyInstance)
                If bm.IsExpiredLevelThatCanBeDeleted(ActionDay) Then
                    bMark = True
                End If
            ElseIf AppNumber = 52 Then ' always mark ov layers
                bMark = True
            End If
            If bMark Then
                ' The flag is set before the deletion mark so the layer records that it was
                ' removed as expired.
                L.ExpiredLayerMarkedForDeletion = True ' 20180410
                L.MarkLayerForDeletion()
                c += 1
            End If
        Next
        ' True only for a non-empty carrier whose layers were all marked: 3 of 3 gives True, 2 of
        ' 3 gives False, and an empty carrier gives False.
        Return (n > 0) And (n = c)

    End Function

    ''' <summary>
    ''' Looks for an existing KC ski layer that a negative-unit (refund) code can be applied to. The
    ''' layer must have the same mask number, the validity's domain code, and, where the standard
    ''' asks for it, the same customer category and validity code. The first match is returned, or
    ''' Nothing.
    ''' </summary>
    Private Function CheckRefund(ByVal dc As GKDLibCS.RFDataCarrier, ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiValidity As GSDControl.GACSkiValidity, ByVal ACSkiTicketCodeStandard As GSDControl.GACSkiTicketCodeStandard) As GKDLibCS.RFLayer
        'Pool / CustomerCategory / Validity

        For Each L As GKDLibCS.RFLayer In dc.FindSkiLayers
            ' Layers that do not decode to a GPermissionSkiKC are ignored.
            Dim bm As GPermissionSkiKC = TryCast(MPermission.DecodeLayer(L), GPermissionSkiKC)
            If bm Is Nothing Then Continue For
            If ACSkiTicketCodeStandard.CheckCustomerCategory.Value And code.bm.RightNumber <> bm.RightNumber Then Continue For ' Check the Category could be NO for some types of Pricing
            If ACSkiTicketCodeStandard.CheckValidity.Value And code.bm.LeftNumber <> bm.LeftNumber Then Continue For  ' Check the Validity could be NO for some types of Pricing
            If bm.MaskNumber = code.bm.MaskNumber And bm.DomainNumber = ACSkiValidity.SDDomainCode Then Return L
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Looks for an area-limited layer that already holds every pool named by the multi-credit. The
    ''' layer is returned even though the application and company lookup found no layer.
    ''' </summary>
    Private Function CheckExtension(ByVal dc As GKDLibCS.RFDataCarrier, ByVal encodeMC As GSDControl.GACSkiMultiCredit) As GKDLibCS.RFLayer

        For Each L As GKDLibCS.RFLayer In dc.FindSkiLayers
            Dim bm As GPermissionSkiAreaLimited = TryCast(MPermission.DecodeLayer(L), GPermissionSkiAreaLimited)
            If bm Is Nothing Then Continue For
            If Not bm.IsKnownAreas Then Continue For
            Dim c As Integer
            Dim cFound As Integer
            c = 0 : cFound = 0
            ' c counts the non-zero pools in the five credit slots, and cFound counts those that
            ' appear in any of the layer's five areas.
            For i As Integer = 0 To 4
                If encodeMC.SDPool(i) <> 0 Then
                    c += 1
                    For j As Integer = 0 To 4
                        If encodeMC.SDPool(i) = bm.Areas(j).Pool Then
                            cFound += 1
                            Exit For
                        End If
                    Next
                End If
            Next
            ' With credit pools {7, 9, 0, 0, 0} and layer areas containing 9 and 7, c = cFound = 2
            ' and the layer matches; if 9 is missing, cFound is 1 and the layer is skipped. A
            ' credit with no pools never matches.
            If c > 0 And c = cFound Then Return L
        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Finishes a code prepared by DataEncode_Standard as a brand-new layer. Allowed only for
    ''' standard records of the initial code type.
    ''' </summary>
    Private Function DataEncode_Simple(ByVal rq As GDevice.GRequest, ByVal dc As GKDLibCS.RFDataCarrier, ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal Ticket As GDevice.GRTicketCode, ByVal controlData As GSDControl.GFindControlDataSki370Answer, ByVal ACSkiTicketCodeStandard As GSDControl.GACSkiTicketCodeStandard) As Boolean

        If Not ACSkiTicketCodeStandard.IsCodeTypeInitial Then
            rq.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidCodeType
            Return False
        End If

        ' Deposits expire at the configured season end date with the deposit flag; everything else
        ' needs a valid end validity and expires on the ticket's end date.
        If rq.IsDeposit And controlData.ACSkiValidity.IsDeposit Then
            code.SetExpirationDate(GGlobal.GD.GDConfig.EndDate.Value, True)
        Else

            If Not CheckExpiryDate(rq, Ticket) Then
                Return False
            End If

#Region "verifica date"

            code.SetExpirationDate(Ticket.EndValidity, False)
#End Region

        End If
        ' For counted masks a non-zero ticket unit count replaces the configured starting count,
        ' and the result must lie in the mask's range. A refund with no matching layer ends here:
        ' for example, a day ticket with -2 units gives RemainingDays -2 and fails with an invalid
        ' value.
        Select Case controlData.ACSkiValidity.SDLawControl
            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketHourNumberAndPeriod '14
                If Ticket.NumberOfUnit <> 0 Then
                    code.bm14.HoursAccount = Ticket.NumberOfUnit
                End If
                If code.bm14.HoursAccount < 0 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If code.bm14.HoursAccount > 2046 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiHoursExceed
                    Return False
                End If
            Case GSDControl.GDeclaration.ELawControl.eSkiTicketDayType '51
                If Ticket.NumberOfUnit <> 0 Then
                    code.bm51.RemainingDays = Ticket.NumberOfUnit
                End If
                If code.bm51.RemainingDays < 0 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If code.bm51.RemainingDays > 63 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiDaysExceed
                    Return False
                End If
            Case GSDControl.GDeclaration.ELawControl.eSkiTicketPointsType '52
                If Ticket.NumberOfUnit <> 0 Then
                    code.bm52.RemainingPoints = Ticket.NumberOfUnit
                End If
                If code.bm52.RemainingPoints < 0 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If code.bm52.RemainingPoints > 65535 Then
                    rq.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiPointsExceed
                    Return False
                End If
            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay ' 54
                ' The multi-day areas live in mm54, so they are copied into the raw mask data
                ' before the layer is built.
                code.UpdateMask54RawData()

            ' These law controls need no adjustment beyond what the Create_bm_mask helpers already
            ' set.
            Case GSDControl.GDeclaration.ELawControl.eHTCompleteCredit, GSDControl.GDeclaration.ELawControl.eHTNoConsTimeCredit

            Case GSDControl.GDeclaration.ELawControl.eHTSkiTimeCredit

        End Select
        ' Adds the new layer under the control data's application and emitting company; nothing is
        ' written to the card until EncodeKeycard calls the updater.
        code.MakeNewLayer(dc, controlData.ApplicationId, controlData.EmitCompanyId, False, GSDControl.GCConfig.OpenBitmapsV3)
        Return True
    End Function

    ''' <summary>
    ''' Chooses between a new layer, reloading an existing one, applying a refund and replacing a
    ''' layer. bReplace is set True only when a non-reloadable layer is marked for deletion and
    ''' encoded again; EncodeKeycard uses it for the recycle flag.
    ''' </summary>
    Private Function DataEncode_Standard(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest, ByVal Ticket As GDevice.GRTicketCode, ByRef bReplace As Boolean, ByVal controlData As GSDControl.GFindControlDataSki370Answer, ByVal bBatch As Boolean) As Boolean

        bReplace = False

#Region "dati piano base"

        ' get standard data 
        Dim ACSkiTicketCodeStandard As New GSDControl.GACSkiTicketCodeStandard
        With ACSkiTicketCodeStandard
            ' The standard record found here decides code type, category/validity checks, whether
            ' the original ticket code is kept, delete-if-empty and how end validity is set.
            If Not .Find(controlData.ACSkiTicket.SDInternalRef) Then
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
                Return False
            End If
        End With

        ' Access-control law codes cannot be encoded this way and are reported as not configured.
        If controlData.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiPTicketAccessControl Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Return False
        End If

        ' code -> result
        Dim encode_code As New GKDLibCS.Coding.Ski.CodeSki

        ' create  bm
        '=========
        Create_bm_skidata(encode_code, Request, controlData.ACSkiCustomerType, controlData.ACSkiValidity)
        ' One credit object exists per law-control kind; only the one matching the validity's law
        ' control is loaded and used.
        Dim encodeHC As New GSDControl.GACSkiHourCredit
        Dim encodeTC As New GSDControl.GACSkiTimeCredit
        Dim encodeNCS As New GSDControl.GACSkiNoConsTimeCredit
        Dim encodePC As New GSDControl.GACSkiPointCredit
        Dim encodeMC As New GSDControl.GACSkiMultiCredit
        Dim encodeSEC As New GSDControl.GACSkiSectionCredit
        Dim encodeFT As New GSDControl.GACSkiFreetimeCredit

#End Region

#Region "cartelle"

        Dim ok As Boolean = False

        ' Each branch loads its credit record and fills the mask-specific part of encode_code. A
        ' law control with no branch leaves ok False and is reported below as not configured.
        Select Case controlData.ACSkiValidity.SDLawControl
            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketHourNumberAndPeriod '14
                ok = encodeHC.Find(controlData.ACSkiValidity.SDInternalRef)
                ' create bm_mask14
                Create_bm_mask14(encode_code, encodeHC, controlData.ACSkiValidity)

            Case GSDControl.GDeclaration.ELawControl.FreetimeControlLimited '25
                ok = encodeFT.Find(controlData.ACSkiValidity.SDInternalRef)
                Create_bm_mask25(encode_code, encodeFT, controlData.ACSkiValidity, controlData.ACSkiTicket)

            Case GSDControl.GDeclaration.ELawControl.eHTCompleteCredit ' 50

                ok = encodeTC.Find(controlData.ACSkiValidity.SDInternalRef)

                ' create bm_mask50
                Create_bm_mask50(encode_code, encodeTC, controlData.ACSkiValidity)

            Case GSDControl.GDeclaration.ELawControl.eHTNoConsTimeCredit '51

                ok = encodeNCS.Find(controlData.ACSkiValidity.SDInternalRef)

                ' create bm_mask51
                Create_bm_mask51(encode_code, encodeNCS, controlData.ACSkiValidity)

            Case GSDControl.GDeclaration.ELawControl.eHTSkiPointCredit '52
                ok = encodePC.Find(controlData.ACSkiValidity.SDInternalRef)
                ' create bm_mask52
                Create_bm_mask52(encode_code, encodePC, controlData.ACSkiValidity)

            Case GSDControl.GDeclaration.ELawControl.eHTSkiTimeCredit '53
                ok = encodeSEC.Find(controlData.ACSkiValidity.SDInternalRef)
                ' create bm_mask53
                Create_bm_mask53(encode_code, encodeSEC, controlData.ACSkiValidity)

            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay '54
                ok = encodeMC.Find(controlData.ACSkiValidity.SDInternalRef)
                Create_bm_mask54(encode_code, encodeMC, controlData.ACSkiValidity)
        End Select

        If Not ok Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Request.StatusText = "controlData.ACSkiValidity:" & controlData.ACSkiValidity.SDInternalRef
            Return False
        End If


#End Region


        '----- bm ok -------
        '-------------------

        Dim l As GKDLibCS.RFLayer = dc.FindLayer(controlData.ApplicationId, controlData.EmitCompanyId)


        ' NEW ticket requested -> layer not found, maybe we can update existing keycard (refund or extension)
        If l Is Nothing Then
            ' NO Layer found - check extension or refund case
            If controlData.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay Then
                ' No layer under this application and company: a multi-day code may still extend
                ' an area-limited layer that covers its pools, and a negative day or point count
                ' may refund a matching layer.
                l = CheckExtension(dc, encodeMC)
            ElseIf Ticket.NumberOfUnit < 0 And (controlData.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiTicketDayType Or controlData.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiTicketPointsType) Then
                l = CheckRefund(dc, encode_code, controlData.ACSkiValidity, ACSkiTicketCodeStandard)
            End If
        End If

        ' if l Is Nothing -> New ticket with no 'merging' - even for predefined pricing categories
        ' 20180406 esegue direttamente codifica - no check permessi
        If l Is Nothing Then
            ' Still no layer means a plain new encode. No permission checks are made here.
            Return DataEncode_Simple(Request, dc, encode_code, Ticket, controlData, ACSkiTicketCodeStandard)
        End If

        ' update existing ticket
        Dim CheckPermission As GPermissionSkiKC = TryCast(MPermission.DecodeLayer(l), GPermissionSkiKC)
        ' Reload is allowed only when the layer decodes to a found KC permission that is
        ' reloadable, has the same mask number and a standard of the expand type, and passes the
        ' category/validity checks. Multi-day reloads also need an area-limited permission with
        ' known areas.
        Dim bCheckPermissionOK As Boolean = True


        If CheckPermission Is Nothing OrElse CheckPermission.StatusCode <> GSDControl.PermissionView.StatusCodeEnum.Found Then
            bCheckPermissionOK = False

        Else

            ' reload possible?
            If Not CheckPermission.m_IsReloadable Then
                bCheckPermissionOK = False
            End If
            ' same mask number (for example SkiProductReloadable get overwritten by a SkiPtickethourAndNumb)
            If encode_code.bm.MaskNumber <> CheckPermission.MaskNumber Then
                bCheckPermissionOK = False
            End If
            ' reload Mask value allowed (actually allowed only >= 51, for most purposes should be 54 only)
            If Not ACSkiTicketCodeStandard.IsCodeTypeExpand Then
                bCheckPermissionOK = False ' 20170207
            End If
            ' no change to holder type if CheckCustomerCategory = Yes
            If ACSkiTicketCodeStandard.CheckCustomerCategory.Value And encode_code.bm.RightNumber <> CheckPermission.RightNumber Then bCheckPermissionOK = False
            ' no change to validity if CheckValidity = Yes
            If ACSkiTicketCodeStandard.CheckValidity.Value And encode_code.bm.LeftNumber <> CheckPermission.LeftNumber Then bCheckPermissionOK = False

            ' check reload possible for extension <54>
            If controlData.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay Then
                Dim ckma As GPermissionSkiAreaLimited = TryCast(CheckPermission, GPermissionSkiAreaLimited)
                If ckma Is Nothing OrElse Not ckma.IsKnownAreas Then
                    bCheckPermissionOK = False
                End If
            End If
        End If

        ' reload not possible, NEW Ticket, same or other pricing category
        '==================================================================
        If bCheckPermissionOK = False Then

            ' A layer whose pending action is DoNothing cannot be replaced and stops the encode
            ' with an inconsistency message.
            If l.LayerAction = GKDLibCS.LayerActionEnum.DoNothing Then ' 20180724 Extension case post-update action = do nothing
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLayerAlreadyExists
                Request.StatusText = "Inconsistent Product/Additional Product (same pool) - Check Ticketing Inventory"
                Return False
            End If

            ' Batch runs always replace. Interactive runs use the result of frmDisp.AskReplace.
            If bBatch Then
                bReplace = True
            Else
                bReplace = frmDisp.AskReplace(dc)
            End If

            If bReplace Then
                ' The old layer is only marked for deletion; the replacement is built as a new
                ' layer by DataEncode_Simple.
                l.MarkLayerForDeletion()
                Return DataEncode_Simple(Request, dc, encode_code, Ticket, controlData, ACSkiTicketCodeStandard)
            End If
            ' Declining the replacement fails the whole request with a cancelled-by-user status.
            Request.Status = GDevice.GDeclaration.ERequestStatus.eGKDOperationCanceledByUser
            Return False

        End If

        ' recode existing code from card layer
        Dim code As New GKDLibCS.Coding.Ski.DecodeSki(l)

        ' copy ticket infos from existing layer
        encode_code.CopyFromExistingLayer(code.bm, ACSkiTicketCodeStandard.KeepOriginalTicketCode.Value)


        ' recode and update existing code with new value
        '===============================================
        Select Case controlData.ACSkiValidity.SDLawControl
            ' For counted masks the new value is the existing count plus either the configured
            ' amount (ticket units 0) or the ticket's signed units. For example, 10 existing days
            ' with ticket -3 gives 7; with ticket -10 it gives 0.
            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketHourNumberAndPeriod '14
                If Ticket.NumberOfUnit = 0 Then
                    encode_code.bm14.HoursAccount += code.bm14.HoursAccount
                Else
                    encode_code.bm14.HoursAccount = code.bm14.HoursAccount + Ticket.NumberOfUnit
                End If
                If encode_code.bm14.HoursAccount < 0 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If encode_code.bm14.HoursAccount > 2046 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiHoursExceed
                    Return False
                End If
                ' Hours and points layers are deleted at zero only when the standard's
                ' DeleteIfEmpty is set. Returning True skips the expiration update, but
                ' EncodeKeycard still writes the deletion.
                If encode_code.bm14.HoursAccount = 0 AndAlso ACSkiTicketCodeStandard.DeleteIfEmpty.Value = True Then
                    l.MarkLayerForDeletion()
                    Return True
                End If

            Case GSDControl.GDeclaration.ELawControl.eSkiTicketDayType '51
                If Ticket.NumberOfUnit = 0 Then
                    encode_code.bm51.RemainingDays += code.bm51.RemainingDays
                Else
                    encode_code.bm51.RemainingDays = code.bm51.RemainingDays + Ticket.NumberOfUnit
                End If
                If encode_code.bm51.RemainingDays < 0 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If encode_code.bm51.RemainingDays > 63 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiDaysExceed
                    Return False
                End If
                ' Day layers that reach zero are always deleted, whatever DeleteIfEmpty says.
                If encode_code.bm51.RemainingDays = 0 Then
                    l.MarkLayerForDeletion()
                    Return True
                End If
                ' The first-entry date of the existing day layer is kept across the reload.
                encode_code.bm51.FirstEntry = code.bm51.FirstEntry
            Case GSDControl.GDeclaration.ELawControl.eSkiTicketPointsType '52
                If Ticket.NumberOfUnit = 0 Then
                    encode_code.bm52.RemainingPoints += code.bm52.RemainingPoints
                Else
                    encode_code.bm52.RemainingPoints = code.bm52.RemainingPoints + Ticket.NumberOfUnit
                End If
                If encode_code.bm52.RemainingPoints < 0 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                    Return False
                End If
                If encode_code.bm52.RemainingPoints > 65535 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiPointsExceed
                    Return False
                End If
                If encode_code.bm52.RemainingPoints = 0 AndAlso ACSkiTicketCodeStandard.DeleteIfEmpty.Value = True Then
                    l.MarkLayerForDeletion()
                    Return True
                End If
            Case GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay '54

                ' new code object: mask
                Dim pm As GPermissionSkiAreaLimited = DirectCast(CheckPermission, GPermissionSkiAreaLimited)
                ' The layer's current areas are recoded into mm54 so credit days can be added slot
                ' by slot.
                encode_code.mm54 = pm.Recode()
                ' encode new restaurant/ski area
                For i As Integer = 0 To 4
                    If encodeMC.SDPool(i) = 0 Then Continue For

                    Dim NewPoolfound As Boolean = False
                    For j As Integer = 0 To 4
                        If encodeMC.SDPool(i) <> pm.Areas(j).Pool Then Continue For
                        ' For each pool in the credit, its initial days go into the layer slot
                        ' with the same pool, bounded by that area's MaxDays. For example, 4 days
                        ' on 3 existing with MaxDays 10 gives 7; with MaxDays 6 the reload fails.
                        encode_code.mm54(j).Days += encodeMC.InitialDays(i)
                        If encode_code.mm54(j).Days > pm.Areas(j).MaxDays Then
                            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDSkiAreasExceed
                            Return False
                        End If
                        NewPoolfound = True
                        Exit For
                    Next
                    ' A credit pool with no matching area on the layer makes the mask invalid.
                    If Not NewPoolfound Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidSkiMask
                        Return False
                    End If
                Next

                encode_code.UpdateMask54RawData()

            ' Section-credit reloads change no counters here.
            Case GSDControl.GDeclaration.ELawControl.eHTSkiTimeCredit '53


        End Select


        ' set expiration date and reencode
        '=================================
        Select Case ACSkiTicketCodeStandard.EndValidity
            ' A defined end validity works as in DataEncode_Simple: deposit season end, or a
            ' checked ticket end date.
            Case GSDControl.GACSkiTicketCodeStandard.EStandardEndValidity.eDefineValue
                If Request.IsDeposit And controlData.ACSkiValidity.IsDeposit Then
                    encode_code.SetExpirationDate(GGlobal.GD.GDConfig.EndDate.Value, True)
                Else
                    If Not CheckExpiryDate(Request, Ticket) Then
                        Return False
                    End If
                    encode_code.SetExpirationDate(Ticket.EndValidity, False)
                End If

            ' Extending moves the existing expiration forward by the ticket's period plus one day.
            ' Deposits still use the season end.
            Case GSDControl.GACSkiTicketCodeStandard.EStandardEndValidity.eExtendExistingValidity
                If Request.IsDeposit And controlData.ACSkiValidity.IsDeposit Then
                    encode_code.SetExpirationDate(GGlobal.GD.GDConfig.EndDate.Value, True)
                ElseIf code.IsDepot = False Then
                    ' Both validity dates must be at or above the lower bound, and the end may not
                    ' precede the start.
                    If Ticket.EndValidity < #1/1/2000# Or Ticket.StartValidity < #1/1/2000# Or Ticket.EndValidity < Ticket.StartValidity Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDStartValidDate
                        Return False
                    Else
                        Dim dScadOld As Date = code.ExpirationDate
                        Dim dPeriod As TimeSpan = Ticket.EndValidity.Subtract(Ticket.StartValidity)
                        ' For a ticket running from day D to day D+6, TotalDays is 6, so an old
                        ' expiration X becomes X+7.
                        Dim dScadNew As Date = dScadOld.AddDays(CDbl(dPeriod.TotalDays) + 1)
                        encode_code.SetExpirationDate(dScadNew, False)
                    End If
                End If

        End Select
        ' Rewrites the existing layer in place with the merged content.
        encode_code.UpdateLayer(l)
        Return True
    End Function

    ''' <summary>
    ''' Only the end validity is checked, and only against the fixed lower bound. A failure sets
    ''' eKDStartValidDate.
    ''' </summary>
    Private Function CheckExpiryDate(ByVal request As GDevice.GRequest, ByVal ticket As GDevice.GRTicketCode) As Boolean

        If ticket.EndValidity < #1/1/2000# Then
            request.Status = GDevice.GDeclaration.ERequestStatus.eKDStartValidDate
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles extension code types, which are valid only for the multi-day law control. It either
    ''' creates a fresh multi-day layer or shifts and adds days on the existing master layer found
    ''' by validity application and company.
    ''' </summary>
    Private Function DataEncode_Extension(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest, ByVal Ticket As GDevice.GRTicketCode, ByVal controlData As GSDControl.GFindControlDataSki370Answer, ByVal bBatch As Boolean) As Boolean


        ' 20151216
        ' data encode only 54
        If controlData.ACSkiValidity.SDLawControl <> GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eInvalidInput
            Request.StatusText = "Invalid Law Control (must be 54)"
            Return False
        End If


        ' The multi-credit record gives the pools, initial days and the two day counts SDDays and
        ' SDDays2 used below.
        Dim mm As New GSDControl.GACSkiMultiCredit
        If Not mm.Find(controlData.ACSkiValidity.SDInternalRef) Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLawControlValueNotConfigured
            Request.StatusText = "controlData.ACSkiValidity:" & controlData.ACSkiValidity.SDInternalRef
            Return False
        End If

#Region "dati piano base"

        ' code -> result
        Dim code As New GKDLibCS.Coding.Ski.CodeSki
        ' create  bm
        '=========
        Create_bm_skidata(code, Request, controlData.ACSkiCustomerType, controlData.ACSkiValidity)
        ' The mask is built here once, and again after SDDays2 is cleared when no master layer
        ' exists.
        Create_bm_mask54(code, mm, controlData.ACSkiValidity)

#End Region
        ' master layer found or not?
        Dim dataLayer As GKDLibCS.RFLayer = dc.FindLayer(controlData.ACSkiValidity.ApplicationId, controlData.EmitCompanyId)

        ' With no master layer the extension becomes a new layer of its own, with the expiration
        ' chosen as for a new standard encode.
        If dataLayer Is Nothing Then
            ' no master layer -> new extension layer 54 added with no additional days
            mm.SDDays2 = 0
            ' SDDays2 is zeroed before the mask is rebuilt, so the fresh layer carries no
            ' additional days.
            Create_bm_mask54(code, mm, controlData.ACSkiValidity)
            If Request.IsDeposit And controlData.ACSkiValidity.IsDeposit Then
                code.SetExpirationDate(GGlobal.GD.GDConfig.EndDate.Value, True)
            Else

                If Not CheckExpiryDate(Request, Ticket) Then
                    Return False
                End If

                code.SetExpirationDate(Ticket.EndValidity, False)

            End If
            code.UpdateMask54RawData()
            code.MakeNewLayer(dc, controlData.ACSkiValidity.ApplicationId, controlData.EmitCompanyId, False, GSDControl.GCConfig.OpenBitmapsV3)
            Return True
        End If

        ' layer found: if problems with policy - return false with error message
        ' --------
        Dim dataGPermission As GPermissionSkiAreaLimited = TryCast(MPermission.DecodeLayer(dataLayer), GPermissionSkiAreaLimited)
        ' An existing master must decode as a found area-limited permission with known areas;
        ' otherwise its data is reported as invalid.
        If dataGPermission Is Nothing OrElse dataGPermission.StatusCode <> GSDControl.PermissionView.StatusCodeEnum.Found OrElse Not dataGPermission.IsKnownAreas Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidLayerData
            Return False
        End If

        '--------------
        ' decode existing layer
        '--------------

        Dim codeDecoder As New GKDLibCS.Coding.Ski.DecodeSki(dataLayer)

        ' The original ticket code is always kept, so the layer's identity stays the same while
        ' its area days change.
        code.CopyFromExistingLayer(codeDecoder.bm, True)

        ' sommo giorni
        code.mm54 = dataGPermission.Recode()

        ' found layer -> add codes to it
        ' --> persist layer and exit function

        Dim bRHMarker As Boolean = dataGPermission.IsUsedThisDay(Date.Today)

        ' Days in the first credit slot are simply added to area 0. Otherwise days in the second
        ' slot move credit between area 0 and area 1, depending on whether the card was used today
        ' and whether area 0 has a pool.
        If mm.SDDays(0) > 0 Then
            code.mm54(0).Days += mm.SDDays(0)
        ElseIf mm.SDDays(1) > 0 Then
            ' 20180716

            If bRHMarker = True And code.mm54(1).Marker = True Then

                ' A card used today whose area 1 already carries the marker cannot take this
                ' extension again today.
                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDRHInToday
                Return False
            End If

            If bRHMarker = True Then

                ' When used today with a pool in area 0, one day is already consumed. SDDays(1) −
                ' 1 days move from area 0 to area 1, and the marker moves with them.
                If dataGPermission.Areas(0).Pool <> 0 Then
                    ' For example, SDDays(1) = 3 with 5 days in area 0 leaves 3 in area 0 and adds
                    ' 2 to area 1; area 0 going below zero or area 1 exceeding its MaxDays fails.
                    code.mm54(0).Days -= (mm.SDDays(1) - 1)
                    If code.mm54(0).Days < 0 Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                        Return False
                    End If
                    code.mm54(1).Days += (mm.SDDays(1) - 1)
                    If code.mm54(1).Days > dataGPermission.Areas(1).MaxDays Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidSkiMask
                        Return False
                    End If
                    code.mm54(0).Marker = False
                    code.mm54(1).Marker = True
                Else
                    ' Without a pool in area 0 the full count is added to area 1 and no MaxDays
                    ' check is made.
                    code.mm54(1).Days += mm.SDDays(1)
                End If

            Else
                ' If not used today, a card with a pool in area 0 but no days there has nothing to
                ' convert and is refused.
                If dataGPermission.Areas(0).Pool <> 0 And dataGPermission.Areas(0).Days = 0 Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDRHNoContingencies
                    Return False
                End If

                If dataGPermission.Areas(0).Pool = 0 Then  'NO RESTAURANT
                    code.mm54(1).Days += mm.SDDays(1)

                Else
                    ' Otherwise SDDays2 days are taken from area 0 and SDDays(1) added to area 1.
                    ' For example, SDDays2 = 2 and SDDays(1) = 2 on areas 5 and 1 gives 3 and 3.
                    code.mm54(0).Days -= mm.SDDays2
                    If code.mm54(0).Days < 0 Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                        Return False
                    End If
                    code.mm54(1).Days += mm.SDDays(1)
                    If code.mm54(1).Days > dataGPermission.Areas(1).MaxDays Then
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidSkiMask
                        Return False
                    End If

                End If

            End If

        End If
        ' mm54 is copied into the raw mask data before the layer is rewritten.
        code.UpdateMask54RawData()
        code.UpdateLayer(dataLayer)
        Return True
    End Function
    ''' <summary>
    ''' Fills the base ski bitmap common to every standard and extension encode. Mask, left and
    ''' right numbers come from control data and are what CheckRefund, the reload checks and
    ''' CancelKeycard compare against later; cash computer and program number identify the sale, and
    ''' all usage fields start at zero.
    ''' </summary>
    Public Sub Create_bm_skidata(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal Request As GDevice.GRequest, ByVal ACSkiCustomerType As GSDControl.GACSkiCustomerType, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .MaskNumber = ACSkiValidity.SDLawControl
            .LeftNumber = ACSkiValidity.SDLeftCode
            .RightNumber = ACSkiCustomerType.SDRightCode
            .CashComputer = CByte(Request.CashDeskCode.Value)
            .NoProg = Request.GetControlNumber()
            .Transaction = 0
            .PsLsBits = 0
            .Position = 0
            .BTMonth = 0
            .BTDay = 0
            .BTHour = 0
            .BTMinute = 0
            .CompanyOffset = 0
            .UseCounter = 0
        End With
    End Sub

    ''' <summary>
    ''' Hour credits set the time unit, count and hour period. The hours account starts at the
    ''' configured hours times 60, so 10 hours gives 600.
    ''' </summary>
    Public Sub Create_bm_mask14(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiHourCredit As GSDControl.GACSkiHourCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .TimeType = ACSkiHourCredit.SDRefUnit
            .TimeValue = ACSkiHourCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With
        code.bm14.HoursAccount = ACSkiHourCredit.SDNumberOfHour * 60
    End Sub


    ''' <summary>
    ''' Freetime credits take account 1 from the freetime code found by the ticket's internal
    ''' reference, and account 2 and the VIP flag from the credit's insurance settings. The other
    ''' accounts and counters start at zero.
    ''' </summary>
    Public Sub Create_bm_mask25(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiFreetimeCredit As GSDControl.GACSkiFreetimeCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity, ByRef ACSkiTicket As GSDControl.GACSkiTicket)
        Dim ACSkiTicketCodeFreetime As New GSDControl.GACSkiTicketCodeFreetime()
        Dim ok As Boolean = ACSkiTicketCodeFreetime.Find(ACSkiTicket.SDInternalRef)
        With code.bm
            .TimeType = ACSkiFreetimeCredit.SDRefUnit
            .TimeValue = ACSkiFreetimeCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
            .Vip = ACSkiFreetimeCredit.SDWithInsurance
        End With
        With code.bm25
            .Account1 = ACSkiTicketCodeFreetime.SDPointCredit.Value
            .Account2 = ACSkiFreetimeCredit.SDInsuranceCredit
            .Account3 = 0
            .FirstEntry = 0
            .HourAccountToday = 0
            .LastDebitHour = 0
        End With
    End Sub

    ''' <summary>
    ''' Complete time credits reset the daily hour and minute fields to zero.
    ''' </summary>
    Public Sub Create_bm_mask50(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiTimeCredit As GSDControl.GACSkiTimeCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .TimeType = ACSkiTimeCredit.SDRefUnit
            .TimeValue = ACSkiTimeCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With
        With code.bm50
            .DTHour = 0
            .DTMinute = 0
        End With
    End Sub
    ''' <summary>
    ''' The time value is the total number of units, while the remaining days start at the per-use
    ''' count and first entry is cleared.
    ''' </summary>
    Public Sub Create_bm_mask51(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiNoConsTimeCredit As GSDControl.GACSkiNoConsTimeCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .TimeType = ACSkiNoConsTimeCredit.SDRefUnit
            .TimeValue = ACSkiNoConsTimeCredit.SDTotalNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With
        With code.bm51
            .FirstEntry = 0
            .RemainingDays = ACSkiNoConsTimeCredit.SDNumberOfUnit
        End With
    End Sub
    ''' <summary>
    ''' Point credits start with the configured number of points.
    ''' </summary>
    Public Sub Create_bm_mask52(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiPointCredit As GSDControl.GACSkiPointCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .TimeType = ACSkiPointCredit.SDRefUnit
            .TimeValue = ACSkiPointCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With
        With code.bm52
            .RemainingPoints = ACSkiPointCredit.SDNumberOfPoint
        End With
    End Sub

    Public Sub Create_bm_mask53(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByVal ACSkiSectionCredit As GSDControl.GACSkiSectionCredit, ByVal ACSkiValidity As GSDControl.GACSkiValidity)

        With code.bm
            .TimeType = ACSkiSectionCredit.SDRefUnit
            .TimeValue = ACSkiSectionCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With

        ' loop over all sections to recover migrated data
        ' (also beyond the first 6 slots)
        For i As Integer = 0 To code.bm53.Sections.Length - 1
            ' Reads one SDSection entry per bm53 slot by index, so the credit must supply at least
            ' as many sections as bm53 has slots.
            code.bm53.Sections(i) = ACSkiSectionCredit.SDSection(i)
        Next
    End Sub

    ''' <summary>
    ''' Each mm54 slot gets its initial days and length from the multi-credit by index. Pools are
    ''' not stored here, and CheckExtension and the reload loop match on them separately.
    ''' </summary>
    Public Sub Create_bm_mask54(ByVal code As GKDLibCS.Coding.Ski.CodeSki, ByRef ACSkiMultiCredit As GSDControl.GACSkiMultiCredit, ByRef ACSkiValidity As GSDControl.GACSkiValidity)
        With code.bm
            .TimeType = ACSkiMultiCredit.SDRefUnit
            .TimeValue = ACSkiMultiCredit.SDNumberOfUnit
            .Graduation = ACSkiValidity.SDHourPeriod
        End With

        For i As Integer = 0 To code.mm54.Length - 1
            code.mm54(i).Days = ACSkiMultiCredit.InitialDays(i)
            code.mm54(i).Len = ACSkiMultiCredit.SDLen(i)
        Next

    End Sub

    ''' <summary>
    ''' Works back from a card time to a sale date using the validity unit and count: hours and days
    ''' are subtracted, months and years are subtracted and then one day is added, day units return
    ''' the configured season start, and unknown units return GBDate's null value.
    ''' </summary>
    Public Function Get_SaleDate(ByRef ktm As GKDLibCS.KD_TIME, ByRef SDRefUnit As Byte, ByRef SDNumberOfUnit As Byte) As Date
        Dim calc_date As Date = Create_Date(ktm)
        Select Case SDRefUnit
            Case GKDLibCS.Coding.Ski.GKD_TIME_TYPE.KD_TIME_TYPE_Hour
                Return DateAdd(DateInterval.Hour, -SDNumberOfUnit, calc_date)
            Case GKDLibCS.Coding.Ski.GKD_TIME_TYPE.KD_TIME_TYPE_WeekDay
                ' Weekday validity counts the expiry day itself: a count of 1 returns the same day
                ' and a count of 3 returns two days earlier.
                Return DateAdd(DateInterval.Day, -(SDNumberOfUnit - 1), calc_date)
            Case GKDLibCS.Coding.Ski.GKD_TIME_TYPE.KD_TIME_TYPE_Day
                Return GGlobal.GD.GDConfig.StartDate.Value
            Case GKDLibCS.Coding.Ski.GKD_TIME_TYPE.KD_TIME_TYPE_Month
                Dim dtmp As Date
                dtmp = DateAdd(DateInterval.Month, -SDNumberOfUnit, calc_date)
                Return DateAdd(DateInterval.Day, 1, dtmp)
            Case GKDLibCS.Coding.Ski.GKD_TIME_TYPE.KD_TIME_TYPE_Year
                Dim dtmp As Date
                dtmp = DateAdd(DateInterval.Year, -SDNumberOfUnit, calc_date)
                Return DateAdd(DateInterval.Day, 1, dtmp)
            Case Else
                Dim dnull As New GBDate()
                dnull.SetDateTimeNull()
                Return dnull.Value
        End Select
    End Function

    ''' <summary>
    ''' For each ticket code with control data, finds the layer for application and company, checks
    ''' that its content matches the ticket, stores the permission identifiers on the ticket and
    ''' marks the layer for deletion. The first mismatch returns False before the carrier is
    ''' written.
    ''' </summary>
    Public Function CancelKeycard(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest) As Boolean

        Dim l As GKDLibCS.RFLayer

        For Each Ticket As GDevice.GRTicketCode In Request.RTicketsCodes
            Dim controldata As GSDControl.GFindControlDataSki370Answer = Nothing
            ' Codes without control data are skipped silently, and empty codes are left to
            ' FindControlData.
            If GGlobal.GGSDC.FindControlData(Request, Ticket.TicketCode, controldata) = True Then

                ' check cancel extension(54) additional layer using standard code: multiple code part of original keycard
                If controldata.ACSkiValidity.SDLawControl = GSDControl.GDeclaration.ELawControl.eSkiPTicketMultiDay And controldata.ACSkiTicket.GCodeType = GSDControl.GDeclaration.EGCodeType.eSimple Then
                    Dim ACSkiTicketCodeStandard As New GSDControl.GACSkiTicketCodeStandard
                    With ACSkiTicketCodeStandard
                        ' A simple 54 code whose standard is an expand code type, not an initial
                        ' one, and keeps the original ticket code removes its days from the host
                        ' layer instead of deleting a layer.
                        If .Find(controldata.ACSkiTicket.SDInternalRef) AndAlso .IsCodeTypeExpand AndAlso Not .IsCodeTypeInitial AndAlso .KeepOriginalTicketCode.Value Then
                            If Not CancelExtension(dc, Request, controldata.ACSkiValidity) Then Return False
                            Continue For
                        End If
                    End With
                End If


                l = dc.FindLayer(controldata.ApplicationId, controldata.EmitCompanyId)
                ' A missing layer fails the whole cancellation; layers already marked for earlier
                ' codes are not written.
                If l Is Nothing Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidDataCarrierStatus
                    Return False
                End If
                ' The layer must decode cleanly, with the OCC key finder for OCC layers, before
                ' its content can be compared.
                Dim bm As GKDLibCS.Coding.Ski.DecodeBase = GKDLibCS.Coding.Ski.DecodeBase.Decode(l, GSDControl.GOccKeyFinder.MyInstance)
                If bm.Status <> GKDLibCS.Coding.Ski.DecodeStatus.Ok Then
                    Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidDataCarrierStatus
                    Return False
                End If

                If controldata.ACSkiValidity.IsOcc Then
                    Dim occData As GKDLibCS.Coding.Ski.OCCData = DirectCast(bm, GKDLibCS.Coding.Ski.DecodeOcc).Data
                    ' The start mode stored on the card decides whether the normal or the depot
                    ' ticket ID is the reference. If that ID is Nothing, the nullable comparison
                    ' is not True and the layer is rejected.
                    Dim refTicketId As Integer? = If(occData.StartMode = OccStartMode.New, controldata.ACSkiTicket.TicketId, controldata.ACSkiTicket.DepotTicketId)
                    If refTicketId = occData.TicketId Then
                        ' OCC identifiers use the layer's company number instead of the issuer
                        ' region used at encode time.
                        Ticket.PermissionUPID = $"{l.CompanyNumber}_{occData.Workstation}_{occData.SerialNumberEx2}"
                        Ticket.PermissionSerialNumber = $"{l.CompanyNumber}-{occData.Workstation}-{occData.SerialNumberEx2}"
                    Else
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLevelNumberWrong
                        Return False
                    End If
                Else
                    Dim bmSki As GKDLibCS.Coding.Ski.bm_skidata = DirectCast(bm, GKDLibCS.Coding.Ski.DecodeSki).bm
                    ' A ski layer matches only if its category, validity code and mask number all
                    ' equal the ticket's control data.
                    If bmSki.RightNumber = controldata.ACSkiCustomerType.SDRightCode And
                       bmSki.LeftNumber = controldata.ACSkiValidity.SDLeftCode And bmSki.MaskNumber = controldata.ACSkiValidity.SDLawControl Then

                        ' The cash computer is padded to two digits in the UPID but not in the
                        ' serial. For example, company 7, computer 3 and program 815 give 7_03_815
                        ' and chip-7-3-815.
                        Ticket.PermissionUPID = $"{l.CompanyNumber}_{bmSki.CashComputer.ToString("00")}_{bmSki.NoProg.ToString()}"
                        Ticket.PermissionSerialNumber = $"{dc.Descriptor.ChipId}-{l.CompanyNumber}-{bmSki.CashComputer}-{bmSki.NoProg.ToString()}"

                    Else
                        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDLevelNumberWrong
                        Return False
                    End If
                End If
                l.MarkLayerForDeletion()
            End If
        Next
        Try
            ' Deletion marks and extension changes reach the card only through this write; an
            ' exception is recorded on the request and the call fails.
            _bll.UpdateDataCarrier(dc)
        Catch ex As Exception
            ' 20150918
            GDevice.DevStatusAndInfo.UpdateRequestWithException(Request, ex)

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Undoes a multi-day extension by subtracting the credit's initial days from the pools of the
    ''' first area-limited ski layer that holds all of the credit's pools. If no such layer exists
    ''' the carrier status is reported as invalid.
    ''' </summary>
    Private Function CancelExtension(ByVal dc As GKDLibCS.RFDataCarrier, ByVal Request As GDevice.GRequest, ByVal EncodeValidity As GSDControl.GACSkiValidity) As Boolean
        Dim mm As New GSDControl.GACSkiMultiCredit()
        If Not mm.Find(EncodeValidity.SDInternalRef) Then
            Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidDataCarrierStatus
            Return False
        End If

        ' Walks all layers, not only ski layers, and considers only ski applications that decode
        ' to an area-limited permission with known areas.
        For Each l As GKDLibCS.RFLayer In dc.AllLayers
            If GKDLibCS.KDHelper.IsApplicationSki(l.ApplicationNumber) Then

                Dim bmPermissionSkiAreaLimited As GPermissionSkiAreaLimited = TryCast(MPermission.DecodeLayer(l), GPermissionSkiAreaLimited)
                If bmPermissionSkiAreaLimited Is Nothing OrElse Not bmPermissionSkiAreaLimited.IsKnownAreas Then Continue For

                Dim dreader As New GKDLibCS.Coding.Ski.DecodeSki(l)
                ' reverso giorni


                Dim Code54 As New GKDLibCS.Coding.Ski.CodeSki()
                ' The existing base bitmap is reused unchanged and the areas are recoded, so only
                ' the day counts differ when the layer is rewritten.
                Code54.bm = dreader.bm
                Code54.mm54 = bmPermissionSkiAreaLimited.Recode()
                For i As Integer = 0 To 4
                    If mm.SDPool(i) = 0 Then Continue For
                    Dim bPoolFind As Boolean = False
                    For j As Integer = 0 To 4
                        If mm.SDPool(i) = bmPermissionSkiAreaLimited.Areas(j).Pool Then
                            ' Days in the slot with the same pool are reduced. For example, 5 days
                            ' minus an initial 3 leaves 2, while minus 7 fails with an invalid
                            ' value and ends the search.
                            Code54.mm54(j).Days -= mm.InitialDays(i)
                            If Code54.mm54(j).Days < 0 Then
                                Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidValue
                                Return False
                            End If
                            bPoolFind = True
                            Exit For
                        End If
                    Next
                    ' A credit pool missing from this layer abandons it and moves on to the next
                    ' layer; the partly edited Code54 is discarded.
                    If bPoolFind = False Then GoTo continueFor
                Next
                ' A layer already marked for deletion is not rewritten, but it still counts as the
                ' match and the method returns True.
                If l.LayerAction <> GKDLibCS.LayerActionEnum.Delete Then ' caso extension dataencode
                    Code54.UpdateMask54RawData()
                    Code54.UpdateLayer(l)
                End If
                Return True
            End If
continueFor:
        Next
        Request.Status = GDevice.GDeclaration.ERequestStatus.eKDInvalidDataCarrierStatus
        Return False
    End Function
    ''' <summary>
    ''' A zero day is handled with DateSerial's day-0 rule, which gives the last day of the previous
    ''' month. Adding one to the month therefore yields the last day of kd_mon itself, so month 2
    ''' with day 0 gives the last day of month 2.
    ''' </summary>
    Public Shared Function Create_Date(ByVal ktm As GKDLibCS.KD_TIME) As Date
        If ktm.kd_day = 0 Then
            Return DateSerial(ktm.kd_year, ktm.kd_mon + 1, ktm.kd_day)
        Else
            Return DateSerial(ktm.kd_year, ktm.kd_mon, ktm.kd_day)
        End If
    End Function

    Public Enum EDuring As Integer
        EDNone = 0
        EDCivilYear = 1
        EDDateToDate = 2
        EDQuarter = 3
        EDMonth = 4
        EDWeek = 5
    End Enum
End Class
