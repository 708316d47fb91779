Imports Xunit
Imports GSDControl

Public Class BarcodeTests
    ''' <summary>
    ''' Builds on EncodeTests.Sale but replaces the control number with 1207 and the end validity
    ''' with two days ahead. The tests below therefore expect every barcode id to end in 03_1207,
    ''' whatever the shared counter in Sale has reached.
    ''' </summary>
    Private Shared Function BarcodeSale(ByVal Code As String, Optional ByVal Deposit As Boolean = False) As GDevice.GRequest
        Dim r = EncodeTests.Sale(Code, Deposit:=Deposit)
        r.Code.Value = "RES1-03-1207"
        r.StopValidityDate.Value = Today.AddDays(2)
        Return r
    End Function

    <Fact>
    Public Sub BarcodeOfSaleReadsBackAsThatSale()
        Dim ac = TestDb.Fresh()
        Dim sale = BarcodeSale("DAY1")
        Dim made = ac.CreateBarcodePermissions(sale)
        Assert.Equal(CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusCode, made.Status)
        ' CObj boxes the two different enums into one object array, so type and style are checked
        ' in one assertion.
        Assert.Equal({GDevice.GDeclaration.EFieldType.FieldBarStd2Of5, GDevice.GDeclaration.EFieldStyle.FieldStyle_Vert}, {CObj(made.Field.FieldType), CObj(made.Field.Style)})
        ' The last step of this test swaps this leading 5 for a 4 and expects the read to fail.
        Assert.StartsWith("5", made.Field.Info)
        ' CreateBarcodePermissions is expected to write its results back into the sale: the
        ' permission id and domain on its first ticket code (the collection is 1-based), and the
        ' carrier serial number on SerialNumber.
        Assert.Equal({"5_03_1207", "10", made.DataCarrierSerialNumber}, {sale.RTicketsCodes(1).PermissionUPID, sale.RTicketsCodes(1).DomainNumber.ToString(), sale.SerialNumber.Value})
        Dim serial As DataCarrierIdView = Nothing
        ' The serial is a ByRef output, filled from the decoded barcode and compared with the
        ' serial the creation returned.
        Dim read = ac.GetBarCodePermissions("RES1", made.Field.Info, serial)
        Assert.True(read.RequestStatus.Value)
        Assert.Equal(made.DataCarrierSerialNumber, serial.ToString())
        Dim p = Assert.IsType(Of GPermissionSkiBarCode)(read.Permissions.Single())
        Assert.Equal({"5", "03", "1207", "50", "1", "DAY1 Day ticket", "5_03_1207"}, {p.IssuerControlId.ToString(), p.CashDeskCode, p.TicketNumber.ToString(), p.LeftNumber.ToString(), p.RightNumber.ToString(), p.Label, p.Id})
        Assert.Equal(Today.AddDays(2), p.EndValidityDate)
        ' A plain barcode sale is expected to be neither a deposit nor cancelable, refundable or
        ' reloadable, and to offer no reload tickets.
        Assert.False(p.IsDeposit OrElse p.IsCancelable() OrElse p.IsRefundable() OrElse p.IsReloadable())
        Assert.Null(p.FindReloadTickets("RES1", "", Nothing, Nothing, Nothing))

        ' A deposit sale is expected to read back with a fixed end date instead of the two days
        ' that BarcodeSale sets.
        Dim deposit = ac.CreateBarcodePermissions(BarcodeSale("DEP1", Deposit:=True))
        Dim depositPermission = ac.GetBarCodePermissions("RES1", deposit.Field.Info, serial).Permissions.Single()
        Assert.True(depositPermission.IsDeposit)
        Assert.Equal(#4/30/2027#, depositPermission.EndValidityDate)

        ' The same barcode with its leading digit changed must give a False status and Nothing for
        ' Permissions, not an empty collection.
        Dim other = ac.GetBarCodePermissions("RES1", "4" & made.Field.Info.Substring(1), serial)
        Assert.False(other.RequestStatus.Value)
        Assert.Null(other.Permissions)
    End Sub

    <Fact>
    Public Sub NoBarcodeForThoseSales()
        Dim ac = TestDb.Fresh()
        Dim none = CreateBarcodePermissionsStatusEnum.CreateBarcodePermissionsStatusNone
        ' Each variant changes one thing on an otherwise good DAY1 sale. The list also covers two
        ' other ticket codes, and every case must give the None status.
        Dim specimen = BarcodeSale("DAY1") : specimen.IsSpecimen = True
        Dim duplicate = BarcodeSale("DAY1") : duplicate.Duplicate = True
        Dim noCodes = BarcodeSale("DAY1") : noCodes.RTicketsCodes = Nothing
        Dim noTicket = BarcodeSale("") : noTicket.TicketCode.Value = ""
        For Each r In {specimen, duplicate, noCodes, noTicket, BarcodeSale("HRS1"), BarcodeSale("XX1")}
            Assert.Equal(none, ac.CreateBarcodePermissions(r).Status)
        Next
        ' CommonConfig is shared by all tests, so the flag is put back in Finally even when the
        ' assertion fails.
        GGlobal.GGSDC.CommonConfig.UseBarCode = False
        Try
            Assert.Equal(none, ac.CreateBarcodePermissions(BarcodeSale("DAY1")).Status)
        Finally
            GGlobal.GGSDC.CommonConfig.UseBarCode = True
        End Try
        Dim gpath As String = GGlobal.GB.GPath
        Dim noPosition As String = IO.Path.Combine(IO.Path.GetTempPath(), "selberen-nobarcode")
        IO.Directory.CreateDirectory(IO.Path.Combine(noPosition, "ini"))
        ' Copies Host.ini into a temporary folder without its Style= lines. HostSettings reads
        ' Host.ini again from GPath on every Read, so pointing GPath there takes effect at once.
        IO.File.WriteAllLines(IO.Path.Combine(noPosition, "ini", "Host.ini"), IO.File.ReadAllLines(IO.Path.Combine(gpath, "ini", "Host.ini")).Where(Function(l) Not l.StartsWith("Style=")))
        Dim sale = BarcodeSale("DAY1")
        Try
            GGlobal.GB.GPath = noPosition
            Assert.Equal(none, ac.CreateBarcodePermissions(sale).Status)
        Finally
            GGlobal.GB.GPath = gpath
        End Try
        ' A refused sale must leave PermissionUPID unset on its ticket code.
        Assert.Null(sale.RTicketsCodes(1).PermissionUPID)
    End Sub

    <Fact>
    Public Sub DecodesPermissionId()
        Dim ac As New GAccessControlSki370()
        Dim cashDesk, ticket As Integer
        ' The first part of the id is not returned, and the leading zero of 03 goes by the integer
        ' parse. The next two calls must throw ArgumentException for an id with two parts and for
        ' a part that is not a number.
        ac.DecodePermissionId("5_03_1207", cashDesk, ticket)
        Assert.Equal({3, 1207}, {cashDesk, ticket})
        Assert.Throws(Of ArgumentException)(Sub() ac.DecodePermissionId("5_03", cashDesk, ticket))
        Assert.Throws(Of ArgumentException)(Sub() ac.DecodePermissionId("5_x_1207", cashDesk, ticket))
    End Sub
End Class
