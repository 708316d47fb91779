' Produces the barcode field for a ticket sale. CreateBarcodePermissions rejects requests that
' need no barcode. IsBarCodeControl then looks up the ticket's control data and packs expiry,
' customer and validity codes, company, cash desk, sale time and program number into a 370-type
' barcode string. It has SDBCPosition place the field and writes the permission ID and serial
' numbers back into the request. Any failed check yields status None and no field.
Imports GSDControl
Imports GKDLibCS
Imports GDevice
Imports GBasic
Imports GKDLibCS.Coding

Public Class GMBarCode

    Public Shared Function CreateBarcodePermissions(request As GRequest) As CreateBarcodePermissionsView

        ' No barcode when barcodes are disabled, for specimens and duplicates, or when the request
        ' lacks a ticket code or any ticket-code entries, which IsBarCodeControl later writes
        ' into.
        If Not GGSDC.CommonConfig.UseBarCode OrElse
            request.IsSpecimen OrElse
             request.IsDuplicate() OrElse
             String.IsNullOrEmpty(request.TicketCode.Value) OrElse
             request.RTicketsCodes Is Nothing OrElse
             request.RTicketsCodes.Count = 0 Then
            Return New CreateBarcodePermissionsView(CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusNone)
        Else
            Dim Field As New GRField
            If Not IsBarCodeControl(request, Field) Then
                Return New CreateBarcodePermissionsView(CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusNone)
            Else
                Dim dataCarrierSerialNumber As String = String.Empty

                ' A horizontal field is turned vertical and only then carries the request's serial
                ' number; for any other style the serial number stays empty.
                If Field.Style = GDevice.GDeclaration.EFieldStyle.FieldStyle_Horiz Then
                    Field.Style = GDevice.GDeclaration.EFieldStyle.FieldStyle_Vert
                    dataCarrierSerialNumber = request.SerialNumber.Value
                End If
                Return New CreateBarcodePermissionsView(CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusCode, Field, dataCarrierSerialNumber)
            End If
        End If

    End Function
    Private Shared Function IsBarCodeControl(ByRef Request As GRequest, ByRef Field As GRField) As Boolean


        Dim TicketCode As String
        Dim CodeIndex As Short
        Dim Credit As New GACSkiTimeCredit
        Dim NoConsCredit As New GACSkiNoConsTimeCredit
        Dim PointsCredit As New GACSkiPointCredit
        Dim SectionCredit As New GACSkiSectionCredit
        Dim MultiCredit As New GACSkiMultiCredit
        Dim NumProg As Integer
        Dim StopDate As Date
        Dim ExpDay As Byte

        TicketCode = Request.TicketCode.Value
        ' Only the part before the first comma is used: "A12,B7" becomes "A12".
        CodeIndex = InStr(1, TicketCode, ",", vbTextCompare)
        If CodeIndex <> 0 Then TicketCode = Mid(TicketCode, 1, CodeIndex - 1)

        ' Calcule le numéro de programme actif 
        CodeIndex = InStr(1, Request.Code.Value, "-", vbTextCompare)
        ' The program number is what follows the second hyphen of Request.Code: for "C-1-57" the
        ' hyphens are at 2 and 4, so Mid from 5 gives 57. With fewer than two hyphens the index
        ' ends at 0, and CInt converts the whole code.
        CodeIndex = InStr(CodeIndex + 1, Request.Code.Value, "-", vbTextCompare)
        NumProg = CInt(Mid(Request.Code.Value, CodeIndex + 1))
        Dim BarcodeFindControlData As GFindControlDataSki370Answer = Nothing
        If Not GGSDC.FindControlData(Request, TicketCode, BarcodeFindControlData) Then

            Return False

        End If
        ' Only the five credit law types continue, each needing its credit record found by the
        ' validity's internal reference; any other type means no barcode.
        Select Case BarcodeFindControlData.ACSkiValidity.SDLawControl

            Case GSDControl.GDeclaration.ELawControl.LawControl_ACSkiTimeCredit
                If Not Credit.Find(BarcodeFindControlData.ACSkiTicket.ACSkiValidity_SDInternalRef) Then
                    Return False
                End If

            Case GSDControl.GDeclaration.ELawControl.LawControl_ACSkiNoConsTimeCredit
                If Not NoConsCredit.Find(BarcodeFindControlData.ACSkiTicket.ACSkiValidity_SDInternalRef) Then
                    Return False
                End If

            Case GSDControl.GDeclaration.ELawControl.LawControl_ACSkiPointCredit
                If Not PointsCredit.Find(BarcodeFindControlData.ACSkiTicket.ACSkiValidity_SDInternalRef) Then
                    Return False
                End If

            Case GSDControl.GDeclaration.ELawControl.LawControl_ACSkiSectionCredit
                If Not SectionCredit.Find(BarcodeFindControlData.ACSkiTicket.ACSkiValidity_SDInternalRef) Then
                    Return False
                End If

            Case GSDControl.GDeclaration.ELawControl.LawControl_ACSkiMultiCredit
                If Not MultiCredit.Find(BarcodeFindControlData.ACSkiTicket.ACSkiValidity_SDInternalRef) Then
                    Return False
                End If

            Case Else ' clc/display
                Return False

        End Select

        StopDate = Request.StopValidityDate.Value
        ' And evaluates both flags. Only when request and validity are both deposits does the
        ' expiry move to the configured end date with day 0; otherwise the day of the stop date is
        ' encoded.
        If Request.IsDeposit And BarcodeFindControlData.ACSkiValidity.IsDeposit Then
            StopDate = GD.GDConfig.EndDate.Value
            ExpDay = 0
        Else
            ExpDay = DatePart(DateInterval.Day, StopDate)
        End If
        Dim codeInfo As New Coding.SkiBarcode.bm_barcode
        codeInfo.ExpDay = ExpDay
        codeInfo.ExpMonth = DatePart(DateInterval.Month, StopDate)
        ' The year is stored modulo 4 from 1996: 2025 gives 29 Mod 4 = 1, so years four apart
        ' encode the same.
        codeInfo.ExpYear = (DatePart(DateInterval.Year, StopDate) - 1996) Mod 4
        codeInfo.RightNumber = BarcodeFindControlData.ACSkiCustomerType.SDRightCode ' Indicateur Right
        codeInfo.LeftNumber = BarcodeFindControlData.ACSkiValidity.SDLeftCode ' Indicateur Left
        codeInfo.CompanyNumber = BarcodeFindControlData.ACSkiDomainEmit.SDCompanyID

        ' Keeps the program number within 0 to 131071: 200000 becomes 68928, while NoProgHour
        ' below takes 200000 Mod 128 = 64.
        codeInfo.NoProg = NumProg Mod 131072
        ' CByte needs the cash-desk code to fit 0 to 255, otherwise the conversion throws.
        codeInfo.CashComputer = CByte(Request.CashDeskCode.Value)

        ' The sale time is encoded only when validity starts on today's calendar date; other start
        ' dates encode 00:00.
        If DateDiff(DateInterval.Day, Now, Request.StartValidityDate.Value) = 0 Then
            Dim nowTime As DateTime = Now
            codeInfo.DTHour = DatePart(DateInterval.Hour, nowTime)
            codeInfo.DTMinute = DatePart(DateInterval.Minute, nowTime)
        Else
            codeInfo.DTHour = 0
            codeInfo.DTMinute = 0
        End If
        codeInfo.NoProgHour = (NumProg Mod 128)

        Dim BarcodeText As String = codeInfo.ToBarcodeString(SkiBarcode.SD_BARCODE_TYPE.SD_BARCODE_370)


        Field.FieldType = GDevice.GDeclaration.EFieldType.FieldBarStd2Of5
        Field.Format = 10
        Field.AutoIncr = 0
        Field.Font = 0
        Field.Info = BarcodeText

        ' A failed placement drops the barcode before anything is written into the request.
        If Not GGSDControl.SDBCPosition(Request, Field) Then Return False

        Dim serialNumber As String = codeInfo.GetDataCarrierSerialNumber(SkiBarcode.SD_BARCODE_TYPE.SD_BARCODE_370)
        ' The UPID joins company, cash desk and control number with underscores, for example
        ' "12_3_456", which DecodePermissionId parses. The serial number joins chip type, company,
        ' cash desk and barcode serial with hyphens.
        Request.RTicketsCodes(1).PermissionUPID = BarcodeFindControlData.ACSkiDomainEmit.SDCompanyID.ToString & "_" & Request.CashDeskCode.Value & "_" & Request.GetControlNumber().ToString
        Request.RTicketsCodes(1).PermissionSerialNumber = String.Format("{0}-{1}-{2}-{3}", CInt(GDevice.GDeclaration.EChipType.BarCode), BarcodeFindControlData.ACSkiDomainEmit.SDCompanyID, CByte(Request.CashDeskCode.Value), serialNumber)
        Request.RTicketsCodes(1).DomainNumber = BarcodeFindControlData.ACSkiDomainEmit.SDDomainCode
        Request.SerialNumber.Value = CInt(GDevice.GDeclaration.EChipType.BarCode).ToString & "-" & serialNumber

        Return True

    End Function
End Class
