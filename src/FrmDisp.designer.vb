Partial Class frmDisp
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
			If Not BoldFont Is Nothing Then BoldFont.Dispose()
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents cmdPrint As System.Windows.Forms.Button
	Public WithEvents cmdExit As System.Windows.Forms.Button
	Public WithEvents cmdReplace As System.Windows.Forms.Button
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	Public WithEvents lblSerial As System.Windows.Forms.Label
	Public WithEvents LVData As System.Windows.Forms.ListView
	Friend WithEvents colProperty As System.Windows.Forms.ColumnHeader
	Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
	Friend WithEvents TVPermissions As System.Windows.Forms.TreeView
	Public WithEvents lblSerialNumber As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDisp))
		Me.cmdPrint = New System.Windows.Forms.Button()
		Me.cmdExit = New System.Windows.Forms.Button()
		Me.cmdReplace = New System.Windows.Forms.Button()
		Me.Image1 = New System.Windows.Forms.PictureBox()
		Me.lblSerial = New System.Windows.Forms.Label()
		Me.lblSerialNumber = New System.Windows.Forms.Label()
		Me.LVData = New System.Windows.Forms.ListView()
		Me.colProperty = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.colValue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
		Me.TVPermissions = New System.Windows.Forms.TreeView()
		CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'cmdPrint
		'
		Me.cmdPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdPrint.BackColor = System.Drawing.SystemColors.Control
		Me.cmdPrint.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdPrint.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdPrint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdPrint.Location = New System.Drawing.Point(443, 349)
		Me.cmdPrint.Name = "cmdPrint"
		Me.cmdPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdPrint.Size = New System.Drawing.Size(137, 27)
		Me.cmdPrint.TabIndex = 3
		Me.cmdPrint.Text = "cmdPrint"
		Me.cmdPrint.UseVisualStyleBackColor = True
		'
		'cmdExit
		'
		Me.cmdExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdExit.BackColor = System.Drawing.SystemColors.Control
		Me.cmdExit.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdExit.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdExit.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdExit.Location = New System.Drawing.Point(586, 349)
		Me.cmdExit.Name = "cmdExit"
		Me.cmdExit.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdExit.Size = New System.Drawing.Size(137, 27)
		Me.cmdExit.TabIndex = 5
		Me.cmdExit.Text = "cmdExit"
		Me.cmdExit.UseVisualStyleBackColor = True
		'
		'cmdReplace
		'
		Me.cmdReplace.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdReplace.BackColor = System.Drawing.SystemColors.Control
		Me.cmdReplace.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdReplace.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdReplace.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdReplace.Location = New System.Drawing.Point(300, 349)
		Me.cmdReplace.Name = "cmdReplace"
		Me.cmdReplace.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdReplace.Size = New System.Drawing.Size(137, 27)
		Me.cmdReplace.TabIndex = 13
		Me.cmdReplace.Text = "&Replcae"
		Me.cmdReplace.UseVisualStyleBackColor = True
		'
		'Image1
		'
		Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
		Me.Image1.Location = New System.Drawing.Point(696, 11)
		Me.Image1.Name = "Image1"
		Me.Image1.Size = New System.Drawing.Size(32, 32)
		Me.Image1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
		Me.Image1.TabIndex = 14
		Me.Image1.TabStop = False
		'
		'lblSerial
		'
		Me.lblSerial.BackColor = System.Drawing.SystemColors.Control
		Me.lblSerial.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblSerial.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblSerial.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblSerial.Location = New System.Drawing.Point(16, 16)
		Me.lblSerial.Name = "lblSerial"
		Me.lblSerial.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblSerial.Size = New System.Drawing.Size(148, 17)
		Me.lblSerial.TabIndex = 6
		Me.lblSerial.Text = "lblSerial :"
		'
		'lblSerialNumber
		'
		Me.lblSerialNumber.BackColor = System.Drawing.SystemColors.Control
		Me.lblSerialNumber.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblSerialNumber.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblSerialNumber.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblSerialNumber.Location = New System.Drawing.Point(180, 16)
		Me.lblSerialNumber.Name = "lblSerialNumber"
		Me.lblSerialNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblSerialNumber.Size = New System.Drawing.Size(433, 17)
		Me.lblSerialNumber.TabIndex = 7
		Me.lblSerialNumber.Text = "4056261"
		'
		'LVData
		'
		Me.LVData.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colProperty, Me.colValue})
		Me.LVData.FullRowSelect = True
		Me.LVData.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
		Me.LVData.Location = New System.Drawing.Point(305, 49)
		Me.LVData.MultiSelect = False
		Me.LVData.Name = "LVData"
		Me.LVData.Size = New System.Drawing.Size(423, 287)
		Me.LVData.TabIndex = 15
		Me.LVData.UseCompatibleStateImageBehavior = False
		Me.LVData.View = System.Windows.Forms.View.Details
		'
		'colProperty
		'
		Me.colProperty.Text = "Property"
		Me.colProperty.Width = 108
		'
		'colValue
		'
		Me.colValue.Text = "Value"
		Me.colValue.Width = 650
		'
		'TVPermissions
		'
		Me.TVPermissions.Location = New System.Drawing.Point(11, 49)
		Me.TVPermissions.Name = "TVPermissions"
		Me.TVPermissions.ShowRootLines = False
		Me.TVPermissions.Size = New System.Drawing.Size(288, 287)
		Me.TVPermissions.TabIndex = 21
		'
		'frmDisp
		'
		Me.AcceptButton = Me.cmdReplace
		Me.AutoScaleBaseSize = New System.Drawing.Size(6, 16)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmdExit
		Me.ClientSize = New System.Drawing.Size(735, 388)
		Me.Controls.Add(Me.TVPermissions)
		Me.Controls.Add(Me.LVData)
		Me.Controls.Add(Me.cmdPrint)
		Me.Controls.Add(Me.cmdExit)
		Me.Controls.Add(Me.cmdReplace)
		Me.Controls.Add(Me.Image1)
		Me.Controls.Add(Me.lblSerial)
		Me.Controls.Add(Me.lblSerialNumber)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmDisp"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Form1"
		Me.TopMost = True
		CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
