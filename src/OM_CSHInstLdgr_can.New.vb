' Posts cashier instrument-ledger operations inside a database transaction and returns a string
' array whose element 0 is "-1" for success and "0" for failure, and whose element 1 is the
' response XML built from dsCsh and the message list. FnConfirm picks a handler from the
' class-level operation code, and FnInsertTransDet handles the insert codes. When no business XML
' is present, only the denomination details are posted. Otherwise the business XML is split into
' one record per ITEMDET, and each record goes through business validation, branch validation and
' a ledger insert; approval, history, denomination, vault and cash-detail steps follow under the
' same strUniqueID transaction. Class-level fields such as dsCsh, StrErrMsg, strInsGrp, strMsgID
' and strMsgs carry state between these steps.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW
Imports WELNONOFRW


Namespace OM
Partial Public Class OM_CSHInstLdgr_can

    '    These variables we need to keep dimensioned at this level.

    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strConfrmArr() As String
            Dim strValdtn() As String
            ReDim strConfrmArr(2) 'To return from this function
            ReDim strValdtn(2) 'To validate XML Data with Schema
            ' The connection string is stored in the class field strConn, which the handlers use
            ' to open their connection, so it must be set before dispatching.
            strConn = objBConfg.GetCnStr
            strValdtn(0) = "-1"
            If strValdtn(0) <> "0" Then
                'Operations for which Tran is Required 
                If strOperation = "NC" Or strOperation = "GC" Or strOperation = "ZC" Then
                    ' NC, GC and ZC all go through the insert path; GC also deletes its draft
                    ' after a successful ledger insert.
                    strConfrmArr = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    strConfrmArr = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Then
                    strConfrmArr = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    ' Any other operation code leaves strConfrmArr as the three empty slots from
                    ' the ReDim, so element 0 is Nothing.
                    strConfrmArr = FnRejectTransDet(XMLStr, AllowOverride)
                End If
            Else
                strConfrmArr(0) = "0"
                strConfrmArr(1) = XMLStr
            End If
            Return strConfrmArr
        Catch
            ' Exceptions are rethrown unchanged; the handlers roll back and close their own
            ' connection.
            Throw
        Finally
        End Try
    End Function

    '    *************************************************Description************************************************
    'Parameters  : strXML -- XML data,AllowOverride -- Value True/False based on the preferences set in the Preference
    'Module      : Cashiers
    'Return type : String()
    'Return      : Array strArrVal[0] : Status of the operation(-1 = operation successful,0 = UnSuccessful)
    '        If Operation is successful strArrVal[1] will have the XML for that transaction
    '        If Validation fails strArrVal[1] will have the Validation failed XML
    '        If Operation is Unsuccessful strArrVal[1] will have error message
    '    *************************************************End of Specs**********************************************

    Private Function FnInsertTransDet(ByVal strXML As String, _
                                        ByVal AllowOverride As Boolean) As String()

        Dim strArrVal(), strFullXML, strValid, strVal As String
        Dim strCntlTmeOutTag As String
        Dim ds, dsBrCrncy As DataSet
        Dim strArrBsnsChk() As String
        Dim stroprid As String
        Try
            Dim arrXmlVal() As String
            Dim strInBsnsValdn() As String

            ' Three slots (0 to 2) for most arrays. strInBsnsValdn gets five because the ledger
            ' insert returns its status in slot 0, the group ID in slot 1, a number used for the
            ' P042 message in slot 2, and message XML in slot 4.
            ReDim arrXmlVal(2), strArrVal(2), strInBsnsValdn(4), strArrBsnsChk(2)
            ' Becomes "Y" only for menu HM7 when the cash-account check matches, and then
            ' suppresses the ledger insert and history and shortens the success message.
            strCntlTmeOutTag = "N"
            ds = New DataSet
            strValid = "N" 'Assigning Variable to 'N' 
            dsBrCrncy = New DataSet
            ' Cleared so a group ID from an earlier call is not reused; the ledger insert fills it
            ' and the denomination and history calls read it.
            strInsGrp = ""
            ' With no business XML, only the denomination XML in the control row is posted, in its
            ' own transaction.
            If strBsnsXML = "" Then
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Every DAL call below takes strUniqueID, so they all share this connection and
                ' transaction.
                objTxn.FuncBeginTransaction(strUniqueID, IsolationLevel.ReadCommitted)
                ' Tells the Catch block that a transaction exists and must be rolled back.
                strTxnFlg = "Y"

                Dim dsDenomDet As New DataSet

                If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> "" Then

                    ' No ledger entry exists on this path, so the denominations are posted with
                    ' the empty group ID.
                    strArrVal = objDenom.FnInsDenomDet(strUniqueID, dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), strInsGrp, "CSH", strUserID, strLogDt, strOprBrID, strBusnDt)
                    If strArrVal(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUniqueID)

                        If strCntlTmeOutTag = "N" Then
                            strLang = "en-US"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                            strArrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                            Return strArrVal
                        Else
                            StrErrMsg = "<ERRMSG></ERRMSG>"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                        End If
                    End If 'If strArrVal(0) = "-1"
                End If 'If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> ""
                ' Nothing was posted: the transaction is rolled back and the caller told so.
                objTxn.FuncRollbackTransaction(strUniqueID)
                ' Reached when the denomination XML is empty or its insert fails. The business
                ' block below is skipped, and this "0" result is returned by the final Return.
                strArrVal(0) = "0"
                strArrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), ""))
            End If
            '****************************
            If Not strBsnsXML = "" Then
                If Not strBsnsXML = "" Then
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    objTxn.FuncBeginTransaction(strUniqueID, IsolationLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    Dim dsBsnsXml As New DataSet
                    ' Line feeds are removed so the split pattern matches. Each "/>", tab,
                    ' "<ITEMDET" boundary becomes a close and reopen of NewDataSet with a pipe
                    ' between them. For example, two ITEMDET elements in one NewDataSet become two
                    ' separate one-item documents.
                    strBsnsXML = Replace(strBsnsXML, Chr(10), "")
                    strBsnsXML = Replace(strBsnsXML, "/>" & Chr(9) & "<ITEMDET", "/></NewDataSet>" & "|" & "<NewDataSet>" & Chr(9) & "<ITEMDET")
                    strOprtnXML = strBsnsXML.Split("|")
                    ' Records are processed in order, and the loop leaves on the first record
                    ' whose status is not "-1".
                    For inti = 0 To strOprtnXML.Length - 1

                        Dim strBalVal As String
                        'Create a new dsHdrDet for assigning values to Op Id and Op Grp id.
                        ' This needs to be done in the for loop because this dataset is dimensioned at the common(class) level.
                        dsHdrDet = New DataSet()
                        Dim dsCshBsns As New DataSet
                        ' Every row's CshrID is overwritten with the header's cashier, so all
                        ' records post against the same cashier.
                        dsCshBsns = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                        If dsCshBsns.Tables.Count > 0 Then
                            If dsCshBsns.Tables(0).Rows.Count > 0 Then
                                For intl = 0 To (dsCshBsns.Tables(0).Rows.Count - 1)
                                    dsCshBsns.Tables(0).Rows(intl).Item("CshrID") = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                Next intl
                            End If
                        End If
                        ' The record is converted back to attribute-format XML and stored in
                        ' BOXML, so the serialized dsCsh carries the current record.
                        strOprtnXML(inti) = objTdll.FnXMLInAttrFrmt(dsCshBsns)
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strOprtnXML(inti)

                        Dim ds1 As New DataSet
                        ' Reparsed only to read OprID. The header gets it, and stroprid keeps the
                        ' last one for the unauthorised-transaction insert after the loop.
                        ds1 = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                        If ds1.Tables.Count <> 0 Then
                            If ds1.Tables(0).Rows.Count <> 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = ds1.Tables(0).Rows(0).Item("OprID")
                                stroprid = ds1.Tables(0).Rows(0).Item("OprID")
                            End If
                        End If

                        ' For HM7 the flag is set only when the DAL returns "0" in element 1 and
                        ' the TotalXML TxnAmount equals it. For example, a TxnAmount of "0" gives
                        ' CDbl 0 = 0, so the flag becomes "Y"; a TxnAmount of "150" leaves it "N".
                        If strMnuId = "HM7" Then
                            Dim dsChkAcct As DataSet
                            dsChkAcct = New DataSet
                            strArrVal = objDalTxn.Fn_CSH_sChkCshAcctAmt(strUniqueID, strBrID, strPrdID, strCshrID)
                            If strArrVal(1) = "0" Then
                                strFullXML = dsCsh.Tables("TBLCONTROL").Rows(0).Item("TotalXML")
                                strFullXML = "<NewDataSet>" & strFullXML & "</NewDataSet>"
                                dsChkAcct = objTdll.FnXMLToDS(strFullXML, "")
                                strBalVal = dsChkAcct.Tables(0).Rows(0).Item("TxnAmount")
                                strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID")
                                strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID")
                                strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                If CDbl(strBalVal) = CDbl(strArrVal(1)) Then
                                    strCntlTmeOutTag = "Y"
                                End If
                            End If 'If strArrVal(1) = "0"
                        End If

                        ' A check result of "0" sets strAppTag to "Y", letting history, vault
                        ' denominations and cash detail be written directly; otherwise the
                        ' operation is queued as unauthorised after the loop.
                        arrXmlVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl(ds1.Tables(0).Rows(0).Item("OprID")))
                        If arrXmlVal(0) = "0" Then
                            strAppTag = "Y"
                        Else
                            strAppTag = "N"
                        End If
                        ' A header with no group yet gets InsGrpID 0 unless strIsIDH is "Y".
                        If strIsIDH <> "Y" And strInsGrp = "" Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
                        End If
                        ' Rebuilt so the ledger insert sees the updated OprID, CshrID and
                        ' InsGrpID.
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)


                        'Call Business 
                        strArrVal = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strOprtnXML(inti), strMnuId, strOprBrID)

                        ' "-1" means business validation passed; otherwise element 1 holds error
                        ' rows, which the Else branch turns into messages.
                        If strArrVal(0) = "-1" Then
                            ' For HM4 and HM5 and their ABB variants, a copy with grid, detail and
                            ' pending-approval fields blanked is serialized instead; dsCsh itself
                            ' keeps those values.
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                dsBrCrncy = dsCsh.Copy()
                                dsBrCrncy.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GrdXml") = ""
                                dsBrCrncy.Tables("TBLCONTROL").Rows(0).Item("OprtnDetl") = ""
                                dsBrCrncy.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsBrCrncy, StrErrMsg)
                            End If

                            strBrXML = "<BrDataSet>" & strXML & "</BrDataSet>"
                            ' Escaped markup inside the record is turned back into tags so branch
                            ' validation reads it as XML. Double-escaped "&amp;lt;" and "&amp;gt;"
                            ' are reduced too.
                            strBrXML = strBrXML.Replace("&lt;", "<")
                            strBrXML = strBrXML.Replace("&gt;", ">")
                            strBrXML = strBrXML.Replace("&amp;gt;", ">")
                            strBrXML = strBrXML.Replace("&amp;lt;", "<")

                            ' StrErrMsg takes the branch validation's message XML whether the
                            ' validation passes or fails.
                            strArrVal = objBrVald.FnBrValidation(strMnuId, strBrXML, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, "", "", "", "")
                            StrErrMsg = strArrVal(1)
                            If strArrVal(0) = "-1" Then
                                InstLdgr.ScrXmlCaption = _ScrXmlCaption

                                ' HM6, and HM7 without the flag, insert with the VAULT type, and
                                ' the HM4 and HM5 menus with CSH. The last argument is the record
                                ' count plus the index; with three records it is 3, 4, 5. For HM7
                                ' with the flag set, no insert runs, so the status below reads
                                ' "0", the loop ends, and the flag check after the loop turns it
                                ' back into success.
                                If (strMnuId = "HM6") Or (strMnuId = "HM7" And strCntlTmeOutTag = "N") Then
                                    strInBsnsValdn = InstLdgr.FnInsertInstLdgrEntry(strUniqueID, strXML, "VAULT", "", AllowOverride, strOprtnXML.Length + inti)
                                ElseIf (strMnuId = "HM4") Or (strMnuId = "HM5") Or (strMnuId = "HM4_ABB") Or (strMnuId = "HM5_ABB") Then
                                    strInBsnsValdn = InstLdgr.FnInsertInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", AllowOverride, strOprtnXML.Length + inti)
                                End If

                                ' On success the group ID goes back into the header, so later
                                ' records join the same group, and strXML is rebuilt with it.
                                If strInBsnsValdn(0) = "-1" Then
                                    StrErrMsg = strInBsnsValdn(4)
                                    strInsGrp = strInBsnsValdn(1)
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = strInBsnsValdn(1)
                                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                                    strArrVal(0) = "-1"

                                Else
                                    strArrVal(0) = "0"
                                    StrErrMsg = strInBsnsValdn(1)
                                End If
                                ' After a successful GC insert the draft is deleted; a "0" result
                                ' sets P027 and ends the loop as a failure.
                                If strOperation = "GC" And strArrVal(0) = "-1" Then
                                    objDraft.FnInitComp()
                                    strArrVal = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                                    If strArrVal(0) = "0" Then
                                        strMsgID = "P027"
                                    End If

                                End If

                            End If
                        Else
                            ' Each error row becomes a message from its ERRORNO and control
                            ' caption with the VALUE appended, and all of them go into StrErrMsg.
                            ds = objTdll.FnXMLToDS(strArrVal(1), "")
                            For intj = 0 To ds.Tables(0).Rows.Count - 1

                                strVal = objXMLMsg.FnGetMsg(ds.Tables(0).Rows(intj).Item("ERRORNO"), strLang, ds.Tables(0).Rows(intj).Item("CTRL"), "CSH_tInstLdgrHdr", ScrXmlCaption)

                                strVal = strVal + " " + ds.Tables(0).Rows(intj).Item("VALUE")
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ds.Tables(0).Rows(intj).Item("ERRORNO"), "VALIDATION", strVal, "")

                            Next
                            strArrVal(0) = "0"
                            strArrVal(1) = StrErrMsg
                            strValid = "Y"
                        End If 'If strArrVal(0) = "-1"
                        If strArrVal(0) <> "-1" Then Exit For
                    Next
                    'added for VcHr
                    If strCntlTmeOutTag = "Y" And strMnuId = "HM7" Then strArrVal(0) = "-1" : strAppTag = "Y"

                    If strAppTag = "N" And strArrVal(0) = "-1" Then
                        ' The operation awaits approval, so it is recorded as unauthorised using
                        ' the last record's OprID.
                        strArrVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl(stroprid))
                    End If

                    If strArrVal(0) = "-1" And strMnuId = "HM7" And strAppTag = "Y" Then
                        strArrVal = objDalTxn.Fn_CSH_sUpdCshDetlStatus(strUniqueID, strBsnsXML)
                    End If

                    If strAppTag = "Y" And strArrVal(0) = "-1" And strCntlTmeOutTag = "N" Then
                        strArrVal(0) = "-1"
                        ' History is written only for a directly approved operation without the
                        ' HM7 flag; a "0" result sets P028.
                        strArrVal = objDalTxn.Fn_CSH_sInstLdgr_His(strUniqueID, strOprBrID, strInsGrp, strBusnDt)
                        If strArrVal(0) = "0" Then strMsgID = "P028"
                    End If

                    '                        Insert the denom data

                    If strArrVal(0) = "-1" Then
                        ' Denominations are posted against the group ID that the ledger inserts
                        ' produced.
                        If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> "" Then

                            strArrVal = objDenom.FnInsDenomDet(strUniqueID, dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), strInsGrp, "CSH", strUserID, strLogDt, strOprBrID, strBusnDt)
                            If strArrVal(0) = "0" Then
                                strMsgID = "P030"
                            End If
                        End If
                    Else
                        strArrVal(0) = "0"
                    End If 'If strArrVal(0) = "-1"
                    ' Vault denominations are written only for HM6 and HM7, when approval is
                    ' direct and the control row has IsDenmReq "Y", against the header's AcctID.
                    If ((strAppTag = "Y" And strArrVal(0) = "-1") And dsCsh.Tables("TBLCONTROL").Rows(0).Item("IsDenmReq") = "Y") Then

                        If (strMnuId = "HM6" Or strMnuId = "HM7") Then
                            strArrVal = objDenom.FnInsVaultDenomDet(strUniqueID, FnBuildVaultDenomDetl(), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), "VLT", strUserID, strLogDt, strOprBrID, strBusnDt)
                            If strArrVal(0) = "0" Then
                                strMsgID = "P030"
                            End If
                        End If

                    End If

                    If strMnuId = "HM6" And strArrVal(0) = "-1" And strAppTag = "Y" Then
                        ' HM6 also inserts cash-detail rows from the whole business XML.
                        strArrVal = objDalTxn.Fn_CSH_sInsCshDetl(strUniqueID, strBsnsXML, strLogDt, strBusnDt)
                    End If

                    If strAppTag = "Y" And strArrVal(0) = "-1" Then

                        strMsgs = ""
                        ' A non-zero number from the ledger insert gets an extra message: ABB
                        ' menus use a fixed prefix, and the others fill the P042 template.
                        If strInBsnsValdn(2) <> "0" And strInBsnsValdn(2) <> Nothing Then
                            If strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                strMsgs = "ABB. No :" & strInBsnsValdn(2).ToString
                            Else
                                strMsgs = clsXMLMessage.FnAssgnMsgParam(strInBsnsValdn(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                            End If
                        End If
                        ' P020 marks direct completion; P006 marks success that still awaits
                        ' approval.
                        strMsgID = "P020"
                    ElseIf strArrVal(0) = "-1" Then
                        strMsgID = "P006"
                    End If
                End If
                If strArrVal(0) = "-1" Then
                    ' Without the flag, the response lists strMsgID, P023 with the group ID, and
                    ' P042 if set; with the flag, the list is reset to strMsgID alone.
                    objTxn.FuncCommitTransaction(strUniqueID)
                    If strCntlTmeOutTag = "N" Then

                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = strInsGrp
                        Dim strParam1 As String = clsXMLMessage.FnAssgnMsgParam(strInsGrp, objTdll.FNReadResource("P023", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strParam1, "")
                        If strMsgs <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    Else
                        StrErrMsg = "<ERRMSG></ERRMSG>"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    End If
                Else
                    ' On failure everything in the transaction is undone, including ledger rows
                    ' from records that had already passed.
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    ' E001 is added only when there is neither a message ID nor message text; a
                    ' message ID alone adds its resource text, and existing message text is kept
                    ' as it is.
                    If strMsgID = "" And StrErrMsg = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    ElseIf Not strMsgID = "" And StrErrMsg = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                        If strMsgs <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")

                    End If
                End If
                ' Built from dsCsh after any changes to the group ID, so the caller sees the final
                ' header values.
                strArrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return strArrVal
            End If
            Return strArrVal
        Catch
            'Roll back the Transaction and Release the allocated resource.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            ' The Finally block closes the connection on every exit, including the early Return
            ' after the denomination-only commit.
            Throw
        Finally
            ' Release Objects
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

End Class
End Namespace
