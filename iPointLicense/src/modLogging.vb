' Provides logging and XML settings helpers. LogDebug writes timestamped lines to the console and
' to a daily file under the user's application data folder, and deletes files older than fifteen
' days. debugwrite appends to debug.log beside ConfigFileName, but only in builds that define
' debug as nonzero. GetConfigFileSetting and SaveConfigFileSetting read and write appSettings add
' elements in a configuration XML file, creating a skeleton file first and retrying the load up to
' 100 times. WriteToEventLog registers an event source and writes entries to the Windows event
' log.
Imports System.Text
Imports System.Xml
Imports System.Diagnostics
Imports System.IO

Module modLogging

    ''' <summary>
    ''' Prefix shared by LogFile names and the cleanup test in LogDebug; its trailing space is part
    ''' of every name.
    ''' </summary>
    Private Const LogfileName As String = "Logfile "
    ''' <summary>
    ''' Must be set before the first debugwrite call, which fixes its folder from this value.
    ''' </summary>
    Public ConfigFileName As String
    Public Sub debugwrite(ByRef LogMsg As String)
#If debug = 0 Then
        Exit Sub
#End If

        Static PathName As String = ""
        Static FileBaseName As String = "debug"
        Static FileExtension As String = ".log"

        ' Any error, such as an unwritable folder, is ignored and the message is dropped.
        On Error Resume Next
        Dim Num As Integer
        If Len(PathName) = 0 Then
            PathName = Path.GetDirectoryName(ConfigFileName) & "\"
        End If
        Num = FreeFile()
        FileOpen(Num, PathName & FileBaseName & FileExtension, OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
        PrintLine(Num, Now.ToString & vbTab & LogMsg)
        FileClose(Num)
    End Sub

#Region "EventLogging Debugging "

    ''' <summary>
    ''' Writes an empty appSettings skeleton; an existing file is left unchanged.
    ''' </summary>
    Private Sub CreateConfigFile(ByVal ConfigurationFile As String)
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

    Public Function GetConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String) As String
        Dim doc As New XmlDocument

        If Not File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If
        ' Each attempt first sleeps 101 to 200 ms, since Int(100 * Rnd()) gives 0 to 99. A file
        ' that never loads fails after 100 attempts, roughly 10 to 20 seconds, and the last error
        ' is rethrown.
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
            Exit For
        Next 'i

        ' The key is placed inside double quotes in the XPath. No matching add element returns
        ' Nothing, and a matching element must carry a value attribute.
        Dim nod As XmlNode = doc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        If Not nod Is Nothing Then
            Return nod.Attributes.GetNamedItem("value").Value
        Else
            Return Nothing
        End If
    End Function

    Public Sub SaveConfigFileSetting(ByVal ConfigurationFile As String, ByVal key As String, ByVal value As String)
        Dim doc As New XmlDocument

        If Not File.Exists(ConfigurationFile) Then
            CreateConfigFile(ConfigurationFile)
        End If
        ' Uses the same create-then-retry loading as GetConfigFileSetting.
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
            Exit For
        Next 'i

        Dim nod As XmlElement = doc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""" & key & """]")
        ' An existing add element gets its value replaced. Otherwise a new element is appended,
        ' and appSettings is first created under the root if the file lacks it.
        If Not nod Is Nothing Then
            nod.Attributes.GetNamedItem("value").Value = value
        Else
            nod = doc.CreateElement("add")
            nod.SetAttribute("key", key)
            nod.SetAttribute("value", value)

            Dim appSettings As XmlNode = doc.DocumentElement.SelectSingleNode("/configuration/appSettings")

            If (Not appSettings Is Nothing) Then
                appSettings.AppendChild(nod)
            Else
                Try
                    appSettings = doc.DocumentElement.SelectSingleNode("/configuration")
                    appSettings.AppendChild(doc.CreateElement("appSettings"))
                    appSettings = doc.DocumentElement.SelectSingleNode("/configuration/appSettings")
                    appSettings.AppendChild(nod)
                Catch ex As Exception
                    Throw New Exception("Could not set value", ex)
                End Try
            End If
        End If
        doc.Save(ConfigurationFile)
    End Sub

    Public Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal EventType As EventLogEntryType, ByVal LogName As String) As Boolean
        Dim objEventLog As New System.Diagnostics.EventLog

        ' Created is static, so the source check runs only on the first call in the process. It is
        ' set before the check, so a failed source creation is not retried; later calls simply
        ' return False if writing fails.
        Static Created As Boolean = False

        Try

            If Not (Created) Then

                Created = True

                ' Register the App as an Event Source
                If Not System.Diagnostics.EventLog.SourceExists(AppName) Then
                    System.Diagnostics.EventLog.CreateEventSource(AppName, LogName)

                    ' Lets Windows overwrite old entries when the log is full.
                    objEventLog.Source = AppName

                    ' log size error
                    objEventLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 7)
                End If

            End If

            ' log the entry
            objEventLog.Source = AppName
            objEventLog.WriteEntry(Entry, EventType)

            Return True
        Catch ex As Exception
            ' Any failure, including lacking rights to create the source, shows up only as False.
            Return False
        Finally
            objEventLog.Dispose()
        End Try
    End Function

