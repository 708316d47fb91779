' Stand-in for the host's library GSDControl, part two: the SD370 database (a SQLite file through
' Mono.Data.Sqlite), the catalogue look-ups of GGSDControl and the catalogue's record classes.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports GBasic

Namespace GSDControl

    Public Class GSDGlobal
        Private Shared ReadOnly Shared_GGSDC As New GGSDControl
        Private Shared ReadOnly Shared_GGSD370 As New GGSD370

        Public ReadOnly Property GGSDC As GGSDControl
            Get
                Return Shared_GGSDC
            End Get
        End Property

        Public ReadOnly Property GGSD370 As GGSD370
            Get
                Return Shared_GGSD370
            End Get
        End Property
    End Class

    Public Class GErrorMessage
        Public Message As String = ""
    End Class

    Public Class GSDError
        Public message As New GErrorMessage
    End Class

    ''' <summary>The SD370 database. Its file is the setting [Database] SD370 of Host.ini.</summary>
    Public Class GGSD370
        Private Shared Connection As SqliteConnection
        Private Shared Connected As Boolean
        Public Shared DatabaseFile As String

        Public ReadOnly Property BaseType As GBasic.GDeclaration.EDBDriverType
            Get
                Return GBasic.GDeclaration.EDBDriverType.DB370
            End Get
        End Property

        Public Sub New()
            Dim gpath As String = New GBGlobal().GB.GPath
            DatabaseFile = GGBasic.LocalPath(gpath & "\" & GUI.HostSettings.Read("Database", "SD370", "sd370.db"))
            If Not IO.File.Exists(DatabaseFile) Then CreateDatabase(DatabaseFile, GGBasic.LocalPath(gpath & "\sd370.sql"), GGBasic.LocalPath(gpath & "\sample.sql"))
        End Sub

        ''' <summary>Makes a new database file from SQL scripts.</summary>
        Public Shared Sub CreateDatabase(ByVal File As String, ByVal ParamArray Scripts() As String)
            CloseConnection()
            If IO.File.Exists(File) Then IO.File.Delete(File)
            SqliteConnection.CreateFile(File)
            Using cn As New SqliteConnection("Data Source=" & File & ";Version=3;")
                cn.Open()
                For Each script As String In Scripts
                    Using cmd As New SqliteCommand(IO.File.ReadAllText(script), cn)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        Private Shared Sub CloseConnection()
            If Connection IsNot Nothing Then Connection.Close()
            Connection = Nothing
            Connected = False
        End Sub

        Private Shared Function Open() As SqliteConnection
            If Connection Is Nothing Then
                If Not IO.File.Exists(DatabaseFile) Then Throw New IO.FileNotFoundException("SD370 database not found: " & DatabaseFile)
                Connection = New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3;")
                Connection.Open()
            End If
            Return Connection
        End Function

        ''' <summary>Runs SQL with its values as parameters @p0, @p1, ...; Nothing when SQLite refuses it.</summary>
        Friend Shared Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As GMDBResultSet
            Try
                Using cmd As New SqliteCommand(Sql, Open())
                    For i As Integer = 0 To Values.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
                    Next
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Dim names As New List(Of String)
                        For i As Integer = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(row)
                        End While
                        Return New GMDBResultSet(names, rows)
                    End Using
                End Using
            Catch ex As SqliteException
                LastError = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared LastError As String = ""

        Friend Shared Function Execute(ByVal Sql As String, ByVal ParamArray Values() As Object) As Boolean
            Return Query(Sql, Values) IsNot Nothing
        End Function

        ''' <summary>Turns the few SQL Server forms of the project's SQL into SQLite.</summary>
        Friend Shared Function ToSQLite(ByVal Sql As String) As String
            Dim s As String = Regex.Replace(Sql, "convert\(\s*varchar\(\d+\)\s*,\s*([^,()]+?)\s*,\s*112\s*\)", "strftime('%Y%m%d', $1)", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "convert\(\s*varchar\(\d+\)\s*,\s*([^,()]+?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "WITH\s*\(\s*index\s*\(\s*(\w+)\s*\)\s*\)", "INDEXED BY $1", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\+\s*' '\s*\+", "|| ' ' ||")
            Dim top As Match = Regex.Match(s, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then s = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
            Return s
        End Function

        Public Function InitSD370(ByVal CompanyCode As String) As Boolean
            Try
                Open()
                Connected = True
                Return True
            Catch ex As Exception
                Dim sd As New GSDGlobal
                sd.GGSDC.Error.message.Message = ex.Message
                Return False
            End Try
        End Function

        Public Function DisconnectSD370() As Boolean
            CloseConnection()
            Return True
        End Function

        Public Function IsConnected() As Boolean
            Return Connected
        End Function

        Public Function ExecuteQueryWithResult(ByVal Sql As String, ByRef Result As GMDBResultSet, ByRef RowCount As Integer) As Boolean
            Result = Query(ToSQLite(Sql))
            RowCount = If(Result Is Nothing, 0, Result.RowCount)
            Return Result IsNot Nothing
        End Function

        Public Function ExecuteQueryWithResultNoNbr(ByVal Sql As String, ByRef Result As GMDBResultSet) As Boolean
            Result = Query(ToSQLite(Sql))
            Return Result IsNot Nothing
        End Function

        ''' <summary>The company's suffix of its filter table: the company code's letters and digits.</summary>
        Public Function GetNomTable(ByVal CompanyCode As String) As String
            Return Regex.Replace(CompanyCode, "[^A-Za-z0-9]", "")
        End Function

        Public Function CreateTmp_Filter(ByVal CompanyCode As String) As Boolean
            Return Execute("CREATE TABLE tmp_Filter_" & GetNomTable(CompanyCode) & " (chid INTEGER, kcnr TEXT, psnr TEXT, PriceGroupCompanyCode TEXT, PriceGroupCode TEXT, TicketCompanyCode TEXT, TicketCode TEXT, Usage INTEGER, Voucher TEXT, PermissionId TEXT)")
        End Function

        Public Function DropTmp_Filter(ByVal ShowError As Boolean, ByVal CompanyCode As String) As Boolean
            Return Execute("DROP TABLE IF EXISTS tmp_Filter_" & GetNomTable(CompanyCode))
        End Function

        Public Function TruncateTmp_Filter(ByVal CompanyCode As String) As Boolean
            Return Execute("DELETE FROM tmp_Filter_" & GetNomTable(CompanyCode))
        End Function

        ''' <summary>chid and kcnr come from CardSerialNumber "chid-kcnr" (False for any other form); PermissionId a_b_c gives
        ''' psnr a-b-c as EEL holds it: a and b without leading zeros, and "chid-" before it unless OCC is on and a is the RegionId.</summary>
        Public Function AddNewEntryInTmp_Filter(ByVal Filter As GRideFilter, ByVal ShowError As Boolean, ByVal CompanyCode As String) As Boolean
            Dim card() As String = If(Filter.CardSerialNumber, "").Split("-"c)
            Dim chid, region, company As Integer
            If card.Length <> 2 OrElse Not Integer.TryParse(card(0), chid) Then Return False
            Dim ids() As String = If(Filter.PermissionId, "").Split("_"c)
            Dim psnr As String = ""
            If ids.Length = 3 AndAlso Integer.TryParse(ids(0), region) AndAlso Integer.TryParse(ids(1), company) Then
                Dim sd As New GSDGlobal
                psnr = If(sd.GGSDC.UseOcc AndAlso region = sd.GGSDC.CommonConfig.RegionId, "", chid & "-") & region & "-" & company & "-" & ids(2)
            End If
            Return Execute("INSERT INTO tmp_Filter_" & GetNomTable(CompanyCode) & " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                           chid, card(1), psnr, Filter.PriceGroupCompanyCode, Filter.PriceGroupCode,
                           Filter.TicketCompanyCode, Filter.TicketCode, Filter.Usage, Filter.Voucher, Filter.PermissionId)
        End Function

        ''' <summary>The last internal reference and code of the card's block records (0 when none).</summary>
        Public Sub FindLastCodeBlockKeycard(ByVal CompanyCode As GBString, ByVal Chid As Short, ByVal SerialNumber As GBString, ByRef LastInRef As Integer, ByRef LastCode As Integer)
            Dim rs As GMDBResultSet = Query("SELECT ifnull(max(SDInternalRef), 0) AS r, ifnull(max(SDCurrentCode), 0) AS c FROM GACSkiBlockKeycard WHERE SDChid=@p0 AND SDSerialNumber=@p1", Chid, SerialNumber.Value)
            LastInRef = CInt(rs.rdoColumns("r").Value)
            LastCode = CInt(rs.rdoColumns("c").Value)
        End Sub

        ''' <summary>The card's latest blocking record still in force.</summary>
        Public Function FindBlockKeyCard(ByVal Chid As Short, ByVal SerialNumber As GBString, ByRef Data As GACSkiBlockKeycard) As Boolean
            Return Record.Load(Data, "SELECT * FROM GACSkiBlockKeycard WHERE SDChid=@p0 AND SDSerialNumber=@p1 AND SDBlocked=1 ORDER BY SDInternalRef DESC", Chid, SerialNumber.Value)
        End Function
    End Class

    ''' <summary>Fills a record class's public fields from the columns of the same names.</summary>
    Friend Class Record
        Friend Shared Function Load(ByVal Target As Object, ByVal Sql As String, ByVal ParamArray Values() As Object) As Boolean
            Dim rs As GMDBResultSet = GGSD370.Query(Sql, Values)
            If rs Is Nothing OrElse rs.EOF Then Return False
            Fill(Target, rs)
            Return True
        End Function

        Friend Shared Sub Fill(ByVal Target As Object, ByVal rs As GMDBResultSet)
            For Each f As FieldInfo In Target.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim v As Object
                Try
                    v = rs.rdoColumns(f.Name).Value
                Catch ex As KeyNotFoundException
                    Continue For
                End Try
                Dim t As Type = f.FieldType
                If t Is GetType(GBString) Then
                    f.SetValue(Target, New GBString(GBString.ConvertFromSQL(v)))
                ElseIf t Is GetType(GBBoolean) Then
                    f.SetValue(Target, New GBBoolean(v IsNot DBNull.Value AndAlso CLng(v) <> 0))
                ElseIf t Is GetType(GBDate) Then
                    Dim d As New GBDate
                    d.SQLToVB(v)
                    f.SetValue(Target, d)
                ElseIf v Is DBNull.Value Then
                    f.SetValue(Target, Nothing)
                ElseIf t.IsArray Then
                    Dim parts() As String = CStr(v).Split(","c)
                    Dim arr As Array = Array.CreateInstance(t.GetElementType(), parts.Length)
                    For i As Integer = 0 To parts.Length - 1
                        arr.SetValue(Convert.ChangeType(parts(i).Trim(), t.GetElementType()), i)
                    Next
                    f.SetValue(Target, arr)
                Else
                    Dim inner As Type = If(Nullable.GetUnderlyingType(t), t)
                    If inner.IsEnum Then
                        f.SetValue(Target, [Enum].ToObject(inner, CLng(v)))
                    ElseIf inner Is GetType(Boolean) Then
                        f.SetValue(Target, CLng(v) <> 0)
                    Else
                        f.SetValue(Target, Convert.ChangeType(v, inner, Globalization.CultureInfo.InvariantCulture))
                    End If
                End If
            Next
        End Sub
    End Class
End Namespace
