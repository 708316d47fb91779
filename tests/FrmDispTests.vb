Imports Xunit
Imports GKDLibCS

Public Class FrmDispTests
    ''' <summary>Opens the replace dialog for the card and lets Operate work the open form.</summary>
    Private Shared Function Ask(ByVal Card As RFDataCarrier, ByVal Operate As Action(Of frmDisp)) As Boolean
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.OfType(Of frmDisp)().FirstOrDefault()
                                   ' The form may be registered before it is shown, so the timer
                                   ' keeps ticking until the form is visible.
                                   If form Is Nothing OrElse Not form.Visible Then Return
                                   ' Stopping first means a later tick cannot run Operate a second
                                   ' time while the first run is still working the form.
                                   timer.Stop()
                                   Operate(form)
                               End Sub
        timer.Start()
        Try
            Return frmDisp.AskReplace(Card)
        Finally
            ' The timer is disposed even when AskReplace throws, so no tick outlives the dialog.
            timer.Dispose()
        End Try
    End Function

    Private Shared Function Rows(ByVal Form As frmDisp) As String()
        ' Each item becomes "Text=second column"; an item with only one column yields "Text=".
        Return Form.LVData.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & "=" & If(i.SubItems.Count > 1, i.SubItems(1).Text, "")).ToArray()
    End Function

    <Fact>
    Public Sub ReplaceDialogShowsPrintsAndAnswers()
        TestDb.Fresh()
        ' Two sales go onto one card, so the tree shows two permission nodes. Nodes(1) is the
        ' second one, VDAY1, as the title assertion shows.
        Dim reader As New BLLDevice(NewCard())
        EncodeTests.Encode(reader, EncodeTests.Sale("D51"))
        EncodeTests.Encode(reader, EncodeTests.Sale("VDAY1"))
        Dim printFile As String = IO.Path.Combine(GGlobal.GB.GPath, "print.txt")
        ' Deleting the print file first means the later read sees only what this dialog printed;
        ' File.Delete does not throw when the file is absent.
        IO.File.Delete(printFile)
        Dim shown As String() = Nothing, details As String() = Nothing, title As String = Nothing
        Assert.True(Ask(reader.Card, Sub(f)
                                         title = f.Text & "|" & f.lblSerialNumber.Text & "|" & f.TVPermissions.Nodes(1).Text
                                         shown = Rows(f)
                                         f.TVPermissions.SelectedNode = f.TVPermissions.Nodes(1)
                                         f.LVData.Items(0).Selected = True
                                         ' The double-click handler is non-public, so it is
                                         ' invoked by reflection with the form as sender. After
                                         ' the call, the list holds the details of the selected
                                         ' row, ending with a Details row.
                                         f.GetType().GetMethod("LVData_DblClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f, EventArgs.Empty})
                                         details = Rows(f)
                                         f.cmdPrint.PerformClick()
                                         f.cmdReplace.PerformClick()
                                     End Sub))
        Assert.Equal("Replace valid tickets|1-4711|2 : VDAY1 Valley day ticket", title)
        Assert.Contains("Domain=Alpine (10)", shown)
        Assert.Contains("Ticket=D51 5-day ticket", shown)
        Assert.Contains("Cash desk=Main desk (03)", shown)
        Assert.Contains("Remaining days=5", shown)
        Assert.Contains("Company=Valley (7)", details)
        Assert.Equal("Details", details(details.Length - 1).Split("="c)(0))
        Dim printed As String = IO.File.ReadAllText(printFile)
        Assert.Contains("1 : D51 5-day ticket", printed)
        ' Because & binds more loosely than +, the ticket number is computed before it is joined
        ' to the text. Bytes 4 and 5 of layer 1 are read low byte first, so 183 and 4 give 183 +
        ' 1024 = 1207.
        Assert.Contains(vbTab & "Ticket number : " & reader.Card.AllLayers(1).Data(4) + 256 * reader.Card.AllLayers(1).Data(5), printed)
        ' Closing with cmdExit makes AskReplace return False, where cmdReplace above made it
        ' return True.
        Assert.False(Ask(reader.Card, Sub(f) f.cmdExit.PerformClick()))
    End Sub

    <Fact>
    Public Sub ExampleSellsTwoTicketsAndShowsTheCard()
        Dim exe As String = IO.Path.Combine(GGlobal.GB.GPath, "SelbeRen.Example.exe")
        ' The example's database file is removed so the run starts without it. The quotes around
        ' the path keep it one argument if it contains spaces.
        IO.File.Delete(IO.Path.Combine(GGlobal.GB.GPath, "sd370.db"))
        Dim start As New ProcessStartInfo("mono", """" & exe & """ D51 VDAY1") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(start)
            ' Standard output is read to the end before WaitForExit, so a full pipe buffer cannot
            ' block the child while the test waits for it.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Assert.Contains("Init succeeded", output)
            Assert.Contains("Sale D51: OK", output)
            Assert.Contains("Sale VDAY1: OK", output)
            Assert.Contains("D51 5-day ticket", output)
            Assert.Contains("VDAY1 Valley day ticket", output)
        End Using
    End Sub
End Class
