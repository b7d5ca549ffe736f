' Stand-in for the maker's TTDataAccess.FRW.TTDataAccess.DAComCon: one shared registry of
' PostgreSQL connections and transactions (Npgsql), keyed by the request's unique id, so every
' object of a request reaches the same connection and transaction through that key.

Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon

        Public Enum UdtTransactionLevel
            ReadCommitted = IsolationLevel.ReadCommitted
            RepeatableRead = IsolationLevel.RepeatableRead
            LevelRepeatableRead = IsolationLevel.RepeatableRead
            PageLevel = IsolationLevel.RepeatableRead
        End Enum

        Private Class Entry
            Public Connection As NpgsqlConnection
            Public Transaction As NpgsqlTransaction
        End Class

        Private Shared ReadOnly objRegistry As New Dictionary(Of String, Entry)

        ' A key never set (Nothing) is the same as "".
        Private Shared Function FnGetEntry(ByVal strKey As String) As Entry
            SyncLock objRegistry
                Dim objEntry As Entry = Nothing
                If objRegistry.TryGetValue(If(strKey, ""), objEntry) Then Return objEntry
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>Opens a connection under the key; an open key keeps its connection.</summary>
        Public Function FuncCreateConnection(ByVal strKey As String, ByVal strConn As String) As Boolean
            SyncLock objRegistry
                If objRegistry.ContainsKey(If(strKey, "")) Then Return True
                ' A screen that has not read the configuration yet gets the configured database.
                Dim objCon As New NpgsqlConnection(If(String.IsNullOrEmpty(strConn), New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr, strConn))
                objCon.Open()
                objRegistry(If(strKey, "")) = New Entry With {.Connection = objCon}
            End SyncLock
            Return True
        End Function

        ''' <summary>Starts a transaction on the key's connection; one already running is kept.</summary>
        Public Function FuncBeginTransaction(ByVal strKey As String, Optional ByVal Level As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            Dim objEntry As Entry = FnGetEntry(strKey)
            If objEntry Is Nothing Then Throw New InvalidOperationException("No connection is open for " & strKey)
            If objEntry.Transaction Is Nothing Then
                objEntry.Transaction = objEntry.Connection.BeginTransaction(CType(Level, IsolationLevel))
            End If
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal strKey As String) As Boolean
            Return FnEndTransaction(strKey, True)
        End Function

        Public Function FuncRollbackTransaction(ByVal strKey As String) As Boolean
            Return FnEndTransaction(strKey, False)
        End Function

        Private Shared Function FnEndTransaction(ByVal strKey As String, ByVal blnCommit As Boolean) As Boolean
            Dim objEntry As Entry = FnGetEntry(strKey)
            If objEntry Is Nothing OrElse objEntry.Transaction Is Nothing Then Return False
            If blnCommit Then objEntry.Transaction.Commit() Else objEntry.Transaction.Rollback()
            objEntry.Transaction = Nothing
            Return True
        End Function

        ''' <summary>Closes the key's connection; a transaction still open is rolled back.</summary>
        Public Function FuncCloseConnection(ByVal strKey As String) As Boolean
            Dim objEntry As Entry
            SyncLock objRegistry
                objEntry = FnGetEntry(strKey)
                If objEntry Is Nothing Then Return False
                objRegistry.Remove(If(strKey, ""))
            End SyncLock
            If objEntry.Transaction IsNot Nothing Then objEntry.Transaction.Rollback()
            objEntry.Connection.Close()
            Return True
        End Function

        ' The data command is run on the key's connection and inside its transaction. Values go
        ' as parameters @p0, @p1, ... in text form; the server infers their types.
        Private Function FnCommand(ByVal strKey As String, ByVal strSql As String, ByVal Values() As Object) As NpgsqlCommand
            Dim objEntry As Entry = FnGetEntry(strKey)
            If objEntry Is Nothing Then Throw New InvalidOperationException("No connection is open for " & strKey)
            Dim objCmd As New NpgsqlCommand(strSql, objEntry.Connection, objEntry.Transaction)
            For intI As Integer = 0 To Values.Length - 1
                Dim objPrm As New NpgsqlParameter("p" & intI, NpgsqlDbType.Unknown)
                If Values(intI) Is Nothing OrElse IsDBNull(Values(intI)) Then
                    objPrm.Value = DBNull.Value
                Else
                    objPrm.Value = Convert.ToString(Values(intI), Globalization.CultureInfo.InvariantCulture)
                End If
                objCmd.Parameters.Add(objPrm)
            Next
            Return objCmd
        End Function

        Public Function FuncExecDataSet(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As DataSet
            Dim dsRes As New DataSet
            Using objCmd As NpgsqlCommand = FnCommand(strKey, strSql, Values)
                Using objAdp As New NpgsqlDataAdapter(objCmd)
                    objAdp.Fill(dsRes)
                End Using
            End Using
            Return dsRes
        End Function

        Public Function FuncExecNonQuery(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As Integer
            Using objCmd As NpgsqlCommand = FnCommand(strKey, strSql, Values)
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row as text, or Nothing when there is none.</summary>
        Public Function FuncExecScalar(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As String
            Using objCmd As NpgsqlCommand = FnCommand(strKey, strSql, Values)
                Dim objVal As Object = objCmd.ExecuteScalar()
                If objVal Is Nothing OrElse IsDBNull(objVal) Then Return Nothing
                Return Convert.ToString(objVal, Globalization.CultureInfo.InvariantCulture)
            End Using
        End Function
    End Class
End Namespace
