' Opens or creates two SQLite database files at startup: one program database next to the
' executable, and one database per Windows user. It then loads their settings tables and registers
' default settings. Next it refuses to start on schema versions newer than it knows, and upgrades
' older schemas step by step. Finally it creates any missing tables in their newest layout. The
' module-level DBData, dbuser, ProgSettings and UserSettings objects are shared by every function
' here. Their order matters: the program upgrade runs first, because its last step moves tables
' into the user database and can reset the user version for the user upgrade that follows.
Imports System.Data.SQLite
Imports System.IO
Public Module ts_db
    ''' <summary>
    ''' CheckDbOnStartup
    ''' </summary>
    ''' <returns>True when the databases are ready to use</returns>
    Public Function CheckDbOnStartup() As Boolean
        ' ====================================================================================
        '   Locals
        Dim dfile As String = IO.Path.Combine(Application.StartupPath, "ts_data.db")
        ' The user database name includes the Windows account name, so each account on the machine
        ' gets its own settings and favorites file, while ts_data.db in the startup folder is
        ' shared by all accounts.
        Dim ufile As String = IO.Path.Combine(Application.StartupPath, "ts_user_" & Environment.UserName & ".db")

        ' Check if Program db exist
        If Not IO.File.Exists(dfile) Then
            ' Creates an empty database file, and the flag records that it was new this run.
            ' DbUserNew is read again during the version 6 program upgrade to decide the starting
            ' user schema version.
            SQLiteConnection.CreateFile(dfile)
            DbDataNew = True
        End If
        ' Check if User db exist
        If Not IO.File.Exists(ufile) Then
            SQLiteConnection.CreateFile(ufile)
            DbUserNew = True
        End If

        '   Check db's
        If DBData Is Nothing Then
            ' Database wrappers and settings objects are built only when still Nothing, so
            ' repeated calls reuse the existing connections instead of opening new ones.
            DBData = New Sqlite_in(dfile, False)
        End If
        If dbuser Is Nothing Then
            dbuser = New Sqlite_in(ufile, False)
        End If

        '   Check settings
        If ProgSettings Is Nothing Then
            ' Both settings objects read tblSettings of their own file. If either reports that it
            ' did not load correctly, a message is shown and False is returned before any table is
            ' touched.
            ProgSettings = New ClsMySettings(dfile, False, "tblSettings")
            If ProgSettings.LoadedCorrectly = False Then
                ' Probally trying to load a newer version
                LangBox.Show("Program settings aren't loaded correctly." & Environment.NewLine & "Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                ' Returning here leaves DBData and dbuser already assigned, while UserSettings may
                ' still be Nothing.
                Return False
            End If
        End If
        If UserSettings Is Nothing Then
            UserSettings = New ClsMySettings(ufile, False, "tblSettings")
            If UserSettings.LoadedCorrectly = False Then
                ' Probally trying to load a newer version
                LangBox.Show("User settings aren't loaded correctly." & Environment.NewLine & "Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return False
            End If
        End If


        '   Check Program settings
        With ProgSettings
            ' Registers each program setting with its default value before any GetValue call below
            ' reads it. If Add only supplies a default when no stored value exists, then the
            ' LastDbVersion default of 6 matches the newest program migration, so that setting
            ' skips every upgrade step.
            .Add("Use", 1, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdProg", 2, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdProgTime", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdLst", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("UpdLstTime", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastDbVersion", 6, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastShoutUpdate", Now.AddDays(-2), ClsMySettings.SettingType.AUTOMATIC, True)
        End With
        '   Check user settings
        With UserSettings
            .Add("Volume", 50, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Infobar", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbFilter", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbShadow", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Popup", True, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Proxy", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordDir", "", ClsMySettings.SettingType.AUTOMATIC, False)
            ' Colors are stored as their ARGB integer produced by ToArgb, not as a Color object,
            ' so readers of this setting must convert back with Color.FromArgb.
            .Add("IbShCol", Color.FromArgb(-16777216).ToArgb, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("IbTxtCol", Color.FromArgb(-32704).ToArgb, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("SongTicker", 2, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Icon", 0, ClsMySettings.SettingType.AUTOMATIC, False) '0=default,1=shoutcast,2=radiobrowser
            .Add("LastFavo", -1, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PlayLast", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PreBuff", 5, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("Startlogin", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("DeviceName", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsWnd", "0,0", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsFntSize", 8, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationsIcoSize", 16, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("LastPlayedList", 50, ClsMySettings.SettingType.AUTOMATIC, False)
            ' The user schema has its own version counter, separate from the program one. Its
            ' highest known value is 3, which matches the check and the migrations in
            ' UpdateUserTables.
            .Add("LastDbVersion", 3, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("PreBuffOverride", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordCut", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("RecordCueSheet", 0, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("DarkMode", 0, ClsMySettings.SettingType.AUTOMATIC, False)  '0=default,1=true,2=false
            .Add("Language", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("NotOnTop", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("SyncFolder", "", ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("SyncEnabled", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("MediaControls", False, ClsMySettings.SettingType.AUTOMATIC, False)
            .Add("StationState", False, ClsMySettings.SettingType.AUTOMATIC, True)
        End With


        ' =====================================================================================
        '   Update Database on version settings
        If ProgSettings.GetValue("LastDbVersion") > 6 Then
            ' Wrong version number in db
            LangBox.Show("The version of the program database is higher then supported, please use a newer version of Tray Streamer." & Environment.NewLine & "Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        ElseIf UserSettings.GetValue("LastDbVersion") > 3 Then
            ' Wrong version number in db
            LangBox.Show("The version of the user database is higher then supported, please use a newer version of Tray Streamer." & Environment.NewLine & "Tray Streamer will shutdown", "Newer database version", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        Else

            '   Update Program db tables structure if needed
            If Not UpdateProgTables() Then
                Return False
            End If

            '   Update User db tables structure if needed
            If Not UpdateUserTables() Then
                Return False
            End If
        End If

        ' ====================================================================================
        '   Setup Program tables
        Try
            ' CREATE TABLE IF NOT EXISTS leaves tables that survived the upgrades untouched and
            ' only builds the missing ones, so a brand new file gets the full current layout in
            ' one pass. Any failure is shown and makes startup return False.
            DBData.Execute("		CREATE TABLE IF NOT EXISTS tblGroups(GroupId INTEGER PRIMARY KEY, GroupName VARCHAR(128), GroupLastUpdate INTEGER, GroupDesc VARCHAR(255));
            CREATE TABLE IF NOT EXISTS tblStations(StationId INTEGER PRIMARY KEY, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, StationState INTEGER, StationLastUpdate INTEGER, PlayTime INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblGroupStation(GroupId INTEGER, StationId INTEGER);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_groups_id ON tblGroups (GroupId);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_stations_id ON tblStations (StationId);
		    ")
        Catch ex As Exception
            LangBox.Show("There has been a problem with creating the program tables: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try

        ' =====================================================================================
        '   Setup User Tables

        Try
            ' Creates the user tables in their version 3 layout, including RadiobId, AutoRestart,
            ' stationuuid, Logo_Base64 and SourceType. On an existing database only tables that
            ' are still absent are created.
            dbuser.Execute("CREATE TABLE IF NOT EXISTS tblLastPlayed(StationId INTEGER PRIMARY KEY , InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE IF NOT EXISTS tblFavoritesLink(Id INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, FavId INTEGER, StationId INTEGER, ShoutId INTEGER, RadiobId INTEGER, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP,AutoRestart	INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),Logo_Base64 TEXT);
            CREATE TABLE IF NOT EXISTS tblShoutCast(ShoutId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),Logo_Base64 TEXT, SourceType INTEGER);
            CREATE TABLE IF NOT EXISTS tblRadioBrowser(Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),location VARCHAR(128),StationState	INTEGER DEFAULT 0,Logo_Base64 TEXT);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_lastplay_id ON tblLastPlayed (StationId);")
        Catch ex As Exception
            LangBox.Show("There has been a problem with creating the user tables: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try
        ' True is reached only after both settings objects loaded, both versions passed the range
        ' checks, both upgrade chains succeeded and both table setups ran without an exception.
        Return True
    End Function

    ''' <summary>
    ''' Applies the program schema migrations in sequence, from the stored LastDbVersion up to 6.
    ''' Each step sets currVersion when it finishes, so the next If block runs in the same call. For
    ''' example, a database at version 2 passes through the steps to 3, 4, 5 and 6 in one pass. Each
    ''' step saves the new version only after its SQL succeeded, so a failed step leaves the version
    ''' unchanged and runs again on the next startup. Returns False when a step fails and should
    ''' stop startup.
    ''' </summary>
    Private Function UpdateProgTables() As Boolean
        ' GetValue returns Object, so the comparisons below with integer literals are evaluated
        ' late bound.
        Dim currVersion As Object = ProgSettings.GetValue("LastDbVersion")

        ' =====================================================================================
        '   Update tables
        ' Update to version 2 => add PlayTime to tblFavorites & tblStations
        If currVersion = 1 Then
            Try
                ' Adds PlayTime to both tables in one Execute call. If the ALTER fails, the catch
                ' logs the error, shows it and returns False before the version is raised.
                DBData.Execute("ALTER TABLE tblFavorites ADD COLUMN PlayTime INTEGER DEFAULT 0; ALTER TABLE tblStations ADD COLUMN PlayTime INTEGER DEFAULT 0;")
                ProgSettings.SetValue("LastDbVersion", 2)
                currVersion = 2
                ProgSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V2", "")
                LangBox.Show("There has been a problem with updating the Prog tables to V2: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If

        ' Update to version 3 => add ShoutId in tblFavorites
        If currVersion = 2 Then
            Try
                ' Only tblFavorites gains ShoutId here. The table is later converted and dropped
                ' in the step to version 4.
                DBData.Execute("ALTER TABLE tblFavorites ADD COLUMN ShoutId INTEGER DEFAULT 0;")
                ProgSettings.SetValue("LastDbVersion", 3)
                currVersion = 3
                ProgSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V3", "")
                LangBox.Show("There has been a problem with updating the Prog tables to V3: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If

        ' Update to version 4 => add tblFavoritesStations & tblFavoritesLink + update data 
        If currVersion = 3 Then
            '   Create the new tables
            Try
                ' Creates the version 4 favorites tables in the program database. They lack the
                ' columns that the user-database upgrade adds later, such as RadiobId and
                ' stationuuid.
                DBData.Execute("CREATE TABLE IF NOT EXISTS tblFavoritesLink (	Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	FavId	INTEGER,	StationId	INTEGER,	ShoutId	INTEGER, InsertTime INTEGER  DEFAULT CURRENT_TIMESTAMP);
                CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);")
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the tables to V4 step 1", "")
                LangBox.Show("There has been a problem with updating the tables to V4 Step 1: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try

            '   Update the data
            Dim dr As DataRow = Nothing
            Try
                ' If tblFavorites does not exist, GetData throws an SQLiteException whose message
                ' contains "no such table". The filtered catch further down turns that into a
                ' plain bump to version 4, since there is nothing to convert.
                Dim dt = DBData.GetData("SELECT * FROM tblFavorites")
                Dim favErr As Boolean = False
                Dim delRecList As String = ""
                ' An empty table skips the loop, leaves favErr False, and goes straight to raising
                ' the version and dropping tblFavorites.
                If dt.Rows.Count = 0 Then
                Else
                    For i As Integer = 0 To dt.Rows.Count - 1
                        dr = dt.Rows(i)
                        ' Missing or non-numeric time fields are fixed in the in-memory row only,
                        ' so the values copied below are numeric. InsertTime gets the current UTC
                        ' time converted by ToUnix.
                        If Not IsNumeric(dr("InsertTime")) Then dr("InsertTime") = ToUnix(DateTime.UtcNow)
                        If Not IsNumeric(dr("PlayTime")) Then dr("PlayTime") = 0
                        If Not IsNumeric(dr("LastPlayTime")) Then dr("LastPlayTime") = 0
                        ' A favorite with a positive StationId refers to a row in tblStations, so
                        ' only a link row is written. For example, StationId 12 gives a
                        ' tblFavoritesLink row with StationId 12 and the old InsertTime. Any other
                        ' favorite carries its own station details, and those are copied in the
                        ' Else branch.
                        If IsNumeric(dr("StationId")) AndAlso dr("StationId") > 0 Then
                            DBData.Execute("INSERT INTO tblFavoritesLink (StationId,InsertTime) VALUES (" & CInt(dr("StationId")) & "," & dr("InsertTime") & ")")
                        Else
                            Try
                                ' Inserts one row (dictionary key 0) whose values are the old
                                ' row's fields converted to strings, in the same order as the
                                ' column list. The returned fId becomes the FavId of the new link
                                ' row.
                                Dim fId = DBData.Insert("tblFavoritesStations",
                                              "LastPlayTime,StationName,location,wUrl,sUrl,StationType,StationDes,PlayTime",
                                              New Dictionary(Of Integer, List(Of String)) From {
                                    {0, New List(Of String) From {
                                                CStr(dr("LastPlayTime")),
                                                CStr(dr("StationName")),
                                                CStr(dr("location")),
                                                CStr(dr("wUrl")),
                                                CStr(dr("sUrl")),
                                                CStr(dr("StationType")),
                                                CStr(dr("StationDes")),
                                                CStr(dr("PlayTime"))}
                                    }
                                              },
                                              Nothing
                                          )
                                If fId > 0 Then
                                    DBData.Execute("INSERT INTO tblFavoritesLink (FavId) VALUES (" & fId & ")")
                                End If
                                ' Only favorites copied without an exception are added to the
                                ' comma separated id list. For example, ids 3 and 5 give "3, 5",
                                ' which is later used to delete just those rows when another row
                                ' failed.
                                delRecList &= If(delRecList.Length > 0, ", ", "") & dr("favId")
                            Catch ex As Exception
                                ' A failing row is logged with the row text and marked in favErr,
                                ' and the loop continues with the next row instead of aborting the
                                ' whole conversion.
                                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2::Loop", dr.ToString)
                                favErr = True
                            End Try

                        End If
                    Next
                End If
                '   Clean up and set DB version if OK
                Try
                    ' The old table is dropped only if every custom favorite was copied. Otherwise
                    ' only the copied rows are deleted and the version stays at 3. The later steps
                    ' are then skipped in this run, the function still returns True, and step 4
                    ' runs again on the next startup over the rows that remain.
                    If Not favErr Then
                        ProgSettings.SetValue("LastDbVersion", 4)
                        currVersion = 4
                        ProgSettings.Save()
                        DBData.Execute("DROP TABLE IF EXISTS tblFavorites;")
                    Else
                        DBData.Execute("DELETE FROM tblFavorites WHERE favId IN (" & delRecList & ");")
                        LangBox.Show("There has been a problem with updating the tables to V4 Step 2: " & Environment.NewLine & "Only the stations that are succesfully are set over to the new structure" & Environment.NewLine & "Please contact me thru the right channels ;) Thanks in advantage",
                                     My.Application.Info.Title & ": Program startup :: DB update",
                                     MessageBoxButtons.OK,
                                     MessageBoxIcon.Error,
                                     MessageBoxDefaultButton.Button1)
                    End If
                Catch ex As Exception
                    ' Errors during cleanup are only logged. The function goes on without showing
                    ' a message and without returning False.
                    Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2::Delete", delRecList)
                End Try
            Catch ex As SQLiteException When ex.Message.Contains("no such table")
                ' Reached when tblFavorites is absent. The version is raised directly without any
                ' data conversion.
                ProgSettings.SetValue("LastDbVersion", 4)
                ProgSettings.Save()
                currVersion = 4
            Catch ex As Exception
                ' The log includes the row being processed when the error happened, or a note that
                ' none had been read yet.
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V4 step 2", If(dr IsNot Nothing, dr.ToString, "dr datarow is nothing"))
                LangBox.Show("There has been a problem with updating the Prog tables to V4 Step 2: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup :: DB Update", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If

        ' Update to version 5 => record playtime of ShoutCast and RadioBrowser
        If currVersion = 4 Then
            ' Make sure all table records have a PlayTime = 0 if empty
            Try
                ' Replaces NULL PlayTime with 0 in the three station tables, so later play time
                ' updates work on a number. This step changes data only, not the schema.
                DBData.Execute("UPDATE tblStations SET PlayTime=0 WHERE PlayTime IS NULL")
                DBData.Execute("UPDATE tblFavoritesStations SET PlayTime=0 WHERE PlayTime IS NULL")
                DBData.Execute("UPDATE tblShoutCast SET PlayTime=0 WHERE PlayTime IS NULL")
                ProgSettings.SetValue("LastDbVersion", 5)
                ProgSettings.Save()
                currVersion = 5
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V5", "")
                LangBox.Show("There has been a problem with updating Prog the tables to V5: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If

        ' Update to version 6 => add Logo_base64 to tblShoutcast ,tblRadioBrowser , tblFavoritesStations
        ' Move some settings from program to user db => UserSettings,Lastplayed

        If currVersion = 5 Then

            '   Backup complete data db
            Try
                ' File.Copy without an overwrite flag throws when the target file already exists.
                ' That failure, like any other copy failure, only logs and warns, and the version
                ' 6 conversion carries on without a backup.
                File.Copy(Path.Combine(Application.StartupPath, "ts_data.db"),
                      Path.Combine(Application.StartupPath, "ts_data.db_v5"))
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with making a copy of the db (v5-v6)", "")
                LangBox.Show("Couldn't make a copy of the database", "DB conversion v6", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End Try


            '   Move settings from prog db to user db
            Try
                'regio saving usersettings vars
                Try
                    ' Get current lines from tblSettings
                    Dim SettingsList As New DataTable
                    SettingsList.Columns.Add("SettingName")
                    SettingsList.Columns.Add("SettingValue")
                    ' The DataTable returned by GetData replaces the one built above, so the
                    ' settings come from the program database's tblSettings with its own columns.
                    SettingsList = DBData.GetData("SELECT SettingName, SettingValue FROM tblSettings")

                    ' Save in new datatable
                    With UserSettings
                        ' GetSettingValue takes the first row whose SettingName matches. If a name
                        ' has no row, the index (0) throws, and the catch at the end of this block
                        ' logs the error. In that case the remaining settings are not copied and
                        ' no old rows are deleted, but the upgrade still continues with the table
                        ' moves.
                        .SetValue("Volume", GetSettingValue(SettingsList, "Volume"))
                        .SetValue("Infobar", GetSettingValue(SettingsList, "Infobar"))
                        .SetValue("IbFilter", GetSettingValue(SettingsList, "IbFilter"))
                        .SetValue("IbShadow", GetSettingValue(SettingsList, "IbShadow"))
                        .SetValue("Popup", GetSettingValue(SettingsList, "Popup"))
                        .SetValue("Proxy", GetSettingValue(SettingsList, "Proxy"))
                        .SetValue("RecordDir", GetSettingValue(SettingsList, "RecordDir"))
                        .SetValue("IbShCol", GetSettingValue(SettingsList, "IbShCol"))
                        .SetValue("IbTxtCol", GetSettingValue(SettingsList, "IbTxtCol"))
                        .SetValue("SongTicker", GetSettingValue(SettingsList, "SongTicker"))
                        .SetValue("Icon", GetSettingValue(SettingsList, "Icon"))
                        .SetValue("LastFavo", GetSettingValue(SettingsList, "LastFavo"))
                        .SetValue("PlayLast", GetSettingValue(SettingsList, "PlayLast"))
                        .SetValue("PreBuff", GetSettingValue(SettingsList, "PreBuff"))
                        .SetValue("StartLogin", GetSettingValue(SettingsList, "StartLogin"))
                        .SetValue("DeviceName", GetSettingValue(SettingsList, "DeviceName"))
                        .SetValue("StationsWnd", GetSettingValue(SettingsList, "StationsWnd"))
                        .SetValue("StationsFntSize", GetSettingValue(SettingsList, "StationsFntSize"))
                        .SetValue("StationsIcoSize", GetSettingValue(SettingsList, "StationsIcoSize"))
                        .SetValue("LastPlayedList", GetSettingValue(SettingsList, "LastPlayedList"))
                        .SetValue("LastShoutUpdate", GetSettingValue(SettingsList, "LastShoutUpdate"))
                        .SetValue("PreBuffOverride", GetSettingValue(SettingsList, "PreBuffOverride"))
                        .SetValue("RecordCut", GetSettingValue(SettingsList, "RecordCut"))
                        .SetValue("RecordCueSheet", GetSettingValue(SettingsList, "RecordCueSheet"))
                        .SetValue("StationState", GetSettingValue(SettingsList, "StationState"))

                        ' Save userprofile settings
                        .Save()
                        .Reload(False)
                    End With

                    ' Release memory
                    SettingsList.Dispose()

                    'region delete old rows in prog settings
                    With DBData
                        ' Removes the moved settings from the program database's tblSettings.
                        ' CntCtr is deleted without being copied.
                        .Delete("tblSettings", "SettingName='Volume'")
                        .Delete("tblSettings", "SettingName='Infobar'")
                        .Delete("tblSettings", "SettingName='IbFilter'")
                        .Delete("tblSettings", "SettingName='IbShadow'")
                        .Delete("tblSettings", "SettingName='Popup'")
                        .Delete("tblSettings", "SettingName='Proxy'")
                        .Delete("tblSettings", "SettingName='RecordDir'")
                        .Delete("tblSettings", "SettingName='IbShCol'")
                        .Delete("tblSettings", "SettingName='IbTxtCol'")
                        .Delete("tblSettings", "SettingName='SongTicker'")
                        .Delete("tblSettings", "SettingName='Icon'")
                        .Delete("tblSettings", "SettingName='LastFavo'")
                        .Delete("tblSettings", "SettingName='PlayLast'")
                        .Delete("tblSettings", "SettingName='PreBuff'")
                        .Delete("tblSettings", "SettingName='StartLogin'")
                        .Delete("tblSettings", "SettingName='DeviceName'")
                        .Delete("tblSettings", "SettingName='CntCtr'")
                        .Delete("tblSettings", "SettingName='StationsWnd'")
                        .Delete("tblSettings", "SettingName='StationsFntSize'")
                        .Delete("tblSettings", "SettingName='StationsIcoSize'")
                        .Delete("tblSettings", "SettingName='LastPlayedList'")
                        .Delete("tblSettings", "SettingName='PreBuffOverride'")
                        .Delete("tblSettings", "SettingName='RecordCut'")
                        .Delete("tblSettings", "SettingName='RecordCueSheet'")
                        .Delete("tblSettings", "SettingName='StationState'")
                    End With
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move mysettings to usersettings", "")
                End Try

                '   Update userdb tables for changes (because of tbllastplayed)
                Try
                    ' Creates the user tables in their version 1 layout, without RadiobId,
                    ' stationuuid or Logo_Base64. UpdateUserTables adds those columns afterwards.
                    dbuser.Execute("CREATE TABLE IF NOT EXISTS tblLastPlayed(StationId INTEGER PRIMARY KEY , InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP, LastPlayTime INTEGER);
            CREATE TABLE IF NOT EXISTS tblFavoritesLink(Id INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE, FavId INTEGER, StationId INTEGER, ShoutId INTEGER, InsertTime INTEGER DEFAULT CURRENT_TIMESTAMP);
            CREATE TABLE IF NOT EXISTS tblFavoritesStations(FavId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), location VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);
            CREATE TABLE IF NOT EXISTS tblShoutCast(ShoutId	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0);
		    CREATE UNIQUE INDEX IF NOT EXISTS idx_lastplay_id ON tblLastPlayed (StationId);")
                    ' When the user file was created in this run, its version is set to 1, so that
                    ' UpdateUserTables, which runs after this function, upgrades the tables just
                    ' created here to version 3. The value is saved by the first user upgrade
                    ' step.
                    If DbUserNew Then UserSettings.SetValue("LastDbVersion", 1)
                Catch ex As Exception
                    LangBox.Show("There has been a problem with creating the user tables: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Return False
                End Try

                '   Move Tables from progdb to userdb
                ' {TABLE} = 'tblLastPlayed'
                Try
                    ' Copies every row of the program table into the user table with
                    ' insert-or-ignore semantics and logs the returned result. The source table is
                    ' dropped only if the copy did not throw, so a failed move leaves the data in
                    ' the program database.
                    Logging.WriteLine("LastPlayed:" & dbuser.InsertOrIgnore("tblLastPlayed", DBData.GetData("SELECT * FROM tblLastPlayed"), Nothing).ToString)
                    DBData.Execute("DROP TABLE IF EXISTS tblLastPlayed ;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblLastPlayed 2 dbuser", "")
                End Try

                ' {TABLE} = 'tblFavoritesLink'
                Try
                    ' tblFavoritesLink, tblFavoritesStations and tblShoutCast follow the same
                    ' copy-then-drop pattern, each in its own Try, so one failing table does not
                    ' stop the others.
                    Logging.WriteLine("Favorites link:" & dbuser.InsertOrIgnore("tblFavoritesLink", DBData.GetData("SELECT * FROM tblFavoritesLink"), Nothing).ToString)
                    DBData.Execute("DROP TABLE IF EXISTS tblFavoritesLink;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblFavoritesLink 2 dbuser", "")
                End Try

                ' {TABLE} = 'tblFavoritesStations'
                Try
                    Logging.WriteLine("Favorites Stations:" & dbuser.InsertOrIgnore("tblFavoritesStations", DBData.GetData("SELECT * FROM tblFavoritesStations"), Nothing).ToString)
                    DBData.Execute("DROP TABLE IF EXISTS tblFavoritesStations;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblFavoritesStations 2 dbuser", "")
                End Try

                ' {TABLE} = 'tblShoutCast'
                Try
                    Logging.WriteLine("ShoutCast:" & dbuser.InsertOrIgnore("tblShoutCast", DBData.GetData("SELECT * FROM tblShoutCast"), Nothing).ToString)
                    DBData.Execute("DROP TABLE IF EXISTS tblShoutCast;")
                Catch ex As Exception
                    Logging.DumpStringTofile(ex, "Move tblShoutCast 2 dbuser", "")
                End Try

                '   Update settings
                ProgSettings.SetValue("LastDbVersion", 6)
                ProgSettings.Save()
                currVersion = 6
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the Prog tables to V6", "")
                LangBox.Show("There has been a problem with updating Prog the tables to V6: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If
        ' =====================================================================================

        Return True
    End Function

    ''' <summary>
    ''' Filters the table with a DataTable.Select expression such as SettingName='Volume' and
    ''' returns the SettingValue of the first match as a String. A name containing a single quote
    ''' would break the filter expression.
    ''' </summary>
    Private Function GetSettingValue(DTX As DataTable, SettingName As String) As String
        Return DTX.Select("SettingName='" & SettingName & "'")(0)("SettingValue")
    End Function

    ''' <summary>
    ''' Applies the user schema migrations from the stored user LastDbVersion up to 3, chaining the
    ''' steps through currVersion in the same way as UpdateProgTables. Each step saves its version
    ''' only after its SQL succeeded, and any failure is logged, shown and returned as False.
    ''' </summary>
    Private Function UpdateUserTables() As Boolean

        ' This value can be the 1 set during the version 6 program upgrade, in which case both
        ' steps below run.
        Dim currVersion As Object = UserSettings.GetValue("LastDbVersion")

        ' ------------------------------------------------------
        '   Update tables

        ' Version 2 => add Radiobrowser list
        If currVersion = 1 Then
            Try
                ' Creates tblRadioBrowser and adds the RadioBrowser link id, AutoRestart and
                ' stationuuid columns to the tables that were moved from the program database. All
                ' statements run in one Execute call, and the version is raised only after it
                ' succeeded.
                dbuser.Execute("CREATE TABLE IF NOT EXISTS tblRadioBrowser(Id	INTEGER PRIMARY KEY AUTOINCREMENT UNIQUE,	InsertTime	INTEGER DEFAULT CURRENT_TIMESTAMP,	LastPlayTime	INTEGER DEFAULT 0, StationName VARCHAR(128), genre VARCHAR(128), wUrl VARCHAR(255), sUrl VARCHAR(255), StationType INTEGER, StationDes TEXT, PlayTime INTEGER DEFAULT 0, stationuuid VARCHAR(128),location VARCHAR(128), StationState	INTEGER DEFAULT 0);
		        ALTER TABLE tblFavoritesLink ADD COLUMN RadiobId INTEGER DEFAULT 0;
                ALTER TABLE tblFavoritesLink ADD COLUMN AutoRestart	INTEGER DEFAULT 0;
		        ALTER TABLE tblShoutCast ADD COLUMN stationuuid VARCHAR(128);
                ALTER TABLE tblFavoritesStations ADD COLUMN stationuuid VARCHAR(128);")
                UserSettings.SetValue("LastDbVersion", 2)
                currVersion = 2
                UserSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the User tables to V2", "")
                LangBox.Show("There has been a problem with updating the user tables to V2: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If
        If currVersion = 2 Then
            ' Version 3 => add Logo_base64 to : tblFavoritesStations,tblShoutCast,tblRadiobrowser + tblShoutCast => SourceType (default = 1)
            Try
                ' Adds Logo_Base64 to three tables and SourceType to tblShoutCast. The new
                ' SourceType column is created without a default, so existing rows hold NULL in
                ' it.
                dbuser.Execute("ALTER TABLE tblFavoritesStations ADD COLUMN Logo_Base64 TEXT;
                ALTER TABLE tblShoutCast ADD COLUMN Logo_Base64 TEXT;
                ALTER TABLE tblShoutCast ADD COLUMN SourceType INTEGER;
                ALTER TABLE tblRadioBrowser ADD COLUMN Logo_Base64 TEXT;")
                UserSettings.SetValue("LastDbVersion", 3)
                currVersion = 3
                UserSettings.Save()
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "Problem with updating the User tables to V3", "")
                LangBox.Show("There has been a problem with updating the user tables to V3: " & Environment.NewLine & If(ex.Message <> "", ex.Message, ex.ToString), My.Application.Info.Title & ": Program startup", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return False
            End Try
        End If

        ' A version already at 3 skips both steps and returns True without touching the database.
        Return True
    End Function


End Module
