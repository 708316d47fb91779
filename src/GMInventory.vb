' Answers product, permission, location and cash-desk questions by turning a product filter into a
' request for GGlobal.GGSDC.FindControlData and by running SQL through GGlobal.GGSD370. Most
' public methods first build the same request from the filter's ticket, usage, contract customer
' and price group. They then read the validity, customer type, domain and ticket parts of the
' answer. Permission properties go into one collection in a fixed order: answer values, then KLI
' columns, then PPO columns, then pool id, chip lists and flex-space lists, with
' InitDTAPermissionProperties and GetAttributeCategory shaping each database value. Location
' descriptors combine gates, the company's own resort area, and areas found by a recursive walk
' through PPV.
Imports System.Globalization
Imports GSDControl
Imports GDevice
Imports GBasic

Friend Class GMInventory

  ''' <summary>
  ''' Set once by the constructor and never reassigned in this class.
  ''' </summary>
  Private m_AC As GAccessControlSki370

  Public Sub New(ByVal AccessControl As GAccessControlSki370)
    MyBase.New()
    m_AC = AccessControl
  End Sub

  ''' <summary>
  ''' Converts the chip type objects found for a company into a plain collection of their EChipType
  ''' codes.
  ''' </summary>
  Public Function GetChipTypes(ByVal CompanyCode As String) As GBasic.GGenericCollection(Of GDevice.GDeclaration.EChipType)
    Dim chipTypes As New GSDControl.GCollectionGChipTypes()
    Dim cur As GBasic.GGenericCollection(Of GDevice.GDeclaration.EChipType)
    ' FindChipTypeByCompany fills chipTypes. When it reports failure the method returns Nothing
    ' rather than an empty collection, so callers can tell a failed lookup (Nothing) apart from a
    ' company with no chip types (empty collection).
    If (GGlobal.GGSDC.FindChipTypeByCompany(CompanyCode, chipTypes)) Then
      cur = New GGenericCollection(Of GDevice.GDeclaration.EChipType)
      For Each ct As GSDControl.GChipType In chipTypes
        ' Only the chip type code of each entry is kept, in the order the lookup enumerates them.
        cur.Add(ct.ChipTypeCode)
      Next
    Else
      cur = Nothing
    End If
    Return cur
  End Function

  ''' <summary>
  ''' Builds a view of deposit permission, law-control type and value cap for the filter's product,
  ''' or returns Nothing when the product cannot be found.
  ''' </summary>
  Public Function GetProductView(ByVal Filter As GSDControl.GProductFilter) As GSDControl.GProductView
    Dim ProductView As GSDControl.GProductView
    Dim Request As New GDevice.GRequest
    Dim Answer As GSDControl.GFindControlDataSki370Answer = Nothing


    ' The company code comes from the filter's ticket, so Filter.Ticket must be set; only
    ' ContractCustomer and PriceGroup are checked for Nothing.
    Request.CompanyCode.Value = Filter.Ticket.CompanyCode.Value
    ' The ticket code sent is the filter's ticket code with the text of TicketUsage appended
    ' directly, with no separator. The same value is also passed as FindControlData's second
    ' argument. IsProductDeposit, GetDTAProductProperties, GetDTAPermissionProperties and
    ' CheckDTAParameters repeat this request build, so a change to how the code is formed must be
    ' made in all of them to keep their lookups in step.
    Request.TicketCode.Value = Filter.Ticket.Code.Value & Filter.TicketUsage.ToString
    ' A missing contract customer or price group is sent as an empty code rather than left unset.
    If (Filter.ContractCustomer Is Nothing) Then
      Request.ContractCustomerCode.Value = ""
    Else
      Request.ContractCustomerCode.Value = Filter.ContractCustomer.Code.Value
    End If
    If (Filter.PriceGroup Is Nothing) Then
      Request.PriceGroupCode.Value = ""
    Else
      Request.PriceGroupCode.Value = Filter.PriceGroup.Code.Value
    End If
    ' A failed lookup yields Nothing. IsProductControlled relies on this to decide whether a
    ' product is controlled.
    If (GGlobal.GGSDC.FindControlData(Request, Request.TicketCode.Value, Answer)) Then
      '****************************************************************
      '* Check for Deposit.                                           *
      '****************************************************************
      ProductView = New GSDControl.GProductView
      ' Only the Yes value allows a depot; every other ESDDeposit value leaves IsDepotAllowed
      ' False.
      If (Answer.ACSkiValidity.SDDeposit = GSDControl.GDeclaration.ESDDeposit.Yes) Then
        ProductView.IsDepotAllowed = True
      Else
        ProductView.IsDepotAllowed = False
      End If
      '****************************************************************
      '* Get the Valuecap (duration) for:                              *
      '* => Duration                                                  *
      '* => Hour Credit;                                              *
      '* => Time Credit;                                              *
      '* => Point Credit;                                             *
      '* => No Consecutive Time Credit;                               *
      '* => Section Credit;                                           *
      '* => Multi Credit.                                             *
      '****************************************************************
      ProductView.DurationType = Answer.ACSkiValidity.SDLawControl
      ' DurationType is copied from SDLawControl before SetUnits runs. SetUnits selects on the
      ' same value to choose which value-cap record fills Duration and SDRefUnit.
      SetUnits(ProductView, Answer.ACSkiValidity)
      GetProductView = ProductView
    Else
      GetProductView = Nothing
    End If


  End Function

  ''' <summary>
  ''' Repeats GetProductView's request and deposit test without building a view. A failed lookup
  ''' returns False, the same result as a product that exists but has no deposit.
  ''' </summary>
  Public Function IsProductDeposit(ByVal Filter As GSDControl.GProductFilter) As Boolean
    Dim Request As New GDevice.GRequest
    Dim Answer As GSDControl.GFindControlDataSki370Answer = Nothing

    Request.CompanyCode.Value = Filter.Ticket.CompanyCode.Value
    Request.TicketCode.Value = Filter.Ticket.Code.Value & Filter.TicketUsage.ToString
    If (Filter.ContractCustomer Is Nothing) Then
      Request.ContractCustomerCode.Value = ""
    Else
      Request.ContractCustomerCode.Value = Filter.ContractCustomer.Code.Value
    End If
    If (Filter.PriceGroup Is Nothing) Then
      Request.PriceGroupCode.Value = ""
    Else
      Request.PriceGroupCode.Value = Filter.PriceGroup.Code.Value
    End If
    If (GGlobal.GGSDC.FindControlData(Request, Request.TicketCode.Value, Answer)) Then
      '****************************************************************
      '* Check for Deposit.                                           *
      '****************************************************************
      If (Answer.ACSkiValidity.SDDeposit = GSDControl.GDeclaration.ESDDeposit.Yes) Then
        IsProductDeposit = True
      Else
        IsProductDeposit = False
      End If
    Else
      IsProductDeposit = False
    End If

  End Function

  ''' <summary>
  ''' Fills the view's Duration and SDRefUnit from the value-cap record that matches the validity's
  ''' law control, looked up by the validity's SDInternalRef.
  ''' </summary>
  Private Sub SetUnits(ByVal view As GSDControl.GProductView, ByVal ACSkiValidity As GSDControl.GACSkiValidity)
    ' Each case builds the record type for its law control and calls Find. A hit copies the count
    ' and unit and exits at once; a miss falls out of the Select to the defaults at the end.
    Select Case ACSkiValidity.SDLawControl
      Case GSDControl.GDeclaration.ELawControl.ELC_HOUR_CREDIT
        Dim ValueCap As New GSDControl.GACSkiHourCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          view.Duration = ValueCap.SDNumberOfUnit
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
      ' Plain duration and time credit both read their cap from the time-credit record.
      Case GSDControl.GDeclaration.ELawControl.ELC_DURATION, GSDControl.GDeclaration.ELawControl.ELC_TIME_CREDIT
        Dim ValueCap As New GSDControl.GACSkiTimeCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          view.Duration = ValueCap.SDNumberOfUnit
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
      ' Both consecutive slide and consecutive run controls use the no-consecutive time-credit
      ' record.
      Case GSDControl.GDeclaration.ELawControl.ELC_NR_CONS_SLIDES, GSDControl.GDeclaration.ELawControl.ELC_NR_CONS_RUNS
        Dim ValueCap As New GSDControl.GACSkiNoConsTimeCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          view.Duration = ValueCap.SDNumberOfUnit
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
      Case GSDControl.GDeclaration.ELawControl.ELC_POINT_CREDIT, GSDControl.GDeclaration.ELawControl.ELC_NR_RUNS
        Dim ValueCap As New GSDControl.GACSkiPointCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          ' Point-based controls report the number of points, not a number of units, as the
          ' duration.
          view.Duration = ValueCap.SDNumberOfPoint
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
      Case GSDControl.GDeclaration.ELawControl.ELC_SECTION_CREDIT
        Dim ValueCap As New GSDControl.GACSkiSectionCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          view.Duration = ValueCap.SDNumberOfUnit
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
      Case GSDControl.GDeclaration.ELawControl.ELC_MULTI_CREDIT
        Dim ValueCap As New GSDControl.GACSkiMultiCredit
        If (ValueCap.Find(ACSkiValidity.SDInternalRef)) Then
          view.Duration = ValueCap.SDNumberOfUnit
          view.SDRefUnit = ValueCap.SDRefUnit
          Exit Sub
        End If
    End Select
    ' Reached when the law control matches no case or when the matching Find fails. For example,
    ' ELC_SECTION_CREDIT with an SDInternalRef unknown to GACSkiSectionCredit leaves Duration 0
    ' and SDRefUnit SRU_NOT_SPECIFIED.
    view.Duration = 0
    view.SDRefUnit = GSDControl.GDeclaration.ESDRefUnit.SRU_NOT_SPECIFIED

  End Sub

  ''' <summary>
  ''' A product counts as controlled exactly when GetProductView returns a view, that is when
  ''' FindControlData succeeds. The view, including the value-cap lookup in SetUnits, is built and
  ''' then discarded.
  ''' </summary>
  Public Function IsProductControlled(ByVal Filter As GSDControl.GProductFilter) As Boolean
    Dim ProductView As GSDControl.GProductView

    ProductView = GetProductView(Filter)
    If (ProductView Is Nothing) Then
      IsProductControlled = False
    Else
      IsProductControlled = True
    End If

  End Function

  ''' <summary>
  ''' Returns FindControlData's result. ProductProperties is replaced by a new collection only on
  ''' success, so after a failure the caller's ByRef argument still holds whatever it held before.
  ''' </summary>
  Public Function GetDTAProductProperties(ByVal Filter As GSDControl.GProductFilter, ByRef ProductProperties As GSDControl.GCollectionDTAProperty) As Boolean
    Dim Answer As GSDControl.GFindControlDataSki370Answer = Nothing
    Dim Request As New GDevice.GRequest

    Request.CompanyCode.Value = Filter.Ticket.CompanyCode.Value
    Request.TicketCode.Value = Filter.Ticket.Code.Value & Filter.TicketUsage.ToString
    If (Filter.ContractCustomer Is Nothing) Then
      Request.ContractCustomerCode.Value = ""
    Else
      Request.ContractCustomerCode.Value = Filter.ContractCustomer.Code.Value
    End If
    If (Filter.PriceGroup Is Nothing) Then
      Request.PriceGroupCode.Value = ""
    Else
      Request.PriceGroupCode.Value = Filter.PriceGroup.Code.Value
    End If
    ' The function's own return value is set from the lookup first and then tested, so success is
    ' returned without a further assignment.
    GetDTAProductProperties = GGlobal.GGSDC.FindControlData(Request, Request.TicketCode.Value, Answer)
    If (GetDTAProductProperties) Then
      ProductProperties = New GCollectionDTAProperty()
      '****************************************************************
      '* Get Company Information.                                     *
      '****************************************************************
      Dim CompProp As New GSDControl.GDTAProperty
      CompProp.Key = "370-Domain"
      ' The domain emit's company id, the customer type's internal ref and the validity's internal
      ' ref are written as text; no conversion beyond ToString is applied.
      CompProp.Value = Answer.ACSkiDomainEmit.SDCompanyID.ToString
      ' Each property is also stored under its own key as the collection key, so the three keys
      ' must stay distinct.
      ProductProperties.Add(CompProp, "370-Domain")
      '****************************************************************
      '* Get Customer Code.                                           *
      '****************************************************************
      Dim CustomerCodeProp As New GSDControl.GDTAProperty
      CustomerCodeProp.Key = "370-Consumer"
      CustomerCodeProp.Value = Answer.ACSkiCustomerType.SDInternalRef.ToString
      ProductProperties.Add(CustomerCodeProp, "370-Consumer")
      '****************************************************************
      '* Get Validity Code.                                           *
      '****************************************************************
      Dim ValidityCodeProp As New GSDControl.GDTAProperty
      ValidityCodeProp.Key = "370-Validity"
      ValidityCodeProp.Value = Answer.ACSkiValidity.SDInternalRef.ToString
      ProductProperties.Add(ValidityCodeProp, "370-Validity")
    End If

  End Function

  ''' <summary>
  ''' Collects the permission properties for a product: answer values, OCC values when the validity
  ''' is OCC-controlled, KLI and PPO columns, the pool id, and supported chip and flex-space lists.
  ''' Returns False when the lookup fails, a required OCC value is missing, or a KLI or PPO query
  ''' fails.
  ''' </summary>
  Public Function GetDTAPermissionProperties(ByVal SupportedChipIds As Integer(), ByVal Filter As GSDControl.GProductFilter, ByRef PermissionProperties As GSDControl.GCollectionDTAProperty) As Boolean
    Dim Answer As GSDControl.GFindControlDataSki370Answer = Nothing
    Dim Request As New GDevice.GRequest
    Dim ok As Boolean
    Dim DotEsf As Boolean = False
    Dim isPPOFault As Boolean

    ' Created before anything else, so the caller always receives a collection. When the method
    ' returns False partway through, the collection keeps the properties added up to that point.
    PermissionProperties = New GSDControl.GCollectionDTAProperty()
    Request.CompanyCode.Value = Filter.Ticket.CompanyCode.Value
    Request.TicketCode.Value = Filter.Ticket.Code.Value & Filter.TicketUsage.ToString
    ' Both codes are cleared first and overwritten only when present, which gives the same
    ' empty-string defaults as the other request builders.
    Request.ContractCustomerCode.Value = ""
    Request.PriceGroupCode.Value = ""
    If (Filter.ContractCustomer IsNot Nothing) Then
      Request.ContractCustomerCode.Value = Filter.ContractCustomer.Code.Value
    End If
    If (Filter.PriceGroup IsNot Nothing) Then
      Request.PriceGroupCode.Value = Filter.PriceGroup.Code.Value
    End If
    ' A failed lookup returns False with the new, still empty collection.
    If (GGlobal.GGSDC.FindControlData(Request, Request.TicketCode.Value, Answer)) Then
      '****************************************************************
      '* Get Customer Permission Property.                            *
      '****************************************************************
      PermissionProperties.Add(New GSDControl.GDTAProperty("RECHTS_TYP", Answer.ACSkiCustomerType.SDRightCode.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE))
      '****************************************************************
      '* Get End of the Season.                                       *
      '****************************************************************
      PermissionProperties.Add(New GSDControl.GDTAProperty("SAISONENDE", GGlobal.GD.GDConfig.EndDate.Value.ToString("dd.MM.yyyy HH:mm:ss"), GSDControl.GDTAProperty.TypeEnum.TEXT, GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE))
      '****************************************************************
      '* If controlled in OnCard.                                     *
      '****************************************************************
      isPPOFault = False
      ' For OCC validities five answer values are required: region id, usage domain, restriction
      ' id, ticket id and user type. Each missing one sets isPPOFault, but the remaining ones are
      ' still added. The depot ticket id is optional and never sets the flag. CheckDTAParameters
      ' tests the same five values as its error 7.
      If (Answer.ACSkiValidity.IsOcc) Then
        '****************************************************************
        '* OnCard Compatibility.                                        *
        '****************************************************************
        PermissionProperties.Add(New GSDControl.GDTAProperty("OnCardCompatibility", Boolean.TrueString, GSDControl.GDTAProperty.TypeEnum.BOOLEAN, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        '****************************************************************
        '* Get Target Region.                                           *
        '****************************************************************
        If (Answer.ACSkiDomainTicket.RegionId.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_TARGETREGION", Answer.ACSkiDomainTicket.RegionId.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        Else
          isPPOFault = True
        End If
        '****************************************************************
        '* Get Usage Domain.                                            *
        '****************************************************************
        If (Answer.ACSkiDomainTicket.UsageDomain.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_USAGEDOMAIN", Answer.ACSkiDomainTicket.UsageDomain.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        Else
          isPPOFault = True
        End If
        '****************************************************************
        '* Get Depot Ticket Id.                                         *
        '****************************************************************
        If (Answer.ACSkiTicket.DepotTicketId.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_DEPOTTICKETID", Answer.ACSkiTicket.DepotTicketId.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        End If
        '****************************************************************
        '* Get Restriction Id.                                          *
        '****************************************************************
        If (Answer.ACSkiTicket.RestrictionId.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_RESTRICTIONID", Answer.ACSkiTicket.RestrictionId.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        Else
          isPPOFault = True
        End If
        '****************************************************************
        '* Get Ticket Id.                                               *
        '****************************************************************
        If (Answer.ACSkiTicket.TicketId.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_TICKETID", Answer.ACSkiTicket.TicketId.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        Else
          isPPOFault = True
        End If
        '****************************************************************
        '* Get User Type.                                               *
        '****************************************************************
        If (Answer.ACSkiCustomerType.UserType.HasValue) Then
          PermissionProperties.Add(New GSDControl.GDTAProperty("OCC_USERTYPE", Answer.ACSkiCustomerType.UserType.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
        Else
          isPPOFault = True
        End If
      Else
        ' Non-OCC validities get only the false compatibility flag and skip every OCC_ property,
        ' so isPPOFault stays False.
        PermissionProperties.Add(New GSDControl.GDTAProperty("OnCardCompatibility", Boolean.FalseString, GSDControl.GDTAProperty.TypeEnum.BOOLEAN, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
      End If
      ' Checked only after all OCC values were examined. A product missing only its restriction id
      ' returns False with OnCardCompatibility, OCC_TARGETREGION, OCC_USAGEDOMAIN, OCC_TICKETID
      ' and OCC_USERTYPE already in the collection.
      If isPPOFault Then
        Return False
      End If
      '****************************************************************
      '* Just to select the right KLI, because of CATEGORY !          *
      '****************************************************************
      ok = GetDTAPermissionPropertiesOfKLI(Answer.ACSkiValidity.SDInternalRef, PermissionProperties)
      ' A failed KLI query stops here, before any PPO, pool id or chip property is added.
      If Not ok Then
        Return False
      End If
      '****************************************************************
      '* Get PermissionProperties from the table PPO!                 *
      '****************************************************************

      ok = GetDTAPermissionPropertiesOfPPO(Answer.ACSkiValidity.SDInternalRef, Answer.ACSkiCustomerType.SDInternalRef, PermissionProperties)
      ' GetDTAPermissionPropertiesOfPPO returns the query's success, not whether rows matched.
      ' With no matching PPO row the method continues without PPO properties.
      If Not ok Then
        Return False
      End If
      '****************************************************************
      '* Get Pool Id.                                                 *
      '****************************************************************
      PermissionProperties.Add(New GSDControl.GDTAProperty("POOL_ID", Answer.ACSkiDomainEmit.SDDomainCode.ToString, GSDControl.GDTAProperty.TypeEnum.NUMERIC, GSDControl.GDTAProperty.CategoryEnum.PRIVATE))
      '****************************************************************
      '* Get Chip Type and Chip Type Reusable.                        *
      '****************************************************************
      If SupportedChipIds.Length > 0 Then
        ' Only chip ids present as keys here are reported. The Boolean value of each key is
        ' written as 1 or 0 in the reusable list.
        Dim ChipTypeMap As New Dictionary(Of Integer, Boolean)
        ChipTypeMap.Add(1, True)
        ChipTypeMap.Add(2, True)
        ChipTypeMap.Add(3, True)
        ChipTypeMap.Add(8, True)
        ChipTypeMap.Add(11, True)
        ChipTypeMap.Add(12, False)
        ChipTypeMap.Add(14, True)
        ChipTypeMap.Add(21, True)
        ChipTypeMap.Add(25, True)
        ChipTypeMap.Add(26, False)
        ChipTypeMap.Add(29, True)
        ChipTypeMap.Add(30, True)
        ChipTypeMap.Add(31, True)
        Dim prop1 As New GSDControl.GDTAProperty
        Dim prop2 As New GSDControl.GDTAProperty
        prop1.Key = "SupportedChipId"
        prop1.Type = GSDControl.GDTAProperty.TypeEnum.TEXT
        prop1.Value = String.Empty
        prop2.Key = "SupportedChipIdReusable"
        prop2.Type = GSDControl.GDTAProperty.TypeEnum.TEXT
        prop2.Value = String.Empty
        ' The id list and reusable list are built together and stay aligned by position. For
        ' example, supplied ids {1, 12, 99} give ";1;12" and ";1;0"; 99 is not a key and is
        ' skipped. After trimming, the result is "1;12" and "1;0", and DotEsf is True.
        For Each chipId As Integer In SupportedChipIds
          If ChipTypeMap.ContainsKey(chipId) Then
            prop1.Value &= ";" & chipId.ToString
            prop2.Value &= ";" & CStr(IIf(ChipTypeMap(chipId), "1", "0"))
          End If
          ' DotEsf depends only on id 1 being among the supplied ids and is tested separately from
          ' the map lookup. An empty SupportedChipIds array skips this block and leaves DotEsf
          ' False.
          If chipId = 1 Then
            DotEsf = True
          End If
        Next
        ' When no supplied id is in the map, both values stay empty and neither property is added.
        ' Otherwise Substring(1) drops the leading separator from each list.
        If Not String.IsNullOrEmpty(prop1.Value) Then
          prop1.Value = prop1.Value.Substring(1)
          prop2.Value = prop2.Value.Substring(1)
          ' The reusable list is added before the id list, and neither is given an explicit
          ' Category here.
          PermissionProperties.Add(prop2)
          PermissionProperties.Add(prop1)
        End If
      End If
      '****************************************************************
      '* Get Flex Space Structure.                                    *
      '****************************************************************
      If DotEsf Then
        ' Three parallel semicolon lists of six entries each: the n-th name, id and reusable flag
        ' belong together, so any edit must keep all three aligned.
        PermissionProperties.Add(New GSDControl.GDTAProperty("FlexSpaceStructure", "ISO ID1 - laminated;ISO ID1 - plastics;ISO ID1 - paper;Keyring;Keywrist;Swatch Access", GSDControl.GDTAProperty.TypeEnum.TEXT, GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE))
        PermissionProperties.Add(New GSDControl.GDTAProperty("FlexSpaceStructureId", "0;1;2;3;4;5", GSDControl.GDTAProperty.TypeEnum.TEXT, GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE))
        PermissionProperties.Add(New GSDControl.GDTAProperty("FlexSpaceStructureReusable", "1;0;0;1;1;1", GSDControl.GDTAProperty.TypeEnum.TEXT, GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE))
      End If
      ' Reached only when the lookup succeeded, any OCC values were complete, and both table
      ' queries succeeded.
      GetDTAPermissionProperties = True
    Else
      GetDTAPermissionProperties = False
    End If

  End Function

  ''' <summary>
  ''' Adds the PPO columns diso, defd, stts and dbar as numeric properties for the pool joined to
  ''' the given validity and customer type.
  ''' </summary>
  Private Function GetDTAPermissionPropertiesOfPPO(ByVal SDValidity As Long, ByVal SDCustomer As Long, ByRef PermissionProperties As GSDControl.GCollectionDTAProperty) As Boolean
    Dim res As GMDBResultSet = Nothing
    ' PPO is joined to KGU on ponr and filtered by validity (ktnr) and customer type (kpnr). Both
    ' values are Long, so only digits and a possible sign enter the SQL text.
    Dim SQLQuery As String = "SELECT PPO.diso, PPO.defd, PPO.stts, PPO.dbar FROM PPO,KGU WHERE PPO.ponr=KGU.ponr AND KGU.ktnr=" & SDValidity
    SQLQuery = SQLQuery & " and KGU.kpnr=" & SDCustomer
    ' The function returns the query's success. A successful query with zero rows still returns
    ' True but adds nothing.
    GetDTAPermissionPropertiesOfPPO = GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res)
    If GetDTAPermissionPropertiesOfPPO And res.RowCount > 0 Then
      ' Values are read from the result set's current row. A NULL column adds no property, and
      ' GetAttributeCategory marks DATENFORMAT_ISO as PRIVATE and the other three as UNPRIVATE.
      InitDTAPermissionProperties(res, "DATENFORMAT_ISO", "diso", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "DATENFORMAT_DEFAULT", "defd", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "STATUS_BITMASK", "stts", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "BarcodeCodingFormat", "dbar", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)

    End If
    ' The result set is closed whether or not rows were read.
    If Not res Is Nothing Then res.Close()

  End Function

  ''' <summary>
  ''' Adds KLI columns for the validity as numeric properties. Common columns are always added; wety
  ''' chooses whether the section or the region groups are added as well.
  ''' </summary>
  Private Function GetDTAPermissionPropertiesOfKLI(ByVal SDValidity As Long, ByRef PermissionProperties As GSDControl.GCollectionDTAProperty) As Boolean

    Dim res As GMDBResultSet = Nothing
    ' Columns are read by name through rdoColumns, so the select list must name every field passed
    ' to InitDTAPermissionProperties below.
    Dim SQLQuery As String = "SELECT wety, apid ,ztty,g1nr,ponr,ztwe,likn,bbit,pnkt,gust,s1pu,s2pu,s3pu,s4pu,s5pu,s6pu,s7pu,g1nr,g2nr,g3nr,g4nr,g5nr,g6nr,g7nr,g8nr,g9nr,"
    SQLQuery &= "s1bi,s2bi,s3bi,s4bi,s5bi,s6bi,s7bi,s8bi,s09b,s10b,s11b,s12b,s13b,s14b,s15b,g1bi,g2bi,g3bi,g4bi,g5bi,g6bi,g7bi,g8bi,g9bi,"
    SQLQuery &= "g1tg,g2tg,g3tg,g4tg,g5tg,g6tg,g7tg,g8tg,g9tg,gutg,guat,flhs,flns,flvo,flna,flab,varw FROM KLI WHERE ktnr=" & SDValidity

    Dim kliwety As String
    GetDTAPermissionPropertiesOfKLI = GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res)
    ' Properties are added only when the query succeeds and returns at least one row. An empty
    ' result still returns True and adds nothing.
    If GetDTAPermissionPropertiesOfKLI And Not res Is Nothing AndAlso res.RowCount > 0 Then
      ' wety is read once and trimmed of spaces to choose the type-specific groups. NULL becomes
      ' an empty string, which matches neither group; it also makes the WERTTYP property below be
      ' skipped.
      If res.rdoColumns("wety").Value Is DBNull.Value Then
        kliwety = ""
      Else
        kliwety = CType(res.rdoColumns("wety").Value, String).Trim(" "c)
      End If
      ' These ten properties are added for every matching KLI row, in this order, before any
      ' type-specific group.
      InitDTAPermissionProperties(res, "ValidPOOL_ID", "ponr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "WERTTYP", "wety", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "APPL_ID", "apid", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "ZEITTYP", "ztty", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "ZEITWERT", "ztwe", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "LINKS_TYP", "likn", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "VIP_BITS", "bbit", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "PUNKTE", "pnkt", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "STUNDEN", "gust", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "GEBIET_1", "g1nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)

      ' Only the trimmed text 53 adds section points and bits for sections 1 to 7.
      If kliwety = "53" Then 'Sectioncredit
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_1", "s1pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_2", "s2pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_3", "s3pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_4", "s4pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_5", "s5pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_6", "s6pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "PUNKTE_SEKTION_7", "s7pu", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_1", "s1bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_2", "s2bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_3", "s3bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_4", "s4bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_5", "s5bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_6", "s6bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_SEKTION_7", "s7bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      End If


      ' Only 54 adds region bits and limits for regions 1 to 9 plus GEBIET_2 to GEBIET_6. GEBIET_1
      ' was already added for every wety value.
      If kliwety = "54" Then 'MultiCredit
        InitDTAPermissionProperties(res, "BITS_REGION_1", "g1bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_2", "g2bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_3", "g3bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_4", "g4bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_5", "g5bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_6", "g6bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_7", "g7bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_8", "g8bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "BITS_REGION_9", "g9bi", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_1", "g1tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_2", "g2tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_3", "g3tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_4", "g4tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_5", "g5tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_6", "g6tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_7", "g7tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_8", "g8tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "LIMIT_REGION_9", "g9tg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "GEBIET_2", "g2nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "GEBIET_3", "g3nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "GEBIET_4", "g4nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "GEBIET_5", "g5nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
        InitDTAPermissionProperties(res, "GEBIET_6", "g6nr", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      End If

      ' Trailing properties for every KLI row. WERT alone is read as AMOUNT, so it keeps its
      ' decimal part instead of being converted to Integer.
      InitDTAPermissionProperties(res, "GUELTIGE_TAGE", "gutg", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "GUELTIG_IN_TAGEN", "guat", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "HAUPTSAISON", "flhs", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "NEBENSAISON", "flns", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "VORMITTAG", "flvo", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "NACHMITTAG", "flna", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "ABEND", "flab", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.NUMERIC)
      InitDTAPermissionProperties(res, "WERT", "varw", PermissionProperties, GSDControl.GDTAProperty.TypeEnum.AMOUNT)
    End If

    ' The result set is closed on every path, including when the query failed and left res set.
    If Not res Is Nothing Then res.Close()


  End Function

  ''' <summary>
  ''' Turns one named column of the current result row into a keyed property of the given type and
  ''' appends it. A NULL column adds nothing, so the number of properties varies with the data.
  ''' </summary>
  Private Sub InitDTAPermissionProperties(ByVal res As GMDBResultSet, ByVal Key As String, ByVal field As String, ByRef PermissionProperties As GSDControl.GCollectionDTAProperty, ByVal Type As GSDControl.GDTAProperty.TypeEnum)
    Dim NbrVal As Integer
    Dim NbrValDbl As Decimal
    Dim Prop As GSDControl.GDTAProperty

    If Not res.rdoColumns(field).Value Is DBNull.Value Then
      Prop = New GSDControl.GDTAProperty
      Prop.Key = Key
      ' The category is decided by the property key, not by the column name.
      Prop.Category = GetAttributeCategory(Key)
      Select Case Type
        Case GSDControl.GDTAProperty.TypeEnum.NUMERIC
          ' The column value is converted to Integer and its sign dropped: a stored -15 becomes
          ' "15". A value outside Integer range fails the conversion, and Math.Abs throws
          ' OverflowException for Integer.MinValue.
          NbrVal = CType(res.rdoColumns(field).Value, Integer)
          NbrVal = Math.Abs(NbrVal)
          Prop.Value = NbrVal.ToString
        Case GSDControl.GDTAProperty.TypeEnum.AMOUNT
          ' Decimal keeps fractions: -12.50 becomes 12.50. The text comes from Decimal.ToString,
          ' which follows the current culture, so the separator may be a comma.
          NbrValDbl = CType(res.rdoColumns(field).Value, Decimal)
          NbrValDbl = Math.Abs(NbrValDbl)
          Prop.Value = NbrValDbl.ToString
        Case Else
          ' Any other type is read as text with surrounding spaces trimmed.
          Prop.Value = CType(res.rdoColumns(field).Value, String).Trim(" "c)
      End Select
      Prop.Type = Type
      ' Added without a collection key, so repeated keys are not rejected here as they would be in
      ' GetDTAProductProperties.
      PermissionProperties.Add(Prop)
    End If

  End Sub

  ''' <summary>
  ''' Maps a property key to its privacy category by exact string match: five keys are PRIVATE, and
  ''' every other name, including any new key, falls through to UNPRIVATE.
  ''' </summary>
  Private Function GetAttributeCategory(ByVal Name As String) As GSDControl.GDTAProperty.CategoryEnum

    Select Case Name
      Case "POOL_ID"
        Return GSDControl.GDTAProperty.CategoryEnum.PRIVATE
      Case "ValidPOOL_ID"
        Return GSDControl.GDTAProperty.CategoryEnum.PRIVATE
      Case "GUELTIGE_TAGE"
        Return GSDControl.GDTAProperty.CategoryEnum.PRIVATE
      Case "PUNKTE"
        Return GSDControl.GDTAProperty.CategoryEnum.PRIVATE
      Case "DATENFORMAT_ISO"
        Return GSDControl.GDTAProperty.CategoryEnum.PRIVATE
    End Select

    Return GSDControl.GDTAProperty.CategoryEnum.UNPRIVATE
  End Function

  ''' <summary>
  ''' Builds the company's location list: gates first, then the company's own resort area, then
  ''' every area reached from it through PPV. The result is GetArea's result.
  ''' </summary>
  Public Function GetDTALocationDescriptors(ByVal CompanyCode As String, ByRef LocationDescriptors As GSDControl.GCollectionLocationView) As Boolean
    Dim res As GMDBResultSet = Nothing
    Dim SQLQuery As String
    Dim LocDesc As GSDControl.LocationView
    Dim ok As Boolean
    Dim IsLiftSeparatedEntry As Boolean = False

    Dim Company As New GSDControl.GACSkiCompany
    ' An unknown company returns False before LocationDescriptors is assigned, so the caller's
    ' ByRef argument is left as passed.
    If (Not Company.Find(New GBasic.GBString(CompanyCode))) Then Return False

    SQLQuery = "SELECT ezpf FROM PPO WHERE ponr=" & Company.SDCompanyCode
    ' An ezpf of 1 on the company's PPO row limits the gate query to that company. NULL, any other
    ' value, a failed query or no row leaves gates of every company included.
    If GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res) And res.RowCount > 0 Then
      If Not res.rdoColumns("ezpf").Value Is DBNull.Value Then
        If CType(res.rdoColumns("ezpf").Value, Integer) = 1 Then
          IsLiftSeparatedEntry = True
        End If
      End If
    End If
    ' Closed before res is reused for the gate query.
    If Not res Is Nothing Then res.Close()

    '****************************************************************
    '* Get all Gates.                                               *
    '****************************************************************
    LocationDescriptors = New GSDControl.GCollectionLocationView()


    ' Gates come from GGR joined to GMI and PPO, keeping rows with fllo 0 and GMI.iszt not 0. Each
    ' description is the PPO name, a space and the gate name, and rows are ordered by PPO name.
    SQLQuery = "SELECT GGR.ntbz as LDName, PPO.pobz + ' ' + GGR.grbz as Description,GGR.grnr as Id from GGR,GMI,PPO"
    SQLQuery = SQLQuery & " WHERE GGR.grnr = GMI.grnr AND PPO.ponr=GGR.ponr AND GGR.fllo=0"
    If IsLiftSeparatedEntry Then
      SQLQuery = SQLQuery & " AND PPO.ponr=" & Company.SDCompanyCode
    End If
    SQLQuery = SQLQuery & " AND GMI.iszt <> 0 ORDER BY pobz"
    ' A failed gate query is not reported. The method goes on to the resort and area steps, and
    ' its return value depends only on GetArea.
    If GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res) Then
      Do While Not res.EOF
        LocDesc = New GSDControl.LocationView()
        Dim gbstr As New GBString
        ' Each column is passed through GBString.SQLToVB before its value is copied into the view.
        gbstr.SQLToVB(res.rdoColumns("Id").Value)
        LocDesc.Id = gbstr.Value
        gbstr.SQLToVB(res.rdoColumns("LDName").Value)
        LocDesc.Name = gbstr.Value
        gbstr.SQLToVB(res.rdoColumns("Description").Value)
        LocDesc.Description = gbstr.Value
        LocDesc.Type = "Gate"
        ' Ids already present are skipped, so the first row for a gate id wins and duplicates
        ' produced by the join are dropped.
        If Not LocationDescriptors.ExistItem(LocDesc.Id) Then
          LocationDescriptors.Add(LocDesc, LocDesc.Id)
        End If
        res.MoveNext()
      Loop
    End If
    If Not res Is Nothing Then res.Close()

    '****************************************************************
    '* Add my dearest LocationId               *
    '****************************************************************
    LocDesc = New GSDControl.LocationView
    ' The company itself is added as an Area whose id, name and description come from
    ' SDCompanyCode. For example, code 12 gives id "12" and name "Resort 12", unless a gate
    ' already holds id "12".
    LocDesc.Id = Company.SDCompanyCode.ToString()
    LocDesc.Name = "Resort " & Company.SDCompanyCode.ToString()
    LocDesc.Description = "Resort " & Company.SDCompanyCode.ToString()
    LocDesc.Type = "Area"
    If Not LocationDescriptors.ExistItem(LocDesc.Id) Then
      LocationDescriptors.Add(LocDesc, LocDesc.Id)
    End If

    '****************************************************************
    '* Get all Areas, recursively.                                  *
    '****************************************************************
    ok = GetArea(Company.SDCompanyCode, LocationDescriptors)
    ' The result is what GetArea returns for the whole walk, not the result of the gate query.
    Return ok
  End Function

  ''' <summary>
  ''' Adds every PPO linked through PPV.spnr to the given code as an Area, then calls itself on each
  ''' child code found. The walk is depth first and runs after the current level's rows have been
  ''' read.
  ''' </summary>
  Private Function GetArea(ByVal SDDomainCode As Integer, ByRef LocDesc As GSDControl.GCollectionLocationView) As Boolean
    Dim res As GMDBResultSet = Nothing
    Dim SQLQuery As String
    Dim LocDescription As GSDControl.LocationView
    Dim CollInt As New GBasic.GCollectionInteger
    Dim ok As Boolean

    SQLQuery = "SELECT PPV.ponr, PPO.pobz FROM PPV, PPO WHERE PPV.ponr = PPO.ponr AND PPV.spnr=" & SDDomainCode
    ok = GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res)
    If ok Then
      While Not res.EOF
        LocDescription = New GSDControl.LocationView
        Dim GBvar As New GBString
        ' Id
        GBvar.SQLToVB(res.rdoColumns("ponr").Value)
        LocDescription.Id = GBvar.Value
        GBvar.SQLToVB(res.rdoColumns("pobz").Value)
        LocDescription.Name = GBvar.Value
        ' The PPO name is used as both name and description of the area.
        LocDescription.Description = GBvar.Value
        LocDescription.Type = "Area"
        ' Child codes are collected first and visited only after res is closed, so no result set
        ' stays open while the recursion runs.
        CollInt.Add(CInt(res.rdoColumns("ponr").Value))
        ' Deduplication by id keeps the first occurrence, so an area reached through several
        ' parents appears once, though the recursion still visits its children each time it is
        ' reached.
        If Not LocDesc.ExistItem(LocDescription.Id) Then
          LocDesc.Add(LocDescription, LocDescription.Id)
        End If
        res.MoveNext()
      End While
    End If
    ' A failed query leaves CollInt empty, so the loop below does nothing and False is returned.
    If Not res Is Nothing Then res.Close()

    For Each index As Integer In CollInt
      ' ok is overwritten by each child call, so the value returned reflects only the last call at
      ' this level. With no children it is this level's query result.
      ok = GetArea(index, LocDesc)
    Next

    Return ok
  End Function

  ''' <summary>
  ''' Validates a product for a client in fixed steps and returns a ValidationView whose ErrorCode
  ''' names the first failing step, 2 to 7, or 0 when all pass.
  ''' </summary>
  Public Function CheckDTAParameters(ByVal CompanyCode As String, ByVal Filter As GSDControl.GProductFilter, ByVal ClientId As Integer) As GSDControl.ValidationView
    Dim res As GMDBResultSet = Nothing
    Dim RecNbr As Integer
    Dim SQLQuery As String
    Dim vv As New GSDControl.ValidationView
    Dim Answer As GSDControl.GFindControlDataSki370Answer = Nothing

    '*******************************************************
    '* 2: Does the product exist?                          *
    '*******************************************************
    Dim Request As New GDevice.GRequest

    Request.CompanyCode.Value = Filter.Ticket.CompanyCode.Value
    Request.TicketCode.Value = Filter.Ticket.Code.Value & Filter.TicketUsage.ToString
    If (Filter.ContractCustomer Is Nothing) Then
      Request.ContractCustomerCode.Value = ""
    Else
      Request.ContractCustomerCode.Value = Filter.ContractCustomer.Code.Value
    End If
    If (Filter.PriceGroup Is Nothing) Then
      Request.PriceGroupCode.Value = ""
    Else
      Request.PriceGroupCode.Value = Filter.PriceGroup.Code.Value
    End If
    ' A failed lookup returns error 2. Answer is read only after this check passes.
    vv.Value = GGlobal.GGSDC.FindControlData(Request, Request.TicketCode.Value, Answer)
    If vv.Value = False Then
      vv.ErrorCode = "2"
      Return vv
    End If

    '*******************************************************
    '* 3: Does the validity exist in the vaildity default  *
    '*    file?                                            *
    '*******************************************************
    SQLQuery = "SELECT * FROM KLI WHERE ktnr=" & Answer.ACSkiValidity.SDInternalRef
    ' RecNbr is filled by ExecuteQueryWithResult, and the result set is closed at once because
    ' only the count is used. Exactly one KLI row for the validity is required; otherwise error 3.
    GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
    If Not res Is Nothing Then res.Close()
    If RecNbr <> 1 Then
      vv.Value = False
      vv.ErrorCode = "3"
      Return vv
    End If

    '*******************************************************
    '* 4: Is validity valid for client?                    *
    '*******************************************************
    SQLQuery = "SELECT * FROM TTU WHERE ggnr=" & ClientId
    SQLQuery = SQLQuery & " AND ktnr=" & Answer.ACSkiValidity.SDInternalRef
    GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
    If Not res Is Nothing Then res.Close()
    ' With no direct TTU row for this client and validity, the count from a second query through
    ' KKZ replaces it. One or more rows from either query passes.
    If RecNbr = 0 Then
      'If no answer then AC use standard ticket from device.
      SQLQuery = "SELECT * FROM KKZ,TTU WHERE TTU.kgnr = KKZ.kgnr AND TTU.ggnr=" & ClientId
      SQLQuery = SQLQuery & " AND KKZ.ktnr=" & Answer.ACSkiValidity.SDInternalRef
      GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
      If Not res Is Nothing Then res.Close()
    End If
    If RecNbr < 1 Then
      vv.Value = False
      vv.ErrorCode = "4"
      Return vv
    End If
    '*******************************************************
    '* 5: Does the customer type exist?                    *
    '*******************************************************
    SQLQuery = "SELECT * FROM KRE WHERE kpnr=" & Answer.ACSkiCustomerType.SDInternalRef
    GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
    If Not res Is Nothing Then res.Close()
    ' Exactly one KRE row for the customer type is required; otherwise error 5.
    If RecNbr <> 1 Then
      vv.Value = False
      vv.ErrorCode = "5"
      Return vv
    End If

    '*******************************************************
    '* 6: Is the customer type valid for the client?       *
    '*******************************************************
    SQLQuery = "SELECT * FROM TTU WHERE ggnr=" & ClientId
    SQLQuery = SQLQuery & " AND kpnr=" & Answer.ACSkiCustomerType.SDInternalRef
    GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
    If Not res Is Nothing Then res.Close()
    ' Unlike step 4, any count other than exactly one direct row triggers the KPZ fallback, whose
    ' count then decides. For example, two direct rows and zero fallback rows give error 6.
    If RecNbr <> 1 Then
      'If no answer then AC use standard ticket from device.
      SQLQuery = "SELECT * FROM KPZ,TTU WHERE TTU.pgnr = KPZ.pgnr AND TTU.ggnr=" & ClientId
      SQLQuery = SQLQuery & " AND KPZ.kpnr=" & Answer.ACSkiCustomerType.SDInternalRef
      GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr)
      If Not res Is Nothing Then res.Close()
    End If
    If RecNbr < 1 Then
      vv.Value = False
      vv.ErrorCode = "6"
      Return vv
    End If
    '*******************************************************
    '* 7: If validity controlled in occ,                   *
    '*    then check necessary ppo are present             *
    '*******************************************************
    If Answer.ACSkiValidity.IsOcc Then
      ' These are the same five values that GetDTAPermissionProperties requires for OCC
      ' validities; any missing one gives error 7.
      If Not Answer.ACSkiCustomerType.UserType.HasValue OrElse _
        Not Answer.ACSkiDomainTicket.RegionId.HasValue OrElse _
        Not Answer.ACSkiDomainTicket.UsageDomain.HasValue OrElse _
        Not Answer.ACSkiTicket.RestrictionId.HasValue OrElse _
        Not Answer.ACSkiTicket.TicketId.HasValue Then

        vv.Value = False
        vv.ErrorCode = "7"
        Return vv
      End If
    End If
    ' Every earlier check returns as soon as it fails, so reaching here means steps 2 to 7 all
    ' passed.
    vv.Value = True
    vv.ErrorCode = "0"
    Return vv
  End Function

  ''' <summary>
  ''' Gets the CashDesk, assigned to the Gate
  ''' </summary>
  ''' <param name="DTAClientID"></param>
  ''' <param name="SDCompanyID">Return the Company Id for the Gate</param>
  ''' <returns>Returns the CashDeskId</returns>
  ''' <remarks></remarks>
  Public Function GetDTACashDeskOfPermission(ByVal DTAClientID As String, ByRef SDCompanyID As String) As Integer
    Dim res As GMDBResultSet = Nothing
    Dim SQLQuery As String
    Dim RecNbr As Integer
    Dim SDCompanyCode As Short

    ' GKI, GGR and GLO are joined on the gate number to find the cash desk and pool of the gate
    ' whose GLO.coid equals the client id.
    SQLQuery = "SELECT GKI.kanr, GGR.ponr FROM GKI,GGR,GLO"
    SQLQuery &= " WHERE GKI.grnr=GGR.grnr AND GLO.grnr=GGR.grnr"
    SQLQuery = SQLQuery & " AND GLO.coid = " & ToSqlNumber(DTAClientID)
    ' RecNbr first holds the row count and is then reused for the cash desk number. A failed query
    ' or any count other than one returns -1.
    If GGlobal.GGSD370.ExecuteQueryWithResult(SQLQuery, res, RecNbr) AndAlso RecNbr = 1 Then
      RecNbr = CType(res.rdoColumns("kanr").Value, Integer)
      SDCompanyCode = CType(res.rdoColumns("ponr").Value, Short)
    Else
      RecNbr = -1
    End If
    If Not res Is Nothing Then res.Close()
    ' The domain lookup and the SDCompanyID assignment run on every path. When no single row
    ' matched, SDCompanyCode still holds its default 0, and that is the code looked up.
    Dim Company As New GSDControl.GACSkiDomain
    Company.Find(SDCompanyCode)
    SDCompanyID = Company.SDCompanyID.ToString
    Return RecNbr
  End Function

  ''' <summary>
  ''' Gets the CashDesk, assigned to the Gate
  ''' </summary>
  ''' <param name="TicketSellerName">TicketsallerName</param>
  ''' <param name="SDCompanyID">Return the Company Id for the Gate</param>
  ''' <returns>Returns the CashDeskId</returns>
  ''' <remarks></remarks>
  Public Function GetDTACashDeskId(ByVal TicketSellerName As String, ByRef SDCompanyID As String) As Integer
    Dim res As GMDBResultSet = Nothing
    Dim SQLQuery As String
    Dim RecNbr As Integer = -1
    Dim SDCompanyCode As Short

    SQLQuery = "SELECT GKI.kanr, GGR.ponr FROM GKI,GGR WHERE GKI.grnr=GGR.grnr"
    ' The seller name is compared as a number with the gate number GKI.grnr.
    SQLQuery = SQLQuery & " AND GKI.grnr = " & ToSqlNumber(TicketSellerName)
    If GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res) Then
      ' Only exactly one row sets both the return value and SDCompanyID. Otherwise -1 is returned
      ' and SDCompanyID keeps the value the caller passed.
      If Not res Is Nothing AndAlso res.RowCount = 1 Then
        RecNbr = CType(res.rdoColumns("kanr").Value, Integer)
        SDCompanyCode = CType(res.rdoColumns("ponr").Value, Short)

        Dim Company As New GSDControl.GACSkiDomain
        Company.Find(SDCompanyCode)
        SDCompanyID = Company.SDCompanyID.ToString
      End If
    End If
    If Not res Is Nothing Then res.Close()
    Return RecNbr
  End Function

  ''' <summary>
  ''' Returns, as text, the gate number of the one GGR gate with iskc = 1 that matches the given
  ''' cash desk, client group and emitter (PPO.gsnr).
  ''' </summary>
  Friend Function GetWebCashDeskConfig(ByVal EmitterId As String, ByVal ClientId As String, ByVal TicketSellerId As String) As String
    Dim res As GMDBResultSet = Nothing
    Dim SQLQuery As String
    Dim TicketSeller As String = String.Empty

    SQLQuery = "SELECT GGR.grnr FROM GKI,GGR,GGG,PPO"
    SQLQuery = SQLQuery & " WHERE GKI.grnr = GGR.grnr AND GGG.ggnr = GGR.ggnr AND GGR.iskc = 1"
    SQLQuery = SQLQuery & " AND GKI.kanr = " & ToSqlNumber(TicketSellerId)
    SQLQuery = SQLQuery & " AND GGG.ggnr = " & ToSqlNumber(ClientId)
    SQLQuery = SQLQuery & " AND GGR.ponr = PPO.ponr AND PPO.gsnr = " & ToSqlNumber(EmitterId)
    If GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(SQLQuery, res) Then
      ' No match, several matches or a failed query return an empty string.
      If Not res Is Nothing AndAlso res.RowCount = 1 Then
        TicketSeller = res.rdoColumns("grnr").Value.ToString
      End If
    End If
    If Not res Is Nothing Then res.Close()
    Return TicketSeller
  End Function

  ' Only whole numbers go into the SQL text; anything else matches no row.
  Private Function ToSqlNumber(ByVal value As String) As String
    Dim number As Long
    ' Long.TryParse accepts surrounding spaces and a leading sign, so " 42 " becomes "42", while
    ' "4.2" or "abc" becomes NULL. Invariant-culture output keeps any culture-specific formatting
    ' out of the SQL text.
    If Long.TryParse(value, number) Then
      Return number.ToString(CultureInfo.InvariantCulture)
    End If
    Return "NULL"
  End Function
End Class
