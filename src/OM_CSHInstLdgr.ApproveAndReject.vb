' Approves or rejects the pending instrument-ledger operations held in strBsnsXML and builds
' appropriation details for an account, working on state shared across OM_CSHInstLdgr such as the
' connection key strUniqueID, the dataset dsCsh, strInsGrp and the message XML in StrErrMsg.
' FnReturnOprID splits strBsnsXML into one XML document per operation and joins their OprIDs with
' "|", and that list is what the approval service is given. The approve and reject methods each
' open a connection, do their work in one ReadCommitted transaction, commit or roll back, and
' close the connection in Finally. Both return a string array whose element 1 is dsCsh serialized
' together with the accumulated messages.
Imports System.Data.SqlClient
Imports DAL_CASHIERS.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess

Imports BL_CASHIERS
Imports WELNONO.DALAppropriation
Imports DAL_CASHIERS

Namespace OM
Partial Public Class OM_CSHInstLdgr

    ''' <summary>
    ''' Approves the pending operations in strBsnsXML. It checks with the approval service, then in
    ''' one transaction records approval, posts each operation's ledger entry, runs the cash-detail
    ''' and vault follow-ups for menus HM6 and HM7, writes history and clears unauthorised entries.
    ''' Element 0 of the result is "-1" when the transaction committed and "0" when it rolled back.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Dim StrArrAprove() As String
        Dim strOprID As String
        Dim strAuthArr(), strTxnAuthArr() As String

        Try
            ReDim strAuthArr(2)
            ReDim StrArrAprove(2)
            ReDim strTxnAuthArr(4)

            ' The connection is keyed by strUniqueID, and every DAL and approval call below passes
            ' the same key, so they share this connection and, once begun, its transaction.
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            strOprID = FnReturnOprID()

            ' Only "-1" from this check lets approval go ahead; any other value skips straight to
            ' the rollback branch, and this method adds no message.
            strAuthArr = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl(strOprID))

            If strAuthArr(0) = "-1" Then

                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' strTxnFlg tells the Catch block that a transaction is open and must be rolled
                ' back.
                strTxnFlg = "Y"

                strAuthArr = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl(strOprID))

                ' "1" means approval was recorded and the postings follow. Codes 2 to 5 only pick
                ' a message, then are turned into "-1" so the approval is still committed.
                If strAuthArr(0) = "1" Then

                    strBsnsXML = Replace(strBsnsXML, Chr(10), "")
                    ' Each boundary between two ITEMDET elements becomes a closing and reopening
                    ' NewDataSet with a pipe between, so splitting on "|" gives one full XML
                    ' document per operation. FnReturnOprID has already done this to the same
                    ' field, and a second pass finds nothing to replace because the split text no
                    ' longer holds "/>" followed by a tab and ITEMDET.
                    strBsnsXML = Replace(strBsnsXML, "/>" & Chr(9) & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & Chr(9) & "<ITEMDET")
                    strOprtnXML = strBsnsXML.Split("|"c)

                    For inti = 0 To strOprtnXML.Length - 1

                        dsHdrDet = New DataSet

                        ' The current fragment is stored in TBLCONTROL so it travels inside the
                        ' XML that FuncSetXMLString builds from dsCsh.
                        dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = strOprtnXML(inti)

                        Dim dsSingTxn As New DataSet
                        dsSingTxn = objTdll.FnXMLToDS(strOprtnXML(inti), "")

                        If dsSingTxn.Tables.Count <> 0 Then
                            If dsSingTxn.Tables(0).Rows.Count <> 0 Then

                                ' Cshv_tOprID  - During Selection.
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = dsSingTxn.Tables(0).Rows(0)("OprID")
                                ' strOprID now follows the loop and ends as the last operation's
                                ' ID, not the pipe-joined list from FnReturnOprID. The
                                ' unauthorised-entry delete after the loop takes the whole list.
                                strOprID = dsSingTxn.Tables(0).Rows(0)("OprID")
                            End If
                        End If

                        ' dsCsh is re-serialized for each operation, so the posting call sees the
                        ' header carrying this fragment and its OprID.
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                        InstLdgr.ScrXmlCaption = _ScrXmlCaption

                        ' HM6 and HM7 post against the vault; every other menu posts as a cash
                        ' entry. The last argument counts on from the number of fragments, so for
                        ' three operations it takes 3, 4 and 5.
                        If strMnuId = "HM6" Or strMnuId = "HM7" Then
                            'call vault posting
                            strTxnAuthArr = InstLdgr.FnApproveInstLdgrEntry(strUniqueID, strXML, "VAULT", "", AllowOverride, strOprtnXML.Length + inti)
                        Else
                            strTxnAuthArr = InstLdgr.FnApproveInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", AllowOverride, strOprtnXML.Length + inti)
                        End If

                        ' A "-1" result carries the instrument group ID in element 1. It is kept
                        ' in strInsGrp and on the header for the history call below.
                        If strTxnAuthArr(0) = "-1" Then
                            strInsGrp = strTxnAuthArr(1)
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = strTxnAuthArr(1)

                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                            ' A failed operation ends the loop, so the steps after it see that
                            ' failure.
                            StrArrAprove(0) = "-1"
                        Else
                            ' A failed posting keeps its message and leaves StrArrAprove(0) at
                            ' "0", so every follow-up step below is skipped. strAuthArr(0) also
                            ' stays "1", which leads to rollback.
                            StrArrAprove(0) = "0"
                            StrErrMsg = strTxnAuthArr(1)
                            Exit For
                        End If

                    Next

                    ' Both cash-detail calls receive strBsnsXML in its pipe-joined form. Each
                    ' replaces StrArrAprove, so a "0" from one stops the steps after it.
                    If StrArrAprove(0) = "-1" And strMnuId = "HM7" Then
                        StrArrAprove = objDalTxn.Fn_CSH_sUpdCshDetlStatus(strUniqueID, strBsnsXML)
                    End If

                    If strMnuId = "HM6" And StrArrAprove(0) = "-1" Then
                        StrArrAprove = objDalTxn.Fn_CSH_sInsCshDetl(strUniqueID, strBsnsXML, strLogDt, strBusnDt)
                    End If

                    ' Denomination rows are written only when TBLCONTROL's IsDenmReq flag is "Y";
                    ' a failure there sets message P030.
                    If ((strMnuId = "HM6" Or strMnuId = "HM7") And StrArrAprove(0) = "-1" And dsCsh.Tables("TBLCONTROL").Rows(0)("IsDenmReq") = "Y") Then

                        StrArrAprove = objDenom.FnInsVaultDenomDet(strUniqueID, FnBuildVaultDenomDetl(), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID"), "VLT", strUserID, strLogDt, strOprBrID, strBusnDt)
                        If StrArrAprove(0) = "0" Then strMsgID = "P030"

                    End If

                    ' strTxnAuthArr(1) is the group ID from the last operation posted. History is
                    ' written for that group, and only if it succeeds are the unauthorised entries
                    ' deleted for all operation IDs. strAuthArr now holds these results, which
                    ' decide commit or rollback below.
                    If StrArrAprove(0) = "-1" Then
                        strInsGrp = strTxnAuthArr(1)
                        strAuthArr = objDalTxn.Fn_CSH_sInstLdgr_His(strUniqueID, strOprBrID, strInsGrp, strBusnDt)
                        If strAuthArr(0) = "-1" Then strAuthArr = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl(FnReturnOprID()))
                    End If

                    ' On success the document number in strTxnAuthArr(2) is reported unless it is
                    ' "0". The ABB menus get a plain "ABB. No :" prefix; other menus get the P042
                    ' resource text with the number filled in. strMsgs is cleared only here, so on
                    ' other paths it keeps whatever value the field already held.
                    If strAuthArr(0) <> "0" And StrArrAprove(0) = "-1" Then
                        strMsgs = ""
                        If strTxnAuthArr(2) <> "0" Then
                            If strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                strMsgs = "ABB. No :" & strTxnAuthArr(2).ToString
                            Else
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strTxnAuthArr(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                            End If
                        End If

                        strMsgID = "P003"
                    End If
                ElseIf strAuthArr(0) = "2" Then
                    strMsgID = "P014"
                    strAuthArr(0) = "-1"
                ElseIf strAuthArr(0) = "3" Then
                    strMsgID = "P007"
                    strAuthArr(0) = "-1"
                ElseIf strAuthArr(0) = "4" Then
                    strMsgID = "P010"
                    strAuthArr(0) = "-1"
                ElseIf strAuthArr(0) = "5" Then
                    strMsgID = "P008"
                    strAuthArr(0) = "-1"
                End If
            End If

            ' Commit depends only on strAuthArr(0). StrArrAprove(0) is then overwritten to match,
            ' so the caller sees "-1" only when the work was committed.
            If strAuthArr(0) = "-1" Then
                StrArrAprove(0) = "-1"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                StrArrAprove(0) = "0"
                ' On rollback, a zero InsGrpID on the header is replaced with 1 before dsCsh is
                ' serialized into the result.
                If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            ' The chosen message is appended once, after the commit or rollback, with its text
            ' read for strLang. The document-number line follows only when strMsgs was filled.
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If

            StrArrAprove(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

            Return StrArrAprove

        Catch
            ' Rollback runs only when strTxnFlg shows a transaction was begun. The exception is
            ' rethrown, and Finally still closes the connection.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Rejects the pending operations in one ReadCommitted transaction. The approval service
    ''' rejects all operation IDs from FnReturnOprID, then the ledger entries of group strInsGrp are
    ''' rejected. strInsGrp is read as it stands, so it must already hold the group ID. Both steps
    ''' must return "-1" to commit with message P004; otherwise Err006 is added and the work is
    ''' rolled back.
    ''' </summary>
    Private Function FnRejectTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Dim StrArr As String()

        Try
            ReDim StrArr(2)

            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            StrArr = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl(FnReturnOprID()))
            ' The ledger reject runs only after the approval-level reject succeeded. Its result
            ' replaces StrArr, so the one "-1" test below covers both calls.
            If StrArr(0) = "-1" Then StrArr = objDalTxn.Fn_CSH_sInstLdgr_RJT(strUniqueID, strOprBrID, strInsGrp, strBusnDt, AllowOverride)

            If StrArr(0) = "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)

            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            Return StrArr

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function


    ''' <summary>
    ''' Builds the appropriation XML for the account in the first row of DView.Table.DefaultView and
    ''' stores it, with the pending appropriation, back in TBLCONTROL. Rows are always read through
    ''' the table's DefaultView, so the filter on that view decides which rows count, not DView's
    ''' own filter. If ActualApp already holds this account, branch and product, it is left
    ''' unchanged. Otherwise outstanding amounts are fetched, transaction amounts are allocated
    ''' against them, and the result is added to ActualApp.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

        Dim dsAppDetl As New DataSet
        Dim dsActAppDetl As New DataSet
        Dim ActAppDetView As DataView
        Dim i, j As Integer

        Try

            strOprtnType = objDalTxn.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsCsh.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp")

            ' An empty PendingApp becomes a single ApprRec with a blank name and blank amounts, so
            ' TBLCONTROL holds a parseable appropriation document.
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            End If

            If strActualApp <> "" Then
                dsActAppDetl = objTdll.FnXMLToDS(strActualApp, "")
                ActAppDetView = New DataView(dsActAppDetl.Tables(0))
                ' The filter is set on the table's DefaultView, and the count below reads that
                ' same view. That count tells whether ActualApp already holds records for this
                ' account, product and branch.
                ActAppDetView.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0).Item("AcctID") & _
                                                             "' and PrdID='" & DView.Table.DefaultView.Item(0).Item("PrdID") & _
                                                             "' and BrID='" & DView.Table.DefaultView.Item(0).Item("BrID") & "'"

                If ActAppDetView.Table.DefaultView.Count = 0 Then

                    dsAppDetl = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), _
                                                                      DView.Table.DefaultView.Item(0).Item("BrID"), DView.Table.DefaultView.Item(0).Item("OprID"), _
                                                                      strBusnDt, strBusnDt, strOprtnType), "")
                    ' Rows whose OverDueAmt is negative have every due and pending amount zeroed,
                    ' so the allocation below finds nothing owed and leaves PendAmt at 0. The
                    ' check reads Tables(0) while the writes use "ApprRec", so ApprRec is taken to
                    ' be the first table.
                    For i = 0 To dsAppDetl.Tables("ApprRec").Rows.Count - 1
                        If dsAppDetl.Tables(0).Rows(i).Item("OverDueAmt") < 0 Then
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("OverDueAmt") = 0
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("PendAmt") = 0
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevDueAmt") = 0
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrDueAmt") = 0
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                        End If
                    Next


                    ' For receipts on an operation that the RD check marks "Y", a penalty amount
                    ' is fetched. Only when that lookup returns "-1" is element 1 passed on to add
                    ' the penalty into dsAppDetl.
                    If UCase(strOprtnType) = "RECEIPTS" Then
                        Dim strRDChk As String
                        strRDChk = objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID)
                        If strRDChk = "Y" Then
                            strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, _
                                                        DView.Table.DefaultView.Item(0).Item("BrID"), _
                                                        DView.Table.DefaultView.Item(0).Item("PrdID"), _
                                                        DView.Table.DefaultView.Item(0).Item("AcctID"), _
                                                        strBusnDt)
                            If strPenAmt(0) = "-1" Then
                                Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsAppDetl)
                            End If
                        End If
                    End If

                    ' Charges are framed into dsAppDetl only on this path, where records are
                    ' appended to an existing ActualApp; the path for an empty ActualApp does not
                    ' call it.
                    Fn_SAM_sFrameChrgs_Fetch(strUniqueID, DView, dsAppDetl)
                    Dim dErr As Double
                    For i = 0 To dsAppDetl.Tables("ApprRec").Rows.Count - 1

                        For j = 0 To DView.Table.DefaultView.Count - 1

                            ' A transaction row applies to a record only when branch, product,
                            ' account and GL head all match. The amount clears PrevPendingAmt
                            ' first, and the rest goes against CurrPendingAmt. For TxnAmt 150,
                            ' PrevPendingAmt 100 and CurrPendingAmt 80, they become 0 and 30, so
                            ' PendAmt is 30. For TxnAmt 250, both become 0 and the extra 70 shows
                            ' only in OptnAmt.
                            If dsAppDetl.Tables("ApprRec").Rows(i).Item("BrID") = DView.Table.DefaultView.Item(j).Item("BrID") And _
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("PrdID") = DView.Table.DefaultView.Item(j).Item("PrdID") And _
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("AcctID") = DView.Table.DefaultView.Item(j).Item("AcctID") And _
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("GLHeadName") = DView.Table.DefaultView.Item(j).Item("GLHeadName") _
                                    Then

                                dErr = Math.Round(CDbl(DView.Table.DefaultView.Item(j).Item("TxnAmt")), 2)
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView.Item(j).Item("TxnAmt")), 2)
                                If dErr <= dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") Then
                                    dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2) - dErr
                                    dErr = 0
                                Else
                                    dErr = dErr - Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2)
                                    dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                                End If
                                If dErr <= dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") Then
                                    dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt")), 2) - dErr
                                    dErr = 0
                                Else
                                    dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                                End If

                            End If

                        Next

                        ' PendAmt is recomputed for every record, matched or not, as the sum of
                        ' the two pending parts rounded to two places.
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt")), 2) + _
                                                                                Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2)

                    Next

                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsAppDetl)
                    Else
                        Dim s As String
                        ' The new document's opening root tag is dropped, and the rest replaces
                        ' the old closing tag. Its ApprRec elements thus land inside the existing
                        ' root, and the new closing tag ends it.
                        s = objTdll.FnXMLInAttrFrmt(dsAppDetl).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", s)
                    End If
                End If

            Else

                ' With no existing ActualApp, the same fetch, zeroing, penalty and allocation
                ' steps run, and the result replaces ActualApp.
                dsAppDetl = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), _
                    DView.Table.DefaultView.Item(0).Item("BrID"), DView.Table.DefaultView.Item(0).Item("OprID"), _
                    strBusnDt, strBusnDt, strOprtnType), "")

                For i = 0 To dsAppDetl.Tables("ApprRec").Rows.Count - 1

                    If dsAppDetl.Tables(0).Rows(i).Item("OverDueAmt") < 0 Then
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("OverDueAmt") = 0
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("PendAmt") = 0
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevDueAmt") = 0
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrDueAmt") = 0
                        dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                    End If

                Next

                If UCase(strOprtnType) = "RECEIPTS" Then
                    Dim strRDChk As String
                    strRDChk = objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID)
                    If strRDChk = "Y" Then
                        strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("BrID"), _
                                                                                DView.Table.DefaultView.Item(0).Item("PrdID"), _
                                                                                DView.Table.DefaultView.Item(0).Item("AcctID"), _
                                                                                strBusnDt)
                        If strPenAmt(0) = "-1" Then
                            Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsAppDetl)
                        End If
                    End If
                End If

                Dim dErr As Double
                For i = 0 To dsAppDetl.Tables("ApprRec").Rows.Count - 1

                    For j = 0 To DView.Table.DefaultView.Count - 1

                        If dsAppDetl.Tables("ApprRec").Rows(i).Item("BrID") = DView.Table.DefaultView.Item(j).Item("BrID") And _
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("PrdID") = DView.Table.DefaultView.Item(j).Item("PrdID") And _
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("AcctID") = DView.Table.DefaultView.Item(j).Item("AcctID") And _
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("GLHeadName") = DView.Table.DefaultView.Item(j).Item("GLHeadName") _
                                Then

                            dErr = Math.Round(CDbl(DView.Table.DefaultView.Item(j).Item("TxnAmt")), 2)
                            dsAppDetl.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView.Item(j).Item("TxnAmt")), 2)
                            If dErr <= dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") Then
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2) - dErr
                                dErr = 0
                            Else
                                dErr = dErr - Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2)
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                            End If
                            If dErr <= dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") Then
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt")), 2) - dErr
                                dErr = 0
                            Else
                                dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                            End If

                        End If

                    Next

                    dsAppDetl.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("CurrPendingAmt")), 2) + _
                                                                            Math.Round(CDbl(dsAppDetl.Tables("ApprRec").Rows(i).Item("PrevPendingAmt")), 2)
                Next

                ' ActualApp is set only when the fetch yields at least one row; otherwise it stays
                ' empty.
                If dsAppDetl.Tables.Count <> 0 Then
                    If dsAppDetl.Tables(0).Rows.Count <> 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsAppDetl)
                    End If
                End If

            End If

            ' Both values are written back even when nothing changed, so TBLCONTROL keeps the
            ' default PendingApp from here on.
            dsCsh.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
            dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp

        Catch

            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Splits strBsnsXML into per-operation fragments, storing the split text back in strBsnsXML
    ''' and the pieces in strOprtnXML. It returns each fragment's first-row OprID joined by "|", for
    ''' example "101|102" for two operations, and fragments with no table or no rows add nothing.
    ''' The function's own name is the accumulator; it starts as Nothing, which VB compares equal to
    ''' "", so the first ID gets no separator.
    ''' </summary>
    Private Function FnReturnOprID() As String

        Dim dsSingTxn As DataSet

        Try
            strBsnsXML = Replace(strBsnsXML, Chr(10), "")
            strBsnsXML = Replace(strBsnsXML, "/>" & Chr(9) & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & Chr(9) & "<ITEMDET")
            strOprtnXML = strBsnsXML.Split("|"c)

            For inti = 0 To strOprtnXML.Length - 1

                dsHdrDet = New DataSet
                dsSingTxn = objTdll.FnXMLToDS(strOprtnXML(inti), "")

                If dsSingTxn.Tables.Count <> 0 Then
                    If dsSingTxn.Tables(0).Rows.Count <> 0 Then
                        If FnReturnOprID <> "" Then
                            FnReturnOprID = FnReturnOprID + "|" + dsSingTxn.Tables(0).Rows(0)("OprID")
                        Else
                            FnReturnOprID = dsSingTxn.Tables(0).Rows(0)("OprID")
                        End If

                    End If
                End If

            Next

        Catch
            Throw
        End Try

    End Function

End Class
End Namespace
