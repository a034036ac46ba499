Imports System.Data.SQLite
Imports Tray_Streamer
Imports Nav = Tray_Streamer.ClsNavigator.ClsStationNavigator

''' <summary>
''' A data and a user database with the tables ts_db creates, in a program folder of their own,
''' set as the program's dbdata/dbuser until disposed (the previous ones come back then).
''' </summary>
Friend NotInheritable Class NavTestDb
    Implements IDisposable

    ''' <summary>
    ''' Disposing Program is the only thing Dispose does, so handing back the earlier dbdata, dbuser
    ''' and settings depends on ProgramFolder alone.
    ''' </summary>
    Private ReadOnly Program As New ProgramFolder("ts_test_")
    ''' <summary>
    ''' Field initializers run in declaration order, so Program already exists when Folder reads its
    ''' path; swapping these two fields would make Folder read a member of Nothing.
    ''' </summary>
    Public ReadOnly Folder As String = Program.Folder

    Public Sub New()
        Dim DataFile As String = Path.Combine(Folder, "ts_data.db")
        Dim UserFile As String = Path.Combine(Folder, "ts_user_test.db")
        ' Creates both database files empty before the Sqlite_in wrappers open them, so each test
        ' starts with no rows from any earlier run.
        SQLiteConnection.CreateFile(DataFile)
        SQLiteConnection.CreateFile(UserFile)
        dbdata = New Sqlite_in(DataFile, False)
        dbuser = New Sqlite_in(UserFile, False)
        ' tblStations is the catalogue; favourite links and Last played rows point into it through
        ' StationId.
        dbdata.Execute("CREATE TABLE IF NOT EXISTS tblStations(StationId INTEGER PRIMARY KEY, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, StationState INTEGER, StationLastUpdate INTEGER, PlayTime INTEGER DEFAULT 0);")
        ' One Execute call runs all five statements. tblLastPlayed is keyed on StationId, so a
        ' station has at most one row there.
        dbuser.Execute("CREATE TABLE IF NOT EXISTS tblLastPlayed(StationId INTEGER PRIMARY KEY , InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE IF NOT EXISTS tblFavoritesLink(Id INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, FavId INTEGER, StationId INTEGER, ShoutId INTEGER, RadiobId INTEGER, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP,AutoRestart	INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),Logo_Base64 TEXT);
            CREATE TABLE IF NOT EXISTS tblShoutCast(ShoutId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),Logo_Base64 TEXT, SourceType INTEGER);
            CREATE TABLE IF NOT EXISTS tblRadioBrowser(Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),location VARCHAR(128),StationState	INTEGER DEFAULT 0,Logo_Base64 TEXT);")
        ' Points the program's settings at tblSettings in this test's user file, so settings that
        ' a navigator test changes stay inside its own folder.
        UserSettings = New ClsMySettings(UserFile, False, "tblSettings")
    End Sub

    ' A catalogue station, and optionally a favourite link to it.
    Public Sub AddStation(Id As Integer, Name As String, Favorite As Boolean)
        dbdata.Insert("tblStations", "'StationId','StationName','sUrl','StationType','StationState'", Row(Id.ToString(), Name, "http://127.0.0.1/" & Id, "1", "1"))
        If Favorite Then
            ' Only StationId is given, so the link's FavId, ShoutId and RadiobId stay null,
            ' InsertTime takes its default, and the favourite is the catalogue station itself.
            dbuser.Insert("tblFavoritesLink", "'StationId'", Row(Id.ToString()))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
    End Sub

End Class

