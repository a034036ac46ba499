Imports Tray_Streamer

''' <summary>
''' All three test classes share the "Program" collection, so xUnit runs them one after another
''' rather than in parallel over the shared module state.
''' </summary>
<Collection("Program")>
Public Class HelperTests

    <Fact>
    Public Sub AboutBoxShowsNameAndVersionInTheChosenLanguage()
        ' Deutsch selects the German texts for the caption and the close button.
        Using Frm As New FrmInfo With {.Language = FrmInfo.Lang.Deutsch}
            Frm.Show()
            Dim Info = Tray_Streamer.My.MyProject.Application.Info
            Assert.Equal("Über " & Info.Title, Frm.Text)
            Assert.Equal(Info.Title, Frm.lblTitle.Text)
            Assert.Equal("Version " & Info.Version.ToString, Frm.lblVersion.Text)
            Assert.Equal(Info.Copyright, Frm.lblCopyright.Text)
            Assert.Equal("Schließen", Frm.btnClose.Text)
            Frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ConfirmationReturnsTheUsersAnswer()
        ' The timer plays the user: it finds the open message box and clicks No.
        Dim Caption As String = Nothing
        ' A WinForms timer ticks through the message loop, which the modal message box keeps
        ' running. The tick therefore fires while LangBox.Show blocks.
        Using Answerer As New Timer With {.Interval = 100}
            AddHandler Answerer.Tick,
                Sub()
                    ' OpenForms is copied first because clicking No closes the box while the loop
                    ' is still running.
                    For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList
                        ' The "&" is stripped because button text may carry a mnemonic marker.
                        Dim No As Button = Box.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No")
                        If No Is Nothing Then Continue For
                        ' The timer stops before the click so no later tick acts on the closed
                        ' box.
                        Answerer.Stop()
                        Caption = Box.Text
                        No.PerformClick()
                    Next
                End Sub
            Answerer.Start()
            ' Button1, the default, is Yes, so a No answer can only come from the timer's click.
            Dim Answer = LangBox.Show("Delete this station?", "Delete station", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            Assert.Equal(DialogResult.No, Answer)
            Assert.Equal("Delete station", Caption)
        End Using
    End Sub

    <Fact>
    Public Sub DarkThemeColoursAFormAndLightRestoresIt()
        Using Frm As New FrmBugRapport
            Dim FormBack = Frm.BackColor
            Dim BoxBack = Frm.txtProblem.BackColor
            Dim LabelFore = Frm.Label1.ForeColor

            ' In dark mode, text boxes take the scroll background colour and labels become light.
            ' Buttons drop the visual-style back colour so the dark colour shows.
            DarkMode.ApplyFormColors(Frm, True)
            Assert.Equal(DarkMode.COL_DARK_BG, Frm.BackColor)
            Assert.Equal(DarkMode.COL_DARK_SCROLL_BG, Frm.txtProblem.BackColor)
            Assert.True(Frm.Label1.ForeColor.GetBrightness > 0.8)
            Assert.False(Frm.btnSend.UseVisualStyleBackColor)

            ' Light mode restores exactly the colours captured before dark mode was applied.
            DarkMode.ApplyFormColors(Frm, False)
            Assert.Equal(FormBack, Frm.BackColor)
            Assert.Equal(BoxBack, Frm.txtProblem.BackColor)
            Assert.Equal(LabelFore, Frm.Label1.ForeColor)
            Assert.True(Frm.btnSend.UseVisualStyleBackColor)
        End Using
    End Sub

    <Fact>
    Public Sub DarkThemeKeepsColoursAFormPicksItself()
        Using Frm As New FrmBugRapport
            ' A colour the form set on its own control is kept when dark mode is applied.
            Frm.txtEmail.BackColor = Color.LightGreen
            DarkMode.ApplyFormColors(Frm, True)
            Assert.Equal(Color.LightGreen, Frm.txtEmail.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub TrayTooltipTakesALongTitle()
        Using Icon As New NotifyIcon With {.Icon = SystemIcons.Application, .Visible = True}
            Dim Text As String = "Tray Streamer" & Environment.NewLine & New String("x"c, 80)
            ' The text is longer than the NotifyIcon.Text setter accepts, yet the property reads
            ' back the full string.
            SetNotifyIconText(Icon, Text)
            Assert.Equal(Text, Icon.Text)

            ' The tray itself stops at 127 characters.
            SetNotifyIconText(Icon, New String("y"c, 200))
            ' A 200-character text ends up as 127 characters.
            Assert.Equal(127, Icon.Text.Length)
            Icon.Visible = False
        End Using
    End Sub

    <Fact>
    Public Sub ClockFormatsElapsedTime()
        ' 3665 s is 1 h, 1 min and 5 s.
        Assert.Equal("01:01:05", Clock(3665, True, False, False, False))
        ' Without hours the minutes run on, as a cue sheet index wants.
        Assert.Equal("61:05", Clock(3665, False, False, False, False))
        ' Lifetime totals split off days, only when there is at least one.
        Assert.Equal("2d 03:00:01", Clock(2 * 86400 + 3 * 3600 + 1, True, True, False, False))
        Assert.Equal("00:00:59", Clock(59, True, True, False, False))
        ' 8 days with weeks enabled splits into 1w 1d.
        Assert.Equal("1w 1d 00:00:00", Clock(8 * 86400, True, True, True, False))
    End Sub

    <Fact>
    Public Sub SetWindowSizeRestoresWhatTheStationsWindowSaved()
        Using Frm As New Form
            Dim Area = Screen.PrimaryScreen.WorkingArea
            ' The saved text is x,y,width,height,window state, as comma-separated integers.
            Dim Saved = String.Join(",", New Integer() {Area.X + 10, Area.Y + 20, 400, 300, CInt(FormWindowState.Maximized)})
            ' The result is set inside the working area so the place lies on a screen and is
            ' restored.
            SetWindowSize(Saved, Frm, True)
            Assert.Equal(New Rectangle(Area.X + 10, Area.Y + 20, 400, 300), Frm.Bounds)
            Assert.Equal(FormWindowState.Maximized, Frm.WindowState)
        End Using

        Using Frm As New Form With {.Size = New Size(200, 100)}
            ' A place on no screen keeps the size only; a broken value changes nothing.
            SetWindowSize("-90000,-90000,500,400,0", Frm, True)
            Assert.Equal(New Size(500, 400), Frm.Size)
            ' The size is taken, but the off-screen place is not.
            Assert.NotEqual(New Point(-90000, -90000), Frm.Location)
            ' A value that does not parse leaves the earlier size of 500 × 400 unchanged.
            SetWindowSize("10,20,abc,5", Frm, True)
            Assert.Equal(New Size(500, 400), Frm.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertMbShowsMegabytesOrTheFittingUnit()
        ' The decimal separator follows the current culture, so the expected strings are built
        ' with it.
        Dim Dec As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        ' 1572864 / 1048576 = 1.5, shown as MB with two decimals.
        Assert.Equal("1" & Dec & "50 MB", Convert_MB(1572864, True, False))
        ' With the third flag set, the unit fits the size: 16000 / 1024 = 15.625 rounds to 15.63
        ' KB.
        Assert.Equal("15" & Dec & "63 KB", Convert_MB(16000, True, True))
        ' 2 × 1073741824 is 2.00 in the fitting unit; with the second flag False, no unit name is
        ' appended.
        Assert.Equal("2" & Dec & "00", Convert_MB(2 * 1073741824L, False, True))
    End Sub

    <Fact>
    Public Sub Md5OfAFileIsLowercaseHex()
        Dim FilePath = Path.GetTempFileName()
        Try
            File.WriteAllText(FilePath, "abc")
            Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                ' The hash of the three bytes "abc" is expected as lowercase hexadecimal.
                Assert.Equal("900150983cd24fb0d6963f7d28e17f72", GetMD5FileHash(fs))
            End Using
        Finally
            File.Delete(FilePath)
        End Try
    End Sub

End Class
