' Shows a modal dialog that lists a keycard's permissions and lets the user decide whether to
' replace the card. AskReplace sets the company code, then Init fetches the permissions and fills
' the tree, then ShowDialog runs. On Shown, the first node is selected, so AfterSelect calls
' DisplayPermission, which fills the list view with that permission's rows. A double-click on the
' list adds detail text, and it then stays on for every later selection. Printing selects each
' node in turn so that it can read the rows that the list view rebuilds.
Imports GBasic
Imports GData
Imports GKDLibCS

Friend Class frmDisp

    ''' <summary>
    ''' Message keys passed to FindMessage. Members without a value count on from the one before, so
    ''' ELtabProperties is 2 through EGSDLReplaceValidTickets 6, and ELTicket is 11 through
    ''' ELDeposit 16.
    ''' </summary>
    Private Enum ELabel
        EGSDLKeycardNumber = 1
        ELtabProperties
        ELtabValue

        EGSDLcmdReplace

        EGSDLcmdPrint

        EGSDLReplaceValidTickets
        ELDetails = 8
        ELCompany = 10
        ELTicket
        ELCashDesk
        ELTicketNumber
        ELEndValidity
        ELLastUse
        ELNotYetUsed
        ELDeposit
        ELCanceled = 32
		ELDomain = 63
	End Enum

    Private Shared Function FindMsg(ByVal label As ELabel) As String
        Return MMessage.FindMessage(EGSDLMessages.MGSDLCoreMessages, label)
    End Function

    ''' <summary>
    ''' SDetails holds the selected permission's InfoDetail and is cleared on each selection. Once
    ''' bDetails is set by a double-click, it is never cleared while the form is open.
    ''' </summary>
    Private SDetails As String
    Private bDetails As Boolean

    ''' <summary>
    ''' Only cmdReplace sets bReplace, so Cancel or closing the window leaves it False.
    ''' </summary>
    Private bReplace As Boolean
    Private CurrentCompanyCode As String

    ''' <summary>
    ''' CurrentCompanyCode must be set before Init, because Init passes it to GetKeycardPermissions.
    ''' The result is read after the modal dialog closes.
    ''' </summary>
    Friend Shared Function AskReplace(ByVal dc As RFDataCarrier) As Boolean
        Using dlgRet As New frmDisp
            dlgRet.CurrentCompanyCode = GD.CompanyCode.Value
            dlgRet.Init(dc)
            dlgRet.ShowDialog()
            Return dlgRet.bReplace
        End Using
    End Function

    Private Sub frmDisp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' DisplayPermission applies BoldFont to the canceled row, so it must exist before any node
        ' is selected.
        Me.BoldFont = New System.Drawing.Font(Me.LVData.Font, System.Drawing.FontStyle.Bold)

        LoadMessages()
        bDetails = False
    End Sub

    Private Sub LoadMessages()

        Me.Text = FindMsg(ELabel.EGSDLReplaceValidTickets)

        Me.lblSerial.Text = FindMsg(ELabel.EGSDLKeycardNumber)

        Me.LVData.Columns(0).Text = FindMsg(ELabel.ELtabProperties)
        Me.LVData.Columns(1).Text = FindMsg(ELabel.ELtabValue)

        Me.cmdExit.Text = GU.Translator.GetGlobalMessage(GUI.GDeclaration.EGGUIDglobalMessages.MCancel)

        Me.cmdReplace.Text = FindMsg(ELabel.EGSDLcmdReplace)
        Me.cmdPrint.Text = FindMsg(ELabel.EGSDLcmdPrint)
    End Sub

    Public Sub Init(ByVal dc As RFDataCarrier)
        Dim KeycardPermission As GSDControl.PermissionResponseView
        Dim Index As Integer

        KeycardPermission = GSDControl.GAccessControl.CurrentAccessControl.GetKeycardPermissions(CurrentCompanyCode, dc)

        ' A missing response or permission list leaves the tree empty. The Shown and double-click
        ' handlers check Nodes.Count for this case.
        If Not KeycardPermission Is Nothing AndAlso Not KeycardPermission.Permissions Is Nothing Then
            Index = 0
            For Each P As GSDControl.PermissionView In KeycardPermission.Permissions
                Index += 1

                ' Nodes are numbered from 1, for example "1 : label". The Tag keeps the
                ' PermissionView so AfterSelect can cast it back.
                Dim NodeX As New TreeNode(Index.ToString & " : " & P.Label)
                Me.TVPermissions.Nodes.Add(NodeX)
                NodeX.Tag = P
            Next
        End If
        Me.lblSerialNumber.Text = dc.Descriptor.ToString
    End Sub

    Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    Private Sub cmdPrint_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrint.Click
        Dim sbPrint As System.Text.StringBuilder

        sbPrint = New System.Text.StringBuilder
        ' The printout holds the current time, the serial line, then each node followed by its
        ' tab-indented rows.
        sbPrint.Append(Now)
        sbPrint.AppendLine()

        sbPrint.AppendLine()
        sbPrint.Append(Me.lblSerial.Text & " " & Me.lblSerialNumber.Text)
        sbPrint.AppendLine()

        sbPrint.AppendLine()
        For Each NodeX As TreeNode In Me.TVPermissions.Nodes
            ' Selecting a node raises AfterSelect, which rebuilds LVData for that permission
            ' before the inner loop reads it. The last node stays selected afterwards.
            Me.TVPermissions.SelectedNode = NodeX
            sbPrint.Append(NodeX.Text)
            sbPrint.AppendLine()
            For Each ItemX As System.Windows.Forms.ListViewItem In Me.LVData.Items
                sbPrint.Append(vbTab & ItemX.Text)
                ' A value is printed only for rows that have exactly a label and one value, and
                ' only when that value is not empty.
                If Not ItemX.SubItems Is Nothing AndAlso ItemX.SubItems.Count = 2 Then
                    Dim SVal As String

                    SVal = ItemX.SubItems(1).Text
                    If SVal <> "" Then
                        sbPrint.Append(" : " & SVal)
                    End If
                End If
                sbPrint.AppendLine()
            Next ItemX
            sbPrint.AppendLine()
        Next NodeX

        Using PrintFont As New System.Drawing.Font(Me.LVData.Font.Name, 10)
            GUI.GGUI.PrintText(sbPrint.ToString, PrintFont, Nothing, False)
        End Using
    End Sub

    Private Sub cmdReplace_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReplace.Click
        bReplace = True
        Me.Close()
    End Sub

    Private Sub frmDisp_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        With Me.TVPermissions
            If .Nodes.Count > 0 Then
                .SelectedNode = .Nodes.Item(0)
                Me.TVPermissions.Focus()
            End If
        End With
    End Sub

    Private Sub LVData_DblClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles LVData.DoubleClick
        ' Details are added only on the first double-click. After that, DisplayPermission adds
        ' them for each selection because bDetails stays True.
        If Not bDetails And Me.TVPermissions.Nodes.Count > 0 Then
            DisplayInfoDetail()
            bDetails = True
        End If
    End Sub

    Private BoldFont As System.Drawing.Font

    Private Sub TVPermissions_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVPermissions.AfterSelect
        Dim P As GSDControl.PermissionView

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        Me.LVData.Items.Clear()
        Me.SDetails = ""

        ' The cast relies on Init having stored a PermissionView in every node's Tag.
        P = CType(e.Node.Tag, GSDControl.PermissionView)
        DisplayPermission(P)

        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub DisplayPermission(ByVal P As GSDControl.PermissionView)
        Dim LVItem As System.Windows.Forms.ListViewItem

        ' Any status other than TicketNoError adds a row with no label, showing the status
        ' message.
        If P.StatusCode <> GSDControl.PermissionView.StatusCodeEnum.TicketNoError Then
            LVItem = Me.LVData.Items.Add("")
            LVItem.SubItems.Add(P.StatusMsg)
        End If

        If P.IsCanceled Then
            LVItem = Me.LVData.Items.Add("")
            ' Without this setting, the sub-item would take the item's style and ignore the bold
            ' font.
            LVItem.UseItemStyleForSubItems = False
            LVItem.SubItems.Add(FindMsg(ELabel.ELCanceled)).Font = Me.BoldFont
        End If

        If P.DomainLabel <> "" Then
            LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELDomain))
            LVItem.SubItems.Add(P.DomainLabel)
        End If

        ' The company row shows the issuer label, or the numeric control id if it is positive, or
        ' no row at all.
        If P.IssuerCompanyLabel <> "" Then
            LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELCompany))
            LVItem.SubItems.Add(P.IssuerCompanyLabel)
        ElseIf P.IssuerControlId > 0 Then
            LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELCompany))
            LVItem.SubItems.Add(P.IssuerControlId.ToString)
        End If
        ' The row depends on TicketCode, but the value shown is the permission's Label.
        If P.TicketCode <> "" Then
            LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELTicket))
            LVItem.SubItems.Add(P.Label)
        End If

        ' The cash desk row is always added. The code is resolved to "Label (CODE)" only when the
        ' issuer is the current company and GD.FindCashDesk finds it; otherwise the raw code,
        ' possibly empty, is shown.
        Dim sCashDesk As String = P.CashDeskCode

        If P.IssuerG7CompanyCode = Me.CurrentCompanyCode And P.CashDeskCode <> "" Then
            Dim CDX As GData.GCashDesk

            CDX = New GData.GCashDesk
            If GD.FindCashDesk(New GBString(P.IssuerG7CompanyCode), New GBString(P.CashDeskCode), CDX) Then
                sCashDesk = CDX.Label.Value & " (" & P.CashDeskCode & ")"
            End If
        End If
        LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELCashDesk))
        LVItem.SubItems.Add(sCashDesk)

        LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELTicketNumber))
        LVItem.SubItems.Add(P.TicketNumber.ToString)

		Dim sPattern As String

		' When the validity has an hour, the pattern includes the time; otherwise "d" gives the
		' current culture's short date.
		If P.IsValidityDateAndHour Then
			sPattern = "dd/MM/yyyy HH:mm"
		Else
			sPattern = "d"
		End If

		Dim sValidity As String

		sValidity = Nothing
		' The text becomes "start -> end" when the start is known, or just "end". Concatenating
		' onto Nothing gives a plain string, and " - " plus the deposit label is appended for
		' deposits.
		If P.IsKnownStartValididityDate Then
			sValidity = P.StartValididityDate.ToString(sPattern) & " -> "
		End If

		sValidity = sValidity & P.EndValidityDate.ToString(sPattern)

		If P.IsDeposit Then
			sValidity = sValidity & " - " & FindMsg(ELabel.ELDeposit)
		End If

		LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELEndValidity))
		LVItem.SubItems.Add(sValidity)

		If P.IsCapableLastUse Then
			LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELLastUse))
			' A used ticket shows its last use date; an unused one shows the not-yet-used message.
			If P.IsAlreadyUsed Then
				LVItem.SubItems.Add(P.LastUseDate.ToString)
			Else
				LVItem.SubItems.Add(FindMsg(ELabel.ELNotYetUsed))
			End If
		End If

		Dim Pr As GSDControl.PermissionView.DisplayProperty()

		' These are extra name/value rows supplied by the permission, added in the order returned.
		Pr = P.GetDisplayProperties

		If Not Pr Is Nothing Then
			For Each DPX As GSDControl.PermissionView.DisplayProperty In Pr
				LVItem = Me.LVData.Items.Add(DPX.Name)
				LVItem.SubItems.Add(DPX.Value)
			Next
		End If
		Me.SDetails = P.InfoDetail
		If Me.bDetails Then DisplayInfoDetail()
	End Sub

    ''' <summary>
    ''' Adds an empty spacer row and then the details row, or nothing when SDetails is empty.
    ''' </summary>
    Private Sub DisplayInfoDetail()
        Dim LVItem As System.Windows.Forms.ListViewItem

        If Me.SDetails <> "" Then
            LVItem = Me.LVData.Items.Add("")
            LVItem = Me.LVData.Items.Add(FindMsg(ELabel.ELDetails))
            LVItem.SubItems.Add(Me.SDetails)
        End If
    End Sub
End Class
