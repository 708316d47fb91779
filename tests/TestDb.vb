Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh database for each test: the tables and the sample resort, plus the test's own rows.</summary>
Friend Module TestDb
    Friend Function Fresh(ParamArray Sql() As String) As GAccessControlSki370
        Dim dir As String = GGlobal.GB.GPath & IO.Path.DirectorySeparatorChar
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "selberen-test.db")
        GSDControl.GGSD370.CreateDatabase(file, dir & "sd370.sql", dir & "sample.sql")
        GSDControl.GGSD370.DatabaseFile = file
        For Each s As String In Sql
            Assert.True(GGlobal.GGSD370.ExecuteQueryWithResultNoNbr(s, Nothing))
        Next
        Dim ac As New GAccessControlSki370()
        GSDControl.GAccessControl.CurrentAccessControl = ac
        Assert.True(ac.Init())
        Return ac
    End Function
End Module
