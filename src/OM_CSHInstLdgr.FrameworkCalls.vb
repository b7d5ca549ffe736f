' Serves a cashier instrument-ledger screen: loading an entry for new or existing work, saving by
' operation code, deleting an entry with its denomination detail, and returning lookup lists.
' FnFetchFrmDB loads the incoming XML into dsCsh and the entity collection, then branches on
' strOperation and strMnuId; for cash opening (HM6) and closure (HM7) it calls FnOnCshOpngNew,
' which runs login and account checks and copies account data into dsCsh. Methods share class
' fields such as dsCsh, strOperation, strMnuId, strUniqueID and StrErrMsg, and each public entry
' point loads the incoming XML before reading them. Returned arrays use "-1" for success and "0"
' for failure, with element 1 carrying response XML or a message code. Each database step opens a
' connection keyed by strUniqueID and closes it when done.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW

Namespace OM
Partial Public Class OM_CSHInstLdgr

    ''' <summary>
    ''' When "Y", FnFetchFrmDB runs an extra business-activity and InsGrpID check for new entries,
    ''' always sets evOprtnTag to N and, for HM4/HM5, rewrites the amount field's task row.
    ''' </summary>
    Private strIsQUALAZA As String

    ''' <summary>
    ''' Returns "-1" or "0" as an untyped value and mirrors it into evOMSplValue, except on the
    ''' early exits. Menus other than HM6/HM7 skip the login and validation checks and go straight
    ''' to loading account data. It opens its own connection, so the caller must not rely on one
    ''' already being open.
    ''' </summary>
    Private Function FnOnCshOpngNew(ByVal AllowOverride As Boolean)
        Try
            Dim strTemp(2) As String
            Dim strValdnRtn(2) As String
            Dim strBRExcepType As String
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            Dim strMsg As String

            ' The Login field must hold two parts separated by ";", which are passed to
            ' fnLoginUser. An empty field or a value without ";" (Split gives one element) fails
            ' with V093.
            If strMnuId = "HM6" Or strMnuId = "HM7" Then
                If dsCsh.Tables("TBLCONTROL").Rows(0).Item("Login") = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V093", "VALIDATION", objTdll.FNReadResource("V093", strLang, "MSG"), "")
                    FnOnCshOpngNew = "0"
                    Exit Function
                Else
                    Dim obj As New SAM.OM.OM_Login()
                    Dim LoginRow(2), LoginCol(2) As String
                    LoginCol = Split(dsCsh.Tables("TBLCONTROL").Rows(0).Item("Login"), ";")
                    If LoginCol.Length > 1 Then
                        LoginRow = obj.fnLoginUser(strUniqueID, LoginCol(0), LoginCol(1))
                        strTemp(0) = LoginRow(0)
                        ' A login result of "0" replaces StrErrMsg with the login message instead
                        ' of appending to it.
                        If strTemp(0) = "0" Then
                            StrErrMsg = LoginRow(1)
                            FnOnCshOpngNew = strTemp(0)
                            Exit Function
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V093", "VALIDATION", objTdll.FNReadResource("V093", strLang, "MSG"), "")
                        FnOnCshOpngNew = "0"
                        Exit Function
                    End If
                End If
            End If

            If strMnuId = "HM7" Then
                'Customised for QUALAZA
                strValdnRtn(0) = objDalTxn.Fn_CSH_sChkCshAcctCls(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                strBRExcepType = "VALIDATION"
            Else
                If strMnuId = "HM6" Then
                    ' HM6 chains three checks, each running only if the one before returned "-1".
                    ' Only the last, the account-opening check, is typed BRExceptions, so it is
                    ' the only HM6 failure that AllowOverride can pass.
                    strValdnRtn(0) = objDalTxn.Fn_CSH_sSelVaultStatus(strUniqueID, strOprBrID, strBusnDt)
                    strBRExcepType = "VALIDATION"
                    If strValdnRtn(0) = "-1" Then
                        strValdnRtn(0) = objDalTxn.Fn_CSH_sValdnOnCSHOpen(strUniqueID, strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"))
                        If strValdnRtn(0) = "-1" Then
                            strValdnRtn(0) = objDalTxn.Fn_CSH_sChkCshAcctOpng(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                            strBRExcepType = "BRExceptions"
                        End If
                    End If
                Else
                    strValdnRtn(0) = "-1"
                End If
            End If

            ' A result of -1 means the checks passed. Any other code lets the flow go on only when
            ' AllowOverride is set and the failure was recorded as BRExceptions.
            If strValdnRtn(0) = "-1" Or (strValdnRtn(0) <> "-1" And AllowOverride = True And strBRExcepType = "BRExceptions") Then
                ' On success, element 1 holds XML whose first table supplies PrdID, OprtnName and
                ' ShowApprop, and whose second table supplies AcctID.
                strTemp = objDalTxn.Fn_CSH_sSelCshAcctID(strUniqueID, strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strMnuId, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                ' A result other than "-1" skips the copying below. It is then returned as it is,
                ' and only an exact "0" sets evOMSplValue to "0".
                If strTemp(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strTemp(1), "")
                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        End If
                        ' When the result has only one table, V097 is reported and the method
                        ' returns "0" at once, without updating evOMSplValue.
                        If dsDum.Tables.Count > 1 Then
                            If dsDum.Tables(1).Rows.Count <> 0 Then
                                ' The account ID from the second table goes into TBLCONTROL's
                                ' CshrID column. The header AcctID is checked only when it is not
                                ' blank, and a check result of "0" means the account failed and
                                ' gives V002.
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("CshrID") = dsDum.Tables(1).Rows(0).Item("AcctID")
                                If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") <> "" Then
                                    If objBLCom.Fn_SAM_sSelChkACNo(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")) <> "0" Then
                                        FnFetchAppropDet()
                                        strTemp(0) = "-1"
                                    Else
                                        strTemp(0) = "0"
                                        strMsg = objXMLMsg.FnGetMsg("V002", strLang, "AcctID", "CSH_tInstLdgrHdr", ScrXmlCaption)
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsg, "")
                                    End If
                                End If
                            End If
                        Else
                            strMsg = objXMLMsg.FnGetMsg("V097", strLang, "", "", ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V097", "VALIDATION", strMsg, "")
                            strTemp(0) = "0"
                            FnOnCshOpngNew = strTemp(0)
                            Exit Function
                        End If
                    End If

                End If
            Else
                strTemp(0) = "0"
                ' The failing validation code is used both as the message ID and as the resource
                ' key, tagged VALIDATION or BRExceptions according to the check that produced it.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strValdnRtn(0), strBRExcepType, objTdll.FNReadResource(strValdnRtn(0), strLang, "MSG"), "")
            End If

            If strTemp(0) = "0" Then
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "0")
            Else
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "-1")
            End If
            FnOnCshOpngNew = strTemp(0)
        Catch
            Throw
        Finally
            ' Runs on every exit, including the early Exit Function paths, so the connection
            ' opened above is always closed.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' This function builds XML data for VaultDenomDetl Grid.
    ''' </summary>
    ''' <returns>Returns XML data for VaultDenomDetl Grid</returns>
    ''' <remarks>RecdCnt and RecdAmt are shifted to IssdCnt and IssdAmt in case of Cash Opening.
    ''' IssdCnt and IssdAmt are shifted to RecdCnt and RecdAmt in case of Cash Closure.
    ''' </remarks>
    Private Function FnBuildVaultDenomDetl() As String
        Try
            Dim ds As DataSet
            ds = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), "")
            ' No denominations (nothing to move) give no table and come back as they are. For HM6,
            ' a row with RecdCnt 5 and RecdAmt 500 becomes IssdCnt 5 and IssdAmt 500, with both
            ' received values set to 0. HM7 does the reverse. Rows whose source count is 0 are left
            ' unchanged, and so is every row under other menus.
            If ds.Tables.Count <> 0 AndAlso ds.Tables(0).Rows.Count <> 0 Then
                For inti = 0 To ds.Tables(0).Rows.Count - 1
                    With ds.Tables(0).Rows(inti)
                        If .Item("RecdCnt") <> 0 And strMnuId = "HM6" Then
                            .Item("IssdCnt") = .Item("RecdCnt")
                            .Item("IssdAmt") = .Item("RecdAmt")
                            .Item("RecdCnt") = "0"
                            .Item("RecdAmt") = "0"
                        ElseIf .Item("IssdCnt") <> 0 And strMnuId = "HM7" Then
                            .Item("RecdCnt") = .Item("IssdCnt")
                            .Item("RecdAmt") = .Item("IssdAmt")
                            .Item("IssdCnt") = "0"
                            .Item("IssdAmt") = "0"
                        End If
                    End With
                Next
            End If
            ' The grid XML is returned even when no row changed, so callers always get a
            ' serialized copy of the denomination data.
            FnBuildVaultDenomDetl = objTdll.FnDSToXML(ds)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one TBLOMTASK row telling the screen how to treat a control. Without IsNewDataRow it
    ''' overwrites the last existing row (index Rows.Count - 1), so the table must already hold a
    ''' row. No return value is assigned.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim Row As DataRow
            If IsNewDataRow = True Then
                intCount = intCount + 1
                ' Here intCount equals Rows.Count, so this test always holds and a row is added;
                ' with 3 rows, intCount becomes 3 and indexes the new fourth row.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intCount Then
                    Row = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(Row)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intCount).Item("CTLID") = CtlID
            ' An omitted Char flag stays Nothing and is written as "", so any flag not passed
            ' clears whatever an overwritten row held.
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("CLEARCTL") = ""
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intCount).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(intCount).Item("FOCUSTOCTRL") = ""

        Catch
            Throw 'Re-throw the error to the component
        End Try
    End Function
#Region "Fetch FROM DB"

    ''' <summary>
    ''' Returns a three-element array: element 0 is "-1" or "0", and element 1 is the response XML
    ''' built from dsCsh with the collected messages.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strTemp(2) As String
            ' Each call starts from a fresh DataSet, discarding any dsCsh left by an earlier call.
            dsCsh = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)
            If strIsQUALAZA = "Y" And strOperation = "N" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Switching a new QUALAZA entry to "M" sends the Select below to the FnSelect path
                ' rather than the new-mode defaults.
                strOperation = "M"
                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID") = strUserID
                strTemp(0) = FnOnCashBusnActNew()
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                If strTemp(0) = "-1" Then
                    ' The InsGrpID check replaces the whole array, so on failure element 1 holds
                    ' the message code used at the Else branch.
                    strTemp = objDalTxn.Fn_CSH_svaldnInsGrpID(strUniqueID, strOprBrID, strBusnDt, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID"))
                End If
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                strTemp(0) = "-1"
            End If
            If strTemp(0) <> "0" Then
                ' OprTag is recorded for the HM4/HM5 menus and their _ABB variants.
                If (strMnuId = "HM4" Or strMnuId = "HM5") Or (strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB") Then dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprTag") = strOperation
                Select Case strOperation
                    Case "N" 'In New Mode if the insGrpID/insID are valid then allow the user to press okay and save.
                        ' New mode fills the header with the session's business date, branch and
                        ' currency, and sets InsGrpID to "1".
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID") = "1"
                        ' HM5_ABB is not listed here, so it gets no FnOnCashBusnActNew check in
                        ' new mode.
                        If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Then 'Check on Cash Receipt, Cash Payment
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID") = strUserID
                            objTxn.FuncCreateConnection(strUniqueID, strConn)
                            ' The inner Finally closes the connection even when FnOnCashBusnActNew
                            ' throws.
                            Try
                                strTemp(0) = FnOnCashBusnActNew()
                            Finally
                                objTxn.FuncCloseConnection(strUniqueID)
                            End Try
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                        End If
                        If strMnuId = "HM6" Or strMnuId = "HM7" Then 'Check on Cash Opening, Cash CLosure
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds|HideIDHCHK")
                            ' Appends a new task row that hides the row of LCHKChkForQUALAZA.
                            FnTaskGroup(dsCsh, "LCHKChkForQUALAZA", "n", "n", "n", "y", "n", , True)
                            ' The override flag is passed through, so only a BRExceptions failure
                            ' in the HM6 opening check can still return success.
                            strTemp(0) = FnOnCshOpngNew(AllowOverride)
                            If strMnuId = "HM6" Then
                                FnTaskGroup(dsCsh, "TTBCSHOpening_TXTTxnAmount", , , , , , "TTBCSHOpening_TXTTxnAmount", True)
                            ElseIf strMnuId = "HM7" Then
                                FnTaskGroup(dsCsh, "TTBCSHClosure_TXTTxnAmount", , , , , , "TTBCSHClosure_TXTTxnAmount", True)
                            End If
                        End If
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                    Case "V", "U", "M", "H", "G"
                        strTemp = FnSelect(strXml)
                        If strTemp(0) = "-1" Then 'no validaitons to select of entry
                            ' After a successful select, the denomination detail is loaded so it
                            ' can be modified.
                            strTemp(0) = FnGetDenomDet() 'and get denomerations to modify
                            ' For "G", the result is forced to "-1" whatever FnGetDenomDet
                            ' returned.
                            If strOperation = "G" Then 'do not show approapriations for deleting entry
                                strTemp(0) = "-1"
                            End If
                        End If
                End Select
            Else
                strTemp(0) = "0"
                ' On this branch, strTemp(1) must hold a message code, which serves as both
                ' message ID and resource key.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strTemp(1), "Validation", objTdll.FNReadResource(strTemp(1), strLang, "MSG"), "")
            End If

            If strIsQUALAZA = "Y" Then
                ' In QUALAZA mode evOprtnTag is always reset to N, whatever the operation was.
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                ' Positional arguments give ENABLE N, VISIBLE Y, READONLY N and ROWHIDE N.
                ' IsNewDataRow is False, so this overwrites the last TBLOMTASK row instead of
                ' adding one.
                If strMnuId = "HM4" Or strMnuId = "HM5" Then FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", "N", "Y", "N", "N")
            End If

            ' Element 1 becomes the response XML, replacing any message code it held.
            strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            FnFetchFrmDB = strTemp
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "SetToDB"

    ''' <summary>
    ''' Confirm-type operations go to FnConfirm and draft operations go to FnInsertDraft. Any other
    ''' operation returns the three-element array with every element still Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strTemp(2) As String
            ' The header field list is set before either path runs.
            StrHdrFlds = "BrID,PrdID,AcctID"
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)
            Select Case strOperation
                Case "NC", "MC", "GC", "VA", "A", "R"
                    strTemp = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    ' dsCsh is captured as XML into strScrChangXML before the draft insert.
                    strScrChangXML = objTdll.FnDSToXML(dsCsh)
                    strTemp = FnInsertDraft(strXml)
            End Select
            FnSetToDB = strTemp
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function called during Deleting records of an entry"

    ''' <summary>
    ''' Deletes the ledger entry and then its denomination detail inside one ReadCommitted
    ''' transaction. It commits only if both return "-1" and otherwise rolls back, so neither delete
    ''' is kept alone.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Try
            Dim strTemp(2), strTempRtrn(2) As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' The flag tells the Catch block that a transaction is open and must be rolled back
            ' before rethrowing.
            strTxnFlg = "Y"

            strTemp = InstLdgr.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, strInsGrp, "CSH", "Y")
            If strTemp(0) = "-1" Then
                strTemp = objDalTxn.Fn_CSH_sDenomDetail_DEL(strUniqueID, strInsGrp, strBusnDt, strOprBrID)
                ' A "0" from the denomination delete keeps strTemp(0) at "0", so the rollback
                ' branch runs with message P031.
                If strTemp(0) = "0" Then
                    strMsgID = "P031"
                End If
            Else
                ' A failed ledger delete supplies its own message code in element 1.
                strMsgID = strTemp(1)
            End If


            If strTemp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strTempRtrn(0) = "-1"
                ' On commit, message P002 is appended.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTempRtrn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
            End If

            strTempRtrn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            FnDeleteFrmDB = strTempRtrn
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            ' The connection is closed whether the method commits, rolls back or throws.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String

        Try
            dsCsh = New DataSet
            Dim sparamName1, sparamValue1 As New Collection

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            With objBnkSysGen
                strUserID = .FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuId = .FnRtnEntColValue(ColnEntVar, "evMnuId")
                strDateTime = .FnRtnEntColValue(ColnEntVar, "evDateTime")
            End With
            ' The connection key is built by concatenation; user "U1", menu "HM6" and time "T"
            ' give "U1HM6T".
            strUniqueID = strUserID & strMnuId & strDateTime
            ' sparamName1 collects entity values and sparamValue1 collects the matching parameter
            ' names, in the same order. Any purpose other than BSOPR or CSHID passes both
            ' collections empty.
            If strPurpose = "BSOPR" Then
                With sparamName1
                    .Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    .Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                End With
                With sparamValue1
                    .Add("@p_MnuID")
                    .Add("@p_BrID")
                End With
            ElseIf strPurpose = "CSHID" Then
                sparamName1.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                sparamValue1.Add("@p_OprBrID")
            End If

            objBnkSys.FuncInitComp()
            ' dsCsh is replaced by the list result, which is then returned as XML.
            dsCsh = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, sparamName1, sparamValue1)
            FnRtnListItem = objTdll.FnDSToXML(dsCsh)
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
