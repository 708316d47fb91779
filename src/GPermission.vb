' Defines the ski permission kinds that sit on a common base, GPermissionSkiKC, plus a bar-code
' kind that derives directly from GPermissionSki370. Each kind decides from its own counters
' whether it is refundable, cancelable, valid and reloadable, and which rows it shows. The days,
' points and hours kinds are cancelable only when untouched: they look up a credit record by
' ACSkiValidity_SDInternalRef and compare its starting amount with the counter still left. Most
' IsValid overrides first defer to MyBase.IsValid and then test the remaining credit. Because the
' base IsReloadable calls IsValid(Now), whichever IsValid a kind uses also governs reloading.
Imports GKDLibCS
Imports GKDLibCS.Coding.Ski
Imports GSDControl
Imports GKDLibCS.Coding

<Serializable()>
Public Class GPermissionSkiLimited
    Inherits GPermissionSkiKC

    ''' <summary>
    ''' Whole days left. RemainingCredit and IsRefundable report it, and IsValid accepts any value
    ''' above zero without looking at the time of day.
    ''' </summary>
    Public RemainingDays As Integer
    ''' <summary>
    ''' Time of the first entry, counted in ten-minute steps from the start of the day. For example,
    ''' 51 gives 08:30. Both GetDisplayProperties and IsValid rebuild the time this way.
    ''' </summary>
    Public FirstEntry As Integer
    ''' <summary>
    ''' Hours of validity counted from the first entry on a day. Zero or less means there is no
    ''' hourly window.
    ''' </summary>
    Public SDHourByDay As Integer


    ''' <summary>
    ''' Each value is passed as the message number inside this class's domain, so the numbers must
    ''' match the entries in that domain.
    ''' </summary>
    Friend Enum ELabel
        ELFirstEntry = 1
        ELRemainingDays = 2
        ELRemainingTime = 3
        ELNotValidSince = 4
    End Enum

    ''' <summary>
    ''' Finds a label text from the class's own message domain and the enum number. Every kind below
    ''' that shows labels repeats this pattern with its own domain.
    ''' </summary>
    Friend Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiLimited, num)
    End Function

    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return RemainingDays > 0
    End Function

    Public Overrides Function IsCancelable() As Boolean
        ' VB Or evaluates all three operands. Any of them (already used, no validity reference, or
        ' NullInfo) refuses cancellation before the credit lookup.
        If IsAlreadyUsed Or Me.ACSkiValidity_SDInternalRef = 0 Or NullInfo Then
            Return False
        Else
            Dim valid As New GACSkiNoConsTimeCredit
            If Not valid.Find(Me.ACSkiValidity_SDInternalRef) Then
                Return False
            Else
                ' Cancelable only while no day has been consumed. A credit of 6 units with
                ' RemainingDays 6 gives True; with 5 it gives False.
                Return valid.SDNumberOfUnit = Me.RemainingDays
            End If
        End If
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_TimeLimited
        End Get
    End Property

    Public Overrides ReadOnly Property RemainingCredit As Integer
        Get
            Return RemainingDays
        End Get
    End Property

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        Dim Props As New List(Of PermissionView.DisplayProperty)
        ' The first-entry and time-window rows appear only once the pass has been used and a first
        ' entry is recorded. Otherwise only the remaining-days row is shown.
        If Me.IsAlreadyUsed AndAlso Me.FirstEntry <> 0 Then
            ' The start is the first entry's offset added to the start of LastUseDate's day. With
            ' FirstEntry 51 this is 08:30 on that day.
            Dim startTime As Date = GBasic.GBDate.StartOfDay(Me.LastUseDate).AddMinutes(FirstEntry * 10)
            Props.Add(New PermissionView.DisplayProperty(FindMsg(ELabel.ELFirstEntry), startTime.ToString()))
            If SDHourByDay > 0 Then
                Dim enddate As Date = startTime.AddHours(SDHourByDay)
                Dim msgenddate As String
                If enddate > Now Then
                    Dim lapsetime As TimeSpan = enddate.Subtract(Now)
                    ' Shows the hours and minutes left, then the clock time of the end. With the
                    ' end at 12:30 and now at 10:05, this gives "02:25 ==> 12:30".
                    msgenddate = (lapsetime.Hours).ToString("00") & ":" & (lapsetime.Minutes).ToString("00") & " ==> " & enddate.ToString("HH:mm")
                Else
                    ' Once the window has passed, the row shows the not-valid-since label followed
                    ' by the full end date.
                    msgenddate = FindMsg(ELabel.ELNotValidSince) & " : " & enddate.ToString
                End If
                Props.Add(New PermissionView.DisplayProperty(FindMsg(ELabel.ELRemainingTime), msgenddate))

            End If

        End If
        ' The remaining-days row is always added, and always last.
        Props.Add(New PermissionView.DisplayProperty(FindMsg(ELabel.ELRemainingDays), RemainingDays.ToString))
        Return Props.ToArray()
    End Function


    Public Overrides Function IsValid(currentDateHour As Date) As Boolean
        If Not MyBase.IsValid(currentDateHour) Then
            Return False
        End If
        ' Any whole day left makes the pass valid. Only at zero days does it depend on that
        ' day's use and the hourly window.
        If Me.RemainingDays > 0 Then
            Return True
        End If
        ' At zero days, the pass can only be valid on a day the base reports it as used.
        If Not MyBase.IsUsedThisDay(currentDateHour) Then
            Return False
        End If
        If Me.SDHourByDay > 0 Then
            Dim refdate As Date = currentDateHour.Date
            ' The given day is safe as the base only because IsUsedThisDay passed above, so the
            ' first entry belongs to that day. With FirstEntry 51 and SDHourByDay 4, the pass
            ' stays valid until 12:30.
            refdate = refdate.AddMinutes(FirstEntry * 10)
            Return refdate.AddHours(SDHourByDay) > currentDateHour
        Else
            ' With no hourly window, a pass at zero days that was used today stays valid for the
            ' rest of that day.
            Return True
        End If
    End Function

