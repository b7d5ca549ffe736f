Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.DAL_CASHIERS
    ''' <summary>
    ''' Data access for the cashier master CSH_tCashierEntity; every change is also kept in
    ''' CSH_tCashierEntity_His under HDU_PK_ID. Answers: (0) "-1" done, "0" not; (1) the XML.
    ''' </summary>
    Public Class DAL_CashierEntity
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objTDll As New StrManip

        ''' <summary>
        ''' Schema handed to the screen-XML parser in FnRow. It has to be set before screen XML is
        ''' passed in.
        ''' </summary>
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' The quoted aliases keep the mixed-case names in the result, since PostgreSQL folds
        ''' unquoted names to lower case. The XML these selects return therefore has the same column
        ''' names that FnRow and FnCol read back.
        ''' </summary>
        Private Const Cols As String = "BrID AS ""BrID"", CashierID AS ""CashierID"", CashierName AS ""CashierName"", PrdID AS ""PrdID"", AcctID AS ""AcctID"""

        ' The cashier row of either a screen XML or a DataSet's XML.
        Private Function FnRow(ByVal strXml As String) As DataRow
            Dim ds As DataSet = Nothing
            ' Screen XML is recognised only by the "<SCREEN" text. Anything else is read as a
            ' DataSet's XML, such as the output of the select functions below.
            If strXml.Contains("<SCREEN") Then
                objXMLMsg.FuncGetXMLString(strXml, New Collection() {}, ds, "", ScrXmlSchema)
            Else
                ds = objTDll.FnXMLToDS(strXml, "")
            End If
            ' Only the first row counts. The XML must hold a CSH_tCashierEntity table with at
            ' least one row, or this line throws.
            Return ds.Tables("CSH_tCashierEntity").Rows(0)
        End Function

        Private Shared Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            ' Absent columns and DB nulls both become Nothing, so a field the XML lacks is passed
            ' on as Nothing instead of raising an error.
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return Nothing
            Return drRow(strCol)
        End Function

        Private Sub FnInsHistory(ByVal strUniqueID As String, ByVal objBrID As Object, ByVal objCashierID As Object)
            ' Copies the master row, as it stands after the change, into the history table. The
            ' insert and update functions call it only after their write, so each of their changes
            ' is followed by a matching copy.
            objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tCashierEntity_His (BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN, CrtdBy, CrtdDt, LstModBy, LstModDt, SendToEdit, Approve, Reject, RecStat, LstApprvdBy, LstApprvdDt) SELECT BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN, CrtdBy, CrtdDt, LstModBy, LstModDt, SendToEdit, Approve, Reject, RecStat, LstApprvdBy, LstApprvdDt FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", objBrID, objCashierID)
        End Sub

        ''' <summary>"-1" when the account may not be a cashier's cash account (it is a general account such as the vault's), else "0".</summary>
        Public Function Fn_CSH_tChkCshAcctID(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strAcctID As String) As String
            ' Any row in CSH_tGenAcct with this account makes the count non-zero; for example, "1"
            ' gives "-1". The count is compared as text, so only exactly "0" answers "0".
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tGenAcct WHERE AcctID = @p0", strAcctID) = "0", "0", "-1")
        End Function

        ''' <summary>Stores a new cashier, approved when strRecordModStatus is "Y".</summary>
        Public Function FuncsCSHInsCashMasDet(ByVal strUniqueID As String, ByVal strXml As String, ByVal strRecordModStatus As String, ByVal AllowOverride As Boolean) As String()
            Dim dr As DataRow = FnRow(strXml)
            ' AuthYN is "Y" only when strRecordModStatus is exactly "Y". Any other value, empty
            ' included, stores "N".
            objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tCashierEntity (BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN, CrtdBy, CrtdDt, SendToEdit, Approve, Reject, LstApprvdBy, LstApprvdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                FnCol(dr, "BrID"), FnCol(dr, "CashierID"), FnCol(dr, "CashierName"), FnCol(dr, "PrdID"), FnCol(dr, "AcctID"), FnCol(dr, "CyID"), If(strRecordModStatus = "Y", "Y", "N"),
                FnCol(dr, "CrtdBy"), FnCol(dr, "CrtdDt"), FnCol(dr, "SendToEdit"), FnCol(dr, "Approve"), FnCol(dr, "Reject"), FnCol(dr, "LstApprvdBy"), FnCol(dr, "LstApprvdDt"))
            ' The history copy is read back from the row just inserted, so it holds the same
            ' values.
            FnInsHistory(strUniqueID, FnCol(dr, "BrID"), FnCol(dr, "CashierID"))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' Changes a stored cashier by action: "N" modifies it at once; "Y" marks it as waiting for
        ''' the authorization of a queued change; "A" writes the approved version; "R" marks it
        ''' rejected; "D" marks it for deletion.
        ''' </summary>
        Public Function FuncsCSHUpdCashMasDet(ByVal strUniqueID As String, ByVal strXml As String, ByVal AllowOverride As Boolean, ByVal strAction As String, ByVal strRecordModStatus As String) As String()
            Dim dr As DataRow = FnRow(strXml)
            Dim strSql As String
            ' Each statement uses only the parameters it names, although all nine values are
            ' always passed; for example, "Y" uses just @p0 and @p1. Any action not listed, "D"
            ' included, falls to Case Else.
            Select Case strAction
                Case "N"
                    strSql = "UPDATE CSH_tCashierEntity SET CashierName = @p2, PrdID = @p3, AcctID = @p4, LstModBy = @p5, LstModDt = @p6 WHERE BrID = @p0 AND CashierID = @p1"
                Case "A"
                    ' Approval writes the edited fields and resets the flags, leaving LstModBy and
                    ' LstModDt as they were.
                    strSql = "UPDATE CSH_tCashierEntity SET CashierName = @p2, PrdID = @p3, AcctID = @p4, AuthYN = 'Y', SendToEdit = 'N', Approve = 'Y', Reject = 'N', LstApprvdBy = @p7, LstApprvdDt = @p8 WHERE BrID = @p0 AND CashierID = @p1"
                Case "Y"
                    ' "Y" leaves the data untouched. It only flags SendToEdit, which
                    ' Fn_CSH_sSelRecStatEnt reports.
                    strSql = "UPDATE CSH_tCashierEntity SET SendToEdit = 'Y' WHERE BrID = @p0 AND CashierID = @p1"
                Case "R"
                    strSql = "UPDATE CSH_tCashierEntity SET Reject = 'Y', SendToEdit = 'N' WHERE BrID = @p0 AND CashierID = @p1"
                Case Else
                    strSql = "UPDATE CSH_tCashierEntity SET RecStat = 'D' WHERE BrID = @p0 AND CashierID = @p1"
            End Select
            ' DataTable column lookups ignore case, so "LSTMODBY" finds a LstModBy column from the
            ' XML.
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, strSql, FnCol(dr, "BrID"), FnCol(dr, "CashierID"), FnCol(dr, "CashierName"), FnCol(dr, "PrdID"), FnCol(dr, "AcctID"),
                FnCol(dr, "LSTMODBY"), FnCol(dr, "LSTMODDT"), FnCol(dr, "LstApprvdBy"), FnCol(dr, "LstApprvdDt"))
            ' When no row matches, no history is written and the answer is "0".
            If intRows = 0 Then Return New String() {"0", "", ""}
            FnInsHistory(strUniqueID, FnCol(dr, "BrID"), FnCol(dr, "CashierID"))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Opens the approved cashier's cash balance (kept when it is open already).</summary>
        Public Function Fn_CSH_sBaln_INS(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strUserID As String) As String()
            ' When the insert conflicts with an existing balance row, nothing is written, and the
            ' answer is "-1" either way.
            objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tCshBaln (BrID, PrdID, AcctID, OpenDt, CrtdBy) VALUES (@p0, @p1, @p2, @p3, @p4) ON CONFLICT DO NOTHING", strBrID, strPrdID, strAcctID, strBusnDt, strUserID)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The cashier's modification state (SendToEdit, LstModBy, LstModDt); "0" when there is no such cashier.</summary>
        Public Function Fn_CSH_sSelRecStatEnt(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCashierID As String, ByVal strCyID As String) As String()
            ' COALESCE supplies defaults so the XML always carries all three values. A cashier
            ' never sent to edit shows "N", and an unset modifier or date shows as empty text.
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT COALESCE(SendToEdit, 'N') AS ""SendToEdit"", COALESCE(LstModBy, '') AS ""LstModBy"", COALESCE(LstModDt, '') AS ""LstModDt"" FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", strBrID, strCashierID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            ' Unlike the two select functions below it, this one answers "0" without XML when the
            ' key is missing.
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>The stored cashier of the key (branch, cashier) as table CSH_tCashierEntity; no row when there is none.</summary>
        Public Function FuncCSHSelCashMasDet(ByVal strUniqueID As String, ByVal colParam As Collection, ByVal strLang As String) As String()
            ' Collection is 1-based: item 1 is the branch and item 2 the cashier. The answer is
            ' "-1" even when no row matches.
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT " & Cols & " FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", colParam(1), colParam(2))
            ' The rename lets FnRow find this table when the XML is passed back to the insert or
            ' update functions.
            ds.Tables(0).TableName = "CSH_tCashierEntity"
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>A history row by HDU_PK_ID as table CSH_tCashierEntity.</summary>
        Public Function FuncCSHSelGetCashMasDet(ByVal strUniqueID As String, ByVal colPKParam As Collection) As String()
            ' HDU_PK_ID is cast to text so it compares with the string key. CyID and AuthYN are
            ' added to the usual columns.
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT " & Cols & ", CyID AS ""CyID"", AuthYN AS ""AuthYN"" FROM CSH_tCashierEntity_His WHERE HDU_PK_ID::text = @p0", colPKParam(1))
            ds.Tables(0).TableName = "CSH_tCashierEntity"
            ' Here the first answer reports whether the history row exists: "0" when none matched,
            ' else "-1".
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), ds.GetXml(), ""}
        End Function

        Public Function FuncsCSHDelCashMasDet(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCashierID As String) As String()
            ' Removes the master row only, with no history copy. "0" tells that no row matched.
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", strBrID, strCashierID)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function
    End Class
End Namespace
