' Gathers shared helpers for the player: the computer name it reports, closing the program, the
' tray icon's status text, and ticker text. Ticker text can be flattened to one line, can have
' {VAR NOW format} tokens filled with the current time, or can be read from an OLE DB table. Other
' helpers count monitor rows and columns, restart the viewer and shrink images to the screen. The
' helpers read the globals held in modVars, such as _mainform, myNotify, myServer, myViewer and
' myLogging. Most of them swallow or log their errors instead of raising them; MinimizeImageSize
' passes errors on.
Option Explicit On

Imports System.IO
Imports System.Threading

Module modFunctions
    Public Function MyEnvironmentMachineName() As String
        Dim s As String

        ' The machine name is the default; a non-empty PlayerComputerName setting in the config
        ' file replaces it, and a failed read keeps the machine name.
        s = Environment.MachineName
        Try
            Dim alt As String = ""
            alt = myLogging.GetConfigFileSetting(_configfile, "PlayerComputerName")
            If alt Is Nothing Then alt = ""
            If alt <> "" Then s = alt
        Catch ex As Exception
            ' no alternative
        End Try
        Return s
    End Function
    Public Sub CloseAll()
        On Error Resume Next

        ' Ends the program as the tray menu's Exit does, on the tray form's thread: under Mono,
        ' Application.Exit on another thread leaves the tray form's message loop running.
        _mainform.BeginInvoke(New MethodInvoker(AddressOf _mainform.ExitToolStripMenuItem.PerformClick))

    End Sub
    Public Function AdvancedLogging() As Boolean
        Return False
    End Function
    Public Sub SetNotifyIconText()
        On Error Resume Next
        ' The tray icon belongs to the main form's thread, which draws it: callers on other threads
        ' (the server connection's) hand the change to it.
        If _mainform IsNot Nothing AndAlso _mainform.InvokeRequired Then
            _mainform.BeginInvoke(New MethodInvoker(AddressOf SetNotifyIconText))
            Exit Sub
        End If
        Dim iconText As String = ccProgramName
        If myNotify IsNot Nothing Then
            With myNotify
                .Text = ccProgramName
                ' Connection status is added only when the server object and its computer name
                ' both exist, giving for example "iPoint Player - Connected to " followed by the
                ' server name.
                If (myServer IsNot Nothing) And (myServer?.ServerComputerName IsNot Nothing) Then
                    If myServer.Connected Then
                        iconText &= " - Connected to " & myServer.ServerComputerName
                    Else
                        iconText &= " - Disconnected from " & myServer.ServerComputerName
                    End If
                End If
                ' The tray icon takes at most 63 characters: longer text is cut to its first 60
                ' characters plus "...".
                If iconText.Length > 63 Then iconText = Left(iconText, 60) & "..."
                .Text = iconText
            End With
        End If
    End Sub

    Public Function OneLineText(ByVal s As String) As String
        On Error Resume Next

        If s IsNot Nothing Then
            ' CRLF is replaced first, so each Windows line break becomes one space rather than
            ' two; lone LF and CR follow. Nothing passes through unchanged.
            s = s.Replace(vbCrLf, " ")
            s = s.Replace(vbLf, " ")
            s = s.Replace(vbCr, " ")
        End If

        Return s
    End Function
    Public Function GetFixedTickerText(ByVal s As String) As String
        Dim result As String
        Try

            ' Only text containing "={VAR " is rewritten; it is split on "=", and each piece
            ' beginning "{VAR " is a token that ends at its first "}".
            If s.Contains("={VAR ") Then
                Dim parms() As String = s.Split("="c)
                For i As Double = parms.GetLowerBound(0) To parms.GetUpperBound(0)
                    If parms(CInt(i)).StartsWith("{VAR ") Then
                        ' InStr is 1-based, so upto is the position of "}" and the substring keeps
                        ' the brace; with no brace upto is 0, parm is empty and the piece is left
                        ' as it is.
                        Dim upto As Double = InStr(parms(CInt(i)), "}")
                        If upto >= 0 Then
                            Dim parm As String = parms(CInt(i)).Substring(0, CInt(upto))
                            Dim varparms() As String = parm.Split(" "c)
                            ' Words after the third are joined back onto the format with spaces,
                            ' so a format that contains spaces survives the split on " ". A token
                            ' with fewer than three words throws here, and the catch returns s
                            ' unchanged.
                            For j As Double = varparms.GetLowerBound(0) + 3 To varparms.GetUpperBound(0)
                                varparms(2) &= " " & varparms(CInt(j))
                            Next
                            If varparms(0) = "{VAR" Then
                                If varparms(1) = "NOW" Then
                                    ' Drops the trailing "}" from the format. Example: "{VAR NOW
                                    ' HH:mm}" splits into {VAR, NOW, HH:mm} and is replaced by the
                                    ' current time formatted as "HH:mm"; other VAR names are not
                                    ' replaced.
                                    varparms(2) = varparms(2).Substring(0, varparms(2).Length - 1)
                                    parms(CInt(i)) = parms(CInt(i)).Replace(parm, Now.ToString(varparms(2)))
                                End If
                            End If
                        End If
                    End If
                Next
                ' The pieces are joined back in order with nothing between them.
                For i As Double = parms.GetLowerBound(0) To parms.GetUpperBound(0)
                    result &= parms(CInt(i))
                Next
                Return result
            Else
                Return s
            End If
        Catch ex As Exception
            Return s
        End Try
    End Function

    Public Function GetDatabaseTickerText(
                    ByVal database As String, ByVal dataobject As String,
                    ByVal datafield As String, ByVal recordseparator As String) As Object
        ' With On Error Resume Next, a failing step, such as a connection that will not open,
        ' falls through to the next line, and the function returns what it has built so far.
        On Error Resume Next

        ' A missing or empty connection string, table name or field name yields "" without
        ' touching the database.
        If database Is Nothing Then Return ""
        If database = "" Then Return ""
        If dataobject Is Nothing Then Return ""
        If dataobject = "" Then Return ""
        If datafield Is Nothing Then Return ""
        If datafield = "" Then Return ""

        Dim result As Object = ""
        Dim cn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection(database)
        cn.Open()
        Dim eComm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim eAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim eTable As System.Data.DataTable = New System.Data.DataTable()

        ' TableDirect reads the whole object named by dataobject, without any SQL text.
        eComm.CommandType = System.Data.CommandType.TableDirect
        eComm.CommandText = dataobject
        eComm.Connection = cn

        eAdapter = New System.Data.OleDb.OleDbDataAdapter(eComm)
        eAdapter.Fill(eTable)
        eTable.TableName = dataobject

        cn.Close()


        ' Field values are joined with recordseparator, and & "" turns DBNull into "". While
        ' result is still "", the first branch runs, so empty values at the start add no
        ' separator: "", "A", "B" joined with "|" give "A|B".
        For Each row As System.Data.DataRow In eTable.Rows
            If result = "" Then
                result = row(datafield) & ""
            Else
                result = result & recordseparator & row(datafield) & ""
            End If
        Next

        eComm.Dispose()
        eAdapter.Dispose()
        eTable.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Counts the distinct left edges of all screens as monitor columns. Two screens side by side
    ''' at X 0 and 1920 give 2; two stacked at X 0 give 1. Any error gives 1.
    ''' </summary>
    Public Function MonitorsHorizontal() As Double
        Try
            Dim al As New ArrayList
            For Each s As Screen In Screen.AllScreens
                If Not al.Contains(s.Bounds.X) Then al.Add(s.Bounds.X)
            Next
            Return al.Count
        Catch ex As Exception
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Counts distinct top edges in the same way, giving the number of monitor rows.
    ''' </summary>
    Public Function MonitorsVertical() As Double
        Try
            Dim al As New ArrayList
            For Each s As Screen In Screen.AllScreens
                If Not al.Contains(s.Bounds.Y) Then al.Add(s.Bounds.Y)
            Next
            Return al.Count
        Catch ex As Exception
            Return 1
        End Try
    End Function

    Public Sub StartViewer()
        ' Start the viewer
        Try
            myLogging.LogEvent("Starting viewer", EventLogEntryType.Information)
            If myViewer IsNot Nothing Then
                ' The viewer is stopped and given three seconds, then started only if it reports
                ' that it is no longer running.
                myViewer.Stop(True)
                Thread.Sleep(3000)

                If (myViewer.Running = False) Then
                    myViewer.Start()
                End If
            End If

        Catch ex As Exception
            myLogging.LogEvent("Problem while starting viewer: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub MinimizeImageSize(filename As String)
        Try
            If (File.Exists(filename)) Then
                Dim img As Image = Image.FromFile(filename)
                ' The limits are the primary screen's bounds; an image already within both is left
                ' untouched.
                Dim maxWidth = My.Computer.Screen.Bounds.Width
                Dim maxHeight = My.Computer.Screen.Bounds.Height

                If (img.Width > maxWidth OrElse img.Height > maxHeight) Then
                    Dim widthScale = CDbl(img.Width) / CDbl(maxWidth)
                    Dim heightScale = CDbl(img.Height) / CDbl(maxHeight)
                    ' Dividing both sides by the larger ratio keeps the aspect ratio and fits both
                    ' limits. A 3840x1080 image on a 1920x1080 screen gives ratios 2 and 1, so the
                    ' scale is 2 and the new size is 1920x540.
                    Dim scale = Math.Max(widthScale, heightScale)

                    Dim width = CInt(img.Width / scale)
                    Dim height = CInt(img.Height / scale)

                    Dim tempimage = New System.Drawing.Bitmap(img, width, height)
                    ' The source image is released before the file is deleted, since
                    ' Image.FromFile keeps its file open.
                    img.Dispose()
                    img = Nothing
                    Dim tempfile = Path.GetTempFileName()

                    ' The resized image is saved as JPEG into a temporary file, which then
                    ' replaces the original under the same name.
                    tempimage.Save(tempfile, System.Drawing.Imaging.ImageFormat.Jpeg)
                    myLogging.LogDebug("Deleting file (c15): " & filename)
                    File.Delete(filename)
                    File.Move(tempfile, filename)
                    tempimage.Dispose()
                End If
                If img IsNot Nothing Then img.Dispose()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Class StartViewerThread
        ''' <summary>
        ''' Starts the viewer only when it is not running, without first stopping it as StartViewer
        ''' does; errors are logged.
        ''' </summary>
        Public Sub StartThread()
            Try
                myLogging.LogDebug("StartViewerThread 1")
                If ((myViewer IsNot Nothing) AndAlso (myViewer.Running = False)) Then
                    myLogging.LogDebug("StartViewerThread 2")
                    myViewer.Start()
                End If
            Catch ex As Exception
                myLogging.LogEvent("Problem while starting viewer: " & ex.Message, EventLogEntryType.Error)
            End Try
        End Sub
    End Class

End Module
