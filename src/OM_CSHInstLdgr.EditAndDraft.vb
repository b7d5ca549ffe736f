' Loads an instrument ledger group for editing and saves the screen's state as a draft.
' FnGetTxnDetForEdit resolves the product and operation for the header row and lists the group's
' operations. For each operation, FnInitResultDS builds a result table, and one row is filled per
' InsGrpSlNo. Each table is turned into XML, both per operation and joined with "|" into the BOXML
' control field. The methods share class fields: dsCsh, dsResult, dsHdrDet, strBsnsXML,
' strApprove/strReject and the connection keyed by strUniqueID. FnInsertDraft parses screen XML
' into dsCsh and inserts or updates a draft inside a transaction, using "-1" for success and "0"
' for failure.
Imports System.Data.SqlClient
Imports System.Xml.Xsl
Imports System.Type
Imports System.TypeCode
Imports System.Convert
Imports System.Globalization


Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTDraft
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config

Namespace OM

    Partial Public Class OM_CSHInstLdgr


#Region "************* PICK A RECORD FOR EDIT*****************"

        ''' <summary>
        ''' Returns one of three shapes. A status array uses "0" for no data or a failed check, "2"
        ''' for M with nothing found and "3" for V with nothing found. The operations-list result is
        ''' returned as it stands. On success, the array holds one result-table XML per operation,
        ''' with no status element.
        ''' </summary>
        Private Function FnGetTxnDetForEdit() As String()
            Try
                Dim TotAmt As Double
                Dim ii As Integer
                Dim k As Integer = 1
                Dim intRow As Integer
                Dim l As Integer = 1
                Dim m As Integer = 0
                Dim vFetchDet(2) As String

                Dim strTermAcctNo As String
                Dim vstrXMLDtls(2) As String
                dsDum = New DataSet()
                dsHdrDet = New DataSet
                dsResult = New DataSet
                dsHdrUnqDet = New DataSet

                ' Only M, U, V and H refresh the operation and group from the header row. Other
                ' operations use the values already in the fields.
                If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Or strOperation = "H" Then
                    With dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)
                        stroprID = .Item("OprID")
                        strInsGrp = .Item("InsGrpID")
                        strIsHis = "N"
                    End With
                    If strOperation = "H" Then
                        strIsHis = "Y"
                    ElseIf strOperation = "V" Then
                        strIsHis = "V"
                    Else
                        strIsHis = "N"
                    End If
                    ' ChkForIDH from the control row is sent to each group, status and detail
                    ' query that follows.
                    strIsIDH = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ChkForIDH")
                    ' The connection is opened only on this branch. The Finally closes it on every
                    ' exit, including the early returns.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    ' With a blank OprID the lookup is skipped, and PrdID, OprtnName and AppropReq
                    ' keep their current values.
                    If Not stroprID = "" Then

                        strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        ' "-1" means the lookup ran. If it ran but found no row, the product, name
                        ' and appropriation fields are blanked rather than left stale.
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                            If Not dsDum.Tables.Count = 0 AndAlso Not dsDum.Tables(0).Rows.Count = 0 Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                ' Only the HM4/HM5 menus (and their _ABB forms) also show the
                                ' operation name in DOprID and clear DAcctID when nothing is
                                ' found.
                                If strMnuId = "HM4" Or strMnuId = "HM5" Or _
                                    strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = dsDum.Tables(0).Rows(0).Item("OprtnName")
                                End If
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                            Else
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnName") = ""

                                If strMnuId = "HM4" Or strMnuId = "HM5" Or _
                                        strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DOprID") = ""
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = ""
                                End If
                                dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                            End If
                            strResult(0) = "-1"
                        Else
                            ' The lookup failed: FnTaskGroup is called for TXTOprID, message V002
                            ' is appended to StrErrMsg, and "0" is returned before any group data
                            ' is read.
                            Call FnTaskGroup(dsCsh, "TXTOprID", ChrW(0), ChrW(0), ChrW(0), ChrW(0), "Y"c, "TXTOprID", False)
                            strResult(0) = "0"
                            Dim strXMLStr, strXMLCaption As String
                            strXMLStr = objXMLMsg.FnGetMsg("V002", strLang, "OprID", "CSH_tInstLdgrHdr", ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strXMLStr, "")
                            Return strResult
                        End If
                    End If

                End If
                ' Resets dsResult to a fixed seven-column table and empties dsHdrDet.
                ' FnInitResultDS replaces both again for each operation row.
                FnInitBsnOprDS()
                Dim cntRows As Integer
                Dim dsTemp As New DataSet
                Dim strXMLArr() As String
                ' Lists the operations belonging to group strInsGrp on strBusnDt.
                strXMLArr = objDalTxn.Fn_CSH_sCSelOprtnIDVInsGID(strUniqueID, strOprBrID, strInsGrp, strOperation, strIsIDH, strBusnDt)
                ' Only M and V turn an empty list into their own codes, with approve set to Y. For
                ' any other operation a "0" result continues and its XML is parsed.
                If strXMLArr(0) = "0" And strOperation = "M" Then
                    strXMLArr(0) = "2"
                    strApprove = "Y"
                    strReject = "N"
                    Return strXMLArr
                ElseIf strXMLArr(0) = "0" And strOperation = "V" Then
                    strXMLArr(0) = "3"
                    strApprove = "Y"
                    strReject = "N"
                    Return strXMLArr
                End If

                dsTemp = objTdll.FnXMLToDS(strXMLArr(1), "")
                ' If the XML gives no tables, control falls through to the final Return of this
                ' list result.
                If Not dsTemp.Tables.Count = 0 Then
                    ' An MSG column marks a no-data reply, so approve and reject are both cleared.
                    If dsTemp.Tables(0).Columns.Contains("MSG") Then
                        strXMLArr(0) = "0"
                        strApprove = "N"
                        strReject = "N"
                        Return strXMLArr
                    End If

                    ' One slot per listed operation. vStrArray(intl) receives that operation's
                    ' result XML.
                    Dim vStrArray(dsTemp.Tables(0).Rows.Count - 1) As String

                    ' The status query's first row alone feeds the modified-status, modified-by
                    ' and modified-date entries in ColnEntVar.
                    strXMLArr = objDalTxn.Fn_CSH_sFetchRecdStat(strUniqueID, strOprBrID, strInsGrp, strBusnDt, strIsIDH)

                    If Not strXMLArr(0) = "0" Then
                        dsDum = objTdll.FnXMLToDS(strXMLArr(1), "")
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    For intl = 0 To dsTemp.Tables(0).Rows.Count - 1
                        ' The first column of each listed row is the OprID. It must be set before
                        ' FnInitResultDS, which loads that operation's GL head columns.
                        stroprID = dsTemp.Tables(0).Rows(intl)(0)
                        FnInitResultDS()
                        strXMLArr = objDalTxn.Fn_CSH_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, strIsIDH, strInsGrp, strIsHis, "", "")
                        ' This overwrites the GL-head options set that FnInitResultDS left in
                        ' dsHdrDet. The columns it built remain.
                        dsHdrDet = objTdll.FnXMLToDS(strXMLArr(1), "")

                        If Not dsHdrDet.Tables.Count = 0 Then
                            If Not dsHdrDet.Tables(0).Columns.Contains("Msg") Then
                                Dim vdvRecRow As DataView
                                Dim drRowItemDet As DataRow

                                ' Table l (1) lists the InsGrpSlNo values and table m (0) holds
                                ' the posting legs. Each InsGrpSlNo gives one result row.
                                For intRow = 0 To dsHdrDet.Tables(l).Rows.Count - 1

                                    vdvRecRow = New DataView(dsHdrDet.Tables(m))
                                    ' The RowFilter is set on the table's shared DefaultView, and
                                    ' every read below goes through that view. Its first row
                                    ' supplies the header fields, and all of its rows supply the
                                    ' amounts.
                                    vdvRecRow.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsHdrDet.Tables(l).Rows(intRow).Item("InsGrpSlNo") & "'"
                                    vdvRecRow.RowStateFilter = DataViewRowState.ModifiedCurrent
                                    '' HEADER ENTRY
                                    drRowItemDet = dsResult.Tables(0).NewRow()
                                    dsResult.Tables(0).Rows.Add(drRowItemDet)
                                    ' ii equals the index of the row just added, because both ii
                                    ' and dsResult are reset for each operation.
                                    With dsResult.Tables(0).Rows(ii)


                                        .Item("HeadName") = vdvRecRow.Table.DefaultView(0).Item("SetlmntName")
                                        .Item("OprID") = vdvRecRow.Table.DefaultView(0).Item("OprID")
                                        ' The dsCsh header row is overwritten for every result
                                        ' row, so the last row processed decides OprID, AppropReq
                                        ' and the HM4 account fields.
                                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = vdvRecRow.Table.DefaultView(0).Item("OprID")
                                        If strMnuId = "HM4" Or strMnuId = "HM4_ABB" Then
                                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = vdvRecRow.Table.DefaultView(0).Item("AcctID")
                                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("DAcctID") = vdvRecRow.Table.DefaultView(0).Item("AcctName")
                                        End If
                                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = "Y"

                                        ' HM6/HM7 store the source's TxnAcctNo as AcctID and its
                                        ' AcctID as TxnACNo. All other menus keep them unswapped.
                                        If strMnuId = "HM6" Or strMnuId = "HM7" Then
                                            .Item("AcctID") = vdvRecRow.Table.DefaultView(0).Item("TxnAcctNo")
                                            .Item("TxnACNo") = vdvRecRow.Table.DefaultView(0).Item("AcctID")
                                        Else
                                            .Item("AcctID") = vdvRecRow.Table.DefaultView(0).Item("AcctID")
                                            .Item("TxnACNo") = vdvRecRow.Table.DefaultView(0).Item("TxnAcctNo")
                                        End If
                                        .Item("AOprtnID") = vdvRecRow.Table.DefaultView(0).Item("AOprtnID")
                                        .Item("TxnBranch") = vdvRecRow.Table.DefaultView(0).Item("TxnBrID")
                                        .Item("TxnProduct") = vdvRecRow.Table.DefaultView(0).Item("TxnPrdID")
                                        .Item("TxnJVNo") = vdvRecRow.Table.DefaultView(0).Item("TxnJVNo")
                                        strJVNo = vdvRecRow.Table.DefaultView(0).Item("TxnJVNo")
                                        .Item("TxnChqNo") = vdvRecRow.Table.DefaultView(0).Item("InstrNo")

                                        ' Convert.ToString on DBNull gives an empty string, so a
                                        ' missing instrument date ends up as "", like ValueDt and
                                        ' AvailDt below.
                                        If vdvRecRow.Table.DefaultView(0).Item("InstrDt") Is System.DBNull.Value Then
                                            .Item("TxnChqDt") = Convert.ToString(vdvRecRow.Table.DefaultView(0).Item("InstrDt"), cul)
                                        Else
                                            .Item("TxnChqDt") = vdvRecRow.Table.DefaultView(0).Item("InstrDt")
                                        End If

                                        .Item("TxnDraweeBnk") = vdvRecRow.Table.DefaultView(0).Item("DrawnBnk")
                                        .Item("TxnDraweeBrn") = vdvRecRow.Table.DefaultView(0).Item("DrawnBr")
                                        .Item("TxnInFavour") = ""
                                        .Item("GLType") = vdvRecRow.Table.DefaultView(0).Item("GLHeadIdCD")
                                        .Item("GLHead") = vdvRecRow.Table.DefaultView(0).Item("GLHead")


                                        If vdvRecRow.Table.DefaultView(0).Item("ValueDt") Is System.DBNull.Value Then
                                            .Item("ValueDt") = ""
                                        Else
                                            .Item("ValueDt") = vdvRecRow.Table.DefaultView(0).Item("ValueDt")
                                        End If

                                        If vdvRecRow.Table.DefaultView(0).Item("AvailDt") Is System.DBNull.Value Then
                                            .Item("AvailDt") = ""
                                        Else
                                            .Item("AvailDt") = vdvRecRow.Table.DefaultView(0).Item("AvailDt")
                                        End If

                                        .Item("Narration") = vdvRecRow.Table.DefaultView(0).Item("Narration")
                                        .Item("Option") = vdvRecRow.Table.DefaultView(0).Item("SetGLHeadID")
                                        .Item("PKID") = vdvRecRow.Table.DefaultView(0).Item("PK_ID")
                                        .Item("IDHID") = vdvRecRow.Table.DefaultView(0).Item("IDHID")
                                        .Item("AutoCr") = vdvRecRow.Table.DefaultView(0).Item("AutoCr")
                                        If dsHdrDet.Tables(m).Columns.Contains("Purpose") Then
                                            .Item("Purpose") = vdvRecRow.Table.DefaultView(0).Item("Purpose")
                                        End If
                                        .Item("GLHeadGrp") = vdvRecRow.Table.DefaultView(0).Item("GLHeadGrp")
                                        .Item("VchType") = vdvRecRow.Table.DefaultView(0).Item("VchType")
                                        ' Rows are grouped by HdrUnqID. Consecutive rows with the
                                        ' same TxnID share a number, and a new TxnID takes the
                                        ' next one. For example, TxnIDs A, A, B give 1, 1, 2. k is
                                        ' not reset between operations, and each operation's first
                                        ' row takes the next number, so it keeps going across the
                                        ' whole group.
                                        If ii = 0 Then
                                            If intl > 0 Then k = k + 1
                                            .Item("HdrUnqID") = k
                                        Else
                                            If vdvRecRow.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(ii - 1).Item("TxnID") Then
                                                .Item("HdrUnqID") = dsResult.Tables(0).Rows(ii - 1).Item("HdrUnqID")
                                            Else
                                                k = k + 1
                                                .Item("HdrUnqID") = k
                                            End If
                                            ' An Auto row followed by a TmpVch "Y" row keeps them
                                            ' in one group, even after k has moved on. Example:
                                            ' the previous row is Auto in group 2 and this TxnID
                                            ' differs, so k becomes 3 but this row takes 2. The
                                            ' next new TxnID then gets 4.
                                            If dsResult.Tables(0).Rows(ii - 1).Item("Purpose").ToString() = "Auto" And vdvRecRow.Table.DefaultView(0).Item("TmpVch").ToString() = "Y" Then
                                                .Item("HdrUnqID") = dsResult.Tables(0).Rows(ii - 1).Item("HdrUnqID")
                                            End If
                                        End If
                                        .Item("InsGrpSlNo") = vdvRecRow.Table.DefaultView(0).Item("InsGrpSlNo")
                                        .Item("IsIDH") = vdvRecRow.Table.DefaultView(0).Item("IsIDH")
                                        .Item("GrdRecStatus") = vdvRecRow.Table.DefaultView(0).Item("GrdRecStatus")
                                        .Item("TokenNo") = vdvRecRow.Table.DefaultView(0).Item("TokenNo")
                                        .Item("TmpVch") = vdvRecRow.Table.DefaultView(0).Item("TmpVch")
                                        .Item("CyID") = vdvRecRow.Table.DefaultView(0).Item("CyID")
                                        .Item("TxnID") = vdvRecRow.Table.DefaultView(0).Item("TxnID")
                                        .Item("FASTxnID") = ""
                                        .Item("BrID") = vdvRecRow.Table.DefaultView(0).Item("BrID")
                                        .Item("PrdID") = vdvRecRow.Table.DefaultView(0).Item("PrdID")
                                        .Item("OprtnName") = vdvRecRow.Table.DefaultView(0).Item("OprtnName")
                                        ' A blank CshrID on the leg falls back to the header's
                                        ' cashier. strCshrID then follows the last row processed.
                                        If vdvRecRow.Table.DefaultView(0).Item("CshrID") = "" Then
                                            .Item("CshrID") = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                            strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                                        Else
                                            .Item("CshrID") = vdvRecRow.Table.DefaultView(0).Item("CshrID")
                                            strCshrID = vdvRecRow.Table.DefaultView(0).Item("CshrID")
                                        End If
                                        .Item("InsGrpID") = vdvRecRow.Table.DefaultView(0).Item("InsGrpID")
                                        ' Approve and Reject are overwritten for each row, so the
                                        ' last row of the last operation decides them.
                                        strApprove = vdvRecRow.Table.DefaultView(0).Item("Approve")
                                        strReject = vdvRecRow.Table.DefaultView(0).Item("Reject")

                                        ' Legs of one InsGrpSlNo are summed into TxnAmount, which
                                        ' ends as the total. Example: legs of 100 and 50 give
                                        ' "150".
                                        For inti = 0 To vdvRecRow.Table.DefaultView.Count - 1
                                            TotAmt = TotAmt + vdvRecRow.Table.DefaultView(inti).Item("TxnAmt")
                                            .Item("TxnAmount") = TotAmt
                                            ' Each leg's amount goes into the column named by its
                                            ' GLHeadName. That column must exist among those
                                            ' FnInitResultDS added for this operation.
                                            .Item(vdvRecRow.Table.DefaultView(inti).Item("GLHeadName")) = vdvRecRow.Table.DefaultView(inti).Item("TxnAmt")
                                        Next
                                    End With
                                    ' The running total is cleared so the next InsGrpSlNo starts
                                    ' from zero.
                                    TotAmt = 0
                                    ii = ii + 1

                                    ' Called once the row is complete. The shared DefaultView
                                    ' still carries this InsGrpSlNo's filter.
                                    Call FnFetchAppropDetEdit(vdvRecRow)
                                Next

                            End If
                        End If
                        ' Restarts row indexing for the fresh dsResult of the next operation.
                        ii = 0
                        ' Operations are joined with "|". strBsnsXML is not cleared in this
                        ' method, so the text is appended to whatever it already held.
                        If Not strBsnsXML = "" Then
                            strBsnsXML = strBsnsXML & "|" & objTdll.FnXMLInAttrFrmt(dsResult)
                        Else
                            strBsnsXML = objTdll.FnXMLInAttrFrmt(dsResult)
                        End If
                        vStrArray(intl) = objTdll.FnXMLInAttrFrmt(dsResult)
                    Next
                    ' Stores the pipe-joined XML in the control row's BOXML field.
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                    Return vStrArray
                End If
                Return strXMLArr
            Catch
                Throw
            Finally
                ' Closes the connection on success, early return or rethrown error alike.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Resets dsResult to one ITEMDET table with seven fixed string columns and empties
        ''' dsHdrDet. Columns are added without checks, so it relies on dsResult being new.
        ''' </summary>
        Private Function FnInitBsnOprDS()
            Dim dcNew As DataColumnCollection
            Dim strBOCols() As String
            Dim inti As Integer
            Try
                Dim objType As Type
                ReDim strBOCols(2)
                dsResult = New DataSet()
                dsResult.Tables.Add("ITEMDET")
                dcNew = dsResult.Tables(0).Columns
                dsHdrDet = New DataSet()

                With dcNew
                    .Add("AcctNo", GetType(System.String))
                    .Add("OprID", GetType(System.String))
                    .Add("Amount", GetType(System.String))
                    .Add("Cy", GetType(System.String))
                    .Add("XMLStr", GetType(System.String))
                    .Add("OprtnID", GetType(System.String))

                    .Add("GrdRecStatus", GetType(System.String))
                End With
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds dsResult as ITEMDET for the current stroprID. It has fixed columns plus one
        ''' string column per GL head name returned for that operation, placed between TxnAmount and
        ''' AOprtnID.
        ''' </summary>
        Private Function FnInitResultDS()
            Dim dcNew As DataColumnCollection
            Dim strColName() As String
            Dim inti As Integer
            Try
                Dim objType As Type
                ReDim strColName(2)
                dsResult = New DataSet()
                dsResult.Tables.Add("ITEMDET")
                dcNew = dsResult.Tables(0).Columns
                dsHdrDet = New DataSet()
                ' The options depend on stroprID, strMnuId and strOprBrID, so stroprID must
                ' already hold the operation being loaded.
                strColName = objDalTxn.Fn_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID)
                dsHdrDet = objTdll.FnXMLToDS(strColName(1), "")
                With dcNew
                    '' Add Columns To Datatable
                    .Add("HeadName", GetType(System.String))
                    .Add("OprID", GetType(System.String))
                    .Add("AcctID", GetType(System.String))
                    .Add("TxnAmount", GetType(System.String))
                    ' Each GLHeadName becomes a column name. Names must not repeat or match a
                    ' fixed column, since the column collection rejects duplicate names.
                    For inti = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                        .Add(dsHdrDet.Tables(0).Rows(inti).Item("GLHeadName"), GetType(System.String))
                    Next
                    .Add("AOprtnID", GetType(System.String))
                    .Add("TxnBranch", GetType(System.String))
                    .Add("TxnProduct", GetType(System.String))
                    .Add("TxnACNo", GetType(System.String))
                    .Add("TxnJVNo", GetType(System.String))
                    .Add("TxnChqNo", GetType(System.String))
                    .Add("TxnChqDt", GetType(System.String))
                    .Add("TxnDraweeBnk", GetType(System.String))
                    .Add("TxnDraweeBrn", GetType(System.String))
                    .Add("TxnInFavour", GetType(System.String))
                    .Add("GLType", GetType(System.String))
                    .Add("GLHead", GetType(System.String))
                    .Add("ValueDt", GetType(System.String))
                    .Add("AvailDt", GetType(System.String))
                    .Add("Narration", GetType(System.String))
                    .Add("Option", GetType(System.String))
                    .Add("PKID", GetType(System.String))
                    .Add("IDHID", GetType(System.String))
                    .Add("AutoCr", GetType(System.String))
                    .Add("Purpose", GetType(System.String))
                    .Add("GLHeadGrp", GetType(System.String))
                    .Add("VchType", GetType(System.String))
                    .Add("HdrUnqID", GetType(System.String))
                    .Add("InsGrpSlNo", GetType(System.String))
                    .Add("IsIDH", GetType(System.String))
                    .Add("GrdRecStatus", GetType(System.String))
                    ' TokenNo is the only non-string column. A value assigned to it must convert
                    ' to an integer or be DBNull.
                    .Add("TokenNo", GetType(System.Int32))
                    .Add("TmpVch", GetType(System.String))
                    .Add("TxnID", GetType(System.String))
                    .Add("FASTxnID", GetType(System.String))
                    .Add("BrID", GetType(System.String))
                    .Add("PrdID", GetType(System.String))
                    .Add("OprtnName", GetType(System.String))
                    .Add("CyID", GetType(System.String))
                    .Add("CshrID", GetType(System.String))
                    .Add("InsGrpID", GetType(System.String))
                End With
            Catch
                Throw
            End Try
        End Function

#End Region
#Region "*************DRAFT***********************"

        ''' <summary>
        ''' Saves the whole dsCsh screen dataset as XML in a draft, inside one transaction. Returns
        ''' "-1" with message P005 after a commit, or "0" with P026 after a rollback. In both cases
        ''' element 1 holds the screen XML.
        ''' </summary>
        Private Function FnInsertDraft(ByVal strXML As String)
            Try
                Dim strArr(2) As String
                ' Loads the incoming screen XML into dsCsh and ColnEntVar before anything is
                ' serialized.
                Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID)
                ' Marks the transaction as open so the Catch knows to roll it back.
                strTxnFlg = "Y"
                With objDraft
                    .FnInitComp()
                    ' A blank HDU_PK_ID means no draft exists yet, so one is inserted. Otherwise
                    ' the draft with that id is updated in place.
                    If dsCsh.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                        strArr = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsCsh), strUserID, strLogDt)
                    Else
                        strArr = .FnUpdateDraft(strUniqueID, dsCsh.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsCsh), strUserID, strLogDt)
                    End If
                End With
                ' A "0" from the draft call rolls back every change made in this transaction.
                If strArr(0) = "0" Then
                    Call objTxn.FuncRollbackTransaction(strUniqueID)
                    strArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Else
                    Call objTxn.FuncCommitTransaction(strUniqueID)
                    strArr(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                    strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                End If
                Return strArr
            Catch
                ' Rolls back only when the flag shows a transaction was begun, then rethrows for
                ' the caller.
                If strTxnFlg = "Y" Then Call objTxn.FuncRollbackTransaction(strUniqueID)
                Throw
            Finally
                ' The connection is closed after commit, rollback or error.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

    End Class

End Namespace
