' Loads a cashier instrument-ledger record into the request dataset dsCsh and sends it back as
' response XML in element 1 of a three-element status array. FnFetchForHDU parses the request,
' opens a connection keyed by strUniqueID and branches on strOperation: U reads the unauthorised
' and approval records, H hands off to FnFetchForEdit, and G rebuilds the fields from a saved
' draft. Menus HM4, HM5 and their _ABB forms receive grid XML built by FnGetXMLForGrd. Other menus
' receive raw BOXML, and HM6 and HM7 also get a denomination string. FnGetXMLForGrd writes a
' record count and a per-currency cash summary into TBLCONTROL. So dsCsh must already be loaded
' before it is called.
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTAuthorised
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDocumentation
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTSeqGen
Imports WELNONOFRW.FRW.TTUtils
Imports WELNONO.BL.CASHIERS.Brockers.BL_CashiersBrockers

Namespace OM
    Partial Public Class OM_CSHInstLdgr


#Region "FnFetchForHDU Procedure"
        ''' <summary>
        ''' This function is return response to client after value has been retrieve from DataBase.
        ''' </summary>
        Private Function FnFetchForHDU(ByVal strXml As String) As String()
            Dim strStat() As String
            Try
                ' The connection is registered under strUniqueID and every DAL call below passes
                ' that same key. The Finally block closes it on every path, including when an
                ' exception is rethrown.
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' ReDim gives indexes 0 to 2. Element 0 is the status, where "-1" means success.
                ' If strOperation matches no case, element 0 stays Nothing, which does not equal
                ' "-1", so message 1005 is appended.
                ReDim strStat(2)

                dsApproval = New DataSet
                dsCsh = New DataSet
                ' Every branch writes straight into row 0 of the dsCsh tables without adding rows,
                ' so the parsed request must already contain those tables, each with a row.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, Me.XMLSchema)

                Dim lnCashHdrRowCnt As Integer
                Dim strBusinessDate As String
                Dim strBOXml As String
                Dim strSplit() As String

                Select Case strOperation
                    Case "U"
                        ' When the unauthorised record has a row, its InsGrpID and OprID overwrite
                        ' the values sent by the client.
                        strStat = objDalTxn.Fn_CSH_sCSelUNAuthorisedRec(strUniqueID, strPKID)
                        dsApproval = objTdll.FnXMLToDS(strStat(1), "")

                        With dsApproval
                            If Not (.Tables(0).Rows.Count = 0) Then
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                            End If
                        End With

                        With objApprval
                            strStat = .FnGETUnAuthTXN(strUniqueID, strPKID)
                        End With
                        dsApproval = objTdll.FnXMLToDS(strStat(1), "")
                        ' The status is forced to "0", so branch U counts as failed unless the
                        ' approval row exists and the block below runs to its end.
                        strStat(0) = "0"
                        With dsApproval
                            If Not (.Tables(0).Rows.Count = 0) Then
                                strOprBrID = Me.strOprBrID
                                ' The class fields stroprID and strInsGrp are set from the
                                ' approval row and are then passed to the DAL queries below.
                                stroprID = .Tables(0).Rows(0)("OprtnID")
                                strInsGrp = .Tables(0).Rows(0)("InsGrpID")
                                ' strBusnDt is parsed with CDate and rewritten as two-digit day,
                                ' two-digit month and four-digit year joined by hyphens. CDate
                                ' throws if the value is not a date, and the Catch rethrows it.
                                strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                                strMnuId = Me.strMnuId

                                ' If the count string is empty, lnCashHdrRowCnt stays 0, and
                                ' HdrCnt then receives 0.
                                strStat = objDalTxn.Fn_CSH_sSelHdrCntForInsGrpID(strUniqueID, strInsGrp, strOprBrID, strBusnDt, strIsIDH)
                                If Not strStat(1) = "" Then
                                    lnCashHdrRowCnt = CInt(strStat(1))
                                End If

                                Dim dsInsLedRecDtl As New DataSet
                                strBusinessDate = dsApproval.Tables(0).Rows(0)("BusnDt")
                                ' The key-field query uses the reformatted strBusnDt, not
                                ' strBusinessDate. Its first row is read without a count check, so
                                ' the query must return at least one row.
                                strStat = objDalTxn.Fn_CSH_sSelInstLdgrKeyFlds(strUniqueID, stroprID, strOprBrID, strInsGrp, strBusnDt)
                                dsInsLedRecDtl = objTdll.FnXMLToDS(strStat(1), "")

                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = dsInsLedRecDtl.Tables(0).Rows(0)("BrId")
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") = dsInsLedRecDtl.Tables(0).Rows(0)("PrdID")

                                ' HM6 and HM7 take the account from TxnAcctID. Every other menu
                                ' takes AcctID.
                                If strMnuId = "HM6" Or strMnuId = "HM7" Then
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = dsInsLedRecDtl.Tables(0).Rows(0)("TxnAcctID")
                                Else
                                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = dsInsLedRecDtl.Tables(0).Rows(0)("AcctID")
                                End If
                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CshrID") = dsInsLedRecDtl.Tables(0).Rows(0)("CshrID")

                                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID")
                                    strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID")
                                    strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID")
                                    ' For the HM4/HM5 family, the customer ID is looked up from
                                    ' the branch, product and account just written to the header.
                                    ' CusID is set only when the lookup returns "-1".
                                    StrLclRet = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                                    If StrLclRet(0) = "-1" Then
                                        dsCsh.Tables("TBLCONTROL").Rows(0)("CusID") = StrLclRet(1)
                                    End If
                                End If

                                dsCsh.Tables("TBLCONTROL").Rows(0)("HdrCnt") = lnCashHdrRowCnt

                                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                                    ' HM4/HM5 family: the whole array from FnGetTxnDetForEdit is
                                    ' converted to grid XML. That call also fills TBLCONTROL's
                                    ' grid count and denomination summary. Other menus keep only
                                    ' element 0, stored as BOXML.
                                    dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = Me.FnGetXMLForGrd(Me.FnGetTxnDetForEdit())
                                Else
                                    strBOXml = Me.FnGetTxnDetForEdit()(0)
                                    dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = strBOXml
                                End If

                                ' strBOXml is assigned only in the non-HM4/HM5 branch above, so
                                ' for HM6 and HM7 the denomination string is built from that
                                ' BOXML.
                                If (strMnuId = "HM6" Or strMnuId = "HM7") Then
                                    Me.FnReturnDenomString(strBOXml)
                                End If
                                ' This is the only place branch U reports success.
                                strStat(0) = "-1"
                            End If
                        End With
                    Case "H"
                        ' FnFetchForEdit opens and closes its own connection under the same key.
                        ' Its status decides whether message 1005 is appended, and its element 1
                        ' is rebuilt from the same dsCsh at the end.
                        strStat = FnFetchForEdit()
                    Case "G" ' For draft operations
                        ' Sets the entity variable evTaskName to HideKeyFlds before the draft is
                        ' read.
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                        strStat = objDraft.FnGetDraft(strUniqueID, strPKID)
                        ' Draft content is stored entity-escaped. Both the single form and the
                        ' double form ("&amp;lt;") are turned back into angle brackets so that
                        ' GetTagValue can find the tags.
                        strStat(1) = strStat(1).Replace("&lt;", "<")
                        strStat(1) = strStat(1).Replace("&gt;", ">")
                        strStat(1) = strStat(1).Replace("&amp;gt;", ">")
                        strStat(1) = strStat(1).Replace("&amp;lt;", "<")
                        ' Each field is taken by tag name from the unescaped draft text.
                        dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(strStat(1), "BOXML")
                        dsCsh.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(strStat(1), "HdrCnt")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = GetTagValue(strStat(1), "OprID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = GetTagValue(strStat(1), "BrID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CshrID") = GetTagValue(strStat(1), "CshrID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CyID") = GetTagValue(strStat(1), "CyID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") = GetTagValue(strStat(1), "PrdID")
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = GetTagValue(strStat(1), "AcctID")
                        ' InsGrpID is not read from the draft; it is always set to "1". The draft
                        ' key goes into HDU_PK_ID.
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("InsGrpID") = "1"
                        dsCsh.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = Me.strPKID

                        If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                            ' The grid XML stored in the draft is written here, but it is replaced
                            ' below by grid XML rebuilt from BOXML.
                            dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = GetTagValue(strStat(1), "OprtnDet_GrdXml")
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("DAcctID") = GetTagValue(strStat(1), "DAcctID")
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("DBrID") = GetTagValue(strStat(1), "DBrID")
                            ' BOXML is split on "|" into one transaction XML per part. For
                            ' example, a BOXML holding two parts yields two grid sources, and
                            ' FnGetXMLForGrd skips empty parts.
                            strSplit = dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML").split("|")
                            dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = Me.FnGetXMLForGrd(strSplit)
                        End If
                End Select

                ' The Then branch is empty on purpose: only a status other than "-1" appends
                ' message 1005, whose text is read from the en-US resources.
                If strStat(0) = "-1" Then
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "1005", "ERROR", objTdll.FNReadResource("1005", "en-US", "MSG"), "")
                End If
                ' The response is always rebuilt from dsCsh and the accumulated messages,
                ' replacing whatever element 1 held before.
                strStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return strStat
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

#Region "FnFetchForEdit Procedure"
        ''' <summary>
        ''' This function is return response to client after value has been retrieve from DataBase.
        ''' </summary>
        Private Function FnFetchForEdit() As String()
            Dim strStat() As String
            Dim strTxnTypes() As String
            Dim strBOXml As String

            Try
                strTxnTypes = New String(2) {}
                strConn = objBConfg.GetCnStr
                ' Three empty slots. If strOperation is not M, H or V, nothing sets element 0, and
                ' the response XML is returned with a Nothing status.
                strStat = New String(2) {}

                Dim strTxnArray() As String
                Dim strValIsIDH As String
                Dim objDalTxn As DAL_CSHInstLdgr
                Dim objDalInsLed As DAL_CSHInstLdgr

                If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                    ' Element 0 of the array does double duty. The values "2", "0" and "3" become
                    ' messages V038, V002 and P019 with status "0". Any other value is treated as
                    ' transaction XML below.
                    strTxnArray = Me.FnGetTxnDetForEdit()
                    If strTxnArray(0) = "2" Then
                        strStat(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                        ' The jump skips opening the connection, but the Finally block still calls
                        ' FuncCloseConnection for strUniqueID.
                        GoTo FnEnd
                    ElseIf strTxnArray(0) = "0" Then
                        strStat(0) = "0"
                        Dim strParsedMsg As String
                        ' The V002 text gets its parameter from the screen caption of the InsGrpID
                        ' field.
                        strParsedMsg = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(Me.ScrXmlCaption, "CSH_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strParsedMsg, "")
                        GoTo FnEnd

                    ElseIf strTxnArray(0) = "3" Then
                        strStat(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                        GoTo FnEnd
                    End If

                    ' The connection is opened only after the status checks pass.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    Dim lnCashHdrRowCnt1 As Integer
                    ' The operation is mapped to the flag for the insgroup check: M gives "N", V
                    ' gives "V" and H gives "Y".
                    If strOperation = "M" Then
                        strValIsIDH = "N"

                    ElseIf strOperation = "V" Then
                        strValIsIDH = "V"
                    ElseIf strOperation = "H" Then
                        strValIsIDH = "Y"
                    End If


                    '--- To decide for which Insgroup the header is to fetched ---
                    objDalTxn = Me.objDalTxn
                    ' Only a "-1" result lets the header be filled. Otherwise the DAL's own status
                    ' is returned, with element 1 replaced by the response XML.
                    strStat = objDalTxn.Fn_CSH_sSelChkForInsGrpID(strUniqueID, strValIsIDH, strBusnDt, strOprBrID, strInsGrp, strIsIDH)
                    objDalTxn = Nothing
                    If strStat(0) = "-1" Then
                        objDalInsLed = Me.objDalTxn
                        strStat = objDalInsLed.Fn_CSH_sSelHdrCntForInsGrpID(strUniqueID, strInsGrp, strOprBrID, strBusnDt, strIsIDH)
                        If Not strStat(1) = "" Then
                            lnCashHdrRowCnt1 = CInt(strStat(1))
                        End If

                        ' OprID comes from the class field stroprID, not from the transaction
                        ' array.
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = Me.stroprID
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = lnCashHdrRowCnt1
                        ' HM4, HM5 and their ABB forms receive grid XML, except under H, which
                        ' always receives BOXML.
                        If (strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB") And Not strOperation = "H" Then
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GrdXml") = FnGetXMLForGrd(strTxnArray)

                        Else
                            strBOXml = strTxnArray(0)
                            dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBOXml
                        End If
                        ' For HM6 and HM7, strBOXml was set in the Else branch above, so the
                        ' denomination string is built from element 0.
                        If (strMnuId = "HM6" Or strMnuId = "HM7") Then
                            Me.FnReturnDenomString(strBOXml)
                        End If
                        strStat(0) = "-1"
                        objDalInsLed = Nothing
                    End If
                End If
' Both the message paths and normal processing reach this label, so a response XML is always
' produced.
FnEnd:
                strStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return strStat
            Catch

                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

#Region "Grid XML Procedure"
        '**************************************************************************************************************
        '*
        '*                        This function is used to create the XML string so that the XML string can be easily 
        '*
        '*                        loaded into the Grid
        ''************************************************************************************************************
        Private Function FnGetXMLForGrd(ByVal strXML() As String) As String
            ' lngFound also serves as the index of the row just added to dsGrid. This works
            ' because rows are appended in order to a table that starts empty.
            Dim lngFound As Integer
            Dim strTxnType As String    'Variable to store the Txn Type
            Dim strDenDetDs As DataSet ' Declare Dataset for DenomDet
            Dim colTboTrns As DataColumnCollection 'Declaring object of DataColumnCollection
            Dim colDenommDets As DataColumnCollection   'Object for Denom Details
            Dim dsGrid As DataSet
            Dim dsTmp As DataSet
            Dim dsDenomDet As DataSet
            Dim intCntr As Integer
            Dim intCntrI As Integer
            Dim intTmp As Integer

            Try

                dsTmp = New DataSet
                ' blnStatus, dblTxnAmount and strCyID are class fields. The summary loop below
                ' uses them as scratch state.
                blnStatus = False
                ' dsCash collects every parsed string, so the cash summary can match lines from
                ' all entries.
                Dim dsCash As New DataSet

                dsGrid = New DataSet
                dsGrid.Tables.Add("Table")  ' Adding a new table
                colTboTrns = dsGrid.Tables(0).Columns
                ' The grid table is named ITEMDET. InsGrpSlNo is used only for grouping and
                ' matching and is removed before the XML is returned.
                dsGrid.Tables(0).TableName = "ITEMDET"

                With colTboTrns
                    .Add("OprtnName", System.Type.GetType("System.String"))
                    .Add("BrID", System.Type.GetType("System.String"))
                    .Add("AcctID", System.Type.GetType("System.String"))
                    .Add("Amount", System.Type.GetType("System.String"))
                    .Add("Cy", System.Type.GetType("System.String"))
                    .Add("XMLStr", System.Type.GetType("System.String"))
                    .Add("OprtnID", System.Type.GetType("System.String"))
                    .Add("PrdID", System.Type.GetType("System.String"))
                    .Add("GrdRecStatus", System.Type.GetType("System.String"))
                    .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                End With

                Dim intCnt As Integer
                ' Empty strings are skipped. Each non-empty string must parse to a dataset whose
                ' first table has every column read below.
                For intk = 0 To strXML.Length - 1
                    dsDenomDet = New DataSet
                    If Not strXML(intk) = "" Then


                        dsDenomDet = objTdll.FnXMLToDS(strXML(intk), "")
                        dsCash.Merge(dsDenomDet)
                        ' intCnt adds up the row counts of all strings, so it equals the number of
                        ' grid rows produced.
                        intCnt = dsDenomDet.Tables(0).Rows.Count + intCnt
                        For inti = 0 To dsDenomDet.Tables(0).Rows.Count - 1
                            ' dsTmp starts as a full copy of this string's rows. It is then pruned
                            ' to the rows that share the current row's InsGrpSlNo, and that subset
                            ' becomes the row's XMLStr.
                            dsTmp = dsDenomDet.Copy
                            intCntrI = dsTmp.Tables(0).Rows.Count - 1
                            ' VB evaluates a For limit only once, so shrinking intCntrI after a
                            ' removal does not shorten the loop. The Exit For stops it instead,
                            ' and decrementing intTmp re-checks the row that slid into the removed
                            ' slot. Example: slot numbers 1,2,1 with the current row 1. Index 1 is
                            ' removed, intCntrI becomes 1 and intTmp 0. The next pass finds the
                            ' former third row matching at index 1 and exits, leaving two rows.
                            For intTmp = 0 To intCntrI

                                If (dsTmp.Tables(0).Rows(intTmp).Item("InsGrpSlNo") <> dsDenomDet.Tables(0).Rows(inti).Item("InsGrpSlNo")) Then

                                    dsTmp.Tables(0).Rows.Remove(dsTmp.Tables(0).Rows(intTmp))

                                    If (intTmp < intCntrI) Then
                                        intCntrI = intCntrI - 1
                                        intTmp = intTmp - 1
                                    End If

                                End If

                                If intTmp = intCntrI Then Exit For

                            Next


                            'Creating a row so that the entered values are later added to the row
                            With dsGrid.Tables(0)
                                Dim DRow As DataRow
                                DRow = .NewRow
                                .Rows.Add(DRow)
                                ' lngFound is the index of the row just added.
                                With .Rows(lngFound)
                                    ' Adding values to the row of the "Table" in the Dataset
                                    .Item("OprtnName") = dsDenomDet.Tables(0).Rows(inti).Item("OprtnName")
                                    .Item("BrID") = dsDenomDet.Tables(0).Rows(inti).Item("BrID")
                                    .Item("AcctID") = dsDenomDet.Tables(0).Rows(inti).Item("AcctID")
                                    .Item("Amount") = dsDenomDet.Tables(0).Rows(inti).Item("TxnAmount")
                                    .Item("Cy") = dsDenomDet.Tables(0).Rows(inti).Item("CyID")
                                    ' XMLStr holds the attribute-format XML of every row in the
                                    ' same InsGrpSlNo group, not only this row.
                                    .Item("XMLStr") = objTdll.FnXMLInAttrFrmt(dsTmp) ' again converts the grid string into XML
                                    .Item("OprtnID") = dsDenomDet.Tables(0).Rows(inti).Item("OprID")
                                    .Item("PrdID") = dsDenomDet.Tables(0).Rows(inti).Item("PrdID")
                                    .Item("GrdRecStatus") = ""
                                    .Item("InsGrpSlNo") = dsDenomDet.Tables(0).Rows(inti).Item("InsGrpSlNo")
                                End With
                            End With
                            lngFound = lngFound + 1  ' Total number of records
                            ' Here strTxnType takes the Option of the string's first row. The
                            ' summary loop reassigns it from each matching cash line.
                            strTxnType = dsDenomDet.Tables(0).Rows(0).Item("Option")
                        Next
                    End If

                Next
                ' The total row count across all strings is stored in TBLCONTROL.
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GridRecCnt") = intCnt
                ' The cash lines of every entry are matched below, not only the last entry's.
                dsDenomDet = dsCash

                strDenDetDs = New DataSet
                strDenDetDs.Tables.Add("Table")
                colDenommDets = strDenDetDs.Tables(0).Columns
                strDenDetDs.Tables(0).TableName = "ITEMDET"

                'This variable is used to keep the count of number of records found in grid
                lngFound = 0
                strDenDetDs.DataSetName = "DenomDet"
                With colDenommDets
                    .Add("CyID", System.Type.GetType("System.String"))
                    .Add("Amount", System.Type.GetType("System.String"))
                    .Add("DenAmt", System.Type.GetType("System.String"))
                    .Add("TxnType", System.Type.GetType("System.String"))
                End With

                ' When no grid rows exist, for example because all input strings were empty,
                ' dsCash may have no tables. This check keeps the summary from reading Tables(0).
                If Not dsGrid.Tables(0).Rows.Count = 0 Then
                    For inti = 0 To dsGrid.Tables(0).Rows.Count - 1
                        dblTxnAmount = 0
                        For intCntr = 0 To dsDenomDet.Tables(0).Rows.Count - 1
                            ' A merged line counts toward a grid row only when its currency,
                            ' amount, account and InsGrpSlNo all match and its Option is TCSH or
                            ' BCSH. Because TxnAmount must equal the grid amount, two matching
                            ' lines of 500 give a dblTxnAmount of 1000.
                            If dsDenomDet.Tables(0).Rows(intCntr).Item("CyID") = dsGrid.Tables(0).Rows(inti).Item("Cy") _
                             And dsDenomDet.Tables(0).Rows(intCntr).Item("TxnAmount") = dsGrid.Tables(0).Rows(inti).Item("Amount") _
                             And dsDenomDet.Tables(0).Rows(intCntr).Item("AcctID") = dsGrid.Tables(0).Rows(inti).Item("AcctID") _
                             And (dsDenomDet.Tables(0).Rows(intCntr).Item("Option") = "TCSH" _
                             Or dsDenomDet.Tables(0).Rows(intCntr).Item("Option") = "BCSH") And dsDenomDet.Tables(0).Rows(intCntr).Item("InsGrpSlNo") = dsGrid.Tables(0).Rows(inti).Item("InsGrpSlNo") Then

                                dblTxnAmount = dblTxnAmount + dsDenomDet.Tables(0).Rows(intCntr).Item("TxnAmount")
                                strTxnType = dsDenomDet.Tables(0).Rows(intCntr).Item("Option")
                                strCyID = dsGrid.Tables(0).Rows(inti).Item("Cy")
                                blnStatus = True
                            End If
                        Next intCntr

                        ' A grid row with no matching cash line adds nothing to the summary.
                        If blnStatus Then
                            If strDenDetDs.Tables(0).Rows.Count = 0 Then
                                Dim DRow As DataRow
                                DRow = strDenDetDs.Tables(0).NewRow
                                strDenDetDs.Tables(0).Rows.Add(DRow)
                                With strDenDetDs.Tables(0).Rows(strDenDetDs.Tables(0).Rows.Count - 1)
                                    .Item("CyID") = strCyID
                                    .Item("Amount") = dblTxnAmount

                                    ' DenAmt follows the amount, except when strIsIDH is "Y" and
                                    ' the operation is neither U nor V; then it is 0.
                                    If strIsIDH = "Y" Then
                                        If strOperation = "U" Or strOperation = "V" Then
                                            .Item("DenAmt") = dblTxnAmount
                                        Else
                                            .Item("DenAmt") = 0
                                        End If
                                    Else
                                        .Item("DenAmt") = dblTxnAmount
                                    End If

                                    .Item("TxnType") = strTxnType
                                End With
                            Else
                                ' The amount is added to the row for the same currency, or a new
                                ' row is added when the currency has none yet. The For limit is
                                ' fixed, so a row added here is not visited in this pass. The
                                ' Select guard stops a currency from being added once per
                                ' non-matching row. Example: with USD and GBP rows and an EUR
                                ' amount, the USD pass adds EUR and the GBP pass finds it through
                                ' Select. TxnType keeps the value set when the currency row was
                                ' created.
                                For intj = 0 To strDenDetDs.Tables(0).Rows.Count - 1

                                    If strDenDetDs.Tables(0).Rows(intj).Item("CyID") = strCyID Then

                                        With strDenDetDs.Tables(0).Rows(intj)
                                            .Item("Amount") += dblTxnAmount
                                            If strIsIDH = "Y" Then
                                                If strOperation = "U" Or strOperation = "V" Then
                                                    .Item("DenAmt") += dblTxnAmount
                                                Else
                                                    .Item("DenAmt") = 0
                                                End If
                                            Else
                                                .Item("DenAmt") += dblTxnAmount
                                            End If
                                        End With
                                    ElseIf strDenDetDs.Tables(0).Select("CyID = '" & strCyID & "'").Length = 0 Then
                                        Dim DRow As DataRow
                                        DRow = strDenDetDs.Tables(0).NewRow
                                        strDenDetDs.Tables(0).Rows.Add(DRow)
                                        With strDenDetDs.Tables(0).Rows(strDenDetDs.Tables(0).Rows.Count - 1)
                                            .Item("CyID") = strCyID
                                            .Item("Amount") = dblTxnAmount
                                            If strIsIDH = "Y" Then
                                                If strOperation = "U" Or strOperation = "V" Then
                                                    .Item("DenAmt") = dblTxnAmount
                                                Else
                                                    .Item("DenAmt") = 0
                                                End If
                                            Else
                                                .Item("DenAmt") = dblTxnAmount
                                            End If

                                            .Item("TxnType") = strTxnType
                                        End With
                                    End If
                                Next
                            End If
                        End If
                        ' blnStatus is reset for each grid row, so a match for one row does not
                        ' carry over to the next.
                        blnStatus = False
                    Next
                    ' The per-currency summary is stored as attribute-format XML under the
                    ' DataSetName DenomDet.
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = objTdll.FnXMLInAttrFrmt(strDenDetDs)
                Else
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = ""
                End If
                ' InsGrpSlNo is removed from the returned grid XML. The XMLStr inside each row
                ' still carries it.
                dsGrid.Tables(0).Columns.Remove("InsGrpSlNo")
                Return objTdll.FnXMLInAttrFrmt(dsGrid)

            Catch
                Throw
            End Try
        End Function
#End Region

    End Class
End Namespace
