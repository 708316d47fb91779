' Stand-in for the host's library GDevice: the sale request handed to the plug-in and its fields.
Namespace GDevice

    Public Class GDeclaration
        Public Enum EChipType
            Keycard = 1
            BarCode = 12
            CBARCODEA = 26
        End Enum

        Public Enum ERequestStatus
            eOK = 0
            eInvalidInput
            eGKDOperationCanceledByUser
            eKDException
            eKDNotSecure
            eKDNotSecureNoCheck
            eKDSkiDeposit
            eKDUnknowControlData
            eKDLawControlValueNotConfigured
            eKDLayerAlreadyExists
            eKDUnknownCashDesk
            eKDCryptoKeyNotFound
            eKDInvalidCodeType
            eKDInvalidValue
            eKDSkiHoursExceed
            eKDSkiDaysExceed
            eKDSkiPointsExceed
            eKDSkiAreasExceed
            eKDInvalidSkiMask
            eKDStartValidDate
            eKDInvalidLayerData
            eKDRHInToday
            eKDRHNoContingencies
            eKDInvalidDataCarrierStatus
            eKDLevelNumberWrong
        End Enum

        Public Enum NotifyNotSecureEnum
            eNoNotify = 0
            eWarnNotSecure = 1
            eLinkToGACM = 2
        End Enum

        Public Enum EFieldStyle
            FieldStyle_Horiz = 0
            FieldStyle_Vert = 1
        End Enum

        Public Enum EFieldType
            FieldText = 0
            FieldBarStd2Of5 = 1
        End Enum
    End Class

    ''' <summary>One ticket code of a sale.</summary>
    Public Class GRTicketCode
        Public TicketCode As String
        Public NumberOfUnit As Integer
        Public StartValidity As Date
        Public EndValidity As Date
        Public PermissionUPID As String
        Public PermissionSerialNumber As String
        Public DomainNumber As Integer
    End Class

    ''' <summary>A sale as the cash desk hands it on. Code is "company-cashdesk-controlnumber".</summary>
    Public Class GRequest
        Public CompanyCode As New GBasic.GBString
        Public Code As New GBasic.GBString
        Public CashDeskCode As New GBasic.GBString
        Public TicketCode As New GBasic.GBString
        Public PriceGroupCode As New GBasic.GBString
        Public ContractCustomerCode As New GBasic.GBString
        Public SerialNumber As New GBasic.GBString
        Public StartValidityDate As New GBasic.GBDate
        Public StopValidityDate As New GBasic.GBDate
        Public IsDeposit As Boolean
        Public IsSpecimen As Boolean
        Public Duplicate As Boolean
        Public RTicketsCodes As New GBasic.GGenericCollection(Of GRTicketCode)
        Public Status As GDeclaration.ERequestStatus = GDeclaration.ERequestStatus.eOK
        Public StatusText As String = ""
        Public NotifyNotSecure As GDeclaration.NotifyNotSecureEnum = GDeclaration.NotifyNotSecureEnum.eNoNotify

        Public Function IsDuplicate() As Boolean
            Return Duplicate
        End Function

        Public Function GetControlNumber() As Integer
            Return CInt(Code.Value.Substring(Code.Value.LastIndexOf("-"c) + 1))
        End Function
    End Class

    ''' <summary>A printed field of a ticket.</summary>
    Public Class GRField
        Public FieldType As GDeclaration.EFieldType
        Public Style As GDeclaration.EFieldStyle
        Public Format As Integer
        Public AutoIncr As Integer
        Public Font As Integer
        Public Info As String
        Public X As Integer
        Public Y As Integer
    End Class

    Public Class DevStatusAndInfo
        Public Shared Sub UpdateRequestWithException(ByVal Request As GRequest, ByVal ex As Exception)
            Request.Status = GDeclaration.ERequestStatus.eKDException
            Request.StatusText = ex.Message
        End Sub
    End Class
End Namespace
