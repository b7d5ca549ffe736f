Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONO.DAL_WELNONO
    ''' <summary>Shared screen services of the module: record status and list items.</summary>
    Public Class clsWELNONO
        Private objTxn As New DAComCon
        Private objBnkSysGen As New WELNONOGEN.clsWELNONOGEN

        ''' <summary>
        ''' Puts the record status the screen shows into the session: EVRECSTATUS "U" while an entry
        ''' of the menu and key waits in the authorization queue, else "A"; evApprove and evReject
        ''' say whether those actions are offered.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUniqueID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrKey As String, ByRef Coln() As Collection, ByVal strMode As String, ByVal strBrID As String, ByVal strApprove As String, ByVal strReject As String) As String()
            ' Callers may have closed the request's connection already; the caller's Finally closes this one.
            objTxn.FuncCreateConnection(strUniqueID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Return FnPutRecStatus(objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrKey = @p1", strMnuID, strScrKey), Coln, strApprove, strReject)
        End Function

        ' EVRECSTATUS "U" while something waits in the queue, else "A"; and the approve and reject flags.
        Private Function FnPutRecStatus(ByVal strPending As String, ByRef Coln() As Collection, ByVal strApprove As String, ByVal strReject As String) As String()
            Dim strStatus As String = If(strPending = "0", "A", "U")
            objBnkSysGen.FnChngEntColValues(Coln, "EVRECSTATUS", strStatus)
            objBnkSysGen.FnChngEntColValues(Coln, "evApprove", strApprove)
            objBnkSysGen.FnChngEntColValues(Coln, "evReject", strReject)
            Return New String() {"-1", strStatus, ""}
        End Function

        ''' <summary>
        ''' Puts the record status of a cashier transaction entry into the session: EVRECSTATUS "U"
        ''' while the entry named by the approval XML waits in the authorization queue, else "A"; and
        ''' evApprove, evReject.
        ''' </summary>
        Public Function FnReturnRecStatusTxn(ByVal strUniqueID As String, ByVal strLang As String, ByVal strApprXml As String, ByRef Coln() As Collection, ByVal strApprove As String, ByVal strReject As String) As String()
            Dim drTxn As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strApprXml, "").Tables(0).Rows(0)
            objTxn.FuncCreateConnection(strUniqueID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                Return FnPutRecStatus(objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM FRW_tUnAuthTxn WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnDt = CSH_fDt(@p2)", drTxn("BrID"), drTxn("InsGrpID"), drTxn("BusnDt")), Coln, strApprove, strReject)
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' The charges of the account's product under a settlement head, with the period the account
        ''' has been open up to the business date (Yrs, Mnths, Days); "" when there are none. Runs on
        ''' the caller's connection.
        ''' </summary>
        Public Function Fn_SAM_sGetChrgs(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetlmnt As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT c.PrdChrgID AS ""PrdChrgID"", c.Amt AS ""Amt"", date_part('year', p.Age) AS ""Yrs"", date_part('month', p.Age) AS ""Mnths"", date_part('day', p.Age) AS ""Days"", c.CalcDays AS ""CalcDays"" FROM SAM_tPrdChrg c JOIN SAM_tAcct a ON a.PrdID = c.PrdID CROSS JOIN LATERAL (SELECT age(CSH_fDt(@p3)::date, a.OpenDt::date) AS Age) p WHERE c.PrdID = @p0 AND c.SetlmntID = @p1 AND a.BrID = @p2 AND a.AcctID = @p4 ORDER BY c.PrdChrgID", strPrdID, strSetlmnt, strBrID, strBusnDt, strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.DataSetName = "NewDataSet"
            Return ds.GetXml()
        End Function

        ''' <summary>Nothing to prepare: list items open their connection as they need it.</summary>

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The items of a list by purpose: BRANCH the branches; CSHID the cashiers of a branch
        ''' (@p_OprBrID); BSOPR the operations of a menu (@p_MnuID), an ABB menu's being its home
        ''' menu's. The values come in colValues, their parameter names in colNames.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colNames As Collection) As DataSet
            Dim dicPrm As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If colValues IsNot Nothing AndAlso colNames IsNot Nothing Then
                For intI As Integer = 1 To Math.Min(colValues.Count, colNames.Count)
                    dicPrm(CStr(colNames(intI))) = colValues(intI)
                Next
            End If
            Dim dsList As DataSet
            objTxn.FuncCreateConnection(strUniqueID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                Select Case strPurpose
                    Case "BRANCH"
                        dsList = objTxn.FuncExecDataSet(strUniqueID, "SELECT BrID AS ""ID"", BrName AS ""Name"" FROM CSH_tBranch ORDER BY BrID")
                    Case "CSHID"
                        dsList = objTxn.FuncExecDataSet(strUniqueID, "SELECT CashierID AS ""ID"", COALESCE(CashierName, CashierID) AS ""Name"" FROM CSH_tCashierEntity WHERE BrID = @p0 AND AuthYN = 'Y' ORDER BY CashierID", If(dicPrm.ContainsKey("@p_OprBrID"), dicPrm("@p_OprBrID"), Nothing))
                    Case "BSOPR"
                        dsList = objTxn.FuncExecDataSet(strUniqueID, "SELECT OprtnID AS ""ID"", OprtnName AS ""Name"" FROM SAM_tOprtn WHERE MnuID = @p0 OR MnuID || '_ABB' = @p0 ORDER BY OprtnID", If(dicPrm.ContainsKey("@p_MnuID"), dicPrm("@p_MnuID"), Nothing))
                    Case Else
                        dsList = New DataSet
                End Select
            Finally
                ' The screens that ask for lists open no connection of their own.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
            dsList.DataSetName = "LIST"
            If dsList.Tables.Count > 0 Then dsList.Tables(0).TableName = "ITEM"
            Return dsList
        End Function
    End Class
End Namespace
