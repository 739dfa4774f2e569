Option Compare Text

Public Class ConnectScript
    Inherits System.Windows.Forms.Form
    Private nScriptCount As Integer
    Private sChannel As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Property Channel() As String
        Get
            Channel = sChannel
        End Get
        Set(ByVal Value As String)
            sChannel = Value
        End Set
    End Property
    ''' <summary>
    ''' Channels object whose Script receives the edited script. It must be set through
    ''' SetCallBackPtr before Update is clicked, because btnUpdate_Click writes to it without a null
    ''' check.
    ''' </summary>
    Private PtrCallback As Channels
    Public Property SetCallBackPtr() As Channels
        Get
            SetCallBackPtr = PtrCallback
        End Get
        Set(ByVal Value As Channels)
            PtrCallback = Value
        End Set
    End Property


    ''' <summary>
    ''' Adds each array element as a line after any text already in txtScript. Nothing leaves the
    ''' box unchanged.
    ''' </summary>
    Public Sub InitializeScript(ByVal sConnectScript() As String)
        Dim I As Integer
        Dim nLines As Integer

        If Not sConnectScript Is Nothing Then
            nLines = UBound(sConnectScript)
            For I = 0 To nLines
                txtScript.AppendText(sConnectScript(I) & vbCrLf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the new script from the non-blank lines only. Each line is trimmed, upper-cased and
    ''' has its runs of spaces collapsed, so "  c   abc  " becomes "C ABC".
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim iLine As Integer
        Dim iIndex As Integer = 0
        Dim iCount As Integer = 0
        Dim sLine As String
        Dim sNewScript() As String

        For iLine = 0 To UBound(txtScript.Lines)
            If txtScript.Lines(iLine).Trim <> "" Then
                sLine = txtScript.Lines(iLine).Trim.ToUpper.Replace("  ", " ")
                ' A single Replace turns three spaces into two, so it repeats until no double
                ' space remains.
                Do Until sLine.IndexOf("  ") = -1
                    sLine = sLine.Replace("  ", " ")
                Loop
                ReDim Preserve sNewScript(iIndex)
                sNewScript(iIndex) = sLine
                iIndex = iIndex + 1
            End If
        Next
        ' If every line is blank, sNewScript stays Nothing and is stored as the Script without any
        ' checks.
        If IsNothing(sNewScript) = False Then
            ' Only odd counts of three or more lines trigger the warning; a single line passes.
            If sNewScript.Length > 1 And Not (sNewScript.Length Mod 2 = 0) Then
                If MsgBox("Scripts are normally configured in pairs...you appear to have an odd number!" & _
                    "...Proceed with update?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
            End If
            ' Only the first line gets a syntax check. The user can accept a failed check and save
            ' anyway.
            If CheckSyntax(sNewScript(0)) = False Then
                If MsgBox("Apparent Syntax error in Script Line 1" & _
                    "...Proceed with update?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
            End If
        End If
        PtrCallback.Script = sNewScript
        Me.Close()
    End Sub

    ''' <summary>
    ''' Accepts "C|CONNECT target", optionally followed by "V|VIA node". Exit Function returns the
    ''' default False. Traces: "C ABC" gives True because the missing third token is caught; "C ABC
    ''' VIA D" gives True; "C ABC X" gives False; "C ABC V" gives False because the fourth token is
    ''' missing. Tokens after the fourth are ignored, and a blank line gives False.
    ''' </summary>
    Private Function CheckSyntax(ByVal sLine As String) As Boolean
        Dim sCmdLine As String
        Dim sCmd As String
        Dim cmdArray() As String
        sCmdLine = sLine.ToUpper.Trim.Replace("  ", " ")
        Do Until sCmdLine.IndexOf("  ") = -1
            sCmdLine = sCmdLine.Replace("  ", " ")
        Loop
        If sCmdLine <> "" Then
            Try
                cmdArray = sCmdLine.Split(CChar(" "))
                sCmd = cmdArray(0).Trim
                If sCmd = "C" Or sCmd = "CONNECT" Then
                    cmdArray = sCmdLine.Split(CChar(" "))
                    sCmd = cmdArray(1).Trim
                    If sCmd = "" Then Exit Function
                Else
                    Exit Function
                End If
            Catch ex As Exception
                Exit Function
            End Try
            Try
                cmdArray = sCmdLine.Split(CChar(" "))
                ' When there is no third token, the line is a plain connect, which is valid.
                sCmd = cmdArray(2).Trim
            Catch
                Return True
            End Try
            Try
                If sCmd <> "" Then
                    If sCmd = "V" Or sCmd = "VIA" Then
                        cmdArray = sCmdLine.Split(CChar(" "))
                        sCmd = cmdArray(3).Trim
                        If sCmd = "" Then Exit Function
                    Else
                        Exit Function
                    End If
                End If
            Catch
                Exit Function
            End Try
            Return True
        End If
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub lstScript_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub lstScript_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Keeps the form at least 240 by 232. The text box fills the form less fixed margins, and both
    ''' buttons stay 62 pixels above the bottom edge.
    ''' </summary>
    Private Sub ConnectScript_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.Width < 240 Then Me.Width = 240
        If Me.Height < 232 Then Me.Height = 232
        txtScript.Width = Me.Width - 24
        txtScript.Height = Me.Height - 104
        btnCancel.Top = Me.Height - 62
        btnUpdate.Top = Me.Height - 62

    End Sub
End Class
