Imports Tray_Streamer
Imports Newtonsoft.Json.Linq

<Collection("Program")>
Public Class SettingsSyncTests

    ''' <summary>
    ''' Creates the folder before handing it over, so every test starts with an existing, empty sync
    ''' folder and a sync object that is already enabled.
    ''' </summary>
    Private Shared Function NewSync(Folder As String) As ClsSettingsSync
        Directory.CreateDirectory(Folder)
        Return New ClsSettingsSync With {.Folder = Folder, .Enabled = True}
    End Function

    ''' <summary>
    ''' Sorts the favourite names so the assertions compare them in a fixed order, whatever order
    ''' GetFavorites returns its rows in.
    ''' </summary>
    Private Shared Function FavoriteNames() As List(Of String)
        Using dt As DataTable = GetFavorites(dbuser)
            Return dt.Rows.Cast(Of DataRow)().Select(Function(R) CStr(R("StationName"))).OrderBy(Function(N) N).ToList()
        End Using
    End Function

    <Fact>
    Public Sub ExportWritesThisMachinesSnapshot()
        Using Db As New NavTestDb()
            Db.AddStation(10, "Alpha Radio", True)
            UserSettings.SetValue("Volume", 42)
            Dim Sync = NewSync(Path.Combine(Db.Folder, "cloud"))

            Sync.Export(True)

            ' The snapshot's file name is built from this machine's name, so the test can find its
            ' own file and read it back as JSON; the setting comes back as the string "42".
            Dim Own As String = Path.Combine(Sync.Folder, "ts_sync_" & Environment.MachineName & ".json")
            Dim Snapshot As JObject = JObject.Parse(File.ReadAllText(Own))
            Assert.Equal("42", CStr(Snapshot("Settings")("Volume")))
            Assert.Equal("Alpha Radio", CStr(Snapshot("Favorites")(0)("StationName")))
            ' ListSnapshots finds exactly one snapshot in the folder, and it is credited to this
            ' machine.
            Assert.Equal(Environment.MachineName, Sync.ListSnapshots().Single().Machine)
        End Using
    End Sub

    ' Another machine holds Alpha (also here), Bravo (in this catalogue, not a favourite here)
    ' and an own station; its later snapshot is reported once and Retrieve adds the two missing.
    <Fact>
    Public Sub OtherMachinesSnapshotIsNoticedAndItsMissingFavouritesImported()
        Using Db As New NavTestDb()
            Db.AddStation(10, "Alpha Radio", True)
            Db.AddStation(20, "Bravo Jazz", False)
            Dim Sync = NewSync(Path.Combine(Db.Folder, "cloud"))
            Sync.Export(True)

            ' While Other is open, dbuser points at its user database, so the inserts below land
            ' there; after its Using ends, FavoriteNames reads the first database again.
            Using Other As New NavTestDb()
                Other.AddStation(10, "Alpha Radio", True)
                Other.AddStation(20, "Bravo Jazz", True)
                ' A favourite without a catalogue station, inserted with only its name and stream
                ' address.
                dbuser.Insert("tblFavoritesStations", "'StationName','sUrl'", New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {"Own Stream", "http://127.0.0.1/own"}}})
                dbuser.Insert("tblFavoritesLink", "'FavId'", New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {"1"}}})
                Dim OtherSync = NewSync(Path.Combine(Other.Folder, "cloud"))
                OtherSync.Export(True)
                ' Export always names the file after this machine, so the file is moved into the
                ' first sync folder under another machine's name; only then does Poll see it as a
                ' different machine.
                File.Move(Path.Combine(OtherSync.Folder, "ts_sync_" & Environment.MachineName & ".json"), Path.Combine(Sync.Folder, "ts_sync_OTHERPC.json"))
            End Using

            Dim Noticed As New List(Of ClsSettingsSync.SnapshotInfo)
            AddHandler Sync.RemoteChangeDetected, Sub(S) Noticed.Add(S)
            ' Two polls in a row, and the Single below proves the second poll does not report the
            ' same snapshot again.
            Sync.Poll()
            Sync.Poll()
            Assert.Equal("OTHERPC", Noticed.Single().Machine)

            ' Of the three favourites in the snapshot, Alpha is already a favourite here and is
            ' skipped, while Bravo and Own Stream are added: 2 added, 1 skipped.
            Dim Merge = Sync.Import(Noticed.Single().FilePath, ClsSettingsSync.MergeMode.FavoritesOnly)
            Assert.False(Merge.Failed)
            Assert.Equal(2, Merge.FavoritesAdded)
            Assert.Equal(1, Merge.FavoritesSkipped)
            Assert.Equal({"Alpha Radio", "Bravo Jazz", "Own Stream"}, FavoriteNames().ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableOrForeignFileFailsWithAMessage()
        Using Db As New NavTestDb()
            Dim Sync = NewSync(Path.Combine(Db.Folder, "cloud"))
            Dim Broken As String = Path.Combine(Sync.Folder, "ts_sync_BROKEN.json")
            Dim Foreign As String = Path.Combine(Sync.Folder, "ts_sync_FOREIGN.json")
            ' One file that does not parse as JSON at all, and one that is valid JSON without a
            ' snapshot's content; Poll reports neither of them.
            File.WriteAllText(Broken, "{ not json")
            File.WriteAllText(Foreign, "{""name"": ""something else""}")
            Dim Noticed As Integer = 0
            AddHandler Sync.RemoteChangeDetected, Sub(S) Noticed += 1
            Sync.Poll()
            Assert.Equal(0, Noticed)

            ' Each bad file makes Import fail with a message of its own and adds nothing, so the
            ' favourites stay empty.
            For Each FilePath In {Broken, Foreign}
                Dim Merge = Sync.Import(FilePath, ClsSettingsSync.MergeMode.FavoritesOnly)
                Assert.True(Merge.Failed)
                Assert.NotEmpty(Merge.Message)
                Assert.Equal(0, Merge.FavoritesAdded)
            Next
            Assert.Empty(FavoriteNames())
        End Using
    End Sub

    <Fact>
    Public Sub DetectFoldersListsProviderFoldersThatExistUnderHome()
        ' HOME and USERPROFILE are process-wide, so both are saved here and put back in the
        ' Finally, even when an assertion fails.
        Dim OldHome = Environment.GetEnvironmentVariable("HOME")
        Dim OldProfile = Environment.GetEnvironmentVariable("USERPROFILE")
        Dim Home As String = Path.Combine(Path.GetTempPath(), "ts_home_" & Guid.NewGuid().ToString("N"))
        Try
            Directory.CreateDirectory(Path.Combine(Home, "Dropbox"))
            Directory.CreateDirectory(Path.Combine(Home, "OneDrive - Contoso"))
            ' A plain folder that no provider uses; it must not turn up among the results.
            Directory.CreateDirectory(Path.Combine(Home, "Documents"))
            ' USERPROFILE is cleared so that only HOME names the home folder for this test.
            Environment.SetEnvironmentVariable("USERPROFILE", Nothing)
            Environment.SetEnvironmentVariable("HOME", Home)

            Dim Found = ClsSettingsSync.DetectFolders().ToList()

            ' The provider is reported under the folder's own name, including anything after a
            ' dash, and each folder found is given by its full path under HOME.
            Assert.Equal({"Dropbox", "OneDrive - Contoso"}, Found.Select(Function(F) F.Provider).OrderBy(Function(P) P).ToArray())
            Assert.Equal(Path.Combine(Home, "Dropbox"), Found.Single(Function(F) F.Provider = "Dropbox").Path)
        Finally
            Environment.SetEnvironmentVariable("HOME", OldHome)
            Environment.SetEnvironmentVariable("USERPROFILE", OldProfile)
            Directory.Delete(Home, True)
        End Try
    End Sub

End Class
