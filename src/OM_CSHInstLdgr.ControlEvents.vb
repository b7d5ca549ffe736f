' Handles the cash instrument ledger screen's setup and field changes, keeping the first row of
' the dsCsh tables CSH_tInstLdgrHdr and TBLCONTROL in step with lookups made through objDalTxn.
' FnInitCashOpen fills the operation and vault account at start, FnOnEvntRaise reacts to changes
' in the operation, account, currency and CV type fields, FnGetDenomDet loads the denomination
' XML, and FnOnCashBusnActNew checks the cashier account before operation entry. Every routine
' reports "-1" for success and "0" for failure, and adds validation text to the shared StrErrMsg.
' Database calls share the connection keyed by strUniqueID, and code that opens it closes it in a
' Finally block.
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDenomination
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml
Namespace OM
    Partial Public Class OM_CSHInstLdgr
#Region "OM_CSHInstLdgr Functions"
        ''' <summary>
        ''' Returns "-1" when both lookups succeed and "0" when either fails. It assumes dsCsh
        ''' already holds a first row in CSH_tInstLdgrHdr and TBLCONTROL.
        ''' </summary>
        Private Function FnInitCashOpen() As String
            Try
                strConn = objBConfg.GetCnStr                                 'Retreiving Connection String
                ' The connection is opened here and closed in Finally, so it is released even when
                ' a lookup throws.
                objTxn.FuncCreateConnection(strUniqueID, strConn)                           'Creating Connection 

                dsDum = New DataSet
                strResult = objDalTxn.Fn_SAM_sSelOperation(strUniqueID, strMnuId, strOprBrID)
                ' "-1" marks a successful DAL call, and element 1 then holds the result XML. An
                ' empty result leaves OprID and OprtnName unchanged but still counts as success.
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dsDum.Tables(0).Rows(0).Item("OprtnID")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                        End If
                    End If
                    strResult(0) = "-1"
                Else
                    strResult(0) = "0"
                    ' Only a failed operation lookup adds a message (V039). A failed vault lookup
                    ' below returns "0" silently.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V039", "VALIDATION", objTdll.FNReadResource("V039", strLang, "MSG"), "")
                End If

                ' The vault account lookup runs only after the operation lookup succeeds, so
                ' AcctID is filled only when OprID could be.
                If strResult(0) = "-1" Then
                    dsDum = New DataSet
                    strResult = objDalTxn.Fn_CSH_tSelVaultACID(strUniqueID, "VLT")
                    If strResult(0) = "-1" Then
                        dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = dsDum.Tables(0).Rows(0).Item("AcctID")
                            End If
                        End If
                        strResult(0) = "-1"
                    Else
                        strResult(0) = "0"
                    End If
                End If

                Return strResult(0)
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

