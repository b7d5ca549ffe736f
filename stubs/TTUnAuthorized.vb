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

        ''' <summary>What waits for the key: (0) "0" nothing, "1" an entry, (1) its screen XML.</summary>
        Public Function FnFetchFrmUnAuth(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String) As String()
            Dim drRow As DataRow = FnPending(strUniqueID, strMnuID, strScrKey, strBrID)
            If drRow Is Nothing Then Return New String() {"0", "", ""}
            Return New String() {"1", FnXmlTable(CStr(drRow("ScrXml"))), ""}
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
    End Class
End Namespace
