Imports WELNONO.CASHIERS.OM

' The tests share one database, so they do not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DenmViewTests
    ''' <summary>
    ''' Control and cashier tables of the denomination screen's request. String.Format puts {0} into
    ''' AcctID and {1} into CashierID, so an empty {0} leaves the screen to find the account itself.
    ''' </summary>
    Private Const Ctl As String = "<TBLCONTROL><IsDenmReq /><BusnDt /><CSHDenmDetl_GetDenMode /><AcctID>{0}</AcctID><CSHDenmDetl_DenomXml /><CSHDenmDetl_DenomDet /></TBLCONTROL><CSH_tCashierEntity><CashierID>{1}</CashierID><BrID /></CSH_tCashierEntity>"

    ''' <summary>
    ''' Seeds cashier C1 with counter group G7 opened on 2026-12-15, and C2 with no counter at all.
    ''' Of the five denomination rows, only G7's two INR rows and its USD row of that day fall in
    ''' C1's view. The 2026-12-14 row and the VLT row of V100 lie outside it.
    ''' </summary>
    Private Shared Sub SeedCash()
        Seed("INSERT INTO CSH_tDenmReq VALUES ('1', 'Y')",
             "INSERT INTO CSH_tGenAcct VALUES ('VLT', 'V100')",
             "INSERT INTO CSH_tCashierEntity (BrID, CashierID, AcctID, CyID, AuthYN) VALUES ('B1', 'C1', 'A100', 'INR', 'Y'), ('B1', 'C2', 'A200', 'INR', 'Y')",
             "INSERT INTO CSH_tCshDetl (BrID, BusnDt, CshrID, InsGrpID, RecType) VALUES ('B1', '2026-12-15', 'C1', 'G7', 'TCSH')",
             "INSERT INTO CSH_tDenomDetl (DenomType, RefID, BrID, BusnDt, CyID, Denom, RecdCnt, RecdAmt, IssdCnt, IssdAmt) VALUES " &
             "('CSH', 'G7', 'B1', '2026-12-15', 'INR', 500, 2, 1000, 0, 0), ('CSH', 'G7', 'B1', '2026-12-15', 'INR', 100, 3, 300, 1, 100), " &
             "('CSH', 'G7', 'B1', '2026-12-14', 'INR', 500, 9, 4500, 0, 0), ('VLT', 'V100', 'B1', '2026-12-15', 'INR', 2000, 10, 20000, 0, 0), ('CSH', 'G7', 'B1', '2026-12-15', 'USD', 50, 2, 100, 0, 0)")
    End Sub

    <Fact>
    Public Sub InitPage_FillsDenmReqDateBranchAndClearsStatus()
        SeedCash()
        ' Tag N with no account opens the screen for cashier C1.
        Dim strRes() As String = New OM_CSHDenmView().FnInitPage(Req("N", "CDV", String.Format(Ctl, "", "C1")), False)
        Assert.Equal("-1", strRes(0))
        ' Y comes from the CSH_tDenmReq row seeded as ('1', 'Y'), and the date matches C1's
        ' counter row in CSH_tCshDetl.
        Assert.Equal("Y", Value(strRes(1), "//TBLCONTROL/IsDenmReq"))
        Assert.Equal("2026-12-15", Value(strRes(1), "//TBLCONTROL/BusnDt"))
        Assert.Equal("V", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_GetDenMode"))
        ' B1 is the branch of C1's row in CSH_tCashierEntity.
        Assert.Equal("B1", Value(strRes(1), "//CSH_tCashierEntity/BrID"))
        Assert.Equal("", Value(strRes(1), "/SCREEN/SESSION/EVRECSTATUS"))
    End Sub

    <Fact>
    Public Sub SetToDB_Cashier_GivesTheDaysDenominationsAndTotals()
        SeedCash()
        ' No AcctID on the screen: the cashier's account is looked up and written back.
        Dim strRes() As String = New OM_CSHDenmView().FnSetToDB(Req("E", "CDV", String.Format(Ctl, "", "C1")), False)
        Assert.Equal("-1", strRes(0))
        ' A100 is C1's account in CSH_tCashierEntity, read back because the request left AcctID
        ' empty.
        Assert.Equal("A100", Value(strRes(1), "//TBLCONTROL/AcctID"))
        Dim strDen As String = Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml")
        ' Three rows are expected: INR 500, INR 100 and USD 50 of G7 on the 15th. The 4500 row of
        ' the 14th does not count.
        Assert.Equal(3, Doc(strDen).SelectNodes("//ITEMDET").Count)
        Assert.Equal("1000.00", Value(strDen, "//ITEMDET[Denom='500.00']/RecdAmt"))
        ' INR gives 1000 + 300 received less 100 issued = 1200. USD's 100 stands alone, one total
        ' a currency.
        Assert.Equal("INR 1200.00,USD 100.00", DenomTotal(strRes(1)))
    End Sub

    <Fact>
    Public Sub SetToDB_VaultAccount_GivesTheVaultsDenominations()
        SeedCash()
        ' V100 is the account seeded for VLT, so the view reads the VLT rows instead of a
        ' cashier's group.
        Dim strRes() As String = New OM_CSHDenmView().FnSetToDB(Req("E", "CDV", String.Format(Ctl, "V100", "C1")), False)
        Assert.Equal("-1", strRes(0))
        ' The single VLT row holds 10 notes of 2000 received, so 20000.
        Assert.Equal("20000.00", Value(Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"), "//ITEMDET/RecdAmt"))
        Assert.Equal("INR 20000.00", DenomTotal(strRes(1)))
    End Sub

    <Fact>
    Public Sub SetToDB_CashierWithNothingRecorded_GivesEmptyDenominations()
        SeedCash()
        ' C2 has a cashier row but no counter row in CSH_tCshDetl, so no group's denominations are
        ' found.
        Dim strRes() As String = New OM_CSHDenmView().FnSetToDB(Req("E", "CDV", String.Format(Ctl, "", "C2")), False)
        Assert.Equal("-1", strRes(0))
        Assert.Equal("", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
    End Sub

    <Fact>
    Public Sub FetchFrmDB_N_ClearsRecordStatus()
        SeedCash()
        ' Tag N keeps the cashier id the request carried and blanks the record status.
        Dim strRes() As String = New OM_CSHDenmView().FnFetchFrmDB(Req("N", "CDV", String.Format(Ctl, "", "C1")), False)
        Assert.Equal("-1", strRes(0))
        Assert.Equal("", Value(strRes(1), "/SCREEN/SESSION/EVRECSTATUS"))
        Assert.Equal("C1", Value(strRes(1), "//CSH_tCashierEntity/CashierID"))
        ' The same request with tag V also returns -1.
        strRes = New OM_CSHDenmView().FnFetchFrmDB(Req("V", "CDV", String.Format(Ctl, "", "C1")), False)
        Assert.Equal("-1", strRes(0))
    End Sub
End Class
