' Reads and writes key/value settings in an appSettings-style XML file, writes entries to the
' Windows event log, and appends timestamped lines to a daily log file. Both config routines
' create a skeleton file when it is missing. They then load it with up to 100 retries separated by
' random pauses, so a file briefly held by another writer does not fail the call at once. LogDebug
' writes each message to the console and to the day's log file, and at most once a day it deletes
' log files older than fifteen days.
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Imports System.Xml

Module modLogging

#Region "Declares"

    ''' <summary>
    ''' Common prefix of every daily log file name; LogDebug also uses its lowercase form to decide
    ''' which files in the folder are log files that cleanup may delete.
    ''' </summary>
    Private Const LogfileName As String = "Logfile "

    Public ConfigFileName As String

#End Region

#Region "Konfig"

    Private Sub CreateConfigFile(ByVal ConfigurationFile As String)

        ' An existing file is never overwritten; both config routines already check for existence
        ' before calling this.
        If Not File.Exists(ConfigurationFile) Then
            Dim writer As New StreamWriter(File.Open(ConfigurationFile, FileMode.Create))
            writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            writer.WriteLine("<configuration>")
            writer.WriteLine("  <appSettings>")
            writer.WriteLine("    <!--   User application and configured property settings go here.-->")
            writer.WriteLine("    <!--   Example: <add key=""settingName"" value=""settingValue""/> -->")
            writer.WriteLine("  </appSettings>")
            writer.WriteLine("</configuration>")
            writer.Close()
        End If

    End Sub

    ''' <summary>
    ''' Read config value
    ''' </summary>
    ''' <param name="key">Which key</param>
    ''' <returns>String Setting Value</returns>
    ''' <remarks></remarks>
    Public Function GetConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String) As String
        Dim appXml As New XmlDocument

        ' A missing file is replaced by an empty appSettings skeleton, so a lookup against a new
        ' file returns Nothing instead of failing.
        If Not File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If

        '//Read config
        For i As Integer = 1 To 100
            Try
                ' Rnd() lies in [0,1), so Int(100 * Rnd()) is 0 to 99 and each pause lasts 101 to
                ' 200 ms. The pause also comes before the first attempt, so 100 failed loads take
                ' roughly 10 to 20 seconds before the last exception is rethrown.
                System.Threading.Thread.Sleep(CInt(100.0! + Int(100 * Rnd()) + 1))
                appXml.Load(ConfigurationFile)
            Catch ex As Exception
                ' Earlier failures are swallowed and retried; only the exception from the
                ' hundredth attempt reaches the caller.
                If i = 100 Then Throw (ex)
                Continue For
            End Try
            Exit For
        Next

        ' The key goes between double quotes in the XPath predicate, and only the first add
        ' element with that key is used.
        Dim appNode As XmlNode = appXml.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        If appNode IsNot Nothing Then
            Return appNode.Attributes.GetNamedItem("value").Value
        Else
            ' Nothing means the key is absent, which callers must tell apart from an empty value
            ' string.
            Return Nothing
        End If

    End Function

    ''' <summary> 
    ''' Save config value 
    ''' </summary> 
    ''' <param name="key">Which key</param> 
    ''' <param name="value">String Value</param> 
    ''' <remarks></remarks> 
    Public Sub SaveConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String, ByVal value As String)

        Dim appXml As New XmlDocument

        If Not File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If

        '//Read config
        For i As Integer = 1 To 100
            Try
                System.Threading.Thread.Sleep(CInt(100.0! + Int(100 * Rnd()) + 1))
                appXml.Load(ConfigurationFile)
            Catch ex As Exception
                If i = 100 Then Throw (ex)
                Continue For
            End Try
            Exit For
        Next

        Dim appNode As XmlElement
        ' SelectSingleNode returns an XmlNode; the assignment to XmlElement holds because an
        ' add[...] path can only match elements.
        appNode = appXml.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        If appNode IsNot Nothing Then
            ' An existing key is updated in place, so repeated saves of the same key do not create
            ' duplicates.
            appNode.Attributes.GetNamedItem("value").Value = value
        Else
            appNode = appXml.CreateElement("add")
            appNode.SetAttribute("key", key)
            appNode.SetAttribute("value", value)
            ' New keys go under the existing appSettings element; if there is none, the branch
            ' below first creates it under the configuration root.
            Dim xnapp As XmlNode = appXml.DocumentElement.SelectSingleNode("/configuration/appSettings")
            If xnapp IsNot Nothing Then
                xnapp.AppendChild(appNode)
            Else
                Try
                    xnapp = appXml.DocumentElement.SelectSingleNode("/configuration")
                    xnapp.AppendChild(appXml.CreateElement("appSettings"))
                    xnapp = appXml.DocumentElement.SelectSingleNode("/configuration/appSettings")
                    xnapp.AppendChild(appNode)
                Catch ex As Exception
                    ' If the appSettings element cannot be built, for example when the root is not
                    ' configuration and xnapp becomes Nothing, the failure is rethrown with the
                    ' original exception as its inner exception.
                    Throw New System.Exception("Could not set value", ex)
                End Try
            End If
        End If
        '//Speichern
        appXml.Save(ConfigurationFile)

    End Sub

