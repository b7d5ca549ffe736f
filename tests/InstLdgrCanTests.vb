Imports WELNONO.CASHIERS.OM
Imports T = WELNONOCASHIERS.Tests.InstLdgrTests

''' <summary>The instrument cancellation screen runs the cashier transactions' jobs through its own code.</summary>
Public Class InstLdgrCanTests
    ''' <summary>
    ''' Cashier C2 enters a CSHPAY of 400 on S1001 and pays out four 100 notes, so the issued 400
    ''' matches the amount. CSHPAY has a FRW_tTxnApprv row in the base seed, so the entry waits for
    ''' approval.
    ''' </summary>
    Private Shared Function PostPayment() As String()
        Return New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("NC", "HM5", "C2", T.Fields(T.Payment, T.Item("CSHPAY", "S1001", "400"), T.Denom("100", "0", "4"))), False)
    End Function

    <Fact>
    Public Sub InitPage_MakesTheUserTheCashier_OrLoadsTheCashOpening()
        T.SeedWith()
        ' This screen's FnInitPage takes only the request, and for HM4 it puts the user C2 into
        ' the header as cashier.
        Assert.Equal("C2", Value(New OM_CSHInstLdgr_can().FnInitPage(T.Scr("N", "HM4", "C2"))(1), "//CSH_tInstLdgrHdr/CshrID"))
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnInitPage(T.Scr("N", "HM6", "U1"))
        ' For HM6 as U1 the cash opening is loaded: operation CSHOPEN, the vault account V100
        ' seeded under VLT, and denominations required.
        Assert.Equal("-1|CSHOPEN|V100|Y", strRes(0) & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/OprID") & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/AcctID") & "|" & Value(strRes(1), "//TBLCONTROL/IsDenmReq"))
    End Sub

    <Fact>
    Public Sub FetchN_ChecksOnlyAnAddedItem_ThenLoadsItsEntry()
        T.SeedWith()
        ' An empty Login gets -1 and no message ids here, while OM_CSHInstLdgr answers V093 to the
        ' same opening.
        Dim strPlain() As String = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("N", "HM6", "U1", T.Fields(T.Opening, "Login=")))
        Assert.Equal("-1|", strPlain(0) & "|" & MsgIds(strPlain(1)))
        ' Built as a lambda, so each call sends the same payment fetch with ChkForIDH=Y against
        ' the data as it then stands.
        Dim FnIDH = Function() New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("N", "HM5", "C2", T.Fields(T.Payment, "ChkForIDH=Y")))
        ' Without a counter row for C2, the answer begins with V094.
        Assert.StartsWith("V094", MsgIds(FnIDH()(1)))
        T.SeedWith(T.CounterOpen)
        ' With C2's counter open but nothing posted yet, the fetch answers V017.
        Assert.Equal("V017", MsgIds(FnIDH()(1)))
        PostPayment()
        Dim strRes() As String = FnIDH()
        ' Once the payment waits, the same fetch loads it: record status U and one grid row.
        Assert.Equal("-1|U|1", strRes(0) & "|" & Value(strRes(1), "//SESSION/EVRECSTATUS") & "|" & Value(strRes(1), "//TBLCONTROL/OprtnDet_GridRecCnt"))
    End Sub

    <Fact>
    Public Sub UIEvent_OperationAndAccount()
        T.SeedWith()
        ' Leaving the operation field looks up CSHRCPT's name.
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.Scr("N", "HM4", "C2", T.Receipt), "TXTOprID", "LostFocus")
        Assert.Equal("-1|Cash receipt", strRes(0) & "|" & Value(strRes(1), "//TBLCONTROL/OprtnName"))
        ' Changing the account fills S1001's holder name and customer id.
        strRes = New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.Scr("N", "HM4", "C2", T.Receipt), "TXTAcctID", "TextChanged")
        Assert.Equal("-1|Ravi Kumar|CUS01", strRes(0) & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/DAcctID") & "|" & Value(strRes(1), "//TBLCONTROL/CusID"))
        ' S1003 is seeded with status C, which gives V099 in a new entry.
        Assert.Equal("V099", MsgIds(New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.Scr("N", "HM4", "C2", T.Fields(T.Receipt, "AcctID=S1003")), "TXTAcctID", "TextChanged")(1)))
        ' In a modify the closed account stays refused.
        Assert.Equal("0|V099", String.Join("|", New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.Scr("M", "HM5", "C2", T.Fields(T.Payment, "AcctID=S1003")), "TXTAcctID", "TextChanged").Select(Function(s, i) If(i = 1, MsgIds(s), s)).Take(2)))
    End Sub

    <Fact>
    Public Sub UIEvent_Dues_ChargesClosureReversalAndPenalty()
        T.SeedWith(T.Loans)
        ' L2's options were overpaid by 30 and 20, so closing it reverses 50 to S1001 under XSREV,
        ' as the SAM_tXsIntRev row names.
        Assert.Equal("50|XSREV|S1001|Excess interest", T.Reversal(New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.LoanClosure(), "TXTAcctID", "TextChanged")(1)))
        ' LNPAY has its own FRW_tTxnApprv row in T.Loans, so the loan payment waits and answers
        ' P006 and P023.
        Assert.Equal("P006,P023", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.LoanPayment(), False)(1)))
        ' The waiting loan payment shows L1's 164.93 again, and the held S9 row of OtherDues does
        ' not alter it.
        Assert.Equal("164.93", T.Dues(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("V", "HM5", "C2", T.Fields(T.Loan, T.OtherDues)))(1), "L1", "OverDueAmt"))
        T.SeedWith(T.Deposit)
        ' The S1001 due already held on the screen comes first, and R1's dues follow it.
        Assert.Equal("S1001,R1", T.DueAccounts(New OM_CSHInstLdgr_can().FnCallFrmUIEvent(T.Scr("N", "HM4", "C2", T.DepositHeld), "TXTAcctID", "TextChanged")(1)))
    End Sub

    <Fact>
    Public Sub Receipt_PostedAtOnce_ThenViewSaysApproved_AndHistoryLoadsIt()
        T.SeedWith(T.CounterOpen)
        ' CSHRCPT has no FRW_tTxnApprv row, so this receipt is posted at once.
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("NC", "HM4", "C2", T.Fields(T.Receipt, T.Item("CSHRCPT", "S1001", "1500"))), False)
        Assert.Equal("-1|P020,P023,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        strRes = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("V", "HM4", "C2", T.Receipt))
        ' Viewing an entry already posted answers 0 with P019.
        Assert.Equal("0|P019", strRes(0) & "|" & MsgIds(strRes(1)))
        strRes = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("H", "HM4", "C2", T.Receipt))
        ' History loads the posted item back into BOXML with its 1500.
        Assert.Contains("TxnAmount=""1500""", Value(strRes(1), "//TBLCONTROL/BOXML"))
        strRes = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("H", "HM4", "C2", T.Fields(T.Receipt, "InsGrpID=99")))
        ' No entry has group 99, so history answers V002 and 1005.
        Assert.Equal("0|V002,1005", strRes(0) & "|" & MsgIds(strRes(1)))
        ' A failed first item stops the entry; an entry of nothing posts nothing.
        Assert.Equal("0|1", New OM_CSHInstLdgr_can().FnSetToDB(T.FailedThenValid(), False)(0) & "|" & Scalar("SELECT COUNT(*) FROM CSH_tInstLdgr"))
        strRes = New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("NC", "HM4", "C2", T.Receipt), False)
        ' A receipt with no BOXML item answers E001.
        Assert.Equal("0|E001", strRes(0) & "|" & MsgIds(strRes(1)))
    End Sub

    <Fact>
    Public Sub Payment_QueuedModifiedApproved_OrRejected()
        ' Pending gives S1001 100 of earlier dues and 500 of the current period. SecondPayment
        ' adds CSHPAY2 on HM5 for OtherOperation.
        T.SeedWith(T.CounterOpen, T.Pending, T.SecondPayment)
        Assert.Equal("P006,P023", MsgIds(PostPayment()(1)))
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("V", "HM5", "C2", T.Payment))
        ' The 400 clears the earlier 100, then 300 of the current 500, leaving 0, 200 and 200.
        Assert.Equal("0|200|200|Apprptn", T.Dues(strRes(1), "S1001", T.PendingCols) & "|" & Doc(Value(strRes(1), "//TBLCONTROL/PendingApp")).DocumentElement.Name)
        Assert.Equal("0|200|200", T.Dues(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("V", "HM5", "C2", T.Fields(T.Payment, T.OtherDues)))(1), "S1001", T.PendingCols))
        Assert.Contains("Amount=""400""", Value(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("M", "HM5", "C2", T.Payment))(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        ' The HM5_ABB menu loads the same waiting entry for a modify.
        Assert.Contains("Amount=""400""", Value(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("M", "HM5_ABB", "C2", T.Payment))(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        ' The modify splits the payment into 300 and 150, with nine 50 notes issued (450).
        Assert.Equal("P001", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("MC", "HM5", "C2", T.Fields(T.Payment, T.TwoItems("CSHPAY", "300", "150"), T.Denom("50", "0", "9"))), False)(1)))
        Assert.Equal("V002", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("MC", "HM5", "C2", T.Fields(T.Payment, T.Item("CSHPAY", "S1001", "0"))), False)(1)))
        ' OtherOperation modifies into CSHPAY2, which has no waiting line. The answer is 0 and the
        ' waiting row still names CSHPAY.
        Assert.Equal("0|CSHPAY", New OM_CSHInstLdgr_can().FnSetToDB(T.OtherOperation(), False)(0) & "|" & Scalar("SELECT OprtnID FROM FRW_tUnAuthTxn"))
        ' A modify with a zero item is refused, so the amounts stay 300 and 150.
        Assert.Equal("0|300.00,150.00", New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("MC", "HM5", "C2", T.Fields(T.Payment, T.TwoItems("CSHPAY", "0", "160"))), False)(0) & "|" & Scalar(T.Amounts))
        ' Each line keeps its serial number, and the new 450 of denominations replaces the earlier
        ' 400.
        Assert.Equal("1:300.00,2:150.00|450.00", Scalar("SELECT string_agg(InsGrpSlNo || ':' || TxnAmt, ',' ORDER BY InsGrpSlNo) || '|' || (SELECT SUM(IssdAmt) FROM CSH_tDenomDetl) FROM CSH_tInstLdgr"))
        ' U2 loads the waiting entry by its FRW_tUnAuthTxn key and finds group 1.
        strRes = New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("U", "HM5", "U2", "PK=" & Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuthTxn")))
        Assert.Equal("-1|1", strRes(0) & "|" & Value(strRes(1), "//CSH_tInstLdgrHdr/InsGrpID"))
        Assert.Contains("IssdAmt>450.00<", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
        Assert.Equal("1005", MsgIds(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("U", "HM5", "U2", "PK=99"))(1)))
        ' The first item is under CSHRCPT, which has nothing waiting, so no line is approved and
        ' the one waiting row stays.
        Assert.Equal("0|U|1", New OM_CSHInstLdgr_can().FnSetToDB(T.MixedApproval(), False)(0) & "|" & Scalar(T.Waiting))
        strRes = New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("A", "HM5", "U2", T.Fields(T.Payment, T.TwoItems("CSHPAY", "300", "150"))), False)
        Assert.Equal("-1|P003,P042", strRes(0) & "|" & MsgIds(strRes(1)))
        ' After U2's approval every ledger line has status A.
        Assert.Equal("A", Scalar("SELECT string_agg(DISTINCT Status, '') FROM CSH_tInstLdgr"))
        PostPayment()
        ' PostPayment above made group 2. Rejecting group 2 marks only that entry R.
        strRes = New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("R", "HM5", "U2", T.Fields(T.Payment, "InsGrpID=2", T.Item("CSHPAY", "S1001", "400"))), False)
        Assert.Equal("-1|P004|R", strRes(0) & "|" & MsgIds(strRes(1)) & "|" & Scalar("SELECT Status FROM CSH_tInstLdgr WHERE InsGrpID = 2"))
    End Sub

    <Fact>
    Public Sub Drafts_SaveUpdateLoadAndPost()
        T.SeedWith(T.CounterOpen)
        ' NF saves the receipt as a draft and answers P005.
        Assert.Equal("P005", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("NF", "HM4", "C2", T.Fields(T.Receipt, T.Item("CSHRCPT", "S1001", "1500"))), False)(1)))
        ' GF with PK=1 rewrites that draft with 1800 and again answers P005.
        Assert.Equal("P005", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("GF", "HM4", "C2", T.Fields(T.Receipt, T.Item("CSHRCPT", "S1001", "1800"), "PK=1")), False)(1)))
        Assert.Contains("Amount=""1800""", Value(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("G", "HM4", "C2", "PK=1"))(1), "//TBLCONTROL/OprtnDet_GrdXml"))
        ' GC posts the draft's two items and removes the draft.
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("GC", "HM4", "C2", T.Fields(T.Receipt, T.TwoItems("CSHRCPT", "1800", "200"), "PK=1")), False)
        Assert.Equal("-1|0|1800.00,200.00", strRes(0) & "|" & Scalar("SELECT COUNT(*) FROM FRW_tDraft") & "|" & Scalar("SELECT string_agg(TxnAmt::text, ',' ORDER BY InsGrpSlNo) FROM CSH_tInstLdgr"))
        Call New OM_CSHInstLdgr_can().FnSetToDB(T.Scr("NF", "HM4", "C2", T.Fields(T.Receipt, T.JoinedEntries)), False)
        ' JoinedEntries totals INR 1500 + 500 = 2000 and USD 100.
        Assert.Equal("INR 2000,USD 100", DenomTotal(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("G", "HM4", "C2", "PK=" & Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")))(1)))
    End Sub

    <Fact>
    Public Sub CashOpening_Waiting_ShowsOneTotalACurrency()
        ' VaultOpen lets the cash opening through, and the FRW_tTxnApprv row makes CSHOPEN wait.
        T.SeedWith(T.VaultOpen, "INSERT INTO FRW_tTxnApprv VALUES ('CSHOPEN', 'Y')")
        Assert.Equal("P006,P023", MsgIds(New OM_CSHInstLdgr_can().FnSetToDB(T.TwoOpenings(), False)(1)))
        ' The waiting 3000 and 2000 share INR, so they show as a single total of 5000.
        Assert.Equal("INR 5000", DenomTotal(New OM_CSHInstLdgr_can().FnFetchFrmDB(T.Scr("V", "HM6", "U1", T.Opening))(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesAPendingEntry_AndListsWork()
        T.SeedWith(T.CounterOpen)
        PostPayment()
        ' Queried for date, group 1, branch B1 and CSHPAY, the answer's first element is -1 and
        ' its second is C2, who posted the payment.
        Assert.Equal("-1|C2", String.Join("|", New OM_CSHInstLdgr_can().Fn_CSH_sCSelCSHRID("2026-12-15", "1", "B1", "CSHPAY").Take(2)))
        Assert.Contains("<ID>CSHPAY</ID>", New OM_CSHInstLdgr_can().FnRtnListItem("BSOPR", T.Scr("N", "HM5", "C2")))
        Assert.Contains("<ID>C2</ID>", New OM_CSHInstLdgr_can().FnRtnListItem("CSHID", T.Scr("N", "HM5", "C2")))
        ' Deleting the waiting payment answers P002 and leaves no ledger row.
        Dim strRes() As String = New OM_CSHInstLdgr_can().FnDeleteFrmDB(T.Scr("D", "HM5", "C2", T.Payment))
        Assert.Equal("-1|P002|0", strRes(0) & "|" & MsgIds(strRes(1)) & "|" & Scalar("SELECT COUNT(*) FROM CSH_tInstLdgr"))
    End Sub
End Class
