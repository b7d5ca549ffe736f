' Keeps the appropriation state of an installment ledger cash entry as XML strings in row 0 of the
' TBLCONTROL table of dsCsh, matched to the header row in CSH_tInstLdgrHdr. FnFetchAppropDet
' drives the flow: it reads the stored PendingApp and ActualApp XML, fetches overdue amounts for
' the header's account when none are held yet, and writes the merged XML back. For closure
' operations it passes the appropriation XML to FnBOforXsIntRev, which builds a grid dataset
' through FnInitBODS and appends its rows to strBsnsXML. For receipts it may overwrite amounts
' through Fn_DEP_sCalcPenalty. The methods share class fields, so strUserID, strMnuId,
' strDateTime, stroprID and strBusnDt must be set before FnFetchAppropDet runs, and FnInitBODS
' reuses the strUniqueID that it builds.
#Region "Namespaces"
Imports System
Imports System.Globalization
Imports System.Xml
Imports System.Xml.XPath.XPathExpression
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web
Imports WELNONO.DAL_WELNONO
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Web.HttpServerUtility
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.FAS
Imports WELNONOFRW.FRW.TTUnAuthorized

#End Region

Namespace OM
    Partial Public Class OM_CSHInstLdgr
#Region "Variables"
        'Unauthorized 
        Dim strIsIDH As String
        Dim strApprove As String
        Dim strReject As String
        'Unauthorized 
        Dim strPendingApp As String
        ''' <summary>
        ''' Appropriation XML already framed for this entry, with an Apprptn root; new accounts'
        ''' records are spliced into it and it is written back to TBLCONTROL.ActualApp.
        ''' </summary>
        Dim strActualApp As String
        Dim dsGLHd As DataSet
        Dim dsDum As DataSet
        Dim dsDum1 As DataSet
        ''' <summary>
        ''' Working dataset of the entry; the methods here read row 0 of its TBLCONTROL and
        ''' CSH_tInstLdgrHdr tables.
        ''' </summary>
        Dim dsCsh As DataSet
        Dim dsApproval As DataSet
        Dim dsHdrUnqDet As DataSet
        Dim dsResult As DataSet
        Dim dsHdrDet As DataSet
        Dim ColnEntVar() As Collection
        Dim strOperation As String
        Dim colParam As Collection
        Dim strMnuId As String
        Dim strPKID As String
        Dim strScrMnVal As String
        Dim strScrKeyVal As String
        Dim strOprBrID As String
        Dim strScrChangXML As String
        Dim strMode As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim strBusnDt As String
        Dim strVchEntry As String
        Dim inti, intl, intj, intk As Integer
        Dim strCyID, strVchNo, strVchType, strTxnID, strFASTxnID As String
        Dim strFASID() As String
        ''' <summary>
        ''' Accumulated BO grid rows, kept under a single NewDataSet root and mirrored into
        ''' TBLCONTROL.BOXML.
        ''' </summary>
        Dim strBsnsXML As String
        Dim strGLHeadXML As String
        Dim stroprID As String
        Dim strPrdID, strAcctNo As String
        Dim strInsGrp As String
        Dim strsetlmntID As String
        Dim strHdrPK As String
        Dim strJVNo As String
        Dim XMLSchema As String
        Private _ScrXmlCaption As String
        Dim StrErrMsg As String
        Dim strResult As String()
        Dim strUserID As String
        Dim strMsgs As String
        Dim strLogDt As String
        ''' <summary>
        ''' Key passed to every data-access call, built in FnFetchAppropDet and reused by
        ''' FnInitBODS, so that method must run first.
        ''' </summary>
        Dim strUniqueID As String
        Dim strConn As String
        Dim strLinkID As String
        Dim strScrID As String
        Dim strMsgID As String
        Dim strLang As String
        Dim strTxnFlg As String
        Dim strAcctID As String
        Dim strBrID As String
        Dim strSendToEdit As String
        Dim strAppTag As String
        Dim strDelXml As String
        Dim StrHdrFlds As String
        Dim strIsHis As String
        Dim strOprtnXML() As String
        Dim dblTxnAmount As Double
        Dim blnStatus As Boolean
        Dim strOprtnType As String
        Dim _ParentMnuId As String
        Dim _ParentScrId As String
        Dim _ParentXML As String
        Dim strCshrID As String
        Dim strBrXML As String
        Dim strDateTime As String
        ''' <summary>
        ''' Holds TBLCONTROL.HdrCnt while a closure BO is framed, so it can be written back one
        ''' lower.
        ''' </summary>
        Dim IntHdrCnt As Integer
        Dim strIDHFetch As String
        Dim strIsDenmReq As String