#End Region

#Region "Eventlog"

    ''' <summary>
    ''' Schreibt einen Eintrag in das Eventlog
    ''' </summary>
    ''' <param name="Entry">Eintrag der geloggt werden soll</param>
    ''' <param name="AppName">Anwendung welche "die Vaterschaft" für den EventLog-Eintrag</param>
    ''' <param name="EventType">Informationstyp für das System-Event-Log</param>
    ''' <param name="LogName">Name des Eintrages</param>
    ''' <returns>True wenn erfolgreich geschrieben, sonst false</returns>
    ''' <remarks></remarks>
    Public Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, _
                        ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal LogName As String) As Boolean
        Dim eventLogWriter As New EventLog

        ' A Static local keeps its value across calls, so the source check runs only on the first
        ' call in the process; it is set before the check so that a failed check is not retried.
        Static EventLogChecked As Boolean = False

        Try
            If Not EventLogChecked Then
                EventLogChecked = True

                '//Neuen Eventlog anmelden:
                If Not EventLog.SourceExists(AppName) Then
                    ' A new source is registered, together with its log, only when the source does
                    ' not exist yet; later entries from that source go to LogName.
                    EventLog.CreateEventSource(AppName, LogName)
                    eventLogWriter.Source = AppName
                    ' Makes the log overwrite old entries once it reaches its size limit instead
                    ' of refusing new ones.
                    eventLogWriter.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 7)
                End If
            End If

            '//My Logfile schreiben:
            eventLogWriter.Source = AppName
            ' Any failure, including a registration error on the first call, is caught and
            ' reported as False rather than thrown.
            eventLogWriter.WriteEntry(Entry, EventType)

            Return True
        Catch ex As Exception
            Return False
        Finally
            ' A writer is created on every call and disposed here whether or not the write
            ' succeeded.
            eventLogWriter.Dispose()
        End Try
    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' Liefert das Log-Verzeichnis
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LogFolder() As String

        ' The value is used as it stands; LogFile appends the file name directly to it, so it must
        ' end with a path separator.
        Return ModServer._EnvironmentVariable_LogFolder

    End Function

    ''' <summary>
    ''' Lifert den Namen des Log-Files
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogFile() As String
        Dim FileName As String = LogFolder()
        ' Month and day are zero-padded to two digits, which gives a yyyyMMdd stamp (month 3
        ' becomes "03"), so each calendar day gets its own file.
        Dim DateName As String = LogfileName & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00")
        Dim Extension As String = ".log"
        Return FileName & DateName & Extension
    End Function

    ''' <summary>
    ''' Schreibt einen Eintrag ins Log 
    ''' </summary>
    ''' <param name="LogMsg">Eintrag</param>
    ''' <remarks></remarks>
    Public Sub LogDebug(ByRef LogMsg As String)

        Try
            Console.WriteLine(Now() & vbTab & LogMsg)
        Catch
        End Try

        Try
            ' Static locals persist across calls, so the folder is looked up and created only on
            ' the first call that finds FilePrefix empty.
            Static FilePrefix As String = ""

            Dim LogF As Integer

            ' Initialised to the time of the first call, so cleanup runs as soon as the clock has
            ' moved past that moment, and from then on at most once a day.
            Static dateLastDelete As Date = Now()

            If Len(FilePrefix) = 0 Then
                FilePrefix = LogFolder()
                If Directory.Exists(FilePrefix) = False Then
                    Directory.CreateDirectory(FilePrefix)
                End If
            End If

            ' FreeFile returns an unused file number; the same number is reused by every open and
            ' close below because each file is closed before the next open.
            LogF = FreeFile()
            ' Every message opens, appends to and closes the file with shared access, so the file
            ' never stays open between calls.
            FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            PrintLine(LogF, Now & vbTab & LogMsg)
            FileClose(LogF)

            Try
                ' Cleanup runs once the next allowed time has passed; it sits in its own Try, so a
                ' failure here is logged and does not undo the message already written.
                If dateLastDelete < Now() Then
                    FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                    PrintLine(LogF, Now & vbTab & "Clean up log files in folder " & Path.GetDirectoryName(LogFile()))
                    FileClose(LogF)

                    '//Dieser Code ist nur einmal pro Tag aktiv
                    dateLastDelete = Now().AddDays(1)

                    '//Alteste erlaubte Datei ermitteln:
                    Dim cutoffDate As Date = Now().AddDays(-15)
                    ' The cutoff name has the same lowercase "logfile yyyyMMdd" form as the names
                    ' read below. Because the stamp is fixed-width digits, a plain string
                    ' comparison orders the files by date.
                    Dim minLogFile As String = LogfileName & cutoffDate.Year & Format(cutoffDate.Month, "00") & Format(cutoffDate.Day, "00")
                    minLogFile = minLogFile.ToLower


                    FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                    PrintLine(LogF, Now & vbTab & "Removing older than " & minLogFile)
                    FileClose(LogF)

                    ' Lists the folder of the current log file, which is the configured log
                    ' folder.
                    Dim logFiles() As String = Directory.GetFiles(Path.GetDirectoryName(LogFile()))
                    For Each fullFileName As String In logFiles
                        'Format: Logfile 20180622.log
                        Dim fileName As String = Path.GetFileNameWithoutExtension(fullFileName.ToLower)
                        ' The prefix test uses the lowercased name, but EndsWith checks the
                        ' original full name, so only files with a lowercase .log extension
                        ' qualify.
                        If fileName.StartsWith(LogfileName.ToLower) And fullFileName.EndsWith(".log") = True Then

                            FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                            PrintLine(LogF, Now & vbTab & "File " & fullFileName & " seen. ")
                            FileClose(LogF)

                            ' Both strings share the prefix and an eight-digit stamp, so this
                            ' compares dates; files dated earlier than fifteen days ago are
                            ' deleted, and a file dated on the cutoff day is kept.
                            If fileName < minLogFile Then
                                FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                                PrintLine(LogF, Now & vbTab & "Deleting file " & fullFileName)
                                FileClose(LogF)
                                File.Delete(fullFileName)
                            End If
                        End If
                    Next fullFileName
                End If
            Catch ex As Exception
                '//Nach LogFile bestimmt jedoch im aktuellen Logfile
                FileOpen(LogF, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
                ' Cleanup errors go into the current day's log file; if that write also fails, the
                ' outer Catch reports it on the console.
                PrintLine(LogF, Now & vbTab & "Error in deleting log files: " & ex.Message)
                FileClose(LogF)
            End Try

        Catch ex As Exception
            ' Failures in creating the folder or writing the file only reach the console, so
            ' LogDebug never throws to its caller.
            Console.WriteLine("LogDebug error: " & ex.Message)
        End Try
    End Sub

#End Region

End Module
