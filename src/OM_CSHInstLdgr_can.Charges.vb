' Turns an account's negative overdue amounts into one posting row, and folds calculated charges
' into approval records kept as XML in TBLCONTROL's ActualApp column. The charge methods fetch a
' charge list for a settlement, run each charge through ObjChrgCal.FnChrgRoutine, and add the
' resulting amount to the approval rows with the same option type. After each charge they write
' the updated records back to ActualApp, so every charge builds on the earlier ones. FnSelect
' loads the request XML into dsCsh and then dispatches on strOperation. The methods share class
' state: dsCsh, strBusnDt, stroprID and strMnuId.
Imports WELNONOFRW.FRW

Namespace OM
Partial Public Class OM_CSHInstLdgr_can

    ''' <summary>
    ''' Appends at most one row to DsXsInt.Tables(0) per call. The row is built from the ApprRec
    ''' records of the header's branch, product and account that have a negative OverDueAmt and an
    ''' OptnTypeID other than 1. The first such record creates and fills the row. Each later
    ''' qualifying record adds its amount to that same row. DsApp is changed in place: a record's
    ''' amount columns are zeroed once its posting details are fetched.
    ''' </summary>
    Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)
        Try
            Dim j As Integer = 0
            Dim dr As DataRow
            Dim temp As Boolean
            Dim haveEmptyOptn As Integer = 0
            Dim dstemp As New DataSet
            Dim strBOArr(2) As String

            Dim dview As New DataView(DsApp.Tables("ApprRec"))
            ' The filter is set on the table's DefaultView, not on dview itself. Both loops below
            ' read through that DefaultView, so they see only the header account's rows.
            dview.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") & "'"

            For i As Integer = 0 To dview.Table.DefaultView.Count - 1
                ' For each filtered row, every ApprRec row with the same keys and option type is
                ' matched. If two records share an option type, each of them is visited once per
                ' filtered row of that type.
                For j = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    If DsApp.Tables("ApprRec").Rows(j)("BrID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") And DsApp.Tables("ApprRec").Rows(j)("PrdID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID") And DsApp.Tables("ApprRec").Rows(j)("AcctID") = DsOM.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") And DsApp.Tables("ApprRec").Rows(j)("OptnTypeID") = dview.Table.DefaultView(i)("OptnTypeID") Then
                        ' This is true only while no row has been created yet. OptnTypeID 1 and
                        ' non-negative overdue amounts are never posted.
                        temp = haveEmptyOptn = 0 And dview.Table.DefaultView(i)("OptnTypeID") <> 1 And dview.Table.DefaultView(i)("OverDueAmt") < 0
                        If temp = True Then
                            ' Marks the row as created, so later matches take the Else branch and
                            ' accumulate into the last row instead of adding another.
                            haveEmptyOptn = 2
                            dr = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(dr)

                            'CREATING DS ITEM STRUCTURE
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                ' Every GL head named in DsOprDet starts at 0.00. The DsXsInt
                                ' table must already have these columns, because DataRow.Item
                                ' throws ArgumentException for an unknown column name.
                                For k As Integer = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                    .Item(DsOprDet.Tables(0).Rows(k)("GLHeadName")) = 0.00
                                Next
                                .Item("BrID") = DsApp.Tables("ApprRec").Rows(j)("BrID")
                                .Item("PrdID") = DsApp.Tables("ApprRec").Rows(j)("PrdID")
                                .Item("AcctID") = DsApp.Tables("ApprRec").Rows(j)("AcctID")
                                ' The amount is rounded first and then negated, so it is stored as
                                ' positive. An OverDueAmt of -125.456 becomes -125.46 and is
                                ' stored as 125.46.
                                .Item("TxnAmount") = Math.Round(CDbl(dview.Table.DefaultView(i)("OverDueAmt")), 2) * (-1)
                                .Item("TxnBranch") = strOprBrID
                                ' Only the first record of the same account flagged MainHead = "Y"
                                ' receives the amount in its GL head column. Exit For stops the
                                ' search after that record.
                                For k As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                    temp = DsApp.Tables("ApprRec").Rows(j)("BrID") = DsApp.Tables("ApprRec").Rows(k)("BrID") And DsApp.Tables("ApprRec").Rows(j)("PrdID") = DsApp.Tables("ApprRec").Rows(k)("PrdID") And DsApp.Tables("ApprRec").Rows(j)("AcctID") = DsApp.Tables("ApprRec").Rows(k)("AcctID") And DsApp.Tables("ApprRec").Rows(k)("MainHead") = "Y"
                                    If temp = True Then
                                        .Item(DsApp.Tables("ApprRec").Rows(k)("GLHeadName")) = Math.Round(CDbl(dview.Table.DefaultView(i)("OverDueAmt")), 2) * (-1)
                                        Exit For
                                    End If
                                Next
                                ' The posting details depend on the option type and product of
                                ' record j. The reply's first element is compared with "-1", and
                                ' its second element is XML.
                                strBOArr = objDalTxn.Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(j)("OptnTypeID"), DsApp.Tables("ApprRec").Rows(j)("PrdID"))
                                temp = strBOArr(0) = "-1"
                                ' The posting columns are filled only when the reply starts with
                                ' "-1". Otherwise the row keeps just its keys and amounts, and
                                ' record j's amounts are not zeroed.
                                If temp = True Then
                                    dstemp = objTdll.FnXMLToDS(strBOArr(1), "")
                                    ' Only the first row of the parsed reply is used.
                                    .Item("AOprtnID") = dstemp.Tables(0).Rows(0)("AOprtnID")
                                    .Item("TxnProduct") = dstemp.Tables(0).Rows(0)("TxnProduct")
                                    .Item("TxnACNo") = dstemp.Tables(0).Rows(0)("TxnACNo")
                                    .Item("Option") = dstemp.Tables(0).Rows(0)("SetlmntID")
                                    .Item("HeadName") = dstemp.Tables(0).Rows(0)("HeadName")
                                    .Item("GLHeadGrp") = dstemp.Tables(0).Rows(0)("GLHeadGrp")
                                    .Item("VchType") = dstemp.Tables(0).Rows(0)("VchType")
                                    .Item("GLType") = dstemp.Tables(0).Rows(0)("GLType")
                                    .Item("GLHead") = dstemp.Tables(0).Rows(0)("GLHead")
                                    .Item("AutoCr") = dstemp.Tables(0).Rows(0)("AutoCr")
                                    .Item("IDHID") = dstemp.Tables(0).Rows(0)("IDHID")
                                    .Item("OprID") = stroprID
                                    .Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0)("CyID")
                                    .Item("TxnChqNo") = " "
                                    .Item("TxnChqDt") = " "
                                    .Item("TxnDraweeBnk") = " "
                                    .Item("TxnDraweeBrn") = " "
                                    .Item("TxnInFavour") = " "
                                    .Item("PKID") = " "
                                    .Item("IsIDH") = strIDHFetch
                                    .Item("GrdRecStatus") = "NI"
                                    .Item("TokenNo") = 0
                                    .Item("TmpVch") = " "
                                    .Item("TxnJVNo") = ""
                                    .Item("ValueDt") = strBusnDt
                                    .Item("AvailDt") = strBusnDt
                                    .Item("Purpose") = "Auto"
                                    .Item("ChargeID") = ""
                                    .Item("Narration") = "Oprtn. ID " & stroprID & " "
                                    .Item("HdrUnqID") = IntHdrCnt
                                    ' Numbers the row one past the grid row count stored in
                                    ' dsCsh's TBLCONTROL.
                                    .Item("InsGrpSlNo") = dsCsh.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1

                                    ' Record j's amounts now sit on the posting row. They are
                                    ' cleared here, after the posting fields are filled, so the
                                    ' same amount is not carried again.
                                    DsApp.Tables("ApprRec").Rows(j)("OverDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(j)("PendAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(j)("CurrDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(j)("CurrPendingAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(j)("PrevDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(j)("PrevPendingAmt") = 0
                                End If
                            End With
                        Else
                            ' Reached only after a row exists. The same option-type and sign
                            ' checks decide whether this record's amount is added to the last row.
                            temp = haveEmptyOptn <> 0 And dview.Table.DefaultView(i)("OptnTypeID") <> 1 And dview.Table.DefaultView(i)("OverDueAmt") < 0
                            If temp = True Then
                                With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                    ' The overdue amount is sign-flipped and added to the running
                                    ' total and to the row's own GL head column. For example,
                                    ' 125.46 followed by -20.00 gives 145.46.
                                    .Item("TxnAmount") -= Math.Round(CDbl(dview.Table.DefaultView(i)("OverDueAmt")), 2)
                                    ' Adds the amount to this record's own GL head column, not to
                                    ' the main-head column chosen when the row was created.
                                    .Item(DsApp.Tables("ApprRec").Rows(j)("GLHeadName")) = .Item(DsApp.Tables("ApprRec").Rows(j)("GLHeadName")) - Math.Round(CDbl(dview.Table.DefaultView(i)("OverDueAmt")), 2)
                                End With
                            End If
                        End If
                    End If
                Next
            Next
            haveEmptyOptn = 0
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches the charges for settlement Setlmnt on the business date, using the account keys in
    ''' dsCsh's header. Each charge is applied in turn to the approval records in ActualApp.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal dsCsh As DataSet, ByVal Setlmnt As String) As String
        Try
            Dim DsChrg As New DataSet
            Dim DsChrgAppend As New DataSet
            Dim InTempChrgRow As Integer
            Dim StrChrgTemp As String

            StrChrgTemp = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Setlmnt, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID"), dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)
            ' An empty reply leaves DsChrg without tables, so no charge is applied and ActualApp
            ' is unchanged.
            If StrChrgTemp <> "" Then
                DsChrg = objTdll.FnXMLToDS(StrChrgTemp, "")
            End If

            If DsChrg.Tables.Count > 0 Then
                If DsChrg.Tables(0).Rows.Count > 0 Then
                    For InTempChrgRow = 0 To DsChrg.Tables(0).Rows.Count - 1
                        DsChrgAppend = FnAppendAdjChrgs(StrUnqID, DsChrg, InTempChrgRow, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID"))
                        ' FnAppendAdjChrgs reads ActualApp from the class-level dsCsh, while this
                        ' line writes to the dsCsh passed in. Charges accumulate from one loop
                        ' pass to the next only when both are the same object.
                        dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(DsChrgAppend)
                    Next InTempChrgRow
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Applies one charge, row intChrg of DsChrg, to a fresh copy of the approval records parsed
    ''' from ActualApp and returns that copy. It does not write the copy back to ActualApp.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String) As DataSet
        Try
            Dim rowInd, InTempChrgRow1 As Integer
            Dim dsTemp1, DsApp, DsChrgAppend As New DataSet
            Dim dview As DataView
            Dim StrAppTemp, Filterstr As String

            StrAppTemp = dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp")
            ' Only row 0 of the calculated result is used, for its ChrgAmt and OptnTypeID.
            dsTemp1 = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))
            DsApp = objTdll.FnXMLToDS(StrAppTemp, "")

            For rowInd = 0 To DsApp.Tables(0).Rows.Count - 1
                dview = New DataView(DsApp.Tables(0))
                ' Checks whether any record of this row's account already holds exactly this
                ' charge amount as its overdue amount under the charge's option type. With a
                ' ChrgAmt of 50, a record whose OverDueAmt is 0 becomes 50 on one pass. On later
                ' passes the filter matches that record and skips the other records of the
                ' account.
                Filterstr = "AcctID='" & DsApp.Tables(0).Rows(rowInd)("AcctID") & "' and BrID='" & DsApp.Tables(0).Rows(rowInd)("BrID") & "' And PrdID='" & DsApp.Tables(0).Rows(rowInd)("PrdID") & "' AND OverDueAmt='" & CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & dsTemp1.Tables(0).Rows(0)("OptnTypeID") & "'"
                dview.Table.DefaultView.RowFilter = Filterstr
                If dview.Table.DefaultView.Count = 0 Then
                    ' Only records whose option type matches the charge get the amount. OptnAmt is
                    ' cleared on those records.
                    If dsTemp1.Tables(0).Rows(0)("OptnTypeID") = DsApp.Tables(0).Rows(rowInd)("OptnTypeID") Then
                        DsApp.Tables(0).Rows(rowInd)("OptnAmt") = 0
                        ' The same amount is added to the overdue, pending, current-due and
                        ' current-pending columns, so these four columns move together. An
                        ' OverDueAmt of 30 with a ChrgAmt of 50 becomes 80.
                        DsApp.Tables(0).Rows(rowInd)("OverDueAmt") = CDbl(DsApp.Tables(0).Rows(rowInd)("OverDueAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        DsApp.Tables(0).Rows(rowInd)("PendAmt") = CDbl(DsApp.Tables(0).Rows(rowInd)("PendAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        DsApp.Tables(0).Rows(rowInd)("CurrDueAmt") = CDbl(DsApp.Tables(0).Rows(rowInd)("CurrDueAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        DsApp.Tables(0).Rows(rowInd)("CurrPendingAmt") = CDbl(DsApp.Tables(0).Rows(rowInd)("CurrPendingAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                    End If
                End If
            Next rowInd


            FnAppendAdjChrgs = DsApp
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like Fn_SAM_sFrameChrgs, but takes the settlement and account keys from a DataView. It
    ''' changes DsAppr directly instead of a copy parsed from ActualApp.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs_Fetch(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
        Try
            Dim DsChrg As New DataSet
            Dim DsChrgAppend As New DataSet
            Dim InTempChrgRow As Integer
            Dim StrChrgTemp As String

            ' Reads the first row of the table's DefaultView, not of Dview's own filter. At least
            ' one row must be visible there, or the index throws.
            StrChrgTemp = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0)("SetGLHeadID"), Dview.Table.DefaultView(0)("BrID"), Dview.Table.DefaultView(0)("PrdID"), Dview.Table.DefaultView(0)("AcctID"), strBusnDt)
            If StrChrgTemp <> "" Then
                DsChrg = objTdll.FnXMLToDS(StrChrgTemp, "")
            End If
            If DsChrg.Tables.Count > 0 Then
                If DsChrg.Tables(0).Rows.Count > 0 Then
                    For InTempChrgRow = 0 To DsChrg.Tables(0).Rows.Count - 1
                        DsChrgAppend = FnAppendAdjChrgs_Fetch(StrUnqID, DsChrg, InTempChrgRow, Dview.Table.DefaultView(0)("PrdID"), DsAppr)
                        ' Each pass overwrites ActualApp, so after the loop it holds DsAppr as it
                        ' stands after the last charge.
                        dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(DsChrgAppend)
                    Next InTempChrgRow
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Does the same per-row charge matching as FnAppendAdjChrgs, but works on the caller's DsAppr.
    ''' </summary>
    Private Function FnAppendAdjChrgs_Fetch(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef DsAppr As DataSet) As DataSet
        Try

            Dim StrAppTemp, StrAppTempFetch, Filterstr As String
            Dim rowInd, InTempChrgRow1 As Integer
            Dim dsTemp1, dsTempApp, DsChrgAppend As New DataSet
            Dim dview As DataView

            dsTemp1 = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))
            ' DataSet is a reference type, so the changes below modify DsAppr itself. The returned
            ' object is the same instance.
            dsTempApp = DsAppr
            For rowInd = 0 To dsTempApp.Tables(0).Rows.Count - 1
                dview = New DataView(dsTempApp.Tables(0))
                Filterstr = "AcctID='" & dsTempApp.Tables(0).Rows(rowInd)("AcctID") & "' and BrID='" & dsTempApp.Tables(0).Rows(rowInd)("BrID") & "' And PrdID='" & dsTempApp.Tables(0).Rows(rowInd)("PrdID") & "' AND OverDueAmt='" & CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & dsTemp1.Tables(0).Rows(0)("OptnTypeID") & "'"
                dview.Table.DefaultView.RowFilter = Filterstr
                If dview.Table.DefaultView.Count = 0 Then
                    If dsTemp1.Tables(0).Rows(0)("OptnTypeID") = dsTempApp.Tables(0).Rows(rowInd)("OptnTypeID") Then
                        dsTempApp.Tables(0).Rows(rowInd)("OptnAmt") = 0
                        dsTempApp.Tables(0).Rows(rowInd)("OverDueAmt") = CDbl(dsTempApp.Tables(0).Rows(rowInd)("OverDueAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        dsTempApp.Tables(0).Rows(rowInd)("PendAmt") = CDbl(dsTempApp.Tables(0).Rows(rowInd)("PendAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        dsTempApp.Tables(0).Rows(rowInd)("CurrDueAmt") = CDbl(dsTempApp.Tables(0).Rows(rowInd)("CurrDueAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                        dsTempApp.Tables(0).Rows(rowInd)("CurrPendingAmt") = CDbl(dsTempApp.Tables(0).Rows(rowInd)("CurrPendingAmt")) + CDbl(dsTemp1.Tables(0).Rows(0)("ChrgAmt"))
                    End If
                End If
            Next rowInd
            FnAppendAdjChrgs_Fetch = dsTempApp
        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Loads strXML into dsCsh, then fetches the approval details for the current operation.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            ' The array has three elements. An operation other than V, M, G, U or H returns all
            ' three as Nothing.
            Dim arrApprDetails(2) As String

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)

            Select Case strOperation
                Case "V", "M"
                    arrApprDetails = FnFetchForEdit()
                Case "G", "U", "H"
                    arrApprDetails = FnFetchForHDU(strXML)
            End Select

            ' For every operation except G, the record status is reported with the approval XML
            ' for stroprID.
            If strOperation <> "G" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(stroprID), ColnEntVar, strApprove, strReject)
            End If

            Return arrApprDetails
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Adding a column whose name already exists throws DuplicateNameException, so each
            ' call must use a new name.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                ' In Visual Basic both an empty string and Nothing compare equal to "", so either
                ' value leaves the new column as DBNull in every row.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
