' Small working replacement of the framework's data access assembly, which cannot be had.
' It keeps the open SQLite connections and their transactions in one registry shared by all
' instances, each under the unique key of the request that opened it.
Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        Public Enum UdtTransactionLevel
            ReadUnCommitted
            ReadCommitted
        End Enum

        Private Class Entry
            Public Connection As SqliteConnection
            Public Transaction As SqliteTransaction
        End Class

        Private Shared ReadOnly Registry As New Dictionary(Of String, Entry)

        Private Shared Function FnFind(ByVal key As String) As Entry
            Dim objEntry As Entry = Nothing
            SyncLock Registry
                Registry.TryGetValue(If(key, ""), objEntry)
            End SyncLock
            Return objEntry
        End Function

        ''' <summary>
        ''' Opens a connection and registers it under key; a key already open is reused.
        ''' </summary>
        Public Function FuncCreateConnection(ByVal key As String, ByVal cnstr As String) As Boolean
            SyncLock Registry
                If Not Registry.ContainsKey(If(key, "")) Then
                    Dim objCn As New SqliteConnection(cnstr)
                    objCn.Open()
                    Registry(If(key, "")) = New Entry With {.Connection = objCn}
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Begins the key's transaction. SQLite runs every transaction serialised, whatever the level.
        ''' </summary>
        Public Function FuncBeginTransaction(ByVal key As String, ByVal level As UdtTransactionLevel) As Boolean
            Dim objEntry As Entry = FnFind(key)
            If objEntry.Transaction Is Nothing Then objEntry.Transaction = objEntry.Connection.BeginTransaction()
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal key As String) As Boolean
            Return FnEndTransaction(key, True)
        End Function

        Public Function FuncRollbackTransaction(ByVal key As String) As Boolean
            Return FnEndTransaction(key, False)
        End Function

        Private Function FnEndTransaction(ByVal key As String, ByVal blnCommit As Boolean) As Boolean
            Dim objEntry As Entry = FnFind(key)
            If objEntry Is Nothing OrElse objEntry.Transaction Is Nothing Then Return False
            If blnCommit Then objEntry.Transaction.Commit() Else objEntry.Transaction.Rollback()
            objEntry.Transaction.Dispose()
            objEntry.Transaction = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Rolls back what was not committed, closes and unregisters; nothing happens for a key not open.
        ''' </summary>
        Public Function FuncCloseConnection(ByVal key As String) As Boolean
            Dim objEntry As Entry = FnFind(key)
            If objEntry Is Nothing Then Return False
            SyncLock Registry
                Registry.Remove(If(key, ""))
            End SyncLock
            If objEntry.Transaction IsNot Nothing Then objEntry.Transaction.Dispose()
            objEntry.Connection.Dispose()
            Return True
        End Function

        ''' <summary>
        ''' Runs a query on the key's connection and transaction, the values bound to @p0, @p1, ...
        ''' Every column comes back as a string.
        ''' </summary>
        Public Function FuncGetTable(ByVal key As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Return FuncGetTableByName(key, sql, Nothing, values)
        End Function

        ''' <summary>
        ''' Runs a query binding each of names to the value at the same place in values (Nothing: no parameters).
        ''' </summary>
        Public Function FuncGetTableByName(ByVal key As String, ByVal sql As String, ByVal names As IEnumerable, ByVal values As IEnumerable) As DataTable
            Return FnRun(key, sql, names, values,
                Function(objCmd)
                    Dim dtResult As New DataTable("Table")
                    Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                        For i As Integer = 0 To objReader.FieldCount - 1
                            dtResult.Columns.Add(objReader.GetName(i), GetType(String))
                        Next
                        While objReader.Read()
                            Dim objRow As DataRow = dtResult.NewRow()
                            For i As Integer = 0 To objReader.FieldCount - 1
                                objRow(i) = Convert.ToString(objReader.GetValue(i))
                            Next
                            dtResult.Rows.Add(objRow)
                        End While
                    End Using
                    Return dtResult
                End Function)
        End Function

        ''' <summary>
        ''' Runs a statement on the key's connection and transaction and returns the rows it changed.
        ''' </summary>
        Public Function FuncExecute(ByVal key As String, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Return FnRun(key, sql, Nothing, values, Function(objCmd) objCmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Writes row into table: each column of the table takes the row's column of the same name,
        ''' compared ignoring case (the first of two such names wins; null cells are left out), and
        ''' then the name/value pairs of sets. Without keys the row is inserted; with keys the rows
        ''' whose key columns hold the row's values are updated. Returns the rows changed.
        ''' </summary>
        Public Function FuncSaveRow(ByVal key As String, ByVal table As String, ByVal row As DataRow, ByVal keys() As String, ByVal ParamArray sets() As String) As Integer
            Dim colValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each objCol As DataRow In FuncGetTable(key, "SELECT name FROM pragma_table_info(@p0)", table).Rows
                For Each objRowCol As DataColumn In row.Table.Columns
                    If String.Equals(objRowCol.ColumnName, objCol(0), StringComparison.OrdinalIgnoreCase) Then
                        If Not row.IsNull(objRowCol) Then colValues(objCol(0)) = row(objRowCol)
                        Exit For
                    End If
                Next
            Next
            For i As Integer = 0 To sets.Length - 2 Step 2
                colValues(sets(i)) = sets(i + 1)
            Next
            Dim names As List(Of String) = colValues.Keys.ToList()
            Dim values As List(Of Object) = colValues.Values.ToList()
            Dim strSql As String
            If keys Is Nothing Then
                strSql = "INSERT INTO " & FnQuote(table) & " (" & String.Join(", ", names.Select(AddressOf FnQuote)) &
                    ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
            Else
                strSql = "UPDATE " & FnQuote(table) & " SET " & String.Join(", ", names.Select(Function(n, i) FnQuote(n) & " = @p" & i)) &
                    " WHERE " & String.Join(" AND ", keys.Select(Function(k, i) FnQuote(k) & " = @p" & (names.Count + i)))
                values.AddRange(keys.Select(Function(k) row(k)))
            End If
            Return FuncExecute(key, strSql, values.ToArray())
        End Function

        ''' <summary>
        ''' The framework's result for a table: DataSet XML of it alone.
        ''' </summary>
        Friend Shared Function FnTableXML(ByVal dt As DataTable) As String
            Dim ds As New DataSet()
            ds.Tables.Add(dt)
            Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>
        ''' The framework's result for a change: "-1" when a row changed, else "0".
        ''' </summary>
        Friend Shared Function FnChanged(ByVal intRows As Integer) As String()
            Return {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        Private Shared Function FnQuote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ' A key with no open connection gets one for this call only.
        Private Function FnRun(Of T)(ByVal key As String, ByVal sql As String, ByVal names As IEnumerable, ByVal values As IEnumerable, ByVal work As Func(Of SqliteCommand, T)) As T
            Dim objEntry As Entry = FnFind(key)
            Dim objCn As SqliteConnection = If(objEntry Is Nothing, New SqliteConnection(New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()), objEntry.Connection)
            Try
                If objEntry Is Nothing Then objCn.Open()
                Using objCmd As SqliteCommand = objCn.CreateCommand()
                    objCmd.CommandText = sql
                    If objEntry IsNot Nothing Then objCmd.Transaction = objEntry.Transaction
                    If values IsNot Nothing Then
                        Dim lstNames As List(Of Object) = If(names Is Nothing, Nothing, names.Cast(Of Object)().ToList())
                        Dim i As Integer = 0
                        For Each objValue As Object In values
                            objCmd.Parameters.AddWithValue(If(lstNames Is Nothing, "@p" & i, "@" & lstNames(i)), If(objValue, DBNull.Value))
                            i += 1
                        Next
                    End If
                    Return work(objCmd)
                End Using
            Finally
                If objEntry Is Nothing Then objCn.Dispose()
            End Try
        End Function
    End Class
End Namespace
