Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' Posting of instrument ledger entries. Each call gets the screen XML whose TBLCONTROL.BOXML holds
''' the items (ITEMDET rows) of one operation, and works inside the caller's transaction. An item
''' becomes a ledger line a GL head of the operation that it carries an amount under, or one line
''' under the main head for its TxnAmount. Answers: (0) "-1" done, (1) the instrument group,
''' (2) the reference (the first line's number), (4) the screen's messages; or (0) "0" and (1) the
''' error message XML.
''' </summary>
Public Class clsInstLdgrPosting
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objTdll As New StrManip
    Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private _ScrXmlCaption As String

    ' The entry of the call: the screen XML's session, tables and messages, its header row, the
    ' session values and the header's operation and instrument group.
    Private ColnEntVar() As Collection
    Private dsEnt As DataSet
    Private StrErrMsg As String
    Private drHdr As DataRow
    Private strOprBrID As String
    Private strBusnDt As String
    Private strUserID As String
    Private strLogDt As String
    Private strOprID As String
    Private strInsGrp As String

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    Private Sub FnReadEntry(ByVal strXML As String)
        ColnEntVar = Nothing
        dsEnt = Nothing
        StrErrMsg = Nothing
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEnt, StrErrMsg)
        drHdr = dsEnt.Tables("CSH_tInstLdgrHdr").Rows(0)
        With objBnkSysGen
            strOprBrID = .FnRtnEntColValue(ColnEntVar, "EVBRID")
            strBusnDt = .FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            strUserID = .FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = .FnRtnEntColValue(ColnEntVar, "evLogDt")
        End With
        strOprID = CStr(drHdr("OprID"))
        strInsGrp = CStr(drHdr("InsGrpID") & "")
    End Sub

    Private Function FnFail(ByVal strMsgID As String) As String()
        Return New String() {"0", objXMLMsg.FuncAppendMessage("", strMsgID, "Process", objTdll.FNReadResource(strMsgID, "", "MSG"), ""), "", "", ""}
    End Function

    Private Shared Function FnItem(ByVal drItem As DataRow, ByVal strCol As String, Optional ByVal objDefault As Object = "") As Object
        If drItem.Table.Columns.Contains(strCol) AndAlso Not IsDBNull(drItem(strCol)) AndAlso CStr(drItem(strCol)) <> "" Then Return drItem(strCol)
        Return objDefault
    End Function

    ' Writes one ledger line of an item, the amount under a GL head; answers the line's number.
    Private Function FnInsLine(ByVal strUniqueID As String, ByVal drItem As DataRow, ByVal strLdgrType As String, ByVal strGrpSlNo As String, ByVal objAcct As Object, ByVal objTxnAcct As Object, ByVal objHead As Object, ByVal objAmt As Object) As String
        Dim objToken As Object = FnItem(drItem, "TokenNo")
        If Not IsNumeric(objToken) Then
            objToken = 0
        End If
        Return objTxn.FuncExecScalar(strUniqueID, "INSERT INTO CSH_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, TxnID, LedgerType, OprID, CshrID, BrID, PrdID, AcctID, TxnAcctNo, CyID, TokenNo, CrtdBy, CrtdDt, GLHeadName, TxnAmt, " &
            "HeadName, TxnBrID, TxnPrdID, SetGLHeadID, AOprtnID, TxnJVNo, InstrNo, InstrDt, DrawnBnk, DrawnBr, GLHeadIdCD, GLHead, ValueDt, AvailDt, Narration, IDHID, AutoCr, Purpose, GLHeadGrp, VchType, IsIDH, TmpVch) " &
            "VALUES (@p0, CSH_fDt(@p1), @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, " &
            "@p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, @p29, @p30, @p31, @p32, @p33, @p34, @p35, @p36, @p37, @p38, @p39) RETURNING PK_ID",
            strOprBrID, strBusnDt, strInsGrp, strGrpSlNo, strGrpSlNo, strLdgrType, FnItem(drItem, "OprID", strOprID),
            FnItem(drItem, "CshrID", drHdr("CshrID")), FnItem(drItem, "BrID", drHdr("BrID")), FnItem(drItem, "PrdID", drHdr("PrdID")), objAcct, objTxnAcct,
            FnItem(drItem, "CyID", drHdr("CyID")), objToken, strUserID, strLogDt, objHead, objAmt,
            FnItem(drItem, "HeadName"), FnItem(drItem, "TxnBranch"), FnItem(drItem, "TxnProduct"), FnItem(drItem, "Option"), FnItem(drItem, "AOprtnID"), FnItem(drItem, "TxnJVNo"),
            FnItem(drItem, "TxnChqNo"), FnItem(drItem, "TxnChqDt"), FnItem(drItem, "TxnDraweeBnk"), FnItem(drItem, "TxnDraweeBrn"), FnItem(drItem, "GLType"), FnItem(drItem, "GLHead"),
            FnItem(drItem, "ValueDt"), FnItem(drItem, "AvailDt"), FnItem(drItem, "Narration"), FnItem(drItem, "IDHID"), FnItem(drItem, "AutoCr"), FnItem(drItem, "Purpose"),
            FnItem(drItem, "GLHeadGrp"), FnItem(drItem, "VchType"), FnItem(drItem, "IsIDH"), FnItem(drItem, "TmpVch"))
    End Function

    ' Writes the lines of the entry's items, with blnReplace in place of the waiting lines of each item (InsGrpSlNo);
    ' answers the first line's number, Nothing when no item has an amount.
    Private Function FnWriteLines(ByVal strUniqueID As String, ByVal strLdgrType As String, ByVal intSlNo As Integer, Optional ByVal blnReplace As Boolean = False) As String
        Dim dsItems As DataSet = objTdll.FnXMLToDS(CStr(dsEnt.Tables("TBLCONTROL").Rows(0)("BOXML") & ""), "")
        If dsItems.Tables.Count = 0 Then Return Nothing
        Dim dtHeads As DataTable = objTxn.FuncExecDataSet(strUniqueID, "SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID = @p0 ORDER BY MainHead DESC, SlNo, GLHeadName", strOprID).Tables(0)
        Dim strFirst As String = Nothing
        For Each drItem As DataRow In dsItems.Tables(0).Rows
            Dim strGrpSlNo As String = CStr(FnItem(drItem, "InsGrpSlNo", intSlNo))
            If blnReplace Then objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tInstLdgr" & strOprKey & " AND InsGrpSlNo::text = @p4", strOprBrID, strInsGrp, strBusnDt, strOprID, strGrpSlNo)
            Dim objAcct As Object = FnItem(drItem, "AcctID", drHdr("AcctID"))
            Dim objTxnAcct As Object = FnItem(drItem, "TxnACNo")
            ' Between vault and cashier the line is the cashier's cash account's, the vault its other side.
            If strLdgrType = "VAULT" Then
                objAcct = FnItem(drItem, "TxnACNo", dsEnt.Tables("TBLCONTROL").Rows(0)("CshrID"))
                objTxnAcct = FnItem(drItem, "AcctID", drHdr("AcctID"))
            End If
            ' An amount under each GL head the item carries, else its TxnAmount under the main head.
            Dim strID As String = Nothing
            Dim blnLine As Boolean = False
            For Each drHead As DataRow In dtHeads.Rows
                Dim objAmt As Object = FnItem(drItem, CStr(drHead(0)), 0)
                If IsNumeric(objAmt) AndAlso CDbl(objAmt) <> 0 Then
                    strID = FnInsLine(strUniqueID, drItem, strLdgrType, strGrpSlNo, objAcct, objTxnAcct, drHead(0), objAmt)
                    blnLine = True
                    If strFirst Is Nothing Then strFirst = strID
                End If
            Next
            If Not blnLine AndAlso IsNumeric(FnItem(drItem, "TxnAmount")) Then
                strID = FnInsLine(strUniqueID, drItem, strLdgrType, strGrpSlNo, objAcct, objTxnAcct, If(dtHeads.Rows.Count > 0, dtHeads.Rows(0)(0), ""), FnItem(drItem, "TxnAmount"))
                If strFirst Is Nothing Then strFirst = strID
            End If
        Next
        Return strFirst
    End Function

    Private Function FnDone(ByVal strRef As String) As String()
        Return New String() {"-1", strInsGrp, strRef, "", StrErrMsg}
    End Function

    ''' <summary>A new entry, or a further operation of the entry its header names; a header group of "" or 0 takes the branch's next group of the day.</summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        FnReadEntry(strXML)
        If Not IsNumeric(strInsGrp) OrElse CInt(strInsGrp) = 0 Then
            strInsGrp = objTxn.FuncExecScalar(strUniqueID, "SELECT COALESCE(MAX(InsGrpID), 0) + 1 FROM CSH_tInstLdgr WHERE OprBrID = @p0 AND BusnDt = CSH_fDt(@p1)", strOprBrID, strBusnDt)
        End If
        Dim strRef As String = FnWriteLines(strUniqueID, strLdgrType, intSlNo)
        If strRef Is Nothing Then Return FnFail("E001")
        Return FnDone(strRef)
    End Function

    Private Const strOprKey As String = " WHERE Status = 'U' AND OprBrID = @p0 AND InsGrpID::text = @p1 AND BusnDt = CSH_fDt(@p2) AND OprID = @p3"

    ''' <summary>Replaces the lines of the items it is given (InsGrpSlNo) in an entry whose operation waits for authorization (V038 when none waits); other items stay.</summary>
    Public Function FnUpdateInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        FnReadEntry(strXML)
        Dim dsOld As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT CrtdBy, CrtdDt FROM CSH_tInstLdgr" & strOprKey & " LIMIT 1", strOprBrID, strInsGrp, strBusnDt, strOprID)
        If dsOld.Tables(0).Rows.Count = 0 Then Return FnFail("V038")
        Dim strRef As String = FnWriteLines(strUniqueID, strLdgrType, intSlNo, True)
        If strRef Is Nothing Then Return FnFail("E001")
        objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tInstLdgr SET CrtdBy = @p4, CrtdDt = @p5, LstModBy = @p6, LstModDt = @p7" & strOprKey, strOprBrID, strInsGrp, strBusnDt, strOprID, dsOld.Tables(0).Rows(0)(0), dsOld.Tables(0).Rows(0)(1), strUserID, strLogDt)
        Return FnDone(strRef)
    End Function

    ''' <summary>Marks the operation's waiting lines approved by the user (V017 when none waits).</summary>
    Public Function FnApproveInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        FnReadEntry(strXML)
        Dim strRef As String = objTxn.FuncExecScalar(strUniqueID, "UPDATE CSH_tInstLdgr SET LstApprvdBy = @p4, LstApprvdDt = @p5" & strOprKey & " RETURNING PK_ID", strOprBrID, strInsGrp, strBusnDt, strOprID, strUserID, strLogDt)
        If strRef Is Nothing Then Return FnFail("V017")
        Return FnDone(strRef)
    End Function

    ''' <summary>Removes an entry that waits for authorization, with its queue entry when strDelUnAuth is "Y"; else (1) V038.</summary>
    Public Function FnDeleteInstLdgrEntry(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal strInsGrp As String, ByVal strLdgrType As String, ByVal strDelUnAuth As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tInstLdgr WHERE Status = 'U' AND OprBrID = @p0 AND InsGrpID::text = @p1 AND BusnDt = CSH_fDt(@p2)", strOprBrID, strInsGrp, strBusnDt)
        If intRows = 0 Then Return New String() {"0", "V038", ""}
        If strDelUnAuth = "Y" Then objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM FRW_tUnAuthTxn WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnDt = CSH_fDt(@p2)", strOprBrID, strInsGrp, strBusnDt)
        Return New String() {"-1", strInsGrp, ""}
    End Function
End Class