#Region "Control Events"

        ''' <summary>
        ''' Returns a three-element array whose element 0 is "-1" (success) or "0" (validation
        ''' failure). Any control ID not handled here, or a handled field left empty, returns "-1"
        ''' with nothing changed.
        ''' </summary>
        Private Function FnOnEvntRaise(ByVal CtlID As String, ByVal EventName As String) As String()
            Try
                Dim StrRetVal() As String = New String(2) {}
                Dim dsLcl As New DataSet
                Dim FinEntErr As String
                Dim stMsg As String
                StrRetVal(0) = "-1"
                ' And, not AndAlso, evaluates both sides. The header row is read on every call,
                ' even when CtlID names another control.
                If CtlID = "TXTOprID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") <> "" Then
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    StrRetVal = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                    If StrRetVal(0) = "-1" Then
                        dsDum = objTdll.FnXMLToDS(StrRetVal(1), "")
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    If strOperation = "M" And strIsIDH = "N" Then
                                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = ""
                                    End If
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                End If
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                            End If
                        Else
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = ""
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = ""
                            End If
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If
                        StrRetVal(0) = "-1"
                    Else
                        ' When the lookup fails, FnTaskGroup is called for TXTOprID with flag
                        ' "Y"c, and V002 is added with the OprID caption from ScrXmlCaption.
                        Call FnTaskGroup(dsCsh, "TXTOprID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTOprID", False)
                        StrRetVal(0) = "0"
                        stMsg = objXMLMsg.FnGetMsg("V002", strLang, "OprID", "CSH_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", stMsg, "")

                    End If

                    ' This runs whether or not the product lookup succeeded. Any answer other than
                    ' "Y" stores "N".
                    If objDalTxn.Fn_SAM_sGetCshExBOID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID")) = "Y" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_CshXChg") = "Y"
                    Else
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_CshXChg") = "N"
                    End If
                    Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID", False)
                ElseIf CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") <> "" Then
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N"c, "TXTAcctID", False)

                    ' The status check is skipped only for a modify whose IDH flag is not "N".
                    ' That case is handled after this block.
                    If strOperation <> "M" Or (strOperation = "M" And strIsIDH = "N") Then
                        StrRetVal = objDalTxn.Fn_SAM_sValdAcctStat(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)

                        If StrRetVal(0) = "-1" Then

                            StrLclRet = objDalTxn.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                            If StrLclRet(0) = "-1" Then
                                dsLcl = objTdll.FnXMLToDS(StrLclRet(1), "")
                                If dsLcl.Tables.Count > 0 Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = strAcctID
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DBrID") = dsLcl.Tables(0).Rows(0).Item("BrName")
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = dsLcl.Tables(0).Rows(0).Item("AccountName")
                                End If
                            End If

                            ' The customer ID is fetched only for the HM4/HM5 menus and their _ABB
                            ' variants, and is stored only when the lookup succeeds.
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                StrLclRet = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                                If StrLclRet(0) = "-1" Then
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CusID") = StrLclRet(1)
                                End If
                            End If

                            ' FnFetchAppropDet returns "-1" on success. Any other value is a
                            ' message code, and it is used directly as the resource key for the
                            ' appended text.
                            StrRetVal(0) = FnFetchAppropDet()
                            If StrRetVal(0) <> "-1" Then
                                Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTAcctID", False)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRetVal(0), "VALIDATION", objTdll.FNReadResource(StrRetVal(0), strLang, "MSG"), "")
                                StrRetVal(0) = "0"
                            Else
                                Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N"c, "TXTAcctID", False)
                                ' After approval details pass, the amount field called is chosen
                                ' by menu. HM4 needs the entry-allowed answer to be "Y", while HM6
                                ' and HM7 call theirs without a check.
                                If (strMnuId = "HM4" Or strMnuId = "HM4_ABB") And strIsIDH = "N" Then

                                    StrLclRet = objDalTxn.Fn_CSH_sSelEntryAllowed(strUniqueID, stroprID, strMnuId)
                                    If StrLclRet(0) = "-1" Then
                                        If StrLclRet(1) = "Y" Then
                                            Call FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHBusnsAct_TXTTxnAmount", False)
                                        End If
                                    End If

                                ElseIf strMnuId = "HM6" Then
                                    Call FnTaskGroup(dsCsh, "TTBCSHOpening_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHOpening_TXTTxnAmount", False)
                                ElseIf strMnuId = "HM7" Then
                                    Call FnTaskGroup(dsCsh, "TTBCSHClosure_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHClosure_TXTTxnAmount", False)
                                End If

                            End If
                        Else
                            ' This local dsDum hides the class field of the same name, so parsing
                            ' the error list leaves the shared field alone.
                            Dim dsDum As New DataSet
                            Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTAcctID", False)
                            StrRetVal(0) = "0"
                            dsDum = objTdll.FnXMLToDS(StrRetVal(1), "")
                            ' Each error row adds one message. For example, a row with ERRORNO E1,
                            ' CTRL AcctID and VALUE Closed gives the resource text for E1, then a
                            ' space, then Closed.
                            For inti = 0 To dsDum.Tables(0).Rows.Count - 1
                                FinEntErr = objXMLMsg.FnGetMsg(dsDum.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsDum.Tables(0).Rows(inti).Item("CTRL"), "CSH_tInstLdgrHdr", ScrXmlCaption)
                                FinEntErr = FinEntErr + " " + dsDum.Tables(0).Rows(inti).Item("VALUE")
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsDum.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", FinEntErr, "")
                            Next inti
                        End If
                    End If

                    ' This runs on a modify whose IDH flag is not "N"; with "N" the approval check
                    ' above has already run.
                    If strOperation = "M" And strIsIDH <> "N" Then
                        StrRetVal(0) = FnFetchAppropDet()
                        If StrRetVal(0) <> "-1" Then
                            Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTAcctID", False)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRetVal(0), "VALIDATION", objTdll.FNReadResource(StrRetVal(0), strLang, "MSG"), "")
                            StrRetVal(0) = "0"
                        Else
                            Call FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N"c, "TXTAcctID", False)
                            If (strMnuId = "HM4" Or strMnuId = "HM4_ABB") And strIsIDH = "N" Then

                                StrLclRet = objDalTxn.Fn_CSH_sSelEntryAllowed(strUniqueID, stroprID, strMnuId)
                                If StrLclRet(0) = "-1" Then
                                    If StrLclRet(1) = "Y" Then
                                        Call FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHBusnsAct_TXTTxnAmount", False)
                                    End If
                                End If

                            ElseIf strMnuId = "HM6" Then
                                Call FnTaskGroup(dsCsh, "TTBCSHOpening_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHOpening_TXTTxnAmount", False)
                            ElseIf strMnuId = "HM7" Then
                                Call FnTaskGroup(dsCsh, "TTBCSHClosure_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHClosure_TXTTxnAmount", False)
                            End If
                        End If
                    End If

                ElseIf CtlID = "CBOCyID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID") <> "" Then
                    ' A currency change has an effect only on the HM6 and HM7 menus. Elsewhere it
                    ' returns "-1" with nothing changed.
                    If strMnuId = "HM6" Or strMnuId = "HM7" Then
                        Call FnOnCshOpngNew(False)
                    End If

                ElseIf CtlID = "CBOCVType" Then
                    ' HM5_ABB is not in this list, so a CV type change on that menu does nothing.
                    If (strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB") And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CVType") <> "" Then
                        Call FnTaskGroup(dsCsh, "TTNInsGrpID", Nothing, Nothing, Nothing, Nothing, Nothing, "TTNInsGrpID", False)
                        StrRetVal(0) = "-1"

                    End If
                End If

                Return StrRetVal
            Catch
                Throw
            Finally
                If objTxn.FuncCreateConnection(strUniqueID, strConn) Then
                    objTxn.FuncCloseConnection(strUniqueID)
                End If
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Every path that does not throw returns "-1". A failed denomination fetch is not reported
        ''' and only clears CSHDenmDetl_DenomXml.
        ''' </summary>
        Private Function FnGetDenomDet() As String
            Try
                Dim Ret_Xml(2) As String
                strConn = objBConfg.GetCnStr

                Call objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' On HM7 the instrument group comes from the cashier's record for the business
                ' date. A result of "0" keeps the current strInsGrp.
                If strMnuId = "HM7" Then
                    Ret_Xml(0) = objDalTxn.Fn_CSH_sSelCSHInsGrpID(strUniqueID, strOprBrID, strCshrID, strBusnDt, "TCSH")
                    If Ret_Xml(0) <> "0" Then
                        strInsGrp = Ret_Xml(0)
                    End If
                End If
                'Get the Denomination XML
                If strInsGrp <> "0" Then
                    Ret_Xml = objDenom.FnGetDenomXml(strUniqueID, "CSH", strInsGrp, strOprBrID, strBusnDt)
                    If Ret_Xml(0) = "-1" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = Ret_Xml(1)
                        ' The screen's XML is rebuilt from dsCsh after the denomination XML is
                        ' stored, so it includes the new value.
                        Ret_Xml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                    Else
                        Ret_Xml(0) = "-1"
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = ""
                    End If
                Else
                    Ret_Xml(0) = "-1"
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = ""
                End If

                Return Ret_Xml(0)
            Catch
                Throw
            Finally
                Call objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Returns "-1" when the cashier account check passes or is not needed, and "0" otherwise.
        ''' The failing code is also the resource key for the message.
        ''' </summary>
        Private Function FnOnCashBusnActNew()
            Try
                Dim strResult(2) As String
                Dim strErr(2) As String
                strConn = objBConfg.GetCnStr
                ' The check applies only to the HM4/HM5 menus and their _ABB variants. It uses the
                ' user, operating branch, currency and business date, and other menus skip
                ' straight to success.
                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    strErr(0) = objDalTxn.Fn_CSH_sChkCshAcctForBO(strUniqueID, strUserID, dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprBrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                Else
                    strErr(0) = "-1"
                End If

                If strErr(0) = "-1" Then
                    ' Only a passing check reaches the operation ID field through FnTaskGroup.
                    Call FnTaskGroup(dsCsh, "TXTOprID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTOprID", False)
                    strResult(0) = "-1"
                Else
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErr(0), "VALIDATION", objTdll.FNReadResource(strErr(0), strLang, "MSG"), "")
                End If

                Return strResult(0)
            Catch
                Throw
            Finally

            End Try
        End Function

#End Region

    End Class
End Namespace
