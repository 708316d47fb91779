''' <summary>
''' Plays the host's part: loads the plug-in as the cash desk does, then sells each ticket code given
''' on the command line onto one blank keycard in the stand-in reader and shows the card.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim ac As New GAccessControlSki370()
        GSDControl.GAccessControl.CurrentAccessControl = ac
        Dim ok As Boolean = ac.Init()
        Console.WriteLine("Init " & If(ok, "succeeded", "failed"))
        ' Exits with 1 only when Init fails; with Init succeeded and no ticket codes it returns 0
        ' without touching a card.
        If Not ok OrElse args.Length = 0 Then Return If(ok, 0, 1)

        ' Read from the host settings, section G7, key CompanyCode, and empty when that key is
        ' missing.
        Dim company As String = New GData.GDGlobal().GD.CompanyCode.Value
        Dim card As New GKDLibCS.RFDataCarrier(New GKDLibCS.Descriptor(1, "4711", True))
        ' The reader keeps its own copy of the card, so card stays blank. Each reader.Card is a
        ' fresh copy of what was last written, so every sale starts from the card the previous
        ' sale left.
        Dim reader As New GKDLibCS.BLLDevice(card)
        ' Incremented before each sale, so the first request gets 1001 and the Code
        ' company-03-1001.
        Dim controlNumber As Integer = 1000
        For Each code As String In args
            controlNumber += 1
            Dim request As New GDevice.GRequest
            request.CompanyCode.Value = company
            request.CashDeskCode.Value = "03"
            request.Code.Value = company & "-03-" & controlNumber
            request.TicketCode.Value = code
            request.StartValidityDate.Value = Today
            request.StopValidityDate.Value = Today.AddDays(6)
            request.RTicketsCodes.Add(New GDevice.GRTicketCode With {.TicketCode = code, .StartValidity = Today, .EndValidity = Today.AddDays(6)})
            Dim response As GSDControl.EncodeKeycardResponseView = ac.EncodeKeycard(reader, reader.Card, request, False, False, False)
            ' Status prints as its enum name, for example "Sale X: OK (eOK)". The status text is
            ' added only when it is not empty.
            Console.WriteLine("Sale " & code & ": " & If(response.Success, "OK", "failed") & " (" & request.Status.ToString() & If(request.StatusText <> "", ": " & request.StatusText, "") & ")")
        Next

        Dim permissions As GSDControl.PermissionResponseView = ac.GetKeycardPermissions(company, reader.Card)
        Console.WriteLine("Card " & card.Descriptor.ToString() & ":")
        If permissions IsNot Nothing Then
            For Each p As GSDControl.PermissionView In permissions.Permissions
                Console.WriteLine("  " & p.Id & "  " & p.Label & "  until " & p.EndValidityDate.ToString("yyyy-MM-dd"))
                ' If(…, {}) turns a Nothing result into an empty array, so the loop prints no
                ' properties instead of failing.
                For Each prop As GSDControl.PermissionView.DisplayProperty In If(p.GetDisplayProperties(), {})
                    Console.WriteLine("      " & prop.Name & ": " & prop.Value)
                Next
            Next
        End If
        ' Returns 0 even when sales failed.
        Return 0
    End Function
End Module
