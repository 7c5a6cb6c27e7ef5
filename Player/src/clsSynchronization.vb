' Keeps a local folder in step with a folder on a server share, as a one-way mirror that runs in
' the background on a schedule. A one-second timer compares the clock with NextSynchronization.
' When a run is due, it pushes the due time far ahead and creates a clsSyncFolders. That object's
' BackgroundWorker walks the server tree, deletes local folders and files the server lacks, and
' downloads new or changed files in blocks. When the worker finishes, FolderSyncEnd drops that
' instance and CalculateNextSynchronization sets the next due time from the player's schedule; a
' new instance is only made while _syncfolders is Nothing.
Option Strict Off
Option Explicit On

Imports ValneRio.IPoint.Server
Imports System.Timers

Public Class clsSynchronization
    'Folder synchronization
    Public NextSynchronization As Date = #12/31/9999#
    ''' <summary>
    ''' The running sync, or Nothing when idle; SynchronizationRunning reads only this. Being
    ''' WithEvents, setting it to Nothing also unhooks its FolderSyncEnd handler.
    ''' </summary>
    Public WithEvents _syncfolders As clsSyncFolders

    ''' <summary>
    ''' Poll timer; WithEvents ties its Elapsed event to _tmrRun_Elapsed, and replacing or clearing
    ''' the field moves or removes that link.
    ''' </summary>
    Private WithEvents _tmrRun As System.Timers.Timer

    ''' <summary>
    ''' Sets NextSynchronization from the player's schedule, aligned to clock boundaries rather than
    ''' counted from the last run. On Error Resume Next skips a failing statement and carries on
    ''' with the rest.
    ''' </summary>
    Public Sub CalculateNextSynchronization()
        On Error Resume Next
        ' Kept only to decide whether the new due time is worth logging.
        Dim dtSynchronization As Date = NextSynchronization
        ' Without player settings the due time is left as it was.
        If myPlayer.Player Is Nothing Then Exit Sub
        If myPlayer.Player.FolderSynchronization = True Then
            Dim Schedule As PlayerSynchronizeSchedule = CType(CInt(myPlayer.Player.SynchronizeSchedule), PlayerSynchronizeSchedule)
            Dim dtNow As Date = Now
            ' Seconds and milliseconds are cut so every schedule lands on a whole minute, e.g.
            ' 10:07:42.5 becomes 10:07:00.
            dtNow = dtNow.AddMilliseconds(-dtNow.Millisecond)
            dtNow = dtNow.AddSeconds(-dtNow.Second)
            Select Case Schedule
                Case PlayerSynchronizeSchedule.Every1Minute
                    NextSynchronization = dtNow.AddMinutes(1)
                Case PlayerSynchronizeSchedule.Every5Minutes
                    ' Rounds up to the next multiple of five minutes: at 10:07, 7 Mod 5 = 2, so 3
                    ' minutes are added for 10:10; at exactly 10:05 a full 5 is added, also giving
                    ' 10:10. The 15 and 30 minute cases work the same way.
                    NextSynchronization = dtNow.AddMinutes(5 - (dtNow.Minute Mod 5))
                Case PlayerSynchronizeSchedule.Every15Minutes
                    NextSynchronization = dtNow.AddMinutes(15 - (dtNow.Minute Mod 15))
                Case PlayerSynchronizeSchedule.Every30Minutes
                    NextSynchronization = dtNow.AddMinutes(30 - (dtNow.Minute Mod 30))
                Case PlayerSynchronizeSchedule.EveryHour
                    ' Hour-based schedules first cut to the whole hour, so at 13:20 the next
                    ' hourly run is 14:00.
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    NextSynchronization = dtNow.AddHours(1)
                Case PlayerSynchronizeSchedule.Every2Hours
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    ' Next even hour: at 13:20 the time is cut to 13:00, 13 Mod 2 = 1, and one
                    ' hour is added for 14:00. The 3, 6 and 12 hour cases use the same rule.
                    NextSynchronization = dtNow.AddHours(2 - (dtNow.Hour Mod 2))
                Case PlayerSynchronizeSchedule.Every3Hours
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    NextSynchronization = dtNow.AddHours(3 - (dtNow.Hour Mod 3))
                Case PlayerSynchronizeSchedule.Every6Hours
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    NextSynchronization = dtNow.AddHours(6 - (dtNow.Hour Mod 6))
                Case PlayerSynchronizeSchedule.Every12Hours
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    NextSynchronization = dtNow.AddHours(12 - (dtNow.Hour Mod 12))
                Case PlayerSynchronizeSchedule.EveryDay
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    ' Hour Mod 24 is the hour itself, so this always lands on the coming midnight,
                    ' e.g. 13:00 plus 11 hours.
                    NextSynchronization = dtNow.AddHours(24 - (dtNow.Hour Mod 24))
                Case PlayerSynchronizeSchedule.RunOnce
                    dtNow = dtNow.AddMinutes(-dtNow.Minute)
                    dtNow = dtNow.AddHours(-dtNow.Hour)
                    ' SynchronizeAt counts seconds after today's midnight, so 9000 gives 02:30; if
                    ' that has already passed, the check after it moves it to the same time
                    ' tomorrow.
                    NextSynchronization = dtNow.AddSeconds(myPlayer.Player.SynchronizeAt)
                    If NextSynchronization <= Now Then NextSynchronization = NextSynchronization.AddDays(1)
            End Select
            ' Catches any result not in the future, including a schedule value no case matches,
            ' which keeps the previous due time; the next run is then an hour from now.
            If NextSynchronization <= Now Then NextSynchronization = Now.AddMinutes(60)
            ' A missing local folder makes the sync due at once; the walk creates the folder when
            ' it runs.
            If System.IO.Directory.Exists(myPlayer.Player.LocalFolder) = False Then
                NextSynchronization = Now
            End If
            ' Compared as text, so times that print the same count as unchanged and are not logged
            ' again.
            If NextSynchronization.ToString <> dtSynchronization.ToString Then
                myLogging.LogEvent("Next synchronization of the server folders at " & NextSynchronization, EventLogEntryType.Information)
            End If
        Else
            ' With synchronization switched off nothing ever becomes due.
            NextSynchronization = #12/31/9999#
        End If
    End Sub
    ''' <summary>
    ''' Starts a background sync unless one is already running. Both folder settings must be
    ''' non-empty; they are trimmed here and get a trailing backslash from the property setters.
    ''' </summary>
    Public Sub SynchronizeFolder()
        Try
            If _syncfolders Is Nothing Then
                If myPlayer.Player IsNot Nothing Then
                    If myPlayer.Player.FolderSynchronization = True AndAlso myPlayer.Player.RemoteFolder.Length > 0 And myPlayer.Player.LocalFolder.Length > 0 Then
                        _syncfolders = New clsSyncFolders
                        _syncfolders.ShareServer = _server
                        _syncfolders.ServerSyncFolder = myPlayer.Player.RemoteFolder.Trim
                        _syncfolders.LocalSyncFolder = myPlayer.Player.LocalFolder.Trim
                        myLogging.LogEvent("ServerSyncFolder: " & _syncfolders.ServerSyncFolder, EventLogEntryType.Information)
                        myLogging.LogEvent("LocalSyncFolder: " & _syncfolders.LocalSyncFolder, EventLogEntryType.Information)
                        ' Returns as soon as the worker is queued; the end of the run arrives
                        ' later through FolderSyncEnd.
                        _syncfolders.Start()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Rethrown as a plain Exception carrying only the message; the timer handler drops it.
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' True from the moment a sync instance is created until FolderSyncEnd clears it.
    ''' </summary>
    Public Function SynchronizationRunning() As Boolean
        If _syncfolders Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Polls once per second. AutoReset keeps it ticking, and the Elapsed handler stops and
    ''' restarts it around its work so no tick is raised while one is handled.
    ''' </summary>
    Public Sub StartTimer()
        _tmrRun = New System.Timers.Timer
        With _tmrRun
            .AutoReset = True
            .Interval = 1000
            .Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' Clearing the WithEvents field unhooks Elapsed from _tmrRun_Elapsed, so no further ticks are
    ''' handled. A running sync only gets its abort flag set.
    ''' </summary>
    Public Sub StopTimer()
        On Error Resume Next
        'Stop syncing the folder every minute
        _tmrRun = Nothing
        If SynchronizationRunning() = True Then
            _syncfolders.Abort()
        End If
    End Sub
    ''' <summary>
    ''' Starts a sync when due. The timer is stopped for the duration and restarted in Finally; any
    ''' exception from SynchronizeFolder ends here unlogged.
    ''' </summary>
    Private Sub _tmrRun_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _tmrRun.Elapsed
        Try
            _tmrRun.Stop()
            If Now >= Me.NextSynchronization Then
                ' Pushes the due time far ahead so the same due time does not start another
                ' sync. FolderSyncEnd sets the real next time; until then nothing more is due. It
                ' comes first, so a sync that ends at once is not pushed away after its end.
                Me.NextSynchronization = #12/31/9999#
                SynchronizeFolder()
            End If
        Catch ex As Exception
        Finally
            _tmrRun.Start()
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the instance first makes SynchronizationRunning false so a later due time can start
    ''' a new sync. The recalculation then replaces the far-future value set when this sync began.
    ''' </summary>
    Private Sub _syncfolders_FolderSyncEnd() Handles _syncfolders.FolderSyncEnd
        On Error Resume Next
        _syncfolders = Nothing
        CalculateNextSynchronization()
    End Sub

    ''' <summary>
    ''' One run of a one-way mirror from ServerSyncFolder to LocalSyncFolder, done on a
    ''' BackgroundWorker. The owner discards each instance on FolderSyncEnd, so each one serves a
    ''' single run.
    ''' </summary>
    Public Class clsSyncFolders
        ''' <summary>
        ''' Runs the tree walk off the caller's thread; DoWork does the work and RunWorkerCompleted
        ''' reports the end.
        ''' </summary>
        Private WithEvents BackgroundWorker1 As New System.ComponentModel.BackgroundWorker
        Private _server As Server
        Private _from As String = ""
        Private _to As String = ""
        ''' <summary>
        ''' Set by Abort and read in SynchronizeFile at the start of each download attempt.
        ''' </summary>
        Private _aborted As Boolean = False
        Private _player As Server.Player

        ''' <summary>
        ''' Each retry loop in this class makes up to three attempts with a 100 ms pause between
        ''' them and rethrows the message of the last failure.
        ''' </summary>
        Private MaxRetries As Integer = 3
        Private RetrySleep As Integer = 100

        Public Event FolderSyncBegin()
        Public Event FolderSyncEnd()

        Public Sub Abort()
            _aborted = True
        End Sub
        Public Sub Start()
            Try
                myLogging.LogEvent("Starting file synchronization in background.", EventLogEntryType.Information)
                ' Throws if the worker is already busy; the error is then logged and
                ' FolderSyncBegin is not raised.
                BackgroundWorker1.RunWorkerAsync()
                RaiseEvent FolderSyncBegin()
            Catch ex As Exception
                myLogging.LogEvent("Failed to start file synchronization: " & ex.Message, EventLogEntryType.Information)
            End Try
        End Sub
        Public Property ShareServer() As Server
            Get
                Return _server
            End Get
            Set(value As Server)
                _server = value
            End Set
        End Property
        Public Property ServerSyncFolder() As String
            Get
                Return _from
            End Get
            Set(value As String)
                _from = value
                ' The trailing backslash lets subfolder and file names be appended directly, e.g.
                ' 'D:\Media' becomes 'D:\Media\'.
                If _from.EndsWith("\") = False Then _from = _from & "\"
            End Set
        End Property
        Public Property LocalSyncFolder() As String
            Get
                Return _to
            End Get
            Set(value As String)
                _to = value
                If _to.EndsWith("\") = False Then _to = _to & "\"
            End Set
        End Property
        Public Property Player() As Server.Player
            Get
                Return _player
            End Get
            Set(value As Server.Player)
                _player = value
            End Set
        End Property
        ''' <summary>
        ''' Starts the recursive walk at the server root. Failures are logged and not passed on, so
        ''' RunWorkerCompleted, and with it FolderSyncEnd, follows whether the walk succeeded or
        ''' not.
        ''' </summary>
        Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
            Try
                myLogging.LogEvent("Synchronizing folder: " & _from, EventLogEntryType.Information)
                SynchronizeFolder(_from, True)
            Catch ex As Exception
                myLogging.LogEvent("File synchronization failed: " & ex.Message, EventLogEntryType.Information)
            End Try
        End Sub
        Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
            Try
                ' The owner drops this instance and schedules the next run in its handler.
                RaiseEvent FolderSyncEnd()
                myLogging.LogEvent("File synchronization done.", EventLogEntryType.Information)
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Mirrors one folder and, recursively, its subfolders. FolderName stays the server root on
        ''' every call, and SubFolderName is the path below both roots, e.g. 'Videos\Clips', or
        ''' empty for the root itself. Each attempt lists the server folder, creates the local one
        ''' if needed, recurses into each server subfolder, deletes local subfolders the server
        ''' lacks, then syncs the files.
        ''' </summary>
        Private Sub SynchronizeFolder(FolderName As String, IncludeSubFolders As Boolean, Optional SubFolderName As String = "")
            Dim RetryCount As Integer = 0
            Dim FromDir As IODirectoryInfo
            Dim FromSubDir As IODirectoryInfo
            Dim ToSubDir As System.IO.DirectoryInfo
            Dim FromFolderName As String
            Dim ToFolderName As String
            Dim localRoot As String

            Dim arrToDelete As New ArrayList
            ' Without a server or either root there is nothing to mirror, and the call returns
            ' without error.
            If ShareServer Is Nothing Then Exit Sub
            If _from = "" Then Exit Sub
            If _to = "" Then Exit Sub
            ' A subfolder name taken from the server must not lead out of the local root, e.g.
            ' through '..' segments.
            If SubFolderName <> "" AndAlso Not IsInsideLocalFolder(_to & SubFolderName) Then
                myLogging.LogEvent("Skipping folder " & SubFolderName & ": it lies outside " & _to, EventLogEntryType.Information)
                Exit Sub
            End If
            Try
                For RetryCount = 0 To MaxRetries - 1
                    Try
                        'We should synchronize the folder also
                        localRoot = _to
                        If SubFolderName = "" Then
                            FromFolderName = FolderName
                            ToFolderName = _to
                        Else
                            FromFolderName = FolderName & SubFolderName
                            ToFolderName = _to & SubFolderName
                        End If
                        FromDir = ShareServer.FolderInfo(myServer._clientid, FromFolderName, False)
                        If Not System.IO.Directory.Exists(ToFolderName) Then
                            System.IO.Directory.CreateDirectory(ToFolderName)
                        End If
                        ' ToSubDir is also the loop variable below; For Each reads GetDirectories
                        ' from this instance once, before the loop reassigns it.
                        ToSubDir = New System.IO.DirectoryInfo(ToFolderName)

                        'ArrayList with all subdirectories, afresh for each attempt
                        arrToDelete.Clear()
                        ' Every local subfolder starts as a delete candidate; those matched by a
                        ' server subfolder are taken off below.
                        For Each ToSubDir In ToSubDir.GetDirectories
                            arrToDelete.Add(ToSubDir.FullName)
                        Next
                        ' The root is compared in its full form, as the server writes the names.
                        Dim FullFolderName As String = System.IO.Path.GetFullPath(FolderName)
                        For Each FromSubDir In FromDir.GetDirectories
                            Dim SubDirName As String = FromSubDir.Name
                            ' Server subfolder names start with the root path. That prefix is cut
                            ' case-insensitively to leave the path below the root, e.g.
                            ' 'D:\Share\Videos\Clips' with root 'D:\Share\' gives 'Videos\Clips';
                            ' a name without the prefix is used as it is.
                            If SubDirName.ToUpper.StartsWith(FullFolderName.ToUpper) Then
                                SubDirName = FromSubDir.Name.Substring(FullFolderName.Length)
                            End If
                            ' Built to match DirectoryInfo.FullName. ArrayList.Contains compares
                            ' strings exactly, so a difference in case leaves the local folder on
                            ' the delete list.
                            Dim LocalSubDir As String = System.IO.Path.GetFullPath(localRoot & SubDirName)
                            If SubFolderName = "" Then
                                If arrToDelete.Contains(LocalSubDir) Then
                                    arrToDelete.Remove(LocalSubDir)
                                End If
                                Try
                                    ' The path relative to the root is passed whole, so the
                                    ' recursion again resolves it against both roots. A failing
                                    ' subfolder is logged inside the call and does not stop its
                                    ' siblings.
                                    SynchronizeFolder(FolderName, IncludeSubFolders, SubDirName)
                                Catch ex As Exception
                                End Try
                            Else
                                If arrToDelete.Contains(LocalSubDir) Then
                                    arrToDelete.Remove(LocalSubDir)
                                End If
                                Try
                                    SynchronizeFolder(FolderName, IncludeSubFolders, SubDirName)
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        If arrToDelete.Count > 0 Then
                            For x As Integer = 0 To arrToDelete.Count - 1
                                Try
                                    ' Removes the folder with all its contents; a failure leaves
                                    ' it for a later run.
                                    DirectoryDelete(arrToDelete(x))
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                        'Then handle all the files in the folder
                        SynchronizeFiles(FromDir, SubFolderName)
                        ' Only a complete pass ends the retries; an exception anywhere above
                        ' repeats the whole attempt, recursion included.
                        Exit For
                    Catch ex As Exception
                        If RetryCount = MaxRetries - 1 Then Throw New Exception(ex.Message)
                        System.Threading.Thread.Sleep(RetrySleep)
                    End Try
                Next
            Catch ex As Exception
                ' Logged at each level the failure passes through, then rethrown to the caller.
                myLogging.LogEvent("Synchronization of folder " & FolderName & SubFolderName & " failed: " & ex.Message, EventLogEntryType.Information)
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Mirrors the files of one folder. It first deletes local files the server lacks, then
        ''' downloads files that are missing locally or whose write time differs. It relies on
        ''' SynchronizeFolder having created the local folder.
        ''' </summary>
        Private Sub SynchronizeFiles(dir As IODirectoryInfo, SubFolderName As String)
            Dim RetryCount As Integer = 0
            Dim f As IOFileInfo
            Dim ff As System.IO.FileInfo
            Dim FileName As String
            Dim localFolder As String

            Try
                For RetryCount = 0 To MaxRetries - 1
                    Try
                        Dim arrToDelete As New ArrayList
                        'First delete all files from the local folder. 
                        If SubFolderName = "" Then
                            localFolder = _to
                        Else
                            localFolder = _to & SubFolderName
                        End If
                        Dim localDir = New System.IO.DirectoryInfo(localFolder)

                        'Add all files in the localdir to arrToDelete and remove those that exists on the server
                        For Each ff In localDir.GetFiles
                            arrToDelete.Add(ff.FullName)
                        Next
                        For Each f In dir.GetFiles
                            If SubFolderName = "" Then
                                FileName = _to & f.Name
                            Else
                                ' SubFolderName has no trailing backslash, so one is added here;
                                ' the root case needs none because _to ends in one.
                                FileName = _to & SubFolderName & "\" & f.Name
                            End If
                            ' Names are brought to the form of FileInfo.FullName so
                            ' Contains can match them. A file stays only if its server name
                            ' produces the exact same string.
                            FileName = System.IO.Path.GetFullPath(FileName)
                            If arrToDelete.Contains(FileName) Then
                                arrToDelete.Remove(FileName)
                            End If
                        Next

                        'We now have a list of files that does not exist on the server and should be deleted
                        If arrToDelete.Count > 0 Then
                            For x As Integer = 0 To arrToDelete.Count - 1
                                Try
                                    ' A failed deletion is ignored so the remaining ones still
                                    ' run.
                                    If System.IO.File.Exists(arrToDelete(x)) Then
                                        FileDelete(arrToDelete(x))
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If

                        ' Second pass over the server files, this time for downloads.
                        For Each f In dir.GetFiles
                            If SubFolderName = "" Then
                                FileName = _to & f.Name
                            Else
                                FileName = _to & SubFolderName & "\" & f.Name
                            End If
                            ' Names that would resolve outside the local root are never written.
                            If Not IsInsideLocalFolder(FileName) Then
                                myLogging.LogEvent("Skipping file " & f.Name & ": it lies outside " & _to, EventLogEntryType.Information)
                                Continue For
                            End If
                            ' Compared in upper case, so every spelling of Thumbs.db is skipped.
                            If f.Name.ToUpper = "THUMBS.DB" Then
                                'We do not need any thumbs.db in playback cache
                            Else
                                If System.IO.File.Exists(FileName) = False Then
                                    Try
                                        ' Failures are logged inside SynchronizeFile; the
                                        ' remaining files still run.
                                        SynchronizeFile(f, FileName)
                                    Catch ex As Exception

                                    End Try
                                Else
                                    'Check to see if the last write time of the server file is different from the client file last write time
                                    Dim ClientFileWriteTime As DateTime = System.IO.File.GetLastWriteTimeUtc(FileName)

                                    ' Copies only on a real change. A different calendar day
                                    ' always copies. On the same day the times must differ by more
                                    ' than one second: 10:00:00.4 against 10:00:01.2 is 0.8 s and
                                    ' keeps the local file, while 23:59:59.8 against 00:00:00.1
                                    ' the next day differs in the day and is copied though only
                                    ' 0.3 s apart.
                                    If f.LastWriteTimeUTC <> ClientFileWriteTime Then
                                        If f.LastWriteTimeUTC.Year <> ClientFileWriteTime.Year Or f.LastWriteTimeUTC.Month <> ClientFileWriteTime.Month Or f.LastWriteTimeUTC.Day <> ClientFileWriteTime.Day Then
                                            'File on server is not the same as the client. Copy it to the client
                                            Try
                                                SynchronizeFile(f, FileName)
                                            Catch ex As Exception

                                            End Try
                                        Else
                                            'Check if the difference is more than 1 second
                                            If Math.Abs(f.LastWriteTimeUTC.Subtract(ClientFileWriteTime).TotalSeconds) > 1 Then
                                                'Filedate differnce is more than 1 second. Copy the file from server to client
                                                Try
                                                    SynchronizeFile(f, FileName)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' A full pass ends the retries; a failure while listing or deleting
                        ' repeats both passes.
                        Exit For
                    Catch ex As Exception
                        If RetryCount = MaxRetries - 1 Then Throw New Exception(ex.Message)
                        System.Threading.Thread.Sleep(RetrySleep)
                    End Try
                Next
            Catch ex As Exception
                myLogging.LogEvent("Synchronization of files in folder " & _to & SubFolderName & " failed: " & ex.Message, EventLogEntryType.Information)
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Downloads one server file to ClientFileName in 32,768-byte blocks, replacing any local
        ''' copy. It then stamps the local file with the server's UTC times, so SynchronizeFiles
        ''' sees it as unchanged on the next run.
        ''' </summary>
        Private Sub SynchronizeFile(f As IOFileInfo, ClientFileName As String)
            Dim RetryCount As Integer = 0
            Dim Position As Integer = 0
            Dim FilePos As Long = 0
            Dim FileSeqSize As Integer = 32768
            Dim FileBuffer() As Byte
            Dim fs As System.IO.FileStream
            Dim ServerCreationTime As DateTime = f.CreationTimeUTC
            Dim ServerLastAccessTime As DateTime = f.LastAccessTimeUTC
            Dim ServerLastWriteTime As DateTime = f.LastWriteTimeUTC
            Dim ServerFileAttribute As IO.FileAttributes = f.Attributes
            Dim startLogged As Boolean = False

            Try
                For RetryCount = 0 To MaxRetries - 1
                    Try
                        ' After Abort, each attempt raises FolderSyncEnd from the worker thread
                        ' and then goes on with the file.
                        If _aborted = True Then RaiseEvent FolderSyncEnd()
                        If startLogged = False Then
                            myLogging.LogEvent("Synchronizing file " & f.FullName, EventLogEntryType.Information)
                            startLogged = True
                        End If

                        'Delete the local file if it already exists
                        If System.IO.File.Exists(ClientFileName) Then
                            myLogging.LogDebug("Deleting file (c11): " & ClientFileName)
                            System.IO.File.Delete(ClientFileName)
                        End If

                        ' Each attempt fetches the file from its first block.
                        FilePos = 0
                        fs = New System.IO.FileStream(ClientFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                        Do
                            ' Offsets below 2,000,000,000 fit an Integer and are sent as a byte
                            ' offset. Larger ones are sent as the negative block number:
                            ' 2,000,027,648 bytes is 61,036 blocks of 32,768, sent as -61036.
                            ' FilePos only grows in whole blocks, so the division is exact.
                            If FilePos < 2000000000 Then   'FilePos < 2 GB
                                Position = CInt(FilePos)
                            Else
                                Position = CInt(-(FilePos / FileSeqSize))
                            End If
                            FileBuffer = ShareServer.GetFile(myServer._clientid, f.FullName, Position, FileSeqSize)
                            If FileBuffer.Length = 0 Then
                                fs.Write(FileBuffer, 0, 0)
                            Else
                                fs.Write(FileBuffer, 0, FileBuffer.Length)
                                ' The position moves by a full block whatever length came back, so
                                ' the loop ends only when GetFile returns an empty array.
                                FilePos = FilePos + FileSeqSize
                            End If
                        Loop Until FileBuffer.Length = 0
                        fs.Close()
                        Dim myFile As New System.IO.FileInfo(ClientFileName)
                        ' An empty download leaves no local file, so a zero-length server file is
                        ' missing locally and is fetched again on each run.
                        If myFile.Length = 0 Then
                            myLogging.LogEvent("Deleting file: " & ClientFileName & ". File size is 0.", EventLogEntryType.Information)
                            myLogging.LogDebug("Deleting file (c12): " & ClientFileName)
                            System.IO.File.Delete(ClientFileName)
                        End If

                        If System.IO.File.Exists(ClientFileName) Then
                            ' Copying the server times lets the write-time check in
                            ' SynchronizeFiles match on the next run.
                            System.IO.File.SetCreationTimeUtc(ClientFileName, ServerCreationTime)
                            System.IO.File.SetLastAccessTimeUtc(ClientFileName, ServerLastAccessTime)
                            System.IO.File.SetLastWriteTimeUtc(ClientFileName, ServerLastWriteTime)
                        End If
                        Exit For
                    Catch ex As Exception
                        ' Closes the partial file so the next attempt can delete and recreate it.
                        If fs IsNot Nothing Then fs.Close()
                        If RetryCount = MaxRetries - 1 Then Throw New Exception(ex.Message)
                        System.Threading.Thread.Sleep(RetrySleep)
                    End Try
                Next
            Catch ex As Exception
                myLogging.LogEvent("Synchronization of file " & _to & ClientFileName & " failed: " & ex.Message, EventLogEntryType.Information)
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Tells whether PathName, once resolved, lies strictly below the local root.
        ''' </summary>
        Private Function IsInsideLocalFolder(PathName As String) As Boolean
            Try
                Dim root As String = System.IO.Path.GetFullPath(_to)
                If root.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then root = root & System.IO.Path.DirectorySeparatorChar
                ' GetFullPath resolves '..' first: with _to 'D:\Media\' the name
                ' 'D:\Media\..\Other\a.mp4' becomes 'D:\Other\a.mp4' and counts as outside.
                Dim full As String = System.IO.Path.GetFullPath(PathName)
                ' The root gets a trailing separator so that "D:\Media2\x" is not taken as inside
                ' "D:\Media". The path must also be longer than the root, so the root itself
                ' does not count as inside. Paths that cannot be resolved count as outside.
                Return full.Length > root.Length AndAlso full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Deletes a folder with everything in it, retried like the other file-system steps.
        ''' </summary>
        Private Sub DirectoryDelete(DirectoryName As String)
            Dim RetryCount As Integer = 0

            Try
                For RetryCount = 0 To MaxRetries - 1
                    Try
                        myLogging.LogDebug("Deleting folder (c13): " & DirectoryName)
                        System.IO.Directory.Delete(DirectoryName, True)
                        Exit For
                    Catch ex As Exception
                        If RetryCount = MaxRetries - 1 Then Throw New Exception(ex.Message)
                        System.Threading.Thread.Sleep(RetrySleep)
                    End Try
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
        Private Sub FileDelete(FileName As String)
            Dim RetryCount As Integer = 0

            Try
                For RetryCount = 0 To MaxRetries - 1
                    Try
                        ' The 'deleted' line is logged before each attempt, so it also appears for
                        ' attempts that then fail.
                        myLogging.LogEvent("File " & FileName & " deleted.", EventLogEntryType.Information)
                        myLogging.LogDebug("Deleting file (c14): " & FileName)
                        System.IO.File.Delete(FileName)
                        Exit For
                    Catch ex As Exception
                        If RetryCount = MaxRetries - 1 Then Throw New Exception(ex.Message)
                        System.Threading.Thread.Sleep(RetrySleep)
                    End Try
                Next
            Catch ex As Exception
                myLogging.LogEvent("Deletion of file " & FileName & " failed: " & ex.Message, EventLogEntryType.Information)
                Throw New Exception(ex.Message)
            End Try
        End Sub
    End Class
End Class
