' Abstract base for ski access-control permission views: it fixes the access control type to Ac
' and returns False or Nothing for display properties, more-info properties and paylater, leaving
' the remaining members to subclasses.
Imports GBasic
Imports GData
Imports GSDControl

<Serializable>
Public MustInherit Class GPermissionSki370
  Inherits PermissionView

  Public RightNumber As Byte
  Public LeftNumber As Byte

  ''' <summary>
  ''' These lookup objects are NonSerialized, so after deserialization only the integer
  ''' SDInternalRef fields below remain; nothing in this class fills either set.
  ''' </summary>
  <NonSerialized()> Friend ACSkiValidity As GACSkiValidity
  <NonSerialized()> Friend ACSkiTicket As GACSkiTicket
  <NonSerialized()> Friend ACSkiCustomerType As GACSkiCustomerType
  Public ACSkiCustomerType_SDInternalRef As Integer
  Public ACSkiValidity_SDInternalRef As Integer
  Public ACSkiTicket_SDInternalRef As Integer

  Public Sub New(dataCarrierId As GSDControl.DataCarrierIdView)
    MyBase.New(dataCarrierId)
  End Sub

  Public Overrides ReadOnly Property AccessControlType As GSDControl.GAccessControl.AccessControlTypeEnum
    Get
      Return GSDControl.GAccessControl.AccessControlTypeEnum.Ac
    End Get
  End Property

  Public Overrides Function GetDisplayProperties() As PermissionView.DisplayProperty()
    Return Nothing
  End Function

  Public Overrides Function GetMoreInfoProperties() As PermissionView.MoreInfoProperty()
    Return Nothing
  End Function

  Public Overrides Function IsPaylaterAble() As Boolean
    Return False
  End Function

  Public Overrides Function FindPaylaterData(Ticket As GTicket, PriceGroup As GPriceGroup) As PaylaterView
    Return Nothing
  End Function

End Class
