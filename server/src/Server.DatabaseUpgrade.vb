' Brings an OleDb database schema up to date one version at a time, using the 'Database version'
' row of tblsettings as the cursor. A single loop reads that row, runs the one step whose branch
' matches the stored value, and each step ends by writing the next version number. The next pass
' then picks up the following step, so the steps must stay chained in order and every step must
' assume the columns added by earlier ones. For example, a database at "4" passes through steps 4,
' 5 and onward to 31, ending at "32". A final pass that matches no branch stops the loop.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic

Partial Public Class Server
  Inherits MarshalByRefObject
  Implements IServer

#Region "Scheduler"

#Region "Database"

  ''' <summary>
  ''' Each pass of the loop runs at most one upgrade step. The loop ends when a pass runs no step,
  ''' which happens when the stored version matches no branch or when the settings row is not found
  ''' exactly once. Any failing statement leaves the loop, and the error is rethrown as a new
  ''' Exception whose message begins with "Failed to upgrade database.".
  ''' </summary>
  Private Sub DBCheckForUpdates()

    ' The version read and every ALTER, UPDATE and INSERT of the steps share this connection. Only
    ' steps 12 and 23 give their adapters a connection of their own.
    Dim conn As New OleDb.OleDbConnection(_DatabaseConnstr)
    ' These first instances are replaced on every pass. The Finally block disposes whichever
    ' instances are current when the method leaves.
    Dim cmd As New OleDb.OleDbCommand
    Dim adapter As New OleDb.OleDbDataAdapter
    Dim builder As New OleDb.OleDbCommandBuilder
    Dim table As New DataTable
    ' This flag is reset to True at the start of every pass and set to False only inside a branch
    ' that ran a step, so it alone decides whether the loop repeats.
    Dim upToDate As Boolean = False

    Try

      Do
        ' Exactly one matching row is required. Zero rows or duplicate rows skip every step.
        cmd.CommandText = "select * from tblsettings where Name = 'Database version'"
        cmd.Connection = conn
        adapter = New OleDb.OleDbDataAdapter(cmd)
        builder = New OleDb.OleDbCommandBuilder(adapter)
        builder.QuotePrefix = "["
        builder.QuoteSuffix = "]"
        table = New DataTable
        ' Fill opens the connection itself when it is closed and closes it again afterwards, so
        ' the version can be read before conn.Open below.
        adapter.Fill(table)

        ' The pass counts as the last one unless a branch below clears this flag.
        upToDate = True
        ' With a missing or duplicated version row, upToDate stays True and the method returns
        ' without changing the schema.
        If table.Rows.Count = 1 Then
          ' The connection is opened only after Fill. It must be closed again at the end of the
          ' pass, because Open on an already open connection throws InvalidOperationException on
          ' the next pass.
          conn.Open()

          ' The value is held as Object, so the tests below are late-bound VB comparisons against
          ' string literals. A stored "7" matches the "7" branch.
          Dim value As Object = table.Rows(0).Item("Value")
          ' Versions 1, 2 and 3 share a single step that jumps straight to 4 by adding the three
          ' license key columns.
          If value = "1" OrElse value = "2" OrElse value = "3" Then

            upToDate = False
            ' These are Jet DDL types: string(255) is a text column, long a 32-bit integer, yesno
            ' a boolean and memo long text. Columns are added as NULL so that existing rows stay
            ' valid without a value.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE tbllicenses ADD SchedulerKey string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tbllicenses ADD PlayerKey string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tbllicenses ADD DataPointKey string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            ' In every step the version update is the last statement. If an earlier statement
            ' throws, the stored version is unchanged and the same step is attempted again on the
            ' next call.
            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '4' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "4" Then

            upToDate = False
            ' The new TVInput column is empty for existing players, so the UPDATE below fills it
            ' with 2 for every row.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE tblplayers ADD TVInput long NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE tblplayers SET tvinput = 2 "
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD Type long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVMode long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVLeft long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVTop long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVWidth long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVHeight long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD TVChannel long NULL"
            cmdupgrade.ExecuteNonQuery()
            ' Existing assignments get Type 1 and zeroed TV geometry and channel instead of nulls.
            cmdupgrade.CommandText = "UPDATE tblassignments SET type=1, tvmode=0, tvleft=0, tvtop=0, tvwidth=0, tvheight=0, tvchannel=0"
            cmdupgrade.ExecuteNonQuery()

            ' The same seven columns and defaults are applied to the archive table, keeping its
            ' column set in step with tblassignments.
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD Type long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVMode long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVLeft long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVTop long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVWidth long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVHeight long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TVChannel long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE TblArchivedAssignments SET type=1, tvmode=0, tvleft=0, tvtop=0, tvwidth=0, tvheight=0, tvchannel=0"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '5' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "5" Then

            upToDate = False
            ' Six FTP columns are added to players, with no defaults; existing rows keep nulls.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD FTPUpload yesno NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD FTPServer string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD FTPFolder string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD FTPUsername string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD FTPPassword string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD FTPFilename string(255) NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '6' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "6" Then

            upToDate = False
            ' Creates TblTickers with an identity ID as primary key, and the ALTERs below add the
            ' remaining columns. That key is what lets the command builder in step 12 generate
            ' UPDATE statements for ticker rows.
            Dim cmdupgrade As New OleDb.OleDbCommand("CREATE TABLE TblTickers(ID int identity, Name string(50), Description string(255), CONSTRAINT PrimaryKey PRIMARY KEY (ID) )", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD Mode long"
            cmdupgrade.ExecuteNonQuery()
            ' Text, Size and Database are bracketed so the parser reads them as column names
            ' rather than keywords or type names.
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD [Text] memo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD BackColor string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD FontColor string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD Font string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD Location long"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD [Size] long"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD Speed long"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD [Database] memo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD DataObject string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD DataField string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD RecordSeparator string(255)"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblTickers ADD RefreshRate long"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '7' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "7" Then

            upToDate = False
            ' Adds a ticker reference to both live and archived assignments. It is nullable, so
            ' existing rows get none.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE tblassignments ADD TickerID long NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD TickerID long NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '8' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "8" Then

            upToDate = False
            ' Animation columns are added, three image columns are dropped, and then existing
            ' playlists get Animation 1 and AnimationSpeed 3. DROP COLUMN throws when the column
            ' is absent, which ends the upgrade with the wrapped exception.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlaylists ADD Animation long NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlaylists ADD AnimationSpeed long NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlaylists DROP COLUMN ImageSizeMode"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlaylists DROP COLUMN ImageFade"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlaylists DROP COLUMN ImageFadeSteps"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE TblPlaylists SET Animation=1, AnimationSpeed=3"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '9' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "9" Then

            upToDate = False

            ' This step only removes a column; no data is migrated.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers DROP COLUMN HideTaskbar", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '10' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "10" Then

            upToDate = False

            ' Every existing player gets MonitorScreenCapture 1 after the column is added.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD MonitorScreenCapture long NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE TblPlayers SET MonitorScreenCapture=1"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '11' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "11" Then

            upToDate = False

            ' Every existing player gets DisplayMonitor 0 after the column is added.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD DisplayMonitor long NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE TblPlayers SET DisplayMonitor=0"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '12' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "12" Then

            upToDate = False

            ' This step changes data, not schema. Ticker colours stored as Win32 integers are
            ' rewritten as HTML colour strings through a DataTable round trip rather than SQL.
            Dim colortable As New DataTable
            Dim selcmdcolor As New OleDb.OleDbCommand
            selcmdcolor.CommandType = CommandType.Text
            selcmdcolor.CommandText = "select * from tbltickers"
            ' The adapter's connection is separate from conn. Fill and Update open and close it
            ' themselves.
            selcmdcolor.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)

            Dim adaptercolor As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(selcmdcolor)
            ' The builder derives the UPDATE command from the select, and it relies on tbltickers'
            ' primary key to identify each row. Bracket quoting keeps columns such as Text, Size
            ' and Database usable in the generated SQL.
            Dim colorBuilder As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(adaptercolor)
            colorBuilder.QuotePrefix = "["
            colorBuilder.QuoteSuffix = "]"
            adaptercolor.Fill(colortable)

            For Each row As DataRow In colortable.Rows

              ' `& ""` turns DBNull into an empty string, so null and empty colours are both
              ' skipped.
              If row.Item("Backcolor") & "" <> "" Then
                ' A value that is not an integer, such as one already in "#112233" form, makes
                ' CInt throw. The empty Catch leaves that cell as it was, so running this step
                ' again does not alter rows that were already converted.
                Try
                  ' FromWin32 reads the integer as 0x00BBGGRR. For example, 3351057 is 0x332211,
                  ' giving R=0x11, G=0x22, B=0x33, and ToHtml then yields "#112233".
                  Dim backColor As Color = System.Drawing.ColorTranslator.FromWin32(CInt(row.Item("BackColor")))
                  row.Item("BackColor") = System.Drawing.ColorTranslator.ToHtml(backColor)
                Catch
                End Try
              End If

              ' Font colour gets the same null check, conversion and tolerance as background
              ' colour.
              If row.Item("FontColor") & "" <> "" Then
                Try
                  Dim fontColor As Color = System.Drawing.ColorTranslator.FromWin32(CInt(row.Item("FontColor")))
                  row.Item("FontColor") = System.Drawing.ColorTranslator.ToHtml(fontColor)
                Catch
                End Try
              End If

            Next

            ' Update writes back only the rows whose colours changed; unchanged rows produce no
            ' statements.
            adaptercolor.Update(colortable)

            ' The version bump goes through conn, which was opened earlier in this pass, not
            ' through the adapter's connection.
            Dim cmdupgrade As New OleDb.OleDbCommand("UPDATE tblsettings SET [value] = '13' WHERE [Name]='Database version'", conn)
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "13" Then

            upToDate = False
            ' Existing tickers get Direction 2 once the column exists.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblTickers ADD Direction long", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE TblTickers SET Direction=2"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '14' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "14" Then

            upToDate = False
            ' The MMS columns are added to live assignments. Existing rows then get zeros and an
            ' empty-string channel rather than null.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE tblassignments ADD MMSChannel string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD MMSMode long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD MMSLeft long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD MMSTop long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD MMSWidth long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE tblassignments ADD MMSHeight long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE tblassignments SET mmsmode=0, mmsleft=0, mmstop=0, mmswidth=0, mmsheight=0, mmschannel=''"
            cmdupgrade.ExecuteNonQuery()

            ' The same MMS columns and defaults are applied to archived assignments.
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSChannel string(255) NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSMode long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSLeft long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSTop long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSWidth long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblArchivedAssignments ADD MMSHeight long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE TblArchivedAssignments SET mmsmode=0, mmsleft=0, mmstop=0, mmswidth=0, mmsheight=0, mmschannel=''"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '15' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "15" Then

            upToDate = False
            ' Adds the LogUsage flag to players and the 'Usage Permanent Delete' setting with
            ' value 60.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD LogUsage YesNo", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "INSERT INTO tblsettings (Name, [Value]) Values ('Usage Permanent Delete', 60)"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '16' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "16" Then

            upToDate = False
            ' Existing playlist items get a far-future expiration value instead of null.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlaylistItems ADD Expiration DateTime", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "UPDATE TblPlaylistItems SET Expiration = #12/31/9999#"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '17' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "17" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD HomeFolder string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD TempFolder string(255) NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '18' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "18" Then

            upToDate = False
            ' Player version and screen size columns are added with no defaults.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD Version string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD ScreenWidth long NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD ScreenHeight long NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '19' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "19" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD BackColor string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '20' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "20" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD LogFileFolder string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD OperatingSystem string(255) NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '21' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "21" Then

            upToDate = False
            ' The reboot schedule uses an option, a time and one yes/no column for each weekday.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD RebootOption long NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootTime DateTime NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootMondays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootTuesdays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootWednesdays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootThursdays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootFridays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootSaturdays YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD RebootSundays YesNo"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '22' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "22" Then

            upToDate = False
            ' A single nullable folder column is added for players.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD StorageFolder string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '23' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "23" Then

            upToDate = False

            ' All of tblsettings is loaded so that names already present are detected before
            ' inserting. Existing settings are left untouched, and running the step again adds no
            ' duplicates.
            Dim settingsTable As New DataTable
            Dim settingsCommand As New OleDb.OleDbCommand
            settingsCommand.CommandType = CommandType.Text
            settingsCommand.CommandText = "select * from tblsettings"
            settingsCommand.Connection = New OleDb.OleDbConnection(_DatabaseConnstr)

            Dim settingsAdapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(settingsCommand)
            Dim settingsBuilder As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(settingsAdapter)
            settingsBuilder.QuotePrefix = "["
            settingsBuilder.QuoteSuffix = "]"
            settingsAdapter.Fill(settingsTable)

            If settingsTable.Select("Name='Upload player logfiles'").Length = 0 Then
              ' CInt(True) is -1 in VB, so the inserted statement reads Values ('Upload player
              ' logfiles', -1).
              Dim cmdupgrade As New OleDb.OleDbCommand("INSERT INTO tblsettings (Name, [Value]) Values ('Upload player logfiles', " & CInt(True) & ")", conn)
              cmdupgrade.ExecuteNonQuery()
            End If

            If settingsTable.Select("Name='Smart thumbnails'").Length = 0 Then
              ' Same check and value as the previous setting.
              Dim cmdupgrade As New OleDb.OleDbCommand("INSERT INTO tblsettings (Name, [Value]) Values ('Smart thumbnails', " & CInt(True) & ")", conn)
              cmdupgrade.ExecuteNonQuery()
            End If

            ' The version update runs on conn whether or not either insert happened.
            Dim versionUpdate As New OleDb.OleDbCommand("UPDATE tblsettings SET [value] = '24' WHERE [Name]='Database version'", conn)
            versionUpdate.ExecuteNonQuery()

          ElseIf value = "24" Then

            upToDate = False
            ' Adds a single yes/no column to players.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD ExcludeFromMaintenance YesNo", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '25' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "25" Then

            upToDate = False
            ' Steps 25 to 29 add five playlist-signal columns to players. Steps 30 and 31 add the
            ' same five to playlists.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD FriendlyName string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD PlaylistSignalBegin memo NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayers ADD PlaylistSignalEnd memo NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '26' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "26" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD PlaylistSendSignals YesNo", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '27' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "27" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD PlaylistSignalCOMPort string(255) NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '28' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "28" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD PlaylistSignalSource memo NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '29' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "29" Then

            upToDate = False
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayers ADD PlaylistSignalWait long NULL", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '30' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "30" Then

            upToDate = False
            ' These are the same signal columns and types that players received in steps 25 to 29.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayLists ADD PlaylistSignalBegin memo NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayLists ADD PlaylistSignalEnd memo NULL"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayLists ADD PlaylistSendSignals YesNo"
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayLists ADD PlaylistSignalCOMPort string(255) NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '31' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "31" Then

            upToDate = False
            ' After this step the stored version is "32". No branch matches "32", so the next pass
            ' ends the loop.
            Dim cmdupgrade As New OleDb.OleDbCommand("ALTER TABLE TblPlayLists ADD PlaylistSignalSource memo NULL", conn)
            cmdupgrade.ExecuteNonQuery()
            cmdupgrade.CommandText = "ALTER TABLE TblPlayLists ADD PlaylistSignalWait long NULL"
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '32' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()

          ElseIf value = "999" AndAlso My.Computer.Name.ToLower = "devstation" Then
            upToDate = False

            ' Creates the text message table and its per-player assignment table, each with an
            ' identity primary key.
            Dim cmdupgrade As New OleDb.OleDbCommand("CREATE TABLE TblTextMessages(ID int identity, Title string(50), [Text] memo, SendAt datetime, AutoClose long, RequestAcknowledgement YesNo, UserClose YesNo, CONSTRAINT PrimaryKey PRIMARY KEY (ID) )", conn)
            cmdupgrade.ExecuteNonQuery()

            cmdupgrade.CommandText = "CREATE TABLE TblTextMessageAssignments(ID int identity, TextMessageID long, PlayerID long NULL, Arrived datetime NULL, Displayed datetime NULL, Acknowledged datetime NULL, Closed datetime NULL, CONSTRAINT PrimaryKey PRIMARY KEY (ID) )"
            cmdupgrade.ExecuteNonQuery()

            ' Writes version '18', so the following passes run the steps from 18 upward.
            cmdupgrade.CommandText = "UPDATE tblsettings SET [value] = '18' WHERE [Name]='Database version'"
            cmdupgrade.ExecuteNonQuery()
          End If

          ' Closing here lets the next pass call Open again without error.
          conn.Close()
        End If

      Loop Until upToDate

    Catch ex As Exception
      ' Only ex.Message is carried into the new exception. Steps completed in earlier passes stay
      ' applied, because each statement runs without an enclosing transaction.
      Throw New Exception("Failed to upgrade database. " & ex.Message)
    Finally

      ' Each Dispose sits in its own Try so that a throw from one does not skip the others.
      Try
        If Not conn Is Nothing Then conn.Dispose()
      Catch ex As Exception
      End Try

      Try
        If Not table Is Nothing Then table.Dispose()
      Catch ex As Exception
      End Try

      Try
        If Not cmd Is Nothing Then cmd.Dispose()
      Catch ex As Exception
      End Try

      Try
        If Not adapter Is Nothing Then adapter.Dispose()
      Catch ex As Exception
      End Try

      Try
        If Not builder Is Nothing Then builder.Dispose()
      Catch ex As Exception
      End Try

    End Try

  End Sub

#End Region

#End Region

End Class
