' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0): the connection. It hands on to
' SQLite through Mono.Data.Sqlite, so an .mdb file is an SQLite file. Only "Data Source" is read
' from the connection string; "\" in the path is taken as "/", as MONO_IOMAP would.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits Common.DbConnection

        Private _connectionString As String = ""
        Private _file As String = ""
        ''' <summary>The SQLite connection everything is handed on to; Nothing until a connection string is given.</summary>
        Friend Sqlite As Global.Mono.Data.Sqlite.SqliteConnection
        ''' <summary>The SQLite commands behind this connection's readers, disposed on Close.</summary>
        Friend ReadOnly Commands As New Collections.Generic.List(Of Global.Mono.Data.Sqlite.SqliteCommand)

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = If(value, "")
                _file = ""
                For Each part As String In _connectionString.Split(";"c)
                    Dim pair() As String = part.Split(New Char() {"="c}, 2)
                    If pair.Length = 2 AndAlso String.Equals(pair(0).Trim, "Data Source", StringComparison.OrdinalIgnoreCase) Then
                        _file = pair(1).Trim.Trim(""""c).Replace("\", "/")
                    End If
                Next
                Sqlite = New Global.Mono.Data.Sqlite.SqliteConnection("Data Source=" & _file & ";FailIfMissing=True")
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return _file
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property

        Public Overrides Sub Open()
            If Sqlite Is Nothing Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            If Sqlite.State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            ' Like Jet, a missing file is an error rather than a new empty database.
            If Not IO.File.Exists(_file) Then Throw New IO.FileNotFoundException("Could not find file '" & _file & "'.", _file)
            Sqlite.Open()
        End Sub

        Public Overrides Sub Close()
            SyncLock Commands
                For Each command As Global.Mono.Data.Sqlite.SqliteCommand In Commands
                    command.Dispose()
                Next
                Commands.Clear()
            End SyncLock
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException("ChangeDatabase")
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As Common.DbTransaction
            Throw New NotSupportedException("BeginTransaction")
        End Function

        Protected Overrides Function CreateDbCommand() As Common.DbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Sqlite IsNot Nothing Then
                Close()
                Sqlite.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
