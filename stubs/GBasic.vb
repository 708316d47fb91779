' Stand-in for the host's library GBasic: settings, messages, basic value types and collections.
Imports System.IO

Namespace GBasic

    Public Class GBGlobal
        Private Shared ReadOnly Shared_GB As New GGBasic
        Public ReadOnly Property GB As GGBasic
            Get
                Return Shared_GB
            End Get
        End Property
    End Class

    Public Class GGBasic
        Public Enum EInitMessages
            Message = 1
        End Enum

        Public Property GPath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Public Property G7Path As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Public Property LastInitError As String

        Public Shared Function MessageForInit(ByVal Kind As EInitMessages) As String
            Return "Initialisation failed: " & Kind.ToString()
        End Function

        Public Sub ErrorInitMessage(ByVal Message As String, ByVal ClassName As String, ByVal Method As String, ByVal Extra As String)
            LastInitError = Message
            Console.Error.WriteLine(ClassName & "." & Method & ": " & Message & " " & Extra)
        End Sub

        Public Shared Function LocalPath(ByVal FileName As String) As String
            Return FileName.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Class

    Public Class GDeclaration
        Public Enum EDBDriverType
            None = 0
            DB370 = 370
        End Enum
    End Class

    Public Enum EGSDLMessages
        MGSDLCoreMessages = 100
    End Enum

    ''' <summary>An ini file: [Section] then Key=Value lines.</summary>
    Public Class GConfig
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Init(ByVal FileName As String) As Boolean
            Values.Clear()
            Dim file As String = GGBasic.LocalPath(FileName)
            If Not IO.File.Exists(file) Then Return False
            Dim section As String = ""
            For Each raw As String In IO.File.ReadAllLines(file)
                Dim line As String = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim pos As Integer = line.IndexOf("="c)
                    Values(section & "|" & line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim()
                End If
            Next
            Return True
        End Function

        ''' <summary>Gives DefaultValue when the key is missing; returns whether it was found.</summary>
        Public Function ReadString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByRef Value As String, ByVal Mandatory As Boolean) As Boolean
            If Values.TryGetValue(Section & "|" & Key, Value) Then Return True
            Value = DefaultValue
            Return Not Mandatory
        End Function

        Public Function ReadString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
            Dim value As String = Nothing
            ReadString(Section, Key, DefaultValue, value, False)
            Return value
        End Function
    End Class

    ''' <summary>Messages: lines "domain TAB number TAB text". The host's core file is read too.</summary>
    Public Class GMMessage
        Private ReadOnly Texts As New Dictionary(Of String, String)

        Public Function Init(ByVal FileName As String) As Boolean
            Dim file As String = GGBasic.LocalPath(FileName)
            If Not IO.File.Exists(file) Then Return False
            Load(GGBasic.LocalPath(New GBGlobal().GB.G7Path & "\Message\GMCore.txt"))
            Load(file)
            Return True
        End Function

        Friend Sub Load(ByVal file As String)
            If Not IO.File.Exists(file) Then Return
            For Each line As String In IO.File.ReadAllLines(file)
                Dim parts() As String = line.Split(ControlChars.Tab)
                If parts.Length >= 3 Then Texts(parts(0).Trim() & "|" & parts(1).Trim()) = parts(2)
            Next
        End Sub

        Public Function FindMessage(ByVal Domain As Integer, ByVal Number As Integer) As String
            Dim text As String = Nothing
            If Texts.TryGetValue(Domain & "|" & Number, text) Then Return text
            Return ""
        End Function
    End Class

    <Serializable>
    Public Class GBString
        Public Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal Text As String)
            Value = Text
        End Sub

        Public Shared Function ConvertFromSQL(ByVal Data As Object) As String
            If Data Is Nothing OrElse Data Is DBNull.Value Then Return ""
            Return CStr(Data)
        End Function

        Public Sub SQLToVB(ByVal Data As Object)
            Value = ConvertFromSQL(Data)
        End Sub

        Public Shared Function VBtoSQL(ByVal Text As String) As String
            Return "'" & If(Text, "").Replace("'", "''") & "'"
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    <Serializable>
    Public Class GBBoolean
        Public Value As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal Flag As Boolean)
            Value = Flag
        End Sub
    End Class

    <Serializable>
    Public Class GBDate
        Public Const SQLFormat As String = "yyyy-MM-dd HH:mm:ss"
        Public Value As Date

        Public Sub New()
        End Sub

        Public Sub New(ByVal Day As Date)
            Value = Day
        End Sub

        Public Shared Function StartOfDay(ByVal Day As Date) As Date
            Return Day.Date
        End Function

        Public Function DateTimeVBtoSQL(ByVal BaseType As GDeclaration.EDBDriverType) As String
            Return "'" & Value.ToString(SQLFormat, Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Public Sub SQLToVB(ByVal Data As Object)
            If Data Is Nothing OrElse Data Is DBNull.Value Then
                SetDateTimeNull()
            ElseIf TypeOf Data Is Date Then
                Value = CDate(Data)
            Else
                Value = Date.Parse(CStr(Data), Globalization.CultureInfo.InvariantCulture)
            End If
        End Sub

        Public Sub SetDateTimeNull()
            Value = Date.MinValue
        End Sub
    End Class

    ''' <summary>A keyed collection indexed from 1, like VB's Collection.</summary>
    <Serializable>
    Public Class GGenericCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly Items As New List(Of T)
        ''' <summary>
        ''' Keys compare case-sensitively in this stub, unlike VB's Collection, whose keys ignore
        ''' case.
        ''' </summary>
        Private ReadOnly Keys As New Dictionary(Of String, T)

        Public Sub Add(ByVal Item As T)
            Items.Add(Item)
        End Sub

        Public Sub Add(ByVal Item As T, ByVal Key As String)
            Keys.Add(Key, Item)
            Items.Add(Item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return Items(Index - 1)
            End Get
        End Property

        Public Function ExistItem(ByVal Key As String) As Boolean
            Return Keys.ContainsKey(Key)
        End Function

        Public Function FindItem(ByVal Key As String) As T
            ' A missing key throws KeyNotFoundException in this stub, unlike VB's Collection,
            ' which raises ArgumentException.
            Return Keys(Key)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class GCollectionInteger
        Inherits GGenericCollection(Of Integer)
    End Class

    ''' <summary>A G7 ticket code with its usage; Code holds the code without the usage.</summary>
    <Serializable>
    Public Class GTicketCodeUsage
        Public Code As String
        Public CompanyCode As String
        Public Usage As Short

        Public Sub New()
        End Sub

        ''' <summary>CodeWithUsage is the code followed by one usage digit, as the catalogue writes it.</summary>
        Public Sub New(ByVal CompanyCode As String, ByVal CodeWithUsage As String)
            Me.CompanyCode = CompanyCode
            Code = CodeWithUsage.Substring(0, CodeWithUsage.Length - 1)
            Usage = CShort(CodeWithUsage.Substring(CodeWithUsage.Length - 1))
        End Sub
    End Class

    Public Class GCodeAndCompany
        Public CompanyCode As String
        Public Code As String

        Public Sub New(ByVal CompanyCode As String, ByVal Code As String)
            Me.CompanyCode = CompanyCode
            Me.Code = Code
        End Sub
    End Class

    ''' <summary>An entry of a G7 item list: Suffix is the company, Code the ticket code with its usage.</summary>
    Public Class GItem
        Public Suffix As String
        Public Code As String
        Public Label As String
    End Class

    Public Class GItemList
        Inherits List(Of GItem)
        Private ReadOnly Sorted, Unique As Boolean

        Public Sub New()
        End Sub

        ''' <summary>Sorted keeps the items in Code order; Unique takes no second item with the same Code.</summary>
        Public Sub New(ByVal Sorted As Boolean, ByVal Unique As Boolean)
            Me.Sorted = Sorted
            Me.Unique = Unique
        End Sub

        Public Shadows Sub Add(ByVal Item As GItem)
            If Unique AndAlso Exists(Function(i) i.Code = Item.Code) Then Return
            Dim at As Integer = If(Sorted, FindIndex(Function(i) String.CompareOrdinal(i.Code, Item.Code) > 0), -1)
            Insert(If(at < 0, Count, at), Item)
        End Sub
    End Class

    ''' <summary>The rows a query read; rdoColumns gives the current row's columns by name.</summary>
    Public Class GMDBResultSet
        Private ReadOnly Names As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Rows As List(Of Object())
        Private Position As Integer

        Public Class GMDBColumn
            Public Value As Object
        End Class

        Public Sub New(ByVal ColumnNames As IList(Of String), ByVal Data As List(Of Object()))
            For i As Integer = 0 To ColumnNames.Count - 1
                If Not Names.ContainsKey(ColumnNames(i)) Then Names.Add(ColumnNames(i), i)
            Next
            Rows = Data
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub Close()
        End Sub

        Public ReadOnly Property rdoColumns(ByVal Name As String) As GMDBColumn
            Get
                Return New GMDBColumn With {.Value = Rows(Position)(Names(Name))}
            End Get
        End Property
    End Class
End Namespace
