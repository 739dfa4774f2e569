Imports System.Text

''' <summary>
''' Shows a log file read-only and prints all of it or the selection, wrapped to a fixed number of
''' characters per line.
''' </summary>
Public Class LogView

    Private nCurrentLine As Integer
    Private sPrintLines() As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs on every activation, including the return from the page setup dialog, so the saved
    ''' bounds and these 50 margins (hundredths of an inch) are applied again each time.
    ''' </summary>
    Private Sub LogView_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.Top = rg.GetSetting("Properties AGW", "Log View Top", "40")
        Me.Left = rg.GetSetting("Properties AGW", "Log View Left", "40")
        Me.Width = rg.GetSetting("Properties AGW", "Log View Width", "500")
        Me.Height = rg.GetSetting("Properties AGW", "Log View Height", "300")
        txtLogView.Focus()
        ' Initialize put the caret at the end, so the newest entries are in view.
        txtLogView.ScrollToCaret()
        PageSetup.PageSettings.Margins.Bottom = 50
        PageSetup.PageSettings.Margins.Left = 50
        PageSetup.PageSettings.Margins.Right = 50
        PageSetup.PageSettings.Margins.Top = 50
    End Sub

    Private Sub LogView_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        ' Minimized or maximized bounds are not saved.
        If Me.WindowState = FormWindowState.Normal Then
            rg.SaveSetting("Properties AGW", "Log View Top", Me.Top.ToString, True)
            rg.SaveSetting("Properties AGW", "Log View Left", Me.Left.ToString, True)
            rg.SaveSetting("Properties AGW", "Log View Width", Me.Width.ToString, True)
            rg.SaveSetting("Properties AGW", "Log View Height", Me.Height.ToString, True)
        End If
    End Sub

    Public Sub Initialize(ByVal sLogPath As String)
        Try
            Dim sr As New IO.StreamReader(sLogPath)
            txtLogView.Text = sr.ReadToEnd
            sr.Close()
            txtLogView.SelectionStart = txtLogView.Text.Length
            Me.Text = "Paclink Log Viewer"
            ' Shows only the part after the last backslash. A path without one is shown whole,
            ' since LastIndexOf gives -1.
            Me.Text = "Paclink Log Viewer" & "   (" & sLogPath.Substring(1 + sLogPath.LastIndexOf("\")) & ")"
        Catch ex As Exception
            txtLogView.Text = "[20] " & Err.Description
            ErrorLog.Write("AGW" & Application.ProductVersion & " [20] " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuPrintSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintSetup.Click
        Me.PageSetup.ShowDialog()
    End Sub

    Private Sub mnuPrintAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintAll.Click
        Try
            PrintDoc.DocumentName = "Log file for Paclink"
            ' PrintPage carries nCurrentLine across pages, so it must start at 0 for each print
            ' job.
            nCurrentLine = 0
            If GetSelectedText(True) Then PrintDoc.Print()
        Catch ex As Exception
            ErrorLog.Write("AGW" & Application.ProductVersion & " [21] " & ex.ToString)
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub mnuPrintSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintSelection.Click
        Try
            PrintDoc.DocumentName = "Log file for Paclink"
            nCurrentLine = 0
            If GetSelectedText(False) Then PrintDoc.Print()
        Catch ex As Exception
            ErrorLog.Write("AGW" & Application.ProductVersion & " [22] " & ex.ToString)
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub PrintDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDoc.PrintPage

        Dim printFont As Font
        Dim linesPerPage As Single
        Dim yPos, leftMargin As Single
        ' e.MarginBounds is in hundredths of an inch, but Mono's printer page draws one unit as one
        ' point (and ignores PageUnit): scale each page to hundredths of an inch there. Mono keeps the
        ' transform from page to page, so it is set, not multiplied.
        If Environment.OSVersion.Platform = PlatformID.Unix Then e.Graphics.Transform = New Drawing2D.Matrix(0.72, 0, 0, 0.72, 0, 0)
        printFont = New Font("Courier New", 10)
        ' Height of one printed line.
        linesPerPage = printFont.GetHeight(e.Graphics)

        leftMargin = e.MarginBounds.Left
        yPos = e.MarginBounds.Top

        Do
            Try
                yPos = yPos + (linesPerPage)
                e.Graphics.DrawString(sPrintLines(nCurrentLine), printFont, _
                   System.Drawing.Brushes.Black, leftMargin, yPos, New StringFormat)
                nCurrentLine = nCurrentLine + 1
            Catch
                Exit Sub
            End Try
            ' The page ends when the next line would reach below the bottom margin.
        Loop Until yPos + 2 * linesPerPage > e.MarginBounds.Bottom Or nCurrentLine > UBound(sPrintLines)

        ' Setting HasMorePages makes PrintDocument call this handler again for the next page,
        ' starting from nCurrentLine.
        If nCurrentLine <= UBound(sPrintLines) Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
        End If

    End Sub

    ''' <summary>
    ''' Fills sPrintLines from the whole text or from the selection. Returns False without changing
    ''' it when that text is empty.
    ''' </summary>
    Private Function GetSelectedText(ByVal bAll As Boolean) As Boolean

        Dim nMaxChars As Integer
        Dim nMaxPagewidth As Integer
        Dim nPageWidth As Integer
        Dim nLineNumber As Integer
        Dim cChars() As Char

        ' The page's orientation, as set in Page Setup; without a printer (nothing can be
        ' printed then) it can't be read, and portrait is taken.
        If PageSetup.PageSettings.PrinterSettings.IsValid AndAlso PageSetup.PageSettings.Landscape Then
            nPageWidth = 96 'Max chars per line
            nMaxPagewidth = 110 'Max chars per line
        Else
            nPageWidth = 73 'Max chars per line
            nMaxPagewidth = 84 'Max chars per line
        End If

        If bAll Then
            If txtLogView.Text.Length > 0 Then
                cChars = txtLogView.Text.ToCharArray
            Else
                Return False
            End If
        Else
            If txtLogView.SelectedText.Length > 0 Then
                cChars = txtLogView.SelectedText.ToCharArray
            Else
                Return False
            End If
        End If

        ReDim sPrintLines(0)
        'Break the string into individual lines of text.
        Dim sb As New StringBuilder
        For Each ch As Char In cChars
            If AscW(ch) >= 32 Then
                nMaxChars = nMaxChars + 1
                ' Once nPageWidth printable characters are reached, the next space ends the line
                ' and is dropped. In portrait, the line breaks at the first space from the 73rd
                ' character on.
                If nMaxChars >= nPageWidth And ch = " "c Then
                    sPrintLines(nLineNumber) = sb.ToString
                    nLineNumber = nLineNumber + 1
                    ReDim Preserve sPrintLines(nLineNumber)
                    sb.Length = 0
                    nMaxChars = 0
                Else
                    sb.Append(ch)
                End If
                ' With no space, the line is cut when it reaches 85 characters in portrait or 111
                ' in landscape.
                If nMaxChars > nMaxPagewidth Then
                    sPrintLines(nLineNumber) = sb.ToString
                    nLineNumber = nLineNumber + 1
                    ReDim Preserve sPrintLines(nLineNumber)
                    sb.Length = 0
                    nMaxChars = 0
                End If
            Else
                ' LF ends a line (a log written here has no CR). CR, tabs and other control
                ' characters are dropped.
                If ch = ControlChars.Lf Then
                    sPrintLines(nLineNumber) = sb.ToString
                    nLineNumber = nLineNumber + 1
                    ReDim Preserve sPrintLines(nLineNumber)
                    nMaxChars = 0
                    sb.Length = 0
                End If
            End If
        Next
        If sb.Length > 0 Then
            sPrintLines(nLineNumber) = sb.ToString
        End If

        Return True

    End Function

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

End Class
