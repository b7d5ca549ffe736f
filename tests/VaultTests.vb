Imports WELNONO.CASHIERS.OM
Imports WELNONO.CSH_OM

''' <summary>
''' Each test calls one screen object method with a request built by Req and checks the returned
''' array. As the asserts show, element 0 is the result code: "-1" on success, "0" on a refused save
''' and "1" when nothing is found. Element 1 is the answer XML.
''' </summary>
Public Class VaultTests
    ''' <summary>
    ''' Vault opening screen data. {0} fills HDU_PK_ID, the history row key, which stays empty
    ''' except in the history fetches.
    ''' </summary>
    Private Const Open As String = "<CSH_tVaultDetls><BrId>B1</BrId><BusnsDt>2026-12-15</BusnsDt><Status /></CSH_tVaultDetls><TBLCONTROL><CSHDenmDetl_GetDenMode /><CSHDenmDetl_DenomXml /><CSHDenmDetl_DenomDet /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{0}</HDU_PK_ID></TBLCONTROLDEF>"
    ''' <summary>
    ''' Vault closing screen data, where {0} fills IsParent with "true" or "false".
    ''' </summary>
    Private Const Close As String = "<CSH_tCashierDetls><BrID /><BusnsDt /><IsParent>{0}</IsParent></CSH_tCashierDetls><TBLCONTROL><IsDenmReq /><CSHDenmDetl_GetDenMode /><CSHDenmDetl_DenomXml /><CSHDenmDetl_DenomDet /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF>"
    ''' <summary>
    ''' Two V100 rows at B1: INR 500 × 10 gives the 5000 total and USD 100 × 2 gives 200, which the
    ''' answers show with two decimals as 5000.00 and 200.00.
    ''' </summary>
    Private Const Vault As String = "INSERT INTO CSH_tDenomDetl (DenomType, RefID, BrID, BusnDt, CyID, Denom, RecdCnt, RecdAmt) VALUES ('VLT', 'V100', 'B1', '2026-12-15', 'INR', 500, 10, 5000), ('VLT', 'V100', 'B1', '2026-12-15', 'USD', 100, 2, 200)"
    ''' <summary>
    ''' An already opened and approved day for B1, seeded when a test needs the vault open.
    ''' </summary>
    Private Const VaultOpen As String = "INSERT INTO CSH_tVaultDetls (BrID, BusnsDt, Status, Approve) VALUES ('B1', '2026-12-15', 'O', 'Y')"

    ''' <summary>
    ''' Seed truncates every table first, so each call starts over with the denomination requirement
    ''' on, the vault account V100 and its denominations, then any extra rows.
    ''' </summary>
    Private Shared Sub SeedVault(ByVal ParamArray strMore() As String)
        Seed({"INSERT INTO CSH_tDenmReq VALUES ('1', 'Y')", "INSERT INTO CSH_tGenAcct VALUES ('VLT', 'V100')", Vault}.Concat(strMore).ToArray())
    End Sub

    <Fact>
    Public Sub Opening_InitPage_GivesBranchDateDenominationsAndTheDaysStatus()
        SeedVault(VaultOpen)
        ' Tag N asks for the page's initial values, and the day's status comes back as the stored
        ' code O.
        Dim strRes() As String = New OM_Vaultopening().FnInitPage(Req("N", "VOP", String.Format(Open, "")))
        Assert.Equal("-1", strRes(0))
        Assert.Equal("O", Value(strRes(1), "//CSH_tVaultDetls/Status"))
        Assert.Contains("5000.00", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
        Assert.Contains("CyID=""INR"" Amount=""5000.00""", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomDet"))
        Assert.Contains("CyID=""USD"" Amount=""200.00""", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomDet"))
    End Sub

    <Fact>
    Public Sub Opening_SetToDB_StoresTheDayApprovedAtOnce_ThenRefusesASecondOpening()
        SeedVault()
        ' A row without branch and date opens the session's day, the one that was checked.
        Dim strRes() As String = New OM_Vaultopening().FnSetToDB(Req("E", "VOP", String.Format(Open, "").Replace("<BrId>B1</BrId><BusnsDt>2026-12-15</BusnsDt>", "<BrId /><BusnsDt />")), False)
        Assert.Equal("-1", strRes(0))
        Assert.Equal("P020", MsgIds(strRes(1)))
        ' No FRW_tScrApprv row asks for authorization, so the day is stored approved at once with
        ' Auto as approver, and one history row is written with it.
        Assert.Equal("B1|2026-12-15|O|Auto|Y|N", Scalar("SELECT BrID || '|' || BusnsDt || '|' || Status || '|' || LstApprvdBy || '|' || Approve || '|' || SendToEdit FROM CSH_tVaultDetls"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM CSH_tVaultDetls_His"))
        ' Opening the same day again without override is refused with code "0" and V054.
        strRes = New OM_Vaultopening().FnSetToDB(Req("E", "VOP", String.Format(Open, "")), False)
        Assert.Equal("0", strRes(0))
        Assert.Equal("V054", MsgIds(strRes(1)))
    End Sub

    <Fact>
    Public Sub Opening_SetToDB_WaitsForAuthorizationWhenTheMenuNeedsIt()
        ' An FRW_tScrApprv row with Y for menu VOP makes the save wait: it stores Approve N and
        ' SendToEdit Y and answers P006.
        SeedVault("INSERT INTO FRW_tScrApprv VALUES ('VOP', 'Y')")
        Dim strRes() As String = New OM_Vaultopening().FnSetToDB(Req("E", "VOP", String.Format(Open, "")), False)
        Assert.Equal("P006", MsgIds(strRes(1)))
        Assert.Equal("N|Y", Scalar("SELECT Approve || '|' || SendToEdit FROM CSH_tVaultDetls"))
    End Sub

    <Fact>
    Public Sub Opening_SetToDB_WithOverride_UpdatesTheStoredDay()
        SeedVault(VaultOpen)
        ' A remark the user typed stays text.
        Dim strScreen As String = String.Format(Open, "").Replace("<Status />", "<Status /><Remarks>2 notes &lt; 100</Remarks>")
        ' Override True updates the day already stored instead of refusing it with V054, recording
        ' the session user as modifier.
        Dim strRes() As String = New OM_Vaultopening().FnSetToDB(Req("E", "VOP", strScreen), True)
        Assert.Equal("-1", strRes(0))
        Assert.Equal("P001", MsgIds(strRes(1)))
        Assert.Equal("U1", Scalar("SELECT LstModBy FROM CSH_tVaultDetls"))
    End Sub

    <Fact>
    Public Sub Opening_FetchFrmDB_ViewAndHistory_ShowOpen_OrV017()
        ' With no stored day, viewing answers "1" and V017.
        SeedVault()
        Dim strRes() As String = New OM_Vaultopening().FnFetchFrmDB(Req("V", "VOP", String.Format(Open, "")))
        Assert.Equal("1", strRes(0))
        Assert.Equal("V017", MsgIds(strRes(1)))
        Call New OM_Vaultopening().FnSetToDB(Req("E", "VOP", String.Format(Open, "")), False)
        strRes = New OM_Vaultopening().FnFetchFrmDB(Req("V", "VOP", String.Format(Open, "")))
        Assert.Equal("-1", strRes(0))
        ' Once opened, the status is shown as Open rather than the stored code O.
        Assert.Equal("Open", Value(strRes(1), "//CSH_tVaultDetls/Status"))
        Assert.Contains("5000.00", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomXml"))
        ' Tag H reads the history row whose key is HDU_PK_ID: 1 is the row written by the opening
        ' above, while 99 matches none and gives V017.
        strRes = New OM_Vaultopening().FnFetchFrmDB(Req("H", "VOP", String.Format(Open, "1")))
        Assert.Equal("-1", strRes(0))
        Assert.Equal("Open", Value(strRes(1), "//CSH_tVaultDetls/Status"))
        Assert.Equal("U1", Value(strRes(1), "//CSH_tVaultDetls/CRTDBY"))
        strRes = New OM_Vaultopening().FnFetchFrmDB(Req("H", "VOP", String.Format(Open, "99")))
        Assert.Equal("V017", MsgIds(strRes(1)))
        ' The screen's branch B2 is open, the session's branch B1 has no status row of the day.
        Seed("INSERT INTO CSH_tVaultDetls (BrID, BusnsDt, Status, Approve) VALUES ('B2', '2026-12-15', 'O', 'Y')")
        ' Seed truncated everything, so only B2's row exists, and the lookup goes by the screen's
        ' branch.
        strRes = New OM_Vaultopening().FnFetchFrmDB(Req("V", "VOP", String.Format(Open, "").Replace("B1", "B2")))
        Assert.Equal("-1", strRes(0))
        ' Data without the TBLCONTROL and TBLCONTROLDEF parts makes the fetch throw.
        Assert.ThrowsAny(Of Exception)(Function() New OM_Vaultopening().FnFetchFrmDB(Req("V", "VOP", "<CSH_tVaultDetls><BrId>B1</BrId></CSH_tVaultDetls>")))
    End Sub

    <Fact>
    Public Sub Closing_InitPage_GivesDenmReqBranchDateAndVaultTotals()
        SeedVault()
        ' The screen leaves branch and date empty, so they come back from the session, and
        ' IsDenmReq carries the Y seeded in CSH_tDenmReq.
        Dim strRes() As String = New OM_VaultClose().FnInitPage(Req("N", "VCL", String.Format(Close, "true")))
        Assert.Equal("-1", strRes(0))
        Assert.Equal("Y", Value(strRes(1), "//TBLCONTROL/IsDenmReq"))
        Assert.Equal("B1", Value(strRes(1), "//CSH_tCashierDetls/BrID"))
        Assert.Equal("2026-12-15", Value(strRes(1), "//CSH_tCashierDetls/BusnsDt"))
        Assert.Contains("CyID=""INR"" Amount=""5000.00""", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomDet"))
        Assert.Contains("CyID=""USD"" Amount=""200.00""", Value(strRes(1), "//TBLCONTROL/CSHDenmDetl_DenomDet"))
    End Sub

    <Fact>
    Public Sub Closing_SetToDB_RefusesWithOpenCashOrClosedVault_ElseClosesTheDay()
        Dim strCash As String = "INSERT INTO CSH_tCshDetl (BrID, BusnDt, CshrID, InsGrpID, RecType, Status) VALUES ('B1', '2026-12-15', 'C1', 'G1', 'TCSH', '{0}')"
        ' A cashier's cash row still open (status O) blocks the closing with V053, and the vault
        ' day stays open.
        SeedVault(VaultOpen, String.Format(strCash, "O"))
        Dim strRes() As String = New OM_VaultClose().FnSetToDB(Req("E", "VCL", String.Format(Close, "true")), False)
        Assert.Equal("V053", MsgIds(strRes(1)))
        Assert.Equal("O", Scalar("SELECT Status FROM CSH_tVaultDetls"))

        ' Cash closed but no vault row for the day gives P018.
        SeedVault(String.Format(strCash, "C"))
        strRes = New OM_VaultClose().FnSetToDB(Req("E", "VCL", String.Format(Close, "true")), False)
        Assert.Equal("P018", MsgIds(strRes(1)))

        ' With the vault open and the cash closed, the day closes to C, modified by the session
        ' user.
        SeedVault(VaultOpen, String.Format(strCash, "C"))
        strRes = New OM_VaultClose().FnSetToDB(Req("E", "VCL", String.Format(Close, "true")), False)
        Assert.Equal("-1", strRes(0))
        Assert.Equal("P017", MsgIds(strRes(1)))
        Assert.Equal("C|U1", Scalar("SELECT Status || '|' || LstModBy FROM CSH_tVaultDetls"))
    End Sub

    <Fact>
    Public Sub Closing_CallFrmUIEvent_SetsTaskNameFromIsParent()
        ' Nothing is seeded here: IsParent true sets evTASKNAME to TopLevel D in the answer's
        ' session, and false sets TopLevelEn.
        Dim strRes() As String = New OM_VaultClose().FnCallFrmUIEvent(Req("E", "VCL", String.Format(Close, "true")), "IsParent", "change")
        Assert.Equal("TopLevel D", Value(strRes(1), "/SCREEN/SESSION/evTASKNAME"))
        strRes = New OM_VaultClose().FnCallFrmUIEvent(Req("E", "VCL", String.Format(Close, "false")), "IsParent", "change")
        Assert.Equal("TopLevelEn", Value(strRes(1), "/SCREEN/SESSION/evTASKNAME"))
    End Sub
End Class
