' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0): the data adapter. Fill and
' Update come from DbDataAdapter and run through OleDbCommand, which hands on to SQLite through
' Mono.Data.Sqlite. Fill names columns as Jet does: a name that several joined tables give is
' written "Table.Column".

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Inherits Common.DbDataAdapter

        ''' <summary>The command builder that makes this adapter's INSERT, UPDATE and DELETE, if any.</summary>
        Friend Builder As OleDbCommandBuilder

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Protected Overrides Sub OnRowUpdating(value As Common.RowUpdatingEventArgs)
            If Builder IsNot Nothing Then Builder.OnRowUpdating(value)
        End Sub

        ''' <summary>
        ''' Fills as DbDataAdapter does, then renames the columns whose name the reader gives more
        ''' than once. Example: "SELECT A.*, G.Name, P.Name FROM ..." gives "G.Name" and "P.Name".
        ''' Only a table that got all its columns from this reader is renamed.
        ''' </summary>
        Protected Overrides Function Fill(dataTables() As DataTable, dataReader As IDataReader, startRecord As Integer, maxRecords As Integer) As Integer
            Dim names(dataReader.FieldCount - 1) As String
            For i As Integer = 0 To names.Length - 1
                names(i) = dataReader.GetName(i)
            Next
            Dim schema As DataTable = dataReader.GetSchemaTable
            Dim result As Integer = MyBase.Fill(dataTables, dataReader, startRecord, maxRecords)
            Dim table As DataTable = dataTables(0)
            If schema IsNot Nothing AndAlso table.Columns.Count = names.Length Then
                For i As Integer = 0 To names.Length - 1
                    Dim name As String = names(i)
                    Dim baseTable As String = Convert.ToString(schema.Rows(i)("BaseTableName"))
                    If baseTable <> "" AndAlso Array.FindAll(names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)).Length > 1 Then
                        table.Columns(i).ColumnName = baseTable & "." & name
                    End If
                Next
            End If
            Return result
        End Function

    End Class

End Namespace
