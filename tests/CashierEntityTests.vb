Imports WELNONO.Cashier_OM

Public Class CashierEntityTests
    Private Const Scr As String = "<CSH_tCashierEntity><BrID>{0}</BrID><CashierID>{1}</CashierID><CashierName>Ninth</CashierName><PrdID>CSH01</PrdID><AcctID>{2}</AcctID><CyID>INR</CyID><DBrID /><DCashierID /><DAcctID /></CSH_tCashierEntity><TBLCONTROL><OprBrId /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{3}</HDU_PK_ID></TBLCONTROLDEF>"
    Private Const Cashier As String = "INSERT INTO CSH_tCashierEntity (BrID, CashierID, CashierName, PrdID, AcctID, CyID, AuthYN) VALUES ('B1', 'C1', 'First', 'CSH01', 'A100', 'INR', 'Y')"

    ''' <summary>
    ''' Run builds the request from Scr, always on branch B1, and replaces the session user U1 with
    ''' strUser wherever "&lt;evUsrId&gt;U1&lt;" occurs. "Init", "Fetch" and "Delete" go to their
    ''' own OM methods, and any other strFn goes to FnSetToDB.
    ''' </summary>
    Private Shared Function Run(ByVal strFn As String, ByVal strTag As String, ByVal strCashier As String, Optional ByVal strAcct As String = "A900", Optional ByVal strPK As String = "", Optional ByVal strUser As String = "U1", Optional ByVal strParent As String = "") As String()
        Dim strXml As String = Req(strTag, "CSHENT", String.Format(Scr, "B1", strCashier, strAcct, strPK), "<EVBRCYID>INR</EVBRCYID>").Replace("<evUsrId>U1<", "<evUsrId>" & strUser & "<")
        ' ParentMnuId stays empty unless a test passes strParent. ParentXML is always "<PARENT
        ' />", the same ScrXml the parent-menu test queues by hand.
        Dim objOM As New OM_CashierEntity With {.ParentMnuId = strParent, .ParentXML = "<PARENT />"}
        Select Case strFn
            Case "Init" : Return objOM.FnInitPage(strXml, False)
            Case "Fetch" : Return objOM.FnFetchFrmDB(strXml, False)
            Case "Delete" : Return objOM.FnDeleteFrmDB(strXml, False)
            ' FnSetToDB takes its last argument as the string "False", where the other three calls
            ' pass a Boolean.
            Case Else : Return objOM.FnSetToDB(strXml, "False")
        End Select
    End Function

    <Fact>
    Public Sub InitPage_GivesOperatorBranchNameAndCurrency()
        Seed("INSERT INTO CSH_tBranch VALUES ('B1', 'Main Branch', 'INR')")
        ' Init with an empty cashier ID is expected to fill DBrID with the branch name from
        ' CSH_tBranch and OprBrId with the operator's branch.
        Dim strRes() As String = Run("Init", "N", "")
        Assert.Equal("-1", strRes(0))
        Assert.Equal("Main Branch", Value(strRes(1), "//CSH_tCashierEntity/DBrID"))
        Assert.Equal("B1", Value(strRes(1), "//TBLCONTROL/OprBrId"))
    End Sub

    <Fact>
    Public Sub FetchN_ChecksTheKey()
        Seed(Cashier)
        ' An empty key is expected to give V002, the existing C1 status "0" with V055, and the
        ' unused C9 status "-1".
        Assert.Equal("V002", MsgIds(Run("Fetch", "N", "")(1)))
        Dim strRes() As String = Run("Fetch", "N", "C1")
        Assert.Equal("0", strRes(0))
        Assert.Equal("V055", MsgIds(strRes(1)))
        Assert.Equal("-1", Run("Fetch", "N", "C9")(0))
    End Sub

    <Fact>
    Public Sub CreateNC_StoresApprovedOrQueues_AndRefusesTheVaultAccount()
        Seed("INSERT INTO CSH_tGenAcct VALUES ('VLT', 'V100')")
        ' With no FRW_tScrApprv row for CSHENT, a create is expected to store the cashier already
        ' authorized, with LstApprvdBy "AUTO".
        Run("Set", "NC", "C9")
        Assert.Equal("Y|AUTO", Scalar("SELECT AuthYN || '|' || LstApprvdBy FROM CSH_tCashierEntity"))
        ' V100 is the VLT account seeded into CSH_tGenAcct, so a cashier on it is expected to be
        ' refused with V098.
        Assert.Equal("V098", MsgIds(Run("Set", "NC", "C8", "V100")(1)))
        Seed("INSERT INTO FRW_tScrApprv VALUES ('CSHENT', 'Y')")
        ' Once CSHENT needs approval, the create is expected to give P006, leave the row with
        ' AuthYN N and SendToEdit Y, and queue one FRW_tUnAuth entry.
        Assert.Equal("P006", MsgIds(Run("Set", "NC", "C9")(1)))
        Assert.Equal("N|Y|1", Scalar("SELECT AuthYN || '|' || SendToEdit || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM CSH_tCashierEntity"))
        ' Rejected once: the queue entry goes; nothing waits for a second reject.
        Assert.Equal("-1|P004|0", String.Join("|", Run("Set", "R", "C9", "A900", "", "U2").Select(Function(s, i) If(i = 1, MsgIds(s), s)).Take(2)) & "|" & Scalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
        ' The first reject has already removed the queue entry, so a second one is expected to
        ' fail with status "0" and E001.
        Dim strRes() As String = Run("Set", "R", "C9", "A900", "", "U2")
        Assert.Equal("0|E001", strRes(0) & "|" & MsgIds(strRes(1)))
        ' Under a parent menu, the parent's entry waiting under the same key is found, not queued again.
        Seed("INSERT INTO FRW_tScrApprv VALUES ('CSHENT', 'Y')", "INSERT INTO FRW_tUnAuth (MnuID, ScrKey, BrID, RecStat, ScrXml) VALUES ('PARENT', 'B1|C9|INR', 'B1', '', '<PARENT />')")
        ' The parent's entry is keyed 'B1|C9|INR' (branch, cashier, currency). The count then
        ' expects one PARENT and one CSHENT entry.
        Assert.Equal("P006", MsgIds(Run("Set", "NC", "C9", strParent:="PARENT")(1)))
        Assert.Equal("PARENT:1,CSHENT:1", Scalar("SELECT string_agg(MnuID || ':' || n, ',' ORDER BY MnuID DESC) FROM (SELECT MnuID, COUNT(*) AS n FROM FRW_tUnAuth GROUP BY MnuID) q"))
    End Sub

    <Fact>
    Public Sub Drafts_SaveLoadUpdateAndCreateFromDraft()
        Seed()
        ' NF is expected to save a draft (P005) that Fetch G reads back by HDU_PK_ID "1". An
        ' unknown id, 99, gives Nothing.
        Assert.Equal("P005", MsgIds(Run("Set", "NF", "C9")(1)))
        Dim strRes() As String = Run("Fetch", "G", "", "", "1")
        Assert.Equal("C9", Value(strRes(1), "//CSH_tCashierEntity/CashierID"))
        Assert.Null(Run("Fetch", "G", "", "", "99"))
        Assert.Equal("P005", MsgIds(Run("Set", "GF", "C7", "A700", "1")(1)))
        ' GC creates from draft 1 with account A700 and is expected to leave FRW_tDraft empty.
        Run("Set", "GC", "C7", "A700", "1")
        Assert.Equal("A700|0", Scalar("SELECT AcctID || '|' || (SELECT COUNT(*) FROM FRW_tDraft) FROM CSH_tCashierEntity"))
    End Sub

    <Fact>
    Public Sub ModifyAndApprove_ThroughTheQueue()
        Seed(Cashier, "INSERT INTO FRW_tScrApprv VALUES ('CSHENT', 'Y')")
        Assert.Equal("A100", Value(Run("Fetch", "M", "C1", "")(1), "//CSH_tCashierEntity/AcctID"))
        ' Under approval, MC is expected to give P001 while the stored row keeps A100 and gets
        ' SendToEdit Y. The new account A555 waits only in the queue.
        Assert.Equal("P001", MsgIds(Run("Set", "MC", "C1", "A555", strParent:="PARENT")(1)))
        Assert.Equal("A100|Y", Scalar("SELECT AcctID || '|' || SendToEdit FROM CSH_tCashierEntity"))
        ' The parent menu's entry is queued under the same key and branch.
        Assert.Equal("B1|C1|INR|B1", Scalar("SELECT ScrKey || '|' || BrID FROM FRW_tUnAuth WHERE MnuID = 'PARENT'"))
        Dim strPending() As String = Run("Fetch", "M", "C1", "")
        Assert.Equal("-1|A555", strPending(0) & "|" & Value(strPending(1), "//CSH_tCashierEntity/AcctID"))
        ' Fetch U with the CSHENT queue entry's HDU_PK_ID is expected to show the queued A555.
        Assert.Equal("A555", Value(Run("Fetch", "U", "C1", "", Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE MnuID = 'CSHENT'"))(1), "//CSH_tCashierEntity/AcctID"))
        ' Approval by U1, who made the change, is expected to give P007. Approval by U2 gives
        ' P003: it applies A555, empties the CSHENT queue and adds one CSH_tCshBaln row. A repeat
        ' by U2 gives P010.
        Assert.Equal("P007", MsgIds(Run("Set", "A", "C1", "A555")(1)))
        Assert.Equal("P003", MsgIds(Run("Set", "A", "C1", "A555", "", "U2")(1)))
        Assert.Equal("A555|Y|0|1", Scalar("SELECT AcctID || '|' || AuthYN || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'CSHENT') || '|' || (SELECT COUNT(*) FROM CSH_tCshBaln WHERE AcctID = 'A555') FROM CSH_tCashierEntity"))
        Assert.Equal("P010", MsgIds(Run("Set", "A", "C1", "A555", "", "U2")(1)))
    End Sub

    <Fact>
    Public Sub ModifyDirect_View_History_Reject_MarkDelete_AndDelete()
        Seed(Cashier)
        ' A direct modify with no cashier ID is expected to give status "0" and V002.
        Assert.Equal("0|V002", String.Join("|", Run("Set", "MC", "").Select(Function(s, i) If(i = 1, MsgIds(s), s)).Take(2)))
        Assert.Equal("P001", MsgIds(Run("Set", "MC", "C1", "A555")(1)))
        Assert.Equal("A555", Value(Run("Fetch", "V", "C1", "")(1), "//CSH_tCashierEntity/AcctID"))
        Assert.Equal("V017", MsgIds(Run("Fetch", "V", "C2", "")(1)))
        ' Fetch H with id 1 is expected to return the history row holding A555.
        Assert.Equal("A555", Value(Run("Fetch", "H", "C1", "", "1")(1), "//CSH_tCashierEntity/AcctID"))
        Assert.Equal("E001", MsgIds(Run("Set", "R", "C1")(1)))
        ' D is expected only to mark the row (RecStat D, Reject empty). The Delete call afterwards
        ' removes it.
        Assert.Equal("P002", MsgIds(Run("Set", "D", "C1")(1)))
        Assert.Equal("|D", Scalar("SELECT COALESCE(Reject, '') || '|' || RecStat FROM CSH_tCashierEntity"))
        Assert.Equal("P004", MsgIds(Run("Delete", "D", "C1")(1)))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM CSH_tCashierEntity"))
    End Sub

    <Fact>
    Public Sub RtnListItem_GivesTheBranches()
        Seed("INSERT INTO CSH_tBranch VALUES ('B1', 'Main Branch', 'INR'), ('B2', 'City', 'INR')")
        Dim strRes As String = New OM_CashierEntity().FnRtnListItem("BRANCH", Req("N", "CSHENT", String.Format(Scr, "B1", "", "", "")))
        ' BRANCH is expected to give one ITEM per CSH_tBranch row, two here.
        Assert.Equal(2, Doc(strRes).SelectNodes("//ITEM").Count)
    End Sub
End Class
