' Writes the program's diagnostic log to daily files under the user's application-data folder,
' sends warnings and errors to the Windows event log and the connected server, stores key/value
' settings in an appSettings XML file, and measures how long items play. LogEvent hands each
' message to its own background thread, which calls WriteToEventLog, LogDebug and the server in
' turn. LogDebug writes to the file one entry at a time, adds a header block once a day and
' deletes old files. Usage data lives in UsageInfo, one slot per assignment type, and every access
' locks that array. UsageStart and UsageStop open and close intervals, a one-minute timer started
' in the constructor cuts long open intervals into chunks, and each closed interval goes to the
' server on its own thread.
Option Explicit On

Imports System.Xml
Imports System.IO


Public Class clsLogging

    Public ConfigFileName As String
    ''' <summary>
    ''' Prefix of each daily log file name; the purge also uses it, compared in lowercase, to decide
    ''' which files in the log folder it may delete.
    ''' </summary>
    Private Const LogfileName As String = "Logfile "
    'Usage logging:

    Private WithEvents _tmrUsage As System.Timers.Timer
    ''' <summary>
    ''' Age in days beyond which LogDebug deletes daily log files.
    ''' </summary>
    Private _logdeletethreshold As Integer = 15
    ''' <summary>
    ''' Indexed by the assignment type cast to Integer, so indices 0 to 5 exist; slots are created
    ''' on first use, and the array itself is the lock object shared by UsageStart, UsageStop and
    ''' the timer handler.
    ''' </summary>
    Friend UsageInfo(5) As cUsageInfo
    ''' <summary>
    ''' Longest time an open usage interval runs before the timer closes it and starts a new one.
    ''' </summary>
    Private Const UsageChunkMinutes As Double = 15


    ''' <summary>
    ''' Writes a skeleton with an empty appSettings element only when the file does not exist, so an
    ''' existing file is never overwritten; closing the writer leaves a complete file before the
    ''' caller loads it.
    ''' </summary>
    Private Sub CreateConfigFile(ConfigurationFile As String)
        If File.Exists(ConfigurationFile) = False Then
            If Not myLogging Is Nothing Then myLogging.LogDebug("CreateConfigFile: " & ConfigurationFile)
            Dim strmwriter As StreamWriter
            strmwriter = New StreamWriter(File.Open(ConfigurationFile, FileMode.Create))
            strmwriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>")
            strmwriter.WriteLine("<configuration>")
            strmwriter.WriteLine("  <appSettings>")
            strmwriter.WriteLine("    <!--   User application and configured property settings go here.-->")
            strmwriter.WriteLine("    <!--   Example: <add key=" & Chr(34) & "settingName" & Chr(34) & " value=" & Chr(34) & "settingValue" & Chr(34) & "/> -->")
            strmwriter.WriteLine("  </appSettings>")
            strmwriter.WriteLine("</configuration>")
            strmwriter.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the value attribute of the add element whose key attribute equals key, or Nothing
    ''' when no such element exists; a missing file is created first, so the first read returns
    ''' Nothing instead of failing.
    ''' </summary>
    Public Function GetConfigFileSetting(ConfigurationFile As String, key As String) As String

        Dim doc As New XmlDocument
        If File.Exists(ConfigurationFile) = False Then CreateConfigFile(ConfigurationFile)

        ' Loading is retried because another thread or process may hold the file. Each attempt,
        ' the first included, waits 101 to 200 ms: Rnd gives 0 to just under 1, so Int(100*Rnd) is
        ' 0 to 99. The 100th failure is rethrown, so in the worst case the call blocks roughly 10
        ' to 20 seconds.
        For i As Integer = 1 To 100
            Try
                System.Threading.Thread.Sleep(100 + Int(100 * Rnd()) + 1)
                doc.Load(ConfigurationFile)
            Catch ex As Exception
                If i = 100 Then
                    Throw ex
                End If
                Continue For
            End Try
            ' Reached only after a successful load.
            Exit For
        Next i

        ' Only the first matching element is read, so with duplicate keys the earliest one wins.
        Dim kvp As XmlNode = doc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=" & Chr(34) & key & Chr(34) & "]")
        If Not kvp Is Nothing Then
            Return kvp.Attributes.GetNamedItem("value").Value
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Changes the value of an existing key, or appends a new add element and creates appSettings
    ''' under the root when it is absent, then writes the whole document back.
    ''' </summary>
    Public Sub SaveConfigFileSetting(ConfigurationFile As String, key As String, value As String)
        If Not myLogging Is Nothing Then myLogging.LogDebug("SaveConfigFileSetting: " & ConfigurationFile & " " & key & " " & value)


        Dim doc As New XmlDocument
        If File.Exists(ConfigurationFile) = False Then CreateConfigFile(ConfigurationFile)


        ' Same randomized load retry as GetConfigFileSetting, rethrowing on the 100th failure.
        For i As Integer = 1 To 100
            Try
                System.Threading.Thread.Sleep(100 + Int(100 * Rnd()) + 1)
                If Not myLogging Is Nothing Then myLogging.LogDebug("Load config file (save) ")
                doc.Load(ConfigurationFile)
            Catch ex As Exception
                If i = 100 Then
                    Throw ex
                End If
                Continue For
            End Try
            Exit For
        Next i

        ' With duplicate keys only the first element is changed.
        Dim kvp As XmlElement = CType(doc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=" & Chr(34) & key & Chr(34) & "]"), XmlElement)
        If Not kvp Is Nothing Then
            kvp.Attributes.GetNamedItem("value").Value = value
        Else
            kvp = doc.CreateElement("add")
            kvp.SetAttribute("key", key)
            kvp.SetAttribute("value", value)
            Dim appSettings As Xml.XmlNode = doc.DocumentElement.SelectSingleNode("/configuration/appSettings")
            If Not appSettings Is Nothing Then
                appSettings.AppendChild(kvp)
            Else
                ' If the root element is not configuration, SelectSingleNode yields Nothing and
                ' AppendChild raises; the error surfaces as "Could not set value" with the
                ' original exception inside.
                Try
                    appSettings = doc.DocumentElement.SelectSingleNode("/configuration")
                    appSettings.AppendChild(doc.CreateElement("appSettings"))
                    appSettings = doc.DocumentElement.SelectSingleNode("/configuration/appSettings")
                    appSettings.AppendChild(kvp)

                Catch ex As Exception
                    Throw New Exception("Could not set value", ex)
                End Try
            End If
        End If

        ' The save is tried up to ten times, 100 ms apart; after the tenth failure the loop ends
        ' and the method returns without raising.
        For i As Integer = 1 To 10
            Try
                If Not myLogging Is Nothing Then myLogging.LogDebug("Saving config: " & ConfigurationFile)
                doc.Save(ConfigurationFile)
            Catch e As Exception
                Threading.Thread.Sleep(100)
                Continue For
            End Try
            Exit For
        Next i
    End Sub

    ''' <summary>
    ''' DebuggerNonUserCode keeps the debugger from stepping into this method.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Function WriteToEventLog(ByVal Entry As String, _
        ByVal AppName As String, _
        ByVal EventType As EventLogEntryType, _
        ByVal LogName As String) As Boolean


        ' ACCEPTS: A string to be written to the event log
        '
        ' RETURNS: True if successful, false if not
        '
        ' NOTES:   EventTypes is one of the following:
        '               Error
        '               FailureAudit
        '               Information
        '               SuccessAudit
        '               Warning
        '           If the AppName or LogName don't exist
        '           they will be created.

        Dim objEventLog As New EventLog()

        ' Register the App as an Event Source
        ' if it hasn't already been done.
        Static SourceChecked As Boolean = False

        Try
            If Not SourceChecked Then

                ' Set before the check, so this instance never repeats the source registration,
                ' even if it failed; later calls still try the write and return False if it fails.
                SourceChecked = True

                If Not EventLog.SourceExists(AppName) Then

                    ' This is wrapped in a TRY...CATCH block in case you don't have
                    ' the required rights to do this. If that is the case the
                    ' function returns False.
                    EventLog.CreateEventSource(AppName, LogName)
                    ' Assign the App as the Event Source
                    objEventLog.Source = AppName
                    ' Overwrite entries older than 7 days as needed
                    ' Note that this setting applies to the LOG, not the source
                    objEventLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 7)

                End If

            End If

            ' Register this APP as the Event Source
            objEventLog.Source = AppName


            ' Write the Log Entry
            objEventLog.WriteEntry(Entry, EventType)

            ' Return to calling environment
            Return True

        Catch ex As Exception

            ' Return a failed status to the calling program
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Per-user folder under ApplicationData built from ccProgramCompany and ccProgramName, with a
    ''' trailing backslash so a file name can be appended directly.
    ''' </summary>
    Public Function LogFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ccProgramCompany & "\" & ccProgramName & "\"
    End Function


    ''' <summary>
    ''' The name depends on the current date, so entries move to a new file at local midnight. Month
    ''' and day are zero-padded (month 3 becomes 03), so a plain string comparison of names follows
    ''' date order, which the purge in LogDebug relies on.
    ''' </summary>
    Public Function LogFile() As String
        Dim Folder As String = LogFolder()
        Dim BaseName As String = LogfileName & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00")
        Dim Ext As String = ".log"
        Return Folder & BaseName & Ext

    End Function

    ''' <summary>
    ''' Variant of LogDebug that also echoes to the console, uses a fixed 15-day purge, writes no
    ''' header and takes no lock; every error is swallowed.
    ''' </summary>
    Public Sub LogDebugold(ByRef LogMsg As String)

        'Zend naar console
        Try
            Console.WriteLine(Now & vbTab & LogMsg)
        Catch

        End Try

        'Try to log to file
        Try

            Static CurrentFileName As String = ""

            Dim LogToFile As String = LogFile()
            Dim FreeFileForLogFile As Integer

            Static NextCheckLogFiles As Date = Now

            ' CurrentFileName holds the folder, not a file; it is filled, and the folder created,
            ' only on the first call for each instance.
            If Len(CurrentFileName) = 0 Then
                CurrentFileName = LogFolder()
                If Not Directory.Exists(CurrentFileName) Then Directory.CreateDirectory(CurrentFileName)
            End If

            FreeFileForLogFile = FreeFile()
            FileOpen(FreeFileForLogFile, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            PrintLine(FreeFileForLogFile, Now & vbTab & LogMsg)
            FileClose(FreeFileForLogFile)

            ' Runs on an early call and then at most once a day; files whose lowercase base name
            ' sorts below the prefix plus the date 15 days back are deleted.
            If NextCheckLogFiles < Now Then
                NextCheckLogFiles = Now.AddDays(1)

                Dim LogFileLimit As Date = Now.AddDays(-15)
                Dim LimitFileName As String = LogfileName & LogFileLimit.Year & Format(LogFileLimit.Month, "00") & Format(LogFileLimit.Day, "00")
                LimitFileName = LimitFileName.ToLower

                For Each n As Object In Directory.GetFiles(CurrentFileName)
                    Dim strippedfilename As String = Path.GetFileNameWithoutExtension(n.ToString.ToLower)
                    Console.WriteLine(strippedfilename)

                    If strippedfilename.StartsWith(LogfileName.ToLower) Then
                        myLogging.LogDebug("Deleting file (c6): " & n)
                        If strippedfilename < LimitFileName Then
                            File.Delete(CStr(n))
                        End If
                    End If
                Next n
            End If

        Catch

        End Try
    End Sub

    ' One entry at a time: LogEvent writes each entry from a thread of its own, and entries that
    ' opened the file at once took the same file number, so all but one were lost.
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Sub LogDebug(ByRef LogMsg As String)

        ' Registry flags are read once per instance; a NoLogFiles value of 1 under any of the
        ' three keys turns file logging off for the life of the instance.
        Static RegistryRead As Boolean = False
        Static NoLogFiles As Boolean = False

        Try
            If RegistryRead = False Then

                ' GetValue returns the default 0 when the value is absent and Nothing when the key
                ' is absent; neither equals 1.
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\ValneRio", "NoLogFiles", "0") = "1" Then
                    NoLogFiles = True
                End If
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\ValneRio", "NoLogFiles", "0") = "1" Then
                    NoLogFiles = True
                End If
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\ValneRio\" & My.Application.Info.ProductName, "NoLogFiles", "0") = "1" Then
                    NoLogFiles = True
                End If
                RegistryRead = True
            End If

            If NoLogFiles = False Then

                Dim FolderUser As String = LogFolder()

                ' Initialized to the time of the first call, so the purge runs on an early call
                ' and then at most once a day.
                Static NextCheckLogFiles As Date = Now

                If Not IO.Directory.Exists(FolderUser) Then IO.Directory.CreateDirectory(FolderUser)

                Dim FreeFileForLogFile As Integer

                ' HeaderDate starts on a day that is never today, so the first entry written by
                ' each instance gets a header, and so does the first entry after the date changes.
                Static NeedHeader As Boolean = True
                Static HeaderDate As Date = New Date(2000, 1, 1)

                FreeFileForLogFile = FreeFile()
                ' Shared access lets other processes append to the same daily file.
                FileOpen(FreeFileForLogFile, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)

                If HeaderDate <> Date.Today Then
                    NeedHeader = True
                    HeaderDate = Date.Today
                End If

                If NeedHeader = True Then
                    Dim culture As New System.Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)
                    Dim zone As System.TimeZone = TimeZone.CurrentTimeZone
                    PrintLine(FreeFileForLogFile, "")
                    PrintLine(FreeFileForLogFile, "+-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
                    PrintLine(FreeFileForLogFile, "|   ")
                    PrintLine(FreeFileForLogFile, "|   Current time:              " & Now.ToString & " (" & culture.DateTimeFormat.ShortDatePattern.ToString & " " & zone.StandardName & " " & zone.DaylightName.ToString & ") ")
                    PrintLine(FreeFileForLogFile, "|   Current time (UTC):        " & DateTime.UtcNow.ToString)
                    PrintLine(FreeFileForLogFile, "|   Computer name:             " & My.Computer.Name)
                    PrintLine(FreeFileForLogFile, "|   Operating system:          " & My.Computer.Info.OSFullName)
                    PrintLine(FreeFileForLogFile, "|   Total physical memory:     " & Format(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024, "0.00") & " MB")
                    PrintLine(FreeFileForLogFile, "|   Available physical memory: " & Format(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024, "0.00") & " MB")
                    PrintLine(FreeFileForLogFile, "|   Culture:                   " & culture.Name)
                    PrintLine(FreeFileForLogFile, "|   Company name:              " & My.Application.Info.CompanyName)
                    PrintLine(FreeFileForLogFile, "|   Product name:              " & My.Application.Info.ProductName)
                    PrintLine(FreeFileForLogFile, "|   Version:                   " & My.Application.Info.Version.ToString)
                    PrintLine(FreeFileForLogFile, "|   Logfile name:              " & LogFile())
                    PrintLine(FreeFileForLogFile, "|   ")
                    PrintLine(FreeFileForLogFile, "+-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
                    PrintLine(FreeFileForLogFile, "")
                End If

                PrintLine(FreeFileForLogFile, Now & vbTab & LogMsg)

                FileClose(FreeFileForLogFile)

                ' Deletes files whose lowercase base name starts with the prefix and sorts below
                ' the limit name. With the 15-day threshold, a file from 16 days back sorts lower
                ' and is removed, while the file from exactly 15 days back is kept.
                If NextCheckLogFiles < Now Then
                    NextCheckLogFiles = Now.AddDays(1)

                    Dim LogFileLimit As Date = Now.AddDays(-_logdeletethreshold)
                    Dim LimitFileName As String = LogfileName & LogFileLimit.Year & Format(LogFileLimit.Month, "00") & Format(LogFileLimit.Day, "00")
                    LimitFileName = LimitFileName.ToLower

                    For Each n As Object In Directory.GetFiles(FolderUser)
                        Dim strippedfilename As String = Path.GetFileNameWithoutExtension(n.ToString.ToLower)

                        If strippedfilename.StartsWith(LogfileName.ToLower) Then
                            If strippedfilename < LimitFileName Then
                                File.Delete(CStr(n))
                            End If
                        End If
                    Next n

                End If

                ' Cleared only after the entry is written, so if the write fails the header is
                ' tried again on the next call.
                If NeedHeader = True Then
                    NeedHeader = False
                End If
            End If

        Catch ex As Exception
            ' A failure is reported to the Windows event log with the product name as source; if
            ' that also fails it is ignored, so LogDebug never raises.
            Try
                EventLog.WriteEntry(My.Application.Info.ProductName, "Failed to write to file " & LogFile() & ". Error returned = " & ex.Message, EventLogEntryType.Error)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once and handles the message on a new background thread. Entries from several
    ''' calls may therefore reach the file and the server in a different order, and pending ones
    ''' stop when the process exits.
    ''' </summary>
    Public Sub LogEvent(ByVal Msg As String, ByVal EventType As EventLogEntryType)
        Dim t As New LogEventThread
        t.Parent = Me
        t.Msg = Msg
        t.EventType = EventType
        Dim LoggingThread As New System.Threading.Thread(AddressOf t.Start)
        LoggingThread.IsBackground = True
        LoggingThread.Priority = Threading.ThreadPriority.Normal
        LoggingThread.Start()
    End Sub

    ''' <summary>
    ''' Carries one message to the event log, the file and the server; each step has its own Try, so
    ''' a failure in one step does not stop the next.
    ''' </summary>
    Private Class LogEventThread
        Public Parent As clsLogging
        Public Msg As String
        Public EventType As EventLogEntryType

        Public Sub New()

        End Sub

        Public Sub Start()

            Try
                ' Information entries skip the Windows event log and go only to the file and the
                ' server.
                If Not EventType = EventLogEntryType.Information Then Parent.WriteToEventLog(Msg, ccProgramName, EventType, ccEventLogName)
            Catch ex As Exception

            End Try

            Try
                Parent.LogDebug(Msg)
            Catch ex As Exception

            End Try

            Try
                ' The server gets the message only while connected; otherwise it is neither sent
                ' nor queued.
                If Not myServer Is Nothing Then
                    If myServer.Connected Then
                        myServer.LogPlayerMessage(EventType, Msg)
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One usage interval. #1/1/2000# in Start or Stop marks that value as unset, and an interval
    ''' is open when Start is set and Stop is not. A fresh instance holds Date.MinValue in both, so
    ''' it does not count as open.
    ''' </summary>
    Friend Class cUsageInfo
        Friend Playlist As String
        Friend Item As String
        Friend Start As Date
        Friend [Stop] As Date

        Public Sub New()

        End Sub

    End Class

#Region "Usage Logging"
    ''' <summary>
    ''' Closes any open interval of this type and reports it, using the same UTC stamp that starts
    ''' the new one, so consecutive intervals meet with no gap or overlap.
    ''' </summary>
    Public Sub UsageStart(ByVal Playlist As String, ByVal Type As Server.AssignmentType, ByVal Item As String)
        'End the previous one, if exists
        Dim stamp As Date = Date.UtcNow()

        ' The usage timer reads and restarts the same slots on its own thread.
        SyncLock UsageInfo
            ' Slots are created on first use.
            If UsageInfo(CInt(Type)) Is Nothing Then UsageInfo(CInt(Type)) = New cUsageInfo

            With UsageInfo(CInt(Type))
                If .Start <> #1/1/2000# And .Stop = #1/1/2000# Then
                    .Stop = stamp
                    SignalUsage(.Playlist, Type, .Item, .Start, .Stop)
                End If
                .Playlist = Playlist
                .Item = Item
                .Start = stamp
                ' Reset the stop date
                .Stop = #1/1/2000#
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes and reports an open interval, then resets the slot to the unset date; a slot with no
    ''' open interval is reset without a report, and a slot that was never created is left alone.
    ''' </summary>
    Public Sub UsageStop(ByVal Type As Server.AssignmentType)
        SyncLock UsageInfo
            If UsageInfo(CInt(Type)) IsNot Nothing Then
                With UsageInfo(CInt(Type))
                    If .Start <> #1/1/2000# And .Stop = #1/1/2000# Then
                        .Stop = Date.UtcNow
                        SignalUsage(.Playlist, Type, .Item, .Start, .Stop)
                    End If
                    .Playlist = ""
                    .Item = ""
                    .Start = #1/1/2000#
                    ' Reset the stop date
                    .Stop = #1/1/2000#
                End With
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called while the UsageInfo lock is held. The interval is copied into a new worker object and
    ''' sent on a lowest-priority background thread, so the lock is not held during the server call.
    ''' Nothing is sent unless the player's LogUsage flag is True.
    ''' </summary>
    Private Sub SignalUsage(ByVal Playlist As String, ByVal Type As Server.AssignmentType, ByVal Item As String, ByVal Start As Date, ByVal [Stop] As Date)
        If myPlayer IsNot Nothing AndAlso myPlayer.Player IsNot Nothing AndAlso myPlayer.Player.LogUsage = True Then
            Dim UsageLoggingThread As SignalUsageThread = New SignalUsageThread
            UsageLoggingThread.Playlist = Playlist
            UsageLoggingThread.Type = Type
            UsageLoggingThread.Item = Item
            UsageLoggingThread.Start = Start
            UsageLoggingThread.Stop = [Stop]
            Dim LoggingThread As New System.Threading.Thread(AddressOf UsageLoggingThread.Run)
            LoggingThread.IsBackground = True
            LoggingThread.Priority = Threading.ThreadPriority.Lowest
            LoggingThread.Start()
        End If
    End Sub

    Private Class SignalUsageThread
        ''' <summary>
        ''' Read when the worker is created, on the thread that signals usage, not when Run
        ''' executes.
        ''' </summary>
        Public player As Object = myPlayer.PlayerName
        Public Playlist As String
        Public Type As Server.AssignmentType
        Public Item As String
        Public Start As Date
        Public [Stop] As Date

        Public Sub Run()
            Try
                If myServer IsNot Nothing AndAlso myServer.Connected Then
                    ' Usage is sent only while connected; an interval closed while disconnected,
                    ' or whose call fails, is dropped.
                    _server.UsageLog(myServer._clientid, CStr(player), Playlist, CType(Type, Integer), Item, Start, [Stop])
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Every minute, an open interval older than UsageChunkMinutes is cut by calling UsageStart
    ''' with its own playlist and item, which reports it and opens the next chunk. Example: an
    ''' interval started at minute 0 is still open at the tick near minute 16, so 0 to 16 is
    ''' reported and a new chunk starts at 16. Chunks therefore run a little over 15 minutes, up to
    ''' about one timer period longer.
    ''' </summary>
    Private Sub _tmrUsage_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrUsage.Elapsed
        Try
            Dim slot As Integer
            For slot = 1 To 5
                ' The lock is taken once per slot; UsageStart takes it again on the same thread,
                ' which Monitor allows because it is reentrant.
                SyncLock UsageInfo
                    ' Only open intervals with a non-empty playlist and item qualify; slots
                    ' cleared by UsageStop also have an unset Stop, but their empty strings
                    ' exclude them.
                    If UsageInfo(slot) IsNot Nothing AndAlso (UsageInfo(slot).Playlist <> "" And UsageInfo(slot).Item <> "") AndAlso UsageInfo(slot).Stop = #1/1/2000# Then
                        Dim lastFlush As Date = UsageInfo(slot).Start
                        lastFlush = lastFlush.AddMinutes(UsageChunkMinutes)
                        If lastFlush < Date.UtcNow Then
                            ' The slot number is cast back to the assignment type, the same
                            ' mapping UsageStart uses to index the array.
                            UsageStart(UsageInfo(slot).Playlist, CType(slot, Server.AssignmentType), UsageInfo(slot).Item)
                        End If
                    End If
                End SyncLock
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Starts the one-minute usage timer as soon as the instance exists; System.Timers.Timer raises
    ''' Elapsed on a thread-pool thread, which is why the usage slots are locked.
    ''' </summary>
    Public Sub New()
        ' New setup usage logging
        _tmrUsage = New System.Timers.Timer
        _tmrUsage.AutoReset = True
        _tmrUsage.Interval = 60000
        _tmrUsage.Enabled = True
        _tmrUsage.Start()
    End Sub

End Class
