''' <summary>
''' Collects a problem description and an email address, checks them as the user types to gate the
''' send button, posts them as URL-encoded fields to a bug-report endpoint, and turns the server's
''' text reply into a message for the user. The Sending and Sent flags are shared by the handlers.
''' Sending blocks closing, repeat sends and re-enabling of the button while a request runs. Sent
''' stops the discard prompt after a successful send. EnableInput is the only place that sets
''' Sending, so each path after EnableInput(False) must end by calling EnableInput(True).
''' </summary>
Public Class FrmBugRapport

    ''' <summary>
    ''' Minimum trimmed description length; the closing prompt's "&gt; 10" test is the same
    ''' threshold.
    ''' </summary>
    Private Const MinProblemLength = 11
    ''' <summary>
    ''' The theme is read once when the form is created and reused by WndProc, Load and the email
    ''' colouring.
    ''' </summary>
    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()
    Private Sending As Boolean = False
    Private Sent As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmBugRapport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = FrmMain.Icon
        ' The button stays disabled until a TextChanged handler finds both inputs valid through
        ' CheckBoxes.
        btnSend.Enabled = False
        txtEmail.BackColor = If(DarkMode.IsDarkFor(FormTheme), DarkMode.COL_DARK_SCROLL_BG, SystemColors.Window)
        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

    Private Sub FrmBugRapport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Sending is only true between EnableInput(False) and EnableInput(True), so closing is
        ' refused only during that window.
        If Sending Then
            LangBox.Show("The report is still being sent, one moment please.",
                         "Bug Rapport", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            e.Cancel = True
        ElseIf Not Sent AndAlso txtProblem.Text.Trim.Length > 10 AndAlso LangBox.Show("Inputted data will be removed, continu?",
                         "Bug Rapport", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.No Then
            ' Because of short-circuiting, the discard question is asked only when nothing was
            ' sent and the description has 11 or more trimmed characters; answering No keeps the
            ' form open.
            e.Cancel = True
        End If
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' Clicks that arrive while a send is in progress are ignored.
        If Not Sending Then

            ' These checks repeat IsInputValid so that each failing field gets its own message.
            If txtProblem.Text.Trim.Length < MinProblemLength Then
                LangBox.Show("Please, give a longer problem description.",
                             "Bug Rapport: pre send checks", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return
            End If
            If Not IsValidEmailFormat(txtEmail.Text) Then
                LangBox.Show("Please, give a real email adres.",
                             "Bug Rapport: pre send checks", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return
            End If

            EnableInput(False)

            Dim Answer As String = ""
            Try
                ' Each value is escaped so that & or = typed by the user cannot split fields; for
                ' example "a&b" becomes "a%26b".
                Dim Param As String = "p=" & Uri.EscapeDataString(Program_id.ToString()) &
                                      "&v=" & Uri.EscapeDataString(VersionX(True)) &
                                      "&e=" & Uri.EscapeDataString(txtEmail.Text.Trim) &
                                      "&b=" & Uri.EscapeDataString(txtProblem.Text.Trim)
                Answer = Http_Request("https://bugreports.example/bug_report.php", Param, True, "")
            Catch ex As Exception
                Logging.DumpStringTofile(ex, NameOf(FrmBugRapport) & "::Send", "")
                EnableInput(True)
                LangBox.Show("Could not reach the server: " & Environment.NewLine & ex.Message,
                             "Bug Rapport", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return
            End Try
            ' Interpret always overwrites IsError, so this starting value is never what gets
            ' shown.
            Dim IsError As Boolean = True
            Dim Msg As String = Interpret(Answer, IsError)
            ' Clearing the text fires TextChanged, but Sending is still true, so the button is
            ' left alone until EnableInput(True) recomputes it as disabled.
            If Not IsError Then
                Sent = True
                txtProblem.Text = ""
            End If
            EnableInput(True)
            LangBox.Show(Msg, "Bug Rapport", MessageBoxButtons.OK,
                If(IsError, MessageBoxIcon.Warning, MessageBoxIcon.Information), MessageBoxDefaultButton.Button1)
        End If
    End Sub

    ''' <summary>
    ''' Turns the server response into a readable message for the user.
    ''' </summary>
    Private Shared Function Interpret(ByVal Answer As String, ByRef IsError As Boolean) As String
        ' A Nothing answer is treated like an empty one.
        Dim Response As String = If(Answer, "").Trim
        IsError = True
        If Response.Length = 0 Then
            Return "The server gave no answer at all, please try again later."
        ElseIf Response.IndexOf("SuccesFull", StringComparison.OrdinalIgnoreCase) > -1 Then
            IsError = False
            If Response.IndexOf("File:", StringComparison.OrdinalIgnoreCase) > -1 Then
                Return "Your file has arrived"
            Else
                Return "Your feedback is saved and will be looked at in the near future."
            End If
        ElseIf Response.StartsWith("File::", StringComparison.OrdinalIgnoreCase) Then
            ' The substring offsets equal the prefix lengths; for example "SQL:: duplicate"
            ' becomes "SQL Error: duplicate".
            Return "File Error: " & Response.Substring(6).Trim
        ElseIf Response.StartsWith("SQL::", StringComparison.OrdinalIgnoreCase) Then
            Return "SQL Error: " & Response.Substring(5).Trim
        ElseIf Response.StartsWith("Err::", StringComparison.OrdinalIgnoreCase) Then
            Return "Other Error: " & Response.Substring(5).Trim
        ElseIf Response.IndexOf("NoUid", StringComparison.OrdinalIgnoreCase) > -1 Then
            Return "Error: No user id given"
        ElseIf Response.IndexOf("::", StringComparison.Ordinal) > -1 Then
            Return "Error: " & Response
        End If
        ' A reply that matches no pattern is still reported with IsError left True.
        Return "Return: " & Response
    End Function

    Private Sub EnableInput(ByVal Enabled As Boolean)
        Sending = Not Enabled
        txtEmail.Enabled = Enabled
        txtProblem.Enabled = Enabled
        ' After a send, the button comes back only if both inputs still pass validation.
        btnSend.Enabled = Enabled AndAlso IsInputValid()
        Me.Cursor = If(Enabled, Cursors.Default, Cursors.WaitCursor)
    End Sub

    Private Function IsInputValid() As Boolean
        Return txtProblem.Text.Trim.Length >= MinProblemLength AndAlso IsValidEmailFormat(txtEmail.Text)
    End Function

    Private Sub CheckBoxes()
        If Not Sending Then
            btnSend.Enabled = IsInputValid()
        End If
    End Sub

    Private Sub TxtEmail_TextChanged(sender As Object, e As EventArgs) Handles txtEmail.TextChanged
        Dim IsDark As Boolean = DarkMode.IsDarkFor(FormTheme)
        ' Whitespace-only input gets the neutral colour, a valid address green and an invalid one
        ' red, with darker shades in the dark theme.
        If txtEmail.Text.Trim.Length = 0 Then
            txtEmail.BackColor = If(IsDark, DarkMode.COL_DARK_SCROLL_BG, SystemColors.Window)
        ElseIf IsValidEmailFormat(txtEmail.Text) Then
            txtEmail.BackColor = If(IsDark, Color.FromArgb(40, 80, 40), Color.LightGreen)
        Else
            txtEmail.BackColor = If(IsDark, Color.FromArgb(90, 40, 40), Color.LightCoral)
        End If
        CheckBoxes()
    End Sub

    Private Sub TxtProblem_TextChanged(sender As Object, e As EventArgs) Handles txtProblem.TextChanged
        CheckBoxes()
    End Sub

End Class
