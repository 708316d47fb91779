' Reads ride records from the EEL table and turns each row into a GRideView, either for invoicing
' or as one card's ride history. For invoicing, GetRideForInvoicing first fills a per-company
' temporary filter table through InitializeTmp_Filter, and GetRides then joins EEL with that table
' over the date range. GetRideHistory parses the card serial, queries EEL joined with GGR, and
' takes ticket codes from the filter or from a per-instance cache. CreateDone is Shared and so
' spans every instance, while the index probe flags and both caches belong to one GMRide. Failures
' return Nothing rather than an empty collection.
Imports GBasic
Imports GSDControl

Friend Class GMRide
  Private m_AC As GAccessControlSki370

  ''' <summary>
  ''' Result of the one-time probe query in GetRideHistory; when True, later history queries add the
  ''' EEL_DT_spnr_IDX index hint.
  ''' </summary>
  Private IsIndexOnEEL As Boolean = False
  ''' <summary>
  ''' Set before the probe runs, so a failed probe is not retried by this instance and the hint
  ''' stays off.
  ''' </summary>
  Private IsIndexOnEEL_Initialised As Boolean = False

  ''' <summary>
  ''' Domain lookups keyed by domain code string; only domains that were found are stored.
  ''' </summary>
  Private Domains As New GGenericCollection(Of GACSkiDomain)
  ''' <summary>
  ''' Keyed by "PersonSD-ValiditySD", for example "3-17". Misses are not stored, so an unknown pair
  ''' is looked up again on every row.
  ''' </summary>
  Private TicketCodes As New GGenericCollection(Of GTicketCodeUsage)

  ''' <summary>
  ''' Company codes whose filter table this process has made. The first call for a company drops
  ''' and recreates its filter table; later calls only truncate it.
  ''' </summary>
  Private Shared CreateDone As New List(Of String)

  Public Sub New(ByVal AccessControl As GAccessControlSki370)
    m_AC = AccessControl
  End Sub

  ''' <summary>
  ''' Returns Nothing when RideFilters is Nothing or when filling the filter table or running the
  ''' query fails. An empty filter collection returns an empty collection without touching the
  ''' database, so callers must tell Nothing apart from empty.
  ''' </summary>
  Public Function GetRideForInvoicing(CompanyCode As String, _
                                          ByVal StartDate As Date, ByVal EndDate As Date, _
                                           ByVal Mode As IRide.RideForInvoicingModeEnum, _
                                           ByVal RideFilters As GCollectionGRideFilter) As GCollectionGRideView

    If RideFilters Is Nothing Then Return Nothing
    If RideFilters.Count = 0 Then Return New GCollectionGRideView()

    Dim RideVw As New GCollectionGRideView()
    Dim Res As Boolean

    ' The filter table must be filled first, because GetRides joins EEL against it and keeps only
    ' the rows that match.
    Res = InitializeTmp_Filter(RideFilters, CompanyCode)

    If Res Then
      Res = GetRides(CompanyCode, StartDate, EndDate, Mode, RideVw)
    End If

    If Res = False Then
      Return Nothing
    End If

    Return RideVw
  End Function

  ''' <summary>
  ''' The first call for a company in this process drops and recreates its table, and later calls
  ''' truncate it. Filters are then inserted one at a time, and the first failed insert stops the
  ''' loop and returns False.
  ''' </summary>
  Private Function InitializeTmp_Filter(ByVal RideFilters As GCollectionGRideFilter, CompanyCode As String) As Boolean
    Dim Res As Boolean = True

    If CreateDone.Contains(CompanyCode) Then
      Res = GGlobal.GGSD370.TruncateTmp_Filter(CompanyCode)
    Else
      ' The drop result is ignored and Res is still True, so creation is attempted even when there
      ' was no table to drop.
      GGlobal.GGSD370.DropTmp_Filter(False, CompanyCode)
      If Res = True Then
        Res = GGlobal.GGSD370.CreateTmp_Filter(CompanyCode)
      End If

      CreateDone.Add(CompanyCode)
    End If

    For Each Filter As GRideFilter In RideFilters
      If Res = True Then
        Res = GGlobal.GGSD370.AddNewEntryInTmp_Filter(Filter, False, CompanyCode)
      Else
        Exit For
      End If
    Next

    Return Res
  End Function

  ''' <summary>
  ''' Appends rows to RideViews in query order and returns False without adding rows if the query
  ''' fails. Both date bounds are inclusive.
  ''' </summary>
  Private Function GetRides(CompanyCode As String, ByVal StartDate As Date, ByVal EndDate As Date, _
                            ByVal Mode As IRide.RideForInvoicingModeEnum, ByRef RideViews As GCollectionGRideView) As Boolean
    Dim Res As Boolean
    Dim StartD As GBasic.GBDate = New GBasic.GBDate(StartDate)
    Dim EndD As GBasic.GBDate = New GBasic.GBDate(EndDate)
    Dim rs As GMDBResultSet = Nothing
    Dim strSQL As String
    Dim NewVw As GRideView
    Dim Tfname As String

    Tfname = "tmp_Filter_" + GGlobal.GGSD370.GetNomTable(CompanyCode)

    ' Style 112 turns the date into yyyymmdd text. AllDay groups by that day, giving one row per
    ' day for each card, permission and ticket combination. The other mode drops the date from the
    ' grouping and keeps min(date), so a card that rides on days 2 and 5 gives two rows in AllDay
    ' but one row dated day 2 otherwise.
    If Mode = IRide.RideForInvoicingModeEnum.AllDay Then
      strSQL = " SELECT convert(varchar(12), EEL.date,112) as date,"

      strSQL += " EEL.psnr, EEL.ktnr, EEL.kpnr, " + Tfname + ".chid," + Tfname + ".kcnr,"
      strSQL += Tfname + ".PriceGroupCompanyCode," + Tfname + ".PriceGroupCode, "
      strSQL += Tfname + ".TicketCompanyCode, " + Tfname + ".TicketCode, " + Tfname + ".Usage,"
      strSQL += Tfname + ".Voucher, " + Tfname + ".PermissionId"

      strSQL += " FROM EEL," + Tfname
      strSQL += " WHERE EEL.chid = " + Tfname + ".chid"
      strSQL += " AND EEL.kcnr = " + Tfname + ".kcnr"
      strSQL += " AND EEL.psnr = " + Tfname + ".psnr"
      strSQL += " AND EEL.date >= " + StartD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)
      strSQL += " AND EEL.date <= " + EndD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)
      strSQL += " GROUP BY convert(varchar(12), EEL.date,112), convert(varchar(12), EEL.date,103),"
      strSQL += Tfname + ".chid," + Tfname + ".kcnr, EEL.psnr, EEL.ktnr, EEL.kpnr,"
      strSQL += Tfname + ".PriceGroupCompanyCode, " + Tfname + ".PriceGroupCode,"
      strSQL += Tfname + ".TicketCompanyCode, " + Tfname + ".TicketCode, " + Tfname + ".Usage,"
      strSQL += Tfname + ".Voucher," + Tfname + ".PermissionId"
      strSQL += " ORDER BY convert(varchar(12), EEL.date,112), EEL.ktnr, EEL.kpnr"
    Else
      strSQL = " SELECT min(convert(varchar(12), EEL.date,112)) as date,"

      strSQL += " EEL.psnr, EEL.ktnr, EEL.kpnr, " + Tfname + ".chid," + Tfname + ".kcnr,"
      strSQL += Tfname + ".PriceGroupCompanyCode," + Tfname + ".PriceGroupCode, "
      strSQL += Tfname + ".TicketCompanyCode, " + Tfname + ".TicketCode, " + Tfname + ".Usage,"
      strSQL += Tfname + ".Voucher, " + Tfname + ".PermissionId"

      strSQL += " FROM EEL," + Tfname
      strSQL += " WHERE EEL.chid = " + Tfname + ".chid"
      strSQL += " AND EEL.kcnr = " + Tfname + ".kcnr"
      strSQL += " AND EEL.psnr = " + Tfname + ".psnr"
      strSQL += " AND EEL.date >= " + StartD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)
      strSQL += " AND EEL.date <= " + EndD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)

      strSQL += " GROUP BY " + Tfname + ".chid," + Tfname + ".kcnr, EEL.psnr, EEL.ktnr, EEL.kpnr,"
      strSQL += Tfname + ".PriceGroupCompanyCode, " + Tfname + ".PriceGroupCode,"
      strSQL += " " + Tfname + ".TicketCompanyCode, " + Tfname + ".TicketCode, " + Tfname + ".Usage,"
      strSQL += Tfname + ".Voucher," + Tfname + ".PermissionId"
      ' [date] is the alias of min(...) above; as yyyymmdd text it sorts in calendar order.
      strSQL += " ORDER BY [date], EEL.ktnr, EEL.kpnr"
    End If

    Res = GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(strSQL, rs)
    If Res = True Then
      While rs.EOF = False
        ' "date" is yyyymmdd text: characters 0 to 3 are the year, 4 and 5 the month, and the rest
        ' the day.
        Dim MyDate As String = CStr(GBasic.GBString.ConvertFromSQL(rs.rdoColumns("date").Value))
        Dim ChipId As Integer = 0
        Dim CardNumber As New GBasic.GBString

        NewVw = New GRideView
        NewVw.CompanyCode = CompanyCode
        ' Trim removes the space padding that fixed-width text columns return.
        NewVw.PriceGroupCode = CStr(rs.rdoColumns("PriceGroupCode").Value).Trim(" ")
        NewVw.PriceGroupCompanyCode = CStr(rs.rdoColumns("PriceGroupCompanyCode").Value).Trim(" ")
        NewVw.RideDate = New Date(CInt(MyDate.Substring(0, 4)), CInt(MyDate.Substring(4, 2)), CInt(MyDate.Substring(6)))
        NewVw.TicketCode = CStr(rs.rdoColumns("TicketCode").Value).Trim(" ")
        NewVw.TicketCompanyCode = CStr(rs.rdoColumns("TicketCompanyCode").Value).Trim(" ")

        ChipId = CInt(rs.rdoColumns("chid").Value)
        CardNumber.SQLToVB(rs.rdoColumns("kcnr").Value)

        ' Builds "chid-kcnr", for example chip 12 and card 345 give "12-345", the same form that
        ' GetRideHistory splits on '-'.
        NewVw.CardSerialNumber = ChipId.ToString & "-" & CardNumber.Value

        NewVw.Usage = CShort(rs.rdoColumns("Usage").Value)

        ' Voucher and PermissionId are optional, and a NULL column leaves the GRideView default in
        ' place.
        If rs.rdoColumns("Voucher").Value IsNot DBNull.Value Then _
            NewVw.Voucher = CStr(rs.rdoColumns("Voucher").Value)

        If rs.rdoColumns("PermissionId").Value IsNot DBNull.Value Then _
            NewVw.PermissionId = CStr(rs.rdoColumns("PermissionId").Value)

        RideViews.Add(NewVw)
        rs.MoveNext()
      End While
      rs.Close()
      Res = True
    Else
      Res = False
    End If
    Return Res
  End Function

  ''' <summary>
  ''' A psnr with four dash-separated parts loses its first part, so "7-1-22-900" becomes
  ''' "1_22_900". Any other psnr just has its dashes turned into underscores, so "1-22-900" also
  ''' becomes "1_22_900".
  ''' </summary>
  Private Function PsnrToUpid(psnr As String) As String
    Dim parts = psnr.Split("-"c)

    If parts.Length = 4 Then
      Return String.Join("_", parts, 1, 3)
    End If

    Return psnr.Replace("-", "_")
  End Function

  ''' <summary>
  ''' Reverses PsnrToUpid: "1_22_900" becomes "1-22-900", prefixed as "12-1-22-900" for chip 12. It
  ''' returns an empty string unless there are exactly three parts and the first two parse as
  ''' integers. Parsing drops leading zeros, so "01_022_900" gives "1-22-900", while the third part
  ''' is kept as it is.
  ''' </summary>
  Private Function MakePsnrFromChipIdAndUpid(chipId As Integer, upid As String) As String
    Dim parts = upid.Split("_"c)
    If (parts.Length <> 3) Then
      Return String.Empty
    End If

    Dim regionId As Integer = 0
    If Int32.TryParse(parts(0), regionId) = False Then
      Return String.Empty
    End If

    Dim companyNumber As Integer = 0
    If Int32.TryParse(parts(1), companyNumber) = False Then
      Return String.Empty
    End If

    upid = regionId.ToString() + "-" + companyNumber.ToString() + "-" + parts(2)

    ' With OCC in use, a psnr issued in the configured region carries no chip prefix, which is the
    ' three-part form PsnrToUpid accepts.
    If GGlobal.GGSDC.UseOcc AndAlso regionId = GGlobal.GGSDC.CommonConfig.RegionId Then
      Return upid
    End If

    Return chipId & "-" + upid
  End Function

  ''' <summary>
  ''' Accepts only ASCII 0-9 and rejects null or empty input. Callers use it on values that go into
  ''' the SQL text without quotes.
  ''' </summary>
  Private Shared Function IsDigitsOnly(ByVal Value As String) As Boolean
    If String.IsNullOrEmpty(Value) Then Return False

    For Each Ch As Char In Value
      If Ch < "0"c OrElse Ch > "9"c Then Return False
    Next

    Return True
  End Function

  ''' <summary>
  ''' Returns Nothing for an empty or malformed serial, non-numeric serial parts, a bad permission
  ''' part or a failed query. Otherwise it returns the card's rides ordered by date, terminal and
  ''' position number, which may be an empty collection.
  ''' </summary>
  Public Function GetRideHistory(ByVal CompanyCode As String,
                                  ByVal StartDate As Date, ByVal EndDate As Date, ByVal RideFilter As GRideFilter) _
                                  As GCollectionGRideView
    Dim RideVws As New GCollectionGRideView()
    Dim StrSQL As String
    Dim StartD As GBasic.GBDate = New GBasic.GBDate(StartDate)
    Dim EndD As GBasic.GBDate = New GBasic.GBDate(EndDate)
    Dim rs As GMDBResultSet = Nothing
    Dim NewVw As GRideView
    Dim Temp() As String
    Dim CardID As String
    Dim CardSN As String
    Dim Domain As New GACSkiDomain

    If RideFilter.CardSerialNumber = "" Then
      Return Nothing
    End If

    ' A serial without '-' returns here too. Any parts after the second are ignored.
    Temp = RideFilter.CardSerialNumber.Split("-"c)
    If Temp.Length < 2 Then
      Return Nothing
    End If
    CardID = Temp(0)
    CardSN = Temp(1)

    If IsDigitsOnly(CardID) = False OrElse IsDigitsOnly(CardSN) = False Then
      Return Nothing
    End If

    ' Runs a TOP 10 query that uses the index hint. Success means the index can be used, and the
    ' outcome is kept for this instance's later queries.
    If IsIndexOnEEL_Initialised = False Then
      IsIndexOnEEL_Initialised = True
      StrSQL = " SELECT TOP 10 date, lfnr, ktnr, kpnr, ktka, ponr, repu, anpu"
      StrSQL += " FROM EEL WITH (index(EEL_DT_spnr_IDX))"
      IsIndexOnEEL = GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(StrSQL, rs)
      If rs IsNot Nothing Then
        rs.Close()
      End If

    End If

    StrSQL = " SELECT EEL.date, EEL.ktnr, EEL.kpnr, EEL.repu, EEL.anpu, EEL.psnr, GGR.grbz"
    StrSQL += " FROM GGR, EEL"
    If IsIndexOnEEL Then
      StrSQL += " WITH (index(EEL_DT_spnr_IDX))"
    End If
    StrSQL += " WHERE EEL.chid = " + CardID
    StrSQL += " AND EEL.grnr=GGR.grnr"
    ' Chip id 12 matches the card number against lfnr and filters the permission through ponr and
    ' ktka. Every other chip id uses kcnr and psnr.
    If CardID = "12" Then
      StrSQL += " AND EEL.lfnr= " + CardSN

      If RideFilter.PermissionId <> "" Then
        ' A three-part PermissionId such as "5_40_900" maps company id 5 to its domain code for
        ' ponr and uses 40 for ktka, and the third part is ignored. Any other part count applies
        ' no permission filter, and an unknown company leaves out the ponr condition.
        Temp = RideFilter.PermissionId.Split("_"c)

        If Temp.Length = 3 Then
          If Domain.FindByCompanyID(CInt(Temp(0))) = True Then
            StrSQL += " AND EEL.ponr = " & CInt(Domain.SDDomainCode)
          End If

          If IsDigitsOnly(Temp(1)) = False Then
            Return Nothing
          End If

          StrSQL += " AND EEL.ktka = " + Temp(1)
        End If
      End If
    Else
      StrSQL += " AND EEL.kcnr = " + CardSN

      If String.IsNullOrEmpty(RideFilter.PermissionId) = False Then
        ' The underscore form is converted back to the psnr stored in EEL and passed through
        ' VBtoSQL, unlike the unquoted numeric values.
        Dim permissionId = MakePsnrFromChipIdAndUpid(CInt(CardID), RideFilter.PermissionId)
        StrSQL += " AND EEL.psnr=" + GBasic.GBString.VBtoSQL(permissionId)
      End If
    End If
    StrSQL += " AND EEL.date >= " + StartD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)
    StrSQL += " AND EEL.date <= " + EndD.DateTimeVBtoSQL(GGlobal.GGSD370.BaseType)
    StrSQL += " ORDER BY EEL.date, EEL.ktnr, EEL.kpnr"

    If GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(StrSQL, rs) Then
      Dim TmpDate As New GBasic.GBDate

      While Not rs.EOF
        NewVw = New GRideView
        NewVw.CompanyCode = CompanyCode
        NewVw.CardSerialNumber = RideFilter.CardSerialNumber
        TmpDate.SQLToVB(rs.rdoColumns("date").Value)
        NewVw.RideDate = TmpDate.Value
        NewVw.Location = CStr(rs.rdoColumns("grbz").Value).Trim(" ")
        NewVw.DebitCredit = CStr(rs.rdoColumns("anpu").Value).Trim(" ")

        ' An anpu of "0" means no points were debited, so both the debit and remaining columns are
        ' blanked. Otherwise Remaining comes from repu.
        If NewVw.DebitCredit = "0" Then
          NewVw.DebitCredit = ""
          NewVw.Remaining = ""
        Else
          NewVw.Remaining = CStr(rs.rdoColumns("repu").Value).Trim(" ")
        End If
        ' The filter's PermissionId is echoed back when it is given; otherwise it is rebuilt from
        ' the row's psnr.
        If RideFilter.PermissionId <> "" Then
          NewVw.PermissionId = RideFilter.PermissionId
        Else
          Dim pSn As String = GBasic.GBString.ConvertFromSQL(rs.rdoColumns("psnr").Value)
          NewVw.PermissionId = PsnrToUpid(pSn)
        End If

        ' Ticket data comes from the filter when a code is given. Otherwise it is looked up by
        ' kpnr and ktnr, and a miss leaves the ticket fields unset.
        If RideFilter.TicketCode <> "" Then
          NewVw.TicketCode = RideFilter.TicketCode
          NewVw.TicketCompanyCode = RideFilter.TicketCompanyCode
          NewVw.Usage = RideFilter.Usage
        Else
          Dim TkCodUs As GTicketCodeUsage

          TkCodUs = FindTicketCodeInCache(CInt(rs.rdoColumns("kpnr").Value), CInt(rs.rdoColumns("ktnr").Value))
          If TkCodUs IsNot Nothing Then
            NewVw.TicketCode = TkCodUs.Code
            NewVw.TicketCompanyCode = TkCodUs.CompanyCode
            NewVw.Usage = TkCodUs.Usage
          End If
        End If

        RideVws.Add(NewVw)
        rs.MoveNext()
      End While

      If rs IsNot Nothing Then
        rs.Close()
      End If
      Return RideVws
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' CShort throws if DomainCode is not numeric. A domain that is not found is not cached and is
  ''' searched again on the next call.
  ''' </summary>
  Private Function FindAcSkiDomainInCache(ByVal DomainCode As String) As GACSkiDomain
    If Domains.ExistItem(DomainCode) Then
      Return Domains.FindItem(DomainCode)
    Else
      Dim AcSkiDom As New GACSkiDomain

      If AcSkiDom.Find(CShort(DomainCode)) Then
        Domains.Add(AcSkiDom, DomainCode)
        Return AcSkiDom
      Else
        Return Nothing
      End If
    End If
  End Function

  ''' <summary>
  ''' Only the first ticket of the FindG7Link answer is used and cached. A missing or empty ticket
  ''' list returns Nothing and leaves the cache unchanged.
  ''' </summary>
  Private Function FindTicketCodeInCache(ByVal PersonSD As Integer, ByVal ValiditySD As Integer) As GTicketCodeUsage
    Dim TkCodUsage As GTicketCodeUsage
    Dim TkCodUsageAns As GSDControl.GDeclaration.FindG7LinkAnswer

    If TicketCodes.ExistItem(PersonSD.ToString & "-" & ValiditySD.ToString) Then
      Return TicketCodes.FindItem(PersonSD.ToString & "-" & ValiditySD.ToString)
    Else
      TkCodUsageAns = GGlobal.GGSDC.FindG7Link(PersonSD, ValiditySD)

      If TkCodUsageAns.Tickets Is Nothing Then Return Nothing

      If TkCodUsageAns.Tickets.Count > 0 Then
        TkCodUsage = New GTicketCodeUsage

        TkCodUsage.Code = TkCodUsageAns.Tickets.Item(0).Code
        TkCodUsage.CompanyCode = TkCodUsageAns.Tickets.Item(0).CompanyCode
        TkCodUsage.Usage = TkCodUsageAns.Tickets.Item(0).Usage
        TicketCodes.Add(TkCodUsage, PersonSD.ToString & "-" & ValiditySD.ToString)

        Return TkCodUsage
      Else
        Return Nothing
      End If
    End If
  End Function
End Class
