' Works out the overdue-reversal and charge amounts of an instalment ledger settlement. FnFrameBO
' takes the negative overdue amounts in the header account's approval rows, collects them into one
' voucher row in DsXsInt, and clears the dues that row covers. The charge routines fetch the
' charges that apply to an account. Each charge is priced through the charge calculator and added
' onto the approval rows with the same option type. The result is written back as XML into the
' ActualApp column of TBLCONTROL, so each charge builds on the ones before it. FnSelect routes a
' request by strOperation, and FnAssignToDS fills a new column with one value.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Xml.XPath
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW


Namespace OM
Partial Public Class OM_CSHInstLdgr

#Region "BO Functions"

    ''' <summary>
    ''' All approval rows whose OptnTypeID is not 1 and whose overdue is negative are merged into a
    ''' single new DsXsInt row. The first such row creates it, and later ones add onto it.
    ''' </summary>
    Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)
        Try
            Dim i, IntCnt As Integer
            Dim StrChrgID, StrClr As String
            Dim drInt As DataRow
            Dim ds, dsNew As DataSet
            Dim dv, dv1 As DataView
            Dim strXsInt(2) As String
            Dim StrFilter, AcctID As String
            Dim IntOcc, intRootOpt As Integer
            Dim ChrgDate As Date

            IntOcc = 0
            dsNew = New DataSet

            dv = New DataView(DsApp.Tables("ApprRec"))
            ' The filter is set on the ApprRec table's own DefaultView, not on dv, so it stays on
            ' DsApp after this method returns.
            dv.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

            ' The outer loop walks the filtered view. The inner loop finds every ApprRec row with
            ' the header's branch, product and account and the same OptnTypeID as the current view
            ' row.
            For IntCnt = 0 To dv.Table.DefaultView.Count - 1
                For i = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    If DsApp.Tables("ApprRec").Rows(i).Item("BrID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables("ApprRec").Rows(i).Item("PrdID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables("ApprRec").Rows(i).Item("AcctID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") And DsApp.Tables("ApprRec").Rows(i).Item("OptnTypeID") = dv.Table.DefaultView(IntCnt).Item("OptnTypeID") Then
                        ' IntOcc switches from 0 to 2 before the service call below. Later rows
                        ' are therefore folded into this voucher row even when that call does not
                        ' return "-1".
                        If IntOcc = 0 And dv.Table.DefaultView(IntCnt).Item("OptnTypeID") <> 1 And dv.Table.DefaultView(IntCnt).Item("OverDueAmt") < 0 Then
                            IntOcc = 2
                            Dim strtbl As String
                            Dim dvRow As DataRow
                            ' The new row is added to the table first and then edited by index. It
                            ' stays in DsXsInt even if the later steps fill only part of it.
                            drInt = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(drInt)
                            dvRow = DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                            ' Each GLHeadName listed in DsOprDet names a column of the voucher
                            ' row. All of them start at 0.0, so only the main head and later
                            ' folded heads carry amounts.
                            For intcol = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                dvRow.Item(DsOprDet.Tables(0).Rows(intcol).Item("GLHeadName")) = 0.0
                            Next


                            dvRow.Item("BrID") = DsApp.Tables("ApprRec").Rows(i).Item("BrID")
                            dvRow.Item("PrdID") = DsApp.Tables("ApprRec").Rows(i).Item("PrdID")
                            dvRow.Item("AcctID") = DsApp.Tables("ApprRec").Rows(i).Item("AcctID")
                            ' Overdue is stored negative, so rounding and flipping the sign gives
                            ' a positive amount. For example, -125.456 rounds to -125.46 and
                            ' becomes 125.46.
                            dvRow.Item("TxnAmount") = Math.Round(CDbl(dv.Table.DefaultView(IntCnt).Item("OverDueAmt")), 2) * (-1)
                            dvRow.Item("TxnBranch") = strOprBrID
                            For intcol1 As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1

                                ' Only the first row of the same account marked MainHead = "Y"
                                ' receives the amount in its GL head column. The loop exits after
                                ' that row.
                                If DsApp.Tables("ApprRec").Rows(i).Item("BrID") = DsApp.Tables("ApprRec").Rows(intcol1).Item("BrID") And DsApp.Tables("ApprRec").Rows(i).Item("PrdID") = DsApp.Tables("ApprRec").Rows(intcol1).Item("PrdID") And DsApp.Tables("ApprRec").Rows(i).Item("AcctID") = DsApp.Tables("ApprRec").Rows(intcol1).Item("AcctID") And DsApp.Tables("ApprRec").Rows(intcol1).Item("MainHead") = "Y" Then
                                    dvRow.Item(DsApp.Tables("ApprRec").Rows(intcol1).Item("GLHeadName")) = Math.Round(CDbl(dv.Table.DefaultView(IntCnt).Item("OverDueAmt")), 2) * (-1)
                                    Exit For
                                End If

                            Next
                            ' Voucher details come back as a string array. Element 0 is checked
                            ' against "-1", and element 1 is parsed as XML, with only its first
                            ' row used.
                            strXsInt = objDalTxn.Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(i).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(i).Item("PrdID"))
                            If strXsInt(0) = "-1" Then
                                ds = objTdll.FnXMLToDS(strXsInt(1), "")
                                dvRow.Item("AOprtnID") = ds.Tables(0).Rows(0).Item("AOprtnID")
                                dvRow.Item("TxnProduct") = ds.Tables(0).Rows(0).Item("TxnProduct")
                                dvRow.Item("TxnACNo") = ds.Tables(0).Rows(0).Item("TxnACNo")
                                dvRow.Item("Option") = ds.Tables(0).Rows(0).Item("SetlmntID")
                                dvRow.Item("HeadName") = ds.Tables(0).Rows(0).Item("HeadName")
                                dvRow.Item("GLHeadGrp") = ds.Tables(0).Rows(0).Item("GLHeadGrp")
                                dvRow.Item("VchType") = ds.Tables(0).Rows(0).Item("VchType")
                                dvRow.Item("GLType") = ds.Tables(0).Rows(0).Item("GLType")
                                dvRow.Item("GLHead") = ds.Tables(0).Rows(0).Item("GLHead")
                                dvRow.Item("AutoCr") = ds.Tables(0).Rows(0).Item("AutoCr")
                                dvRow.Item("IDHID") = ds.Tables(0).Rows(0).Item("IDHID")
                                dvRow.Item("OprID") = stroprID
                                dvRow.Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID")
                                dvRow.Item("TxnChqNo") = " "
                                dvRow.Item("TxnChqDt") = " "
                                dvRow.Item("TxnDraweeBnk") = " "
                                dvRow.Item("TxnDraweeBrn") = " "
                                dvRow.Item("TxnInFavour") = " "
                                dvRow.Item("PKID") = " "
                                dvRow.Item("IsIDH") = strIDHFetch
                                ' "NI" and "Auto" are the record status and purpose that every
                                ' generated row is given here.
                                dvRow.Item("GrdRecStatus") = "NI"
                                dvRow.Item("TokenNo") = 0
                                dvRow.Item("TmpVch") = " "
                                dvRow.Item("TxnJVNo") = ""
                                dvRow.Item("ValueDt") = strBusnDt
                                dvRow.Item("AvailDt") = strBusnDt
                                dvRow.Item("Purpose") = "Auto"
                                dvRow.Item("ChargeID") = ""
                                dvRow.Item("Narration") = "Oprtn. ID " & stroprID & " "
                                dvRow.Item("HdrUnqID") = IntHdrCnt


                                ' The serial number follows the grid rows already counted in
                                ' TBLCONTROL. For example, a GetGridRowsCnt of 4 gives InsGrpSlNo
                                ' 5.
                                dvRow.Item("InsGrpSlNo") = dsCsh.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                ' All due and pending amounts of the approval row are zeroed once
                                ' its overdue has been moved into the voucher.
                                DsApp.Tables("ApprRec").Rows(i).Item("OverDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(i).Item("PendAmt") = 0
                                DsApp.Tables("ApprRec").Rows(i).Item("CurrDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                                DsApp.Tables("ApprRec").Rows(i).Item("PrevDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                            End If
                            dvRow = Nothing
                        ElseIf IntOcc <> 0 And dv.Table.DefaultView(IntCnt).Item("OptnTypeID") <> 1 And dv.Table.DefaultView(IntCnt).Item("OverDueAmt") < 0 Then
                            ' Later qualifying rows do not get a row of their own. They add to the
                            ' last row in DsXsInt, which is the one this call created.
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                ' The rounded overdue is sign-flipped and added to the open voucher
                                ' row's total and to this row's own GL head column.
                                .Item("TxnAmount") = .Item("TxnAmount") - Math.Round(CDbl(dv.Table.DefaultView(IntCnt).Item("OverDueAmt")), 2)
                                .Item(DsApp.Tables("ApprRec").Rows(i).Item("GLHeadName")) = .Item(DsApp.Tables("ApprRec").Rows(i).Item("GLHeadName")) - Math.Round(CDbl(dv.Table.DefaultView(IntCnt).Item("OverDueAmt")), 2)
                            End With
                        End If
                    End If
                Next
            Next
            IntOcc = 0

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' No Return is set, so callers always get Nothing. A failure is thrown to the caller.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal dsCsh As DataSet, ByVal Setlmnt As String) As String
        Dim dsOut, dsCshNew As DataSet
        Dim strOut As String
        Try
            'For setlmnt Loan OD
            dsOut = New DataSet
            dsCshNew = New DataSet
            ' Charges are requested for the header's branch, product and account at the business
            ' date, using the settlement passed in. An empty reply leaves dsOut with no tables, so
            ' nothing is applied.
            strOut = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Setlmnt, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID"), strBusnDt)
            If strOut <> "" Then
                dsOut = objTdll.FnXMLToDS(strOut, "")
            End If
            If dsOut.Tables.Count > 0 Then
                If dsOut.Tables(0).Rows.Count > 0 Then
                    ' FnAppendAdjChrgs reads ActualApp from the class-level dsCsh, while the write
                    ' below goes to the parameter dsCsh. Charges accumulate only when the caller
                    ' passes that same DataSet.
                    For ncnt = 0 To dsOut.Tables(0).Rows.Count - 1
                        dsCshNew = FnAppendAdjChrgs(StrUnqID, dsOut, ncnt, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID"))
                        ' ActualApp is rewritten after every charge, so the next charge starts
                        ' from amounts that already include this one.
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(dsCshNew)
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prices one charge row and adds its amount to the approval rows whose OptnTypeID matches the
    ''' charge's. It returns a fresh DataSet parsed from ActualApp.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String) As DataSet
        Try
            Dim dsChrgNew, dsAppr, dsBuildAppr As DataSet
            Dim DvChrg, DvNew As DataView
            Dim strApr, StrFilter As String
            Dim ncnt As Integer
            dsChrgNew = New DataSet
            dsAppr = New DataSet
            dsBuildAppr = New DataSet
            strApr = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' Only the first row of the calculator's result is used. Its ChrgAmt and OptnTypeID
            ' drive the updates below.
            dsChrgNew = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            dsAppr = objTdll.FnXMLToDS(strApr, "")
            For cntInsAppr As Integer = 0 To dsAppr.Tables(0).Rows.Count - 1
                DvChrg = New DataView(dsAppr.Tables(0))
                ' This looks for a row of the same account whose OverDueAmt already equals the
                ' charge amount under the charge's option type. Such a row stops the charge being
                ' added to this row.
                StrFilter = "AcctID='" & dsAppr.Tables(0).Rows(cntInsAppr).Item("AcctID") & "' and BrID='" & dsAppr.Tables(0).Rows(cntInsAppr).Item("BrID") & "' And PrdID='" & dsAppr.Tables(0).Rows(cntInsAppr).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsChrgNew.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                DvChrg.Table.DefaultView.RowFilter = StrFilter
                ' The filter is evaluated again for each row, after earlier rows have been
                ' updated. With two rows of the charge's type both at 0 and a charge of 50, the
                ' first row becomes 50, and the second row then matches the filter and stays at 0.
                If DvChrg.Table.DefaultView.Count = 0 Then
                    If dsChrgNew.Tables(0).Rows(0).Item("OptnTypeID") = dsAppr.Tables(0).Rows(cntInsAppr).Item("OptnTypeID") Then
                        ' OptnAmt is cleared while the charge is added to overdue, pending,
                        ' current due and current pending alike. For example, 200 plus 50 gives
                        ' 250 in each total that held 200.
                        dsAppr.Tables(0).Rows(cntInsAppr).Item("OptnAmt") = 0
                        dsAppr.Tables(0).Rows(cntInsAppr).Item("OverDueAmt") = CDbl(dsAppr.Tables(0).Rows(cntInsAppr).Item("OverDueAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsAppr.Tables(0).Rows(cntInsAppr).Item("PendAmt") = CDbl(dsAppr.Tables(0).Rows(cntInsAppr).Item("PendAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsAppr.Tables(0).Rows(cntInsAppr).Item("CurrDueAmt") = CDbl(dsAppr.Tables(0).Rows(cntInsAppr).Item("CurrDueAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsAppr.Tables(0).Rows(cntInsAppr).Item("CurrPendingAmt") = CDbl(dsAppr.Tables(0).Rows(cntInsAppr).Item("CurrPendingAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                    End If
                End If
            Next
            Return dsAppr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Works like Fn_SAM_sFrameChrgs, but the settlement and account come from the view's table and
    ''' the charges are applied to the caller's DsAppr.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs_Fetch(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
        Try
            'For setlmnt Loan OD
            Dim dsOut, dsCshNew As DataSet
            Dim strOut As String
            dsOut = New DataSet
            dsCshNew = New DataSet
            ' This reads row 0 of the table's DefaultView, not of Dview itself. It depends on the
            ' filter last set on that DefaultView, and that view must hold at least one row.
            strOut = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0).Item("SetGLHeadID"), Dview.Table.DefaultView(0).Item("BrID"), Dview.Table.DefaultView(0).Item("PrdID"), Dview.Table.DefaultView(0).Item("AcctID"), strBusnDt)
            If strOut <> "" Then
                dsOut = objTdll.FnXMLToDS(strOut, "")
            End If
            If dsOut.Tables.Count > 0 Then
                If dsOut.Tables(0).Rows.Count > 0 Then
                    For ncnt = 0 To dsOut.Tables(0).Rows.Count - 1
                        ' DsAppr is changed in place, so each charge sees the previous ones even
                        ' without re-reading ActualApp.
                        dsCshNew = FnAppendAdjChrgs_Fetch(StrUnqID, dsOut, ncnt, Dview.Table.DefaultView(0).Item("PrdID"), DsAppr)
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(dsCshNew)
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnAppendAdjChrgs_Fetch(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef DsAppr As DataSet) As DataSet
        Try
            Dim strApr As String
            Dim dsChrgNew, dsBuildAppr As DataSet
            Dim DvChrg, DvNew As DataView
            Dim StrFilter As String
            Dim ncnt As Integer
            dsChrgNew = New DataSet
            dsBuildAppr = New DataSet
            dsChrgNew = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            ' dsBuildAppr is the same object as DsAppr, so every update below lands in the
            ' caller's DataSet, and that same object is returned.
            dsBuildAppr = DsAppr
            For cntInsAppr As Integer = 0 To dsBuildAppr.Tables(0).Rows.Count - 1
                DvChrg = New DataView(dsBuildAppr.Tables(0))
                ' This uses the same duplicate check as FnAppendAdjChrgs: a row of the account
                ' already holding exactly the charge amount for that option type blocks the
                ' addition.
                StrFilter = "AcctID='" & dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("AcctID") & "' and BrID='" & dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("BrID") & "' And PrdID='" & dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsChrgNew.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                DvChrg.Table.DefaultView.RowFilter = StrFilter
                If DvChrg.Table.DefaultView.Count = 0 Then
                    If dsChrgNew.Tables(0).Rows(0).Item("OptnTypeID") = dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("OptnTypeID") Then
                        dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("OptnAmt") = 0
                        dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("OverDueAmt") = CDbl(dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("OverDueAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("PendAmt") = CDbl(dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("PendAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("CurrDueAmt") = CDbl(dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("CurrDueAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("CurrPendingAmt") = CDbl(dsBuildAppr.Tables(0).Rows(cntInsAppr).Item("CurrPendingAmt")) + CDbl(dsChrgNew.Tables(0).Rows(0).Item("ChrgAmt"))
                    End If
                End If
            Next
            Return dsBuildAppr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Call Back Functions"
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim StrValidations(2) As String
            ' This call runs before the operation switch, which depends on the request just
            ' received.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
            ' An operation code other than V, M, G, U or H leaves StrValidations as the empty
            ' three-element array.
            Select Case strOperation
                Case "V", "M"
                    StrValidations = FnFetchForEdit()
                Case "G", "U", "H"
                    StrValidations = FnFetchForHDU(strXML)
            End Select

            ' For every operation except G, the fetch result is replaced by the record-status
            ' result. Only G returns what the fetch routine produced.
            If strOperation <> "G" Then
                StrValidations = objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(stroprID), ColnEntVar, strApprove, strReject)
            End If
            Return StrValidations
        Catch
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets ItmVal in every row of it. If a
    ''' column with that name already exists, Columns.Add throws, and the error is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

            For intRowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmVal leaves the new column DBNull in every row. A table with no rows
                ' just gains the column.
                If ItmVal <> "" Then DSet.Tables(0).Rows(intRowCnt)(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
