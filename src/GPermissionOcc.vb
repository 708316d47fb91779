' Turns a decoded OCC data carrier into a permission view. The constructor copies layer and OCC
' data into the inherited properties, sets the status from the checksum and layer status, resolves
' the cash desk, and then calls InitG7Ticket to look up labels and G7 links. TicketPermissionType
' is derived from the ticket type and unit, and it decides what RemainingCredit, IsValid and
' GetDisplayProperties report. Paylater, refund, reload and more-info all return False or Nothing.
Imports GBasic
Imports GData
Imports GSDControl

<Serializable>
Public Class GPermissionOcc
  Inherits PermissionView
  ''' <summary>
  ''' Kept after construction because TicketPermissionType, RemainingCredit, IsValid and
  ''' GetDisplayProperties read it later. It is serialized along with the view.
  ''' </summary>
  Private occdata As GKDLibCS.Coding.Ski.OCCData

  Public Sub New(decode As GKDLibCS.Coding.Ski.DecodeOcc)
    MyBase.New(New GSDControl.DataCarrierIdView(decode.Layer.DataCarrier.Descriptor))
    Dim rflayer = decode.Layer

    occdata = decode.Data

    ' Id has the form company_workstation_serial, so company 22, workstation 5 and serial 900 give
    ' "22_5_900".
    Id = $"{rflayer.CompanyNumber}_{occdata.Workstation}_{occdata.SerialNumberEx2}"
    LayerNumber = rflayer.LayerNumber
    IssuerControlId = rflayer.CompanyNumber
    TicketNumber = CInt(occdata.SerialNumberEx2)

    IsDeposit = decode.IsDepot
    IsAlreadyUsed = decode.IsAlreadyUsed
    ' Any non-zero ticket state counts as cancelled.
    IsCanceled = (CInt(occdata.TicketState) <> 0)
    IsDeleteable = True
    IsValidityDateAndHour = False
    EndValidityDate = decode.ExpirationDate

    IsKnownStartValididityDate = True
    StartValididityDate = occdata.StartDate

    If occdata.TicketType = GKDLibCS.Coding.Ski.OccTicketType.Day Then
      IsCapableLastUse = True
      ' Last use is the first entry day plus CurrentDay days, so a CurrentDay of 2 gives the third
      ' day counted from first entry.
      LastUseDate = occdata.FirstEntry.Date.AddDays(occdata.CurrentDay)
    Else
      IsCapableLastUse = False
    End If

    ' Or evaluates both tests, and either a bad checksum or invalid variable-layer data marks the
    ' permission NOK.
    If (decode.IsChecksumVarOK = False) Or (decode.Status = GKDLibCS.VarLayerInternalStatus.INVALID_VARLAYER_DATA) Then
      StatusCode = StatusCodeEnum.NOK
      StatusMsg = GMPermission.FindMsg(GMPermission.ELabel.ELInvalidVarData)
    Else
      StatusCode = StatusCodeEnum.OK
    End If

    ' An unknown workstation leaves CashDeskCode and IssuerG7CompanyCode unset. InitG7Ticket runs
    ' afterwards and only looks up the issuer company when that code is set.
    Dim ocashdesk = GOccCashDesk.FindByWorkstationId(occdata.Workstation)
    If ocashdesk IsNot Nothing Then
      CashDeskCode = ocashdesk.G7CashDeskCode
      IssuerG7CompanyCode = ocashdesk.G7CompanyCode
    End If

    InfoDetail = "Appl:" & CStr(rflayer.ApplicationNumber) & " - TKID:" & occdata.TicketId

    InitG7Ticket()
  End Sub

  Public Overrides ReadOnly Property AccessControlType As GSDControl.GAccessControl.AccessControlTypeEnum
    Get
      Return GSDControl.GAccessControl.AccessControlTypeEnum.Ac
    End Get
  End Property

  Public Overrides Function IsPaylaterAble() As Boolean
    Return False
  End Function

  Public Overrides Function FindPaylaterData(Ticket As GTicket, PriceGroup As GPriceGroup) As PaylaterView
    Return Nothing
  End Function

  Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
    Dim lst As New List(Of PermissionView.DisplayProperty)

    Select Case TicketPermissionType
      Case GData.GDeclaration.ETicketPermissionType.Time
        lst.Add(New PermissionView.DisplayProperty(GPermissionSkiLimited.FindMsg(GPermissionSkiLimited.ELabel.ELRemainingDays), occdata.RemainingDuration.ToString()))
      Case GData.GDeclaration.ETicketPermissionType.Point
        lst.Add(New PermissionView.DisplayProperty(GPermissionSkiPoint.FindMsg(GPermissionSkiPoint.ELabel.ELPoints), occdata.RemainingDuration.ToString()))
    End Select

    Return lst.ToArray
  End Function

  Public Overrides Function GetMoreInfoProperties() As PermissionView.MoreInfoProperty()
    Return Nothing
  End Function

  Public Overrides Function FindReloadTickets(CompanyCode As String, CashDeskModelCode As String, Ticket As GTicket, PriceGroup As GPriceGroup, B2BCustomer As GContractCustomer) As GItemList
    Return Nothing
  End Function

  ''' <summary>
  ''' The base check must pass first. Time tickets are then valid while days remain, or on the day
  ''' computed as the last use, and Point tickets need credit left. Period and undefined types rely
  ''' on the base check alone.
  ''' </summary>
  Public Overrides Function IsValid(dateHour As Date) As Boolean
    If MyBase.IsValid(dateHour) = False Then
      Return False
    End If

    Select Case TicketPermissionType
      Case GData.GDeclaration.ETicketPermissionType.Time
        Return (RemainingCredit > 0) Or dateHour.Date = occdata.FirstEntry.Date.AddDays(occdata.CurrentDay)
      Case GData.GDeclaration.ETicketPermissionType.Point
        Return (RemainingCredit > 0)
    End Select

    Return True
  End Function

  Public Overrides Function IsCancelable() As Boolean
    Return Not IsAlreadyUsed
  End Function

  Public Overrides Function IsRefundable() As Boolean
    Return False
  End Function

  Public Overrides Function IsReloadable() As Boolean
    Return False
  End Function


  ''' <summary>
  ''' Day tickets map unit DAY to Time and POINT to Point, and any other unit to _Undefined. Every
  ''' non-day ticket is Period.
  ''' </summary>
  Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
    Get
      If occdata.TicketType = GKDLibCS.Coding.Ski.OccTicketType.Day Then
        Select Case occdata.Unit
          Case GKDLibCS.Coding.Ski.OccUnit.DAY
            Return GData.GDeclaration.ETicketPermissionType.Time
          Case GKDLibCS.Coding.Ski.OccUnit.POINT
            Return GData.GDeclaration.ETicketPermissionType.Point
        End Select
        Return GData.GDeclaration.ETicketPermissionType._Undefined
      End If
      Return GData.GDeclaration.ETicketPermissionType.Period
    End Get
  End Property

  ''' <summary>
  ''' RemainingDuration counts days for Time and points for Point. Other types report 0.
  ''' </summary>
  Public Overrides ReadOnly Property RemainingCredit As Integer
    Get
      Select Case TicketPermissionType
        Case GData.GDeclaration.ETicketPermissionType.Time, GData.GDeclaration.ETicketPermissionType.Point
          Return occdata.RemainingDuration
      End Select
      Return 0
    End Get
  End Property

  ''' <summary>
  ''' If FindOccTicket fails, only the label is set to the unknown-permission text and the domain
  ''' fields stay unset. The delayed start mode is passed as a flag. The G7 link and issuer label
  ''' are set only for tickets issued in the configured region.
  ''' </summary>
  Private Sub InitG7Ticket()
    Dim G7CusTyp As GACSkiCustomerType = Nothing
    Dim G7Domain As GACSkiDomain = Nothing
    Dim G7Validity As GACSkiValidity = Nothing
    Dim G7Ticket As GACSkiTicket = Nothing

    If GGlobal.GGSDC.FindOccTicket(occdata.TicketId, occdata.StartMode = GKDLibCS.Coding.Ski.OccStartMode.Delayed, G7CusTyp, G7Validity, G7Ticket, G7Domain) = False Then
      Label = GMPermission.FindMsg(GMPermission.ELabel.ELUnknownPermission)
      Return
    End If

    Label = G7CusTyp.SDLabel.Value & " " & G7Validity.SDLabel.Value
    DomainLabel = G7Domain.SDLabel & " (" & CInt(G7Domain.SDDomainCode) & ")"
    DomainNumber = G7Domain.SDDomainCode

    If occdata.IssuerRegion = GGlobal.GGSDC.CommonConfig.RegionId Then
      GMPermission.SetG7Link(Me, G7CusTyp, G7Validity)

      If String.IsNullOrEmpty(IssuerG7CompanyCode) = False Then
        Dim IssuerCompany = GDataProxy.GetCompany(IssuerG7CompanyCode)
        If IssuerCompany IsNot Nothing Then
          IssuerCompanyLabel = IssuerCompany.Name.Value
        End If
      End If
    End If
  End Sub
End Class
