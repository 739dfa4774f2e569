Partial Class LogView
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
    Public WithEvents mnuFile As System.Windows.Forms.MenuItem
    Public WithEvents txtLogView As System.Windows.Forms.TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents mnuPrintSetup As System.Windows.Forms.MenuItem
    Public WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Public WithEvents PrintDoc As System.Drawing.Printing.PrintDocument
    Public WithEvents PageSetup As System.Windows.Forms.PageSetupDialog
    Public WithEvents Print As System.Windows.Forms.PrintDialog
    Public WithEvents mnuPrintView As System.Windows.Forms.MainMenu
    Public WithEvents mnuPrintAll As System.Windows.Forms.MenuItem
    Public WithEvents mnuPrintSelection As System.Windows.Forms.MenuItem
    Public WithEvents mnuExit As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(LogView))
        Me.mnuPrintView = New System.Windows.Forms.MainMenu()
        Me.mnuFile = New System.Windows.Forms.MenuItem()
        Me.mnuPrintSetup = New System.Windows.Forms.MenuItem()
        Me.mnuPrintAll = New System.Windows.Forms.MenuItem()
        Me.mnuPrintSelection = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.txtLogView = New System.Windows.Forms.TextBox()
        Me.PrintDoc = New System.Drawing.Printing.PrintDocument()
        Me.PageSetup = New System.Windows.Forms.PageSetupDialog()
        Me.Print = New System.Windows.Forms.PrintDialog()
        Me.SuspendLayout()
        '
        'mnuPrintView
        '
        Me.mnuPrintView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPrintSetup, Me.mnuPrintAll, Me.mnuPrintSelection, Me.MenuItem2, Me.mnuExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuPrintSetup
        '
        Me.mnuPrintSetup.Index = 0
        Me.mnuPrintSetup.Text = "Print &Setup..."
        '
        'mnuPrintAll
        '
        Me.mnuPrintAll.Index = 1
        Me.mnuPrintAll.Text = "&Print All"
        '
        'mnuPrintSelection
        '
        Me.mnuPrintSelection.Index = 2
        Me.mnuPrintSelection.Text = "P&rint Selection"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 3
        Me.MenuItem2.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 4
        Me.mnuExit.Text = "E&xit"
        '
        'txtLogView
        '
        Me.txtLogView.BackColor = System.Drawing.Color.White
        Me.txtLogView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLogView.Location = New System.Drawing.Point(0, 0)
        Me.txtLogView.Multiline = True
        Me.txtLogView.Name = "txtLogView"
        Me.txtLogView.ReadOnly = True
        Me.txtLogView.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLogView.Size = New System.Drawing.Size(360, 165)
        Me.txtLogView.TabIndex = 0
        Me.txtLogView.Text = ""
        '
        'PageSetup
        '
        Me.PageSetup.Document = Me.PrintDoc
        '
        'Print
        '
        Me.Print.AllowPrintToFile = False
        Me.Print.AllowSelection = True
        Me.Print.Document = Me.PrintDoc
        '
        'LogView
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(360, 165)
        Me.Controls.Add(Me.txtLogView)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuPrintView
        Me.Name = "LogView"
        Me.ShowInTaskbar = False
        Me.Text = "Paclink Log Viewer"
        Me.ResumeLayout(False)

    End Sub

End Class
