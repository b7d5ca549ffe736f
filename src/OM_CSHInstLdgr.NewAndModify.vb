' Saves cashier and vault ledger entries for a confirmed screen submission, inside one
' repeatable-read database transaction per call. FnConfirm picks the insert or update path from
' strOperation. Both paths split the business XML held in strBsnsXML into one document per ITEMDET
' element, validate each item, write it through InstLdgr and stop at the first item that fails.
' After the loop, the insert path may queue the operation for authorisation and write history,
' denomination and cash detail rows, while the update path refreshes the authorisation queue entry
' and the denominations. Each path returns a string array whose element 0 is "-1" on success and
' whose element 1 is dsCsh serialised with the collected messages; the code relies on class fields
' such as dsCsh, strMnuId and strUniqueID being filled before it runs.
Imports System.Xml
Imports System.Data
Imports System.Linq
Imports System.XML.XPath
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports DAL_CASHIERS.DAL
Imports DAL_CASHIERS.OM
Imports BL_CASHIERS.OM
Imports WELNONO

Namespace OM
Partial Public Class OM_CSHInstLdgr

#Region "Confirm"
    ''' <summary>
    ''' Sends a confirmed submission to the handler for its operation code and returns that
    ''' handler's result array unchanged.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RetArr() As String = New String(2) {}
            Dim LocalArr() As String = New String(2) {}

            ' strConn is a class field; the insert and update handlers open their connection with
            ' it.
            strConn = objBConfg.GetCnStr
            LocalArr(0) = "-1"

            ' Enters here if configuration is not succcess
            If LocalArr(0) <> "0" Then
                ' NC and GC insert, MC updates, A approves and R rejects. Any other code returns
                ' the freshly created three-element array with every entry unset.
                If strOperation = "NC" Or strOperation = "GC" Then
                    RetArr = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    RetArr = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Then
                    RetArr = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    RetArr = FnRejectTransDet(XMLStr, AllowOverride)
                End If
            Else
                RetArr(0) = "0"
                RetArr(1) = XMLStr
            End If
            Return RetArr
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "New and Confirm"
    ''' <summary>
    ''' Inserts every item of strBsnsXML as one ledger group, then runs the follow-up writes, all in
    ''' one transaction. It commits only when BoValdnRet(0) is still "-1" after the last step. The
    ''' strXML argument is overwritten with dsCsh's serialised form before it is used.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            'declaration
            Dim ApprovDtlRet() As String = New String(2) {}
            Dim BoValdnRet() As String = New String(2) {}
            Dim InsRet() As String = New String(4) {}
            Dim ArrDelDraft() As String = New String(2) {}
            Dim StrApvlNeeded As String = "N"
            Dim dsPrdDtl As New DataSet
            Dim strChkResultDiff As String = "N"
            Dim dsBr As New DataSet
            Dim strOprID As String
            Dim sampleString As String
            Dim dsDtlXML As DataSet
            Dim strMsgDesc As String
            Dim dsTotal As DataSet
            Dim strTotalXML As String
            Dim strTotalAmount As String

            ' An empty group id makes the first item reset InsGrpID to 0; once an insert succeeds,
            ' later items keep the group id it returned.
            strInsGrp = ""
            'Calling the function for business validation 
            If strBsnsXML <> "" Then
                'Creating a connection string before transaction.
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Begining Transaction
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.LevelRepeatableRead)

                ' Set only after the transaction has begun, so the Catch block rolls back only
                ' work that is inside a transaction.
                strTxnFlg = "Y"
                dsDtlXML = New DataSet()
                strBsnsXML = Replace(strBsnsXML, Chr(10), "")
                ' Cuts the batch into one NewDataSet document per ITEMDET. For example,
                ' "<NewDataSet>" tab "<ITEMDET a/>" tab "<ITEMDET b/></NewDataSet>" becomes two
                ' documents, split on "|", each holding one ITEMDET. The line feeds are removed
                ' first because the pattern expects the tab right after "/>".
                strBsnsXML = Replace(strBsnsXML, "/>" & Chr(9) & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & Chr(9) & "<ITEMDET")
                strOprtnXML = strBsnsXML.Split("|"c)

                ' Each pass overwrites BoValdnRet, strAppTag and strOprID. A failed item ends the
                ' loop, so the steps after it see that failure.
                For inti = 0 To strOprtnXML.Length - 1
                    dsHdrDet = New DataSet
                    dsDtlXML = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                    If dsDtlXML.Tables.Count > 0 Then
                        If dsDtlXML.Tables(0).Rows.Count > 0 Then
                            For intl = 0 To dsDtlXML.Tables(0).Rows.Count - 1
                                ' Stamps the header's cashier id onto every row of the item, so
                                ' the validation and insert see the screen's cashier whatever the
                                ' item carried.
                                dsDtlXML.Tables(0).Rows(intl)("CshrID") = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                            Next
                        End If
                    End If

                    ' Re-serialises the stamped rows in attribute form and stores them in BOXML,
                    ' so the serialised dsCsh passed to the insert carries the current item.
                    strOprtnXML(inti) = objTdll.FnXMLInAttrFrmt(dsDtlXML)

                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strOprtnXML(inti)
                    dsDtlXML = New DataSet()
                    dsDtlXML = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                    If dsDtlXML.Tables.Count <> 0 Then
                        If dsDtlXML.Tables(0).Rows.Count <> 0 Then
                            ' The header's OprID follows the current item's first row. strOprID
                            ' keeps the last one processed for the unauthorised-queue insert after
                            ' the loop.
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dsDtlXML.Tables(0).Rows(0).Item("OprID")
                            strOprID = dsDtlXML.Tables(0).Rows(0).Item("OprID")
                        End If
                    End If
                    If strMnuId = ("HM7") Then

                        dsTotal = New DataSet()
                        'Checking the account amount is matchind with the txn amount
                        BoValdnRet = objDalTxn.Fn_CSH_sChkCshAcctAmt(strUniqueID, strBrID, strPrdID, strCshrID)
                        If BoValdnRet(1) = "0" Then
                            strTotalXML = dsCsh.Tables("TBLCONTROL").Rows(0).Item("TotalXML")
                            strTotalXML = "<NewDataSet>" & strTotalXML & "</NewDataSet>"
                            dsTotal = objTdll.FnXMLToDS(strTotalXML, "")
                            strTotalAmount = dsTotal.Tables(0).Rows(0).Item("TxnAmount")
                            strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID")
                            strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID")
                            strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                            'Check whether the cashier limit satisfies the account amount when cashier close 
                            If CDbl(strTotalAmount) = CDbl(BoValdnRet(1)) Then
                                StrApvlNeeded = "Y"
                            End If
                        End If
                    End If
                    ' A "0" from the approval check sets strAppTag to "Y". That skips the
                    ' unauthorised-queue insert and allows the history, vault denomination, cash
                    ' detail and success-message steps.
                    ApprovDtlRet = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl(dsDtlXML.Tables(0).Rows(0).Item("OprID")))
                    If ApprovDtlRet(0) = "0" Then
                        strAppTag = "Y"
                    Else
                        strAppTag = "N"
                    End If

                    ' Only the first item, or every item when an insert fails to return a group,
                    ' is given group 0; IDH entries keep their own InsGrpID.
                    If strIsIDH <> "Y" And strInsGrp = "" Then
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
                    End If
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                    ' "-1" means the item passed. Any other result carries an XML list of ERRORNO,
                    ' CTRL and VALUE rows, handled in the Else branch.
                    BoValdnRet = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strOprtnXML(inti), strMnuId, strOprBrID)
                    If BoValdnRet(0) = "-1" Then
                        If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                            ' The cash counter menus send branch validation a copy with the grid,
                            ' detail and pending-approval columns blanked; dsCsh itself keeps
                            ' those values.
                            dsBr = dsCsh.Copy()
                            dsBr.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GrdXml") = ""
                            dsBr.Tables("TBLCONTROL").Rows(0).Item("OprtnDetl") = ""
                            dsBr.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsBr, StrErrMsg)
                        End If
                        strBrXML = "<BrDataSet>" & strXML & "</BrDataSet>"
                        ' Turns both single- and double-escaped angle brackets back into markup,
                        ' so any XML nested inside column values reaches branch validation as
                        ' elements.
                        strBrXML = strBrXML.Replace("&lt;", "<")
                        strBrXML = strBrXML.Replace("&gt;", ">")
                        strBrXML = strBrXML.Replace("&amp;gt;", ">")
                        strBrXML = strBrXML.Replace("&amp;lt;", "<")

                        BoValdnRet = objBrVald.FnBrValidation(strMnuId, strBrXML, strOperation, strUniqueID, strLang, _
                                                              AllowOverride, ScrXmlCaption, "", "", "", "")
                        StrErrMsg = BoValdnRet(1)
                        If BoValdnRet(0) = "-1" Then
                            'Call the business component to insert. Returns insert group id 
                            InstLdgr.ScrXmlCaption = _ScrXmlCaption
                            ' And binds tighter than Or, so this means HM6, or HM7 without
                            ' approval needed. An HM7 item that needs approval matches neither
                            ' branch, and InsRet keeps its previous contents.
                            If strMnuId = "HM6" Or strMnuId = "HM7" And StrApvlNeeded = "N" Then
                                ' The last argument grows with the item index: a three-item batch
                                ' passes 3, 4 and 5.
                                InsRet = InstLdgr.FnInsertInstLdgrEntry(strUniqueID, strXML, "VAULT", "", _
                                                              AllowOverride, strOprtnXML.Length + inti)
                            ElseIf strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                InsRet = InstLdgr.FnInsertInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", _
                                                              AllowOverride, strOprtnXML.Length + inti)

                            End If
                            'Update the group id 
                            If InsRet(0) = "-1" Then
                                ' On success InsRet(4) replaces the messages and InsRet(1) is the
                                ' group id. dsCsh is re-serialised so later items carry that
                                ' group.
                                StrErrMsg = InsRet(4)
                                strInsGrp = InsRet(1)
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = InsRet(1)
                                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                                BoValdnRet(0) = "-1"
                            Else
                                ' On failure InsRet(1) holds the message text. With unset InsRet
                                ' contents (the HM7 approval case), this sets "0" and ends the
                                ' loop.
                                BoValdnRet(0) = "0"
                                StrErrMsg = InsRet(1)
                            End If

                            'Delete from draft table
                            If strOperation = "GC" And BoValdnRet(0) = "-1" Then
                                ' A draft confirmed with GC is removed inside the same
                                ' transaction; if the delete fails, the item fails with P027.
                                objDraft.FnInitComp()
                                BoValdnRet = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                                If BoValdnRet(0) = "0" Then
                                    strMsgID = "P027"
                                End If
                            End If
                        End If
                    Else
                        ' Turns each validation error row into a localised message followed by the
                        ' offending value, then marks the item failed so the loop ends.
                        dsPrdDtl = objTdll.FnXMLToDS(BoValdnRet(1), "")
                        For intj = 0 To dsPrdDtl.Tables(0).Rows.Count - 1
                            sampleString = objXMLMsg.FnGetMsg(dsPrdDtl.Tables(0).Rows(intj).Item("ERRORNO"), strLang, dsPrdDtl.Tables(0).Rows(intj).Item("CTRL"), "CSH_tInstLdgrHdr", ScrXmlCaption)
                            sampleString = sampleString + " " + dsPrdDtl.Tables(0).Rows(intj).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsPrdDtl.Tables(0).Rows(intj).Item("ERRORNO"), "VALIDATION", sampleString, "")
                        Next
                        BoValdnRet(0) = "0"
                        BoValdnRet(1) = StrErrMsg
                        strChkResultDiff = "Y"
                    End If
                    If BoValdnRet(0) <> "-1" Then Exit For
                Next
                ' For HM7 with approval needed, this overrides the result left by the loop to
                ' success and sets the tag to approved. The status update and denomination steps
                ' then run instead of the history insert.
                If StrApvlNeeded = "Y" And strMnuId = "HM7" Then
                    BoValdnRet(0) = "-1"
                    strAppTag = "Y"
                End If
                'Insert record in unauthorized table
                If strAppTag = "N" And BoValdnRet(0) = "-1" Then
                    ' Operations that need authorisation are queued here, keyed by the last item's
                    ' OprID; they skip history, vault denominations and cash detail.
                    BoValdnRet = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl(strOprID))
                End If
                If BoValdnRet(0) = "-1" And strMnuId = "HM7" And strAppTag = "Y" Then
                    ' Passes the whole joined business XML, including the "|" separators added
                    ' above.
                    BoValdnRet = objDalTxn.Fn_CSH_sUpdCshDetlStatus(strUniqueID, strBsnsXML)
                End If
                ' Call the DAL to insert the record to transaction table
                If strAppTag = "Y" And BoValdnRet(0) = "-1" And StrApvlNeeded = "N" Then
                    ' History rows are written for the whole group only when the operation needs
                    ' no authorisation and no HM7 approval is pending; a failure sets P028.
                    BoValdnRet(0) = "-1"
                    'Dal to insert into InstLdgr_His
                    BoValdnRet = objDalTxn.Fn_CSH_sInstLdgr_His(strUniqueID, strOprBrID, strInsGrp, strBusnDt)

                    If BoValdnRet(0) = "0" Then
                        strMsgID = "P028"
                    End If
                End If
                'Inserting vault or cash counter denomination
                If BoValdnRet(0) = "-1" Then
                    ' Cash counter denominations are written only when the screen supplied
                    ' denomination XML; they are tied to the group id and a failure sets P030.
                    If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> "" Then
                        BoValdnRet = objDenom.FnInsDenomDet(strUniqueID, _
                                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), strInsGrp, _
                                        "CSH", strUserID, strLogDt, strOprBrID, strBusnDt)
                        If BoValdnRet(0) = "0" Then strMsgID = "P030"
                    End If
                Else
                    BoValdnRet(0) = "0"
                End If
                ' Vault denominations are written only for approved HM6 or HM7 entries whose
                ' control row asks for them, keyed by the header's account id.
                If strAppTag = "Y" And BoValdnRet(0) = "-1" And dsCsh.Tables("TBLCONTROL").Rows(0).Item("IsDenmReq") = "Y" Then
                    If strMnuId = "HM6" Or strMnuId = "HM7" Then
                        BoValdnRet = objDenom.FnInsVaultDenomDet(strUniqueID, FnBuildVaultDenomDetl(), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), _
                                                      "VLT", strUserID, strLogDt, _
                                                      strOprBrID, strBusnDt)
                        If BoValdnRet(0) = "0" Then strMsgID = "P030"
                    End If
                End If
                If strMnuId = "HM6" And BoValdnRet(0) = "-1" And strAppTag = "Y" Then
                    ' HM6 alone adds cash detail rows from the business XML, and only for approved
                    ' entries.
                    BoValdnRet = objDalTxn.Fn_CSH_sInsCshDetl(strUniqueID, strBsnsXML, strLogDt, strBusnDt)
                End If

                If strAppTag = "Y" And BoValdnRet(0) = "-1" Then
                    strMsgs = ""
                    ' InsRet(2) is shown only when the insert returned a value other than "0". ABB
                    ' menus show it as a prefixed number; other menus substitute it into the P042
                    ' resource text.
                    If InsRet(2) <> "0" And InsRet(2) <> Nothing Then
                        If strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                            strMsgs = "ABB. No :" & InsRet(2).ToString()
                        Else
                            strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(InsRet(2).ToString(), _
                                                                                     objTdll.FNReadResource("P042", strLang, "MSG"))
                        End If
                    End If
                    strMsgID = "P020"
                Else
                    If BoValdnRet(0) = "-1" Then
                        ' A successful operation that went to the authorisation queue reports P006
                        ' rather than P020.
                        strMsgID = "P006"
                    End If
                End If
            End If
            ' When strBsnsXML was empty, BoValdnRet(0) is still unset, so this takes the Else
            ' branch.
            If BoValdnRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                If StrApvlNeeded = "N" Then
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = strInsGrp
                    strMsgDesc = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strInsGrp, objTdll.FNReadResource("P023", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgDesc, "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                Else
                    ' When approval is needed, earlier messages are discarded and only the outcome
                    ' message is kept, without the group id message.
                    StrErrMsg = "<ERRMSG></ERRMSG>"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                End If
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                ' A group id of 0 left after rollback is shown as 1.
                If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                ' E001 is added only when nothing else explains the failure; a step message id is
                ' added only when no message text exists yet.
                If strMsgID = "" And StrErrMsg = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                ElseIf strMsgID <> "" And StrErrMsg = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If
            End If
            ' Element 1 always carries the full screen dataset with the messages, so the caller
            ' gets the same shape on success and failure.
            BoValdnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

            'Return to Business layer.
            Return BoValdnRet
        Catch
            ' Rolls back only when this call's flag shows a transaction was begun, then rethrows;
            ' Finally closes the connection in every case.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            'Close the transaction.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Modify and Confirm"
    ''' <summary>
    ''' Updates each item of strBsnsXML in the ledger and its authorisation queue entry, then the
    ''' denominations, within one transaction. It commits only if every step returns "-1".
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DAXMLRet() As String = New String(2) {}
            Dim BoValdnRet() As String = New String(2) {}
            Dim UpdRet() As String = New String(4) {}
            Dim sampleString As String
            Dim dsPrdDtl As DataSet
            Dim dsDtlXML As DataSet
            Dim InsRet() As String = New String(2) {}
            Dim RmksVar As String
            Dim dsXMLChkRslt As DataSet
            'RemarksVariables 
            RmksVar = "WAuthRemarks, WLogRemarks"
            dsXMLChkRslt = New DataSet
            dsPrdDtl = New DataSet
            dsHdrUnqDet = New DataSet
            dsHdrDet = New DataSet
            dsDtlXML = New DataSet()
            'Fetching the document element from Business XML.

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)

            'Calling the function for business validation 
            If strBsnsXML <> "" Then
                ' Creating a connection string before transaction.
                objTxn.FuncCreateConnection(strUniqueID, strConn)


                ' Begining Transaction
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.LevelRepeatableRead)
                ' Set after the transaction begins, so the Catch block knows a rollback is needed.
                strTxnFlg = "Y"
                strBsnsXML = Replace(strBsnsXML, Chr(10), "")
                ' Same ITEMDET split as the insert path, but here items are stored in BOXML as
                ' received, with no cashier stamping or re-serialisation.
                strBsnsXML = Replace(strBsnsXML, "/>" & Chr(9) & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & Chr(9) & "<ITEMDET")

                strOprtnXML = strBsnsXML.Split("|"c)
                For inti = 0 To strOprtnXML.Length - 1
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strOprtnXML(inti)
                    dsDtlXML = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                    If dsDtlXML.Tables.Count <> 0 Then
                        If dsDtlXML.Tables(0).Rows.Count <> 0 Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dsDtlXML.Tables(0).Rows(0).Item("OprID")
                        End If
                    End If

                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                    'Call the business component to update. Returns the update group id 
                    DAXMLRet = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strOprtnXML(inti), strMnuId, strOprBrID)

                    If DAXMLRet(0) = "-1" Then
                        InstLdgr.ScrXmlCaption = _ScrXmlCaption
                        ' HM6 and HM7 update through the vault ledger; every other menu goes
                        ' through the cash counter ledger.
                        If strMnuId = "HM6" Or strMnuId = "HM7" Then
                            UpdRet = InstLdgr.FnUpdateInstLdgrEntry(strUniqueID, strXML, "VAULT", "", _
                                                                      AllowOverride, strOprtnXML.Length + inti)
                        Else
                            UpdRet = InstLdgr.FnUpdateInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", _
                                                                      AllowOverride, strOprtnXML.Length + inti)
                        End If

                        ' The queue entry is updated only when the ledger update succeeded;
                        ' otherwise the item fails. The read of dsDtlXML needs at least one row.
                        If UpdRet(0) = "-1" Then
                            ' Call the Dal to Update Record in Update Table
                            DAXMLRet = objDalTxn.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl(dsDtlXML.Tables(0).Rows(0).Item("OprID")))
                        Else
                            DAXMLRet(0) = "0"
                        End If
                    Else
                        ' Validation errors become localised messages with their values, and the
                        ' item is marked failed so the loop ends.
                        dsPrdDtl = objTdll.FnXMLToDS(DAXMLRet(1), "")
                        For intj = 0 To dsPrdDtl.Tables(0).Rows.Count - 1
                            sampleString = objXMLMsg.FnGetMsg(dsPrdDtl.Tables(0).Rows(intj).Item("ERRORNO"), strLang, dsPrdDtl.Tables(0).Rows(intj).Item("CTRL"), "CSH_tInstLdgrHdr", ScrXmlCaption)
                            sampleString = sampleString & " " & dsPrdDtl.Tables(0).Rows(intj).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsPrdDtl.Tables(0).Rows(intj).Item("ERRORNO"), "VALIDATION", sampleString, "")
                        Next
                        DAXMLRet(0) = "0"
                        DAXMLRet(1) = StrErrMsg
                    End If
                    If DAXMLRet(0) <> "-1" Then Exit For
                Next
                ' UpdRet and DAXMLRet come from the last item run; a failed item ends the loop. On
                ' success UpdRet(4), when set, replaces the messages and UpdRet(1) is the group id.
                ' A failed update's UpdRet(1) is taken as message text; a failed validation keeps
                ' its messages.
                If DAXMLRet(0) = "-1" Then
                    If UpdRet(4) <> Nothing Then
                        StrErrMsg = UpdRet(4)
                    End If
                    strInsGrp = UpdRet(1)
                Else
                    DAXMLRet(0) = "0"
                    If UpdRet(0) <> "-1" And UpdRet(1) <> "" Then StrErrMsg = UpdRet(1)
                End If
                'Inserting vault or cash counter denomination
                If DAXMLRet(0) = "-1" Then
                    ' Denominations are rewritten under the group id returned by the last update,
                    ' and only when denomination XML was supplied.
                    If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> "" Then
                        DAXMLRet = objDenom.FnInsDenomDet(strUniqueID, _
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), strInsGrp, _
                        "CSH", strUserID, strLogDt, strOprBrID, strBusnDt)
                    End If
                End If
                If DAXMLRet(0) = "-1" Then
                    ' P001 is appended to whatever messages the update returned.
                    objTxn.FuncCommitTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    ' A group id of 0 is shown as 1 after rollback, as on the insert path.
                    If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    If StrErrMsg = "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    End If
                End If
                DAXMLRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            Else
                ' Without business XML no transaction is opened: the result is failure with E001,
                ' and Finally still closes the connection.
                DAXMLRet(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                DAXMLRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            End If
            Return DAXMLRet
        Catch
            ' The rollback depends on the transaction flag, and the exception is rethrown to the
            ' caller.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            'Close the transaction.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

End Class
End Namespace