#End Region


    Private Function LogFolder() As String
        ' Uses the per-user ApplicationData folder. The trailing backslash lets LogFile append the
        ' file name directly.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ccProgramCompany & "\" & ccProgramName & "\"
    End Function

    Public Function LogFile() As String
        Dim FilePath As String = LogFolder()
        ' Uses the current date as yyyyMMdd, with month 3 and day 5 giving "0305", so names sort
        ' in date order.
        Dim FileBaseName As String = LogfileName & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00")
        Dim FileExtension As String = ".log"

        Return FilePath & FileBaseName & FileExtension
    End Function


    Public Sub LogDebug(ByRef LogMsg As String)

        Try
            Console.WriteLine(Now.ToString & vbTab & LogMsg)
        Catch 
            ' Fail silently
        End Try

        Try
            ' LogPath, NextCleanup and WriteLogPath are static and keep their values between
            ' calls, so the folder is created and the path announced only once.
            Static LogPath As String = ""

            ' Starts at the time of the first call, so cleanup becomes due almost at once and then
            ' runs at most once a day.
            Static NextCleanup As Date = Now

            If Len(LogPath) = 0 Then
                LogPath = LogFolder()
                If Not (Directory.Exists(LogPath)) Then
                    Directory.CreateDirectory(LogPath)
                End If
            End If

            Static WriteLogPath As Boolean = True

            If WriteLogPath Then
                WriteLogPath = False
                Console.WriteLine("Logfile is written to " & LogFile())
            End If

            Dim Num As Integer = FreeFile()
            FileOpen(Num, LogFile(), OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            PrintLine(Num, Now.ToString & vbTab & LogMsg)
            FileClose(Num)

            If NextCleanup < Now Then
                NextCleanup = Now.AddDays(1)
                ' Names are compared as lowercase strings. Because the date part is zero-padded,
                ' every log sorting below the name for 15 days ago is deleted, and that day's own
                ' file is kept.
                Dim cutoff As DateTime = Now.AddDays(-15)
                Dim sOldestLogfileToKeep As String = LogfileName & cutoff.Year & Format(cutoff.Month, "00") & Format(cutoff.Day, "00")

                sOldestLogfileToKeep = sOldestLogfileToKeep.ToLower
                For Each FileName As String In Directory.GetFiles(LogPath)
                    Dim BaseName As String = Path.GetFileNameWithoutExtension(FileName.ToLower)
                    If BaseName.StartsWith(LogfileName.ToLower) Then
                        If BaseName < sOldestLogfileToKeep Then
                            File.Delete(FileName)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Logging failures are only echoed to the console and never reach the caller.
            Console.WriteLine("LogDebug error: " & ex.Message)
        End Try

    End Sub

End Module
