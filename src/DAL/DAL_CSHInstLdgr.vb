Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL
    ''' <summary>
    ''' Data access of the cashier transactions screens: operations and their GL heads, accounts and
    ''' their dues, the instrument ledger CSH_tInstLdgr with its history, and the cashier's cash
    ''' details. Calls run on the request's connection (its unique id); dates may come as yyyy-mm-dd
    ''' or dd-mm-yyyy. Arrays answer (0) "-1" found or done, "0" not, and (1) the XML or the value;
    ''' checks answer "-1" when passed, else the id of their message.
    ''' </summary>
    Public Class DAL_CSHInstLdgr
        Inherits DAL_CSHDenmView
        Private objTxn As New DAComCon

        ' An entry: the instrument group of a branch and day.
        Private Const strGrpKey As String = " OprBrID = @p0 AND InsGrpID::text = @p1 AND BusnDt = CSH_fDt(@p2)"

        Private Function FnSel(ByVal strUniqueID As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As String()
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, strSql, Values)
            ds.DataSetName = "NewDataSet"
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), ds.GetXml(), ""}
        End Function

        Private Function FnScalar(ByVal strUniqueID As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As String()
            Dim strVal As String = objTxn.FuncExecScalar(strUniqueID, strSql, Values)
            Return New String() {If(strVal Is Nothing, "0", "-1"), If(strVal, ""), ""}
        End Function

        ' The first item of a BO XML ("|" between operations), as a row.
        Private Function FnFirstItem(ByVal strBsnsXML As String) As DataRow
            Return New StrManip().FnXMLToDS(strBsnsXML.Split("|"c)(0), "").Tables(0).Rows(0)
        End Function

#Region "Operations"
        Public Function Fn_SAM_sSelOprtnType(ByVal strUniqueID As String, ByVal strOprID As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT OprtnType FROM SAM_tOprtn WHERE OprtnID = @p0", strOprID), "")
        End Function

        ''' <summary>The operation's product, name and whether dues are shown; an operation of an ABB menu is also its home menu's.</summary>
        Public Function Fn_SAM_sSelOprtnPrdID(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strMnuID As String) As String()
            Return FnSel(strUniqueID, "SELECT COALESCE(PrdID, '') AS ""PrdID"", OprtnName AS ""OprtnName"", ShowApprop AS ""ShowApprop"" FROM SAM_tOprtn WHERE OprtnID = @p0 AND (MnuID = @p1 OR MnuID || '_ABB' = @p1)", strOprID, strMnuID)
        End Function

        ''' <summary>The operation a menu posts with (cash opening, cash closure).</summary>
        Public Function Fn_SAM_sSelOperation(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Return FnSel(strUniqueID, "SELECT OprtnID AS ""OprtnID"", OprtnName AS ""OprtnName"" FROM SAM_tOprtn WHERE MnuID = @p0 ORDER BY OprtnID LIMIT 1", strMnuID)
        End Function

        ''' <summary>The GL heads of the operation, main head first.</summary>
        Public Function Func_sSelOprsOptions(ByVal strUniqueID As String, ByVal strOprID As String) As String()
            Return FnSel(strUniqueID, "SELECT GLHeadName AS ""GLHeadName"" FROM SAM_tOprtnOptn WHERE OprtnID = @p0 ORDER BY MainHead DESC, SlNo, GLHeadName", strOprID)
        End Function

        Public Function Fn_SAM_sSelOprsOptions(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Return Func_sSelOprsOptions(strUniqueID, strOprID)
        End Function

        ''' <summary>The settlement head whose charges the operation applies.</summary>
        Public Function Fn_SAM_sGetSetlmnt(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strOprID As String) As String()
            Return FnScalar(strUniqueID, "SELECT SetlmntID FROM SAM_tOprtn WHERE OprtnID = @p0 AND SetlmntID <> ''", strOprID)
        End Function

        Public Function Fn_SAM_sGetCshExBOID(ByVal strUniqueID As String, ByVal strOprID As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT CshExBO FROM SAM_tOprtn WHERE OprtnID = @p0", strOprID), "N")
        End Function

        Public Function Fn_DEP_sChkRDOprtn(ByVal strUniqueID As String, ByVal strOprID As String) As String
            Return If(objTxn.FuncExecScalar(strUniqueID, "SELECT IsRD FROM SAM_tOprtn WHERE OprtnID = @p0", strOprID), "N")
        End Function

        ''' <summary>(1) "Y" when the amount may be entered straight after the account.</summary>
        Public Function Fn_CSH_sSelEntryAllowed(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strMnuID As String) As String()
            Return FnScalar(strUniqueID, "SELECT EntryAllowed FROM SAM_tOprtn WHERE OprtnID = @p0", strOprID)
        End Function

        ''' <summary>Where an overpaid option of the operation is reversed to.</summary>
        Public Function Fn_SAM_sGetXsIntRev(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strOptnTypeID As String, ByVal strPrdID As String) As String()
            Return FnSel(strUniqueID, "SELECT COALESCE(AOprtnID, '') AS ""AOprtnID"", COALESCE(TxnProduct, '') AS ""TxnProduct"", COALESCE(TxnACNo, '') AS ""TxnACNo"", COALESCE(SetlmntID, '') AS ""SetlmntID"", COALESCE(HeadName, '') AS ""HeadName"", COALESCE(GLHeadGrp, '') AS ""GLHeadGrp"", COALESCE(VchType, '') AS ""VchType"", COALESCE(GLType, '') AS ""GLType"", COALESCE(GLHead, '') AS ""GLHead"", COALESCE(AutoCr, '') AS ""AutoCr"", COALESCE(IDHID, '') AS ""IDHID"" FROM SAM_tXsIntRev WHERE OprtnID = @p0 AND OptnTypeID = @p1 AND PrdID = @p2", strOprID, strOptnTypeID, strPrdID)
        End Function
#End Region

#Region "Accounts"
        ''' <summary>"-1" for an open account, else "0" with rows of ERRORNO, CTRL and VALUE.</summary>
        Public Function Fn_SAM_sValdAcctStat(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Dim strStatus As String = objTxn.FuncExecScalar(strUniqueID, "SELECT Status FROM SAM_tAcct WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", strBrID, strPrdID, strAcctID)
            If strStatus = "O" Then Return New String() {"-1", "", ""}
            Dim ds As New DataSet("NewDataSet")
            Dim dt As DataTable = ds.Tables.Add("ERR")
            dt.Columns.Add("ERRORNO")
            dt.Columns.Add("CTRL")
            dt.Columns.Add("VALUE")
            If strStatus Is Nothing Then dt.Rows.Add("V002", "AcctID", strAcctID) Else dt.Rows.Add("V099", "AcctID", strStatus)
            Return New String() {"0", ds.GetXml(), ""}
        End Function

        ''' <summary>The account's branch name and account name.</summary>
        Public Function FnGetDescFld(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnSel(strUniqueID, "SELECT b.BrName AS ""BrName"", a.AcctName AS ""AccountName"" FROM SAM_tAcct a JOIN CSH_tBranch b ON b.BrID = a.BrID WHERE a.BrID = @p0 AND a.PrdID = @p1 AND a.AcctID = @p2", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>(1) the account holder's customer id.</summary>
        Public Function Fn_CSH_sSelImageCusID(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnScalar(strUniqueID, "SELECT CusID FROM SAM_tAcct WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND CusID <> ''", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Penal amounts of a recurring deposit account.</summary>
        Public Function FnDEP_sGetPenalAmt(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Return FnSel(strUniqueID, "SELECT OptnTypeID AS ""OptnTypeID"", BrID AS ""BrID"", PrdID AS ""PrdID"", AcctID AS ""AcctID"", OverDueAmt AS ""OverDueAmt"", PendAmt AS ""PendAmt"", CurrDueAmt AS ""CurrDueAmt"", CurrPendingAmt AS ""CurrPendingAmt"", PrevDueAmt AS ""PrevDueAmt"", PrevPendingAmt AS ""PrevPendingAmt"" FROM DEP_tPenalAmt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", strBrID, strPrdID, strAcctID)
        End Function
#End Region

#Region "Cashier and vault"
        ' A check of the cashier's cash counter (TCSH) of the day: "-1" when it is open.
        Private Function FnCounterOpen(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCshrID As String, ByVal strBusnDt As String) As String
            Dim strCnt As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tCshDetl WHERE BrID = @p0 AND CshrID = @p1 AND BusnDt = CSH_fDt(@p2) AND RecType = 'TCSH' AND Status = 'O'", strBrID, strCshrID, strBusnDt)
            Return If(strCnt = "0", "V094", "-1")
        End Function

        ''' <summary>Whether the user may post at the counter: an authorized cashier of the branch (V095) whose counter is open (V094).</summary>
        Public Function Fn_CSH_sChkCshAcctForBO(ByVal strUniqueID As String, ByVal strUserID As String, ByVal strOprBrID As String, ByVal strCyID As String, ByVal strBusnDt As String) As String
            Dim strRes As String = Fn_CSH_sValdnOnCSHOpen(strUniqueID, strOprBrID, strUserID)
            If strRes <> "-1" Then Return strRes
            Return FnCounterOpen(strUniqueID, strOprBrID, strUserID, strBusnDt)
        End Function

        ''' <summary>Cash closure needs the cashier's counter open (V094).</summary>
        Public Function Fn_CSH_sChkCshAcctCls(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strCshrID As String, ByVal strOprBrID As String, ByVal strCyID As String, ByVal strBusnDt As String) As String
            Return FnCounterOpen(strUniqueID, strOprBrID, strCshrID, strBusnDt)
        End Function

        ''' <summary>Cash opening needs the counter not yet opened that day (V039).</summary>
        Public Function Fn_CSH_sChkCshAcctOpng(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strCshrID As String, ByVal strOprBrID As String, ByVal strCyID As String, ByVal strBusnDt As String) As String
            Dim strCnt As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tCshDetl WHERE BrID = @p0 AND CshrID = @p1 AND BusnDt = CSH_fDt(@p2) AND RecType = 'TCSH'", strOprBrID, strCshrID, strBusnDt)
            Return If(strCnt = "0", "-1", "V039")
        End Function

        ''' <summary>"-1" for an authorized cashier of the branch, else V095.</summary>
        Public Function Fn_CSH_sValdnOnCSHOpen(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strCshrID As String) As String
            Dim strCnt As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1 AND AuthYN = 'Y'", strOprBrID, strCshrID)
            Return If(strCnt = "0", "V095", "-1")
        End Function

        ''' <summary>"-1" while the branch's vault is open for the day, else P018.</summary>
        Public Function Fn_CSH_sSelVaultStatus(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strBusnDt As String) As String
            Dim strStatus As String = objTxn.FuncExecScalar(strUniqueID, "SELECT Status FROM CSH_tVaultDetls WHERE BrID = @p0 AND BusnsDt = CSH_fDt(@p1)", strOprBrID, strBusnDt)
            Return If(strStatus = "O", "-1", "P018")
        End Function

        ''' <summary>Two tables: the operation (PrdID, OprtnName, ShowApprop), then the cashier's cash account (AcctID) when there is one.</summary>
        Public Function Fn_CSH_sSelCshAcctID(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strCshrID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strCyID As String, ByVal strBusnDt As String) As String()
            Return FnSel(strUniqueID, "SELECT COALESCE(PrdID, '') AS ""PrdID"", OprtnName AS ""OprtnName"", ShowApprop AS ""ShowApprop"" FROM SAM_tOprtn WHERE OprtnID = @p0; SELECT AcctID AS ""AcctID"" FROM CSH_tCashierEntity WHERE BrID = @p1 AND CashierID = @p2 AND AcctID <> ''", strOprID, strOprBrID, strCshrID)
        End Function

        ''' <summary>(1) the balance of the cashier's cash account, "0" when none is kept.</summary>
        Public Function Fn_CSH_sChkCshAcctAmt(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strCshrID As String) As String()
            Dim strBaln As String = objTxn.FuncExecScalar(strUniqueID, "SELECT b.Baln FROM CSH_tCshBaln b JOIN CSH_tCashierEntity c ON c.BrID = b.BrID AND c.AcctID = b.AcctID WHERE c.BrID = @p0 AND c.CashierID = @p1", strBrID, strCshrID)
            Return New String() {"-1", If(strBaln, "0"), ""}
        End Function

        Public Function Fn_CSH_tSelVaultACID(ByVal strUniqueID As String, ByVal strAcctType As String) As String()
            Return FnSel(strUniqueID, "SELECT AcctID AS ""AcctID"" FROM CSH_tGenAcct WHERE AcctType = @p0", strAcctType)
        End Function

        ' The item's cashier: its CshrID (@p0), else the cashier of its branch (@p3) whose cash account is its TxnACNo (@p2);
        ' the cashier of the latest posting of its operation (@p1) only when it names neither.
        Private Const strItemCashier As String = " CshrID = COALESCE(NULLIF(@p0, ''), (SELECT CashierID FROM CSH_tCashierEntity WHERE AcctID = @p2 AND @p2 <> '' AND BrID = @p3 LIMIT 1), (SELECT CshrID FROM CSH_tInstLdgr WHERE OprID = @p1 AND @p2 = '' ORDER BY PK_ID DESC LIMIT 1))"

        ''' <summary>Opens the cashier's cash counter (TCSH) under the group the cash opening was posted in.</summary>
        Public Function Fn_CSH_sInsCshDetl(ByVal strUniqueID As String, ByVal strBsnsXML As String, ByVal strLogDt As String, ByVal strBusnDt As String) As String()
            Dim drItem As DataRow = FnFirstItem(strBsnsXML)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tCshDetl (BrID, BusnDt, CshrID, InsGrpID, RecType, CrtdDt) SELECT OprBrID, BusnDt, CshrID, InsGrpID::text, 'TCSH', @p5 FROM CSH_tInstLdgr WHERE OprID = @p1 AND" & strItemCashier & " AND BusnDt = CSH_fDt(@p4) ORDER BY PK_ID DESC LIMIT 1", drItem("CshrID"), drItem("OprID"), If(drItem.Table.Columns.Contains("TxnACNo"), drItem("TxnACNo") & "", ""), drItem("BrID"), strBusnDt, strLogDt)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Closes the cashier's open cash counter in the item's branch.</summary>
        Public Function Fn_CSH_sUpdCshDetlStatus(ByVal strUniqueID As String, ByVal strBsnsXML As String) As String()
            Dim drItem As DataRow = FnFirstItem(strBsnsXML)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tCshDetl SET Status = 'C' WHERE RecType = 'TCSH' AND Status = 'O' AND BrID = @p3 AND" & strItemCashier, drItem("CshrID"), drItem("OprID"), If(drItem.Table.Columns.Contains("TxnACNo"), drItem("TxnACNo") & "", ""), drItem("BrID"))
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function
#End Region

#Region "Instrument ledger"
        Private Shared Function FnHisTable(ByVal strIsHis As String) As String
            Return If(strIsHis = "Y", "CSH_tInstLdgr_His", "CSH_tInstLdgr")
        End Function

        ''' <summary>The operations of an entry: for H those posted to history, otherwise those waiting for authorization; "0" and a MSG table when none.</summary>
        Public Function Fn_CSH_sCSelOprtnIDVInsGID(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strOperation As String, ByVal strIsIDH As String, ByVal strBusnDt As String) As String()
            Dim strWhere As String = If(strOperation = "H", " FROM CSH_tInstLdgr_His WHERE", " FROM CSH_tInstLdgr WHERE Status = 'U' AND")
            Dim strRes() As String = FnSel(strUniqueID, "SELECT OprID AS ""OprID""" & strWhere & strGrpKey & " GROUP BY OprID ORDER BY MIN(PK_ID)", strOprBrID, strInsGrp, strBusnDt)
            If strRes(0) = "0" Then strRes(1) = "<NewDataSet><Table><MSG>V002</MSG></Table></NewDataSet>"
            Return strRes
        End Function

        ''' <summary>"-1" when the entry exists: in history for "Y", else not rejected.</summary>
        Public Function Fn_CSH_sSelChkForInsGrpID(ByVal strUniqueID As String, ByVal strValIsIDH As String, ByVal strBusnDt As String, ByVal strOprBrID As String, ByVal strInsGrp As String, Optional ByVal strIsIDH As String = "") As String()
            Dim strCnt As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM " & FnHisTable(strValIsIDH) & " WHERE Status <> 'R' AND" & strGrpKey, strOprBrID, strInsGrp, strBusnDt)
            Return New String() {If(strCnt = "0", "0", "-1"), "", ""}
        End Function

        ''' <summary>(1) how many items (InsGrpSlNo) the entry holds.</summary>
        Public Function Fn_CSH_sSelHdrCntForInsGrpID(ByVal strUniqueID As String, ByVal strInsGrp As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal strIsIDH As String) As String()
            Return New String() {"-1", objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(DISTINCT InsGrpSlNo) FROM CSH_tInstLdgr WHERE Status <> 'R' AND" & strGrpKey, strOprBrID, strInsGrp, strBusnDt), ""}
        End Function

        ''' <summary>The account fields of the operation's first line in the entry.</summary>
        Public Function Fn_CSH_sSelInstLdgrKeyFlds(ByVal strUniqueID As String, ByVal strOprID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            Return FnSel(strUniqueID, "SELECT COALESCE(BrID, '') AS ""BrId"", COALESCE(PrdID, '') AS ""PrdID"", COALESCE(AcctID, '') AS ""AcctID"", COALESCE(TxnAcctNo, '') AS ""TxnAcctID"", COALESCE(CshrID, '') AS ""CshrID"" FROM CSH_tInstLdgr WHERE" & strGrpKey & " AND OprID = @p3 ORDER BY PK_ID LIMIT 1", strOprBrID, strInsGrp, strBusnDt, strOprID)
        End Function

        ''' <summary>Who entered or last changed the entry, and whether it was sent back to edit.</summary>
        Public Function Fn_CSH_sFetchRecdStat(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String, ByVal strIsIDH As String) As String()
            Return FnSel(strUniqueID, "SELECT COALESCE(SendToEdit, 'N') AS ""SendToEdit"", COALESCE(LstModBy, CrtdBy, '') AS ""LstModBy"", COALESCE(LstModDt, CrtdDt, '') AS ""LstModDt"" FROM CSH_tInstLdgr WHERE" & strGrpKey & " ORDER BY PK_ID LIMIT 1", strOprBrID, strInsGrp, strBusnDt)
        End Function

        ''' <summary>
        ''' The lines of one operation of an entry (history for "Y"), then the list of its item
        ''' numbers (InsGrpSlNo); a table with a Msg column when there are none.
        ''' </summary>
        Public Function Fn_CSH_sInstLdgr_SEL(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strIsIDH As String, ByVal strInsGrp As String, ByVal strIsHis As String, ByVal strRsv1 As String, ByVal strRsv2 As String) As String()
            Dim strFrom As String = " FROM " & FnHisTable(strIsHis) & " l LEFT JOIN SAM_tOprtn o ON o.OprtnID = l.OprID LEFT JOIN CSH_tBranch b ON b.BrID = l.BrID LEFT JOIN SAM_tAcct a ON a.BrID = l.BrID AND a.PrdID = l.PrdID AND a.AcctID = l.AcctID WHERE l.Status <> 'R' AND l.OprBrID = @p0 AND l.InsGrpID::text = @p1 AND l.BusnDt = CSH_fDt(@p2) AND l.OprID = @p3"
            Dim strCols As String = "COALESCE(l.HeadName::text, '') AS ""SetlmntName"", COALESCE(l.OprID::text, '') AS ""OprID"", COALESCE(l.AcctID::text, '') AS ""AcctID"", COALESCE(a.AcctName::text, '') AS ""AcctName"", " &
                "COALESCE(l.TxnAcctNo::text, '') AS ""TxnAcctNo"", COALESCE(l.AOprtnID::text, '') AS ""AOprtnID"", COALESCE(l.TxnBrID::text, '') AS ""TxnBrID"", COALESCE(l.TxnPrdID::text, '') AS ""TxnPrdID"", " &
                "COALESCE(l.TxnJVNo::text, '') AS ""TxnJVNo"", COALESCE(l.InstrNo::text, '') AS ""InstrNo"", COALESCE(l.InstrDt::text, '') AS ""InstrDt"", COALESCE(l.DrawnBnk::text, '') AS ""DrawnBnk"", " &
                "COALESCE(l.DrawnBr::text, '') AS ""DrawnBr"", COALESCE(l.GLHeadIdCD::text, '') AS ""GLHeadIdCD"", COALESCE(l.GLHead::text, '') AS ""GLHead"", COALESCE(l.ValueDt::text, '') AS ""ValueDt"", " &
                "COALESCE(l.AvailDt::text, '') AS ""AvailDt"", COALESCE(l.Narration::text, '') AS ""Narration"", COALESCE(l.SetGLHeadID::text, '') AS ""SetGLHeadID"", COALESCE(l.PK_ID::text, '') AS ""PK_ID"", " &
                "COALESCE(l.IDHID::text, '') AS ""IDHID"", COALESCE(l.AutoCr::text, '') AS ""AutoCr"", COALESCE(l.Purpose::text, '') AS ""Purpose"", COALESCE(l.GLHeadGrp::text, '') AS ""GLHeadGrp"", " &
                "COALESCE(l.VchType::text, '') AS ""VchType"", COALESCE(l.TxnID::text, '') AS ""TxnID"", COALESCE(l.TmpVch::text, '') AS ""TmpVch"", COALESCE(l.InsGrpSlNo::text, '') AS ""InsGrpSlNo"", " &
                "COALESCE(l.IsIDH::text, '') AS ""IsIDH"", COALESCE(l.TokenNo::text, '') AS ""TokenNo"", COALESCE(l.CyID::text, '') AS ""CyID"", COALESCE(l.BrID::text, '') AS ""BrID"", " &
                "COALESCE(l.PrdID::text, '') AS ""PrdID"", COALESCE(o.OprtnName::text, '') AS ""OprtnName"", COALESCE(l.CshrID::text, '') AS ""CshrID"", COALESCE(l.InsGrpID::text, '') AS ""InsGrpID"", " &
                "COALESCE(l.GLHeadName::text, '') AS ""GLHeadName"", COALESCE(l.TxnAmt::text, '') AS ""TxnAmt"", " &
                "'' AS ""GrdRecStatus"", CASE WHEN l.Status = 'U' THEN 'Y' ELSE 'N' END AS ""Approve"", CASE WHEN l.Status = 'U' THEN 'Y' ELSE 'N' END AS ""Reject"""
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT " & strCols & strFrom & " ORDER BY l.InsGrpSlNo, l.PK_ID; SELECT DISTINCT l.InsGrpSlNo AS ""InsGrpSlNo""" & strFrom & " ORDER BY 1", strOprBrID, strInsGrp, strBusnDt, strOprID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "<NewDataSet><Table><Msg>V017</Msg></Table></NewDataSet>", ""}
            ds.DataSetName = "NewDataSet"
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>Posts the entry: its lines become authorized and are copied to the history.</summary>
        Public Function Fn_CSH_sInstLdgr_His(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tInstLdgr SET Status = 'A' WHERE Status = 'U' AND" & strGrpKey, strOprBrID, strInsGrp, strBusnDt)
            objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tInstLdgr_His WHERE" & strGrpKey & "; INSERT INTO CSH_tInstLdgr_His SELECT nextval(pg_get_serial_sequence('csh_tinstldgr_his', 'hisid')), l.* FROM CSH_tInstLdgr l WHERE Status = 'A' AND" & strGrpKey, strOprBrID, strInsGrp, strBusnDt)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Rejects the entry's lines still waiting for authorization.</summary>
        Public Function Fn_CSH_sInstLdgr_RJT(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tInstLdgr SET Status = 'R' WHERE Status = 'U' AND" & strGrpKey, strOprBrID, strInsGrp, strBusnDt)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Removes the cash counter denominations of an entry.</summary>
        Public Function Fn_CSH_sDenomDetail_DEL(ByVal strUniqueID As String, ByVal strInsGrp As String, ByVal strBusnDt As String, ByVal strOprBrID As String) As String()
            objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tDenomDetl WHERE DenomType = 'CSH' AND RefID = @p0 AND BusnDt = CSH_fDt(@p1) AND BrID = @p2", strInsGrp, strBusnDt, strOprBrID)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>(1) the cashier of an entry's operation.</summary>
        Public Function Fn_CSH_sCSelCSHRID(ByVal strUniqueID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String, ByVal strBrID As String, ByVal strOprID As String) As String()
            Return FnScalar(strUniqueID, "SELECT CshrID FROM CSH_tInstLdgr WHERE" & strGrpKey & " AND OprID = @p3 ORDER BY PK_ID LIMIT 1", strBrID, strInsGrpID, strBusnDt, strOprID)
        End Function

        ''' <summary>"-1" when the entry exists, else "0" with V017.</summary>
        Public Function Fn_CSH_svaldnInsGrpID(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal strInsGrp As String) As String()
            Dim strRes() As String = Fn_CSH_sSelChkForInsGrpID(strUniqueID, "N", strBusnDt, strOprBrID, strInsGrp)
            Return If(strRes(0) = "-1", strRes, New String() {"0", "V017", ""})
        End Function

        ''' <summary>The entry (InsGrpID, OprID) waiting in the authorization queue under HDU_PK_ID; the XML carries its schema, so none found still parses to the table.</summary>
        Public Function Fn_CSH_sCSelUNAuthorisedRec(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT InsGrpID AS ""InsGrpID"", OprtnID AS ""OprID"" FROM FRW_tUnAuthTxn WHERE HDU_PK_ID::text = @p0", strPKID)
            Dim swXml As New IO.StringWriter
            ds.WriteXml(swXml, XmlWriteMode.WriteSchema)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), swXml.ToString(), ""}
        End Function

        ''' <summary>A modified entry waits again in the queue under the user who changed it.</summary>
        Public Function FnUpdateUnauthTxn(ByVal strUniqueID As String, ByVal strApprXml As String) As String()
            Dim drTxn As DataRow = New StrManip().FnXMLToDS(strApprXml, "").Tables(0).Rows(0)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE FRW_tUnAuthTxn SET OprtnID = @p3, CrtdBy = @p4, CrtdDt = @p5 WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnDt = CSH_fDt(@p2)", drTxn("BrID"), drTxn("InsGrpID"), drTxn("BusnDt"), drTxn("OprtnID"), drTxn("CrtdBy"), drTxn("CrtdDt"))
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function
#End Region
    End Class
End Namespace