End Class

<Serializable()>
Public Class GPermissionSkiPoint
    Inherits GPermissionSkiKC

    ''' <summary>
    ''' Points left. This one value drives refund, RemainingCredit and validity.
    ''' </summary>
    Public RemainingPoints As Integer

    Friend Enum ELabel
        ELPoints = 1
    End Enum

    Friend Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiPoints, num)
    End Function


    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return RemainingPoints > 0
    End Function

    Public Overrides Function IsCancelable() As Boolean
        If IsAlreadyUsed Or Me.ACSkiValidity_SDInternalRef = 0 Or NullInfo Then
            Return False
        Else
            Dim valid As New GACSkiPointCredit
            If Not valid.Find(Me.ACSkiValidity_SDInternalRef) Then
                Return False
            Else
                ' Cancelable only while the remaining points still equal the point count of the
                ' credit record.
                Return valid.SDNumberOfPoint = RemainingPoints
            End If
        End If
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_Point
        End Get
    End Property

    Public Overrides ReadOnly Property RemainingCredit As Integer
        Get
            Return Me.RemainingPoints
        End Get
    End Property

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        Dim Props As New List(Of PermissionView.DisplayProperty)
        Props.Add(New PermissionView.DisplayProperty(FindMsg(ELabel.ELPoints), RemainingPoints.ToString))
        Return Props.ToArray()
    End Function

    Public Overrides Function IsValid(currentDateHour As Date) As Boolean
        If Not MyBase.IsValid(currentDateHour) Then
            Return False
        Else
            ' Needs the base to accept the date and at least one point left.
            Return RemainingPoints > 0
        End If
    End Function

End Class

<Serializable()>
Public Class GPermissionSkiSections
    Inherits GPermissionSkiKC

    ''' <summary>
    ''' Passage counters for one section. IsCancelable compares Counter with InitialCounter to
    ''' detect use.
    ''' </summary>
    <Serializable()>
    Public Structure DataSection
        Dim InitialCounter As Integer
        Dim Counter As Integer
        Dim SectionId As Integer
        Dim SectionName As String
    End Structure

    Public Const MAX_SECTIONS As Integer = 7
    ''' <summary>
    ''' Sizing the array to MAX_SECTIONS - 1 gives exactly MAX_SECTIONS entries, indices 0 to 6.
    ''' Every loop walks all of them, so entries never filled keep zero counters and a Nothing name.
    ''' </summary>
    Public Sections(MAX_SECTIONS - 1) As DataSection

    Private Enum ELabel
        ELPassages = 1
    End Enum

    Private Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiSections, num)
    End Function


    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides Function IsCancelable() As Boolean
        ' Unlike the other credit kinds, IsAlreadyUsed is not checked here. Use is detected only
        ' through the counters below.
        If Me.ACSkiValidity_SDInternalRef = 0 Or NullInfo Then
            Return False
        End If

        ' Any section whose counter has moved from its initial value blocks cancellation. Unfilled
        ' entries have both counters at zero, so they pass.
        For i As Integer = 0 To MAX_SECTIONS - 1
            If Me.Sections(i).Counter <> Me.Sections(i).InitialCounter Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        Dim Props As New List(Of PermissionView.DisplayProperty)
        Dim passagestext As String = " " & FindMsg(ELabel.ELPassages)
        For i As Integer = 0 To MAX_SECTIONS - 1
            With Me.Sections(i)
                ' VB string comparison treats Nothing as "", so unfilled entries are skipped.
                If .SectionName <> "" Then
                    ' The value is the counter followed by a space and the passages label. A
                    ' counter of 3 gives "3" followed by that label.
                    Props.Add(New PermissionView.DisplayProperty(.SectionName, .Counter.ToString & passagestext))
                End If
            End With
        Next
        Return Props.ToArray
    End Function

    Public Overrides Function IsValid(currentDateHour As Date) As Boolean
        If Not MyBase.IsValid(currentDateHour) Then
            Return False
        End If
        ' Valid when the base accepts the date and at least one section still has a positive
        ' counter.
        For i As Integer = 0 To MAX_SECTIONS - 1
            If Me.Sections(i).Counter > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

''' <summary>
''' Fallback kind that can be neither cancelled nor refunded. Its validity and display come entirely
''' from the base classes.
''' </summary>
<Serializable()>
Public Class GPermissionSkiUnknown
    Inherits GPermissionSkiKC

    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsCancelable() As Boolean
        Return False
    End Function

    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property

End Class


<Serializable()>
Public Class GPermissionSkiTime
    Inherits GPermissionSkiKC

    Public IssueTimeHour As Byte
    Public IssueTimeMinute As Byte


    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides Function IsCancelable() As Boolean
        ' Cancelable unless already used or NullInfo is set. No credit record is looked up for
        ' this kind.
        Return Not (IsAlreadyUsed Or NullInfo)
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property


End Class

<Serializable()>
Public Class GPermissionSkiFreetime
    Inherits GPermissionSkiKC

    Public IssueTimeHour As Byte
    Public IssueTimeMinute As Byte
    Public Checksum As Byte
    Public FirstEntryToday As Integer
    Public LastDebitHour As Byte
    ''' <summary>
    ''' Ski credit. It is shown divided by 10, it is returned as RemainingCredit, and a positive
    ''' value makes the pass refundable.
    ''' </summary>
    Public Account1 As Integer
    Public Account2 As Integer
    Public Account3 As Integer
    Public HourAccountToday As Byte


    Private Enum ELabel
        ELCreditSki = 1
        ELCreditInsurance = 2
        ELNoInsurance = 3
        ELCreditSkiToday = 4
    End Enum

    Private Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiFreeTime, num)
    End Function


    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return Me.Account1 > 0
    End Function

    Public Overrides Function IsCancelable() As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property

    Public Overrides ReadOnly Property RemainingCredit As Integer
        Get
            Return Me.Account1
        End Get
    End Property

    Private Shared Sub AddProp(Props As List(Of PermissionView.DisplayProperty), numlabel As ELabel, msg As String)
        Props.Add(New PermissionView.DisplayProperty(FindMsg(numlabel), msg))
    End Sub

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        Dim Props As New List(Of PermissionView.DisplayProperty)
        ' VB / divides in floating point, so 125 is shown as "12.50", using the current culture's
        ' decimal separator.
        AddProp(Props, ELabel.ELCreditSki, (Me.Account1 / 10).ToString("0.00"))
        ' The insurance row shows Account2 only when VIP is 1. Any other VIP value shows the
        ' no-insurance message instead.
        If Me.VIP = 1 Then
            AddProp(Props, ELabel.ELCreditInsurance, Me.Account2.ToString)
        Else
            AddProp(Props, ELabel.ELCreditInsurance, FindMsg(ELabel.ELNoInsurance))
        End If
        Return Props.ToArray
    End Function


    Public Overrides Function IsValid(dateHour As Date) As Boolean
        ' Skips MyBase.IsValid and ignores dateHour. The pass is valid whenever either account is
        ' positive, whatever the date.
        Return Me.Account1 > 0 Or Me.Account2 > 0
    End Function

    Public Overrides Function IsReloadable() As Boolean
        ' The base already requires the reload flag, a ticket code and IsValid(Now). This adds a
        ' validity end date that is still in the future.
        If Not MyBase.IsReloadable Then
            Return False
        End If
        Return Me.EndValidityDate > Now
    End Function

End Class

<Serializable()>
Public Class GPermissionSkiHour
    Inherits GPermissionSkiKC

    ''' <summary>
    ''' Held in minutes. IsCancelable compares it with the credit's hours times 60, and the display
    ''' appends the minute label.
    ''' </summary>
    Public HourAccount As Integer

    Private Enum ELabel
        ELRemainingTime = 1
        ELRemainingTimeMinute = 2
    End Enum

    Private Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiHour, num)
    End Function


    Public Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides Function IsCancelable() As Boolean
        If IsAlreadyUsed Or Me.ACSkiValidity_SDInternalRef = 0 Or NullInfo Then
            Return False
        Else
            Dim valid As New GACSkiHourCredit
            If Not valid.Find(Me.ACSkiValidity_SDInternalRef) Then
                Return False
            Else
                ' For example, a 4-hour credit is cancelable only while HourAccount is still 240.
                Return Me.HourAccount = valid.SDNumberOfHour * 60
            End If
        End If
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_Hours
        End Get
    End Property

    Public Overrides ReadOnly Property RemainingCredit As Integer
        Get
            Return Me.HourAccount
        End Get
    End Property

    Private Shared Sub AddProp(Props As List(Of PermissionView.DisplayProperty), numlabel As ELabel, msg As String)
        Props.Add(New PermissionView.DisplayProperty(FindMsg(numlabel), msg))
    End Sub

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        Dim Props As New List(Of PermissionView.DisplayProperty)
        AddProp(Props, ELabel.ELRemainingTime, Me.HourAccount & " " & FindMsg(ELabel.ELRemainingTimeMinute))
        Return Props.ToArray
    End Function

End Class


''' <summary>
''' Common base for the permission kinds above. It holds the fields they share and routes reload
''' lookups to GMPermission.
''' </summary>
<Serializable()>
Public MustInherit Class GPermissionSkiKC
    Inherits GPermissionSki370

    ''' <summary>
    ''' Friend, so it can only be set within this assembly. While it is False, IsReloadable returns
    ''' False.
    ''' </summary>
    Friend m_IsReloadable As Boolean

    ''' <summary>
    ''' When set, every IsCancelable in this file returns False.
    ''' </summary>
    Public NullInfo As Boolean
    Public ApplicationID As Integer
    Public MaskNumber As Byte
    Public HSLS As Byte
    Public Graduation As Byte
    Public TimeType As Byte
    Public TimeValue As Byte
    Public Transaction As Byte
    Public VIP As Byte
    Public Position As Byte
    Public UseCounter As Byte
    Public BlockingTimeMonth As Byte
    Public BlockingTimeDay As Byte
    Public BlockingTimeHour As Byte
    Public BlockingTimeMinute As Byte
    ''' <summary>
    ''' Offset par rapport au calendrier du Contrat
    ''' </summary>
    Public CompanyOffset As Byte

    Public Sub New(datacarrier As RFDataCarrier)
        ' The parent receives a new DataCarrierIdView built from the carrier's Descriptor, not the
        ' carrier itself.
        MyBase.New(New GSDControl.DataCarrierIdView(datacarrier.Descriptor))
    End Sub

    Public Overrides Function IsReloadable() As Boolean
        ' VB And does not short-circuit, so IsValid(Now) runs even when the flag is False or the
        ' ticket code is empty.
        Return m_IsReloadable And Not String.IsNullOrEmpty(Me.TicketCode) And Me.IsValid(Now)
    End Function

    Public Overrides Function FindReloadTickets(CompanyCode As String, CashDeskModelCode As String, Ticket As GData.GTicket, PriceGroup As GData.GPriceGroup, B2BCustomer As GData.GContractCustomer) As GBasic.GItemList
        ' Passes itself along with the sale context to GMPermission, which builds the list of
        ' reload tickets.
        Return GMPermission.FindReloadTickets(Me, CompanyCode, CashDeskModelCode, Ticket, PriceGroup, B2BCustomer)
    End Function


End Class

''' <summary>
''' Bar-code permission outside the KC family. It is never refundable, reloadable or cancelable, and
''' FindReloadTickets returns Nothing, so callers must handle a missing list.
''' </summary>
<Serializable()> Public Class GPermissionSkiBarCode
    Inherits GPermissionSki370

    Public DeliveryTimeHour As Byte
    Public DeliveryTimeMinute As Byte
    Public BarCode As String
    Public TicketNumberHour As Integer

    Public Sub New(dataCarrierId As DataCarrierIdView)
        MyBase.New(dataCarrierId)
    End Sub

    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides Function IsReloadable() As Boolean
        Return False
    End Function


    Public Overrides Function FindReloadTickets(CompanyCode As String, CashDeskModelCode As String, Ticket As GData.GTicket, PriceGroup As GData.GPriceGroup, B2BCustomer As GData.GContractCustomer) As GBasic.GItemList
        Return Nothing
    End Function

    Public Overrides Function IsCancelable() As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property

End Class

<Serializable()>
Public Class GPermissionSkiAreaLimited
    Inherits GPermissionSkiKC

    ''' <summary>
    ''' Day counts for one area. InitialDays serves the cancel check, Days, Len and Marker are
    ''' carried by Recode, and a non-zero Pool marks an area for display under PoolName.
    ''' </summary>
    <Serializable()>
    Public Structure DataSkiAreaLimited
        Dim InitialDays As Integer
        Dim Days As Integer
        Dim MaxDays As Integer
        Dim Marker As Boolean
        Dim Len As Integer
        Dim Pool As Integer
        Dim PoolName As String
    End Structure


    Public RemainingDaysAndDebitNotes As Integer

    ''' <summary>
    ''' When False, GetDisplayProperties returns Nothing and IsValid accepts the pass as soon as the
    ''' base does.
    ''' </summary>
    Public IsKnownAreas As Boolean
    Public BaseArea As Integer

    ''' <summary>
    ''' Holds five entries, indices 0 to 4, which is the range Recode copies.
    ''' </summary>
    Public Areas(4) As DataSkiAreaLimited

    Private Enum ELabel
        ELDays = 1
    End Enum

    Private Shared Function FindMsg(num As ELabel) As String
        Return GGlobal.MMessage.FindMessage(GGlobal.MessageDomainEnum.GPermissionSkiAreaLimited, num)
    End Function


    Sub New(datacarrier As RFDataCarrier)
        MyBase.New(datacarrier)
    End Sub

    ''' <summary>
    ''' Builds an sd_mask54_area array from the five areas, carrying only Days, Len and Marker.
    ''' InitialDays, MaxDays, Pool and PoolName are not carried over.
    ''' </summary>
    Friend Function Recode() As sd_mask54_area()
        Dim sec(4) As sd_mask54_area
        For i As Integer = 0 To 4
            sec(i).Days = Me.Areas(i).Days
            sec(i).Len = Me.Areas(i).Len
            sec(i).Marker = Me.Areas(i).Marker
        Next
        Return sec
    End Function


    Public Overrides Function IsRefundable() As Boolean
        Return False
    End Function

    Public Overrides Function IsCancelable() As Boolean
        If Me.IsAlreadyUsed Or Me.ACSkiValidity_SDInternalRef = 0 Or NullInfo Then
            Return False
        End If
        For Each area In Me.Areas
            If area.Days <> area.InitialDays Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides ReadOnly Property TicketPermissionType As GData.GDeclaration.ETicketPermissionType
        Get
            Return GData.GDeclaration.ETicketPermissionType.TTP_None
        End Get
    End Property

    Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
        If Not Me.IsKnownAreas Then
            ' Returns Nothing rather than an empty array, so callers must check for it.
            Return Nothing
        Else
            Dim Props As New List(Of PermissionView.DisplayProperty)
            Dim daystext As String = " " & FindMsg(ELabel.ELDays)
            For Each area In Me.Areas
                If area.Pool <> 0 Then
                    Props.Add(New PermissionView.DisplayProperty(area.PoolName, area.Days.ToString & daystext))
                End If
            Next
            Return Props.ToArray
        End If
    End Function

    Public Overrides Function IsValid(dateHour As Date) As Boolean
        If Not MyBase.IsValid(dateHour) Then
            Return False
        Else
            If Not Me.IsKnownAreas Then
                Return True
            Else
                ' A positive BaseArea makes the pass valid without looking at the individual
                ' areas.
                If Me.BaseArea > 0 Then
                    Return True
                Else
                    For Each area In Me.Areas
                        With area
                            ' An area grants validity if it has days left, or if it is marked and
                            ' the pass was used on dateHour's day. Or and And evaluate every
                            ' operand, so IsUsedThisDay is called for each area reached.
                            If .Days > 0 Or (.Marker And MyBase.IsUsedThisDay(dateHour)) Then
                                Return True
                            End If
                        End With
                    Next
                    Return False
                End If
            End If
        End If
    End Function
End Class