#End Region
#Region "function FnFetchApprAmt"
        ''' <summary>
        ''' Returns "-1" when the appropriation is framed or the account is already present in
        ''' ActualApp. When the fetched result has only one column, it clears PendingApp and
        ''' ActualApp and returns that result's first cell. When the fetch yields no table or no
        ''' rows, no Return is reached and the caller gets Nothing.
        ''' </summary>
        Private Function FnFetchAppropDet() As String
            Try
                Dim dsx As New DataSet
                Dim dsApprD As New DataSet
                Dim strStr As String
                Dim arrAppl(2) As String
                ' Plain concatenation; for example, user "U1", menu "M5" and time "1030" give
                ' "U1M51030".
                strUniqueID = strUserID + strMnuId + strDateTime
                strOprtnType = objDalTxn.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                ' Both control columns must hold strings; a DBNull here cannot be converted to
                ' String and throws.
                strPendingApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
                strActualApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
                If (strPendingApp = "") Then
                    ' An empty pending value becomes one ApprRec with blank attributes, so
                    ' PendingApp is written back with an Apprptn root.
                    strPendingApp = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
                End If
                If (strActualApp <> "") Then
                    dsApprD = objTdll.FnXMLToDS(strActualApp, "")
                    Dim objDv As New DataView(dsApprD.Tables(0))
                    ' The filter is set on the table's DefaultView, the same view whose Count is
                    ' read next. A count of zero means the stored XML has no records for this
                    ' header's account, product and branch yet.
                    objDv.Table.DefaultView.RowFilter = "AcctID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                    If (objDv.Table.DefaultView.Count = 0) Then
                        ' The business date is passed as both the from and to date of the overdue
                        ' lookup.
                        dsx = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                        If (strActualApp = "") Then
                            strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsx)
                        Else
                            Dim strx As String
                            ' Dropping the new XML's opening root and putting the rest where the
                            ' stored closing tag was appends the records inside one root. For
                            ' example, "<Apprptn><A/></Apprptn>" and "<Apprptn><B/></Apprptn>"
                            ' give "<Apprptn><A/><B/></Apprptn>". strx keeps this text for the
                            ' receipt branch.
                            strx = objTdll.FnXMLInAttrFrmt(dsx).Replace("<Apprptn>", "")
                            strActualApp = strActualApp.Replace("</Apprptn>", strx)
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            ' Charges are framed only when the first element is "-1"; the second
                            ' element is then handed to Fn_SAM_sFrameChrgs.
                            arrAppl = objDalTxn.Fn_SAM_sGetSetlmnt(strUniqueID, strMnuId, stroprID)
                            If arrAppl(0) = "-1" Then
                                Call Fn_SAM_sFrameChrgs(strUniqueID, dsCsh, arrAppl(1))
                            End If
                            If UCase(strOprtnType) = "CLOSURE" Then
                                ' The count is read before framing so it can be lowered by exactly
                                ' one when a BO XML comes back.
                                IntHdrCnt = dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                                ' strActualApp is passed ByRef and is rewritten from the
                                ' appropriation dataset inside the call.
                                strStr = FnBOforXsIntRev(strUniqueID, dsCsh, strActualApp)
                                If strStr <> "" Then
                                    If strBsnsXML <> "" Then
                                        strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                    End If
                                    ' Wraps the content GetTagValue returns for the existing
                                    ' strBsnsXML and for the new BO XML in a single NewDataSet
                                    ' root, so repeated closures keep adding rows under one root.
                                    strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strStr, "NewDataSet") + "</NewDataSet>"
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                    ' Each appended BO uses up one header slot and adds one to the
                                    ' grid row count; nothing changes when the BO XML is empty.
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") += 1
                                End If
                            ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                                ' A penalty is applied only when the operation passes the RD check
                                ' and the penalty lookup returns "-1". After that, this account's
                                ' records in ActualApp are replaced from dsx.
                                If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                                    strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                    If strPenAmt(0) = "-1" Then
                                        Call Fn_DEP_sCalcPenalty(strUniqueID, dsCsh, strPenAmt(1), dsx)
                                        ' strx is still the exact text spliced in above, so
                                        ' replacing it swaps only this account's records for the
                                        ' penalised ones and leaves other accounts' records as
                                        ' they were.
                                        strActualApp = strActualApp.Replace(strx, objTdll.FnXMLInAttrFrmt(dsx).Replace("<Apprptn>", ""))
                                    End If
                                End If
                                ' Written after the penalty step so the stored XML holds the
                                ' penalised amounts.
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                                Return "-1"
                            End If
                        End If
                        ' Operation types other than closure and receipts also end here with "-1"
                        ' after charges are framed.
                        Return "-1"
                    Else
                        ' The account already has records in ActualApp, so nothing is fetched
                        ' again.
                        Return "-1"
                    End If
                Else
                    ' No appropriation is held yet, so the fetched result becomes the whole
                    ' ActualApp.
                    dsx = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    If dsx.Tables.Count <> 0 Then
                        If dsx.Tables(0).Rows.Count <> 0 Then
                            ' A single-column result is not an appropriation; its first cell goes
                            ' back to the caller in the Else branch.
                            If dsx.Tables(0).Columns.Count > 1 Then
                                strActualApp = objTdll.FnXMLInAttrFrmt(dsx)
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                                arrAppl = objDalTxn.Fn_SAM_sGetSetlmnt(strUniqueID, strMnuId, stroprID)
                                If arrAppl(0) = "-1" Then
                                    Call Fn_SAM_sFrameChrgs(strUniqueID, dsCsh, arrAppl(1))
                                End If
                                If UCase(strOprtnType) = "CLOSURE" Then
                                    IntHdrCnt = dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                                    strStr = FnBOforXsIntRev(strUniqueID, dsCsh, strActualApp)
                                    If strStr <> "" Then
                                        If strBsnsXML <> "" Then
                                            strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                        End If
                                        strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strStr, "NewDataSet") + "</NewDataSet>"
                                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") += 1
                                    End If
                                ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                                    If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                                        strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                        If strPenAmt(0) = "-1" Then
                                            Call Fn_DEP_sCalcPenalty(strUniqueID, dsCsh, strPenAmt(1), dsx)
                                            ' dsx is the whole appropriation here, so ActualApp is
                                            ' rebuilt from it with FnDSToXML instead of the
                                            ' attribute-format splice used when records are added.
                                            strActualApp = objTdll.FnDSToXML(dsx)
                                        End If
                                    End If
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                                    Return "-1"
                                End If
                                Return "-1"
                            Else
                                ' Both are cleared so no earlier appropriation stays stored with
                                ' the returned value.
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                                Return dsx.Tables(0).Rows(0).Item(0)
                            End If
                        End If
                    End If

                End If
            Catch
                ' Rethrows the original exception with its stack trace intact.
                Throw
            End Try
        End Function
