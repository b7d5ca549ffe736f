' Loads the saved transactions of an instrument group back into one row per header for the edit,
' approval and view screens, and saves the current screen data set as a draft. FnGetTxnDetForEdit
' does the loading. It resolves the operation and its product, then asks the data layer for the
' group's operation IDs. For each operation it rebuilds dsResult through FnInitResultDS, fills one
' row per InsGrpSlNo from the fetched detail lines and serialises the result to XML. The methods
' share class fields such as dsCsh, dsResult, dsHdrDet, stroprID and strResult, so FnInitResultDS
' must run after stroprID is set and before rows are added. FnInsertDraft opens its own connection
' and transaction, and commits or rolls back depending on the data layer's result.
Imports System.Data.SqlClient
Imports System.Xml
Imports WELNONOFRW
Namespace OM
Partial Public Class OM_CSHInstLdgr_can
    ''' <summary>
    ''' Returns a status array or per-operation XML. It returns strResult with "0" when the
    ''' operation lookup fails, strh with "2" (M) or "3" (V) when the group has no rows, and strh
    ''' with "0" when a message table comes back. On success it returns strSOprID, holding one XML
    ''' string per operation. It returns Nothing when the operation list parses to no tables.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String()
        Try
            ' inttk is the HdrUnqID counter. It starts at 1, grows each time a row's TxnID differs
            ' from the previous row's, and is not reset between operations.
            Dim inttk As Integer = 1
            Dim inthd As Integer = 1 ''intitialsing the indexes
            Dim intMainCount As Integer = 0
            ' intDum is 0. It serves as the row index into the filtered view, so the first
            ' matching detail line supplies the header-level values. It also tests whether the
            ' current result row is the first one.
            Const intDum As Integer = 0
            ' Running total of TxnAmt for one header row, cleared after each row.
            Dim dblSum As Double
            Dim intdt As Integer
            Dim stri, strh(2), strj(2) As String
            dsDum = New DataSet()
            dsHdrDet = New DataSet()
            dsResult = New DataSet()
            dsHdrUnqDet = New DataSet()
            Dim strMsg As String
            Dim i, j, strInsGrpSlNo As Integer
            Dim dvByDetID As DataView
            Dim DR, HdrUnqDr As DataRow
            ' Only these four operations take the operation and instrument group from the screen
            ' header. Other operations use the stroprID and strInsGrp already held.
            If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Or strOperation = "H" Then
                HdrUnqDr = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)
                stroprID = HdrUnqDr.Item("OprID")
                strInsGrp = HdrUnqDr.Item("InsGrpID")
                ' strIsHis maps H to "Y", V to "V" and anything else to "N", and is passed to the
                ' detail select.
                strIsHis = "N"
                HdrUnqDr = Nothing
                If strOperation = "H" Then
                    strIsHis = "Y"
                ElseIf strOperation = "V" Then
                    strIsHis = "V"
                Else
                    strIsHis = "N"
                End If
                strIsIDH = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ChkForIDH")
                ' The Finally block closes this connection on every exit, including the early
                ' returns.
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                If Not stroprID = "" Then
                    ' In this code a "-1" result from the data layer means success.
                    strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                    If strResult(0) = "-1" Then
                        dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        ' If the XML yields no tables, product, operation name and appropriation
                        ' flag are cleared. If it yields tables but no rows, the fields keep their
                        ' old values.
                        If Not dsDum.Tables.Count = 0 Then
                            If Not dsDum.Tables(0).Rows.Count = 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                ' For these four menu IDs the display field DOprID also shows the
                                ' operation name.
                                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                End If
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                            End If
                        Else
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = ""
                            If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = ""
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = ""
                            End If
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If
                        strResult(0) = "-1"
                    Else
                        ' Any result other than "-1" is treated as an invalid operation. The code
                        ' raises V002 on OprID and returns "0" at once, so no group data is
                        ' fetched.
                        FnTaskGroup(dsCsh, "TXTOprID", ChrW(0), ChrW(0), ChrW(0), ChrW(0), "Y"c, "TXTOprID", False)
                        strResult(0) = "0"
                        ''So that method should not go to stored procedure again
                        ''It has to return from here only
                        strMsg = objXMLMsg.FnGetMsg("V002", strLang, "OprID", "CSH_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsg, "")
                        Return strResult
                    End If
                End If
            End If
            ' Gives dsResult a fixed ITEMDET layout before the lookup. FnInitResultDS replaces it
            ' again for each operation.
            Call FnInitBsnOprDS()
            Dim dsBsnsOpr As New DataSet()
            strh = objDalTxn.Fn_CSH_sCSelOprtnIDVInsGID(strUniqueID, strOprBrID, strInsGrp, strOperation, strIsIDH, strBusnDt)
            ' A "0" result means no rows for the group. M turns it into "2" and V into "3", and
            ' both approve without rejecting. Other operations go on to parse strh(1).
            If strh(0) = "0" And strOperation = "M" Then
                strh(0) = "2" ''form 2 that no garanteed items for modifcn approval..
                strApprove = "Y"
                strReject = "N"
                Return strh
            ElseIf strh(0) = "0" And strOperation = "V" Then 'Added for VO
                strh(0) = "3"
                strApprove = "Y"
                strReject = "N"
                Return strh
            End If
            dsBsnsOpr = objTdll.FnXMLToDS(strh(1), "")
            If Not dsBsnsOpr.Tables.Count = 0 Then
                ' A MSG column marks a message reply instead of data. The method returns "0" with
                ' both the approve and reject flags set to N.
                If dsBsnsOpr.Tables(0).Columns.Contains("MSG") Then
                    strh(0) = "0"
                    strApprove = "N"
                    strReject = "N"
                    Return strh
                End If
                ' One slot per operation row, filled in the same order as the loop below. It
                ' becomes the successful return value.
                Dim strSOprID(dsBsnsOpr.Tables(0).Rows.Count - 1) As String
                strh = objDalTxn.Fn_CSH_sFetchRecdStat(strUniqueID, strOprBrID, strInsGrp, strBusnDt, strIsIDH)

                'Added on 14/11/2017
                If Not strh(0) = "0" Then
                    dsDum = objTdll.FnXMLToDS(strh(1), "")
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                End If

                For intl = 0 To dsBsnsOpr.Tables(0).Rows.Count - 1

                    ' The first column of each operation row becomes the current stroprID.
                    ' FnInitResultDS and the detail select both depend on it.
                    stroprID = dsBsnsOpr.Tables(0).Rows(intl)(0)

                    ' Must follow the stroprID assignment. FnInitResultDS fetches that operation's
                    ' options to build one amount column per GL head.
                    Call FnInitResultDS()
                    ' Table 0 of the reply holds the detail lines. Table 1 holds one row per
                    ' InsGrpSlNo, and each of those produces one result row.
                    strh = objDalTxn.Fn_CSH_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, strIsIDH, strInsGrp, strIsHis, "", "")
                    dsHdrDet = objTdll.FnXMLToDS(strh(1), "")
                    If Not dsHdrDet.Tables.Count = 0 Then
                        ' A Msg column means no data. dsResult then stays empty but is still
                        ' serialised below.
                        If Not dsHdrDet.Tables(0).Columns.Contains("Msg") Then

                            i = 1 '' declare it as 1 coz the dr 1st element is zero row(0) we started with that based on prd id
                            j = 0 ''declare it as zero coz the dr mew 1st element is zero row(0) we started with tht based on prd id

                            For inthd = 0 To dsHdrDet.Tables(1).Rows.Count - 1

                                dvByDetID = New DataView(dsHdrDet.Tables(0)) ''row(0) which u r getin gid is hdr
                                ' The filter is set on the table's DefaultView, and every read
                                ' below goes through dvByDetID.Table.DefaultView. Each pass
                                ' therefore sees only the lines of the current InsGrpSlNo. For
                                ' example, with serials 1 and 2 and three lines for serial 1, the
                                ' first pass reads those three lines.
                                dvByDetID.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsHdrDet.Tables(1).Rows(inthd)("InsGrpSlNo") & "'"
                                dvByDetID.RowStateFilter = DataViewRowState.ModifiedCurrent

                                ''for all hd detls.. except detail id..diff hd unq in h eader side
                                ''new row by ref to dr
                                DR = dsResult.Tables(0).NewRow
                                ' The row is added before it is filled. Each pass adds exactly one
                                ' row, so intMainCount is its index.
                                dsResult.Tables(0).Rows.Add(DR)
                                With dsResult.Tables(0).Rows(intMainCount)
                                    .Item("HeadName") = dvByDetID.Table.DefaultView(intDum)("SetlmntName")
                                    .Item("OprID") = dvByDetID.Table.DefaultView(intDum).Item("OprID")
                                    ' Each row overwrites the screen header's OprID, so after the
                                    ' loop the header holds the last row's value.
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = dvByDetID.Table.DefaultView(intDum).Item("OprID")
                                    If strMnuId = "HM4" Or strMnuId = "HM4_ABB" Then
                                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = dvByDetID.Table.DefaultView(intDum).Item("AcctID")
                                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvByDetID.Table.DefaultView(intDum).Item("AcctName")
                                    End If
                                    ' AppropReq is forced to Y once any detail row has been
                                    ' loaded.
                                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = "Y"
                                    ' For HM6 and HM7 the account ID and transaction account
                                    ' number are swapped between the two columns.
                                    If strMnuId = "HM6" Or strMnuId = "HM7" Then ' Added For reversal
                                        .Item("AcctID") = dvByDetID.Table.DefaultView(intDum).Item("TxnAcctNo") 'Changed from account ID to txt account no for presentation
                                        .Item("TxnACNo") = dvByDetID.Table.DefaultView(intDum).Item("AcctID")
                                    Else
                                        .Item("AcctID") = dvByDetID.Table.DefaultView(intDum).Item("AcctID")
                                        .Item("TxnACNo") = dvByDetID.Table.DefaultView(intDum).Item("TxnAcctNo") 'Changed from account ID to txt account no for presentation
                                    End If

                                    ''till this pt shd be done for all items inside hd as normal line level of they coming
                                    ''instead of cr only 1 transaction can be made , so coz of that only allowiong single transaction so no need for token here 
                                    .Item("AOprtnID") = dvByDetID.Table.DefaultView(intDum).Item("AOprtnID")

                                    ''as only 1 transaction option this will b ommited in futur coz we donot wnt to show the same token id
                                    .Item("TxnBranch") = dvByDetID.Table.DefaultView(intDum).Item("TxnBrID")
                                    .Item("TxnProduct") = dvByDetID.Table.DefaultView(intDum).Item("TxnPrdID")
                                    .Item("TxnJVNo") = dvByDetID.Table.DefaultView(intDum).Item("TxnJVNo")
                                    strJVNo = dvByDetID.Table.DefaultView(intDum).Item("TxnJVNo")
                                    .Item("TxnChqNo") = dvByDetID.Table.DefaultView(intDum).Item("InstrNo") 'dt.column copy(Check)into table
                                    ' A null InstrDt becomes an empty string, because converting
                                    ' DBNull to a string yields String.Empty.
                                    If dvByDetID.Table.DefaultView(intDum).Item("InstrDt") Is DBNull.Value Then
                                        .Item("TxnChqDt") = Convert.ToString(dvByDetID.Table.DefaultView(intDum).Item("InstrDt"), cul)
                                    Else
                                        .Item("TxnChqDt") = dvByDetID.Table.DefaultView(intDum).Item("InstrDt")
                                    End If

                                    .Item("TxnDraweeBnk") = dvByDetID.Table.DefaultView(intDum).Item("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvByDetID.Table.DefaultView(intDum).Item("DrawnBr")
                                    .Item("TxnInFavour") = "" ''from multicy
                                    .Item("GLType") = dvByDetID.Table.DefaultView(intDum).Item("GLHeadIdCD")
                                    .Item("GLHead") = dvByDetID.Table.DefaultView(intDum).Item("GLHead")

                                    ' Null value and availability dates are stored as empty
                                    ' strings.
                                    If dvByDetID.Table.DefaultView(intDum).Item("ValueDt") Is DBNull.Value Then
                                        .Item("ValueDt") = ""
                                    Else
                                        .Item("ValueDt") = dvByDetID.Table.DefaultView(intDum).Item("ValueDt")
                                    End If
                                    If dvByDetID.Table.DefaultView(intDum).Item("AvailDt") Is DBNull.Value Then
                                        .Item("AvailDt") = ""
                                    Else
                                        .Item("AvailDt") = dvByDetID.Table.DefaultView(intDum).Item("AvailDt")
                                    End If

                                    .Item("Narration") = dvByDetID.Table.DefaultView(intDum).Item("Narration")
                                    .Item("Option") = dvByDetID.Table.DefaultView(intDum).Item("SetGLHeadID")
                                    .Item("PKID") = dvByDetID.Table.DefaultView(intDum).Item("PK_ID")
                                    .Item("IDHID") = dvByDetID.Table.DefaultView(intDum).Item("IDHID")
                                    .Item("AutoCr") = dvByDetID.Table.DefaultView(intDum).Item("AutoCr")
                                    ' Purpose is copied only when the detail table has that
                                    ' column. Otherwise the result column stays unset.
                                    If dsHdrDet.Tables(0).Columns.Contains("Purpose") Then
                                        .Item("Purpose") = dvByDetID.Table.DefaultView(intDum).Item("Purpose")
                                    End If
                                    .Item("GLHeadGrp") = dvByDetID.Table.DefaultView(intDum).Item("GLHeadGrp")
                                    .Item("VchType") = dvByDetID.Table.DefaultView(intDum).Item("VchType")

                                    ' Rows of the same transaction share a HdrUnqID. TxnIDs A, A,
                                    ' B give 1, 1, 2. A row with TmpVch Y that follows a row whose
                                    ' Purpose is Auto takes the previous ID even if its TxnID
                                    ' differs. Because inttk was already incremented, the sequence
                                    ' A(Auto), B(TmpVch Y), C gives 1, 1, 3.
                                    If intMainCount = intDum Then
                                        .Item("HdrUnqID") = inttk ''in 1st statement take it as the first number in the main ds in edit det 
                                    Else
                                        If dvByDetID.Table.DefaultView(intDum).Item("TxnID") = dsResult.Tables(0).Rows(intMainCount - 1)("TxnID") Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(intMainCount - 1)("HdrUnqID")
                                        Else
                                            inttk = inttk + 1 '''since first row created and unq id there no need tht time ..2 nd rowonwards hd unq shd be changd based n new transactn
                                            .Item("HdrUnqID") = inttk
                                        End If
                                        If dsResult.Tables(0).Rows(intMainCount - 1)("Purpose") = "Auto" And dvByDetID.Table.DefaultView(intDum).Item("TmpVch") = "Y" Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(intMainCount - 1)("HdrUnqID")
                                        End If
                                    End If
                                    .Item("InsGrpSlNo") = dvByDetID.Table.DefaultView(intDum).Item("InsGrpSlNo")
                                    .Item("IsIDH") = dvByDetID.Table.DefaultView(intDum).Item("IsIDH")
                                    .Item("GrdRecStatus") = dvByDetID.Table.DefaultView(intDum).Item("GrdRecStatus")
                                    .Item("TokenNo") = dvByDetID.Table.DefaultView(intDum).Item("TokenNo") ''All entries in a attributes have token = 1 since I only allow to reverse whole instr grp no token level reversal
                                    .Item("TmpVch") = dvByDetID.Table.DefaultView(intDum).Item("TmpVch")
                                    .Item("CyID") = dvByDetID.Table.DefaultView(intDum).Item("CyID")
                                    .Item("TxnID") = dvByDetID.Table.DefaultView(intDum).Item("TxnID")
                                    .Item("FASTxnID") = ""
                                    .Item("BrID") = dvByDetID.Table.DefaultView(intDum).Item("BrID")
                                    .Item("PrdID") = dvByDetID.Table.DefaultView(intDum).Item("PrdID")
                                    .Item("OprtnName") = dvByDetID.Table.DefaultView(intDum).Item("OprtnName")
                                    ' An empty cashier ID falls back to the screen header's
                                    ' cashier. strCshrID ends up holding the last row's value.
                                    If dvByDetID.Table.DefaultView(intDum).Item("CshrID") = "" Then
                                        .Item("CshrID") = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                        strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                    Else
                                        .Item("CshrID") = dvByDetID.Table.DefaultView(intDum).Item("CshrID")
                                        strCshrID = dvByDetID.Table.DefaultView(intDum).Item("CshrID")
                                    End If
                                    .Item("InsGrpID") = dvByDetID.Table.DefaultView(intDum).Item("InsGrpID")
                                    ' The approve and reject flags are overwritten by each row, so
                                    ' the last row's values win.
                                    strApprove = dvByDetID.Table.DefaultView(intDum).Item("Approve")
                                    strReject = dvByDetID.Table.DefaultView(intDum).Item("Reject")

                                    ' Sums TxnAmt over every line in the filtered view. TxnAmount
                                    ' is rewritten on each pass, so it ends as the total. Each
                                    ' line's amount also goes into the column named by its
                                    ' GLHeadName. Lines of 100 under X and 50 under Y give
                                    ' TxnAmount 150, X 100 and Y 50. A repeated GLHeadName keeps
                                    ' only the later amount.
                                    For inti = 0 To dvByDetID.Table.DefaultView.Count - 1
                                        dblSum = dblSum + CDbl(dvByDetID.Table.DefaultView.Item(inti).Item("TxnAmt"))
                                        .Item("TxnAmount") = dblSum
                                        .Item(dvByDetID.Table.DefaultView(inti).Item("GLHeadName")) = dvByDetID.Table.DefaultView(inti).Item("TxnAmt")
                                    Next inti
                                End With

                                dblSum = 0
                                intMainCount = intMainCount + 1 ''no of hd removed(old dtl without new line dtls)

                                ' Called once per header row with the same filtered view.
                                Call FnFetchAppropDetEdit(dvByDetID) ''tht df creates new cntrl and row(0) and data added is treated as row(1)..

                            Next inthd

                        End If

                    End If
                    ' Reset so the next operation's rows index from 0 in its fresh dsResult.
                    intMainCount = 0
                    ' strBsnsXML is a field that is not cleared here. Each operation's XML is
                    ' appended with a pipe separator, so two operations give "xml1|xml2".
                    If strBsnsXML <> "" Then
                        strBsnsXML = strBsnsXML & "|" & objTdll.FnXMLInAttrFrmt(dsResult)  ''Based on main stored pr to identify the common hd xml
                    Else
                        strBsnsXML = objTdll.FnXMLInAttrFrmt(dsResult)
                    End If

                    ' The same XML is kept per operation, in row order, for the return value.
                    strSOprID(intl) = objTdll.FnXMLInAttrFrmt(dsResult)

                Next intl

                ' The joined XML of all operations is stored on the control row for the screen.
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                Return strSOprID

            End If
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
        ' Reached only when the operation list parses to no tables.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives dsResult a single ITEMDET table with seven fixed string columns and empties dsHdrDet.
    ''' No value is assigned, so it returns Nothing.
    ''' </summary>
    Private Function FnInitBsnOprDS()
        Try
            Dim strResult(2) As String
            Dim oDataColCol As DataColumnCollection
            dsResult = New DataSet()
            dsResult.Tables.Add("ITEMDET") ''for onlyfor task details
            oDataColCol = dsResult.Tables(0).Columns
            dsHdrDet = New DataSet()
            With oDataColCol
                .Add("AcctNo", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("Amount", System.Type.GetType("System.String"))
                .Add("Cy", System.Type.GetType("System.String"))
                .Add("XMLStr", System.Type.GetType("System.String"))
                .Add("OprtnID", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds dsResult for the current stroprID. It adds one string column per GL head from the
    ''' operation's options, between TxnAmount and AOprtnID, and FnGetTxnDetForEdit writes per-line
    ''' amounts into these columns. A repeated GLHeadName would make Columns.Add throw.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim strResult(2) As String
            Dim oDataColCol As DataColumnCollection
            Dim intI As Integer
            dsResult = New DataSet()
            dsResult.Tables.Add("ITEMDET") ''for onlyfor task details
            oDataColCol = dsResult.Tables(0).Columns
            dsHdrDet = New DataSet()
            ' Reads stroprID, strMnuId and strOprBrID, so these must be set before the call.
            ' dsHdrDet is overwritten here, before FnGetTxnDetForEdit refills it.
            strResult = objDalTxn.Fn_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID)
            dsHdrDet = objTdll.FnXMLToDS(strResult(1), "")
            With oDataColCol
                .Add("HeadName", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("TxnAmount", System.Type.GetType("System.String"))
                For intI = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add((dsHdrDet.Tables(0).Rows(intI)("GLHeadName")), System.Type.GetType("System.String"))
                Next intI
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
                .Add("Purpose", System.Type.GetType("System.String"))
                .Add("GLHeadGrp", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                .Add("IsIDH", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                ' TokenNo is the only integer column; all the others hold strings.
                .Add("TokenNo", System.Type.GetType("System.Int32"))
                .Add("TmpVch", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("OprtnName", System.Type.GetType("System.String"))
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("CshrID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen data as a draft in one transaction. It returns "-1" and success message
    ''' P005 after a commit, or "0" and process message P026 after a rollback. In both cases element
    ''' 1 holds the screen XML including the message.
    ''' </summary>
    Private Function FnInsertDraft(ByVal strXML As String)
        Try
            Dim strResult(2) As String
            ' Parses the incoming screen XML into dsCsh, ColnEntVar and StrErrMsg before anything
            ' is saved.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            ' The draft write runs under a RepeatableRead transaction on a newly opened
            ' connection.
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            ' Marks that a transaction is open, so the Catch block rolls back only in that case.
            strTxnFlg = "Y"
            With objDraft
                .FnInitComp()
                ' An empty draft key means no draft exists yet, so a new one is inserted.
                ' Otherwise the existing draft with that key is updated with the current dsCsh
                ' XML.
                If dsCsh.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    strResult = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsCsh), strUserID, strLogDt)
                Else
                    strResult = .FnUpdateDraft(strUniqueID, dsCsh.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsCsh), strUserID, strLogDt)
                End If
            End With
            ' A "0" result from the draft call is treated as failure.
            If strResult(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strResult(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strResult(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
            End If
            Return strResult
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            ' Rethrows after any rollback, and the Finally block still closes the connection.
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
End Class
End Namespace
