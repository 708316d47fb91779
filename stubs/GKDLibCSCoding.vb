' Stand-in for the host's keycard library GKDLibCS, part two: the codings of ski and OCC layers and
' of barcodes. This is the project's own byte layout (see STUBS.md), not the maker's.
Imports System.IO
Imports System.Security.Cryptography

Namespace GKDLibCS.Coding.Ski

    Public Enum GKD_TIME_TYPE
        KD_TIME_TYPE_NotSpecified = 0
        KD_TIME_TYPE_Hour = 1
        HHMM = 1
        KD_TIME_TYPE_Day = 2
        Day = 2
        KD_TIME_TYPE_WeekDay = 3
        KD_TIME_TYPE_Month = 4
        Month = 4
        KD_TIME_TYPE_Year = 5
        Year = 5
    End Enum

    Public Enum Coding
        Ski = 0
        Occ = 1
    End Enum

    Public Enum DecodeStatus
        Ok = 0
        UnknownFixData = 1
        UnknownVarData = 2
        PublicKeyNotFound = 3
        UnknownMaskNumber = 4
    End Enum

    Public Class bm_skidata
        Public MaskNumber As Byte
        Public LeftNumber As Byte
        Public RightNumber As Byte
        Public CashComputer As Byte
        Public NoProg As Integer
        Public Transaction As Byte
        Public PsLsBits As Byte
        Public Position As Byte
        Public BTMonth As Byte
        Public BTDay As Byte
        Public BTHour As Byte
        Public BTMinute As Byte
        Public CompanyOffset As Byte
        Public UseCounter As Byte
        Public TimeType As Byte
        Public TimeValue As Byte
        Public Graduation As Byte
        Public Vip As Byte
        Public ExpiryDate As Date
        Public Deposit As Boolean
    End Class

    Public Class bm_mask14
        Public HoursAccount As Integer
    End Class

    Public Class bm_mask25
        Public Account1 As Integer
        Public Account2 As Integer
        Public Account3 As Integer
        Public FirstEntry As Integer
        Public HourAccountToday As Byte
        Public LastDebitHour As Byte
        Public DTHour As Byte
        Public DTMinute As Byte
    End Class

    Public Class bm_mask50
        Public DTHour As Byte
        Public DTMinute As Byte
    End Class

    Public Class bm_mask51
        Public FirstEntry As Integer
        Public RemainingDays As Integer
    End Class

    Public Class bm_mask52
        Public RemainingPoints As Integer
    End Class

    Public Class bm_mask53
        Public Sections As Integer() = New Integer(6) {}
    End Class

    Public Class bm_mask54
        Public RawData As Integer
    End Class

    Public Structure sd_mask54_area
        Public Days As Integer
        Public Len As Integer
        Public Marker As Boolean
    End Structure

    ''' <summary>Mask 54: each area with a length takes Len bits of days and one marker bit, from the low bit up.</summary>
    Public Class CodeMask54
        Public Shared Function Encode(ByVal Areas As sd_mask54_area()) As Integer
            Dim raw As Long = 0
            Dim shift As Integer = 0
            For Each a As sd_mask54_area In Areas
                If a.Len <= 0 Then Continue For
                raw = raw Or (CLng(a.Days And ((1 << a.Len) - 1)) << shift)
                raw = raw Or (CLng(If(a.Marker, 1, 0)) << (shift + a.Len))
                shift += a.Len + 1
            Next
            Return CInt(If(raw > Integer.MaxValue, raw - &H100000000L, raw))
        End Function

        Public Shared Sub Decode(ByVal Areas As sd_mask54_area(), ByVal RawData As Integer)
            Dim raw As Long = RawData And &HFFFFFFFFL
            For i As Integer = 0 To Areas.Length - 1
                If Areas(i).Len <= 0 Then Continue For
                Areas(i).Days = CInt(raw And ((1L << Areas(i).Len) - 1))
                raw >>= Areas(i).Len
                Areas(i).Marker = (raw And 1) <> 0
                raw >>= 1
            Next
        End Sub
    End Class

    ''' <summary>What the decoder asks for the key of an OCC layer.</summary>
    Public Interface IOccKeyFinder
        Function FindKey(ByVal ClubId As Integer, ByVal WorkstationId As Integer) As String
    End Interface

    ''' <summary>A decoded layer.</summary>
    Public MustInherit Class DecodeBase
        Public Layer As RFLayer
        Public Status As DecodeStatus = DecodeStatus.Ok
        Public IsChecksumFixOK As Boolean = True
        Public IsChecksumVarOK As Boolean = True
        Public IsDepot As Boolean
        Public ExpirationDate As Date
        Public IsAlreadyUsed As Boolean
        Public LastUseDate As Date
        Public OpenBitmapV3 As Boolean

        Public MustOverride ReadOnly Property Coding As Coding

        Public Shared Function Decode(ByVal Layer As RFLayer, ByVal KeyFinder As IOccKeyFinder) As DecodeBase
            If Layer.ApplicationNumber = KDHelper.OccApplication Then Return New DecodeOcc(Layer, KeyFinder)
            Return New DecodeSki(Layer)
        End Function

        ''' <summary>Expired before Day and no deposit (a deposit is paid back, not dropped).</summary>
        Public Function IsExpiredLevelThatCanBeDeleted(ByVal Day As Date) As Boolean
            Return Status = DecodeStatus.Ok AndAlso Not IsDepot AndAlso ExpirationDate.Date < Day.Date
        End Function

        Friend Shared Function Checksum(ByVal Data As Byte(), ByVal Start As Integer, ByVal Count As Integer) As Byte
            Dim sum As Integer = &H5A
            For i As Integer = Start To Start + Count - 1
                sum = (sum + Data(i)) And &HFF
            Next
            Return CByte(sum)
        End Function
    End Class

    ''' <summary>A ski layer: fixed part (ticket, usage, expiry) with its checksum, then the mask's part with its own.</summary>
    Public Class DecodeSki
        Inherits DecodeBase

        Friend Const FixLength As Integer = 26
        Public bm As New bm_skidata
        Public bm14 As New bm_mask14
        Public bm25 As New bm_mask25
        Public bm50 As New bm_mask50
        Public bm51 As New bm_mask51
        Public bm52 As New bm_mask52
        Public bm53 As New bm_mask53
        Public bm54 As New bm_mask54

        Public Overrides ReadOnly Property Coding As Coding
            Get
                Return Ski.Coding.Ski
            End Get
        End Property

        Friend Shared Function VarLength(ByVal Mask As Integer) As Integer
            Select Case Mask
                Case 14, 52, 54 : Return 4
                Case 25 : Return 20
                Case 50 : Return 2
                Case 51 : Return 8
                Case 53 : Return 28
            End Select
            Return -1
        End Function

        Public Sub New(ByVal Layer As RFLayer)
            Me.Layer = Layer
            Dim d As Byte() = Layer.Data
            If d.Length < FixLength + 1 Then
                Status = DecodeStatus.UnknownFixData
                IsChecksumFixOK = False
                Return
            End If
            IsChecksumFixOK = Checksum(d, 0, FixLength) = d(FixLength)
            Using r As New BinaryReader(New MemoryStream(d))
                With bm
                    .MaskNumber = r.ReadByte() : .LeftNumber = r.ReadByte() : .RightNumber = r.ReadByte() : .CashComputer = r.ReadByte()
                    .NoProg = r.ReadInt32()
                    .Transaction = r.ReadByte() : .PsLsBits = r.ReadByte() : .Position = r.ReadByte()
                    .BTMonth = r.ReadByte() : .BTDay = r.ReadByte() : .BTHour = r.ReadByte() : .BTMinute = r.ReadByte()
                    .CompanyOffset = r.ReadByte() : .UseCounter = r.ReadByte()
                    .TimeType = r.ReadByte() : .TimeValue = r.ReadByte() : .Graduation = r.ReadByte() : .Vip = r.ReadByte()
                End With
                Dim year As Integer = r.ReadUInt16(), month As Integer = r.ReadByte(), day As Integer = r.ReadByte()
                Dim flags As Byte = r.ReadByte()
                r.ReadByte()
                bm.Deposit = (flags And 1) <> 0
                IsDepot = bm.Deposit
                OpenBitmapV3 = (flags And 2) <> 0
                Try
                    bm.ExpiryDate = New Date(year, month, day)
                    ExpirationDate = bm.ExpiryDate
                Catch ex As ArgumentOutOfRangeException
                    Status = DecodeStatus.UnknownFixData
                    Return
                End Try
                IsAlreadyUsed = bm.UseCounter > 0
                If bm.BTMonth <> 0 AndAlso bm.BTDay <> 0 Then
                    ' The year in which the date exists: a 29 February not in the expiry's year lies in the year before.
                    Dim useYear As Integer = If(bm.BTDay > Date.DaysInMonth(ExpirationDate.Year, bm.BTMonth), ExpirationDate.Year - 1, ExpirationDate.Year)
                    LastUseDate = New Date(useYear, bm.BTMonth, bm.BTDay, bm.BTHour, bm.BTMinute, 0)
                    If LastUseDate > ExpirationDate.AddDays(1) Then LastUseDate = LastUseDate.AddYears(-1)
                End If
                Dim varLen As Integer = VarLength(bm.MaskNumber)
                If varLen < 0 Then
                    Status = DecodeStatus.UnknownMaskNumber
                    Return
                End If
                If d.Length < FixLength + 1 + varLen + 1 Then
                    Status = DecodeStatus.UnknownVarData
                    Return
                End If
                IsChecksumVarOK = Checksum(d, FixLength + 1, varLen) = d(FixLength + 1 + varLen)
                Select Case bm.MaskNumber
                    Case 14 : bm14.HoursAccount = r.ReadInt32()
                    Case 25
                        bm25.Account1 = r.ReadInt32() : bm25.Account2 = r.ReadInt32() : bm25.Account3 = r.ReadInt32() : bm25.FirstEntry = r.ReadInt32()
                        bm25.HourAccountToday = r.ReadByte() : bm25.LastDebitHour = r.ReadByte() : bm25.DTHour = r.ReadByte() : bm25.DTMinute = r.ReadByte()
                    Case 50 : bm50.DTHour = r.ReadByte() : bm50.DTMinute = r.ReadByte()
                    Case 51 : bm51.FirstEntry = r.ReadInt32() : bm51.RemainingDays = r.ReadInt32()
                    Case 52 : bm52.RemainingPoints = r.ReadInt32()
                    Case 53
                        For i As Integer = 0 To 6
                            bm53.Sections(i) = r.ReadInt32()
                        Next
                    Case 54 : bm54.RawData = r.ReadInt32()
                End Select
            End Using
        End Sub
    End Class

    ''' <summary>Writes a ski layer in the layout that DecodeSki reads.</summary>
    Public Class CodeSki
        Public bm As New bm_skidata
        Public bm14 As New bm_mask14
        Public bm25 As New bm_mask25
        Public bm50 As New bm_mask50
        Public bm51 As New bm_mask51
        Public bm52 As New bm_mask52
        Public bm53 As New bm_mask53
        Public bm54 As New bm_mask54
        Public mm54 As sd_mask54_area() = New sd_mask54_area(4) {}
        Public OpenBitmapV3 As Boolean

        Public Sub SetExpirationDate(ByVal Expiry As Date, ByVal Deposit As Boolean)
            bm.ExpiryDate = Expiry
            bm.Deposit = Deposit
        End Sub

        Public Sub UpdateMask54RawData()
            bm54.RawData = CodeMask54.Encode(mm54)
        End Sub

        ''' <summary>Takes over the card's usage state and expiry; with KeepOriginalCode also its ticket (cash desk, number, left, right).</summary>
        Public Sub CopyFromExistingLayer(ByVal Existing As bm_skidata, ByVal KeepOriginalCode As Boolean)
            With bm
                .ExpiryDate = Existing.ExpiryDate : .Deposit = Existing.Deposit
                .Transaction = Existing.Transaction : .PsLsBits = Existing.PsLsBits : .Position = Existing.Position
                .BTMonth = Existing.BTMonth : .BTDay = Existing.BTDay : .BTHour = Existing.BTHour : .BTMinute = Existing.BTMinute
                .CompanyOffset = Existing.CompanyOffset : .UseCounter = Existing.UseCounter
                If KeepOriginalCode Then
                    .CashComputer = Existing.CashComputer : .NoProg = Existing.NoProg
                    .LeftNumber = Existing.LeftNumber : .RightNumber = Existing.RightNumber
                End If
            End With
        End Sub

        Public Function ToBytes() As Byte()
            Using ms As New MemoryStream, w As New BinaryWriter(ms)
                With bm
                    w.Write(.MaskNumber) : w.Write(.LeftNumber) : w.Write(.RightNumber) : w.Write(.CashComputer)
                    w.Write(.NoProg)
                    w.Write(.Transaction) : w.Write(.PsLsBits) : w.Write(.Position)
                    w.Write(.BTMonth) : w.Write(.BTDay) : w.Write(.BTHour) : w.Write(.BTMinute)
                    w.Write(.CompanyOffset) : w.Write(.UseCounter)
                    w.Write(.TimeType) : w.Write(.TimeValue) : w.Write(.Graduation) : w.Write(.Vip)
                End With
                w.Write(CUShort(bm.ExpiryDate.Year)) : w.Write(CByte(bm.ExpiryDate.Month)) : w.Write(CByte(bm.ExpiryDate.Day))
                w.Write(CByte(If(bm.Deposit, 1, 0) Or If(OpenBitmapV3, 2, 0)))
                w.Write(CByte(0))
                Select Case bm.MaskNumber
                    Case 14 : w.Write(bm14.HoursAccount)
                    Case 25
                        w.Write(bm25.Account1) : w.Write(bm25.Account2) : w.Write(bm25.Account3) : w.Write(bm25.FirstEntry)
                        w.Write(bm25.HourAccountToday) : w.Write(bm25.LastDebitHour) : w.Write(bm25.DTHour) : w.Write(bm25.DTMinute)
                    Case 50 : w.Write(bm50.DTHour) : w.Write(bm50.DTMinute)
                    Case 51 : w.Write(bm51.FirstEntry) : w.Write(bm51.RemainingDays)
                    Case 52 : w.Write(bm52.RemainingPoints)
                    Case 53
                        For i As Integer = 0 To 6
                            w.Write(bm53.Sections(i))
                        Next
                    Case 54 : w.Write(bm54.RawData)
                End Select
                w.Write(CByte(0))
                w.Flush()
                Dim d As Byte() = ms.ToArray()
                Dim fix As Integer = DecodeSki.FixLength
                d(fix) = DecodeBase.Checksum(d, 0, fix)
                d(d.Length - 1) = DecodeBase.Checksum(d, fix + 1, d.Length - fix - 2)
                Return d
            End Using
        End Function

        Public Function MakeNewLayer(ByVal dc As RFDataCarrier, ByVal ApplicationNumber As Integer, ByVal CompanyNumber As Integer, ByVal Invalidated As Boolean, ByVal OpenBitmapsV3 As Boolean) As RFLayer
            OpenBitmapV3 = OpenBitmapsV3
            Dim l As New RFLayer With {.ApplicationNumber = ApplicationNumber, .CompanyNumber = CompanyNumber, .Invalidated = Invalidated, .LayerAction = LayerActionEnum.Create}
            UpdateLayer(l)
            l.LayerAction = LayerActionEnum.Create
            Return dc.AddLayer(l)
        End Function

        Public Sub UpdateLayer(ByVal l As RFLayer)
            l.Data = ToBytes()
            l.ExpiryDate = bm.ExpiryDate
            l.Deposit = bm.Deposit
            l.LayerAction = LayerActionEnum.Update
        End Sub
    End Class

    Public Enum OccTicketType
        TimeInterval = 0
        Limited = 1
        Day = 1
    End Enum

    Public Enum OccUnit
        None = 0
        Day = 0
        Point = 1
        DayOfWeek = 2
    End Enum

    Public Enum OccStartMode
        [New] = 0
        ContinueDepot = 1
        Delayed = 1
    End Enum

    Public Enum OccTicketState
        ValidityEnd = 0
        Canceled = 1
    End Enum

    Public Class OCCData
        Public IssuerRegion As Integer
        Public UsageDomain As Integer
        Public SubDomain As Integer
        Public Workstation As Integer
        Public SerialNumberEx2 As UInteger
        Public StartDate As Date
        Public ExpiryDate As Date
        Public DateTimeIssued As Date
        Public CurrencyCode As String = ""
        Public Price As Integer
        Public TicketId As Integer
        Public Restrictions As Integer
        Public UserType As Integer
        Public UserIdRegion As Integer
        Public UserIdWorkstation As Integer
        Public UserId As Integer
        Public TargetRegion As Integer
        Public TicketType As OccTicketType
        Public Unit As OccUnit
        Public Duration As Integer
        Public StartTime As TimeSpan
        Public StartMode As OccStartMode
        Public Initialized As Boolean
        Public TicketState As OccTicketState
        Public FirstEntry As Date
        Public CurrentDay As Integer
        Public RemainingDuration As Integer

        Friend Sub Write(ByVal w As BinaryWriter)
            For Each v As Integer In {IssuerRegion, UsageDomain, SubDomain, Price, TicketId, Restrictions, UserType, UserIdRegion, UserIdWorkstation, UserId, TargetRegion, TicketType, Unit, Duration, StartMode, If(Initialized, 1, 0), TicketState, CurrentDay, RemainingDuration}
                w.Write(v)
            Next
            w.Write(SerialNumberEx2)
            For Each d As Date In {StartDate, ExpiryDate, DateTimeIssued, FirstEntry}
                w.Write(d.Ticks)
            Next
            w.Write(StartTime.Ticks)
            w.Write(CurrencyCode)
        End Sub

        Friend Sub Read(ByVal r As BinaryReader)
            IssuerRegion = r.ReadInt32() : UsageDomain = r.ReadInt32() : SubDomain = r.ReadInt32() : Price = r.ReadInt32()
            TicketId = r.ReadInt32() : Restrictions = r.ReadInt32() : UserType = r.ReadInt32() : UserIdRegion = r.ReadInt32()
            UserIdWorkstation = r.ReadInt32() : UserId = r.ReadInt32() : TargetRegion = r.ReadInt32()
            TicketType = CType(r.ReadInt32(), OccTicketType) : Unit = CType(r.ReadInt32(), OccUnit) : Duration = r.ReadInt32()
            StartMode = CType(r.ReadInt32(), OccStartMode) : Initialized = r.ReadInt32() <> 0 : TicketState = CType(r.ReadInt32(), OccTicketState)
            CurrentDay = r.ReadInt32() : RemainingDuration = r.ReadInt32()
            SerialNumberEx2 = r.ReadUInt32()
            StartDate = New Date(r.ReadInt64()) : ExpiryDate = New Date(r.ReadInt64()) : DateTimeIssued = New Date(r.ReadInt64()) : FirstEntry = New Date(r.ReadInt64())
            StartTime = New TimeSpan(r.ReadInt64())
            CurrencyCode = r.ReadString()
        End Sub
    End Class

    ''' <summary>OCC layer: workstation, the OCC data and an HMAC of them with the club's key.</summary>
    Public Class CodeOcc
        Friend Const MacLength As Integer = 16

        Friend Shared Function Mac(ByVal Key As String, ByVal Data As Byte(), ByVal Count As Integer) As Byte()
            Using h As New HMACSHA256(Text.Encoding.UTF8.GetBytes(Key))
                Return h.ComputeHash(Data, 0, Count).Take(MacLength).ToArray()
            End Using
        End Function

        Public Shared Function Code(ByVal dc As RFDataCarrier, ByVal Data As OCCData, ByVal Key As String) As RFLayer
            If String.IsNullOrEmpty(Key) Then Throw New ArgumentException("OCC key missing")
            Using ms As New MemoryStream, w As New BinaryWriter(ms)
                w.Write(Data.Workstation)
                Data.Write(w)
                w.Flush()
                Dim body As Byte() = ms.ToArray()
                Dim l As New RFLayer With {.ApplicationNumber = KDHelper.OccApplication, .CompanyNumber = Data.IssuerRegion, .ExpiryDate = Data.ExpiryDate,
                                           .Deposit = Data.StartMode = OccStartMode.ContinueDepot, .LayerAction = LayerActionEnum.Create,
                                           .Data = body.Concat(Mac(Key, body, body.Length)).ToArray()}
                Return dc.AddLayer(l)
            End Using
        End Function
    End Class

    Public Class DecodeOcc
        Inherits DecodeBase

        Public Data As New OCCData

        Public Overrides ReadOnly Property Coding As Coding
            Get
                Return Ski.Coding.Occ
            End Get
        End Property

        Public Sub New(ByVal Layer As RFLayer, ByVal KeyFinder As IOccKeyFinder)
            Me.Layer = Layer
            Dim d As Byte() = Layer.Data
            If d.Length < 4 + CodeOcc.MacLength Then
                Status = DecodeStatus.UnknownFixData
                IsChecksumFixOK = False
                Return
            End If
            Data.Workstation = BitConverter.ToInt32(d, 0)
            Dim key As String = If(KeyFinder Is Nothing, Nothing, KeyFinder.FindKey(Layer.CompanyNumber, Data.Workstation))
            If String.IsNullOrEmpty(key) Then
                Status = DecodeStatus.PublicKeyNotFound
                Return
            End If
            Dim bodyLength As Integer = d.Length - CodeOcc.MacLength
            IsChecksumVarOK = CodeOcc.Mac(key, d, bodyLength).SequenceEqual(d.Skip(bodyLength))
            Try
                Using r As New BinaryReader(New MemoryStream(d, 4, bodyLength - 4))
                    Data.Read(r)
                End Using
            Catch ex As Exception When TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is ArgumentException
                Status = DecodeStatus.UnknownVarData
                Return
            End Try
            ExpirationDate = Data.ExpiryDate
            IsDepot = Data.StartMode = OccStartMode.ContinueDepot
            IsAlreadyUsed = Data.Initialized
            LastUseDate = Data.FirstEntry.Date.AddDays(Data.CurrentDay)
        End Sub
    End Class
