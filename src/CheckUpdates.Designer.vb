Partial Class CheckUpdates
    Inherits System.Windows.Forms.Form
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Ftp1 As nsoftware.IPWorks.Ftp
    Friend WithEvents Ping1 As nsoftware.IPWorks.Ping

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.lblStatus = New System.Windows.Forms.Label
		Me.Ftp1 = New nsoftware.IPWorks.Ftp
		Me.Ping1 = New nsoftware.IPWorks.Ping
		Me.SuspendLayout()
		'
		'lblStatus
		'
		Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStatus.Location = New System.Drawing.Point(8, 8)
		Me.lblStatus.Name = "lblStatus"
		Me.lblStatus.Size = New System.Drawing.Size(408, 16)
		Me.lblStatus.TabIndex = 0
		'
		'Ftp1
		'
		Me.Ftp1.About = ""
		Me.Ftp1.FirewallPort = 80
		Me.Ftp1.FirewallType = CType(0, nsoftware.IPWorks.FtpFirewallTypes)
		Me.Ftp1.TransferMode = CType(0, nsoftware.IPWorks.FtpTransferModes)
		'
		'Ping1
		'
		Me.Ping1.About = ""
		'
		'CheckUpdates
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(424, 30)
		Me.ControlBox = False
		Me.Controls.Add(Me.lblStatus)
		Me.Name = "CheckUpdates"
		Me.Text = "Checking for Updates"
		Me.ResumeLayout(False)

	End Sub
End Class
