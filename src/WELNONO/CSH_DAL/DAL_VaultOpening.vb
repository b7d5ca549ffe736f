Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.WELNONO.CSH_DAL
    ''' <summary>
    ''' Data access for vault opening: the day's vault status in CSH_tVaultDetls, each change also
    ''' kept in CSH_tVaultDetls_His under HDU_PK_ID. The vault account and denomination lookups are
    ''' the denomination view's.
    ''' </summary>
    Public Class DAL_VaultOpening
        Inherits WELNONO.CASHIERS.DAL.DAL_CSHDenmView
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objTDll As New StrManip
        Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

        Private Const strCols As String = "BrID AS ""BrId"", BusnsDt AS ""BusnsDt"", Status AS ""Status"", CrtdBy AS ""CRTDBY"", CrtdDt AS ""CRTDDT"", LstModBy AS ""LSTMODBY"", LstModDt AS ""LSTMODDT"", LstApprvdBy AS ""LSTAPPRVDBY"", LstApprvdDt AS ""LSTAPPRVDDT"", Approve AS ""APPROVE"", Reject AS ""REJECT"", SendToEdit AS ""SENDTOEDIT"""

        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return Nothing
            Return drRow(strCol)
        End Function

        Private Function FnMessage(ByVal strMsgID As String) As String
            Return objXMLMsg.FuncAppendMessage("", strMsgID, "Process", objTDll.FNReadResource(strMsgID, "", "MSG"), "")
        End Function

        ''' <summary>Keeps the day's stored row in the history.</summary>
        Friend Sub FnInsHistory(ByVal strUniqueID As String, ByVal strBrID As Object, ByVal strBusnsDt As Object)
            objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tVaultDetls_His (BrID, BusnsDt, Status, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit) SELECT BrID, BusnsDt, Status, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit FROM CSH_tVaultDetls WHERE BrID = @p0 AND BusnsDt = @p1", strBrID, strBusnsDt)
        End Sub

        ''' <summary>
        ''' Stores the day's status row of the screen XML, under the session's branch and date where
        ''' the row leaves them blank, as FnchkStat checked: (0) "-1", (1) P020 when approved, P006
        ''' when it waits for authorization.
        ''' </summary>
        Public Function FNCSH_sStatus_INS(ByVal strUniqueID As String, ByVal strScrXml As String, ByVal AllowOverride As Boolean) As String()
            Dim Coln() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strScrXml, Coln, ds, "")
            Dim drRow As DataRow = ds.Tables("CSH_tVaultDetls").Rows(0)
            If FnCol(drRow, "BrId") & "" = "" Then drRow("BrId") = objBnkSysGen.FnRtnEntColValue(Coln, "evBrId")
            If FnCol(drRow, "BusnsDt") & "" = "" Then drRow("BusnsDt") = objBnkSysGen.FnRtnEntColValue(Coln, "evBusnsDt")
            objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tVaultDetls (BrID, BusnsDt, Status, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                FnCol(drRow, "BrId"), FnCol(drRow, "BusnsDt"), FnCol(drRow, "Status"), FnCol(drRow, "CRTDBY"), FnCol(drRow, "CRTDDT"), FnCol(drRow, "LSTAPPRVDBY"), FnCol(drRow, "LSTAPPRVDDT"), FnCol(drRow, "APPROVE"), FnCol(drRow, "REJECT"), FnCol(drRow, "SENDTOEDIT"))
            FnInsHistory(strUniqueID, FnCol(drRow, "BrId"), FnCol(drRow, "BusnsDt"))
            Return New String() {"-1", FnMessage(If(CStr(FnCol(drRow, "APPROVE")) = "Y", "P020", "P006")), ""}
        End Function

        ''' <summary>Updates the stored row of the day from the DataSet XML: (0) "-1" with P001, "0" with V017 when no row is stored.</summary>
        Public Function Fn_CSH_tVaultDetls_UPD(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strDBXml As String, ByVal AllowOverride As Boolean) As String()
            Dim drRow As DataRow = objTDll.FnXMLToDS(strDBXml, "").Tables("CSH_tVaultDetls").Rows(0)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tVaultDetls SET Status = @p2, LstModBy = @p3, LstModDt = @p4, LstApprvdBy = @p5, LstApprvdDt = @p6, Approve = @p7, Reject = @p8, SendToEdit = @p9 WHERE BrID = @p0 AND BusnsDt = @p1",
                FnCol(drRow, "BrId"), FnCol(drRow, "BusnsDt"), FnCol(drRow, "Status"), FnCol(drRow, "LSTMODBY"), FnCol(drRow, "LSTMODDT"), FnCol(drRow, "LSTAPPRVDBY"), FnCol(drRow, "LSTAPPRVDDT"), FnCol(drRow, "APPROVE"), FnCol(drRow, "REJECT"), FnCol(drRow, "SENDTOEDIT"))
            If intRows = 0 Then Return New String() {"0", FnMessage("V017"), ""}
            FnInsHistory(strUniqueID, FnCol(drRow, "BrId"), FnCol(drRow, "BusnsDt"))
            Return New String() {"-1", FnMessage("P001"), ""}
        End Function

        Private Function FnSelect(ByVal strUniqueID As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As String()
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, strSql, Values)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"-1", "", ""}
            ds.DataSetName = "NewDataSet"
            Return New String() {"1", objTDll.FnDSToXML(ds), ""}
        End Function

        ''' <summary>The day's status row: (0) "1" with its XML, "-1" when none is stored.</summary>
        Public Function FnCsh_sSelStatView(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strBusnsDt As String) As String()
            Return FnSelect(strUniqueID, "SELECT " & strCols & " FROM CSH_tVaultDetls WHERE BrID = @p0 AND BusnsDt = @p1", strBrID, strBusnsDt)
        End Function

        ''' <summary>A history row by HDU_PK_ID: (0) "1" with its XML, "-1" when there is none.</summary>
        Public Function FnCsh_sSelStatHis(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            If Not IsNumeric(strPKID) Then Return New String() {"-1", "", ""}
            Return FnSelect(strUniqueID, "SELECT " & strCols & " FROM CSH_tVaultDetls_His WHERE HDU_PK_ID = CAST(@p0 AS integer)", strPKID)
        End Function
    End Class
End Namespace
