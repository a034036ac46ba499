''' <summary>
''' The About box: program name, version and copyright in the language FrmMain picks.
''' </summary>
Public Class FrmInfo

    Public Enum Lang
        Nederlands
        Français
        Deutsch
        English
    End Enum

    Public Property Language As Lang = Lang.English

    Private ReadOnly FormTheme As DarkMode.Theme = GetUserTheme()

    Protected Overrides Sub WndProc(ByRef m As Message)
        DarkMode.WndProc(Me, m, FormTheme)
        MyBase.WndProc(m)
    End Sub

    Private Sub FrmInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' About, Version and Close in the chosen language; ModLanguage leaves this form alone.
        Dim Words() As String
        Select Case Language
            Case Lang.Nederlands : Words = {"Over", "Versie", "Sluiten"}
            Case Lang.Français : Words = {"À propos de", "Version", "Fermer"}
            Case Lang.Deutsch : Words = {"Über", "Version", "Schließen"}
            Case Else : Words = {"About", "Version", "Close"}
        End Select

        Text = Words(0) & " " & My.Application.Info.Title
        lblTitle.Text = My.Application.Info.Title
        lblVersion.Text = Words(1) & " " & My.Application.Info.Version.ToString & If(BETA, " BETA", "")
        lblCopyright.Text = My.Application.Info.Copyright
        btnClose.Text = Words(2)

        DarkMode.ApplyFormColors(Me, DarkMode.IsDarkFor(FormTheme))
    End Sub

End Class
