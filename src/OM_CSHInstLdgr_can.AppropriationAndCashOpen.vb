' Builds and updates the appropriation details for an instrument ledger entry, initialises a
' cash-open operation, and splits business XML into its operation IDs. The appropriation routine
' fetches overdue and pending amounts for an account and subtracts the entered transaction amount
' from them. It then stores the resulting XML in the PendingApp and ActualApp columns of the
' TBLCONTROL row in dsCsh. All three methods work through class-level state: dsCsh, strUniqueID,
' strBusnDt, the DAL objects and several shared string fields. FnInitCashOpen opens its own
' database connection under strUniqueID and closes it before returning.
Imports System.Data.SqlClient
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper


Namespace OM

    Partial Public Class OM_CSHInstLdgr_can

        '******** Approprition parameters

        ' Array Of string

#Region " Temp Functions "

        ''' <summary>
        ''' Reads the account keys (AcctID, PrdID, BrID, OprID) from the first row of DView's
        ''' default view, so that view must hold at least one row, and TBLCONTROL must have a row 0.
        ''' Every row in the view is matched against the fetched records to apply its TxnAmt. Always
        ''' returns Nothing, because no return value is assigned; the result lives in the two
        ''' TBLCONTROL columns written at the end.
        ''' </summary>
        Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

            Try
                Dim dsODAmt As New DataSet
                Dim dsCustAcctLnkDet As New DataSet
                Dim dblRemAmt As Double
                Dim strNewApp As String
                Dim DView1 As DataView
                Dim i As Integer
                Dim j As Integer
                '*********To fetch operation type 
                strOprtnType = objDalTxn.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                strPendingApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
                strActualApp = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
                ' An empty PendingApp is replaced with a document holding one ApprRec whose
                ' attributes are all empty, so the value written back is never empty.
                If strPendingApp = "" Then

                    strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"


                End If
                ' If ActualApp already holds XML, records are added only for an account not yet in
                ' it. If ActualApp is empty, it is replaced with the freshly fetched set.
                If strActualApp <> "" Then
                    dsCustAcctLnkDet = objTdll.FnXMLToDS(strActualApp, "")
                    DView1 = New DataView(dsCustAcctLnkDet.Tables(0))


                    ' The filter is set on the underlying table's DefaultView, and the count read
                    ' next comes from that same view. A count of zero means this account, product
                    ' and branch have no records in ActualApp yet.
                    DView1.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView.Item(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView.Item(0)("BrID") & "'"
                    ' When matching records already exist, nothing is fetched and ActualApp is
                    ' written back unchanged.
                    If DView1.Table.DefaultView.Count = 0 Then

                        '*******To fetch OD and Pending amount
                        dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                        ' A row whose overdue amount is negative has all six amount columns
                        ' zeroed, so the allocation below takes nothing from it.
                        For i = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1
                            '*********For records with OverDue Amt < 0
                            If dsODAmt.Tables(0).Rows(i).Item("OverDueAmt") < 0 Then
                                dsODAmt.Tables("ApprRec").Rows(i).Item("OverDueAmt") = 0
                                dsODAmt.Tables("ApprRec").Rows(i).Item("PendAmt") = 0
                                dsODAmt.Tables("ApprRec").Rows(i).Item("PrevDueAmt") = 0
                                dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                                dsODAmt.Tables("ApprRec").Rows(i).Item("CurrDueAmt") = 0
                                dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                            End If
                        Next

                        ' A penalty is added only for RECEIPTS operations where the operation
                        ' check returns "Y". strPenAmt(0) of "-1" marks a successful lookup, and
                        ' strPenAmt(1) carries the value passed on.
                        If UCase(strOprtnType) = "RECEIPTS" Then

                            If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then

                                strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("PrdID") _
                                                                         , DView.Table.DefaultView(0).Item("AcctID"), strBusnDt)

                                If strPenAmt(0) = "-1" Then
                                    Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsODAmt)
                                End If

                            End If
                        End If
                        ' Charges are added to dsODAmt before the allocation on this path, so they
                        ' are included in the amounts that TxnAmt reduces.
                        Fn_SAM_sFrameChrgs_Fetch(strUniqueID, DView, dsODAmt)
                        '****Assigning Optn Amt
                        For i = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1
                            ' A transaction row applies to a record only when branch, product,
                            ' account and GL head all match.
                            For j = 0 To DView.Table.DefaultView.Count - 1
                                If dsODAmt.Tables("ApprRec").Rows(i).Item("BrID") = DView.Table.DefaultView(j).Item("BrID") And _
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("PrdID") = DView.Table.DefaultView(j).Item("PrdID") And _
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("AcctID") = DView.Table.DefaultView(j).Item("AcctID") And _
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("GLHeadName") = DView.Table.DefaultView(j).Item("GLHeadName") Then
                                    ' TxnAmt is taken from the previous pending amount first, then
                                    ' from the current one. Example: TxnAmt 150, PrevPendingAmt
                                    ' 100, CurrPendingAmt 80 gives Prev 0 and 50 left over, then
                                    ' Curr 80-50=30, and PendAmt becomes 30.
                                    dblRemAmt = Math.Round(CType(DView.Table.DefaultView(j).Item("TxnAmt"), Double), 2)
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(CType(DView.Table.DefaultView(j).Item("TxnAmt"), Double), 2)
                                    If dblRemAmt <= dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") Then
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2) - dblRemAmt
                                        dblRemAmt = 0.0
                                    Else
                                        dblRemAmt = dblRemAmt - Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2)
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                                    End If

                                    If dblRemAmt <= dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") Then
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), Double), 2) - dblRemAmt
                                        dblRemAmt = 0.0
                                    Else
                                        dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                                    End If
                                End If
                            Next
                            ' PendAmt is recomputed for every record, matched or not, as the
                            ' rounded sum of what remains in the two pending columns.
                            dsODAmt.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), Double), 2) + Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2)
                        Next

                        If strActualApp = "" Then
                            strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsODAmt)

                        Else
                            ' The opening tag is stripped from the new XML, and the result
                            ' replaces the existing closing tag. This places the new ApprRec
                            ' elements inside the existing root, and the new text supplies its own
                            ' closing tag.
                            strNewApp = objTdll.FnXMLInAttrFrmt(dsODAmt).Replace("<Apprptn>", "")
                            strActualApp = strActualApp.Replace("</Apprptn>", strNewApp)

                        End If
                    End If
                Else
                    '*******To fetch OD and Pending amount
                    dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("OprID") _
                    , strBusnDt, strBusnDt, strOprtnType), "")
                    For i = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1

                        '*********For records with OverDue Amt < 0
                        If dsODAmt.Tables(0).Rows(i).Item("OverDueAmt") < 0 Then
                            dsODAmt.Tables("ApprRec").Rows(i).Item("OverDueAmt") = 0
                            dsODAmt.Tables("ApprRec").Rows(i).Item("PendAmt") = 0
                            dsODAmt.Tables("ApprRec").Rows(i).Item("PrevDueAmt") = 0
                            dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                            dsODAmt.Tables("ApprRec").Rows(i).Item("CurrDueAmt") = 0
                            dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                        End If
                    Next

                    If UCase(strOprtnType) = "RECEIPTS" Then

                        If objDalTxn.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then

                            strPenAmt = objDalTxn.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("PrdID") _
                                                                     , DView.Table.DefaultView(0).Item("AcctID"), strBusnDt)

                            If strPenAmt(0) = "-1" Then
                                Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsODAmt)
                            End If
                        End If
                    End If
                    '****Assigning Optn Amt
                    For i = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1
                        For j = 0 To DView.Table.DefaultView.Count - 1
                            If dsODAmt.Tables("ApprRec").Rows(i).Item("BrID") = DView.Table.DefaultView(j).Item("BrID") And _
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("PrdID") = DView.Table.DefaultView(j).Item("PrdID") And _
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("AcctID") = DView.Table.DefaultView(j).Item("AcctID") And _
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("GLHeadName") = DView.Table.DefaultView(j).Item("GLHeadName") Then
                                dblRemAmt = Math.Round(CType(DView.Table.DefaultView(j).Item("TxnAmt"), Double), 2)
                                dsODAmt.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(CType(DView.Table.DefaultView(j).Item("TxnAmt"), Double), 2)
                                If dblRemAmt <= dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") Then
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2) - dblRemAmt
                                    dblRemAmt = 0.0
                                Else
                                    dblRemAmt = dblRemAmt - Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2)
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                                End If

                                If dblRemAmt <= dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") Then
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), Double), 2) - dblRemAmt
                                    dblRemAmt = 0.0
                                Else
                                    dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                                End If
                            End If
                        Next
                        dsODAmt.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), Double), 2) + Math.Round(CType(dsODAmt.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), Double), 2)
                    Next

                    ' ActualApp is replaced only when the fetch produced rows; otherwise it stays
                    ' empty.
                    If dsODAmt.Tables.Count <> 0 Then
                        If dsODAmt.Tables(0).Rows.Count <> 0 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsODAmt)
                        End If
                    End If
                End If
                ' Both values are written back so that later calls see the placeholder and the
                ' merged records.
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp


            Catch
                ' Rethrows with the original stack, and nothing in TBLCONTROL is updated.
                Throw
            Finally


            End Try
        End Function

#End Region

        ''' <summary>
        ''' Returns the OprID of the first row in each ITEMDET piece of strBsnsXML, joined with "|".
        ''' Example: two tab-separated ITEMDET elements with OprIDs A and B give "A|B". Returns
        ''' Nothing if no piece has rows. The method also rewrites the shared fields strBsnsXML and
        ''' strOprtnXML.
        ''' </summary>
        Private Function FnReturnOprID() As String
            Try

                strBsnsXML = Replace(strBsnsXML, vbLf, "")

                ' Line feeds are removed first so that a self-closing element followed by a tab
                ' and the next ITEMDET can be matched. Each such boundary is then closed and
                ' reopened as its own NewDataSet document, with "|" as the separator.
                strBsnsXML = Replace(strBsnsXML, "/>" & vbTab & "<ITEMDET", "/></NewDataSet>|<NewDataSet>" & vbTab & "<ITEMDET")

                ' Each piece is now a standalone document that FnXMLToDS can parse on its own.
                strOprtnXML = strBsnsXML.Split(CType("|", Char))

                For inti = 0 To strOprtnXML.Length - 1

                    ' The shared dsHdrDet is reset to an empty DataSet for every piece.
                    dsHdrDet = New DataSet
                    Dim dsDum As New DataSet
                    dsDum = objTdll.FnXMLToDS(strOprtnXML(inti), "")

                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            ' The first OprID found starts the result, and later ones are appended
                            ' after a "|".
                            If FnReturnOprID <> "" Then
                                FnReturnOprID = FnReturnOprID + "|" + dsDum.Tables(0).Rows(0).Item("OprID")
                            Else
                                FnReturnOprID = dsDum.Tables(0).Rows(0).Item("OprID")
                            End If
                        End If
                    End If

                Next

            Catch

                Throw

            End Try
        End Function


        '********* Initialisation

        Private Function FnInitCashOpen() As String
            ' Returns "-1" when both the operation lookup and the vault account lookup succeed,
            ' and "0" otherwise. On success it fills OprID and AcctID in row 0 of the
            ' CSH_tInstLdgrHdr table and OprtnName in row 0 of TBLCONTROL, so both rows must
            ' already exist.
            Try

                strConn = objBConfg.GetCnStr
                ' The connection is opened under strUniqueID, which the DAL calls below use, and
                ' it is closed in Finally.
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                dsDum = New DataSet
                strResult = objDalTxn.Fn_SAM_sSelOperation(strUniqueID, strMnuId, strOprBrID)

                ' "-1" is the success marker, and strResult(1) then holds the result XML.
                If strResult(0) = "-1" Then

                    dsDum = objTdll.FnXMLToDS(strResult(1), "")

                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then

                            ' The header's OprID comes from OprtnID in the first returned row; an
                            ' empty result leaves the header untouched but still counts as
                            ' success.
                            dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = dsDum.Tables(0).Rows(0)("OprtnID")

                            dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnName") = dsDum.Tables(0).Rows(0)("OprtnName")

                        End If
                    End If

                    strResult(0) = "-1"
                Else
                    strResult(0) = "0"
                    ' A failed operation lookup adds validation message V039 to StrErrMsg, and the
                    ' vault lookup is skipped.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V039", "VALIDATION", objTdll.FNReadResource("V039", strLang, "MSG"), "")
                End If

                If strResult(0) = "-1" Then

                    dsDum = New DataSet
                    ' The vault account is looked up with the type code "VLT", and its AcctID
                    ' becomes the header's account.
                    strResult = objDalTxn.Fn_CSH_tSelVaultACID(strUniqueID, "VLT")

                    If strResult(0) = "-1" Then

                        dsDum = objTdll.FnXMLToDS(strResult(1), "")

                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then

                                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = dsDum.Tables(0).Rows(0)("AcctID")

                            End If
                        End If

                        strResult(0) = "-1"

                    Else
                        ' A failed vault lookup returns "0" without adding a message.
                        strResult(0) = "0"

                    End If

                End If

                Return strResult(0)

            Catch

                Throw

            Finally

                ' Runs on every exit, including a rethrown exception, so the connection opened
                ' above is always closed.
                objTxn.FuncCloseConnection(strUniqueID)

            End Try

        End Function

    End Class

End Namespace
