' Fills the screen dataset dsCsh for an existing instrument-group record before it is shown again.
' The source is chosen by strOperation: the unauthorised copy for "U", live transaction detail for
' "H" (and "M" or "V" through FnFetchForEdit), or a saved draft for "G". Each path copies header
' values into CSH_tInstLdgrHdr row 0 and control values into TBLCONTROL row 0. It then serialises
' dsCsh with the messages gathered in StrErrMsg into element 1 of the returned array, while
' element 0 holds "-1" on success. FnGetXMLForGrd turns detail XML fragments into grid XML and
' also writes a record count and a per-currency cash summary into TBLCONTROL. The methods read
' class fields such as strOperation, strMnuId, strUniqueID, strPKID and strInsGrp, which must be
' set before the call.
Option Strict Off
Option Explicit On

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config

Namespace OM
Partial Public Class OM_CSHInstLdgr_can

#Region "Fetch in Draft mode"
    ''' <summary>
    ''' Returns a two-element array: element 0 is the status ("-1" on success) and element 1 is the
    ''' serialised dsCsh. The request XML is parsed into a fresh dsCsh first, so each branch only
    ''' overwrites chosen cells of rows the request already supplies; if a CSH_tInstLdgrHdr or
    ''' TBLCONTROL row is missing, those assignments throw.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Try
            strConn = objBConfg.GetCnStr
            ' The connection is keyed by strUniqueID, which every DAL call below passes. Finally
            ' closes it whether the branch succeeds or throws.
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            Dim strValue(2), strBOXml As String
            Dim strFullOprID As String
            Dim CshGrdRecCnt As Integer
            dsApproval = New DataSet
            dsCsh = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U"
                    ' This first lookup only supplies InsGrpID and OprID for the header. The
                    ' approval lookup that follows decides whether the rest of the record is
                    ' loaded.
                    strValue = objDalTxn.Fn_CSH_sCSelUNAuthorisedRec(strUniqueID, strPKID)
                    dsApproval = objTdll.FnXMLToDS(strValue(1), "")
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                        End If
                    End With
                    With objApprval
                        strValue = .FnGETUnAuthTXN(strUniqueID, strPKID)
                    End With

                    ' When this table is empty, strValue(0) keeps whatever FnGETUnAuthTXN
                    ' returned. Unless that is "-1", error 1005 is added below and dsCsh goes back
                    ' with only the two header fields set.
                    dsApproval = objTdll.FnXMLToDS(strValue(1), "")
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            strOprBrID = strOprBrID
                            stroprID = .Tables(0).Rows(0)("OprtnID")
                            strInsGrp = .Tables(0).Rows(0)("InsGrpID")
                            ' strBusnDt is rewritten in place as dd-MM-yyyy, so the DAL calls
                            ' below receive that format. CDate must be able to parse the value as
                            ' it stood.
                            strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                            strMnuId = strMnuId

                            ' The count feeds HdrCnt. An empty element 1 leaves CshGrdRecCnt at 0
                            ' instead of converting an empty string to Integer, which would throw.
                            strValue = objDalTxn.Fn_CSH_sSelHdrCntForInsGrpID(strUniqueID, strInsGrp, strOprBrID _
                                                                       , strBusnDt, strIsIDH)

                            If strValue(1) <> "" Then
                                CshGrdRecCnt = strValue(1)
                            End If

                            Dim dsImageCusID As New DataSet
                            strFullOprID = dsApproval.Tables(0).Rows(0)("BusnDt")
                            ' Key fields are read from row 0 with no row-count check, so this path
                            ' expects the lookup to return at least one row.
                            strValue = objDalTxn.Fn_CSH_sSelInstLdgrKeyFlds(strUniqueID, stroprID, strOprBrID _
                                                                 , strInsGrp, strBusnDt)
                            dsImageCusID = objTdll.FnXMLToDS(strValue(1), "")
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = dsImageCusID.Tables(0).Rows(0)("BrId")
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") = dsImageCusID.Tables(0).Rows(0)("PrdID")
                            ' HM6 and HM7 take the account from TxnAcctID; every other menu takes
                            ' AcctID.
                            If strMnuId = "HM6" Or strMnuId = "HM7" Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = dsImageCusID.Tables(0).Rows(0)("TxnAcctID")
                            Else
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = dsImageCusID.Tables(0).Rows(0)("AcctID")
                            End If
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CshrID") = dsImageCusID.Tables(0).Rows(0)("CshrID")
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID")
                                strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID")
                                strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID")
                                ' CusID is written only on a "-1" return; any other result leaves
                                ' the value sent in the request.
                                StrLclRet = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                                If StrLclRet(0) = "-1" Then
                                    dsCsh.Tables("TBLCONTROL").Rows(0)("CusID") = StrLclRet(1)
                                End If
                            End If
                            dsCsh.Tables("TBLCONTROL").Rows(0)("HdrCnt") = CshGrdRecCnt

                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                ' For the grid menus all fragments from FnGetTxnDetForEdit go to
                                ' FnGetXMLForGrd, which also fills the grid count and denomination
                                ' summary. Other menus keep only the first fragment, as BOXML.
                                dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = FnGetXMLForGrd(FnGetTxnDetForEdit())
                            Else
                                strBOXml = FnGetTxnDetForEdit()(0)
                                dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = strBOXml
                            End If

                            ' strBOXml is assigned only in the non-grid branch, and HM6 and HM7
                            ' always take that branch. FnReturnDenomString therefore receives the
                            ' BOXML just stored.
                            If strMnuId = "HM6" Or strMnuId = "HM7" Then
                                FnReturnDenomString(strBOXml)
                            End If

                            ' Success is set here because strValue now holds the last DAL result
                            ' rather than the approval status.
                            strValue(0) = "-1"
                        End If
                    End With

                Case "H"
                    ' FnFetchForEdit also serialises dsCsh into its element 1, but the
                    ' serialisation below replaces that value with a fresh one.
                    strValue = FnFetchForEdit()
                Case "G"
                    Dim strPKeyValue() As String
                    ' The changed ColnEntVar is what FuncSetXMLString uses below to build the
                    ' response for the draft.
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    strValue = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' Turns single- and double-escaped angle brackets in the draft back into
                    ' literals so GetTagValue can find the tags. Other &amp; entities remain.
                    strValue(1) = strValue(1).Replace("&lt;", "<")
                    strValue(1) = strValue(1).Replace("&gt;", ">")
                    strValue(1) = strValue(1).Replace("&amp;gt;", ">")
                    strValue(1) = strValue(1).Replace("&amp;lt;", "<")

                    ' Each value is looked up by tag name in the unescaped draft text, filling the
                    ' same header and control cells the U path fills.
                    dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(strValue(1), "BOXML")
                    dsCsh.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(strValue(1), "HdrCnt")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = GetTagValue(strValue(1), "OprID")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = GetTagValue(strValue(1), "BrID")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CshrID") = GetTagValue(strValue(1), "CshrID")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CyID") = GetTagValue(strValue(1), "CyID")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") = GetTagValue(strValue(1), "PrdID")
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = GetTagValue(strValue(1), "AcctID")

                    ' A draft always loads with InsGrpID "1", and HDU_PK_ID carries strPKID into
                    ' the response.
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = "1"
                    dsCsh.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = GetTagValue(strValue(1), "OprtnDet_GrdXml")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("DAcctID") = GetTagValue(strValue(1), "DAcctID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("DBrID") = GetTagValue(strValue(1), "DBrID")

                        ' BOXML holds several fragments joined by "|", and splitting it gives the
                        ' array FnGetXMLForGrd expects. Its result replaces the OprtnDet_GrdXml
                        ' tag value read just above. Empty pieces, such as the one after a
                        ' trailing "|", are skipped by FnGetXMLForGrd.
                        strPKeyValue = dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML").split("|")
                        dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = FnGetXMLForGrd(strPKeyValue)
                    End If
            End Select

            ' Any status other than "-1" adds message 1005. That includes Nothing, when
            ' strOperation matches none of the cases. The message text is read with the fixed
            ' culture en-US, not strLang.
            If strValue(0) = "-1" Then
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "1005", "ERROR", objTdll.FNReadResource("1005", "en-US", "MSG"), "")

            End If
            ' Element 1 is overwritten with the full response, so the raw DAL or draft XML it held
            ' is not returned.
            strValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            Return strValue

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Fetch"
    ''' <summary>
    ''' Loads live instrument-group detail for modes "M", "V" and "H". Any other mode skips straight
    ''' to serialising dsCsh, with element 0 left as Nothing. It works on the existing dsCsh, so the
    ''' caller must have parsed the request first. It returns the same two-element shape as
    ''' FnFetchForHDU.
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Try
            Dim strTxnGrd() As String
            Dim strChk, strBOXml As String
            Dim CshGrdRecCnt As Integer
            strConn = objBConfg.GetCnStr
            Dim strStatusVal(2) As String
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                ' FnGetTxnDetForEdit signals failure through element 0: "2", "0" and "3" map to
                ' messages V038, V002 (filled with the InsGrpID caption) and P019. Anything else
                ' is treated as an array of detail XML fragments.
                strTxnGrd = FnGetTxnDetForEdit()
                If strTxnGrd(0) = "2" Then
                    strStatusVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                    GoTo AllMsgExit

                ElseIf strTxnGrd(0) = "0" Then
                    strStatusVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", _
                                                WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(
                                                 WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "CSH_tInstLdgrHdr", "InsGrpID"),
                                                objTdll.FNReadResource("V002", strLang, "MSG")), "")
                    GoTo AllMsgExit
                ElseIf strTxnGrd(0) = "3" Then
                    strStatusVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                    GoTo AllMsgExit
                Else
                    ' The connection is opened only once the detail call has passed its checks.
                    ' Finally still calls FuncCloseConnection on every path, including the early
                    ' jumps.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    ' strChk passes the mode to the group check: M becomes "N", V stays "V", H
                    ' becomes "Y".
                    If strOperation = "M" Then
                        strChk = "N"
                    ElseIf strOperation = "V" Then
                        strChk = "V"
                    ElseIf strOperation = "H" Then
                        strChk = "Y"
                    End If
                    With objDalTxn
                        strStatusVal = .Fn_CSH_sSelChkForInsGrpID(strUniqueID, strChk, strBusnDt, strOprBrID,
                                                           strInsGrp, strIsIDH)
                    End With
                    ' Counts and detail are loaded only when the group check returns "-1".
                    ' Otherwise its own status is returned and no message is added here.
                    If strStatusVal(0) = "-1" Then
                        With objDalTxn
                            strStatusVal = .Fn_CSH_sSelHdrCntForInsGrpID(strUniqueID, strInsGrp, strOprBrID _
                                                           , strBusnDt, strIsIDH)
                        End With
                        If strStatusVal(1) <> "" Then
                            CshGrdRecCnt = strStatusVal(1)
                        End If
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                        dsCsh.Tables("TBLCONTROL").Rows(0)("HdrCnt") = CshGrdRecCnt
                        ' As on the U path, HM4, HM5 and their ABB forms get the grid; H always
                        ' stores BOXML instead.
                        If (strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB") And strOperation <> "H" Then
                            dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = FnGetXMLForGrd(strTxnGrd)
                        Else
                            ' Only the first detail fragment is kept as BOXML; further fragments
                            ' are not stored on this branch.
                            strBOXml = strTxnGrd(0)
                            dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = strBOXml
                        End If

                        If strMnuId = "HM6" Or strMnuId = "HM7" Then
                            FnReturnDenomString(strBOXml)
                        End If

                        ' Success is set here because strStatusVal now holds the header-count
                        ' result.
                        strStatusVal(0) = "-1"
                    End If
                End If
            End If

' Every path, including the three error jumps, serialises dsCsh with the messages gathered so far.
AllMsgExit:
            strStatusVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            Return strStatusVal
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Function to get the Xml for the grid"
    ''' <summary>
    ''' Builds grid XML from detail fragments: each detail row becomes one ITEMDET row, whose XMLStr
    ''' holds every row of the same fragment that shares its InsGrpSlNo. It also writes
    ''' OprtnDet_GridRecCnt and a per-currency cash summary into TBLCONTROL of dsCsh. Calling it
    ''' therefore changes dsCsh even though it returns only the grid XML.
    ''' </summary>
    Private Function FnGetXMLForGrd(ByVal strXML() As String) As String
        Try
            Dim strStr As String
            Dim dsP As New DataSet
            Dim ds As DataSet
            Dim inth, intRecCnt As Integer
            Dim int, intl, intRow As Integer
            blnStatus = False
            Dim dsCash As New DataSet

            Dim dsRes As New DataSet
            Dim dcCol As DataColumnCollection
            dsRes.Tables.Add("Table")
            dcCol = dsRes.Tables(0).Columns
            dsRes.Tables(0).TableName = "ITEMDET"
            With dcCol
                .Add("OprtnName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("Amount", Type.GetType("System.String"))
                .Add("Cy", Type.GetType("System.String"))
                .Add("XMLStr", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.String"))
            End With
            Dim drCurRow As DataRow

            ' Empty entries are skipped, so an array holding only empty strings yields an empty
            ' grid and a count of 0.
            For intk = 0 To strXML.Length - 1
                ds = New DataSet
                If (strXML(intk) <> "") Then

                    ds = objTdll.FnXMLToDS(strXML(intk), "")
                    ' dsCash gathers the rows of every fragment for the cash summary below, while
                    ' ds holds only the current fragment for grouping.
                    dsCash.Merge(ds)
                    intRecCnt = intRecCnt + ds.Tables(0).Rows.Count
                    For inti = 0 To ds.Tables(0).Rows.Count - 1
                        ' dsP starts as a full copy of the fragment and is trimmed to the rows
                        ' whose InsGrpSlNo equals that of row inti. Row inti itself always
                        ' matches, so at least one row survives.
                        dsP = ds.Copy
                        int = dsP.Tables(0).Rows.Count - 1
                        ' VB evaluates the For limit once, so shrinking int does not shorten the
                        ' loop; the Exit For on intl = int is what ends it. After a removal before
                        ' the end, intl steps back so the row that slid into that index is
                        ' checked. Example: rows A, B, A with current row A. Index 1 (B) is
                        ' removed, int becomes 1 and intl goes back to 0. Index 1 (now A) is
                        ' checked and the loop exits, leaving A, A.
                        For intl = 0 To int
                            If dsP.Tables(0).Rows(intl)("InsGrpSlNo") <> ds.Tables(0).Rows(inti)("InsGrpSlNo") Then
                                dsP.Tables(0).Rows.Remove(dsP.Tables(0).Rows(intl))
                                If (intl < int) Then
                                    int = int - 1
                                    intl = intl - 1
                                End If
                            End If
                            If (intl = int) Then
                                Exit For
                            End If
                        Next intl

                        Dim drRow As DataRow
                        drRow = dsRes.Tables(0).NewRow()
                        dsRes.Tables(0).Rows.Add(drRow)
                        ' inth counts the rows added so far, so Rows(inth) is the row just added.
                        drCurRow = dsRes.Tables(0).Rows(inth)
                        drCurRow("OprtnName") = ds.Tables(0).Rows(inti)("OprtnName")
                        drCurRow("BrID") = ds.Tables(0).Rows(inti)("BrID")
                        drCurRow("AcctID") = ds.Tables(0).Rows(inti)("AcctID")
                        drCurRow("Amount") = ds.Tables(0).Rows(inti)("TxnAmount")
                        drCurRow("Cy") = ds.Tables(0).Rows(inti)("CyID")
                        ' XMLStr holds the grouped rows in attribute form, so each grid row
                        ' carries its whole InsGrpSlNo group.
                        drCurRow("XMLStr") = objTdll.FnXMLInAttrFrmt(dsP)
                        drCurRow("OprtnID") = ds.Tables(0).Rows(inti)("OprID")
                        drCurRow("PrdID") = ds.Tables(0).Rows(inti)("PrdID")
                        drCurRow("GrdRecStatus") = ""
                        drCurRow("InsGrpSlNo") = ds.Tables(0).Rows(inti)("InsGrpSlNo")
                        inth = inth + 1

                        ' strStr is overwritten in the summary loop whenever a cash row matches,
                        ' and that is where its value is used.
                        strStr = ds.Tables(0).Rows(0)("Option")
                    Next inti
                End If
            Next intk
            dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GridRecCnt") = intRecCnt
            ' From here on, ds refers to the merged rows of all fragments.
            ds = dsCash

            Dim dsdenomdet As New DataSet
            Dim dcCol1 As DataColumnCollection
            dsdenomdet.Tables.Add("Table")
            dcCol1 = dsdenomdet.Tables(0).Columns
            dsdenomdet.Tables(0).TableName = "ITEMDET"
            Dim drCurRowP As DataRow
            inth = 0
            dsdenomdet.DataSetName = "DenomDet"
            With dcCol1
                .Add("CyID", Type.GetType("System.String"))
                .Add("Amount", Type.GetType("System.String"))
                .Add("DenAmt", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
            End With

            ' This guard also keeps ds.Tables(0) from being read when every fragment was empty and
            ' dsCash has no table.
            If dsRes.Tables(0).Rows.Count <> 0 Then

                For inti = 0 To dsRes.Tables(0).Rows.Count - 1
                    dblTxnAmount = 0
                    ' ds holds the rows of every strXML entry, all matched against the grid.
                    For intRow = 0 To ds.Tables(0).Rows.Count - 1
                        ' A row counts when its Option is TCSH or BCSH and it matches the grid row
                        ' on currency, amount, account and InsGrpSlNo. A grid row built from a
                        ' non-cash row finds no match unless a cash row with the same four values
                        ' exists.
                        If ds.Tables(0).Rows(intRow)("CyID") = dsRes.Tables(0).Rows(inti)("Cy") And _
                        ds.Tables(0).Rows(intRow)("TxnAmount") = dsRes.Tables(0).Rows(inti)("Amount") And _
                        ds.Tables(0).Rows(intRow)("AcctID") = dsRes.Tables(0).Rows(inti)("AcctID") And _
                        (ds.Tables(0).Rows(intRow)("Option") = "TCSH" Or ds.Tables(0).Rows(intRow)("Option") = "BCSH") And _
                        ds.Tables(0).Rows(intRow)("InsGrpSlNo") = _
                        dsRes.Tables(0).Rows(inti)("InsGrpSlNo") Then
                            dblTxnAmount = dblTxnAmount + ds.Tables(0).Rows(intRow)("TxnAmount")
                            strStr = ds.Tables(0).Rows(intRow)("Option")
                            strCyID = dsRes.Tables(0).Rows(inti)("Cy")
                            blnStatus = True

                        End If
                    Next intRow

                    ' Summary rows are keyed by CyID: the first match for a currency adds a row,
                    ' and later ones add to its Amount and DenAmt. Example: grid rows USD 100
                    ' TCSH, then USD 50 BCSH, give one row USD with Amount 150 and TxnType TCSH,
                    ' because TxnType is set only when the row is created.
                    If blnStatus = True Then
                        If dsdenomdet.Tables(0).Rows.Count = 0 Then
                            Dim drRow As DataRow
                            drRow = dsdenomdet.Tables(0).NewRow()
                            dsdenomdet.Tables(0).Rows.Add(drRow)
                            drCurRowP = dsdenomdet.Tables(0).Rows(dsdenomdet.Tables(0).Rows.Count - 1)
                            drCurRowP("CyID") = strCyID
                            drCurRowP("Amount") = dblTxnAmount
                            ' DenAmt equals the amount, except when strIsIDH is "Y" and the mode
                            ' is neither U nor V; then it is 0. The same rule is applied when
                            ' adding to an existing row and when creating a row for a new
                            ' currency.
                            If strIsIDH = "Y" Then
                                If strOperation = "U" Or strOperation = "V" Then
                                    drCurRowP("DenAmt") = dblTxnAmount
                                Else
                                    drCurRowP("DenAmt") = 0
                                End If
                            Else
                                drCurRowP("DenAmt") = dblTxnAmount
                            End If
                            drCurRowP("TxnType") = strStr
                        Else
                            Dim blnFound As Boolean = False
                            For intj = 0 To dsdenomdet.Tables(0).Rows.Count - 1
                                If dsdenomdet.Tables(0).Rows(intj)("CyID") = strCyID Then
                                    drCurRowP = dsdenomdet.Tables(0).Rows(intj)
                                    drCurRowP("Amount") = drCurRowP("Amount") + dblTxnAmount
                                    If strIsIDH = "Y" Then
                                        If strOperation = "U" Or strOperation = "V" Then
                                            drCurRowP("DenAmt") = drCurRowP("DenAmt") + dblTxnAmount
                                        Else
                                            drCurRowP("DenAmt") = 0

                                        End If
                                    Else
                                        drCurRowP("DenAmt") = drCurRowP("DenAmt") + dblTxnAmount

                                    End If
                                    blnFound = True
                                End If
                            Next intj

                            If Not blnFound Then
                                Dim drRow As DataRow
                                drRow = dsdenomdet.Tables(0).NewRow()
                                dsdenomdet.Tables(0).Rows.Add(drRow)
                                drCurRowP = dsdenomdet.Tables(0).Rows(dsdenomdet.Tables(0).Rows.Count - 1)
                                drCurRowP("CyID") = strCyID
                                drCurRowP("Amount") = dblTxnAmount
                                If strIsIDH = "Y" Then
                                    If strOperation = "U" Or strOperation = "V" Then
                                        drCurRowP("DenAmt") = dblTxnAmount
                                    Else
                                        drCurRowP("DenAmt") = 0
                                    End If
                                Else
                                    drCurRowP("DenAmt") = dblTxnAmount
                                End If
                                drCurRowP("TxnType") = strStr
                            End If
                        End If
                    End If
                    ' blnStatus is a class field, so it is cleared after each grid row to keep one
                    ' row's match from carrying into the next.
                    blnStatus = False
                Next inti
                ' An empty grid stores an empty string here rather than an empty DenomDet
                ' document.
                dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = objTdll.FnXMLInAttrFrmt(dsdenomdet)
            Else
                dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = ""
            End If

            ' InsGrpSlNo is needed above for grouping and matching, but it is dropped before
            ' serialising, so the returned grid rows do not carry it.
            dsRes.Tables(0).Columns.Remove("InsGrpSlNo")
            Return objTdll.FnXMLInAttrFrmt(dsRes)
        Catch
            Throw
        End Try
    End Function
#End Region


End Class
End Namespace
