Partial Class IPWorksTCPClient
    Inherits System.Windows.Forms.Form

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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents IPWtcp As nsoftware.IPWorks.Ipport
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.IPWtcp = New nsoftware.IPWorks.Ipport()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(256, 56)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "This form mimics the function of the TCPIPClient class but has provisions for set" & _
        "ting the IPConnection for multihomed computers"
        '
        'IPWtcp
        '
        Me.IPWtcp.About = ""
        Me.IPWtcp.EOL = ""
        Me.IPWtcp.EOLB = New Byte(-1) {}
        Me.IPWtcp.FirewallPort = 80
        Me.IPWtcp.FirewallType = nsoftware.IPWorks.IpportFirewallTypes.fwNone
        '
        'IPWorksTCPClient
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 78)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Name = "IPWorksTCPClient"
        Me.Text = "IPWorksTCPClient (not visible)"
        Me.ResumeLayout(False)

    End Sub

End Class
