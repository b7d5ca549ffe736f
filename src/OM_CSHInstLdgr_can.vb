' Loads overdue and pending amounts for the account in the CSH_tInstLdgrHdr row of dsCsh. It keeps
' them as XML in the PendingApp and ActualApp columns of the TBLCONTROL row, which carry state
' between calls. FnFetchAppropDet drives everything: it looks amounts up through ObjApprptn only
' when that account is not yet in ActualApp, stores them, and frames settlement charges. For
' CLOSURE it builds business-object rows through FnBOforXsIntRev, whose table schema comes from
' FnInitBODS, and merges them into BOXML; for RECEIPTS it may overwrite the amounts with penalty
' figures via Fn_DEP_sCalcPenalty. strUserID, strMnuId, strDateTime, stroprID, strBusnDt and dsCsh
' must be set first, because the unique ID and every lookup come from them.
Imports System
Imports System.Globalization
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW
Imports WELNONO.CASHIERS.DAL
Imports WELNONO.CASHIERS.BL

Namespace OM
Partial Public Class OM_CSHInstLdgr_can
    Dim colPmName As Collection
    Dim intResult As Integer
    Dim strIsIDH As String
    Dim strApprove As String
    Dim strReject As String
    ''' <summary>
    ''' Holds the TBLCONTROL PendingApp value. When that column is empty, FnFetchAppropDet
    ''' substitutes a skeleton holding one ApprRec with all-empty attributes.
    ''' </summary>
    Dim strPendingApp As String
    ''' <summary>
    ''' Appropriation XML for the accounts handled so far, mirrored to TBLCONTROL ActualApp.
    ''' FnFetchAppropDet adds to it only when the header's account, product and branch have no
    ''' record in it yet.
    ''' </summary>
    Dim strActualApp As String
    Private dsGLHd As DataSet
    Private dsDum As DataSet
    Private dsDum1 As DataSet
    ''' <summary>
    ''' Shared working dataset. Row 0 of CSH_tInstLdgrHdr supplies the account, product, branch and
    ''' operation keys. Row 0 of TBLCONTROL carries PendingApp, ActualApp, BOXML, HdrCnt and
    ''' GetGridRowsCnt across calls.
    ''' </summary>
    Private dsCsh As DataSet
    Private dsApproval As DataSet
    Private dsHdrUnqDet As DataSet
    Private dsResult As DataSet
    Private dsHdrDet As DataSet
    Private ColnEntVar() As Collection
    Private strOperation As String
    Private colParam As Collection
    Private strMnuId As String
    Private strPKID As String
    Private strScrMnVal As String
    Private strScrKeyVal As String
    Private strOprBrID As String
    Private strScrChangXML As String
    Private strMode As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    Private strBusnDt As String
    Private strVchEntry As String
    Private inti As Integer
    Private intl As Integer
    Private intj As Integer
    Private intk As Integer
    Private strCyID As String
    Private strVchNo As String
    Private strVchType As String
    Private strTxnID As String
    Private strFASTxnID As String
    Private strFASID() As String
    ''' <summary>
    ''' Business-object XML accumulated across closures. It is kept as one NewDataSet element whose
    ''' inner content grows with each FnBOforXsIntRev result.
    ''' </summary>
    Private strBsnsXML As String
    Private strGLHeadXML As String
    Private stroprID As String
    Private strPrdID As String
    Private strAcctNo As String
    Private strInsGrp As String
    Private strsetlmntID As String
    Private strHdrPK As String
    Private strJVNo As String
    Private XMLSchema As String
    Private _ScrXmlCaption As String
    Private StrErrMsg As String
    Private strResult() As String
    Private strUserID As String
    Private strMsgs As String
    Private strLogDt As String
    ''' <summary>
    ''' Built from the user ID, menu ID and date-time joined together. It is then passed as the
    ''' first argument of every lookup and helper that FnFetchAppropDet calls.
    ''' </summary>
    Private strUniqueID As String
    Private strConn As String
    Private strLinkID As String
    Private strScrID As String
    Private strMsgID As String
    Private strLang As String
    Private strTxnFlg As String
    ''' <summary>
    ''' Together with strBrID and strPrdID, this keys the penalty lookup. Fn_DEP_sCalcPenalty
    ''' applies the result only when it also matches the header row, so these fields must name the
    ''' same account as CSH_tInstLdgrHdr for a penalty to take effect.
    ''' </summary>
    Private strAcctID As String
    Private strBrID As String
    Private strSendToEdit As String
    Private strAppTag As String
    Private strDelXml As String
    Private StrHdrFlds As String
    Private strIsHis As String
    Private strOprtnXML() As String 'Charge/Denomination/Othrinfo XML
    Private dblTxnAmount As Double
    Private blnStatus As Boolean
    ''' <summary>
    ''' Compared upper-cased, so CLOSURE and RECEIPTS in any letter case take their own paths; every
    ''' other type skips both.
    ''' </summary>
    Private strOprtnType As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private strCshrID As String
    Private strBrXML As String
    Private strDateTime As String
    ''' <summary>
    ''' Copy of TBLCONTROL HdrCnt taken before a closure. Once a business-object result is merged,
    ''' the row gets this value minus one.
    ''' </summary>
    Private IntHdrCnt As Integer

    Private strIDHFetch As String

    Private strIsDenmReq As String

    ''' <summary>
    ''' Returns "-1" when appropriation is stored or was already present. When the lookup returns a
    ''' single-column table, it returns that table's first cell. When the lookup yields no table or
    ''' no rows, that path reaches End Function without a Return, so the result is Nothing.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim dsAppropriation As New DataSet
            Dim dsIntrptnAmtDet As New DataSet
            Dim StrAppRtn(2) As String
            Dim EXmlResult As String
            Dim intCnt As Integer
            ' Rebuilt on each call so every lookup below uses the current user, menu and
            ' date-time.
            strUniqueID = strUserID + strMnuId + strDateTime
            strOprtnType = objDalTxn.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' Only an empty PendingApp is replaced; a non-empty value is kept as read.
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            End If
            ' A non-empty ActualApp may already hold this account, so it is searched before any
            ' new lookup is made.
            If strActualApp <> "" Then
                dsIntrptnAmtDet = objTdll.FnXMLToDS(strActualApp, "")
                Dim dvAppTemp As New DataView(dsIntrptnAmtDet.Tables(0))
                ' Filters the table's DefaultView, which is what the Count below reads; dvAppTemp
                ' only supplies the table. A match on all three keys means the account was handled
                ' earlier, and the method returns "-1" with nothing changed.
                dvAppTemp.Table.DefaultView.RowFilter = _
                "AcctID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") & _
                "' and PrdID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") & _
                "' and BrID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvAppTemp.Table.DefaultView.Count = 0 Then
                    ' Fetches amounts for the header's account, passing strBusnDt as both date
                    ' arguments, then parses the result into a dataset.
                    dsAppropriation = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsAppropriation)
                    Else
                        Dim ReplaceXML As String
                        ' Splices the new records into the existing root by dropping the new
                        ' opening tag and putting the rest in place of the old closing tag. For
                        ' example, <Apprptn><ApprRec A/></Apprptn> plus <Apprptn><ApprRec
                        ' B/></Apprptn> gives <Apprptn><ApprRec A/><ApprRec B/></Apprptn>.
                        ReplaceXML = objTdll.FnXMLInAttrFrmt(dsAppropriation)
                        ReplaceXML = ReplaceXML.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", ReplaceXML)
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                        'Calculating and Framing the charges and Bulk entry
                        StrAppRtn = objDalTxn.Fn_SAM_sGetSetlmnt(strUniqueID, strMnuId, stroprID)
                        If StrAppRtn(0) = "-1" Then
                            Fn_SAM_sFrameChrgs(strUniqueID, dsCsh, StrAppRtn(1))
                        End If
                        If UCase(strOprtnType) = "CLOSURE" Then
                            ' HdrCnt is read before FnBOforXsIntRev runs. That call takes
                            ' strActualApp by reference and rewrites it after framing
                            ' business-object rows.
                            IntHdrCnt = dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                            EXmlResult = FnBOforXsIntRev(strUniqueID, dsCsh, strActualApp)
                            If EXmlResult <> "" Then
                                If strBsnsXML <> "" Then
                                    ' Unwraps any earlier business-object XML so the new rows join
                                    ' it under a single NewDataSet root. With no earlier XML, the
                                    ' result is just the new rows rewrapped.
                                    strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(EXmlResult, "NewDataSet") + "</NewDataSet>"
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                ' Only a non-empty closure result moves the counters: HdrCnt drops
                                ' by one and GetGridRowsCnt rises by one.
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") += 1
                            End If
                        ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                            ' A penalty is looked up only when the operation check returns "Y". It
                            ' is applied only when the lookup's first element is "-1".
                            If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                                strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                If strPenAmt(0) = "-1" Then
                                    Fn_DEP_sCalcPenalty(strUniqueID, dsCsh, strPenAmt(1), dsAppropriation)
                                    ' The overwritten amounts exist only in dsAppropriation, so
                                    ' this account's records in ActualApp are replaced from it.
                                    strActualApp = strActualApp.Replace(ReplaceXML, objTdll.FnXMLInAttrFrmt(dsAppropriation).Replace("<Apprptn>", ""))
                                End If
                            End If
                            ' Stores both values again so that a penalty change to strActualApp
                            ' reaches TBLCONTROL.
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return "-1"
                        End If
                    End If
                    Return "-1"
                Else
                    Return "-1"
                End If
            Else
                ' With no ActualApp yet, the lookup result becomes the whole of ActualApp rather
                ' than being spliced in.
                dsAppropriation = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                If dsAppropriation.Tables.Count <> 0 Then
                    If dsAppropriation.Tables(0).Rows.Count <> 0 Then
                        ' A table with more than one column is handled as appropriation records; a
                        ' single-column table goes to the Else branch below.
                        If dsAppropriation.Tables(0).Columns.Count > 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsAppropriation)
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            'Calculating and Framing the charges and Bulk entry
                            StrAppRtn = objDalTxn.Fn_SAM_sGetSetlmnt(strUniqueID, strMnuId, stroprID)
                            If StrAppRtn(0) = "-1" Then
                                Fn_SAM_sFrameChrgs(strUniqueID, dsCsh, StrAppRtn(1))
                            End If
                            If UCase(strOprtnType) = "CLOSURE" Then
                                IntHdrCnt = dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                                EXmlResult = FnBOforXsIntRev(strUniqueID, dsCsh, strActualApp)
                                If EXmlResult <> "" Then
                                    If strBsnsXML <> "" Then
                                        strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                    End If
                                    strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(EXmlResult, "NewDataSet") + "</NewDataSet>"
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") += 1
                                End If
                            ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                                If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                                    strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                    If strPenAmt(0) = "-1" Then
                                        Fn_DEP_sCalcPenalty(strUniqueID, dsCsh, strPenAmt(1), dsAppropriation)
                                        ' Here the penalty-adjusted dataset replaces ActualApp
                                        ' through FnDSToXML, not the attribute formatter used
                                        ' elsewhere in this method.
                                        strActualApp = objTdll.FnDSToXML(dsAppropriation)
                                    End If
                                End If
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                                Return "-1"
                            End If
                            Return "-1"
                        Else
                            ' A single-column result clears both control values, so the next call
                            ' starts a fresh lookup. Its first cell is returned in place of "-1".
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return dsAppropriation.Tables(0).Rows(0)(0)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Rethrows the same exception with its stack trace intact. Values already written to
            ' dsCsh before the failure stay in place.
            Throw
        End Try
    End Function


#Region " Function Interest Calculation "
    ''' <summary>
    ''' Overwrites the six amount columns of matching appropriation rows with the first penalty
    ''' row's values, changing DsApprop in place. The declared String result is never assigned, so
    ''' callers get Nothing.
    ''' </summary>
    Private Function Fn_DEP_sCalcPenalty(ByVal StrUnqID As String, ByRef DsCsh As DataSet, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String
        'Function to calculate overdue interest amount
        Dim DsPnlAmt, DsTppl As DataSet
        Try
            Dim strBrCode As String
            DsPnlAmt = New DataSet
            DsTppl = New DataSet
            DsPnlAmt = objTdll.FnXMLToDS(strPnlAmtXml, "")
            'Calculating The OD Amt
            Dim i As Integer
            ' A row matches only when its OptnTypeID is "8" and equals the penalty row's, and its
            ' branch, product and account equal both the penalty row and the CSH_tInstLdgrHdr row.
            ' Every matching row is overwritten, not just the first.
            For i = 0 To DsApprop.Tables(0).Rows.Count - 1
                If DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = DsPnlAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsPnlAmt.Tables(0).Rows(0).Item("BrID") And _
                    DsApprop.Tables(0).Rows(i).Item("PrdID") = DsPnlAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsPnlAmt.Tables(0).Rows(0).Item("AcctID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") And _
                       DsApprop.Tables(0).Rows(i).Item("PrdID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") Then

                    ' CDbl throws on DBNull or non-numeric text, and the exception is rethrown to
                    ' the caller.
                    DsApprop.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PendAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PendAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Does the same overwrite as Fn_DEP_sCalcPenalty but takes no cash dataset, so only the
    ''' penalty row's branch, product and account restrict the match. Only row 0 of the penalty XML
    ''' is used.
    ''' </summary>
    Private Function Fn_DEP_sCalcPenalty_Fetch(ByVal StrUnqID As String, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String
        'Function to calculate overdue interest amount
        Dim DsPnlAmt, DsTppl As DataSet
        Try
            Dim strBrCode As String
            DsPnlAmt = New DataSet
            DsTppl = New DataSet
            DsPnlAmt = objTdll.FnXMLToDS(strPnlAmtXml, "")
            'Calculating The OD Amt
            Dim i As Integer
            ' With an empty DsApprop the loop body never runs, so a penalty XML with no rows is
            ' never indexed.
            For i = 0 To DsApprop.Tables(0).Rows.Count - 1
                If DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = DsPnlAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsPnlAmt.Tables(0).Rows(0).Item("BrID") And _
                    DsApprop.Tables(0).Rows(i).Item("PrdID") = DsPnlAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsPnlAmt.Tables(0).Rows(0).Item("AcctID") Then

                    DsApprop.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PendAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PendAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region


#Region "Closure"
    ''' <summary>
    ''' Frames business-object rows for the appropriation in AppropXml and returns their
    ''' attribute-format XML, or "" when none were produced. Because AppropXml is ByRef, the
    ''' caller's string is replaced by the dataset as FnFrameBO left it, serialized with FnDSToXML.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            Dim DsApprop As New DataSet
            Dim DsOmBo As New DataSet
            Dim XMLresult As String = ""
            DsApprop = objTdll.FnXMLToDS(AppropXml, "")
            If DsApprop.Tables.Count <> 0 Then
                If DsApprop.Tables(0).Rows.Count <> 0 Then
                    ' FnInitBODS replaces DsOmBo with a new dataset, so the schema must be built
                    ' before FnFrameBO fills it.
                    FnInitBODS(DsOmBo)
                    FnFrameBO(strUnqID, DsOmBo, DsApprop, DsOM)
                    AppropXml = objTdll.FnDSToXML(DsApprop)
                End If
            End If
            ' When AppropXml held no rows, DsOmBo is still the empty dataset created above, so
            ' this check fails and "" is returned.
            If DsOmBo.Tables.Count <> 0 Then
                If DsOmBo.Tables(0).Rows.Count <> 0 Then
                    XMLresult = objTdll.FnXMLInAttrFrmt(DsOmBo)
                End If
            End If
            Return XMLresult
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the ITEMDET table schema for business-object rows into the dataset passed by
    ''' reference. It has no return type and never assigns a result, so it returns Nothing.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Dim Collist As DataColumnCollection
        Dim strPrdOp() As String
        Dim i As Integer
        Try
            DsOprDet = New DataSet
            strPrdOp = New String(2) {}
            dsCharge = New DataSet
            dsCharge.Tables.Add("ITEMDET")
            Collist = dsCharge.Tables(0).Columns
            ' A first element of "0" leaves ITEMDET with no columns. Any other value has the
            ' second element parsed into DsOprDet.
            strPrdOp = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
            If strPrdOp(0) <> "0" Then
                DsOprDet = objTdll.FnXMLToDS(strPrdOp(1), "")
                With Collist
                    .Add("HeadName", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("PrdID", Type.GetType("System.String"))
                    .Add("AcctID", Type.GetType("System.String"))
                    ' Adds one column per GLHeadName between AcctID and TxnAmount; two option rows
                    ' give four fixed leading columns, two head columns, then the trailing ones.
                    ' DataColumnCollection.Add throws DuplicateNameException on a repeated name,
                    ' so head names must differ from each other and from the fixed names.
                    For i = 0 To DsOprDet.Tables(0).Rows.Count - 1
                        .Add(DsOprDet.Tables(0).Rows(i).Item("GLHeadName"), Type.GetType("System.String"))
                    Next
                    .Add("TxnAmount", Type.GetType("System.String"))
                    .Add("AOprtnID", Type.GetType("System.String"))
                    .Add("TxnBranch", Type.GetType("System.String"))
                    .Add("TxnProduct", Type.GetType("System.String"))
                    .Add("TxnACNo", Type.GetType("System.String"))
                    .Add("TxnJVNo", Type.GetType("System.String"))
                    .Add("TxnChqNo", Type.GetType("System.String"))
                    .Add("TxnChqDt", Type.GetType("System.String"))
                    .Add("TxnDraweeBnk", Type.GetType("System.String"))
                    .Add("TxnDraweeBrn", Type.GetType("System.String"))
                    .Add("TxnInFavour", Type.GetType("System.String"))
                    .Add("GLType", Type.GetType("System.String"))
                    .Add("GLHead", Type.GetType("System.String"))
                    .Add("ValueDt", Type.GetType("System.String"))
                    .Add("AvailDt", Type.GetType("System.String"))
                    .Add("Narration", Type.GetType("System.String"))
                    .Add("Option", Type.GetType("System.String"))
                    .Add("PKID", Type.GetType("System.String"))
                    .Add("IDHID", Type.GetType("System.String"))
                    .Add("AutoCr", Type.GetType("System.String"))
                    .Add("GLHeadGrp", Type.GetType("System.String"))
                    .Add("VchType", Type.GetType("System.String"))
                    .Add("HdrUnqID", Type.GetType("System.String"))
                    .Add("InsGrpSlNo", Type.GetType("System.String"))
                    .Add("IsIDH", Type.GetType("System.String"))
                    .Add("GrdRecStatus", Type.GetType("System.String"))
                    ' TokenNo is the only Int32 column; every other column is String.
                    .Add("TokenNo", Type.GetType("System.Int32"))
                    .Add("TmpVch", Type.GetType("System.String"))
                    .Add("Purpose", Type.GetType("System.String"))
                    .Add("ChargeID", Type.GetType("System.String"))
                    'Adding the currency id to BO for Multicurrency Txn..
                    .Add("CyID", Type.GetType("System.String"))
                    .Add("TxnID", Type.GetType("System.String"))
                    .Add("FASTxnID", Type.GetType("System.String"))
                    .Add("BRSID", Type.GetType("System.String"))
                    .Add("OprID", Type.GetType("System.String"))
                End With
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
