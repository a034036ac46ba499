Imports TrayStreamerStationInfoPane

''' <summary>
''' Shares the xUnit collection "Program" with the visuals tests, so these tests run one after
''' another instead of in parallel.
''' </summary>
<Collection("Program")>
Public Class UcInfoPaneTests

    ''' <summary>
    ''' Searches all child controls. Single fails the test unless exactly one control has that name.
    ''' </summary>
    Private Shared Function LabelText(Pane As UcInfoPane, Name As String) As String
        Return Pane.Controls.Find(Name, True).Single().Text
    End Function

    <Fact>
    Public Sub ShowsStationDetailsAndClearsThem()
        Using Pane As New UcInfoPane()
            Pane.Stationname = "Radio One"
            Pane.Stationtype = "MP3"
            Pane.Playtime = "1:02:03"
            Pane.Website = "https://radio.example"
            Pane.StationLocation = "Gent, Belgium"
            Assert.Equal("Radio One", LabelText(Pane, "LblStationName"))
            Assert.Equal("Gent, Belgium", LabelText(Pane, "lblLocation"))
            ' A click on the website opens it through the desktop opener
            Using Opener As New DesktopOpener()
                ' The private handler is called directly with no sender. WaitFor then polls until
                ' the opener has recorded the address.
                CallPrivate(Pane, "LblWebUrl_Click", Nothing, EventArgs.Empty)
                Assert.True(WaitFor(Function() Opener.Opened.Length > 0))
                Assert.Equal({"https://radio.example"}, Opener.Opened)
            End Using

            ' After ClearLabels, both the name label and the link label are empty.
            Pane.ClearLabels()
            Assert.Equal("", LabelText(Pane, "LblStationName"))
            Assert.Equal("", LabelText(Pane, "LblWebUrl"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyAbsoluteWebAddressesAreLinks()
        Using Pane As New UcInfoPane()
            Assert.True(Pane.IsRealUrl("http://radio.example/"))
            Assert.True(Pane.IsRealUrl("https://radio.example/"))
            Assert.False(Pane.IsRealUrl(""))
            Assert.False(Pane.IsRealUrl("radio.example"))
            Assert.False(Pane.IsRealUrl("ftp://radio.example/"))
        End Using
    End Sub

End Class
