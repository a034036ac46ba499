''' <summary>
''' The program's message box: text and caption go through ModLanguage before it shows.
''' </summary>
Public Class LangBox

    Public Shared Function Show(Text As String, Caption As String, Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional Icon As MessageBoxIcon = MessageBoxIcon.None, Optional DefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        Return MessageBox.Show(ModLanguage.TText(Text), ModLanguage.T(Caption), Buttons, Icon, DefaultButton)
    End Function

End Class
