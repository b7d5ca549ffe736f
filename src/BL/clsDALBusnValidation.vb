''' <summary>
''' Business validation of the items of one operation (ITEMDET rows): a positive amount, an operation
''' of the menu, and at the counter an open account. Answers (0) "-1", or "0" and (1) rows of ERRORNO,
''' CTRL and VALUE.
''' </summary>
Public Class clsDALBusnValidation
    Private objDalTxn As New DAL.DAL_CSHInstLdgr

    Public Function Fn_SAM_sBusnsValdn(ByVal strUniqueID As String, ByVal strItemXML As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Dim dsErr As New DataSet("NewDataSet")
        Dim dtErr As DataTable = dsErr.Tables.Add("ERR")
        dtErr.Columns.Add("ERRORNO")
        dtErr.Columns.Add("CTRL")
        dtErr.Columns.Add("VALUE")
        Dim dsItems As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strItemXML, "")
        If dsItems.Tables.Count = 0 Then
            dtErr.Rows.Add("V017", "OprID", "")
        Else
            For Each drItem As DataRow In dsItems.Tables(0).Rows
                Dim strAmt As String = If(drItem.Table.Columns.Contains("TxnAmount"), drItem("TxnAmount") & "", "")
                If Not IsNumeric(strAmt) OrElse CDbl(strAmt) <= 0 Then dtErr.Rows.Add("V002", "TxnAmount", strAmt)
                If objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, drItem("OprID") & "", strMnuID)(0) <> "-1" Then dtErr.Rows.Add("V002", "OprID", drItem("OprID") & "")
                If strMnuID.StartsWith("HM4") OrElse strMnuID.StartsWith("HM5") Then
                    Dim strStat() As String = objDalTxn.Fn_SAM_sValdAcctStat(strUniqueID, drItem("OprID") & "", drItem("BrID") & "", drItem("PrdID") & "", drItem("AcctID") & "", strMnuID, strOprBrID)
                    If strStat(0) <> "-1" Then dsErr.Merge(New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strStat(1), ""))
                End If
            Next
        End If
        If dtErr.Rows.Count = 0 Then Return New String() {"-1", "", ""}
        Return New String() {"0", dsErr.GetXml(), ""}
    End Function
End Class
