Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDenomination

Namespace DAL
    ''' <summary>
    ''' Data access for the denomination view. Every call runs on the connection opened under the
    ''' request's unique id. Single values come back as text, "0" when none is found; detail and
    ''' sum calls answer (0) "-1" or "0" and (1) the XML.
    ''' </summary>
    Public Class DAL_CSHDenmView
        Private objTxn As New DAComCon
        Private objDenom As New clsDenomination

        ''' <summary>Whether denominations are asked for ("Y"/"N") under a setting key; "N" when none is stored.</summary>
        Public Function Fn_CSH_sISDenmReq(ByVal strUniqueID As String, ByVal strReqID As String) As String
            Dim strVal As String = objTxn.FuncExecScalar(strUniqueID, "SELECT IsDenmReq FROM CSH_tDenmReq WHERE ReqID = @p0", strReqID)
            Return If(strVal, "N")
        End Function

        ''' <summary>The cash account of a cashier in the cashier master.</summary>
        Public Function Fn_CSH_sSelVaultAcctID(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCshrID As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT AcctID FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", strBrID, strCshrID), "0")
        End Function

        ''' <summary>The general account of an account type, "VLT" for the vault.</summary>
        Public Function Fn_CSH_sSelGenVaultAC(ByVal strUniqueID As String, ByVal strAcctType As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT AcctID FROM CSH_tGenAcct WHERE AcctType = @p0", strAcctType), "0")
        End Function

        ''' <summary>The cashier's latest instrument group of the day in the cash details, of one record type or, with "", of any.</summary>
        Public Function Fn_CSH_sSelCSHInsGrpID(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCshrID As String, ByVal strBusnDt As String, ByVal strRecType As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT InsGrpID FROM CSH_tCshDetl WHERE BrID = @p0 AND CshrID = @p1 AND BusnDt = CSH_fDt(@p2) AND (@p3 = '' OR RecType = @p3) ORDER BY CshDetlID DESC LIMIT 1", strBrID, strCshrID, strBusnDt, If(strRecType, "")), "0")
        End Function

        Public Function Fn_CSH_sSelCSHDenmDetls(ByVal strUniqueID As String, ByVal strType As String, ByVal strInsGrp As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Return objDenom.FnGetDenomXml(strUniqueID, strType, strInsGrp, strBrID, strBusnDt)
        End Function

        Public Function Fn_CSH_sSelVaultDenmDetls(ByVal strUniqueID As String, ByVal strType As String, ByVal strAcctID As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Return objDenom.FnGetDenomXml(strUniqueID, strType, strAcctID, strBrID, strBusnDt)
        End Function

        ''' <summary>Cash held by currency (received less issued), rows of CyID and Total; "-1" also when there are none.</summary>
        Public Function Fn_CSH_sSelCSHDenomSum(ByVal strUniqueID As String, ByVal strType As String, ByVal strInsGrp As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Dim dsSum As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT CyID AS ""CyID"", SUM(RecdAmt - IssdAmt) AS ""Total"" FROM CSH_tDenomDetl WHERE DenomType = @p0 AND RefID IN (SELECT CSH_fCounterGrps(@p1, @p2, @p3)) AND BrID = @p2 AND BusnDt = @p3 GROUP BY CyID ORDER BY CyID", strType, strInsGrp, strBrID, strBusnDt)
            If dsSum.Tables(0).Rows.Count = 0 Then Return New String() {"-1", "", ""}
            dsSum.DataSetName = "NewDataSet"
            Return New String() {"-1", dsSum.GetXml(), ""}
        End Function

        Public Function Fn_CSH_sSelVaultDenomSum(ByVal strUniqueID As String, ByVal strType As String, ByVal strAcctID As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Return Fn_CSH_sSelCSHDenomSum(strUniqueID, strType, strAcctID, strBrID, strBusnDt)
        End Function
    End Class
End Namespace
