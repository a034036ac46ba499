Imports Tray_Streamer

''' <summary>
''' The databases through ts_db, modTS and the forms, in a program folder of their own. Under Mono
''' Application.StartupPath is the folder of the first command-line argument, so each test points
''' that argument at a temporary folder and starts with no database loaded.
''' </summary>
<Collection("Program")>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' The temporary program folder for one test. xUnit builds a new class instance per test, so
    ''' each test gets its own folder, which Dispose removes.
    ''' </summary>
    Private ReadOnly Program As ProgramFolder

    Public Sub New()
        ' The log file stays where the runner keeps it.
        modTS.Logging.WriteLine("DatabaseTests")
        ' Creating the folder points the program at it and leaves no database loaded.
        Program = New ProgramFolder("ts_db_")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
    End Sub

    Private ReadOnly Property DataFile As String
        Get
            ' The program database, shared by all users of the folder.
            Return Path.Combine(Program.Folder, "ts_data.db")
        End Get
    End Property

    Private ReadOnly Property UserFile As String
        Get
            ' The user database carries the OS user name, so each user of the folder has a
            ' separate file.
            Return Path.Combine(Program.Folder, "ts_user_" & Environment.UserName & ".db")
        End Get
    End Property

    ''' <summary>A station in group 3 (or in none), as the station list update writes them.</summary>
    Private Shared Sub AddCatalogStation(Id As String, Name As String, Optional GroupId As String = "3")
        ' An empty GroupId adds a station in no group;
        ' SettingsPanelCleanBacksUpAndRemovesBrokenRows uses this for the orphan that cleaning
        ' removes.
        If GroupId.Length > 0 Then
            ' The group row is written with Replace, unlike the Insert calls below.
            modTS.dbdata.Replace("tblGroups", "'GroupId','GroupName','GroupDesc','GroupLastUpdate'", Row(GroupId, "Jazz", "", "1"), Nothing)
            modTS.dbdata.Insert("tblGroupStation", "'GroupId','StationId'", Row(GroupId, Id), Nothing)
        End If
        ' sUrl is built from the Id so each station gets its own address; StationState and
        ' StationLastUpdate are both "1".
        modTS.dbdata.Insert("tblStations", "'StationId','StationName','location','wUrl','sUrl','StationType','StationDes','StationState','StationLastUpdate'",
                            Row(Id, Name, "", "", "http://127.0.0.1/" & Id, "1", "", "1", "1"), Nothing)
    End Sub

    Private Shared Sub AddFavoriteLink(StationId As String)
        ' Only the station id and an InsertTime of "1" are written; the other link columns keep
        ' their defaults.
        modTS.dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", Row(StationId, "1"), Nothing)
    End Sub

    Private Shared Function TableNames(Db As Sqlite_in) As String()
        ' sqlite_master lists the tables. Names starting with "sqlite", such as sqlite_sequence
        ' from AUTOINCREMENT, are excluded. Sorting by name lets tests compare against
        ' alphabetical arrays.
        Using dt = Db.GetData("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%' ORDER BY name")
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))).ToArray()
        End Using
    End Function

    ''' <summary>Reads every user-database column the program's code reads or writes.</summary>
    Private Shared Sub AssertUserColumns()
        ' No result is checked: each query only has to run, so a column missing after creation or
        ' upgrade shows up here.
        modTS.dbuser.GetData("SELECT Id, FavId, StationId, ShoutId, RadiobId, InsertTime, AutoRestart FROM tblFavoritesLink")
        modTS.dbuser.GetData("SELECT FavId, LastPlayTime, StationName, location, wUrl, sUrl, StationType, StationDes, PlayTime, stationuuid, Logo_Base64 FROM tblFavoritesStations")
        modTS.dbuser.GetData("SELECT ShoutId, InsertTime, LastPlayTime, StationName, genre, wUrl, sUrl, StationType, StationDes, PlayTime, stationuuid, Logo_Base64, SourceType FROM tblShoutCast")
        modTS.dbuser.GetData("SELECT Id, InsertTime, LastPlayTime, StationName, genre, wUrl, sUrl, StationType, StationDes, PlayTime, stationuuid, location, StationState, Logo_Base64 FROM tblRadioBrowser")
        modTS.dbuser.GetData("SELECT StationId, InsertTime, LastPlayTime FROM tblLastPlayed")
    End Sub

    <Fact>
    Public Sub StartOnANewMachineCreatesBothDatabases()
        ' On an empty folder, start-up creates both files and marks both databases as new.
        Assert.True(ts_db.CheckDbOnStartup())

        Assert.True(File.Exists(DataFile) AndAlso File.Exists(UserFile))
        Assert.True(modTS.DbDataNew AndAlso modTS.DbUserNew)
        ' The program database holds only catalog tables and settings. Favourites and played
        ' stations live in the user database.
        Assert.Equal({"tblGroupStation", "tblGroups", "tblSettings", "tblStations"}, TableNames(modTS.dbdata))
        Assert.Equal({"tblFavoritesLink", "tblFavoritesStations", "tblLastPlayed", "tblRadioBrowser", "tblSettings", "tblShoutCast"}, TableNames(modTS.dbuser))
        AssertUserColumns()
        ' The program database is at structure version 6 and the user database at version 3. The
        ' upgrade test and the settings panel test expect the same numbers.
        Assert.Equal(6, modTS.ProgSettings.GetInteger("LastDbVersion"))
        Assert.Equal(3, modTS.UserSettings.GetInteger("LastDbVersion"))
    End Sub

    <Fact>
    Public Sub StartRefusesANewerProgramDatabase()
        Dim Newer As New ClsMySettings(DataFile)
        ' Only the settings table with a version above 6 is written to the data file.
        Newer.SetValue("LastDbVersion", 7)
        Assert.True(Newer.Save())

        Dim Started As Boolean = True
        ' Message boxes are answered OK and their texts collected while start-up runs.
        Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() Started = ts_db.CheckDbOnStartup())

        Assert.False(Started)
        Assert.Contains(Texts, Function(t) t.Contains("program database is higher then supported"))
        ' The refusal leaves the file as it was: tblSettings is its only table.
        Assert.Equal({"tblSettings"}, TableNames(modTS.dbdata))
    End Sub

    <Fact>
    Public Sub StartUpgradesAVersion3ProgramDatabase()
        ' The layout of version 3: favourites and last played still live in the program database.
        Dim Old As New Sqlite_in(DataFile, False)
        ' Both kinds of favourite are present: one linked to catalog station 12 and an own station
        ' with StationId 0. Station 12 also has a last-played row.
        Old.Execute("CREATE TABLE tblGroups(GroupId INTEGER PRIMARY KEY, GroupName VARCHAR(128), GroupLastUpdate INTEGER, GroupDesc VARCHAR(255));
            CREATE TABLE tblStations(StationId INTEGER PRIMARY KEY, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, StationState INTEGER, StationLastUpdate INTEGER, PlayTime INTEGER DEFAULT 0);
            CREATE TABLE tblGroupStation(GroupId INTEGER, StationId INTEGER);
            CREATE TABLE tblFavorites(favId INTEGER PRIMARY KEY AUTOINCREMENT, StationId INTEGER, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, InsertTime INTEGER, LastPlayTime INTEGER, PlayTime INTEGER DEFAULT 0, ShoutId INTEGER DEFAULT 0);
            CREATE TABLE tblLastPlayed(StationId INTEGER PRIMARY KEY, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE tblShoutCast(ShoutId INTEGER PRIMARY KEY AUTOINCREMENT, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);
            INSERT INTO tblStations (StationId, StationName, sUrl, StationState, PlayTime) VALUES (12, 'Catalog', 'http://127.0.0.1/c', 1, 0);
            INSERT INTO tblFavorites (StationId, StationName, location, wUrl, sUrl, StationType, StationDes, InsertTime, LastPlayTime, PlayTime) VALUES (12, 'Catalog', '', '', 'http://127.0.0.1/c', 1, '', 100, 0, 0);
            INSERT INTO tblFavorites (StationId, StationName, location, wUrl, sUrl, StationType, StationDes, InsertTime, LastPlayTime, PlayTime) VALUES (0, 'Own', 'Here', '', 'http://127.0.0.1/own', 1, '', 100, 0, 9);
            INSERT INTO tblLastPlayed VALUES (12, 100, 200);")
        Dim OldSettings As New ClsMySettings(DataFile)
        ' These old settings all exist before the upgrade. Volume and LastPlayedList get real
        ' values, and Volume must reach the user settings.
        For Each Name In {"Infobar", "IbFilter", "IbShadow", "Popup", "Proxy", "RecordDir", "IbShCol", "IbTxtCol", "SongTicker", "Icon", "LastFavo", "PlayLast", "PreBuff", "StartLogin",
                          "DeviceName", "StationsWnd", "StationsFntSize", "StationsIcoSize", "LastPlayedList", "LastShoutUpdate", "PreBuffOverride", "RecordCut", "RecordCueSheet", "StationState"}
            OldSettings.SetValue(Name, "0")
        Next
        OldSettings.SetValue("LastPlayedList", 50)
        OldSettings.SetValue("Volume", 33)
        OldSettings.SetValue("LastDbVersion", 3)
        Assert.True(OldSettings.Save())

        Assert.True(ts_db.CheckDbOnStartup())

        ' After the upgrade, a file with the _v5 suffix sits beside the data file.
        Assert.True(File.Exists(DataFile & "_v5"))
        Assert.Equal(6, modTS.ProgSettings.GetInteger("LastDbVersion"))
        Assert.Equal(3, modTS.UserSettings.GetInteger("LastDbVersion"))
        Assert.Equal(33, modTS.UserSettings.GetInteger("Volume"))
        ' After the upgrade, the program database holds only the catalog tables, as on a new
        ' machine.
        Assert.Equal({"tblGroupStation", "tblGroups", "tblSettings", "tblStations"}, TableNames(modTS.dbdata))
        AssertUserColumns()
        Using Favorites = modTS.GetFavorites(modTS.dbuser)
            ' Both favourites survive the move to the user database. The names are sorted because
            ' row order is not fixed.
            Assert.Equal({"Catalog", "Own"}, Favorites.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("StationName"))).OrderBy(Function(n) n).ToArray())
        End Using
        Using Played = modTS.GetLastPlayed(50)
            ' The last-played row for 12 comes back joined to its station name.
            Assert.Equal("Catalog", CStr(Played.Rows(0)("StationName")))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSurviveARestart()
        Assert.True(ts_db.CheckDbOnStartup())
        modTS.UserSettings.SetValue("Volume", 77)
        modTS.UserSettings.SetValue("SyncFolder", Program.Folder)
        modTS.UserSettings.SetValue("SyncEnabled", True)
        modTS.UserSettings.SetValue("MediaControls", True)
        ' "Use" is incremented from its stored value, defaulting to 0.
        modTS.ProgSettings.SetValue("Use", modTS.ProgSettings.GetValue(Of Long)("Use", 0L) + 1)
        Assert.True(modTS.UserSettings.Save() AndAlso modTS.ProgSettings.Save())

        ' After the restart, start-up finds both files, so neither New flag may be set.
        ProgramFolder.Restart()
        Assert.True(ts_db.CheckDbOnStartup())

        Assert.False(modTS.DbDataNew OrElse modTS.DbUserNew)
        Assert.Equal(77, modTS.UserSettings.GetInteger("Volume"))
        Assert.Equal(Program.Folder, modTS.UserSettings.GetString("SyncFolder"))
        Assert.True(modTS.UserSettings.GetBoolean("SyncEnabled") AndAlso modTS.UserSettings.GetBoolean("MediaControls"))
        Assert.Equal(2L, modTS.ProgSettings.GetLong("Use"))
        ' Adding a setting later keeps a changed value that is not saved yet
        modTS.UserSettings.SetValue("Volume", 12)
        ' Add with a default must not overwrite Volume, which was changed but not yet saved.
        modTS.UserSettings.Add("Extra", 0)
        Assert.Equal(12, modTS.UserSettings.GetInteger("Volume"))
    End Sub

    <Fact>
    Public Sub APartlyCopiedVersion4UpgradeIsRetriedOnTheNextStart()
        ' Version 2: tblFavorites without ShoutId, and a favourite whose empty description cannot be copied
        Dim Old As New Sqlite_in(DataFile, False)
        ' StationDes is left out of the INSERT, so the favourite's description is NULL.
        Old.Execute("CREATE TABLE tblFavorites(favId INTEGER PRIMARY KEY AUTOINCREMENT, StationId INTEGER, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, InsertTime INTEGER, LastPlayTime INTEGER, PlayTime INTEGER DEFAULT 0);
            INSERT INTO tblFavorites (StationId, StationName, location, wUrl, sUrl, StationType, InsertTime, LastPlayTime) VALUES (0, 'Own', '', '', 'http://127.0.0.1/own', 1, 100, 0);")
        Dim OldSettings As New ClsMySettings(DataFile)
        OldSettings.SetValue("LastDbVersion", 2)
        Assert.True(OldSettings.Save())

        ' The first start hits the failing copy in V4 step 2 and still starts. The second start
        ' repeats the step, shows the same message, and must also start.
        For Each Start In {1, 2}
            ProgramFolder.Restart()
            Dim Started As Boolean = False
            Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() Started = ts_db.CheckDbOnStartup())
            Assert.True(Started, String.Join(" | ", Texts))
            Assert.Contains(Texts, Function(t) t.Contains("V4 Step 2"))
        Next
    End Sub

    <Fact>
    Public Sub AFavouriteAndAPlayedStationShowInTheTrayMenus()
        Assert.True(ts_db.CheckDbOnStartup())
        AddCatalogStation("12", "Catalog")

        Using Stations As New FrmStations()
            ' After reload, the third top-level node holds the group, and its first child is
            ' station Catalog.
            Stations.mnuStationsReload.PerformClick()
            Stations.tvStations.SelectedNode = Stations.tvStations.Nodes(2).Nodes(0)
            Stations.cmsFavoAdd.PerformClick()
            ' Adding the favourite puts it first under the first top-level node.
            Assert.Equal("Catalog", Stations.tvStations.Nodes(0).Nodes(0).Text)
        End Using
        Using Main As New FrmMain()
            ' This records station 12 as played. LoadStationMenus then rebuilds the tray menus,
            ' where the favourite carries Tag 12 and the played station comes first.
            CallPrivate(Main, "UpdLastPlay", 12)
            Main.LoadStationMenus()

            Assert.Contains(Main.mnuStations.DropDownItems.Cast(Of ToolStripItem)(), Function(i) i.Text = "Catalog" AndAlso CInt(i.Tag) = 12)
            Assert.Equal("Catalog", Main.mnuLastPlayed.DropDownItems(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsPanelShowsTheDatabaseInfo()
        Assert.True(ts_db.CheckDbOnStartup())
        AddCatalogStation("12", "Catalog")
        AddFavoriteLink("12")

        Using Settings As New FrmSettings()
            ' With one group, one station and one favourite link and nothing played, each count
            ' appears in the label text.
            CallPrivate(Settings, "GetDbInfo", False)
            Dim Info As String = Settings.lblDbInfo.Text

            Assert.Contains("Program DB structure: v6", Info)
            Assert.Contains("User DB structure: v3", Info)
            Assert.Contains("Groups: 1", Info)
            Assert.Contains("Stations: 1", Info)
            Assert.Contains("Favorites: 1", Info)
            Assert.Contains("Played: 0", Info)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsPanelClearEmptiesBothDatabases()
        Assert.True(ts_db.CheckDbOnStartup())
        AddCatalogStation("12", "Catalog")
        AddFavoriteLink("12")
        ' Non-default values, so the test can show that clearing resets the settings too.
        modTS.UserSettings.SetValue("Proxy", "127.0.0.1:3128")
        ' UpdProg is set to 0 here, and after clearing and a restart it must read 2.
        modTS.ProgSettings.SetValue("UpdProg", 0)

        Using Settings As New FrmSettings()
            ' The confirmation is answered Yes, so clearing runs.
            Dim Texts = AnsweringMessageBoxes(DialogResult.Yes, Sub() CallPrivate(Settings, "BtnDbClear_Click", Nothing, EventArgs.Empty))
            Assert.Contains(Texts, Function(t) t.StartsWith("Database is now clear"))
        End Using

        ' Stations, groups and favourite links must all be empty, so their counts sum to 0.
        Assert.Equal(0L, Count(modTS.dbdata, "tblStations") + Count(modTS.dbdata, "tblGroups") + Count(modTS.dbuser, "tblFavoritesLink"))
        AssertUserColumns()
        ' The settings in memory are back at their defaults, also as the exit saves them
        Assert.True(modTS.UserSettings.Save() AndAlso modTS.ProgSettings.Save())
        ProgramFolder.Restart()
        Assert.True(ts_db.CheckDbOnStartup())
        Assert.Equal("", modTS.UserSettings.GetString("Proxy", "-"))
        Assert.Equal(2, modTS.ProgSettings.GetInteger("UpdProg"))
    End Sub

    <Fact>
    Public Sub SettingsPanelCleanBacksUpAndRemovesBrokenRows()
        Assert.True(ts_db.CheckDbOnStartup())
        AddCatalogStation("12", "Catalog")
        ' Station 77 belongs to no group.
        AddCatalogStation("77", "Orphan", "")
        AddFavoriteLink("12")
        AddFavoriteLink("12")
        ' Three favourite links: one valid, a duplicate of 12, and 99 with no station.
        AddFavoriteLink("99")
        ' Played stations 98 and -50 have no station behind them; 12 is valid.
        modTS.dbuser.Execute("INSERT INTO tblLastPlayed (StationId, LastPlayTime) VALUES (12, 1), (98, 1), (-50, 1)")

        Using Settings As New FrmSettings()
            Dim Texts = AnsweringMessageBoxes(DialogResult.OK, Sub() CallPrivate(Settings, "BtnDbClean_Click", Nothing, EventArgs.Empty))
            ' Expected removals: the duplicate and 99 make 2 favourites, 98 and -50 make 2 played
            ' rows, and the orphan 77 makes 1 station.
            Assert.Contains(Texts, Function(t) t.Contains("Removed favorites: 2") AndAlso t.Contains("Removed last played: 2") AndAlso t.Contains("Removed stations: 1"))
        End Using

        ' Cleaning leaves exactly one backup copy of each database beside the originals.
        Assert.Single(Directory.GetFiles(Program.Folder, "ts_data_*.db"))
        Assert.Single(Directory.GetFiles(Program.Folder, "ts_user_" & Environment.UserName & "_*.db"))
        Assert.Equal("12", CStr(modTS.dbuser.GetValue("SELECT group_concat(StationId) FROM tblFavoritesLink", Nothing)))
        Assert.Equal("12", CStr(modTS.dbuser.GetValue("SELECT group_concat(StationId) FROM tblLastPlayed", Nothing)))
        Assert.Equal(1L, Count(modTS.dbdata, "tblStations"))
    End Sub

    <Fact>
    Public Sub InsertReturnsTheNewRowIdAndMinusOneOnFailure()
        Assert.True(ts_db.CheckDbOnStartup())
        ' Keys are row indexes; each list holds one value per column in the column list.
        Dim Rows As New Dictionary(Of Integer, List(Of String)) From {
            {0, New List(Of String) From {"A", "http://127.0.0.1/a"}},
            {1, New List(Of String) From {"B", "http://127.0.0.1/b"}}}

        ' Insert returns the id of the last row written, here FavId 2, which GetValue then looks
        ' up by that key.
        Assert.Equal(2, modTS.dbuser.Insert("tblFavoritesStations", "'StationName','sUrl'", Rows, Nothing))
        Assert.Equal("B", modTS.dbuser.GetValue("tblFavoritesStations", "FavId", 2, "StationName"))
        ' An unknown column makes Insert return -1.
        Assert.Equal(-1, modTS.dbuser.Insert("tblFavoritesStations", "'StationName','NoSuchColumn'", Rows, Nothing))
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteTouchOnlyTheRowsOfTheirWhere()
        Assert.True(ts_db.CheckDbOnStartup())
        For Each Id In {5, 6}
            modTS.dbuser.Insert("tblFavoritesLink", "'StationId','InsertTime'", New Dictionary(Of Integer, List(Of String)) From {{0, New List(Of String) From {Id.ToString, "1"}}}, Nothing)
        Next

        ' Only the row matching the where text, StationId=6, gets AutoRestart 1. The other row
        ' keeps 0, which the next count checks.
        modTS.dbuser.Update("tblFavoritesLink", New Dictionary(Of String, Object) From {{"AutoRestart", 1}}, "StationId=6", Nothing)
        Assert.Equal(6L, modTS.dbuser.GetValue("SELECT StationId FROM tblFavoritesLink WHERE AutoRestart=1", Nothing))
        Assert.Equal(1L, modTS.dbuser.GetValue("SELECT count(*) FROM tblFavoritesLink WHERE AutoRestart=0", Nothing))

        ' Delete returns True only when a row was removed. A second call on the same row, or a
        ' call on a missing table, returns False.
        Assert.True(modTS.dbuser.Delete("tblFavoritesLink", "StationId=5"))
        Assert.False(modTS.dbuser.Delete("tblFavoritesLink", "StationId=5"))
        Assert.False(modTS.dbuser.Delete("tblNoSuchTable", "StationId=5"))
        Assert.Equal(1L, modTS.dbuser.GetValue("SELECT count(*) FROM tblFavoritesLink", Nothing))
    End Sub

End Class
