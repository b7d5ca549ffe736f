Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Business validations shared by the screens.</summary>
Public Class clsBLBusnValidation
    Private objTxn As New DAComCon

    ''' <summary>The branch's name as the XML of a table with BrName, "" when the branch is unknown.</summary>
    Public Function Fn_sSelBrName(ByVal strUniqueID As String, ByVal strBrID As String) As String
        Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT BrName AS ""BrName"" FROM CSH_tBranch WHERE BrID = @p0", strBrID)
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        Return ds.GetXml()
    End Function

    ''' <summary>"0" when the account is neither a customer account of the branch and product nor a general account, else "-1".</summary>
    Public Function Fn_SAM_sSelChkACNo(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Dim strCnt As String = objTxn.FuncExecScalar(strUniqueID, "SELECT (SELECT COUNT(*) FROM SAM_tAcct WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2) + (SELECT COUNT(*) FROM CSH_tGenAcct WHERE AcctID = @p2)", strBrID, strPrdID, strAcctID)
        Return If(strCnt = "0", "0", "-1")
    End Function
End Class
