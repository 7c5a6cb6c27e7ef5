' Maintenance routines for the server's Jet/Access data: trimming old usage rows, compacting a
' database file and loading the drive-letter map. DeleteUsageData deletes TblUsage rows in date
' steps with pauses between them. CompactDB compacts into a temporary copy, keeps a backup and
' swaps the copy in. LoadMappedDrives fills MappedDrives from stored settings. The routines share
' only LogEvent.
Imports ValneRio.Library
Imports System.Data.OleDb
Imports System.Security
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Compression
Imports System.Threading.Thread
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Usage logging"

    Private Sub DeleteUsageData(ByVal value As Double)
        Dim cmd As OleDb.OleDbCommand
        Dim usageDate As Date
        Dim dbusagedate As String = ""
        Dim AccessConn As New OleDb.OleDbConnection(_UsageConnstr)
        Try
            AccessConn.Open()
            LogEvent("Deleting usage information", EventLogEntryType.Information, False, Me)
            ' The cutoff starts 100 days further back and moves forward one day per outer pass, so
            ' each DELETE removes only a slice of rows; with value 30, i runs from -130 to -31.
            For i As Integer = -value - 100 To -value - 1
                For h As Integer = 0 To 23
                    usageDate = Microsoft.VisualBasic.Today.AddDays(i)
                    usageDate = usageDate.AddHours(h)
                    dbusagedate = Format(usageDate.Month & "/" & usageDate.Day & "/" & usageDate.Year, "")
                    cmd = New OleDb.OleDbCommand("DELETE FROM TblUsage WHERE TblUsage.Stop < #" & dbusagedate & "#", AccessConn)
                    ' Waits 10 seconds after a delete that removed rows and half a second after
                    ' one that removed none.
                    If cmd.ExecuteNonQuery = 0 Then
                        Sleep(500)
                    Else
                        Sleep(10000)
                    End If
                Next
            Next
            AccessConn.Close()
            LogEvent("Deleting usage done", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("DeleteUsageDate: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message is passed on, so callers lose the original exception type and
            ' stack.
            Throw New Exception(ex.Message)
        Finally
            Try
                ' cmd is Nothing if the failure came before the first command was built.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If AccessConn IsNot Nothing Then
                    AccessConn.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after the compacted file has replaced DbName; any failure is logged and
    ''' the function returns the default False.
    ''' </summary>
    Private Function CompactDB(ByVal DbName As String) As Boolean
        Try
            Dim jetEngine As Object = CreateObject("JRO.JetEngine")
            Dim cnDB As New OleDbConnection
            Dim sourceConnStr As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbName & ";"
            Dim DestConnStr As String
            Dim compDbName As String = Path.GetDirectoryName(DbName) & "\" & "compacted_" & Path.GetFileName(DbName)
            Dim backupDbName As String = Path.GetDirectoryName(DbName) & "\" & "backup_" & Path.GetFileName(DbName)
            DestConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & compDbName & ";Jet OLEDB:Engine Type=5;"
            'test the database connection
            Try
                ' Reading the system table first makes an unopenable file fail with a clear
                ' message before any file is touched.
                Database.GetDataText(sourceConnStr, "mSysObjects", "Select * from mSysObjects")
            Catch ex As Exception
                Throw New Exception("Failed to open database " & DbName & ": " & ex.Message)
            End Try
            ' JRO CompactDatabase will not write over an existing destination, so a leftover
            ' compacted_ file is removed first.
            If File.Exists(compDbName) Then
                File.Delete(compDbName)
            End If
            'Compact the file
            jetEngine.CompactDatabase(sourceConnStr, DestConnStr)
            Try
                ' Backup failures are ignored, and the backup holds the compacted copy rather than
                ' the file as it was before compaction.
                If File.Exists(backupDbName) Then
                    File.Delete(backupDbName)
                End If
                File.Copy(compDbName, backupDbName)
            Catch ex As Exception

            End Try
            File.Delete(DbName)
            File.Copy(compDbName, DbName)
            File.Delete(compDbName)
            jetEngine = Nothing
            CompactDB = True
            LogEvent("Database " & DbName & " compacted automatically.", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("Failed to compact database " & DbName & ". " & ex.Message, EventLogEntryType.Error, False, Me)
        End Try
    End Function

    Private Sub LoadMappedDrives()
        Dim drive As String
        Dim drives As New Collection
        Try
            ' Letters C to Z are read; a letter with an empty setting is skipped, and each kept
            ' drive is keyed by its letter.
            For letter As Integer = Asc("C") To Asc("Z")
                drive = GetSetting(_SystemGuid, "Mapped Network Drive " & Chr(letter).ToString)
                If Not IsDBNull(drive) AndAlso drive <> "" Then
                    drives.Add(drive, Chr(letter), Nothing, Nothing)
                End If
            Next
            ' MappedDrives is replaced only after the whole scan, so an exception leaves the
            ' previous collection in place.
            MappedDrives = drives
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