End Namespace

Namespace GKDLibCS.Coding.SkiBarcode

    Public Enum SD_BARCODE_TYPE
        BAR_SIMPLE = 0
        SD_BARCODE_370 = 1
    End Enum

    ''' <summary>A barcode: "5", then fixed-width fields, then a check digit.</summary>
    Public Class bm_barcode
        Public CompanyNumber As Integer
        Public CashComputer As Byte
        Public NoProg As Integer
        Public NoProgHour As Integer
        Public ExpYear As Byte
        Public ExpMonth As Byte
        Public ExpDay As Byte
        Public LeftNumber As Byte
        Public RightNumber As Byte
        Public DTHour As Byte
        Public DTMinute As Byte

        Private Shared ReadOnly Widths As Integer() = {3, 3, 6, 3, 1, 2, 2, 3, 3, 2, 2}

        Private Function Fields() As Integer()
            Return {CompanyNumber, CashComputer, NoProg, NoProgHour, ExpYear, ExpMonth, ExpDay, LeftNumber, RightNumber, DTHour, DTMinute}
        End Function

        Private Shared Function CheckDigit(ByVal Digits As String) As Integer
            Dim sum As Integer = 0
            For i As Integer = 0 To Digits.Length - 1
                sum += (AscW(Digits(i)) - 48) * If(i Mod 2 = 0, 3, 1)
            Next
            Return (10 - sum Mod 10) Mod 10
        End Function

        Public Function ToBarcodeString(ByVal Type As SD_BARCODE_TYPE) As String
            Dim s As New Text.StringBuilder("5")
            Dim values As Integer() = Fields()
            For i As Integer = 0 To values.Length - 1
                s.Append(values(i).ToString(New String("0"c, Widths(i))))
            Next
            Return s.Append(CheckDigit(s.ToString())).ToString()
        End Function

        Public Shared Function FromBarcodeString(ByVal Text As String) As bm_barcode
            Dim v(Widths.Length - 1) As Integer
            Dim pos As Integer = 1
            For i As Integer = 0 To Widths.Length - 1
                v(i) = Integer.Parse(Text.Substring(pos, Widths(i)))
                pos += Widths(i)
            Next
            Return New bm_barcode With {.CompanyNumber = v(0), .CashComputer = CByte(v(1)), .NoProg = v(2), .NoProgHour = v(3), .ExpYear = CByte(v(4)), .ExpMonth = CByte(v(5)),
                                        .ExpDay = CByte(v(6)), .LeftNumber = CByte(v(7)), .RightNumber = CByte(v(8)), .DTHour = CByte(v(9)), .DTMinute = CByte(v(10))}
        End Function

        ''' <summary>The carrier's serial: company, cash desk and ticket number, the same for both types.</summary>
        Public Function GetDataCarrierSerialNumber(ByVal Type As SD_BARCODE_TYPE) As String
            Return CompanyNumber.ToString("000") & CInt(CashComputer).ToString("000") & NoProg.ToString("000000")
        End Function
    End Class
End Namespace
