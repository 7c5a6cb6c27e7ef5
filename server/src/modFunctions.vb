Module modFunctions

    Public _notify As New Notifications

    ''' <summary>
    ''' Keyed by a single drive letter. MappedName joins the stored root with a backslash, so a
    ''' stored value should not end in one.
    ''' </summary>
    Public MappedDrives As New Collection

    ''' <summary>
    ''' Logt einen Eintrag in den Logfiles
    ''' </summary>
    ''' <param name="msg">Eintrag der geloggt werden soll</param>
    ''' <param name="EventType">Informationstyp für das System-Event-Log</param>
    ''' <remarks></remarks>
    Public Sub LogEvent(ByVal msg As String, _
                        ByVal EventType As System.Diagnostics.EventLogEntryType, _
                        Optional ByVal LogAsMail As Boolean = False, _
                        Optional ByVal Parent As Server = Nothing)

        Try
            If _notify IsNot Nothing Then _notify.LogServerMessage(Nothing, EventType, msg)
        Catch ex As Exception

        End Try

        Try
            WriteToEventLog(msg, modProductInfo.ccProgramName, EventType, modProductInfo.ccEventLogName)
        Catch ex As Exception

        End Try

        '//Wenn Debug aktiv, dann Meldung auch in LogFile und Console
        Try
            LogDebug(msg)
        Catch ex As Exception

        End Try

        '//Logeinträge zusätzlich als Mail-Log
        Try
            ' Mail is only queued when a Parent server is given.
            If LogAsMail AndAlso Parent IsNot Nothing Then Parent.AddMail(ModServer._SystemGuid, msg)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Logt einen Eintrag in den Logfiles
    ''' </summary>
    ''' <param name="msg">Eintrag der geloggt werden soll</param>
    ''' <param name="EventType">Informationstyp für das System-Event-Log</param>
    ''' <remarks></remarks>
    Public Sub LogEvent(ByVal msg As String, _
                        ByVal EventType As System.Diagnostics.EventLogEntryType, _
                        ByVal LogAsEventLog As Boolean, _
                        ByVal LogAsMail As Boolean, _
                        ByVal Parent As Server)

        Try
            If _notify IsNot Nothing Then _notify.LogServerMessage(Nothing, EventType, msg)
        Catch ex As Exception

        End Try

        Try
            If LogAsEventLog = True Then
                WriteToEventLog(msg, modProductInfo.ccProgramName, EventType, modProductInfo.ccEventLogName)
            End If
        Catch ex As Exception

        End Try

        '//Wenn Debug aktiv, dann Meldung auch in LogFile und Console
        Try
            LogDebug(msg)
        Catch ex As Exception

        End Try

        '//Logeinträge zusätzlich als Mail-Log
        Try
            If LogAsMail AndAlso Parent IsNot Nothing Then Parent.AddMail(ModServer._SystemGuid, msg)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mapped the given foldername
    ''' </summary>
    ''' <param name="FolderOrFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MappedName(ByVal FolderOrFileName As String) As String
        If FolderOrFileName.Length > 0 Then
            ' Only the "X:\" form is mapped; "X:" alone or "X:folder" pass through unchanged.
            If FolderOrFileName.Length >= 3 AndAlso FolderOrFileName.Substring(1, 2) = ":\" Then
                Dim drv As String = FolderOrFileName.Substring(0, 1)
                If MappedDrives.Contains(drv) = True Then
                    ' With X mapped to "\\srv\share", "X:\data\a.txt" becomes
                    ' "\\srv\share\data\a.txt". Replace swaps every occurrence of the first three
                    ' characters, not just the leading one.
                    Return FolderOrFileName.Replace(FolderOrFileName.Substring(0, 3), MappedDrives(drv) & "\")
                End If
            End If
            Return FolderOrFileName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote for use inside a SQL string literal: "it's" becomes "it''s".
    ''' </summary>
    Public Function QuoteSafe(s As String) As String
        Try
            'Replaces all strings ' with ''
            Return Replace(s, "'", "''")
        Catch ex As Exception

        End Try
    End Function
End Module
