Option Compare Text

''' <summary>
''' File &gt; About: the program's name and version, closed with OK.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        lblVersion.Text = "Version " & Application.ProductVersion

    End Sub

End Class
