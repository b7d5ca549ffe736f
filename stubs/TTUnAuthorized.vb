' Stand-in for the maker's WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized: the maker-checker rules.
' FRW_tScrApprv says which menus need a second person's authorization; FRW_tUnAuth queues the
' screen XML of an entry waiting for it, under menu, key and branch.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>Whether the menu needs authorization: (0) "0" no, "1" yes.</summary>
        Public Function FnChkApprv(ByVal strUniqueID As String, ByVal strMnuID As String) As String()
            Dim strReq As String = objTxn.FuncExecScalar(strUniqueID, "SELECT ApprvReq FROM FRW_tScrApprv WHERE MnuID = @p0", strMnuID)
            Return New String() {If(strReq = "Y", "1", "0"), "", ""}
        End Function

        Private Function FnPending(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String) As DataRow
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT ScrXml, CrtdBy FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrKey = @p1 AND BrID = @p2", strMnuID, strScrKey, strBrID)
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0).Rows(0)
        End Function

        ' The queued screen XML as the first column of a one-row table, then name/value pairs.
        Private Shared Function FnXmlTable(ByVal strScrXml As String, ByVal ParamArray strMore() As String) As String
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            dt.Columns.Add("ScrXml")
            For intI As Integer = 0 To strMore.Length - 1 Step 2
                dt.Columns.Add(strMore(intI))
            Next
            Dim dr As DataRow = dt.NewRow()
            dr(0) = strScrXml
            For intI As Integer = 0 To strMore.Length - 1 Step 2
                dr(intI \ 2 + 1) = strMore(intI + 1)
            Next
            dt.Rows.Add(dr)
            Return ds.GetXml()
        End Function

        ''' <summary>What waits for the key: (0) "0" nothing, "-1" an entry, (1) its screen XML.</summary>
        Public Function FnFetchFrmUnAuth(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String) As String()
            Dim drRow As DataRow = FnPending(strUniqueID, strMnuID, strScrKey, strBrID)
            If drRow Is Nothing Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXmlTable(CStr(drRow("ScrXml"))), ""}
        End Function

        Public Function FnInsertUnAuth(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String, ByVal strRecStat As String, ByVal strUserID As String, ByVal strDate As String, ByVal strXml As String) As String()
            Dim strID As String = objTxn.FuncExecScalar(strUniqueID, "INSERT INTO FRW_tUnAuth (MnuID, ScrKey, BrID, RecStat, ScrXml, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING HDU_PK_ID", strMnuID, strScrKey, strBrID, strRecStat, If(strXml, ""), strUserID, strDate)
            Return New String() {"-1", strID, ""}
        End Function

        Public Function FnUpdateUnAuth(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String, ByVal strRecStat As String, ByVal strXml As String, ByVal strUserID As String, ByVal strDate As String) As String()
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE FRW_tUnAuth SET ScrXml = @p3, CrtdBy = @p4, CrtdDt = @p5 WHERE MnuID = @p0 AND ScrKey = @p1 AND BrID = @p2", strMnuID, strScrKey, strBrID, If(strXml, ""), strUserID, strDate)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>
        ''' Approval of the key's queued entry: (0) "1" go ahead, (1) the queued screen XML with the
        ''' approver and date (LstApprvdBy, LstApprvdDt); "4" nothing waits; "3" the approver entered it.
        ''' </summary>
        Public Function FnApprove(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String, ByVal strUserID As String, ByVal strDate As String) As String()
            Dim drRow As DataRow = FnPending(strUniqueID, strMnuID, strScrKey, strBrID)
            If drRow Is Nothing Then Return New String() {"4", "", ""}
            If String.Equals(CStr(drRow("CrtdBy") & ""), strUserID, StringComparison.OrdinalIgnoreCase) Then Return New String() {"3", "", ""}
            Return New String() {"1", FnXmlTable(CStr(drRow("ScrXml")), "LstApprvdBy", strUserID, "LstApprvdDt", strDate), ""}
        End Function

        Public Function FnDeleteUnAuth(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String) As String()
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrKey = @p1 AND BrID = @p2", strMnuID, strScrKey, strBrID)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Rejection drops the key's queued entry.</summary>
        Public Function FnReject(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String) As String()
            Return FnDeleteUnAuth(strUniqueID, strMnuID, strScrKey, strBrID)
        End Function

        ''' <summary>A queued entry by HDU_PK_ID, its screen XML as the first column.</summary>
        Public Function FnGETUnAuth(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            Dim strXml As String = objTxn.FuncExecScalar(strUniqueID, "SELECT ScrXml FROM FRW_tUnAuth WHERE HDU_PK_ID::text = @p0", strPKID)
            If strXml Is Nothing Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXmlTable(strXml), ""}
        End Function

        ' The entry an approval XML (a HeaderDetail row: ScrID, OprtnID, BrID, InsGrpID, BusnDt,
        ' TxnSrc, CrtdDt, CrtdBy) names, as that row.
        Private Shared Function FnTxnRow(ByVal strApprXml As String) As DataRow
            Return New TTDeveloper.StrManip().FnXMLToDS(strApprXml, "").Tables(0).Rows(0)
        End Function

        Private Const strTxnKey As String = " WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnDt = CSH_fDt(@p2)"

        ''' <summary>Whether the entry needs authorization, as one of its operations ("|" between them) does: (0) "0" no, "-1" yes.</summary>
        Public Function FnChkApprvTXN(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strApprXml)
            Dim strReq As String = objTxn.FuncExecScalar(strUniqueID, "SELECT ApprvReq FROM FRW_tTxnApprv WHERE ApprvReq = 'Y' AND OprtnID = ANY (string_to_array(@p0, '|')) LIMIT 1", drTxn("OprtnID"))
            Return New String() {If(strReq = "Y", "-1", "0"), "", ""}
        End Function

        ''' <summary>Queues the entry for authorization; (1) its HDU_PK_ID.</summary>
        Public Function FnInsertUnauthTxn(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strApprXml)
            Dim strID As String = objTxn.FuncExecScalar(strUniqueID, "INSERT INTO FRW_tUnAuthTxn (ScrID, OprtnID, BrID, InsGrpID, BusnDt, TxnSrc, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, CSH_fDt(@p4), @p5, @p6, @p7) RETURNING HDU_PK_ID",
                drTxn("ScrID"), drTxn("OprtnID"), drTxn("BrID"), drTxn("InsGrpID"), drTxn("BusnDt"), drTxn("TxnSrc"), drTxn("CrtdBy"), drTxn("CrtdDt"))
            Return New String() {"-1", strID, ""}
        End Function

        ''' <summary>Approval of the queued entry: (0) "1" go ahead; "4" nothing waits; "3" the approver entered it.</summary>
        Public Function FnApproveTXN(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strApprXml)
            Dim strBy As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COALESCE(CrtdBy, '') FROM FRW_tUnAuthTxn" & strTxnKey, drTxn("BrID"), drTxn("InsGrpID"), drTxn("BusnDt"))
            If strBy Is Nothing Then Return New String() {"4", "", ""}
            If String.Equals(strBy, CStr(drTxn("CrtdBy")), StringComparison.OrdinalIgnoreCase) Then Return New String() {"3", "", ""}
            Return New String() {"1", "", ""}
        End Function

        Public Function FnDeleteUnAuthTXN(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strApprXml)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM FRW_tUnAuthTxn" & strTxnKey, drTxn("BrID"), drTxn("InsGrpID"), drTxn("BusnDt"))
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Rejection drops the queued entry.</summary>
        Public Function FnRejectTXN(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Return FnDeleteUnAuthTXN(strUniqueID, strApprXml)
        End Function

        ''' <summary>A queued entry by HDU_PK_ID: a row of OprtnID, InsGrpID and BusnDt; the XML carries its schema, so none found still parses to the table.</summary>
        Public Function FnGETUnAuthTXN(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT OprtnID AS ""OprtnID"", InsGrpID AS ""InsGrpID"", BusnDt AS ""BusnDt"" FROM FRW_tUnAuthTxn WHERE HDU_PK_ID::text = @p0", strPKID)
            Dim swXml As New StringWriter
            ds.WriteXml(swXml, XmlWriteMode.WriteSchema)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), swXml.ToString(), ""}
        End Function
    End Class
End Namespace
