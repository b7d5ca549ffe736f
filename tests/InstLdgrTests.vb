Imports WELNONO.CASHIERS.OM

''' <summary>
''' Holds the ledger screen's tests together with the request builders and seed rows that
''' InstLdgrCanTests reuses through its T alias.
''' </summary>
Public Class InstLdgrTests
    ''' <summary>
    ''' Rows every test seeds. CSHPAY alone needs approval, S1003 is closed (status C), C3 has no
    ''' account, V100 is the vault account, and C2 has a login whose hash matches the password in
    ''' Opening.
    ''' </summary>
    Friend Shared ReadOnly Base() As String = {
        "INSERT INTO CSH_tBranch VALUES ('B1', 'Main Branch', 'INR'), ('B2', 'City Branch', 'INR')",
        "INSERT INTO CSH_tGenAcct VALUES ('VLT', 'V100')",
        "INSERT INTO CSH_tCashierEntity (BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN) VALUES ('B1', 'C2', 'Second', 'CSH01', 'A200', 'INR', 'Y'), ('B1', 'C3', 'Third', 'CSH01', '', 'INR', 'Y')",
        "INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType, ShowApprop, EntryAllowed) VALUES ('CSHRCPT', 'Cash receipt', 'HM4', 'SB01', 'RECEIPTS', 'Y', 'Y'), ('CSHPAY', 'Cash payment', 'HM5', 'SB01', 'PAYMENTS', 'Y', 'N'), ('CSHOPEN', 'Cash opening', 'HM6', 'CSH01', 'OPENING', 'N', 'N'), ('CSHCLOSE', 'Cash closure', 'HM7', 'CSH01', 'CASHCLOSE', 'N', 'N')",
        "INSERT INTO SAM_tOprtnOptn VALUES ('CSHRCPT', 'Principal', 'Y', 1), ('CSHPAY', 'Principal', 'Y', 1), ('CSHOPEN', 'Cash', 'Y', 1), ('CSHCLOSE', 'Cash', 'Y', 1)",
        "INSERT INTO SAM_tAcct VALUES ('B1', 'SB01', 'S1001', 'Ravi Kumar', 'CUS01', 'O', '2024-01-10'), ('B2', 'SB01', 'S2001', 'Asha Rao', 'CUS02', 'O', '2023-06-01'), ('B1', 'SB01', 'S1003', 'Old Account', 'CUS03', 'C', '2020-02-01')",
        "INSERT INTO CSH_tDenmReq VALUES ('1', 'Y'), ('CSHRCPT', 'Y'), ('CSHPAY', 'Y'), ('CSHOPEN', 'Y'), ('CSHCLOSE', 'Y')",
        "INSERT INTO FRW_tTxnApprv VALUES ('CSHPAY', 'Y')",
        "INSERT INTO SAM_tUser VALUES ('C2', encode(sha256('pass2'), 'hex'))"}
    ''' <summary>
    ''' Opens C2's counter at B1 on the business date under group 9, so receipts and payments can be
    ''' entered.
    ''' </summary>
    Friend Const CounterOpen As String = "INSERT INTO CSH_tCshDetl (BrID, BusnDt, CshrID, InsGrpID, RecType) VALUES ('B1', '2026-12-15', 'C2', '9', 'TCSH')"
    ''' <summary>
    ''' Opens B1's vault for the day, which the cash opening needs.
    ''' </summary>
    Friend Const VaultOpen As String = "INSERT INTO CSH_tVaultDetls (BrID, BusnsDt, Status) VALUES ('B1', '2026-12-15', 'O')"
    ''' <summary>
    ''' Header columns in order. "Name=Value" is a default, and a bare name gives an empty element.
    ''' </summary>
    Friend Shared ReadOnly HdrCols() As String = {"BusnDt=2026-12-15", "CshrID", "OprID", "InsGrpID=1", "BrID=B1", "PrdID", "AcctID", "CyID=INR", "CVType", "DOprID", "DAcctID", "DBrID"}
    ''' <summary>
    ''' Control columns. "Ctl.CshrID" writes a CshrID element into TBLCONTROL, kept apart from the
    ''' header's CshrID because the override keys differ.
    ''' </summary>
    Friend Shared ReadOnly CtlCols() As String = {"BOXML", "ChkForIDH=N", "TxnSrc", "OprBrID=B1", "IsDenmReq=Y", "OprtnName", "AppropReq", "PendingApp", "ActualApp", "HdrCnt=0", "GetGridRowsCnt=0", "CusID", "OprtnDet_GrdXml", "OprtnDetl", "CSHDenmDetl_DenomXml", "CSHDenmDetl_DenomDet", "CSHDenmDetl_CshXChg", "OprtnDet_GridRecCnt", "TotalXML", "Login", "Ctl.CshrID", "OprTag"}
    ''' <summary>
    ''' Field sets for the three screens, passed to Scr as overrides of the defaults.
    ''' </summary>
    Friend Shared ReadOnly Receipt() As String = {"OprID=CSHRCPT", "PrdID=SB01", "AcctID=S1001", "CshrID=C2", "CVType=HM4,HS4"}
    Friend Shared ReadOnly Payment() As String = {"OprID=CSHPAY", "PrdID=SB01", "AcctID=S1001", "CshrID=C2"}
    ''' <summary>
    ''' Login is "user;password": empty gives V093, a user alone V093, and a wrong password V096.
    ''' </summary>
    Friend Shared ReadOnly Opening() As String = {"OprID=CSHOPEN", "PrdID=CSH01", "AcctID=V100", "CshrID=C2", "Login=C2;pass2"}

    ' The screen's tables with the defaults above, "Name=Value" overriding them.
    Friend Shared Function Scr(ByVal strTag As String, ByVal strMenu As String, ByVal strUser As String, ByVal ParamArray strFields() As String) As String
        ' Maps each override name to its value. A later field with the same name replaces an
        ' earlier one, so Fields(Receipt, "AcctID=S1003") turns S1001 into S1003.
        Dim dicVal As New Dictionary(Of String, String)
        For Each strField As String In strFields
            ' The name ends at the first "=" and the value keeps the rest, so XML values such as
            ' BOXML, with their own "=" signs, arrive whole.
            dicVal(strField.Split("="c)(0)) = strField.Substring(strField.IndexOf("="c) + 1)
        Next
        ' Writes one table element with a child per column. The value is the override if one
        ' exists, else the column's default after "=", else empty.
        Dim FnTable = Function(strName As String, strCols() As String) "<" & strName & ">" & String.Concat(strCols.Select(Function(c)
                                                                                                                        Dim strKey As String = c.Split("="c)(0), strCol As String = strKey.Replace("Ctl.", "")
                                                                                                                        Dim strVal As String = If(dicVal.ContainsKey(strKey), dicVal(strKey), If(c.Contains("="), c.Substring(c.IndexOf("="c) + 1), ""))
                                                                                                                        ' Escaping makes XML values such as BOXML and
                                                                                                                        ' ActualApp travel as element text instead of nested
                                                                                                                        ' elements.
                                                                                                                        Return "<" & strCol & ">" & Security.SecurityElement.Escape(strVal) & "</" & strCol & ">"
                                                                                                                    End Function)) & "</" & strName & ">"
        ' PK, if given, goes into TBLCONTROLDEF's HDU_PK_ID for fetches, drafts and approvals that
        ' name an entry by key. The empty TBLOMTASK row is where answers put focus and control
        ' tasks.
        Dim strData As String = FnTable("CSH_tInstLdgrHdr", HdrCols) & FnTable("TBLCONTROL", CtlCols) & "<TBLCONTROLDEF><HDU_PK_ID>" & If(dicVal.ContainsKey("PK"), dicVal("PK"), "") & "</HDU_PK_ID></TBLCONTROLDEF>" &
            "<TBLOMTASK><CTLID /><ENABLE /><VISIBLE /><READONLY /><ROWHIDE /><CLEARCTL /><FOCUSTOCTRL /></TBLOMTASK>"
        ' Swaps the user id U1 in the built request for strUser; with strUser U1 the request is
        ' unchanged.
        Return Req(strTag, strMenu, strData, "<EVBRCYID>INR</EVBRCYID><EVACCESSRIGHTS />").Replace("<evUsrId>U1<", "<evUsrId>" & strUser & "<")
    End Function

    Friend Shared Function Item(ByVal strOprID As String, ByVal strAcct As String, ByVal strAmt As String, Optional ByVal strMore As String = "") As String
        ' One BOXML item with product SB01 and option TCSH in branch B1. strMore adds raw
        ' attributes such as TxnACNo. The line feeds before and after the item are what TwoItems
        ' and the other splicers cut at.
        Return "BOXML=<NewDataSet>" & vbLf & vbTab & "<ITEMDET OprID=""" & strOprID & """ OprtnName=""Entry"" BrID=""B1"" PrdID=""SB01"" AcctID=""" & strAcct & """ TxnAmount=""" & strAmt & """ CyID=""INR"" InsGrpSlNo=""1"" Option=""TCSH"" TxnBranch=""B1"" CshrID="""" " & strMore & " />" & vbLf & "</NewDataSet>"
    End Function

    ' Two items of the operation on S1001, numbered 1 and 2.
    Friend Shared Function TwoItems(ByVal strOprID As String, ByVal strAmt1 As String, ByVal strAmt2 As String) As String
        ' The second item is renumbered 2, and its text from the first line feed is the item plus
        ' the closing tag.
        Dim strSecond As String = Item(strOprID, "S1001", strAmt2).Replace("InsGrpSlNo=""1""", "InsGrpSlNo=""2""")
        ' Replaces the first item's closing line with that tail, giving "<NewDataSet>, item 1,
        ' item 2, </NewDataSet>".
        Return Item(strOprID, "S1001", strAmt1).Replace(vbLf & "</NewDataSet>", strSecond.Substring(strSecond.IndexOf(vbLf)))
    End Function

    Friend Shared Function Denom(ByVal strDenom As String, ByVal strRecd As String, ByVal strIssd As String) As String
        ' One INR denomination row with amounts computed as count times note: Denom("100", "0",
        ' "4") gives RecdAmt 0 and IssdAmt 400. Both counts must be integers for CInt.
        Return "CSHDenmDetl_DenomXml=<NewDataSet><ITEMDET><CyID>INR</CyID><Denom>" & strDenom & "</Denom><RecdCnt>" & strRecd & "</RecdCnt><RecdAmt>" & CInt(strRecd) * CInt(strDenom) & "</RecdAmt><IssdCnt>" & strIssd & "</IssdCnt><IssdAmt>" & CInt(strIssd) * CInt(strDenom) & "</IssdAmt></ITEMDET></NewDataSet>"
    End Function

    Friend Shared Function Fields(ByVal strBase() As String, ByVal ParamArray strMore() As String) As String()
        ' Extra fields follow the base ones, so in Scr they override them.
        Return strBase.Concat(strMore).ToArray()
    End Function

    Friend Shared Sub SeedWith(ByVal ParamArray strMore() As String)
        ' Base rows always come first, then the test's own rows in the order given.
        Seed(Base.Concat(strMore).ToArray())
    End Sub

    Private Shared Function PostPayment(Optional ByVal strAmt As String = "400") As String()
        ' C2 enters a CSHPAY of 400 on S1001 with four 100 notes issued; it waits because CSHPAY
        ' needs approval.
        Return New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM5", "C2", Fields(Payment, Item("CSHPAY", "S1001", strAmt), Denom("100", "0", "4"))), False)
    End Function

    Private Shared Function OpeningMsg(ByVal ParamArray strMore() As String) As String
        ' Returns the message ids of a new cash-opening fetch by U1, with extra fields overriding
        ' Opening's.
        Return MsgIds(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM6", "U1", Fields(Opening, strMore)))(1))
    End Function

    Private Shared Function FetchPayment(ByVal strTag As String, ByVal ParamArray strMore() As String) As String()
        ' Fetches the payment screen as C2 with the given tag and overrides.
        Return New OM_CSHInstLdgr().FnFetchFrmDB(Scr(strTag, "HM5", "C2", Fields(Payment, strMore)))
    End Function

    <Fact>
    Public Sub InitPage_MakesTheUserTheCashier_OrLoadsTheCashOpeningOperationAndVault()
        SeedWith()
        Dim strRes() As String = New OM_CSHInstLdgr().FnInitPage(Scr("N", "HM4", "C2"))
        Assert.Equal("-1", strRes(0))
        Assert.Equal("C2", Value(strRes(1), "//CSH_tInstLdgrHdr/CshrID"))
        ' HM4,HS4 is expected from the screen itself, since this request carries an empty CVType.
        Assert.Equal("HM4,HS4", Value(strRes(1), "//CSH_tInstLdgrHdr/CVType"))
        strRes = New OM_CSHInstLdgr().FnInitPage(Scr("N", "HM6", "U1"))
        ' U1 gets the cash opening with the vault account V100 and no cashier yet.
        Assert.Equal("CSHOPEN|V100||Y", Value(strRes(1), "//CSH_tInstLdgrHdr/OprID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/AcctID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/CshrID") & "|" & Value(strRes(1), "//TBLCONTROL/IsDenmReq"))
    End Sub

    <Fact>
    Public Sub FetchN_AtTheCounter_NeedsAnAuthorizedCashierWithAnOpenCounter()
        SeedWith()
        Dim strRes() As String = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM4", "C2"))
        ' C2 is an authorized cashier but has no counter row, so V094.
        Assert.Equal("0|V094", strRes(0) & "|" & MsgIds(strRes(1)))
        ' U1 has no cashier row at all, so V095.
        Assert.Equal("V095", MsgIds(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM4", "U1"))(1)))
        SeedWith(CounterOpen)
        strRes = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM4", "C2"))
        Assert.Equal("-1", strRes(0))
        ' With the counter open, focus goes to the operation field.
        Assert.Equal("TXTOprID", Value(strRes(1), "//TBLOMTASK/FOCUSTOCTRL"))
    End Sub

    <Fact>
    Public Sub FetchN_CashOpening_ChecksLoginVaultAndCashier_ThenLoadsTheCashAccount()
        SeedWith()
        Assert.Equal("V093", OpeningMsg("Login="))
        Assert.Equal("V093", OpeningMsg("Login=C2"))
        Assert.Equal("V096", OpeningMsg("Login=C2;wrong"))
        ' A correct login with the vault still closed answers P018.
        Assert.Equal("P018", OpeningMsg())
        ' An override passes a business exception, never a closed vault.
        Assert.Equal("P018", MsgIds(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM6", "U1", Opening), True)(1)))
        SeedWith(VaultOpen)
        ' C3's cashier row has no account, so V097.
        Assert.Equal("V097", OpeningMsg("CshrID=C3"))
        Dim strRes() As String = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("N", "HM6", "U1", Opening))
        Assert.Equal("-1", strRes(0))
        ' TBLCONTROL's CshrID now holds C2's cash account A200, and the product is CSH01.
        Assert.Equal("A200|CSH01|-1", Value(strRes(1), "//TBLCONTROL/CshrID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/PrdID") & "|" & Value(strRes(1), "//SESSION/evOMSplValue"))
        ' The hidden row of the QUALAZA check stays beside the focus on the amount.
        Assert.Equal("LCHKChkForQUALAZA,TTBCSHOpening_TXTTxnAmount", String.Join(",", Doc(strRes(1)).SelectNodes("//TBLOMTASK/CTLID").Cast(Of XmlNode)().Select(Function(n) n.InnerText).Where(Function(s) s <> "")))
        SeedWith(VaultOpen, CounterOpen)
        ' C2's counter is already open for the day, so a second opening is refused with V039.
        Assert.Equal("V039", OpeningMsg())
    End Sub

    <Fact>
    Public Sub UIEvent_Operation_LoadsProductNameAndFlags_OrV002()
        SeedWith()
        Dim strRes() As String = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4", "C2", "OprID=CSHRCPT"), "TXTOprID", "LostFocus")
        Assert.Equal("-1", strRes(0))
        ' AppropReq is Y because CSHRCPT's ShowApprop is Y; the name Cash receipt lands in DOprID.
        Assert.Equal("SB01|Cash receipt|Y|N|TXTAcctID", String.Join("|", {"//CSH_tInstLdgrHdr/PrdID", "//CSH_tInstLdgrHdr/DOprID", "//TBLCONTROL/AppropReq", "//TBLCONTROL/CSHDenmDetl_CshXChg", "//TBLOMTASK/FOCUSTOCTRL"}.Select(Function(p) Value(strRes(1), p))))
        strRes = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4", "C2", "OprID=CSHPAY"), "TXTOprID", "LostFocus")
        ' CSHPAY belongs to menu HM5, so entering it on HM4 answers V002.
        Assert.Equal("0|V002", strRes(0) & "|" & MsgIds(strRes(1)))
    End Sub

    <Fact>
    Public Sub UIEvent_Account_GivesNamesCustomerAndDues_OrItsStatusError()
        ' One Interest due on S1001 with amounts 10, 10, 5 and 5.
        SeedWith("INSERT INTO SAM_tAcctDues VALUES ('B1', 'SB01', 'S1001', '2', 'Interest', 'N', 10, 10, 5, 5)")
        Dim strRes() As String = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4", "C2", Receipt), "TXTAcctID", "TextChanged")
        Assert.Equal("-1", strRes(0))
        Assert.Equal("Ravi Kumar|Main Branch|CUS01|TTBCSHBusnsAct_TXTTxnAmount", String.Join("|", {"//CSH_tInstLdgrHdr/DAcctID", "//CSH_tInstLdgrHdr/DBrID", "//TBLCONTROL/CusID", "//TBLOMTASK/FOCUSTOCTRL"}.Select(Function(p) Value(strRes(1), p))))
        Dim objDue As XmlNode = Doc(Value(strRes(1), "//TBLCONTROL/ActualApp")).SelectSingleNode("//ApprRec")
        ' Both OverDueAmt and PendAmt come to 15.00, that is 10 + 5 from the seeded due row.
        Assert.Equal("Interest|15.00|15.00", objDue.Attributes("GLHeadName").Value & "|" & objDue.Attributes("OverDueAmt").Value & "|" & objDue.Attributes("PendAmt").Value)
        strRes = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4", "C2", Fields(Receipt, "AcctID=S1003")), "TXTAcctID", "TextChanged")
        Assert.Equal("0|V099", strRes(0) & "|" & MsgIds(strRes(1)))
        ' The V099 message text ends with the account's status C.
        Assert.EndsWith(" C", Value(strRes(1), "//MSGTEXT"))
        strRes = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4_ABB", "C2", Receipt), "TXTAcctID", "TextChanged")
        ' On menu HM4_ABB the same account change answers V002.
        Assert.Equal("0|V002", strRes(0) & "|" & MsgIds(strRes(1)))
    End Sub

    ' Loans: L1 owes 150 and a yearly charge of 10; L2 was overpaid on two options, 30 and 20.
    Friend Shared ReadOnly Loans() As String = {
        "INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType, SetlmntID) VALUES ('LNPAY', 'Loan payment', 'HM5', 'LN01', 'PAYMENTS', 'SET1'), ('LNCLOSE', 'Loan closure', 'HM5', 'LN01', 'CLOSURE', '')",
        "INSERT INTO SAM_tOprtnOptn VALUES ('LNPAY', 'Principal', 'Y', 1), ('LNCLOSE', 'Principal', 'Y', 1)",
        "INSERT INTO SAM_tAcct VALUES ('B1', 'LN01', 'L1', 'Meena', 'CUS09', 'O', '2025-06-15'), ('B1', 'LN01', 'L2', 'Gopal', 'CUS10', 'O', '2025-06-15')",
        "INSERT INTO SAM_tAcctDues VALUES ('B1', 'LN01', 'L1', '8', 'Principal', 'Y', 100, 100, 50, 50), ('B1', 'LN01', 'L2', '2', 'Principal', 'Y', -30, 0, 0, 0), ('B1', 'LN01', 'L2', '3', 'Principal', 'N', -20, 0, 0, 0)",
        CounterOpen, "INSERT INTO FRW_tTxnApprv VALUES ('LNPAY', 'Y')",
        "INSERT INTO SAM_tPrdChrg VALUES ('CH1', 'LN01', 'SET1', '8', 10, 365)",
        "INSERT INTO SAM_tXsIntRev VALUES ('LNCLOSE', '2', 'LN01', 'XSREV', 'SB01', 'S1001', 'SET9', 'Excess interest', 'INT', 'JV', 'GL', 'GL500', 'N', '')"}
    ''' <summary>
    ''' L1's loan payment fields, using L1's 150 of dues.
    ''' </summary>
    Friend Shared ReadOnly Loan() As String = {"OprID=LNPAY", "PrdID=LN01", "AcctID=L1", "CshrID=C2"}
    ' S1001 owes 100 pending from before and 500 of this period.
    Friend Const Pending As String = "INSERT INTO SAM_tAcctDues VALUES ('B1', 'SB01', 'S1001', '1', 'Principal', 'Y', 100, 100, 500, 500)"
    ''' <summary>
    ''' Column order for Dues: earlier pending, current pending, total pending.
    ''' </summary>
    Friend Shared ReadOnly PendingCols() As String = {"PrevPendingAmt", "CurrPendingAmt", "PendAmt"}
    ''' <summary>
    ''' Ledger amounts in serial order, for checking what a refused modify left.
    ''' </summary>
    Friend Const Amounts As String = "SELECT string_agg(TxnAmt::text, ',' ORDER BY InsGrpSlNo) FROM CSH_tInstLdgr"
    ''' <summary>
    ''' Distinct ledger statuses with the count of waiting rows, such as "U|1".
    ''' </summary>
    Friend Const Waiting As String = "SELECT (SELECT string_agg(DISTINCT Status, ',') FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuthTxn)"
    ''' <summary>
    ''' A held due of another account, S9, which must not change the account's own figures.
    ''' </summary>
    Friend Const OtherDues As String = "ActualApp=<Apprptn><ApprRec BrID=""B1"" PrdID=""SB01"" AcctID=""S9"" /></Apprptn>"

    ' The closure's reversal item, of the screen's answer to L2's account.
    Friend Shared Function Reversal(ByVal strXml As String) As String
        ' Reads the first BOXML item from the answer and joins its amount, reversal operation,
        ' target account and head name.
        Dim objItem As XmlNode = Doc(Value(strXml, "//TBLCONTROL/BOXML")).SelectSingleNode("//ITEMDET")
        Return String.Join("|", {"TxnAmount", "AOprtnID", "TxnACNo", "HeadName"}.Select(Function(a) objItem.Attributes(a).Value))
    End Function

    Friend Shared Function LoanClosure() As String
        ' Adds a loan header with currency INR into the request's DATA element, which the closure
        ' reads beside the screen's own tables.
        Return Scr("N", "HM5", "C2", "OprID=LNCLOSE", "PrdID=LN01", "AcctID=L2").Replace("</DATA>", "<LON_tInstLdgrHdr><CyID>INR</CyID></LON_tInstLdgrHdr></DATA>")
    End Function

    Friend Shared Function LoanPayment() As String
        ' Turns the savings item into a loan one: product LN01, option SET1 and 100 on L1, with
        ' one 100 note issued.
        Return Scr("NC", "HM5", "C2", Fields(Loan, Item("LNPAY", "L1", "100").Replace("SB01", "LN01").Replace("TCSH", "SET1"), Denom("100", "0", "1")))
    End Function

    Friend Shared Function Dues(ByVal strXml As String, ByVal strAcct As String, ByVal ParamArray strAttr() As String) As String
        ' Reparses ActualApp for each attribute and reads it from the due row of the given
        ' account.
        Return String.Join("|", strAttr.Select(Function(a) Doc(Value(strXml, "//TBLCONTROL/ActualApp")).SelectSingleNode("//ApprRec[@AcctID='" & strAcct & "']/@" & a).Value))
    End Function

    <Fact>
    Public Sub UIEvent_Account_AddsTheProductsChargesToDues_AndAClosureReversesAnOverpaidOption()
        SeedWith(Loans)
        Dim strRes() As String = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM5", "C2", "OprID=LNPAY", "PrdID=LN01", "AcctID=L1"), "TXTAcctID", "TextChanged")
        ' L1 owes 150; the 14.93 above that is the charge the SAM_tPrdChrg row of LN01 adds.
        Assert.Equal("164.93", Doc(Value(strRes(1), "//TBLCONTROL/ActualApp")).SelectSingleNode("//ApprRec/@OverDueAmt").Value)
        strRes = New OM_CSHInstLdgr().FnCallFrmUIEvent(LoanClosure(), "TXTAcctID", "TextChanged")
        Assert.Equal("50|XSREV|S1001|Excess interest", Reversal(strRes(1)))
        ' A waiting loan payment shows its dues with the charges when viewed.
        strRes = New OM_CSHInstLdgr().FnSetToDB(LoanPayment(), False)
        Assert.Equal("-1|P006,P023", strRes(0) & "|" & MsgIds(strRes(1)))
        ' The viewed dues of the waiting payment still include the charge, and S9's held row
        ' leaves L1's figure alone.
        Assert.Equal("164.93", Dues(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("V", "HM5", "C2", Fields(Loan, OtherDues)))(1), "L1", "OverDueAmt"))
    End Sub

    ' A recurring deposit with a penalty, and another account's dues the screen holds already.
    Friend Shared ReadOnly Deposit() As String = {
        "INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType, IsRD) VALUES ('RDRCPT', 'RD receipt', 'HM4', 'RD01', 'RECEIPTS', 'Y')",
        "INSERT INTO SAM_tOprtnOptn VALUES ('RDRCPT', 'Principal', 'Y', 1)",
        "INSERT INTO SAM_tAcct VALUES ('B1', 'RD01', 'R1', 'Lata', 'CUS11', 'O', '2025-01-15')",
        "INSERT INTO SAM_tAcctDues VALUES ('B1', 'RD01', 'R1', '1', 'Principal', 'Y', 100, 100, 0, 0)",
        "INSERT INTO DEP_tPenalAmt (BrID, PrdID, AcctID, OptnTypeID, OverDueAmt, PendAmt) VALUES ('B1', 'RD01', 'R1', '1', 5, 5)"}
    ''' <summary>
    ''' The RD receipt's screen with S1001's principal due of 7 already held in ActualApp.
    ''' </summary>
    Friend Shared ReadOnly DepositHeld() As String = {"OprID=RDRCPT", "PrdID=RD01", "AcctID=R1", "CshrID=C2", "ActualApp=<Apprptn><ApprRec BrID=""B1"" PrdID=""SB01"" AcctID=""S1001"" OptnTypeID=""1"" GLHeadName=""Principal"" OverDueAmt=""7"" PendAmt=""7"" /></Apprptn>"}

    Friend Shared Function DueAccounts(ByVal strXml As String) As String
        ' Account ids of every due row in ActualApp, in document order.
        Return String.Join(",", Doc(Value(strXml, "//TBLCONTROL/ActualApp")).SelectNodes("//ApprRec/@AcctID").Cast(Of XmlNode)().Select(Function(n) n.Value))
    End Function

    <Fact>
    Public Sub UIEvent_Account_RecurringDepositPenaltyKeepsTheOtherAccountsDues()
        SeedWith(Deposit)
        Dim strRes() As String = New OM_CSHInstLdgr().FnCallFrmUIEvent(Scr("N", "HM4", "C2", DepositHeld), "TXTAcctID", "TextChanged")
        ' S1001's held row stays first, and R1's dues, with its penalty, are added after it.
        Assert.Equal("S1001,R1", DueAccounts(strRes(1)))
    End Sub

    <Fact>
    Public Sub CreateNC_Receipt_IsPostedAtOnce_AndTheDenominationViewCountsIt()
        ' Counter group 9 already holds 5000 in INR 500 notes.
        SeedWith(CounterOpen, "INSERT INTO CSH_tDenomDetl (DenomType, RefID, BrID, BusnDt, CyID, Denom, RecdCnt, RecdAmt) VALUES ('CSH', '9', 'B1', '2026-12-15', 'INR', 500, 10, 5000)")
        ' Three 500 notes received match the 1500 receipt.
        Dim strRes() As String = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM4", "C2", Fields(Receipt, Item("CSHRCPT", "S1001", "1500"), Denom("500", "3", "0"))), False)
        Assert.Equal("-1|P020,P023,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        ' The first entry of group 9's day is numbered 1.
        Assert.Equal("1", Value(strRes(1), "//CSH_tInstLdgrHdr/InsGrpID"))
        Assert.Equal("A|Principal|1500.00|C2|CSH", Scalar("SELECT Status || '|' || GLHeadName || '|' || TxnAmt || '|' || CshrID || '|' || LedgerType FROM CSH_tInstLdgr"))
        ' A receipt posted at once also leaves one history row.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM CSH_tInstLdgr_His"))
        Dim strView() As String = New OM_CSHDenmView().FnSetToDB(Req("E", "DENM", "<TBLCONTROL><IsDenmReq /><BusnDt /><CSHDenmDetl_GetDenMode /><AcctID /><CSHDenmDetl_DenomXml /><CSHDenmDetl_DenomDet /></TBLCONTROL><CSH_tCashierEntity><CashierID>C2</CashierID><BrID /></CSH_tCashierEntity>"), False)
        ' The denomination view of C2 counts 5000 + 1500 = 6500.
        Assert.Contains("Amount=""6500.00""", Value(strView(1), "//TBLCONTROL/CSHDenmDetl_DenomDet"))
        ' A waiting entry of two operations numbers its items on from one operation to the next.
        SeedWith(CounterOpen, "INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType) VALUES ('CSHDEP', 'Cash deposit', 'HM4', 'SB01', 'RECEIPTS')", "INSERT INTO SAM_tOprtnOptn VALUES ('CSHDEP', 'Principal', 'Y', 1)", "INSERT INTO FRW_tTxnApprv VALUES ('CSHDEP', 'Y')")
        ' CSHDEP needs approval, so the entry of CSHRCPT and CSHDEP waits.
        Dim strSecond As String = Item("CSHDEP", "S1001", "500").Replace("InsGrpSlNo=""1""", "InsGrpSlNo=""2""")
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM4", "C2", Fields(Receipt, Item("CSHRCPT", "S1001", "1500").Replace(vbLf & "</NewDataSet>", strSecond.Substring(strSecond.IndexOf(vbLf))))), False)
        Assert.Equal("-1", strRes(0))
        Dim strBO As String = Value(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("V", "HM4", "C2", Receipt))(1), "//TBLCONTROL/BOXML")
        ' The view splits BOXML at "|" into one part per operation and finds HdrUnqID 1 and 2.
        Assert.Equal("1,2", String.Join(",", strBO.Split("|"c).Select(Function(s) Doc(s).SelectSingleNode("//ITEMDET/@HdrUnqID").Value)))
    End Sub

    <Fact>
    Public Sub CreateNC_FailedValidation_RollsEverythingBack()
        SeedWith(CounterOpen)
        ' S1003 is closed and the amount is zero, so V002 and V099 come back, and neither ledger
        ' nor denomination rows remain.
        Dim strRes() As String = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM4", "C2", Fields(Receipt, Item("CSHRCPT", "S1003", "0"), Denom("500", "3", "0"))), False)
        Assert.Equal("0|V002,V099", strRes(0) & "|" & MsgIds(strRes(1)))
        Assert.Equal("0|0", Scalar("SELECT (SELECT COUNT(*) FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM CSH_tDenomDetl)"))
        ' A valid second item does not carry the entry past the first one's failure.
        strRes = New OM_CSHInstLdgr().FnSetToDB(FailedThenValid(), False)
        Assert.Equal("0|0", strRes(0) & "|" & Scalar("SELECT COUNT(*) FROM CSH_tInstLdgr"))
    End Sub

    ' A second payment operation of the menu, and a modify of the payment into it.
    Friend Const SecondPayment As String = "INSERT INTO SAM_tOprtn (OprtnID, OprtnName, MnuID, PrdID, OprtnType, ShowApprop) VALUES ('CSHPAY2', 'Cash payment 2', 'HM5', 'SB01', 'PAYMENTS', 'Y')"
    Friend Shared Function OtherOperation() As String
        ' The payment modified into CSHPAY2, which has no waiting line.
        Return Scr("MC", "HM5", "C2", Fields(Payment, Item("CSHPAY2", "S1001", "400")))
    End Function

    ' A receipt whose first item, on the closed S1003, fails and whose second is valid.
    Friend Shared Function FailedThenValid() As String
        ' The second item is renumbered 2 and spliced after the first, as TwoItems does.
        Dim strSecond As String = Item("CSHRCPT", "S1001", "1500").Replace("InsGrpSlNo=""1""", "InsGrpSlNo=""2""")
        Return Scr("NC", "HM4", "C2", Fields(Receipt, Item("CSHRCPT", "S1003", "0").Replace(vbLf & "</NewDataSet>", strSecond.Substring(strSecond.IndexOf(vbLf))), Denom("500", "3", "0")))
    End Function

    ' The payment's two items approved, the first under an operation that has nothing waiting.
    Friend Shared Function MixedApproval() As String
        Dim strMixed As String = TwoItems("CSHPAY", "300", "150")
        ' Replaces only the first "CSHPAY" (six letters), which is item 1's OprID, with CSHRCPT;
        ' item 2 stays CSHPAY.
        Return Scr("A", "HM5", "U2", Fields(Payment, strMixed.Substring(0, strMixed.IndexOf("CSHPAY")) & "CSHRCPT" & strMixed.Substring(strMixed.IndexOf("CSHPAY") + 6)))
    End Function

    <Fact>
    Public Sub Payment_IsQueued_ModifiedAndApprovedByAnotherUser()
        SeedWith(CounterOpen, SecondPayment)
        Dim strRes() As String = PostPayment()
        Assert.Equal("-1|P006,P023", strRes(0) & "|" & MsgIds(strRes(1)))
        Assert.Equal("U|1", Scalar("SELECT (SELECT Status FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuthTxn)"))
        ' Modified into two items: each keeps its line, and the new denominations replace the old.
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("MC", "HM5", "C2", Fields(Payment, TwoItems("CSHPAY", "300", "150"), Denom("50", "0", "9"))), False)
        Assert.Equal("-1|P001", strRes(0) & "|" & MsgIds(strRes(1)))
        ' Both lines show C2 as last modifier, and the issued total is nine 50 notes = 450,
        ' replacing the 400.
        Assert.Equal("1:300.00:C2,2:150.00:C2|450.00", Scalar("SELECT string_agg(InsGrpSlNo || ':' || TxnAmt || ':' || LstModBy, ',' ORDER BY InsGrpSlNo) || '|' || (SELECT SUM(IssdAmt) FROM CSH_tDenomDetl) FROM CSH_tInstLdgr"))
        ' A modify that fails validation tells why; one whose operation has no waiting line changes nothing.
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("MC", "HM5", "C2", Fields(Payment, Item("CSHPAY", "S1001", "0"))), False)
        Assert.Equal("0|V002", strRes(0) & "|" & MsgIds(strRes(1)))
        strRes = New OM_CSHInstLdgr().FnSetToDB(OtherOperation(), False)
        Assert.Equal("0|V038|CSHPAY", strRes(0) & "|" & MsgIds(strRes(1)) & "|" & Scalar("SELECT OprtnID FROM FRW_tUnAuthTxn"))
        ' Zero on the first item is refused, so the ledger keeps 300 and 150.
        Assert.Equal("0|300.00,150.00", New OM_CSHInstLdgr().FnSetToDB(Scr("MC", "HM5", "C2", Fields(Payment, TwoItems("CSHPAY", "0", "160"))), False)(0) & "|" & Scalar(Amounts))
        Dim FnApprove = Function(strUser As String) New OM_CSHInstLdgr().FnSetToDB(Scr("A", "HM5", strUser, Fields(Payment, TwoItems("CSHPAY", "300", "150"))), False)
        ' C2 entered the payment, and C2's own approval answers P007.
        Assert.Equal("P007", MsgIds(FnApprove("C2")(1)))
        ' An approval whose first operation has nothing waiting approves nothing.
        strRes = New OM_CSHInstLdgr().FnSetToDB(MixedApproval(), False)
        Assert.Equal("0|U|1", strRes(0) & "|" & Scalar(Waiting))
        strRes = FnApprove("U2")
        Assert.Equal("-1|P003,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        ' U2 approves both lines, no waiting row is left, and the two lines go to history.
        Assert.Equal("A|U2|0|2", Scalar("SELECT (SELECT string_agg(DISTINCT Status || '|' || LstApprvdBy, ',') FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuthTxn) || '|' || (SELECT COUNT(*) FROM CSH_tInstLdgr_His)"))
        ' A second approval of the same entry answers P010.
        Assert.Equal("P010", MsgIds(FnApprove("U2")(1)))
    End Sub

    <Fact>
    Public Sub Payment_Rejected_OnceOnly()
        SeedWith(CounterOpen)
        PostPayment()
        Dim FnReject = Function() New OM_CSHInstLdgr().FnSetToDB(Scr("R", "HM5", "U2", Fields(Payment, Item("CSHPAY", "S1001", "400"))), False)
        Dim strRes() As String = FnReject()
        Assert.Equal("-1|P004", strRes(0) & "|" & MsgIds(strRes(1)))
        Assert.Equal("R|0", Scalar("SELECT (SELECT Status FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuthTxn)"))
        strRes = FnReject()
        ' The entry is no longer waiting, so a second rejection answers Err006.
        Assert.Equal("0|Err006", strRes(0) & "|" & MsgIds(strRes(1)))
    End Sub

    <Fact>
    Public Sub FetchVMHU_LoadAnEntry_OrTellWhyNot()
        SeedWith(CounterOpen, Pending)
        PostPayment()
        Dim strRes() As String = FetchPayment("V")
        ' The waiting payment loads with status U and one grid row.
        Assert.Equal("-1|U|1", strRes(0) & "|" & Value(strRes(1), "//SESSION/EVRECSTATUS") & "|" & Value(strRes(1), "//TBLCONTROL/OprtnDet_GridRecCnt"))
        Assert.Contains("Amount=""400""", Value(strRes(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        Assert.Contains("IssdAmt>400.00<", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
        Assert.Equal("Apprptn", Doc(Value(strRes(1), "//TBLCONTROL/PendingApp")).DocumentElement.Name)
        ' The 400 clears the earlier 100 pending, then 300 of the current 500, with or without other dues held.
        Assert.Equal("0|200|200", Dues(strRes(1), "S1001", PendingCols))
        Assert.Equal("0|200|200", Dues(FetchPayment("V", OtherDues)(1), "S1001", PendingCols))
        Assert.Contains("Amount=""400""", Value(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("V", "HM5_ABB", "C2", Payment))(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        ' History finds nothing for an entry still waiting: V002 and 1005.
        Assert.Equal("V002,1005", MsgIds(FetchPayment("H")(1)))
        strRes = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("U", "HM5", "U2", "PK=" & Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuthTxn")))
        Assert.Equal("-1|CSHPAY|1|S1001", strRes(0) & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/OprID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/InsGrpID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/AcctID"))
        Assert.Contains("IssdAmt>400.00<", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
        ' Key 99 names no waiting row, so 1005.
        Assert.Equal("1005", MsgIds(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("U", "HM5", "U2", "PK=99"))(1)))
        ' An unknown operation fails twice over with V002.
        Assert.Equal("V002,V002", MsgIds(FetchPayment("M", "OprID=NOPE")(1)))
        Call New OM_CSHInstLdgr().FnSetToDB(Scr("A", "HM5", "U2", Fields(Payment, Item("CSHPAY", "S1001", "400"))), False)
        ' After approval, viewing answers P019 and modifying answers V038, while history loads the
        ' entry with status A.
        Assert.Equal("P019", MsgIds(FetchPayment("V")(1)))
        Assert.Equal("V038", MsgIds(FetchPayment("M")(1)))
        strRes = FetchPayment("H")
        Assert.Equal("A", Value(strRes(1), "//SESSION/EVRECSTATUS"))
        Assert.Contains("TxnAmount=""400""", Value(strRes(1), "//TBLCONTROL/BOXML"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesAPendingEntryWithItsDenominations_OnceOnly()
        SeedWith(CounterOpen)
        PostPayment()
        Dim strRes() As String = New OM_CSHInstLdgr().FnDeleteFrmDB(Scr("D", "HM5", "C2", Payment))
        Assert.Equal("-1|P002", strRes(0) & "|" & MsgIds(strRes(1)))
        ' Deleting removes the ledger line, its denominations and the waiting row.
        Assert.Equal("0|0|0", Scalar("SELECT (SELECT COUNT(*) FROM CSH_tInstLdgr) || '|' || (SELECT COUNT(*) FROM CSH_tDenomDetl) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuthTxn)"))
        strRes = New OM_CSHInstLdgr().FnDeleteFrmDB(Scr("D", "HM5", "C2", Payment))
        ' Nothing is left to delete, so V038.
        Assert.Equal("0|V038", strRes(0) & "|" & MsgIds(strRes(1)))
    End Sub

    <Fact>
    Public Sub CashOpeningAndClosure_MoveCashBetweenVaultAndCounter()
        SeedWith(VaultOpen)
        ' Opens 5000 from vault V100 into C2's cash account A200.
        Dim strItem As String = Item("CSHOPEN", "V100", "5000", "TxnACNo=""A200""").Replace("SB01", "CSH01")
        Dim strRes() As String = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM6", "U1", Fields(Opening, strItem, Denom("500", "10", "0"))), False)
        Assert.Equal("-1|P020,P023,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        ' The ledger line is kept under A200 with V100 as the other account, of ledger type VAULT.
        Assert.Equal("A200|V100|VAULT", Scalar("SELECT AcctID || '|' || TxnAcctNo || '|' || LedgerType FROM CSH_tInstLdgr"))
        ' Posting opens C2's counter under group 1.
        Assert.Equal("C2|1|O", Scalar("SELECT CshrID || '|' || InsGrpID || '|' || Status FROM CSH_tCshDetl"))
        ' The vault issued the ten 500 notes.
        Assert.Equal("0.00|5000.00", Scalar("SELECT RecdAmt || '|' || IssdAmt FROM CSH_tDenomDetl WHERE DenomType = 'VLT'"))
        ' The closure uses the same item with operation CSHCLOSE and option BCSH.
        strItem = strItem.Replace("CSHOPEN", "CSHCLOSE").Replace("Option=""TCSH""", "Option=""BCSH""")
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM7", "U1", Fields(Opening, "OprID=CSHCLOSE", "TotalXML=<Total><TxnAmount>5000</TxnAmount></Total>", strItem, Denom("500", "0", "10"))), False)
        Assert.Equal("-1|P020,P023,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        Assert.Equal("C", Scalar("SELECT Status FROM CSH_tCshDetl"))
        ' The latest vault row takes back 5000.
        Assert.Equal("5000.00|0.00", Scalar("SELECT RecdAmt || '|' || IssdAmt FROM CSH_tDenomDetl WHERE DenomType = 'VLT' ORDER BY DenomDetlID DESC LIMIT 1"))
        ' Nothing to return: no posting, and the cashier of the item's cash account (TxnACNo) is closed in the
        ' item's branch; the same cashier id's counter in another branch stays open.
        SeedWith(VaultOpen, CounterOpen, CounterOpen.Replace("'B1'", "'B2'"))
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("NC", "HM7", "U1", Fields(Opening, "OprID=CSHCLOSE", "TotalXML=<Total><TxnAmount>0</TxnAmount></Total>", strItem.Replace("5000", "0"))), False)
        ' Zero returned posts nothing, so only P020 appears; the counter closes in B1 while B2's
        ' stays open.
        Assert.Equal("-1|P020|B1C,B2O", strRes(0) & "|" & MsgIds(strRes(1)) & "|" & Scalar("SELECT string_agg(BrID || Status, ',' ORDER BY BrID) FROM CSH_tCshDetl"))
        ' A waiting cash opening of two items in one currency shows one total.
        SeedWith(VaultOpen, "INSERT INTO FRW_tTxnApprv VALUES ('CSHOPEN', 'Y')")
        strRes = New OM_CSHInstLdgr().FnSetToDB(TwoOpenings(), False)
        ' With the approval row seeded, the two openings wait.
        Assert.Equal("-1|P006,P023", strRes(0) & "|" & MsgIds(strRes(1)))
        Assert.Equal("INR 5000", DenomTotal(New OM_CSHInstLdgr().FnFetchFrmDB(Scr("V", "HM6", "U1", Opening))(1)))
    End Sub

    ' A cash opening of 3000 and 2000 for C2.
    Friend Shared Function TwoOpenings() As String
        ' Two CSHOPEN items from V100 to A200, 3000 numbered 1 and 2000 numbered 2, with ten 500
        ' notes received for the whole 5000.
        Dim strItem As String = Item("CSHOPEN", "V100", "3000", "TxnACNo=""A200""").Replace("SB01", "CSH01")
        Dim strSecond As String = Item("CSHOPEN", "V100", "2000", "TxnACNo=""A200""").Replace("SB01", "CSH01").Replace("InsGrpSlNo=""1""", "InsGrpSlNo=""2""")
        Return Scr("NC", "HM6", "U1", Fields(Opening, strItem.Replace(vbLf & "</NewDataSet>", strSecond.Substring(strSecond.IndexOf(vbLf))), Denom("500", "10", "0")))
    End Function

    <Fact>
    Public Sub Drafts_SaveLoadAndPost()
        SeedWith(CounterOpen)
        ' NF saves the two items as a draft.
        Dim strRes() As String = New OM_CSHInstLdgr().FnSetToDB(Scr("NF", "HM4", "C2", Fields(Receipt, TwoItems("CSHRCPT", "1500", "500"))), False)
        Assert.Equal("-1|P005", strRes(0) & "|" & MsgIds(strRes(1)))
        Dim strPK As String = Scalar("SELECT HDU_PK_ID FROM FRW_tDraft")
        strRes = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("G", "HM4", "C2", "PK=" & strPK))
        Assert.Equal("-1|CSHRCPT|S1001", strRes(0) & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/OprID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/AcctID"))
        Assert.Contains("Amount=""1500""", Value(strRes(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        ' GC with the draft's key posts it.
        strRes = New OM_CSHInstLdgr().FnSetToDB(Scr("GC", "HM4", "C2", Fields(Receipt, TwoItems("CSHRCPT", "1500", "500"), "PK=" & strPK)), False)
        Assert.Equal("-1|P020,P023,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        ' The posted draft is gone, and its two items are on the ledger.
        Assert.Equal("0|2", Scalar("SELECT (SELECT COUNT(*) FROM FRW_tDraft) || '|' || (SELECT COUNT(*) FROM CSH_tInstLdgr)"))
        ' A draft of entries joined by "|", the last one empty: the cash of every entry counts, one row a currency.
        Call New OM_CSHInstLdgr().FnSetToDB(Scr("NF", "HM4", "C2", Fields(Receipt, JoinedEntries)), False)
        strRes = New OM_CSHInstLdgr().FnFetchFrmDB(Scr("G", "HM4", "C2", "PK=" & Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")))
        Assert.Equal("INR 2000,USD 100", DenomTotal(strRes(1)))
    End Sub

    Friend Shared ReadOnly Property JoinedEntries As String
        Get
            ' Substring(6) drops Item's "BOXML=" prefix, and the currency and serial number are
            ' set per entry.
            Dim FnEntry = Function(strAmt As String, strCy As String, strSlNo As String) Item("CSHRCPT", "S1001", strAmt).Substring(6).Replace("CyID=""INR""", "CyID=""" & strCy & """").Replace("InsGrpSlNo=""1""", "InsGrpSlNo=""" & strSlNo & """")
            ' The trailing "|" leaves an empty last entry. The totals come to INR 1500 + 500 =
            ' 2000 and USD 100.
            Return "BOXML=" & FnEntry("1500", "INR", "1") & "|" & FnEntry("100", "USD", "2") & "|" & FnEntry("500", "INR", "3") & "|"
        End Get
    End Property

    <Fact>
    Public Sub Lists_OperationsOfTheMenu_CashiersOfTheBranch_AndTheCashierOfAnEntry()
        SeedWith(CounterOpen)
        ' HM4_ABB's list includes CSHRCPT of HM4.
        Assert.Contains("<ID>CSHRCPT</ID>", New OM_CSHInstLdgr().FnRtnListItem("BSOPR", Scr("N", "HM4_ABB", "C2")))
        ' CSHPAY is on HM5, so HM4's list leaves it out.
        Assert.DoesNotContain("CSHPAY", New OM_CSHInstLdgr().FnRtnListItem("BSOPR", Scr("N", "HM4", "C2")))
        ' C3 has an empty account but still appears among B1's cashiers.
        Assert.Contains("<ID>C3</ID>", New OM_CSHInstLdgr().FnRtnListItem("CSHID", Scr("N", "HM4", "C2")))
        PostPayment()
        ' After C2's payment, group 1 of B1 on the date under CSHPAY gives -1 and C2.
        Assert.Equal("-1|C2", String.Join("|", New OM_CSHInstLdgr().Fn_CSH_sCSelCSHRID("2026-12-15", "1", "B1", "CSHPAY").Take(2)))
    End Sub
End Class
