' Stand-in for the host's keycard library GKDLibCS: the card (RFDataCarrier and its layers), the
' reader (BLLDevice, a plain stand-in that keeps the card in memory) and the layer and barcode codings.
' The codings are this project's own layout: each field written by CodeSki/CodeOcc/ToBarcodeString is
' read back by DecodeSki/DecodeOcc/FromBarcodeString.
Namespace GKDLibCS

    Public Class Descriptor
        Public ChipId As Integer
        Public SerialNumber As String
        Public IsSecure As Boolean

        Public Sub New(ByVal ChipId As Integer, ByVal SerialNumber As String, ByVal IsSecure As Boolean)
            Me.ChipId = ChipId
            Me.SerialNumber = SerialNumber
            Me.IsSecure = IsSecure
        End Sub

        Public Overrides Function ToString() As String
            Return ChipId & "-" & SerialNumber
        End Function
    End Class

    ''' <summary>The action pending on a layer until the reader writes the card.</summary>
    Public Enum LayerActionEnum
        None = 0
        Create = 1
        Update = 2
        Delete = 3
        DoNothing = 4
    End Enum

    Public Enum VarLayerInternalStatus
        OK = 0
        INVALID_VARLAYER_DATA = 2
    End Enum

    Public Class Layer
        Public ApplicationNumber As Integer
        Public CompanyNumber As Integer
        Public LayerNumber As Integer
        Public Invalidated As Boolean
        Public ExpiryDate As Date
        Public Deposit As Boolean
        Public LayerAction As LayerActionEnum
        Public ExpiredLayerMarkedForDeletion As Boolean
        Public Data As Byte() = New Byte() {}

        Friend Function MemberwiseCopy() As Layer
            Return CType(MemberwiseClone(), Layer)
        End Function

        Public Sub MarkLayerForDeletion()
            LayerAction = LayerActionEnum.Delete
        End Sub
    End Class

    Public Class RFLayer
        Inherits Layer
        Public DataCarrier As RFDataCarrier
    End Class

    ''' <summary>A keycard. Layers is Nothing until the card holds a layer list.</summary>
    Public Class RFDataCarrier
        Public Descriptor As Descriptor
        Private LayerList As List(Of RFLayer)

        Public Sub New(ByVal Descriptor As Descriptor)
            Me.Descriptor = Descriptor
        End Sub

        Public ReadOnly Property AllLayers As List(Of RFLayer)
            Get
                If LayerList Is Nothing Then LayerList = New List(Of RFLayer)
                Return LayerList
            End Get
        End Property

        Public ReadOnly Property Layers As RFLayer()
            Get
                Return LayerList?.ToArray()
            End Get
        End Property

        Public Function AddLayer(ByVal NewLayer As RFLayer) As RFLayer
            NewLayer.DataCarrier = Me
            AllLayers.Add(NewLayer)
            Return NewLayer
        End Function

        ''' <summary>A copy of the card and its layers, as a reader reads it: it holds a layer list, empty when the card is blank.</summary>
        Friend Function Copy() As RFDataCarrier
            Dim card As New RFDataCarrier(Descriptor) With {.LayerList = New List(Of RFLayer)}
            For Each l As RFLayer In AllLayers
                Dim c As RFLayer = CType(l.MemberwiseCopy(), RFLayer)
                c.Data = CType(l.Data.Clone(), Byte())
                card.AddLayer(c)
            Next
            Return card
        End Function

        Public Function FindSkiLayers() As List(Of RFLayer)
            Return AllLayers.Where(Function(l) l.LayerAction <> LayerActionEnum.Delete AndAlso KDHelper.IsApplicationSki(l.ApplicationNumber)).ToList()
        End Function

        Public Function FindLayer(ByVal ApplicationNumber As Integer, ByVal CompanyNumber As Integer) As RFLayer
            Return AllLayers.FirstOrDefault(Function(l) l.LayerAction <> LayerActionEnum.Delete AndAlso l.ApplicationNumber = ApplicationNumber AndAlso l.CompanyNumber = CompanyNumber)
        End Function
    End Class

    Public Class KDHelper
        Public Const SkiApplication As Integer = &H30
        Public Const OccApplication As Integer = &H31

        Public Shared Function IsApplicationSki(ByVal ApplicationNumber As Integer) As Boolean
            Return ApplicationNumber = SkiApplication OrElse ApplicationNumber = OccApplication
        End Function
    End Class

    Public Class DirectoryEntry
        Public LayerNumber As Integer
        Public ApplicationNumber As Integer
        Public CompanyNumber As Integer
    End Class

    ''' <summary>The list of a card's layers, as the reader reads it.</summary>
    Public Class Directory
        Public Descriptor As Descriptor
        Public Entries As New List(Of DirectoryEntry)

        Public Sub New(ByVal Card As RFDataCarrier)
            Descriptor = Card.Descriptor
            For Each l As RFLayer In Card.AllLayers
                Entries.Add(New DirectoryEntry With {.LayerNumber = l.LayerNumber, .ApplicationNumber = l.ApplicationNumber, .CompanyNumber = l.CompanyNumber})
            Next
        End Sub

        Public Function FindEntry(ByVal LayerNumber As Integer) As DirectoryEntry
            Return Entries.FirstOrDefault(Function(e) e.LayerNumber = LayerNumber)
        End Function
    End Class

    Public Interface IDataCarrierUpdater
        Sub UpdateDataCarrier(ByVal dc As RFDataCarrier)
    End Interface

    ''' <summary>The card reader (a device: a plain stand-in). It holds its own copy of the card in memory;
    ''' Card reads a fresh copy of what was last written, so edits not written leave the card as it was.</summary>
    Public Class BLLDevice
        Implements IDataCarrierUpdater

        Private Written As RFDataCarrier

        Public Sub New(ByVal Card As RFDataCarrier)
            Written = Card.Copy()
        End Sub

        Public ReadOnly Property Card As RFDataCarrier
            Get
                Return Written.Copy()
            End Get
        End Property

        Public Function Directory() As Directory
            Return New Directory(Written)
        End Function

        ''' <summary>Writes a copy of the card: drops the layers marked for deletion, numbers the new ones, clears the actions.</summary>
        Public Sub UpdateDataCarrier(ByVal Card As RFDataCarrier) Implements IDataCarrierUpdater.UpdateDataCarrier
            Dim dc As RFDataCarrier = Card.Copy()
            dc.AllLayers.RemoveAll(Function(l) l.LayerAction = LayerActionEnum.Delete)
            Dim nextNumber As Integer = If(dc.AllLayers.Count = 0, 0, dc.AllLayers.Max(Function(l) l.LayerNumber))
            For Each l As RFLayer In dc.AllLayers
                If l.LayerNumber = 0 Then
                    nextNumber += 1
                    l.LayerNumber = nextNumber
                End If
                l.LayerAction = LayerActionEnum.None
            Next
            Written = dc
        End Sub

        Public Sub DeleteDirectoryEntry(ByVal Entry As DirectoryEntry)
            Written.AllLayers.RemoveAll(Function(l) l.LayerNumber = Entry.LayerNumber)
        End Sub
    End Class

    Public Structure KD_TIME
        Public kd_year As Integer
        Public kd_mon As Integer
        Public kd_day As Integer
    End Structure
End Namespace
