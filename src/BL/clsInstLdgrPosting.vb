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

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ' Ledger column and the item column it is taken from.
    Private Shared ReadOnly ItemCols()() As String = {
        New String() {"HeadName", "HeadName"}, New String() {"TxnBrID", "TxnBranch"}, New String() {"TxnPrdID", "TxnProduct"},
        New String() {"SetGLHeadID", "Option"}, New String() {"AOprtnID", "AOprtnID"}, New String() {"TxnJVNo", "TxnJVNo"},
        New String() {"InstrNo", "TxnChqNo"}, New String() {"InstrDt", "TxnChqDt"}, New String() {"DrawnBnk", "TxnDraweeBnk"},
        New String() {"DrawnBr", "TxnDraweeBrn"}, New String() {"GLHeadIdCD", "GLType"}, New String() {"GLHead", "GLHead"},
        New String() {"ValueDt", "ValueDt"}, New String() {"AvailDt", "AvailDt"}, New String() {"Narration", "Narration"},
        New String() {"IDHID", "IDHID"}, New String() {"AutoCr", "AutoCr"}, New String() {"Purpose", "Purpose"},
        New String() {"GLHeadGrp", "GLHeadGrp"}, New String() {"VchType", "VchType"}, New String() {"IsIDH", "IsIDH"},
        New String() {"TmpVch", "TmpVch"}}

    Private Class Entry
        Public Coln() As Collection
        Public Ds As DataSet
        Public ErrMsg As String
        Public Hdr As DataRow
        Public OprBrID, BusnDt, UserID, LogDt, OprID, InsGrp As String
    End Class

    Private Function FnReadEntry(ByVal strXML As String) As Entry
        Dim objEnt As New Entry
        objXMLMsg.FuncGetXMLString(strXML, objEnt.Coln, objEnt.Ds, objEnt.ErrMsg)
        objEnt.Hdr = objEnt.Ds.Tables("CSH_tInstLdgrHdr").Rows(0)
        With objBnkSysGen
            objEnt.OprBrID = .FnRtnEntColValue(objEnt.Coln, "EVBRID")
            objEnt.BusnDt = .FnRtnEntColValue(objEnt.Coln, "EVBUSNSDT")
            objEnt.UserID = .FnRtnEntColValue(objEnt.Coln, "evUsrId")
            objEnt.LogDt = .FnRtnEntColValue(objEnt.Coln, "evLogDt")
        End With
        objEnt.OprID = CStr(objEnt.Hdr("OprID"))
        objEnt.InsGrp = CStr(objEnt.Hdr("InsGrpID") & "")
        Return objEnt
    End Function

    Private Function FnFail(ByVal strMsgID As String) As String()
        Return New String() {"0", objXMLMsg.FuncAppendMessage("", strMsgID, "Process", objTdll.FNReadResource(strMsgID, "", "MSG"), ""), "", "", ""}
    End Function

    Private Shared Function FnItem(ByVal drItem As DataRow, ByVal strCol As String, Optional ByVal objDefault As Object = "") As Object
        If drItem.Table.Columns.Contains(strCol) AndAlso Not IsDBNull(drItem(strCol)) AndAlso CStr(drItem(strCol)) <> "" Then Return drItem(strCol)
        Return objDefault
    End Function

    ' Writes the lines of the entry's items, with blnReplace in place of the waiting lines of each item (InsGrpSlNo);
    ' answers the first line's number, Nothing when no item has an amount.
    Private Function FnWriteLines(ByVal strUniqueID As String, ByVal objEnt As Entry, ByVal strLdgrType As String, ByVal intSlNo As Integer, Optional ByVal blnReplace As Boolean = False) As String
        Dim dsItems As DataSet = objTdll.FnXMLToDS(CStr(objEnt.Ds.Tables("TBLCONTROL").Rows(0)("BOXML") & ""), "")
        If dsItems.Tables.Count = 0 Then Return Nothing
        Dim dtHeads As DataTable = objTxn.FuncExecDataSet(strUniqueID, "SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID = @p0 ORDER BY MainHead DESC, SlNo, GLHeadName", objEnt.OprID).Tables(0)
        Dim strCols As String = "OprBrID, BusnDt, InsGrpID, InsGrpSlNo, TxnID, LedgerType, OprID, CshrID, BrID, PrdID, AcctID, TxnAcctNo, CyID, TokenNo, CrtdBy, CrtdDt, GLHeadName, TxnAmt"
        For Each strPair() As String In ItemCols
            strCols &= ", " & strPair(0)
        Next
        Dim strFirst As String = Nothing
        For Each drItem As DataRow In dsItems.Tables(0).Rows
            Dim hdr As DataRow = objEnt.Hdr
            Dim strGrpSlNo As String = CStr(FnItem(drItem, "InsGrpSlNo", intSlNo))
            If blnReplace Then objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tInstLdgr" & OprKey & " AND InsGrpSlNo::text = @p4", objEnt.OprBrID, objEnt.InsGrp, objEnt.BusnDt, objEnt.OprID, strGrpSlNo)
            Dim strAcct As Object = FnItem(drItem, "AcctID", hdr("AcctID")), strTxnAcct As Object = FnItem(drItem, "TxnACNo")
            ' Between vault and cashier the line is the cashier's cash account's, the vault its other side.
            If strLdgrType = "VAULT" Then
                strAcct = FnItem(drItem, "TxnACNo", objEnt.Ds.Tables("TBLCONTROL").Rows(0)("CshrID"))
                strTxnAcct = FnItem(drItem, "AcctID", hdr("AcctID"))
            End If
            Dim lstVals As New List(Of Object) From {objEnt.OprBrID, objEnt.BusnDt, objEnt.InsGrp, strGrpSlNo, strGrpSlNo, strLdgrType, FnItem(drItem, "OprID", objEnt.OprID),
                FnItem(drItem, "CshrID", hdr("CshrID")), FnItem(drItem, "BrID", hdr("BrID")), FnItem(drItem, "PrdID", hdr("PrdID")), strAcct, strTxnAcct,
                FnItem(drItem, "CyID", hdr("CyID")), If(IsNumeric(FnItem(drItem, "TokenNo")), FnItem(drItem, "TokenNo"), 0), objEnt.UserID, objEnt.LogDt, "", 0}
            For Each strPair() As String In ItemCols
                lstVals.Add(FnItem(drItem, strPair(1)))
            Next
            ' An amount under each GL head the item carries, else its TxnAmount under the main head.
            Dim lstLines As New List(Of Object())
            For Each drHead As DataRow In dtHeads.Rows
                Dim objAmt As Object = FnItem(drItem, CStr(drHead(0)), 0)
                If IsNumeric(objAmt) AndAlso CDbl(objAmt) <> 0 Then lstLines.Add(New Object() {drHead(0), objAmt})
            Next
            If lstLines.Count = 0 AndAlso IsNumeric(FnItem(drItem, "TxnAmount")) Then lstLines.Add(New Object() {If(dtHeads.Rows.Count > 0, dtHeads.Rows(0)(0), ""), FnItem(drItem, "TxnAmount")})
            For Each objLine() As Object In lstLines
                lstVals(16) = objLine(0) : lstVals(17) = objLine(1)
                Dim strPrm As String = String.Join(", ", Enumerable.Range(0, lstVals.Count).Select(Function(i) If(i = 1, "CSH_fDt(@p1)", "@p" & i)))
                Dim strID As String = objTxn.FuncExecScalar(strUniqueID, "INSERT INTO CSH_tInstLdgr (" & strCols & ") VALUES (" & strPrm & ") RETURNING PK_ID", lstVals.ToArray())
                If strFirst Is Nothing Then strFirst = strID
            Next
        Next
        Return strFirst
    End Function

    Private Function FnDone(ByVal objEnt As Entry, ByVal strRef As String) As String()
        Return New String() {"-1", objEnt.InsGrp, strRef, "", objEnt.ErrMsg}
    End Function

    ''' <summary>A new entry, or a further operation of the entry its header names; a header group of "" or 0 takes the branch's next group of the day.</summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        Dim objEnt As Entry = FnReadEntry(strXML)
        If Not IsNumeric(objEnt.InsGrp) OrElse CInt(objEnt.InsGrp) = 0 Then
            objEnt.InsGrp = objTxn.FuncExecScalar(strUniqueID, "SELECT COALESCE(MAX(InsGrpID), 0) + 1 FROM CSH_tInstLdgr WHERE OprBrID = @p0 AND BusnDt = CSH_fDt(@p1)", objEnt.OprBrID, objEnt.BusnDt)
        End If
        Dim strRef As String = FnWriteLines(strUniqueID, objEnt, strLdgrType, intSlNo)
        If strRef Is Nothing Then Return FnFail("E001")
        Return FnDone(objEnt, strRef)
    End Function

    Private Const OprKey As String = " WHERE Status = 'U' AND OprBrID = @p0 AND InsGrpID::text = @p1 AND BusnDt = CSH_fDt(@p2) AND OprID = @p3"

    ''' <summary>Replaces the lines of the items it is given (InsGrpSlNo) in an entry whose operation waits for authorization (V038 when none waits); other items stay.</summary>
    Public Function FnUpdateInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        Dim objEnt As Entry = FnReadEntry(strXML)
        Dim dsOld As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT CrtdBy, CrtdDt FROM CSH_tInstLdgr" & OprKey & " LIMIT 1", objEnt.OprBrID, objEnt.InsGrp, objEnt.BusnDt, objEnt.OprID)
        If dsOld.Tables(0).Rows.Count = 0 Then Return FnFail("V038")
        Dim strRef As String = FnWriteLines(strUniqueID, objEnt, strLdgrType, intSlNo, True)
        If strRef Is Nothing Then Return FnFail("E001")
        objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tInstLdgr SET CrtdBy = @p4, CrtdDt = @p5, LstModBy = @p6, LstModDt = @p7" & OprKey, objEnt.OprBrID, objEnt.InsGrp, objEnt.BusnDt, objEnt.OprID, dsOld.Tables(0).Rows(0)(0), dsOld.Tables(0).Rows(0)(1), objEnt.UserID, objEnt.LogDt)
        Return FnDone(objEnt, strRef)
    End Function

    ''' <summary>Marks the operation's waiting lines approved by the user (V017 when none waits).</summary>
    Public Function FnApproveInstLdgrEntry(ByVal strUniqueID As String, ByVal strXML As String, ByVal strLdgrType As String, ByVal strSubType As String, ByVal AllowOverride As Boolean, ByVal intSlNo As Integer) As String()
        Dim objEnt As Entry = FnReadEntry(strXML)
        Dim strRef As String = objTxn.FuncExecScalar(strUniqueID, "UPDATE CSH_tInstLdgr SET LstApprvdBy = @p4, LstApprvdDt = @p5" & OprKey & " RETURNING PK_ID", objEnt.OprBrID, objEnt.InsGrp, objEnt.BusnDt, objEnt.OprID, objEnt.UserID, objEnt.LogDt)
        If strRef Is Nothing Then Return FnFail("V017")
        Return FnDone(objEnt, strRef)
    End Function

    ''' <summary>Removes an entry that waits for authorization, with its queue entry when strDelUnAuth is "Y"; else (1) V038.</summary>
    Public Function FnDeleteInstLdgrEntry(ByVal strUniqueID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal strInsGrp As String, ByVal strLdgrType As String, ByVal strDelUnAuth As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tInstLdgr WHERE Status = 'U' AND OprBrID = @p0 AND InsGrpID::text = @p1 AND BusnDt = CSH_fDt(@p2)", strOprBrID, strInsGrp, strBusnDt)
        If intRows = 0 Then Return New String() {"0", "V038", ""}
        If strDelUnAuth = "Y" Then objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM FRW_tUnAuthTxn WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnDt = CSH_fDt(@p2)", strOprBrID, strInsGrp, strBusnDt)
        Return New String() {"-1", strInsGrp, ""}
    End Function
End Class
