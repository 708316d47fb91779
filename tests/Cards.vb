Imports GKDLibCS
Imports GKDLibCS.Coding.Ski

''' <summary>Keycards written by the card coding, for the tests.</summary>
Friend Module Cards
    Friend Function NewCard(Optional ByVal Serial As String = "4711", Optional ByVal Secure As Boolean = True) As RFDataCarrier
        Return New RFDataCarrier(New Descriptor(1, Serial, Secure))
    End Function

    ''' <summary>A ski layer of issuer 5, cash desk 3, ticket 1207, valid three days up to the day after tomorrow.</summary>
    Friend Function SkiLayer(ByVal Card As RFDataCarrier, ByVal Mask As Byte, ByVal LeftCode As Byte, Optional ByVal Configure As Action(Of CodeSki) = Nothing) As RFLayer
        Dim code As New CodeSki
        With code.bm
            .MaskNumber = Mask : .LeftNumber = LeftCode : .RightNumber = 1 : .CashComputer = 3 : .NoProg = 1207
            .TimeType = GKD_TIME_TYPE.Day : .TimeValue = 3
        End With
        code.SetExpirationDate(Today.AddDays(2), False)
        If Configure IsNot Nothing Then Configure(code)
        Return code.MakeNewLayer(Card, KDHelper.SkiApplication, 5, False, False)
    End Function

    Friend Function OccLayer(ByVal Card As RFDataCarrier, ByVal Workstation As Integer, ByVal TicketId As Integer, ByVal TicketType As OccTicketType, ByVal Unit As OccUnit, ByVal Remaining As Integer) As RFLayer
        Dim data As New OCCData With {.IssuerRegion = 5, .Workstation = Workstation, .SerialNumberEx2 = 3001001UI, .TicketId = TicketId, .StartDate = Today, .ExpiryDate = Today.AddDays(5),
                                      .TicketType = TicketType, .Unit = Unit, .RemainingDuration = Remaining, .FirstEntry = Today}
        Return CodeOcc.Code(Card, data, "alpine-occ-key")
    End Function

    ''' <summary>An OCC layer cut short after its first fields, sealed with a good MAC of the club's key.</summary>
    Friend Function CutOccLayer(ByVal Card As RFDataCarrier) As RFLayer
        Dim layer = OccLayer(Card, 77, 903, OccTicketType.Day, OccUnit.Day, 3)
        Dim body = layer.Data.Take(24).ToArray()
        Using mac As New Security.Cryptography.HMACSHA256(Text.Encoding.UTF8.GetBytes("alpine-occ-key"))
            layer.Data = body.Concat(mac.ComputeHash(body).Take(16)).ToArray()
        End Using
        Return layer
    End Function

    ''' <summary>Writes the card through the stand-in reader, which numbers its layers.</summary>
    Friend Function Written(ByVal Card As RFDataCarrier) As BLLDevice
        Dim reader As New BLLDevice(Card)
        reader.UpdateDataCarrier(Card)
        Return reader
    End Function
End Module
