' Framework entry points for a cash instrument ledger screen. Most calls load the incoming screen
' XML into the shared DataSet dsCsh and the entity collection ColnEntVar through FuncGetXMLString
' and/or FnAsgnXMLToStrVar, then branch on strMnuId and strOperation. Most of them end by
' serialising dsCsh back with FuncSetXMLString. Each entry point returns a three-slot string array
' in which slot 0 is the status ("-1" success, "0" failure) and slot 1 the screen XML. Database
' work opens a connection keyed by strUniqueID and closes it in a Finally. FnTaskGroup queues
' control-state instructions (enable, visible, focus) in TBLOMTASK for the screen.
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports TTRules = WELNONOFRW.FRW.TTRules
Imports TTDeveloper = WELNONOFRW.FRW.TTDeveloper
Imports TTXMLMessage = WELNONOFRW.FRW.TTXMLMessage
Imports CBS_Config = WELNONOFRW.FRW.CBS_Config

Namespace OM
    Partial Public Class OM_CSHInstLdgr_can



        ''' <summary>
        ''' Parses the denomination XML held in TBLCONTROL and swaps its direction per row. For HM6
        ''' the received columns move into the issued ones; for HM7 the issued columns move into the
        ''' received ones. The source is zeroed in both cases. Example under HM6: RecdCnt 5, RecdAmt
        ''' 500 becomes IssdCnt 5, IssdAmt 500, RecdCnt 0, RecdAmt 0. Rows whose source count is 0,
        ''' and every row under other menus, are left as they are. With no table or no rows, the
        ''' parsed DataSet is reserialised unchanged.
        ''' </summary>
        Private Function FnBuildVaultDenomDetl() As String
            Try
                Dim dsDum As New DataSet
                Dim rowCcy As DataRow

                dsDum = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomXml"), "")
                If dsDum.Tables.Count <> 0 AndAlso dsDum.Tables(0).Rows.Count <> 0 Then
                    For inti = 0 To dsDum.Tables(0).Rows.Count - 1
                        rowCcy = dsDum.Tables(0).Rows(inti)
                        ' The two branches are exclusive, so a row is moved at most once. A row
                        ' with RecdCnt 0 under HM6 reaches the ElseIf, which fails because it also
                        ' requires HM7.
                        If rowCcy.Item("RecdCnt") <> 0 And strMnuId = "HM6" Then
                            rowCcy.Item("IssdCnt") = rowCcy.Item("RecdCnt")
                            rowCcy.Item("IssdAmt") = rowCcy.Item("RecdAmt")
                            rowCcy.Item("RecdCnt") = "0"
                            rowCcy.Item("RecdAmt") = "0"
                        ElseIf rowCcy.Item("IssdCnt") <> 0 And strMnuId = "HM7" Then
                            rowCcy.Item("RecdCnt") = rowCcy.Item("IssdCnt")
                            rowCcy.Item("RecdAmt") = rowCcy.Item("IssdAmt")
                            rowCcy.Item("IssdCnt") = "0"
                            rowCcy.Item("IssdAmt") = "0"
                        End If
                    Next
                End If

                Return objTdll.FnDSToXML(dsDum)

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one instruction row into TBLOMTASK for control CtlID. Without IsNewDataRow it
        ''' targets the last existing row, index Count-1, and overwrites it. Any flag left at its
        ''' default, a Char of value Nothing, is stored as an empty string rather than a Y/N value.
        ''' The function declares no return type and returns nothing explicitly, so callers use it
        ''' like a Sub.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Nothing, _
                                Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, _
                                Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim inti As Integer
                Dim rowTask As DataRow
                inti = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                If IsNewDataRow = True Then
                    inti = inti + 1
                    ' After the increment inti equals Rows.Count, so this test holds and a fresh
                    ' row is appended. inti then indexes that new row.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= inti Then
                        rowTask = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(rowTask)
                    End If
                End If

                ' Every call rewrites CTLID and all six flag columns on the targeted row. Calling
                ' with fewer arguments therefore blanks flags a previous call set on that row.
                dsTask.Tables("TBLOMTASK").Rows(inti).Item("CTLID") = CtlID
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("ENABLE") = ""
                End If

                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("VISIBLE") = ""
                End If

                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("READONLY") = ""
                End If

                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("ROWHIDE") = ""
                End If

                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("CLEARCTL") = ""
                End If

                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(inti).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads the screen for display. In IDH mode with a new operation, it runs the cash
        ''' business action under its own connection and validates the instrument group. Otherwise
        ''' it proceeds straight to reading the record. On a non-"0" status, the operations V, U, M,
        ''' H and G read the record with FnSelect and then the denominations with FnGetDenomDet.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                ' Declared with upper bound 2, so slots 0 to 2 exist. Only slots 0 and 1 are
                ' filled here.
                Dim StrLclErrXml(2) As String
                dsCsh = New DataSet

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)

                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)

                ' This branch switches strOperation to "M" before the Select Case below. An IDH
                ' request that starts as new is therefore read back as an open/modify operation.
                If strIsIDH = "Y" And strOperation = "N" Then
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    strOperation = "M"

                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID") = strUserID

                    ' The inner Finally closes the connection opened just above even if the
                    ' business action or group validation throws. The exception still reaches the
                    ' outer Catch and is rethrown.
                    Try
                        StrLclErrXml(0) = CStr(FnOnCashBusnActNew())
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")

                        ' The group check runs only when the business action reported success. Its
                        ' returned array replaces StrLclErrXml, so its slot 0 decides the status
                        ' and its slot 1 carries a message ID on failure.
                        If StrLclErrXml(0) = "-1" Then
                            StrLclErrXml = objDalTxn.Fn_CSH_svaldnInsGrpID(strUniqueID, strOprBrID, strBusnDt, CInt(dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID")))
                        End If
                    Finally
                        objTxn.FuncCloseConnection(strUniqueID)
                    End Try
                Else
                    StrLclErrXml(0) = "-1"

                End If
                ' Only an explicit "0" counts as failure. Any other value, including "-1" or a
                ' status from the group check, goes on to the read step.
                If StrLclErrXml(0) <> "0" Then
                    If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprTag") = strOperation
                    End If
                    Select Case strOperation
                        Case "N"
                        Case "V", "U", "M", "H", "G"
                            ' Open
                            StrLclErrXml = FnSelect(strXml)

                            ' Denominations are read only after FnSelect succeeded. For G the
                            ' status is forced back to "-1", so a G fetch reports success whatever
                            ' FnGetDenomDet returned.
                            If StrLclErrXml(0) = "-1" Then
                                StrLclErrXml(0) = FnGetDenomDet()
                                If strOperation = "G" Then StrLclErrXml(0) = "-1"
                            End If

                        Case Else

                    End Select
                Else
                    StrLclErrXml(0) = "0"
                    ' StrLclErrXml(1) is the message ID of a failed group check; it is replaced with
                    ' the screen XML further down. A failed business action added its own message.
                    If StrLclErrXml(1) <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrLclErrXml(1), "Validation", objTdll.FNReadResource(StrLclErrXml(1), strLang, "MSG"), "")

                End If
                ' In IDH mode the operation tag sent back to the screen is reset to "N". For HM4
                ' and HM5 only, not their ABB variants, the amount field gets enable N, visible Y,
                ' readonly N and rowhide N, with clear left unset.
                If strIsIDH = "Y" Then

                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                    If strMnuId = "HM4" Or strMnuId = "HM5" Then
                        FnTaskGroup(dsCsh, "TTBCSHBusnsAct_TXTTxnAmount", "N", "Y", "N", "N")
                    End If
                End If
                ' Slot 1 is overwritten with the screen XML here, so any message ID from the group
                ' check survives only as the message already appended to StrErrMsg.
                StrLclErrXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

                Return StrLclErrXml
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Dispatches a save by operation code. The confirm, authorise and reject style codes go to
        ''' FnConfirm with AllowOverride; "NF" and "GF" snapshot dsCsh as XML into strScrChangXML
        ''' and then call FnInsertDraft. For any other code the returned array holds three Nothing
        ''' slots. Unlike the fetch, init and event paths, dsCsh is not recreated before loading.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrLclErrXml(2) As String

                ' Set before the dispatch so the header key field list is in place for whichever
                ' routine runs.
                StrHdrFlds = "BrID,PrdID,AcctID"

                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)
                Select Case strOperation
                    Case "NC", "MC", "GC", "VA", "A", "R", "ZC"
                        StrLclErrXml = FnConfirm(strXml, AllowOverride)
                    Case "NF", "GF"
                        strScrChangXML = objTdll.FnDSToXML(dsCsh)
                        StrLclErrXml = CType(FnInsertDraft(strXml), String())
                End Select
                Return StrLclErrXml
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Deletes an instrument ledger entry and its denomination details inside one ReadCommitted
        ''' transaction. It commits only when both steps report "-1". A failed ledger delete rolls
        ''' back with the message ID it returned. A denomination delete returning "0" rolls back
        ''' with P031. Success appends P002.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
            Dim StrLclRetXml(2), StrLclErrXml(2) As String

            Try
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The flag is raised only after the transaction has begun, so the Catch rolls back
                ' only a transaction that exists.
                strTxnFlg = "Y"
                ' CInt on strInsGrp throws for a non-numeric group. Because the transaction is
                ' already open, that exception is rolled back by the Catch.
                StrLclRetXml = InstLdgr.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, CInt(strInsGrp), "CSH", "Y")

                If StrLclRetXml(0) = "-1" Then
                    ' The denomination result replaces the ledger result, so the commit test below
                    ' reflects the second step.
                    StrLclRetXml = objDalTxn.Fn_CSH_sDenomDetail_DEL(strUniqueID, strInsGrp, strBusnDt, strOprBrID)
                    If StrLclRetXml(0) = "0" Then
                        strMsgID = "P031"
                    End If
                Else
                    strMsgID = StrLclRetXml(1)
                End If


                If StrLclRetXml(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    StrLclErrXml(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    StrLclErrXml(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                End If

                StrLclErrXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return StrLclErrXml
            Catch
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
            Try
                dsCsh = New DataSet
                ' In VB.NET "As New" in a multi-name Dim creates a separate Collection for each
                ' name, so the value list and the name list are distinct objects.
                Dim collTmp1, collTmp2 As New Collection

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

                With objBnkSysGen
                    strUserID = .FnRtnEntColValue(ColnEntVar, "evUsrId")
                    strMnuId = .FnRtnEntColValue(ColnEntVar, "evMnuId")
                    strDateTime = .FnRtnEntColValue(ColnEntVar, "evDateTime")
                End With
                ' The connection and session key is the plain concatenation of user, menu and
                ' date-time values read just above. Example: user "A", menu "HM4", time "T" gives
                ' "AHM4T".
                strUniqueID = strUserID & strMnuId & strDateTime

                If strPurpose = "BSOPR" Then
                    With collTmp1
                        .Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        .Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    End With
                    With collTmp2
                        .Add("@p_MnuID")
                        .Add("@p_BrID")
                    End With
                ElseIf strPurpose = "CSHID" Then

                    collTmp1.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    collTmp2.Add("@p_OprBrID")
                End If

                ' The component is initialised before FnRtnListItem is called on it; the result
                ' DataSet replaces dsCsh and is returned as XML.
                objBnkSys.FuncInitComp()

                dsCsh = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, collTmp1, collTmp2)

                Return objTdll.FnDSToXML(dsCsh)
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Prepares a blank screen by clearing the record status and resetting the special value to
        ''' "0". HM6 and HM7 go through FnInitCashOpen and hide the IDH check; other menus stamp the
        ''' current user as cashier unless updating. It then looks up whether denominations are
        ''' required for the header's OprID and stamps date, branch and CyID. The status is "-1"
        ''' whenever no exception occurs.
        ''' </summary>
        Public Function FnInitPage(ByVal strXmlMsg As String) As String()
            Try
                Dim StrLclErrXml(2) As String
                dsCsh = New DataSet
                FnAsgnXMLToStrVar(strXmlMsg, ColnEntVar, dsCsh)


                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "0")
                If strMnuId = "HM6" Or strMnuId = "HM7" Then
                    FnInitCashOpen()
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideIDHCHK")
                Else
                    If strOperation <> "U" Then
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID") = strUserID
                    End If
                End If
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' OprID must already be on the header row at this point. For HM6 and HM7 this
                ' lookup runs after FnInitCashOpen.
                strIsDenmReq = objDalTxn.Fn_CSH_sISDenmReq(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID"))
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("IsDenmReq") = strIsDenmReq

                'initialise business date and opr br id
                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                ' During an update the record's own BrID is kept, while OprBrID in TBLCONTROL is
                ' set in every case.
                If objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "U" Then dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = strOprBrID
                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID

                If strMnuId = "HM5" Or strMnuId = "HM4" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CVType") = "HM4,HS4"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                    ' Only the focus target is passed, so all flags on the task row become empty.
                    ' IsNewDataRow stays False, so this overwrites the last existing TBLOMTASK row
                    ' instead of appending one.
                    FnTaskGroup(dsCsh, "TTNInsGrpID", , , , , , "TTNInsGrpID")
                End If

                StrLclErrXml(0) = "-1"

                StrLclErrXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return StrLclErrXml
            Catch

                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Handles a UI event for control CtlID. It reloads the screen, runs an ABB branch check,
        ''' and captures the account keys for the HM4 family. It then calls FnOnEvntRaise. For HM4
        ''' in modify mode it writes the captured account ID into several XML blobs held in
        ''' TBLCONTROL.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String) As String()
            Try
                Dim StrLclErrXml(2) As String
                dsCsh = New DataSet
                dsDum = New DataSet
                Dim dscust As New DataSet
                objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXmlMsg, ColnEntVar, dsCsh)
                strLang = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                'make sure after asgn xml to str
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprTag") = strOperation

                ' For ABB menus, changing the account of a record whose branch equals the operator
                ' branch fails at once with V002. FnOnEvntRaise is never called in that case.
                If CtlID = "TXTAcctID" And EventName = "TextChanged" Then
                    If strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                        If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID") = dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprBrID") Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", "Same Branch ID does not allow for ABB", "")
                            StrLclErrXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                            StrLclErrXml(0) = "0"
                            Return StrLclErrXml
                        End If
                    End If
                End If


                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    ' These values are taken from the incoming XML before FnOnEvntRaise runs. The
                    ' account ID written into the nested XML further down is the value the screen
                    ' sent, not anything the event handler put in the header.
                    strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID")
                    strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID")

                End If


                If strOperation = "N" Then objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")

                strConn = objBConfg.GetCnStr
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

                ' The handler's array becomes the result, and OprTag is copied again afterwards
                ' because the handler may have changed strOperation.
                StrLclErrXml = FnOnEvntRaise(CtlID, EventName)
                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprTag") = strOperation
                End If
                ' VB gives And higher precedence than Or, so this reads as (account changed and
                ' AcctID blank) or (account changed and OprID blank). An emptied account field
                ' then reports success instead of a failed lookup.
                If CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID") = "" Or CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID") = "" Then
                    StrLclErrXml(0) = "-1"
                End If

                ' OprTag here is the value just refreshed from strOperation for the HM4 family.
                If dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprTag") = "M" And strMnuId = "HM4" Then
                    Dim dsTmps, dsTmps1 As New DataSet

                    dsTmps = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML"), "")
                    dsTmps.Tables(0).Rows(0).Item("AcctID") = strAcctID
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML") = objTdll.FnDSToXML(dsTmps)
                    dsTmps = New DataSet

                    dsTmps = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GrdXml"), "")
                    dsTmps.Tables("ITEMDET").Rows(0).Item("AcctID") = strAcctID
                    ' XMLStr holds XML nested inside the grid XML. The inner document is parsed
                    ' and edited, then written back into the outer row, and only then is the outer
                    ' document serialised into TBLCONTROL.
                    dsTmps1 = objTdll.FnXMLToDS(dsTmps.Tables("ITEMDET").Rows(0).Item("XMLStr"), "")
                    dsTmps1.Tables(0).Rows(0).Item("AcctID") = strAcctID
                    dsTmps.Tables("ITEMDET").Rows(0).Item("XMLStr") = objTdll.FnDSToXML(dsTmps1)
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDet_GrdXml") = objTdll.FnDSToXML(dsTmps)


                    dsTmps = New DataSet
                    dsTmps1 = New DataSet

                    ' This blob is edited in its first table and in its ITEMDET table. The nested
                    ' XMLStr is updated inside-out in the same way as the grid XML above.
                    dsTmps = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDetl"), "")
                    dsTmps.Tables(0).Rows(0).Item("AcctID") = strAcctID
                    dsTmps1 = objTdll.FnXMLToDS(dsTmps.Tables("ITEMDET").Rows(0).Item("XMLStr"), "")
                    dsTmps1.Tables(0).Rows(0).Item("AcctID") = strAcctID
                    dsTmps.Tables("ITEMDET").Rows(0).Item("XMLStr") = objTdll.FnDSToXML(dsTmps1)
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("OprtnDetl") = objTdll.FnDSToXML(dsTmps)

                    dsTmps = New DataSet
                    dsTmps1 = New DataSet
                    dsTmps = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp"), "")
                    dsTmps.Tables(0).Rows(0).Item("AcctID") = strAcctID
                    dsCsh.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(dsTmps)
                    dsTmps1.Dispose()
                    dsTmps.Dispose()

                End If


                StrLclErrXml(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)

                Return StrLclErrXml

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Opens a connection under strUniqueID, asks the data layer for the cashier ID, and
        ''' returns the array stored in the shared field StrLclRet. The connection is closed in the
        ''' Finally. The strBusnDt parameter shadows the class field of the same name inside this
        ''' function.
        ''' </summary>
        Public Function Fn_CSH_sCSelCSHRID(ByVal strBusnDt As String, ByVal strInsGrpID As String, ByVal strBrID As String, ByVal strOprID As String) As String()
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                StrLclRet = objDalTxn.Fn_CSH_sCSelCSHRID(strUniqueID, strBusnDt, strInsGrpID, strBrID, strOprID)
                Return StrLclRet
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        Public Property ParentScrId() As String
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
            Get
                Return _ParentScrId
            End Get
        End Property
        Public Property ParentMnuId() As String
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
            Get
                Return _ParentMnuId
            End Get
        End Property
        Public Property ParentXML() As String
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
            Get
                Return _ParentXML
            End Get
        End Property
        ''' <summary>
        ''' Backs onto XMLSchema, the schema passed to FuncGetXMLString in the fetch, list and event
        ''' paths. It must be set before those calls parse screen XML.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
            Get
                Return XMLSchema
            End Get
        End Property
        Public Property ScrXmlCaption() As String
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
            Get
                Return _ScrXmlCaption
            End Get
        End Property
    End Class
End Namespace
