' Posts, approves and rejects non-teller instrument cancellation entries, each inside one
' page-level transaction on the connection keyed by strUniqueID. Posting and approval cut the
' business XML in strBsnsXML into one NewDataSet document per ITEMDET item and process the pieces
' in order. For each piece they copy its OprID into the header row of dsCsh and pass the
' re-serialised screen XML to the instrument ledger object. Posting registers each item for
' authorisation with XML from FnRtnXMLForApprvl, and approval and rejection pass the same kind of
' XML, built from FnReturnOprID, to the approval object. The methods share class fields such as
' dsCsh, strInsGrp, StrErrMsg, strMsgID and strTxnFlg, and return an array whose first element is
' "-1" on success and whose second holds dsCsh serialised with the gathered messages.
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports System.Math
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

Namespace OM
    Partial Public Class OM_CSHInstLdgr_can

#Region "NonTeller Instrument Cancellation"
        '*************************************************************************************************
        '   Function Name       :   FnUpdateTransDet
        '   Function Type       :   <Function Return type>
        '   Input Parameters    :   
        '   Output Parameters   :   None
        '   Function/Sub Used   :   None
        '   Description         :   Submit the transaction to the database based on the mode of 
        '                           Addition/Modification
        '   Added on 28 Sep 2009
        '*************************************************************************************************
        Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrOut(2) As String
                Dim strResult(2) As String
                Dim strDALOut(4) As String
                Dim strRetVal(2) As String
                Dim dsInstLdgr As New DataSet
                Dim strMsgInsstrArr() As String
                Dim tmpMsgStr As String
                Dim i As Integer
                Dim j As Integer
                Dim k As Integer
                Dim dsTmp As New DataSet
                Dim tmpStrArr() As String
                dsHdrUnqDet = New DataSet
                dsHdrDet = New DataSet

                ' Loads the incoming screen XML into dsCsh; every later step reads and rewrites
                ' this data set rather than strXML.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)

                ' With no business XML there is nothing to post, so no connection or transaction
                ' is opened and the else branch reports E001.
                If strBsnsXML <> "" Then
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.PageLevel)
                    ' strTxnFlg tells the Catch block that a transaction is open and must be
                    ' rolled back.
                    strTxnFlg = "Y"

                    strBsnsXML = Replace(strBsnsXML, vbLf, "")
                    ' Closes and reopens the NewDataSet wrapper between adjacent items and marks
                    ' the cut with "|". For example, "<NewDataSet><ITEMDET a/>" & vbTab &
                    ' "<ITEMDET b/></NewDataSet>" becomes two complete documents once split. Line
                    ' feeds are removed first so that the tab directly follows "/>".
                    strBsnsXML = Replace(strBsnsXML, "/>" & vbTab & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & vbTab & "<ITEMDET")
                    tmpStrArr = strBsnsXML.Split("|")

                    For intk = 0 To tmpStrArr.Length - 1

                        ' The current piece is stored in BOXML so that the serialised screen XML
                        ' passed to the ledger carries only this item.
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = tmpStrArr(intk)
                        dsTmp = objTdll.FnXMLToDS(tmpStrArr(intk), "")

                        If dsTmp.Tables.Count <> 0 Then
                            If dsTmp.Tables(0).Rows.Count <> 0 Then
                                ' The header row takes this item's OprID. A piece with no table or
                                ' no rows keeps the previous item's OprID.
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dsTmp.Tables(0).Rows(0).Item("OprID")

                            End If
                        End If
                        ' Serialised again after each item, because the header row and BOXML
                        ' change on every pass.
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

                        ' Business validation of this single item; "-1" means it passed, and any
                        ' other value puts an XML error list in strResult(1).
                        strResult = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, tmpStrArr(intk), strMnuId, strOprBrID)

                        If strResult(0) = "-1" Then
                            InstLdgr.ScrXmlCaption = _ScrXmlCaption
                            If (strMnuId = "HM6") Or (strMnuId = "HM7") Then
                                ' The last argument grows with the position, so three items pass
                                ' 3, 4 and 5. Menus HM6 and HM7 post under "VAULT" with an empty
                                ' second code; all other menus post under "CSH".
                                strDALOut = InstLdgr.FnUpdateInstLdgrEntry(strUniqueID, strXML, "VAULT", "", AllowOverride, (tmpStrArr.Length) + (intk))
                            Else
                                strDALOut = InstLdgr.FnUpdateInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", AllowOverride, (tmpStrArr.Length) + (intk))
                            End If
                            If strDALOut(0) = "-1" Then
                                ' Registers the posted item, keyed by its OprID, through
                                ' FnUpdateUnauthTxn, using the same XML that approve and reject
                                ' later build with FnRtnXMLForApprvl. A failed posting fails the item.
                                strResult = objDalTxn.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl(CStr(dsTmp.Tables(0).Rows(0).Item("OprID"))))
                            Else
                                strResult(0) = "0"
                            End If
                        Else
                            ' Each error row becomes a localised message built from ERRORNO and
                            ' CTRL, followed by the row's VALUE, appended to StrErrMsg under
                            ' "VALIDATION".
                            dsTmp = objTdll.FnXMLToDS(strResult(1), "")
                            For intj = 0 To dsTmp.Tables(0).Rows.Count - 1
                                tmpMsgStr = objXMLMsg.FnGetMsg(CStr(dsTmp.Tables(0).Rows(intj).Item("ERRORNO")), strLang, CStr(dsTmp.Tables(0).Rows(intj).Item("CTRL")), "CSH_tInstLdgrHdr", ScrXmlCaption)
                                tmpMsgStr = CStr((tmpMsgStr & " ") + dsTmp.Tables(0).Rows(intj).Item("VALUE"))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, CStr(dsTmp.Tables(0).Rows(intj).Item("ERRORNO")), "VALIDATION", tmpMsgStr, "")
                            Next
                            strResult(0) = "0"
                            strResult(1) = StrErrMsg
                        End If
                        ' The first failed item stops the loop, so later items are neither
                        ' validated nor posted.
                        If strResult(0) <> "-1" Then Exit For
                    Next

                    ' strResult holds the outcome of the last item processed; a failed item ends
                    ' the loop. On success strDALOut(1) carries the instrument group ID; a failed
                    ' posting's strDALOut(1) carries the error text, a failed validation keeps its
                    ' messages.
                    If strResult(0) = "-1" Then

                        ' Comparing with Nothing treats an empty string as Nothing too, so only a
                        ' non-empty strDALOut(4) replaces the message text.
                        If strDALOut(4) <> Nothing Then
                            StrErrMsg = strDALOut(4)
                        End If
                        strInsGrp = strDALOut(1)
                    Else
                        strResult(0) = "0"
                        ' If validation fails before any posting, strDALOut still holds Nothing.
                        ' VB string comparison treats Nothing as "", so this test fails and the
                        ' validation messages stay in StrErrMsg.
                        If strDALOut(0) <> "-1" And strDALOut(1) <> "" Then StrErrMsg = strDALOut(1)
                    End If

                    If strResult(0) = "-1" Then
                        'Insert into T(or)H as per opr. type - STARTS
                        If dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") <> "" Then
                            ' Denomination details are stored only when the screen sent a
                            ' denomination XML, and they are keyed by the group ID returned for
                            ' the last posted item.
                            strResult = objDenom.FnInsDenomDet(strUniqueID, CStr(dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml")), strInsGrp, "CSH", strUserID, strLogDt, strOprBrID, strBusnDt)
                        End If
                    End If

                    If strResult(0) = "-1" Then
                        ' Validation, posting, authorisation records and denominations are
                        ' committed together. Any failure rolls all of them back.
                        objTxn.FuncCommitTransaction(strUniqueID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                    Else
                        objTxn.FuncRollbackTransaction(strUniqueID)
                        ' A zero InsGrpID in the returned header is turned into 1.
                        If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                        ' E001 is a fallback that is added only when no validation or ledger
                        ' message was collected.
                        If StrErrMsg = "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    End If
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

                Else
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objTdll.FNReadResource("E001", strLang, "MSG"), "")

                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                End If

                Return strResult
            Catch ex As Exception
                ' The rollback runs only when strTxnFlg marks a begun transaction. The exception
                ' is then rethrown, and Finally closes the connection in every case.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

        End Function

#Region "Method to approve the Instrument Cancellation."
        '*************************************************************************************************
        '   Function Name       :   FnApproveTransDet
        '   Function Type       :   <Function Return type>
        '   Input Parameters    :   
        '   Output Parameters   :   None
        '   Function/Sub Used   :   None
        '   Description         :   
        '   Added on 28 Sep 2009
        '*************************************************************************************************
        Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strApprvl(2) As String
                Dim strResult(2) As String
                Dim strDALOut(4) As String
                Dim strOprID As String
                Dim i As Integer
                Dim dsTmp As DataSet
                Dim StrArrXML() As String
                Dim strRefNo As String
                Dim tmpStrArr As String


                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strOprID = FnReturnOprID()
                ' FnChkApprvTXN checks the pending authorisation record first. Only a "-1" answer
                ' opens the transaction and goes on to the approval; any other answer falls
                ' through to the rollback branch below.
                strApprvl = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl(strOprID))
                If strApprvl(0) = "-1" Then
                    objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.PageLevel)
                    strTxnFlg = "Y"
                    ' Only a "1" from FnApproveTXN goes on to approve the ledger items. The codes
                    ' 2 to 5 are handled in the Else branch.
                    strApprvl = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl(strOprID))
                    If strApprvl(0) = "1" Then

                        strBsnsXML = Replace(strBsnsXML, vbLf, "")
                        strBsnsXML = Replace(strBsnsXML, "/>" & vbTab & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & vbTab & "<ITEMDET")
                        ' The business XML is cut into one document per ITEMDET item, as in
                        ' FnUpdateTransDet, and the pieces are kept in the strOprtnXML field.
                        strOprtnXML = strBsnsXML.Split("|")

                        For inti = 0 To strOprtnXML.Length - 1
                            dsHdrDet = New DataSet
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strOprtnXML(inti)
                            dsTmp = objTdll.FnXMLToDS(strOprtnXML(inti), "")
                            If dsTmp.Tables.Count <> 0 Then


                                If dsTmp.Tables(0).Rows.Count <> 0 Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dsTmp.Tables(0).Rows(0).Item("OprID")
                                    ' strOprID follows the current item. The authorisation record
                                    ' is deleted later with FnReturnOprID, not with this value.
                                    strOprID = CStr(dsTmp.Tables(0).Rows(0).Item("OprID"))

                                End If
                            End If
                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                            InstLdgr.ScrXmlCaption = _ScrXmlCaption
                            If (strMnuId = "HM6") Or (strMnuId = "HM7") Then
                                ' The menu-to-mode mapping and the growing last argument match the
                                ' posting path, so each item is approved under the same mode it
                                ' was posted with.
                                strDALOut = InstLdgr.FnApproveInstLdgrEntry(strUniqueID, strXML, "VAULT", "", AllowOverride, (strOprtnXML.Length) + (inti))
                            Else
                                strDALOut = InstLdgr.FnApproveInstLdgrEntry(strUniqueID, strXML, "CSH", "CSH", AllowOverride, (strOprtnXML.Length) + (inti))
                            End If

                            If strDALOut(0) = "-1" Then
                                strInsGrp = strDALOut(1)
                                ' The group ID returned by the ledger is written into the header
                                ' row and serialised again, so the next item and the final reply
                                ' carry it.
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = strDALOut(1)
                                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                                strResult(0) = "-1"
                            Else
                                strResult(0) = "0"
                                ' The ledger's text becomes the error message and the loop stops.
                                ' strApprvl(0) is still "1", so the transaction is later rolled
                                ' back.
                                StrErrMsg = strDALOut(1)
                                Exit For
                            End If
                        Next

                        If strResult(0) = "-1" And strMnuId = "HM7" Then
                            ' Only after every item has been approved do the follow-up steps run.
                            ' HM7 updates the cash detail status, while HM6 inserts cash details,
                            ' both from the full business XML.
                            strResult = objDalTxn.Fn_CSH_sUpdCshDetlStatus(strUniqueID, strBsnsXML)
                        End If

                        If strMnuId = "HM6" And strResult(0) = "-1" Then
                            strResult = objDalTxn.Fn_CSH_sInsCshDetl(strUniqueID, strBsnsXML, strLogDt, strBusnDt)
                        End If

                        If ((strMnuId = "HM6") Or (strMnuId = "HM7")) And strResult(0) = "-1" And dsCsh.Tables("TBLCONTROL").Rows(0).Item("IsDenmReq") = "Y" Then
                            ' Vault denominations are recorded only for HM6 and HM7 when IsDenmReq
                            ' is "Y". A "0" result selects message P030 and prevents the commit.
                            strResult = objDenom.FnInsVaultDenomDet(strUniqueID, FnBuildVaultDenomDetl(), CStr(dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")), "VLT", strUserID, strLogDt, strOprBrID, strBusnDt)
                            If strResult(0) = "0" Then strMsgID = "P030"
                        End If

                        If strResult(0) = "-1" Then
                            strInsGrp = strDALOut(1)
                            ' The history step uses the group ID of the last approved item. The
                            ' pending authorisation record is deleted only if the history step
                            ' returns "-1".
                            strApprvl = objDalTxn.Fn_CSH_sInstLdgr_His(strUniqueID, strOprBrID, strInsGrp, strBusnDt)
                            If strApprvl(0) = "-1" Then
                                strApprvl = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl(FnReturnOprID()))
                            End If
                        End If

                        ' strApprvl now holds the result of the history or delete step. A "-1"
                        ' from it, together with success from the follow-up steps, selects P003.
                        If strApprvl(0) <> "0" And strResult(0) = "-1" Then
                            strMsgs = ""
                            ' A non-"0" strDALOut(2) is reported in an extra P042 line. For
                            ' HM4_ABB and HM5_ABB the value is prefixed with "ABB. No :"; for
                            ' other menus it is inserted into the P042 resource text.
                            If strDALOut(2) <> "0" Then
                                If (strMnuId = "HM4_ABB") Or (strMnuId = "HM5_ABB") Then
                                    strMsgs = "ABB. No :" & strDALOut(2).ToString
                                Else
                                    strMsgs = FnAssgnMsgParam(strDALOut(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                                End If
                            End If

                            strMsgID = "P003"
                        End If
                    Else
                        ' Approval codes 2 to 5 each select their own message and are set to "-1".
                        ' The transaction then commits without any ledger item being approved; any
                        ' other code rolls back.
                        If strApprvl(0) = "2" Then
                            strMsgID = "P014"
                            strApprvl(0) = "-1"
                        ElseIf strApprvl(0) = "3" Then
                            strMsgID = "P007"
                            strApprvl(0) = "-1"
                        ElseIf strApprvl(0) = "4" Then
                            strMsgID = "P010"
                            strApprvl(0) = "-1"
                        ElseIf strApprvl(0) = "5" Then
                            strMsgID = "P008"
                            strApprvl(0) = "-1"

                        End If
                    End If
                End If

                ' Commit depends on strApprvl alone. It is "-1" after a full approval ending in
                ' the delete step, or after the codes 2 to 5, and the caller then sees "-1" in
                ' strResult(0).
                If strApprvl(0) = "-1" Then
                    strResult(0) = "-1"
                    objTxn.FuncCommitTransaction(strUniqueID)
                Else
                    strResult(0) = "0"
                    ' As in posting, a zero InsGrpID in the returned header becomes 1 before the
                    ' rollback.
                    If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    objTxn.FuncRollbackTransaction(strUniqueID)

                End If

                ' The message chosen above is appended, followed by the P042 detail when one was
                ' built.
                If strMsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If
                End If

                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return strResult
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

        End Function
#End Region

#Region "Reject Instrument Cancellation."
        '*************************************************************************************************
        '   Function Name       :   FnRejectTransDet
        '   Function Type       :   <Function Return type>
        '   Input Parameters    :   
        '   Output Parameters   :   None
        '   Function/Sub Used   :   None
        '   Description         :   
        '   Added on 28 Sep 2009
        '*************************************************************************************************
        Private Function FnRejectTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strResult(2) As String
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Begin transaction for rejection.
                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.PageLevel)
                strTxnFlg = "Y"

                ' The pending record is rejected using the OprID from FnReturnOprID. The ledger
                ' rejection runs only after it returns "-1".
                strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl(FnReturnOprID()))
                If strResult(0) = "-1" Then
                    ' strInsGrp is the group ID the class holds at this point; this method does
                    ' not set it.
                    strResult = objDalTxn.Fn_CSH_sInstLdgr_RJT(strUniqueID, strOprBrID, strInsGrp, strBusnDt, AllowOverride)
                End If
                ' P004 is reported with a commit. Otherwise Err006 is reported and the transaction
                ' is rolled back.
                If strResult(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUniqueID)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                ' Only the message text changes in dsCsh, because the rejection does not touch the
                ' data set.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return strResult
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region


#End Region


    End Class
End Namespace
