' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0): the command. It hands the Jet
' SQL on to SQLite through Mono.Data.Sqlite after translating what the callers send: TableDirect,
' #date# literals, ? and @name placeholders bound by position, @@IDENTITY, and the Jet DDL types.
' Yes/No is stored as -1/0 and dates as "yyyy-MM-dd HH:mm:ss" text; a time of day alone lies on
' 1899-12-30.

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits Common.DbCommand

        Private _connection As OleDbConnection
        Private ReadOnly _parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            _connection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

        Public Shadows Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As Common.DbConnection
            Get
                Return _connection
            End Get
            Set(value As Common.DbConnection)
                _connection = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As Common.DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ' Transactions are not used by the callers; the command builder sets this to Nothing.
        Protected Overrides Property DbTransaction As Common.DbTransaction

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As Common.DbParameter
            Return New OleDbParameter
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using command As Global.Mono.Data.Sqlite.SqliteCommand = ToSqlite()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using command As Global.Mono.Data.Sqlite.SqliteCommand = ToSqlite()
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The reader's SQLite command lives on until the connection closes, which disposes it: SQLite
        ''' lets go of the file only when no command is left.
        ''' </summary>
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As Common.DbDataReader
            Dim command As Global.Mono.Data.Sqlite.SqliteCommand = ToSqlite()
            SyncLock _connection.Commands
                _connection.Commands.Add(command)
            End SyncLock
            Return command.ExecuteReader(behavior)
        End Function

        ''' <summary>A new SQLite command with the translated text, the parameters bound in order as @p0, @p1...</summary>
        Private Function ToSqlite() As Global.Mono.Data.Sqlite.SqliteCommand
            If _connection Is Nothing OrElse _connection.Sqlite Is Nothing Then Throw New InvalidOperationException("Connection property has not been initialized.")
            If _connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command requires an open and available Connection. The connection's current state is closed.")
            Dim count As Integer
            Dim command As New Global.Mono.Data.Sqlite.SqliteCommand(TranslateSql(CommandText, CommandType, count), _connection.Sqlite)
            command.CommandTimeout = CommandTimeout
            For i As Integer = 0 To Math.Min(count, _parameters.Count) - 1
                command.Parameters.AddWithValue("@p" & i, ToStored(_parameters(i).Value))
            Next
            Return command
        End Function

        ''' <summary>A parameter value as it is stored: Yes/No as -1/0, dates as Jet date text.</summary>
        Private Shared Function ToStored(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
            If TypeOf value Is Date Then Return JetDate(CDate(value))
            Return value
        End Function

        ''' <summary>
        ''' Jet keeps a date as days since 1899-12-30, so a time of day alone (as Date.MinValue plus a
        ''' time, or a #hh:mm:ss# literal) lies on that day. Example: 0001-01-01 08:30:15 gives
        ''' "1899-12-30 08:30:15".
        ''' </summary>
        Friend Shared Function JetDate(value As Date) As String
            If value.Ticks < TimeSpan.TicksPerDay Then value = New Date(1899, 12, 30).Add(value.TimeOfDay)
            Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The SQLite text for a Jet command. Quoted strings and [names] pass untouched; ? and @name
        ''' become @p0, @p1... in order; @@IDENTITY becomes last_insert_rowid() (both per connection);
        ''' #M/d/yyyy#, #H:mm:ss# and both together become date text; ALTER/CREATE TABLE get SQLite
        ''' types. Example: "SELECT * FROM t WHERE A=? AND D=#03/05/2024#"
        ''' gives "SELECT * FROM t WHERE A=@p0 AND D='2024-03-05 00:00:00'".
        ''' </summary>
        Friend Shared Function TranslateSql(text As String, type As CommandType, ByRef count As Integer) As String
            count = 0
            text = If(text, "")
            If type = CommandType.TableDirect Then Return "SELECT * FROM [" & text.Trim.TrimStart("["c).TrimEnd("]"c) & "]"
            Dim sql As New Global.System.Text.StringBuilder
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                Dim j As Integer
                Select Case c
                    Case "'"c
                        j = i + 1
                        While j < text.Length
                            If text(j) = "'"c Then
                                If j + 1 < text.Length AndAlso text(j + 1) = "'"c Then j += 1 Else Exit While
                            End If
                            j += 1
                        End While
                        sql.Append(text, i, Math.Min(j, text.Length - 1) - i + 1)
                        i = j + 1
                    Case "["c
                        j = text.IndexOf("]"c, i)
                        If j < 0 Then j = text.Length - 1
                        sql.Append(text, i, j - i + 1)
                        i = j + 1
                    Case "?"c
                        sql.Append("@p" & count) : count += 1
                        i += 1
                    Case "@"c
                        ' @@IDENTITY: the AutoNumber that this connection's last INSERT gave.
                        If String.Compare(text, i, "@@IDENTITY", 0, 10, StringComparison.OrdinalIgnoreCase) = 0 Then
                            sql.Append("last_insert_rowid()")
                            i += 10
                            Continue While
                        End If
                        j = i + 1
                        While j < text.Length AndAlso (Char.IsLetterOrDigit(text(j)) OrElse text(j) = "_"c)
                            j += 1
                        End While
                        sql.Append("@p" & count) : count += 1
                        i = j
                    Case "#"c
                        j = text.IndexOf("#"c, i + 1)
                        Dim literal As Date
                        If j < 0 OrElse Not Date.TryParse(text.Substring(i + 1, j - i - 1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, literal) Then
                            Throw New InvalidOperationException("Syntax error in date in query expression '" & text.Substring(i) & "'.")
                        End If
                        sql.Append("'" & JetDate(literal) & "'")
                        i = j + 1
                    Case Else
                        sql.Append(c)
                        i += 1
                End Select
            End While
            Dim result As String = sql.ToString
            If Global.System.Text.RegularExpressions.Regex.IsMatch(result, "^\s*(ALTER|CREATE)\s+TABLE\b", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then result = TranslateDdl(result)
            Return result
        End Function

        ''' <summary>
        ''' Jet DDL types in SQLite's words, typed so that Mono.Data.Sqlite gives the column types Jet
        ''' would: "int identity" an AutoNumber key, long INT (Int32), yesno YESNO (Boolean, NULL
        ''' stored as 0), string(n) and memo text compared without case, datetime DATETIME.
        ''' </summary>
        Private Shared Function TranslateDdl(sql As String) As String
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, ",\s*CONSTRAINT\s+\S+\s+PRIMARY\s+KEY\s*\([^)]*\)", "", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, "\bint\s+identity\b", "INTEGER PRIMARY KEY AUTOINCREMENT", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, "\bstring\s*\((\d+)\)", "VARCHAR($1) COLLATE NOCASE", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, "\bmemo\b", "TEXT COLLATE NOCASE", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, "\blong\b", "INT", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Global.System.Text.RegularExpressions.Regex.Replace(sql, "\byesno(\s+NULL\b)?", "YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0", Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return sql
        End Function

    End Class

End Namespace