<Collection("Program")>
Public Class NavigatorTests

    ' Three favourites, added out of name order; the walk follows the names, as the tray menu.
    Private Shared Function ThreeFavorites() As NavTestDb
        Dim Db As New NavTestDb()
        ' Rows go in as ids 30, 10, 20, while the names sort Alpha (10), Bravo (20), Charlie (30).
        ' A walk that followed insert order or ids would fail the assertions below.
        Db.AddStation(30, "Charlie FM", True)
        Db.AddStation(10, "Alpha Radio", True)
        Db.AddStation(20, "Bravo Jazz", True)
        Return Db
    End Function

    <Fact>
    Public Sub NextWalksToTheFollowingFavourite()
        Using ThreeFavorites()
            Dim Navigator As New Nav With {.Source = Nav.NavSource.Favorites}
            ' Starts at Alpha. PeekNext names Bravo without moving, because the first MoveNext
            ' after it still lands on 20 and the second on 30.
            Navigator.SetCurrent(10)
            Assert.Equal("Bravo Jazz", Navigator.PeekNext().Name)
            Assert.Equal(20, Navigator.MoveNext().Id)
            Assert.Equal(30, Navigator.MoveNext().Id)
        End Using
    End Sub

    <Fact>
    Public Sub PreviousWalksToTheFavouriteBefore()
        Using ThreeFavorites()
            Dim Navigator As New Nav With {.Source = Nav.NavSource.Favorites}
            ' Mirrors the Next test from Charlie: the peek leaves the position alone, then two
            ' moves step 30 → 20 → 10.
            Navigator.SetCurrent(30)
            Assert.Equal("Bravo Jazz", Navigator.PeekPrevious().Name)
            Assert.Equal(20, Navigator.MovePrevious().Id)
            Assert.Equal(10, Navigator.MovePrevious().Id)
        End Using
    End Sub

    <Fact>
    Public Sub NothingPastEitherEndOrForAStationOutsideTheList()
        Using Db = ThreeFavorites()
            Dim Navigator As New Nav With {.Source = Nav.NavSource.Favorites}
            Navigator.SetCurrent(30)
            ' At the last favourite MoveNext returns Nothing, yet CanNavigate stays true, because
            ' the current station is still in the list.
            Assert.Null(Navigator.MoveNext())
            Assert.True(Navigator.CanNavigate)
            Navigator.SetCurrent(10)
            Assert.Null(Navigator.MovePrevious())
            ' MovePrevious failed at the first favourite, and the position stayed at 10, since
            ' PeekNext still gives 20.
            Assert.Equal(20, Navigator.PeekNext().Id)

            ' Delta is in the catalogue but has no favourite link. Once it is current the station
            ' lies outside the walk, so navigation is off and MoveNext yields Nothing.
            Db.AddStation(40, "Delta", False)
            Navigator.SetCurrent(40)
            Assert.False(Navigator.CanNavigate)
            Assert.Null(Navigator.MoveNext())
        End Using
    End Sub

    ' Playing a station moves it to the top of tblLastPlayed (as FrmMain.UpdLastPlay does); the
    ' walk keeps its list, so Next goes on down instead of back to the one just left.
    <Fact>
    Public Sub LastPlayedWalkKeepsItsOrderWhileStationsPlay()
        Using Db As New NavTestDb()
            Db.AddStation(1, "One", False)
            Db.AddStation(2, "Two", False)
            Db.AddStation(3, "Three", False)
            ' Station 3 played at 97, 2 at 98 and 1 at 99. Newest first, that orders One, Two,
            ' Three, so Next from One gives Two.
            dbuser.Insert("tblLastPlayed", "'StationId','LastPlayTime'", New Dictionary(Of Integer, List(Of String)) From {
                {0, New List(Of String) From {"3", "97"}}, {1, New List(Of String) From {"2", "98"}}, {2, New List(Of String) From {"1", "99"}}})
            ' The limit of 50 is above the three rows here.
            Dim Navigator As New Nav With {.Source = Nav.NavSource.LastPlayed, .LastPlayedLimit = 50}
            Navigator.SetCurrent(1)
            Dim Selected = Navigator.MoveNext()
            Assert.Equal("Two", Selected.Name)
            ' Does to the table what playing Two would do. A fresh read would now order Two
            ' (1000), One, Three, and Next from Two would give One.
            dbuser.Execute("UPDATE tblLastPlayed SET LastPlayTime=1000 WHERE StationId=2")
            Navigator.SetCurrent(Selected.Id)
            ' Getting 3 rather than 1 shows that the navigator kept the One, Two, Three list it
            ' read before the update.
            Assert.Equal(3, Navigator.MoveNext().Id)
        End Using
    End Sub

End Class
