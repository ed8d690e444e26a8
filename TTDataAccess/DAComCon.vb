Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace FRW.TTDataAccess

    ''' <summary>
    ''' Connections and transactions of the requests, kept in one Shared registry under the key
    ''' string that every call of a request passes. Closing twice, committing or rolling back with
    ''' no transaction and opening a key again do nothing. The Shared helpers run SQL on the key's
    ''' connection and transaction; a key with nothing registered gets a connection of its own for
    ''' that one statement.
    ''' </summary>
    Public Class DAComCon

        Public Enum UdtTransactionLevel
            ReadCommitted
            dtlReadCommitted
            UL_COMMITONLY
            RepeatableRead
        End Enum

        Private Class Entry
            Public Con As SqliteConnection
            Public Txn As SqliteTransaction
        End Class

        Private Shared ReadOnly Registry As New Dictionary(Of String, Entry)
        Private Shared ReadOnly RegistryLock As New Object

        ''' <summary>The connection string from WELNONO.settings beside the assemblies.</summary>
        Public Shared Function GetCnStr() As String
            For Each strLine As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "WELNONO.settings"))
                If strLine.StartsWith("ConnectionString=", StringComparison.OrdinalIgnoreCase) Then
                    Return strLine.Substring("ConnectionString=".Length).Trim()
                End If
            Next
            Return ""
        End Function

        Private Shared Function Find(ByVal key As String) As Entry
            If key Is Nothing Then Return Nothing
            SyncLock RegistryLock
                Dim e As Entry = Nothing
                Registry.TryGetValue(key, e)
                Return e
            End SyncLock
        End Function

        Public Function FuncCreateConnection(ByVal key As String, ByVal connStr As String) As Boolean
            If key Is Nothing Then Return False
            SyncLock RegistryLock
                If Not Registry.ContainsKey(key) Then
                    Dim con As New SqliteConnection(If(String.IsNullOrEmpty(connStr), GetCnStr(), connStr))
                    con.Open()
                    Registry(key) = New Entry With {.Con = con}
                End If
            End SyncLock
            Return True
        End Function

        Public Function FuncBeginTransaction(ByVal key As String, ByVal level As UdtTransactionLevel) As Boolean
            If Not FuncCreateConnection(key, Nothing) Then Return False
            Dim e As Entry = Find(key)
            If e.Txn Is Nothing Then e.Txn = e.Con.BeginTransaction()
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal key As String) As Boolean
            Return EndTransaction(key, True)
        End Function

        Public Function FuncRollbackTransaction(ByVal key As String) As Boolean
            Return EndTransaction(key, False)
        End Function

        Private Shared Function EndTransaction(ByVal key As String, ByVal blnCommit As Boolean) As Boolean
            Dim e As Entry = Find(key)
            If e Is Nothing OrElse e.Txn Is Nothing Then Return False
            If blnCommit Then e.Txn.Commit() Else e.Txn.Rollback()
            e.Txn.Dispose()
            e.Txn = Nothing
            Return True
        End Function

        ''' <summary>Rolls back what is left uncommitted, closes and forgets the key.</summary>
        Public Function FuncCloseConnection(ByVal key As String) As Boolean
            Dim e As Entry = Find(key)
            If e Is Nothing Then Return False
            EndTransaction(key, False)
            SyncLock RegistryLock
                Registry.Remove(key)
            End SyncLock
            e.Con.Dispose()
            Return True
        End Function

        Private Shared Function FnRun(Of T)(ByVal key As String, ByVal sql As String, ByVal names As IList, ByVal values As IList, ByVal work As Func(Of SqliteCommand, T)) As T
            Dim e As Entry = Find(key)
            Dim ownCon As SqliteConnection = Nothing
            Using cmd As New SqliteCommand(sql)
                If e Is Nothing Then
                    ownCon = New SqliteConnection(GetCnStr())
                    ownCon.Open()
                    cmd.Connection = ownCon
                Else
                    cmd.Connection = e.Con
                    cmd.Transaction = e.Txn
                End If
                Try
                    For i As Integer = 0 To values.Count - 1
                        Dim v As Object = values(i)
                        cmd.Parameters.AddWithValue(CStr(names(i)), If(v Is Nothing, DBNull.Value, v))
                    Next
                    Return work(cmd)
                Finally
                    If ownCon IsNot Nothing Then ownCon.Dispose()
                End Try
            End Using
        End Function

        Private Shared Function PositionalNames(ByVal count As Integer) As IList
            Dim names As New List(Of String)
            For i As Integer = 0 To count - 1
                names.Add("@p" & i)
            Next
            Return names
        End Function

        ''' <summary>Runs a query whose parameters are named in names; every column comes back as a
        ''' String, NULL as "".</summary>
        Public Shared Function FnQueryNamed(ByVal key As String, ByVal sql As String, ByVal names As IList, ByVal values As IList) As DataTable
            Return FnRun(key, sql, names, values,
                Function(cmd)
                    Dim dt As New DataTable("Table")
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        For i As Integer = 0 To rdr.FieldCount - 1
                            dt.Columns.Add(rdr.GetName(i), GetType(String))
                        Next
                        While rdr.Read()
                            Dim row As DataRow = dt.NewRow()
                            For i As Integer = 0 To rdr.FieldCount - 1
                                row(i) = If(rdr.IsDBNull(i), "", Convert.ToString(rdr.GetValue(i), CultureInfo.InvariantCulture))
                            Next
                            dt.Rows.Add(row)
                        End While
                    End Using
                    Return dt
                End Function)
        End Function

        ''' <summary>Runs a query with the values bound to @p0, @p1 and so on.</summary>
        Public Shared Function FnQuery(ByVal key As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Return FnQueryNamed(key, sql, PositionalNames(values.Length), values)
        End Function

        ''' <summary>Runs a statement with the values bound to @p0, @p1 and so on; returns the rows
        ''' it changed.</summary>
        Public Shared Function FnExecute(ByVal key As String, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Return FnRun(key, sql, PositionalNames(values.Length), values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>The row's columns that the table has, matched without regard to case; the first
        ''' of two columns differing only in case is taken.</summary>
        Private Shared Function MatchColumns(ByVal key As String, ByVal table As String, ByVal row As DataRow) As List(Of String)
            Dim have As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r As DataRow In FnQuery(key, "SELECT name FROM pragma_table_info(@p0)", table).Rows
                have.Add(CStr(r("name")))
            Next
            Dim cols As New List(Of String)
            Dim taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c As DataColumn In row.Table.Columns
                If have.Contains(c.ColumnName) AndAlso taken.Add(c.ColumnName) Then cols.Add(c.ColumnName)
            Next
            Return cols
        End Function

        ''' <summary>Inserts the row into the table, with the columns that both hold.</summary>
        Public Shared Function FnInsertRow(ByVal key As String, ByVal table As String, ByVal row As DataRow) As Integer
            Dim cols As List(Of String) = MatchColumns(key, table, row)
            Dim names As IList = PositionalNames(cols.Count)
            Dim values As New List(Of Object)
            For Each c As String In cols
                values.Add(row(c))
            Next
            Dim sql As String = "INSERT INTO " & table & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", names.Cast(Of String)) & ")"
            Return FnRun(key, sql, names, values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>Updates the table's row whose key columns equal the row's, setting the other
        ''' columns that both hold.</summary>
        Public Shared Function FnUpdateRow(ByVal key As String, ByVal table As String, ByVal row As DataRow, ByVal ParamArray keyCols() As String) As Integer
            Dim sets As New List(Of String)
            Dim wheres As New List(Of String)
            Dim values As New List(Of Object)
            For Each c As String In MatchColumns(key, table, row)
                If Not keyCols.Contains(c, StringComparer.OrdinalIgnoreCase) Then
                    sets.Add(c & " = @p" & values.Count)
                    values.Add(row(c))
                End If
            Next
            For Each c As String In keyCols
                wheres.Add(c & " = @p" & values.Count)
                values.Add(row(c))
            Next
            If sets.Count = 0 Then Return 0
            Dim sql As String = "UPDATE " & table & " SET " & String.Join(", ", sets) & " WHERE " & String.Join(" AND ", wheres)
            Return FnRun(key, sql, PositionalNames(values.Count), values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

    End Class

End Namespace
