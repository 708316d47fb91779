Imports Xunit

Public Class InitTests
    <Fact>
    Public Sub InitLoadsMessagesAndFailsWithoutMessageFile()
        Dim ac As New GAccessControlSki370()
        Dim g7Path As String = GGlobal.GB.G7Path
        GGlobal.InitOK = False
        Try
            ' With G7Path pointed at the temp directory, Init is expected to fail because the
            ' message file is not there. Finally restores the path, so the second Init and later
            ' tests see the real one.
            GGlobal.GB.G7Path = IO.Path.GetTempPath()
            Assert.False(ac.Init())
        Finally
            GGlobal.GB.G7Path = g7Path
        End Try
        Assert.True(ac.Init())
        ' A passing second Init also loads the message texts, checked here through the
        ' unknown-permission label.
        Assert.Equal("Unknown permission", GMPermission.FindMsg(GMPermission.ELabel.ELUnknownPermission))
    End Sub
End Class