#End Region

#Region "functions for Calculating penalty"
        ''' <summary>
        ''' Changes DsApprop in place through ByRef; the caller re-serializes it afterwards. Only
        ''' row 0 of the penalty XML is used. There is no Return, so the result is Nothing.
        ''' </summary>
        Private Function Fn_DEP_sCalcPenalty(ByVal StrUnqID As String, ByRef DsCsh As DataSet, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String

            Dim Dsx As DataSet
            Dim DsPnlAmt As DataSet
            Dim Iwh0 As Integer
            Try
                DsPnlAmt = New DataSet
                Dsx = New DataSet
                'frames the the penal amount from the xml
                DsPnlAmt = objTdll.FnXMLToDS(strPnlAmtXml, "")

                'for savings optn the pending case is genarated assoinged the penal amt as overdue amt
                For Iwh0 = 0 To (DsApprop.Tables(0).Rows.Count - 1)
                    ' A row is updated only when its OptnTypeID is "8", its OptnTypeID, BrID,
                    ' PrdID and AcctID equal those of the penalty row, and its BrID, PrdID and
                    ' AcctID equal the header's. For example, a row "8"/"01"/"P1"/"A1" is updated
                    ' only if both the penalty row and the header carry "01", "P1" and "A1". And
                    ' evaluates every operand, so all these columns must exist in both tables.
                    If (DsApprop.Tables(0).Rows(Iwh0).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(Iwh0).Item("OptnTypeID") = DsPnlAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(Iwh0).Item("BrID") = DsPnlAmt.Tables(0).Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(Iwh0).Item("PrdID") = DsPnlAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(Iwh0).Item("AcctID") = DsPnlAmt.Tables(0).Rows(0).Item("AcctID") And DsApprop.Tables(0).Rows(Iwh0).Item("BrID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(Iwh0).Item("PrdID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(Iwh0).Item("AcctID") = DsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")) Then
                        ' CDbl makes a non-numeric penalty amount fail here, before any other
                        ' amount of the row is changed.
                        DsApprop.Tables(0).Rows(Iwh0).Item("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PendAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PendAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("CurrDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("CurrPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PrevDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PrevPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))

                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Same overwrite of the six amount columns, but rows are matched against the penalty row
        ''' only, with no check against a header. This lets it work without the cash dataset.
        ''' </summary>
        Private Function Fn_DEP_sCalcPenalty_Fetch(ByVal StrUnqID As String, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String

            Dim Dsx As DataSet
            Dim DsPnlAmt As DataSet
            Dim Iwh0 As Integer
            Try
                DsPnlAmt = New DataSet
                Dsx = New DataSet
                'frames the the penal amount from the xml
                DsPnlAmt = objTdll.FnXMLToDS(strPnlAmtXml, "")

                'for savings optn the pending case is genarated assoinged the penal amt as overdue amt
                For Iwh0 = 0 To (DsApprop.Tables(0).Rows.Count - 1)
                    ' The match needs OptnTypeID "8" plus equal OptnTypeID, BrID, PrdID and AcctID
                    ' between the appropriation row and the penalty row.
                    If (DsApprop.Tables(0).Rows(Iwh0).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(Iwh0).Item("OptnTypeID") = DsPnlAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(Iwh0).Item("BrID") = DsPnlAmt.Tables(0).Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(Iwh0).Item("PrdID") = DsPnlAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(Iwh0).Item("AcctID") = DsPnlAmt.Tables(0).Rows(0).Item("AcctID")) Then
                        DsApprop.Tables(0).Rows(Iwh0).Item("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PendAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PendAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("CurrDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("CurrPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PrevDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                        DsApprop.Tables(0).Rows(Iwh0).Item("PrevPendingAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))

                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region


#Region "When the appropriation is  pending"
        ''' <summary>
        ''' Returns attribute-format BO grid XML, or "" when the appropriation has no rows or
        ''' framing adds none. AppropXml is ByRef and is re-serialized from DsApprop, so the
        ''' caller's string reflects the dataset as it stands after FnFrameBO.
        ''' </summary>
        Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
            Try
                Dim DsApprop As New DataSet
                Dim DsBO As New DataSet
                Dim StrXml As String = ""
                DsApprop = objTdll.FnXMLToDS(AppropXml, "")

                ' With no table or no rows, DsBO stays a dataset with no tables and the checks
                ' below return "".
                If DsApprop.Tables.Count <> 0 Then
                    If DsApprop.Tables(0).Rows.Count <> 0 Then
                        'Initializing the BO dataset
                        FnInitBODS(DsBO)
                        'Bringing the pending balances from the appropriation dataset
                        FnFrameBO(strUnqID, DsBO, DsApprop, DsOM)
                        'framing the appropriation xml from the appropriation data set
                        AppropXml = objTdll.FnDSToXML(DsApprop)
                    End If
                End If
                'framing the BO grid xml
                If DsBO.Tables.Count <> 0 Then
                    ' FnInitBODS may leave ITEMDET without columns and FnFrameBO may add no rows;
                    ' either way the result stays "".
                    If DsBO.Tables(0).Rows.Count <> 0 Then
                        StrXml = objTdll.FnXMLInAttrFrmt(DsBO)
                    End If
                End If
                Return StrXml
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Declared without a return type and returning nothing; it works only through side
        ''' effects. It replaces dsCharge with a new dataset holding the ITEMDET table and reloads
        ''' the class-level DsOprDet from the operation's options.
        ''' </summary>
        Private Function FnInitBODS(ByRef dsCharge As DataSet)
            Try
                'Creating the BO dataset
                DsOprDet = New DataSet
                Dim colm As DataColumnCollection
                Dim intj As Integer
                ' The fixed size is discarded, because the array is replaced by the data-access
                ' result.
                Dim strOprtnOptns(2) As String
                ' Because dsCharge is ByRef, the caller's variable points to this new dataset even
                ' when no columns are added.
                dsCharge = New DataSet
                dsCharge.Tables.Add("ITEMDET")
                'Declare variable as an object to the table
                colm = dsCharge.Tables(0).Columns
                'Cols for bal forwd window grid
                strOprtnOptns = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
                ' A "0" status leaves ITEMDET with no columns, so no BO rows can be framed from
                ' it.
                If strOprtnOptns(0) <> "0" Then
                    DsOprDet = objTdll.FnXMLToDS(strOprtnOptns(1), "")
                    With colm
                        ' Column order is the four key columns first, then one column per GL head,
                        ' then the fixed transaction columns.
                        .Add("HeadName", System.Type.GetType("System.String"))
                        .Add("BrID", System.Type.GetType("System.String"))
                        .Add("PrdID", System.Type.GetType("System.String"))
                        .Add("AcctID", System.Type.GetType("System.String"))
                        ' The local intj shadows the class field of the same name, so the loop
                        ' does not disturb it.
                        For intj = 0 To DsOprDet.Tables(0).Rows.Count - 1
                            ' Column names come from the options data; for example, heads "H1" and
                            ' "H2" give HeadName, BrID, PrdID, AcctID, H1, H2, TxnAmount and so
                            ' on. A repeated head name, or one equal to a fixed column, makes Add
                            ' throw DuplicateNameException.
                            .Add(DsOprDet.Tables(0).Rows(intj).Item("GLHeadName"), System.Type.GetType("System.String"))
                        Next

                        .Add("TxnAmount", System.Type.GetType("System.String"))
                        .Add("AOprtnID", System.Type.GetType("System.String"))
                        .Add("TxnBranch", System.Type.GetType("System.String"))
                        .Add("TxnProduct", System.Type.GetType("System.String"))
                        .Add("TxnACNo", System.Type.GetType("System.String"))
                        .Add("TxnJVNo", System.Type.GetType("System.String"))
                        .Add("TxnChqNo", System.Type.GetType("System.String"))
                        .Add("TxnChqDt", System.Type.GetType("System.String"))
                        .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                        .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                        .Add("TxnInFavour", System.Type.GetType("System.String"))
                        .Add("GLType", System.Type.GetType("System.String"))
                        .Add("GLHead", System.Type.GetType("System.String"))
                        .Add("ValueDt", System.Type.GetType("System.String"))
                        .Add("AvailDt", System.Type.GetType("System.String"))
                        .Add("Narration", System.Type.GetType("System.String"))
                        .Add("Option", System.Type.GetType("System.String"))
                        .Add("PKID", System.Type.GetType("System.String"))
                        .Add("IDHID", System.Type.GetType("System.String"))
                        .Add("AutoCr", System.Type.GetType("System.String"))
                        .Add("GLHeadGrp", System.Type.GetType("System.String"))
                        .Add("VchType", System.Type.GetType("System.String"))
                        .Add("HdrUnqID", System.Type.GetType("System.String"))
                        .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                        .Add("IsIDH", System.Type.GetType("System.String"))
                        .Add("GrdRecStatus", System.Type.GetType("System.String"))
                        ' TokenNo is the only column typed Int32; every other column here is
                        ' String.
                        .Add("TokenNo", System.Type.GetType("System.Int32"))
                        .Add("TmpVch", System.Type.GetType("System.String"))
                        .Add("Purpose", System.Type.GetType("System.String"))
                        .Add("ChargeID", System.Type.GetType("System.String"))
                        .Add("CyID", System.Type.GetType("System.String"))
                        .Add("TxnID", System.Type.GetType("System.String"))
                        .Add("FASTxnID", System.Type.GetType("System.String"))
                        .Add("BRSID", System.Type.GetType("System.String"))
                        .Add("OprID", System.Type.GetType("System.String"))
                    End With
                End If
            Catch
                ' Rethrows unchanged, so a failed options lookup or a duplicate column name
                ' reaches the caller.
                Throw
            End Try
        End Function
#End Region

    End Class

End Namespace
