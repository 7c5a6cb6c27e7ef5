' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0): the command builder.
' DbCommandBuilder writes the INSERT, UPDATE and DELETE from the select's schema, which SQLite
' gives through Mono.Data.Sqlite; the parameters are ? placeholders, bound by position.

Namespace Global.System.Data.OleDb

    Public Class OleDbCommandBuilder
        Inherits Common.DbCommandBuilder

        Public Sub New()
            QuotePrefix = "["
            QuoteSuffix = "]"
        End Sub

        Public Sub New(adapter As OleDbDataAdapter)
            Me.New()
            DataAdapter = adapter
        End Sub

        Friend Sub OnRowUpdating(e As Common.RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub

        ''' <summary>Called with the adapter once on taking it and once on letting it go.</summary>
        Protected Overrides Sub SetRowUpdatingHandler(adapter As Common.DbDataAdapter)
            Dim oleDbAdapter As OleDbDataAdapter = CType(adapter, OleDbDataAdapter)
            If oleDbAdapter.Builder Is Me Then oleDbAdapter.Builder = Nothing Else oleDbAdapter.Builder = Me
        End Sub

        Protected Overrides Sub ApplyParameterInfo(parameter As Common.DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "?"
        End Function

    End Class

End Namespace
