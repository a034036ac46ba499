''' <summary>
''' A bug-report form that posts a problem description and an email address, together with the
''' program id and version, to a web endpoint and shows the server's answer in a message box. Send
''' is enabled only while the description has at least 11 characters and the email passes
''' IsValidEmailFormat, and this is re-checked on every keystroke in either box. The inputs are
''' locked during the blocking request. Closing the form with a typed description asks for
''' confirmation first.
''' </summary>
Public Class FrmBugRapport
    Protected Overrides Sub WndProc(ByRef M As Message)
        ' The theme helper sees each window message before the base form handles it.
        DarkMode.WndProc(Me, M, GetUserTheme)
        MyBase.WndProc(M)
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' This repeats the rule CheckBoxes uses, so a send is refused even if the button was
        ' enabled some other way.
        If txtProblem.TextLength < 11 Then
            MessageBox.Show("Please, give a longer problem description.", "Bug Rapport: pre send checks", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        ElseIf Not IsValidEmailFormat(txtEmail.Text) Then
            MessageBox.Show("Please, give a real email adres.", "Bug Rapport: pre send checks", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Locking the inputs keeps the sent text unchanged while Http_Request blocks. They are
        ' unlocked once the result has been shown.
        btnSend.Enabled = False
        txtEmail.Enabled = False
        txtProblem.Enabled = False

        ' Email and description are percent-escaped, so an "&" in the text becomes "%26" and
        ' cannot start a new form field.
        Dim PostString = "p=" & Program_id & "&v=" & VersionX(True).ToString & "&e=" & Uri.EscapeDataString(txtEmail.Text) & "&b=" & Uri.EscapeDataString(txtProblem.Text)
        Dim Response As String = Http_Request("https://www.bugreports.example/bug_report.php", PostString, True, "")

        Dim Msg As String
        ' True selects the warning icon. Only a successful reply sets it to False, which gives the
        ' information icon.
        Dim Info As Boolean = 1
        If Response.LastIndexOf("SuccesFull") > -1 Then
            ' In this single-line If, the assignment after the colon belongs to the Else part. The
            ' description is therefore cleared only for a feedback success, not when the reply
            ' also contains "File:".
            Info = 0 : If Response.LastIndexOf("File:") > -1 Then Msg = "Your file has arrived" Else Msg = "Your feedback is saved and will be looked at in the near future." : txtProblem.Text = ""
        ElseIf Response.LastIndexOf("::") > 0 Then
            If Response.StartsWith("File") Then
                Msg = "File Error: " & Response.Replace("File::", "")
            ElseIf Response.LastIndexOf("SQL") = 0 Then
                Msg = "SQL Error: " & Response.Replace("SQL::", "")
            Else
                Msg = "Other Error: " & Response.Replace("Err::", "")
            End If
        ElseIf Response.LastIndexOf("NoUid") > -1 Then : Msg = "Error: No user id given" : Else : Msg = "Return: " & Response : End If

        MessageBox.Show(Msg, "Bug Rapport", MessageBoxButtons.OK, (If(Info, MessageBoxIcon.Warning, MessageBoxIcon.Information)))

        btnSend.Enabled = True
        txtEmail.Enabled = True
        txtProblem.Enabled = True
    End Sub

    Private Sub FrmBugRapport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The prompt appears only when more than 10 characters were typed. Answering No cancels
        ' the close.
        If txtProblem.Text.Length > 10 AndAlso MessageBox.Show("Inputted data will be removed, continu?", "Bug Rapport", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then e.Cancel = True
    End Sub

    Private Sub CheckBoxes()
        If txtProblem.TextLength < 11 OrElse Not IsValidEmailFormat(txtEmail.Text) Then btnSend.Enabled = False Else btnSend.Enabled = True
    End Sub

    Private Sub TxtEmail_TextChanged(sender As Object, e As EventArgs) Handles txtEmail.TextChanged
        ' The colour gives per-keystroke feedback on the email, separate from enabling the button.
        If IsValidEmailFormat(txtEmail.Text) Then txtEmail.BackColor = Color.LightGreen Else txtEmail.BackColor = Color.Red
        CheckBoxes()
    End Sub

    Private Sub TxtProblem_TextChanged(sender As Object, e As EventArgs) Handles txtProblem.TextChanged
        CheckBoxes()
    End Sub
End Class
