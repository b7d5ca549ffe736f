' Responds to field changes on a cash instrument ledger form whose state lives in the dataset
' dsCsh, in the header row of CSH_tInstLdgrHdr and the single row of TBLCONTROL. When an operation
' ID, account ID, currency or CV type changes, FnOnEvntRaise validates the value through the data
' access objects, copies looked-up names and flags into those rows, and calls FnTaskGroup on
' follow-on controls. Results use one convention: "-1" is success, and "0" means a validation
' message has been appended to StrErrMsg. FnOnEvntRaise, FnGetDenomDet and FnOnCshOpngNew open a
' connection keyed by strUniqueID and close it in a Finally block. The cash opening and closure
' menus (HM6, HM7) go through FnOnCshOpngNew, which requires a login stored in TBLCONTROL before
' its ledger checks.
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTFormControls
Imports WELNONOFRW.FRW.Utility
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDenomination
Imports WELNONO.SAM.OM
Imports WELNONOFRW.FRW

Namespace OM
Partial Public Class OM_CSHInstLdgr_can

#Region "On Event Raise"
    ''' <summary>
    ''' Dispatches on CtlID and returns an array whose element 0 is "-1" or "0". The operator,
    ''' account and currency branches run only when their header column is non-empty, so clearing a
    ''' field skips all lookups and reports success.
    ''' </summary>
    Private Function FnOnEvntRaise(ByVal CtlID As String, ByVal EventName As String) As String()
        Dim dsDom As New DataSet
        Dim StrRetval() As String
        Dim StrLclRet() As String
        Dim dsopr As DataSet
        Dim ErrMsg As String


        Try
            ' ReDim with upper bound 2 gives three slots; later data layer calls replace StrRetval
            ' and StrLclRet wholesale, so their length then comes from the callee.
            ReDim StrRetval(2)
            ReDim StrLclRet(2)

            ' The Integer -1 converts implicitly to the string "-1", so an unmatched control or
            ' empty field returns success.
            StrRetval(0) = -1

            'OPERATOR
            If (CtlID = "TXTOprID") And (dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") <> "") Then
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' A "-1" result carries XML in element 1, which FnXMLToDS turns into a dataset
                ' holding PrdID, OprtnName and ShowApprop.
                StrRetval = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)

                If StrRetval(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(StrRetval(1), "")
                    ' With no tables the product, operation name, display name and appropriation
                    ' flag are all cleared; a table with no rows leaves the earlier values as they
                    ' are.
                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                            ' Only the HM4/HM5 menus and their _ABB variants fill DOprID; in
                            ' modify mode with strIsIDH "N" the entered account ID is also
                            ' blanked.
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                If strOperation = "M" And strIsIDH = "N" Then dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = ""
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
                    StrRetval(0) = "-1"
                Else
                    ' A failed lookup calls FnTaskGroup for TXTOprID with "Y", the same argument
                    ' the account branch passes on failure, and reports V002 against the OprID
                    ' column.
                    FnTaskGroup(dsCsh, "TXTOprID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTOprID", False)
                    StrRetval(0) = "0"
                    ErrMsg = objXMLMsg.FnGetMsg("V002", strLang, "OprID", "CSH_tInstLdgrHdr", Me.ScrXmlCaption)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", ErrMsg)
                End If

                ' Runs whether or not the lookup succeeded: the cash-exchange flag becomes "Y"
                ' only when the data layer returns exactly "Y", otherwise "N".
                If objDalTxn.Fn_SAM_sGetCshExBOID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID")) = "Y" Then
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_CshXChg") = "Y"
                Else : dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_CshXChg") = "N"
                End If
                FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID", False)

            ElseIf (CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") <> "") Then

                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' FnTaskGroup is called with "N" before validation; the failure paths below call
                ' it again with "Y".
                FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N", "TXTAcctID", False)

                ' The status check runs for every operation other than modify, and for modify only
                ' when strIsIDH is "N"; other modify cases go to the block further down.
                If strOperation <> "M" Or (strOperation = "M" And strIsIDH = "N") Then
                    StrRetval = objDalTxn.Fn_SAM_sValdAcctStat(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)

                    If StrRetval(0) = "-1" Then
                        'Fill Branch Name and Account Name
                        StrLclRet = objDalTxn.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                        ' The description lookup uses the fields strBrID, strPrdID and strAcctID
                        ' rather than the header row, and on success strAcctID is written back
                        ' over the header account ID together with the branch and account names.
                        If StrLclRet(0) = "-1" Then
                            dsDom = objTdll.FnXMLToDS(StrLclRet(1), "")
                            If dsDom.Tables.Count > 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = strAcctID
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DBrID") = dsDom.Tables(0).Rows(0).Item("BrName")
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = dsDom.Tables(0).Rows(0).Item("AccountName")
                            End If
                        End If
                        ' Only the HM4/HM5 menus and their _ABB variants fetch a customer ID into
                        ' TBLCONTROL.CusID, and only when that call returns "-1".
                        If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                            StrLclRet = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                            If StrLclRet(0) = "-1" Then
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("CusID") = StrLclRet(1)
                            End If
                        End If
                        ' Any result other than "-1" is used both as the message number and as the
                        ' resource key for its text, then the return code is normalised to "0".
                        StrRetval(0) = FnFetchAppropDet()
                        If (StrRetval(0) <> "-1") Then
                            FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTAcctID", False)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRetval(0), "VALIDATION", objTdll.FNReadResource(StrRetval(0), strLang, "MSG"))
                            StrRetval(0) = "0"
                        Else
                            FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N", "TXTAcctID", False)
                            ' The amount field that FnTaskGroup is called on depends on the menu:
                            ' for HM4 variants, only when strIsIDH is "N" and the entry-allowed
                            ' lookup returns "-1" with "Y"; the opening amount for HM6; the
                            ' closure amount for HM7; none for HM5.
                            If (strMnuId = "HM4" Or strMnuId = "HM4_ABB") And strIsIDH = "N" Then
                                StrLclRet = objDalTxn.Fn_CSH_sSelEntryAllowed(strUniqueID, stroprID, strMnuId)
                                If StrLclRet(0) = "-1" Then
                                    If StrLclRet(1) = "Y" Then FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHBusnsAct_TXTTxnAmount", False)
                                End If
                            ElseIf strMnuId = "HM6" Then
                                FnTaskGroup(dsCsh, "TTBCSHOpening_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHOpening_TXTTxnAmount", False)
                            ElseIf strMnuId = "HM7" Then
                                FnTaskGroup(dsCsh, "TTBCSHClosure_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHClosure_TXTTxnAmount", False)
                            End If
                        End If
                    Else
                        dsopr = New DataSet
                        FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTAcctID", False)
                        StrRetval(0) = "0"
                        ' On a failed status check element 1 holds XML with one row per error,
                        ' each carrying ERRORNO, CTRL and VALUE; each row becomes a message whose
                        ' text has VALUE appended after a space.
                        dsopr = objTdll.FnXMLToDS(StrRetval(1), "")
                        For inti = 0 To dsopr.Tables(0).Rows.Count - 1
                            ErrMsg = objXMLMsg.FnGetMsg(dsopr.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsopr.Tables(0).Rows(inti).Item("CTRL"), "CSH_tInstLdgrHdr", Me.ScrXmlCaption)
                            ErrMsg = ErrMsg + " " + dsopr.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsopr.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", ErrMsg)
                        Next
                    End If
                End If

                ' In modify mode this runs when the status check above was skipped (strIsIDH =
                ' "Y"), so the appropriation fetch and the amount field setup still happen. With
                ' strIsIDH = "N" the check above has done them.
                If strOperation = "M" And strIsIDH <> "N" Then
                    ' Same handling of the appropriation result and the amount field as in the
                    ' status-checked path above.
                    StrRetval(0) = FnFetchAppropDet()
                    If (StrRetval(0) <> "-1") Then
                        FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTAcctID", False)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRetval(0), "VALIDATION", objTdll.FNReadResource(StrRetval(0), strLang, "MSG"))
                        StrRetval(0) = "0"
                    Else
                        FnTaskGroup(dsCsh, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "N", "TXTAcctID", False)
                        If (strMnuId = "HM4" Or strMnuId = "HM4_ABB") And strIsIDH = "N" Then
                            StrLclRet = objDalTxn.Fn_CSH_sSelEntryAllowed(strUniqueID, stroprID, strMnuId)
                            If StrLclRet(0) = "-1" Then
                                If StrLclRet(1) = "Y" Then FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHBusnsAct_TXTTxnAmount", False)
                            End If
                        ElseIf strMnuId = "HM6" Then
                            FnTaskGroup(dsCsh, "TTBCSHOpening_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHOpening_TXTTxnAmount", False)
                        ElseIf strMnuId = "HM7" Then
                            FnTaskGroup(dsCsh, "TTBCSHClosure_TXTTxnAmount", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBCSHClosure_TXTTxnAmount", False)
                        End If
                    End If
                End If

            ElseIf CtlID = "CBOCyID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID") <> "" Then
                ' The currency change re-runs cash account selection for opening and closure with
                ' AllowOverride False. Its return value is not used, so StrRetval(0) stays "-1"
                ' and any failure reaches the caller only through StrErrMsg.
                If strMnuId = "HM6" Or strMnuId = "HM7" Then
                    FnOnCshOpngNew(False)
                End If
            ElseIf CtlID = "CBOCVType" Then
                ' HM5_ABB is not in this list, unlike the other menu checks in this method.
                If (strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB") And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CVType") <> "" Then
                    FnTaskGroup(dsCsh, "TTNInsGrpID", Nothing, Nothing, Nothing, Nothing, Nothing, "TTNInsGrpID", False)
                    StrRetval(0) = "-1"
                End If


            End If
            Return StrRetval
        Catch
            Throw
        Finally
            ' FuncCreateConnection is called again here and the connection is closed only when it
            ' returns True, so this also runs for branches that never opened one.
            If objTxn.FuncCreateConnection(strUniqueID, strConn) Then
                objTxn.FuncCloseConnection(strUniqueID)
            End If
        End Try
    End Function

#End Region

#Region "Fn GetDenomDet"
    ''' <summary>
    ''' Loads denomination XML for the instrument group into TBLCONTROL.CSHDenmDetl_DenomXml. Every
    ''' path returns "-1"; a missing group or failed load shows only as an empty DenomXml column.
    ''' </summary>
    Private Function FnGetDenomDet() As String
        Try
            Dim StrRetArr(2) As String
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If (strMnuId = "HM7") Then
                ' For closure the group is looked up by operating branch, cashier and business
                ' date; a "0" result leaves strInsGrp at its earlier value.
                StrRetArr(0) = objDalTxn.Fn_CSH_sSelCSHInsGrpID(strUniqueID, strOprBrID, strCshrID, strBusnDt, "TCSH")
                If (StrRetArr(0) <> "0") Then strInsGrp = StrRetArr(0)
            End If

            If strInsGrp <> "0" Then
                StrRetArr = objDenom.FnGetDenomXml(strUniqueID, "CSH", strInsGrp, strOprBrID, strBusnDt)
                If StrRetArr(0) = "-1" Then
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = StrRetArr(1)
                    ' FuncSetXMLString is given ColnEntVar, dsCsh and StrErrMsg after the XML
                    ' column is set; only element 0 is returned to the caller.
                    StrRetArr(1) = objXMLMsg.FuncSetXMLString((ColnEntVar), dsCsh, StrErrMsg)
                Else
                    StrRetArr(0) = "-1"
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = ""
                End If
            Else
                StrRetArr(0) = "-1"
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml") = ""
            End If
            Return StrRetArr(0)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "OnCashBusAndNew"
    ''' <summary>
    ''' For the business activity menus, checks the user's cash account for the operating branch,
    ''' currency and business date; other menus pass with "-1". This method opens and closes no
    ''' connection itself.
    ''' </summary>
    Private Function FnOnCashBusnActNew()
        Dim StrRetArr(2) As String
        Dim StrErrorNum(2) As String

        Try
            strConn = objBConfg.GetCnStr
            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                StrErrorNum(0) = objDalTxn.Fn_CSH_sChkCshAcctForBO(strUniqueID, strUserID, dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprBrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
            Else : StrErrorNum(0) = "-1"
            End If

            If StrErrorNum(0) = "-1" Then
                FnTaskGroup(dsCsh, "TXTOprID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTOprID", False)
                StrRetArr(0) = "-1"
            Else
                StrRetArr(0) = "0"
                ' The error number from the check is both the message number and the resource key
                ' of its text.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrorNum(0), "VALIDATION", objTdll.FNReadResource(StrErrorNum(0), strLang, "MSG"))
            End If
            Return StrRetArr(0)
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

#Region "FnOnCshOpngNew"
    ''' <summary>
    ''' For HM6 and HM7, authenticates the login in TBLCONTROL, runs the opening or closure checks,
    ''' then selects the cashier's cash account. AllowOverride True lets selection proceed after a
    ''' failed check, and the outcome is mirrored into the evOMSplValue entity column.
    ''' </summary>
    Private Function FnOnCshOpngNew(ByVal AllowOverride As Boolean)

        Dim StrErrorNum(2), StrRetArr(2) As String
        Dim ErrMsg As String
        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If (strMnuId = "HM6" Or strMnuId = "HM7") Then

                ' An empty login fails with V093 before any ledger check; the Finally block still
                ' closes the connection.
                If dsCsh.Tables("TBLCONTROL").Rows(0).Item("Login") = "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V093", "VALIDATION", objTdll.FNReadResource("V093", strLang, "MSG"))
                    Return "0"
                End If

                Dim objLogin As New OM_Login
                Dim RetLogin(2) As String
                Dim strArr_usr_pwd(2) As String

                ' Login is split on ";": "u;p" yields two parts and is tried; "u" alone yields one
                ' part and gets V093; with "a;b;c" only the first two parts are used.
                strArr_usr_pwd = Split(dsCsh.Tables("TBLCONTROL").Rows(0).Item("Login"), ";")

                If strArr_usr_pwd.Length > 1 Then
                    RetLogin = objLogin.fnLoginUser(strUniqueID, strArr_usr_pwd(0), strArr_usr_pwd(1))
                    StrRetArr(0) = RetLogin(0)
                    ' On login failure StrErrMsg is replaced, not appended, with the message from
                    ' the login call.
                    If StrRetArr(0) = "0" Then
                        StrErrMsg = RetLogin(1)
                        Return StrRetArr(0)
                    End If
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V093", "VALIDATION", objTdll.FNReadResource("V093", strLang, "MSG"))
                    Return "0"
                End If

            End If

            ' For HM6 the checks are chained: vault status, then cashier opening validation, then
            ' account opening, each run only when the previous returned "-1". ErrMsg holds the
            ' message category, "BRExceptions" only when the last check ran.
            If strMnuId = "HM7" Then
                StrErrorNum(0) = objDalTxn.Fn_CSH_sChkCshAcctCls(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                ErrMsg = "VALIDATION"
            ElseIf strMnuId = "HM6" Then
                StrErrorNum(0) = objDalTxn.Fn_CSH_sSelVaultStatus(strUniqueID, strOprBrID, strBusnDt)
                ErrMsg = "VALIDATION"

                If StrErrorNum(0) = "-1" Then
                    StrErrorNum(0) = objDalTxn.Fn_CSH_sValdnOnCSHOpen(strUniqueID, strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"))
                    If StrErrorNum(0) = "-1" Then
                        StrErrorNum(0) = objDalTxn.Fn_CSH_sChkCshAcctOpng(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)
                        ErrMsg = "BRExceptions"
                    End If
                End If
            Else
                StrErrorNum(0) = "-1"
            End If

            ' This reduces to "check passed or override allowed". For example, a failed HM6 vault
            ' check with AllowOverride False reports its error under "VALIDATION" and returns "0".
            If StrErrorNum(0) = "-1" Or (StrErrorNum(0) <> "-1" And AllowOverride = True) Then
                ' The returned XML has the product, operation name and appropriation flag in table
                ' 0 and the cashier's account ID in table 1, which goes to TBLCONTROL.CshrID.
                StrRetArr = objDalTxn.Fn_CSH_sSelCshAcctID(strUniqueID, strOprBrID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID"), strMnuId, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID"), strBusnDt)

                If StrRetArr(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(StrRetArr(1), "")
                    If (dsDum.Tables.Count <> 0) Then
                        If (dsDum.Tables(0).Rows.Count <> 0) Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        End If
                        If dsDum.Tables.Count > 1 Then
                            If dsDum.Tables(1).Rows.Count <> 0 Then
                                Me.dsCsh.Tables("TBLCONTROL").Rows(0).Item("CshrID") = dsDum.Tables(1).Rows(0).Item("AcctID")
                                If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") <> "" Then
                                    ' An already entered account is re-checked; any result other
                                    ' than "0" counts as valid and refreshes the appropriation
                                    ' details, whose return code is not used.
                                    If objBLCom.Fn_SAM_sSelChkACNo(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")) <> "0" Then
                                        FnFetchAppropDet()
                                        StrRetArr(0) = "-1"
                                    Else
                                        StrRetArr(0) = "0"
                                        ErrMsg = objXMLMsg.FnGetMsg("V002", strLang, "AcctID", "CSH_tInstLdgrHdr", Me.ScrXmlCaption)
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", ErrMsg)
                                    End If
                                End If
                            End If
                        Else
                            ' Without a second table the method reports V097 and returns at once,
                            ' so evOMSplValue is not updated on this path.
                            ErrMsg = objXMLMsg.FnGetMsg("V097", strLang, "", "", Me.ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V097", "VALIDATION", ErrMsg)
                            StrRetArr(0) = "0"
                            Return StrRetArr(0)
                        End If
                    End If
                End If
            Else
                StrRetArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrorNum(0), ErrMsg, objTdll.FNReadResource(StrErrorNum(0), strLang, "MSG"))
            End If
            ' Only "0" marks evOMSplValue as failed; every other code sets it to "-1".
            If StrRetArr(0) = "0" Then
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "0")
            Else
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "-1")
            End If
            Return StrRetArr(0)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

End Class
End Namespace
