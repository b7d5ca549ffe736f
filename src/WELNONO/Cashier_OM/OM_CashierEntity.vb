' Handles the server side of a cashier-entity maintenance screen. Each call takes the screen's
' XML, parses it into the shared dataset ds and the entity collection colnEntVar, and most calls
' answer with a string array whose slot 0 is a status and whose slot 1 is the rebuilt screen XML.
' FnSetToDB and FnFetchFrmDB first run FnAsgnXMLToStrVar, which fills the request fields: mode,
' branch, cashier, user, language and unique id. They then branch on the operation tag into save,
' draft, approve, reject, delete or load paths. Writes go through DAL_CashierEntity inside a
' ReadCommitted transaction on a connection keyed by struniqueid, and the approval queue (objuna)
' and draft store (objdraft) are updated in that same transaction. All request state lives in
' instance fields, so an instance serves one call at a time and each call re-parses its own XML
' before reading those fields.
Imports WELNONO.CASHIERS
#Region "Imports Required Namespace"
Imports WELNONO
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW
Imports TTDataAccess
Imports DAL_CASHIERS
Imports BL_CASHIERS
#End Region

#Region "Class OM_CashierEntity"
Namespace Global.WELNONO.Cashier_OM
Public Class OM_CashierEntity

    ''' <summary>
    ''' Request fields are refreshed by FnAsgnXMLToStrVar on each save, fetch or delete, and they
    ''' keep the previous call's values until then. FnRtnListItem and FnInitPage skip that step and
    ''' set only the few fields they read themselves.
    ''' </summary>
    Private strAcctID, strBusnDt, _ScrXmlCaption, strerrmsg, _ScrXmlSchema As String
    Private dss As Data.DataSet
    ''' <summary>
    ''' Scratch table for copies of TBLCONTROLDEF and TBLCONTROL. Copies are taken because a
    ''' DataTable can belong to only one DataSet, and adding one that already sits in ds to another
    ''' set would throw.
    ''' </summary>
    Private dt As New DataTable
    ''' <summary>
    ''' struniqueid is the menu id, user id and request datetime joined together. objtxn uses it as
    ''' the key for this call's connection and transaction, so it must be set before
    ''' FuncCreateConnection.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Arrays declared with bound 2 have slots 0 to 2. Slot 0 carries the status: "-1" for success,
    ''' "0" for failure, or a code passed through from the approval queue. Slot 1 carries the reply
    ''' XML or a message.
    ''' </summary>
    Private StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    Private strchanges, strcashname, struniqueid, strmode, strCrtdBy, strCrtdDt As String, strScrChangXML As String
    Private strScrMnVal, strMnuID, strKeyFld, strPKID, strTblName, strid As String
    ''' <summary>
    ''' strtxnflag is set to "Y" right after each BeginTransaction, and the Catch blocks read it to
    ''' decide whether to roll back before rethrowing.
    ''' </summary>
    Private strMsgID, strlinkid, strprid, strproductid, strtxnflag, strcashid, strLang As String
    Private strDatetime, strBrID, strCyID As String
    ''' <summary>
    ''' Entity-variable collections filled by objxml.FuncGetXMLString. They are read by name, such
    ''' as evMnuId or evBrId, through FnRtnEntColValue and are serialised back with every reply.
    ''' </summary>
    Private colnEntVar() As Collection
    ''' <summary>
    ''' colparam holds the key parameters for the master select. FnFetchFrmDB loads it with BrID
    ''' first and CashierID second, and FnSetToDB resets it to an empty collection.
    ''' </summary>
    Private colparam, colln As Collection
    ''' <summary>
    ''' ds holds the parsed request and is shared by every method. dsby is a copy stamped with audit
    ''' columns before a write, so ds itself goes back to the screen without those added columns.
    ''' </summary>
    Private DsMst, objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis, dssel, ds1, dssupd As New Data.DataSet

    Private tranmode1, tranmode2 As Boolean
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' When ParentMnuId is not empty, a save queues this XML under the parent menu before queuing
    ''' this screen's own XML.
    ''' </summary>
    Private _ParentXML As String
    Private objBLBusnVal As New clsBLBusnValidation
    Private objdal As New DAL_CashierEntity
    Private objbl As New BL_CashierEntity
    Private objxml As New FRW.TTXMLMessage.clsXMLMessage
    Private objWELNONO As New DAL_WELNONO.clsWELNONO
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objStrManip As New FRW.TTDeveloper.StrManip
    Private objdraft As New FRW.TTDraft.DAL_Draft
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Collaborators are created once per instance and reused across calls; objtxn keeps
    ''' connections and transactions by unique id.
    ''' </summary>
    Private objconfig As New FRW.CBS_Config.CBS_Config

#Region "Properties"
    ''' <summary>
    ''' Schema passed to every objxml parse. FnSetToDB and FnFetchFrmDB also copy it to objbl and
    ''' objdal before they validate or write.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region


#Region "SETToDB"
    ''' <summary>
    ''' Saves, drafts, approves, rejects or deletes according to strmode, which is read from
    ''' evOprtnTag. Slot 0 is "-1" when the transaction committed and "0" or another code otherwise.
    ''' AllowOverride is handed unchanged to the DAL writes. A mode matching no branch falls
    ''' through, closes the connection and returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Dim strAuthorizedYN, strRecordModStatus, strAprvdYN As String
        Dim strAprvdYN_2 As String
        Try
            colparam = New Collection

            dsby = New DataSet
            ds = New Data.DataSet
            ' The request is parsed here and again inside FnAsgnXMLToStrVar. The second pass is
            ' the one that fills strmode, the key fields and struniqueid, so it must come before
            ' the connection is opened.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, ScrXmlSchema)
            Call FnAsgnXMLToStrVar(strXml, colnEntVar, ds)
            strconn = objconfig.GetCnStr
            ' The connection is keyed by struniqueid and closed in Finally on every path,
            ' including the early validation returns that follow.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' NC and GC both insert a new master. GC also deletes the draft identified by
            ' HDU_PK_ID once the insert and queueing have succeeded.
            If strmode = "NC" Or strmode = "GC" Then
                objbl.ScrXmlSchema = _ScrXmlSchema

                ' Key validation runs on XML rebuilt from ds before any transaction exists, so a
                ' failure returns its message with nothing written.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    ' OprBrId is re-stamped from evBrId before every reply, so the screen always
                    ' gets the session branch back whichever path returns.
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                ' After account validation passes, its reply XML in slot 1 is parsed back into ds.
                ' Any values the business layer adjusted therefore reach the insert.
                StrLclRet = objbl.FnAccvald(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                objxml.FuncGetXMLString(StrLclRet(1), colnEntVar, ds, strerrmsg, _ScrXmlSchema)

                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strLclCashID As String = ds.Tables(0).Rows(0)("CashierID")

                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ' Here a result of "-1" from the account check is treated as a failure (message
                ' V098), unlike the write calls, where "-1" means success. The check runs before
                ' the transaction begins.
                If objdal.Fn_CSH_tChkCshAcctID(struniqueid, ds.Tables("CSH_tCashierEntity").Rows(0)("BrID"), ds.Tables("CSH_tCashierEntity").Rows(0)("AcctID")) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V098", "Validation", objStrManip.FNReadResource("V098", strLang, "MSG"), "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' The approval check is made outside the transaction. Slot 0 "0" takes the
                ' auto-approved insert; any other value inserts the row for editing and queues the
                ' screen XML for approval.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuID)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                If StrLclRet(0) = "0" Then
                    ' FnAssignToDS adds each audit column to the first table of dsby, so dsby must
                    ' be a fresh copy: adding a column name a second time would throw.
                    dsby = ds.Copy
                    Call FnAssignToDS(dsby, "SendToEdit", "N")
                    Call FnAssignToDS(dsby, "Approve", "Y")
                    Call FnAssignToDS(dsby, "CrtdDt", strCrtdDt)
                    Call FnAssignToDS(dsby, "CrtdBy", strCrtdBy)
                    Call FnAssignToDS(dsby, "Reject", "N")
                    Call FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    Call FnAssignToDS(dsby, "LstApprvdBy", "AUTO")

                    strRecordModStatus = "Y"
                    ' This insert is sent with status "Y" and XML built with the entity variables,
                    ' whereas the queued path below sends plain dataset XML with status "N".
                    StrLclRet = objdal.FuncsCSHInsCashMasDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsby, strerrmsg), strRecordModStatus, AllowOverride)
                Else

                    dsby = ds.Copy
                    strRecordModStatus = "N"
                    Call FnAssignToDS(dsby, "SendToEdit", "Y")
                    Call FnAssignToDS(dsby, "Approve", "N")
                    Call FnAssignToDS(dsby, "CrtdDt", strCrtdDt)
                    Call FnAssignToDS(dsby, "CrtdBy", strCrtdBy)
                    Call FnAssignToDS(dsby, "Reject", "N")
                    StrLclRet = objdal.FuncsCSHInsCashMasDet(struniqueid, objStrManip.FnDSToXML(dsby), strRecordModStatus, AllowOverride)
                    ' strRecordModStatus is "N" in this branch, so P006 is the message appended
                    ' after a successful insert. A failed insert is forced to "0", which skips
                    ' straight past queueing to the rollback.
                    If StrLclRet(0) = "-1" Then
                        ' The queued XML comes from ds, not dsby, so the approval queue holds the
                        ' screen without the audit columns added for the insert.
                        strScrChangXML = objStrManip.FnDSToXML(ds)

                        If strRecordModStatus = "Y" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objStrManip.FNReadResource("P020", strLang, "MSG"), "")
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objStrManip.FNReadResource("P006", strLang, "MSG"), "")
                        End If
                    Else
                        StrLclRet(0) = "0"
                    End If

                    ' With a parent menu, the parent XML is queued first when FnFetchFrmUnAuth
                    ' returns "0" for it, and this screen's XML is queued after that. For example,
                    ' parent fetch "0", parent insert "-1" and own insert "-1" commit; any other
                    ' final result becomes "0" and rolls back.
                    If _ParentMnuId <> "" And StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrID)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) <> "-1" Then
                                    StrLclRet(0) = "0"
                                End If
                            Else
                                StrLclRet(0) = "0"
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strScrChangXML)

                            If StrLclRet(0) <> "-1" Then
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strScrChangXML)

                        If StrLclRet(0) <> "-1" Then
                            StrLclRet(0) = "0"
                        End If
                    End If
                End If

                ' The draft is removed only after a successful GC save. A delete result of "0"
                ' appends P027 and turns the outcome to "0", so the insert rolls back; any other
                ' result sets "-1" and commits.
                If strmode = "GC" And StrLclRet(0) = "-1" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If StrRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objStrManip.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                    Else
                        StrLclRet(0) = "-1"
                    End If
                End If

                ' The single slot-0 value decides commit or rollback, so every step above has to
                ' leave a "-1" there for its work to persist.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                ' Slot 0 keeps the outcome: "-1" committed, "0" rolled back.
                Return StrLclRet
            ElseIf strmode = "MC" Then

                'MC Modify check
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' A key-validation failure in this branch returns "0" in slot 0 with its message.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                ' Unlike NC/GC, this path skips FnAccvald and does not parse the validation reply
                ' back into ds; the update uses the request as parsed.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                ' On this failure a TBLOMTASK instruction is also written that clears TXTAcctID
                ' and moves focus to it. FnTaskGroup overwrites the last existing row, so the
                ' request's TBLOMTASK must already hold at least one row.
                If objdal.Fn_CSH_tChkCshAcctID(struniqueid, ds.Tables("CSH_tCashierEntity").Rows(0)("BrID"), ds.Tables("CSH_tCashierEntity").Rows(0)("AcctID")) = "-1" Then
                    Call FnTaskGroup(ds, "TXTAcctID", , , , , "Y"c, "TXTAcctID")
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V098", "Validation", objStrManip.FNReadResource("V098", strLang, "MSG"), "")
                    StrLclRet(0) = "0"
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuID)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' For an approval check of "0", the master is updated in place with authorized
                ' "N", status "N" and the LSTMODDT/LSTMODBY stamps, and nothing is queued.
                If StrLclRet(0) = "0" Then
                    strAuthorizedYN = "N"
                    strRecordModStatus = "N"
                    dsby = ds.Copy

                    Call FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    Call FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)


                    StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(dsby), AllowOverride, strAuthorizedYN, strRecordModStatus)
                Else
                    ' The screen XML is taken before any stamping, so whatever is queued or
                    ' replaced in the approval queue is the request exactly as parsed.
                    strscreenxml = objStrManip.FnDSToXML(ds)
                    ' The queue is looked up under this screen's own key. "0" writes the update
                    ' authorized "Y" with stamps and then queues the XML, parent first when set.
                    ' Any other value updates without stamps and replaces the queued XML through
                    ' FnUpdateUnAuth.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID)
                    If StrRet(0) = "0" Then
                        strAuthorizedYN = "Y"
                        strRecordModStatus = "N"
                        dsby = ds.Copy

                        Call FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        Call FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(dsby), AllowOverride, strAuthorizedYN, strRecordModStatus)
                        ' Queueing is attempted only when the update did not return "0". Any queue
                        ' result other than "-1" is then forced to "0" so the update rolls back
                        ' with it.
                        If StrLclRet(0) <> "0" Then
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
                                    Else
                                        StrLclRet(0) = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
                            End If 'PArentMnuId
                        End If 'strLcl(0)<>"0"
                    Else
                        strAuthorizedYN = "Y"
                        strRecordModStatus = "N"
                        dsby = ds.Copy

                        StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(dsby), AllowOverride, strAuthorizedYN, strRecordModStatus)
                        ' The FnUpdateUnAuth result becomes the final status only when the update
                        ' did not return "0"; otherwise the update's "0" stands.
                        If StrLclRet(0) <> "0" Then StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If

                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ' Any status other than "-1", including codes passed through from the queue, gets
                ' E001 and a rollback.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objStrManip.FNReadResource("P001", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objStrManip.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf strmode = "NF" Then

                ' NF stores the screen as a new draft without running key or account validation,
                ' so incomplete input can be saved.
                strscreenxml = objStrManip.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuID, strScrMnVal, strBrID, "", strscreenxml, strCrtdBy, strCrtdDt)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objStrManip.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objStrManip.FNReadResource("E001", strLang, "MSG"), "")
                End If
                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                StrLclRet(1) = strerrmsg
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf strmode = "GF" Then

                ' GF updates the existing draft whose key the screen carries in
                ' TBLCONTROLDEF.HDU_PK_ID. Screen mode G puts that key back when a draft is
                ' loaded.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strscreenxml = objStrManip.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strScrMnVal, strscreenxml, strCrtdBy, strCrtdDt)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objStrManip.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objStrManip.FNReadResource("E001", strLang, "MSG"), "")
                End If
                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                StrLclRet(1) = strerrmsg
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
                'Approve
            ElseIf strmode = "A" Then
                ' The transaction begins before FnApprove, so the queue change, the master update,
                ' the balance insert and the queue delete commit or roll back together.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objuna.FnApprove(struniqueid, strMnuID, strScrMnVal, strBrID, strCrtdBy, strCrtdDt)

                ' FnApprove returns codes. "1" proceeds to write. "2" to "5" each map to a message
                ' (P014, P007, P010, P008) and are set to "-1", so they commit without a master
                ' write from this method.
                If StrLclRet(0) = "1" Then
                    ' The approval reply's first table has the queued screen XML in cell 0, and
                    ' its other columns become extra columns on ds. With four columns, for
                    ' example, cells 1 to 3 are added by name.
                    dssupd = objStrManip.FnXMLToDS(StrLclRet(1), "")

                    ds1 = objStrManip.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ' From here ds is the queued screen rather than the request. The master
                    ' update, the final OprBrId stamp and the reply all use it, so the queued XML
                    ' must carry TBLCONTROL.
                    ds = ds1.Copy


                    For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        Call FnAssignToDS(ds, dssupd.Tables(0).Columns.Item(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strRecordModStatus = strmode
                    strAuthorizedYN = "Y"
                    ' The fourth argument receives the mode letter "A" and the fifth "Y". In the
                    ' modify path those same positions carry the authorized flag and then the
                    ' status.
                    StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(ds), AllowOverride, strRecordModStatus, strAuthorizedYN)
                    If StrLclRet(0) = "-1" Then
                        ' The balance row is built from request fields parsed by FnAsgnXMLToStrVar
                        ' (branch, product, account, business date and user), not from the queued
                        ' screen.
                        StrLclRet = objdal.Fn_CSH_sBaln_INS(struniqueid, strBrID, strproductid, strAcctID, strBusnDt, strCrtdBy)
                    End If

                    If StrLclRet(0) = "-1" Then
                        ' The queue entry is deleted only after both writes succeed, so a failure
                        ' leaves it pending once the rollback runs.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "P010"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                    StrLclRet(0) = "-1"
                End If
                ' One message is appended per approval, chosen by the code-to-message mapping
                ' above.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objStrManip.FNReadResource(strMsgID, strLang, "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
                'Reject
            ElseIf strmode = "R" Then
                ' Reject passes "R" and status "N" to the same update call, using the request
                ' dataset as sent rather than the queued screen.
                strAprvdYN = "R"
                strRecordModStatus = "N"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                ' The master is marked rejected only when the queue reject succeeded; both decide
                ' commit or rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMnuID, strScrMnVal, strBrID)
                If StrLclRet(0) = "-1" Then StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(ds), AllowOverride, strAprvdYN, strRecordModStatus)

                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objStrManip.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objStrManip.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf strmode = "D" Then
                ' Delete marks the master with "D" through the update call. No validation runs
                ' first and the approval queue is not touched.
                strAprvdYN_2 = "D"
                strRecordModStatus = "N"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objdal.FuncsCSHUpdCashMasDet(struniqueid, objStrManip.FnDSToXML(ds), AllowOverride, strAprvdYN_2, strRecordModStatus)

                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "Process", objStrManip.FNReadResource("P002", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objStrManip.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            End If

        Catch ex As Exception
            ' On an exception the transaction is rolled back when strtxnflag reads "Y", and the
            ' exception is rethrown to the caller unchanged.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            Throw
        Finally
            ' The connection is closed for struniqueid on every exit path, after any commit or
            ' rollback above.
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function
#End Region

#Region "Fetch and Set Pkey"
    ''' <summary>
    ''' Loads the screen for modify (M), verify (V), new-key check (N), draft (G), queued-change (U)
    ''' or H modes. No transaction is opened here. A mode with no branch, or G with no draft row,
    ''' returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        Dim nIndex, i, j, w As Integer
        Dim dsresult As Data.DataSet
        Dim colPKParam As Collection
        Try
            colparam = New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Call FnAsgnXMLToStrVar(strxml, colnEntVar, ds)
            ' The master select reads its key from colparam in this order: branch, then cashier.
            colparam.Add(ds.Tables(0).Rows(0).Item("BrID"))
            colparam.Add(ds.Tables(0).Rows(0).Item("CashierID"))
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' For U, M and V, the record status is read by branch, cashier and currency before the
            ' mode branch runs.
            If strmode = "U" Or strmode = "M" Or strmode = "V" Then
                dsnew = New System.Data.DataSet
                StrLclRet = objdal.Fn_CSH_sSelRecStatEnt(struniqueid, strBrID, strcashid, strCyID)

                ' Any result other than "0" is treated as a found row. Its SendToEdit, LstModBy
                ' and LstModDt go into evRecModifiedStatus, evModifiedBy and evModifiedDate, which
                ' travel back with the reply.
                If StrLclRet(0) <> "0" Then
                    dsnew = objStrManip.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew.Tables(0).Rows(0)("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew.Tables(0).Rows(0)("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew.Tables(0).Rows(0)("LstModDt"))
                End If
            End If


            If strmode = "M" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then 'key fieds are blank the exit from th page
                    strerrmsg = StrLclRet(1)
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    objxml.FuncGetXMLString(StrLclRet(1), colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                    dss = New Data.DataSet
                    dsresult = New Data.DataSet

                    ' FnReturnRecStatusEnt runs after the approval check, with flags "Y" and "N".
                    ' Its return value is not used; it works through colnEntVar, which is sent
                    ' with the reply.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuID)
                    objWELNONO.FnReturnRecStatusEnt(struniqueid, strLang, strMnuID, strScrMnVal, colnEntVar, strmode, strBrID, "Y", "N")
                    ' With approval check "0", the master is shown directly and the approval queue
                    ' is not consulted.
                    If StrLclRet(0) = "0" Then


                        StrRet = objdal.FuncCSHSelCashMasDet(struniqueid, colparam, strLang)
                        dssel = objStrManip.FnXMLToDS(StrRet(1), "")

                        ' The display columns and CyID come from the request. FnAssignToDS adds
                        ' them as new columns, so the select reply must not already contain these
                        ' names.
                        Call FnAssignToDS(dssel, "DBrID", ds.Tables(0).Rows(0).Item("DBrID"))
                        Call FnAssignToDS(dssel, "DCashierID", ds.Tables(0).Rows(0).Item("DCashierID"))
                        Call FnAssignToDS(dssel, "DAcctID", ds.Tables(0).Rows(0).Item("DAcctID"))
                        Call FnAssignToDS(dssel, "CyID", ds.Tables(0).Rows(0).Item("CyID"))

                        ' A copy is needed because TBLCONTROLDEF still belongs to ds, and one
                        ' DataTable cannot be added to two DataSets.
                        dt = ds.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dt)

                        ' Only TBLCONTROLDEF is added here. The branch goes into the request's
                        ' TBLCONTROL (ds), which the answer built from dssel does not carry.
                        ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet
                    Else
                        ' The queue lookup decides the branch. "0" means nothing is pending and
                        ' the master is shown, "6" shows P009 with the request, and any other
                        ' value loads the pending screen.
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuID, strScrMnVal, strBrID)
                        If StrLclRet(0) = "0" Then

                            StrRet = objdal.FuncCSHSelCashMasDet(struniqueid, colparam, strLang)

                            dssel = objStrManip.FnXMLToDS(StrRet(1), "")
                            ' An empty select reply, with no table or no row, returns V017 and
                            ' status "0" on the request data.
                            If dssel.Tables.Count > 0 Then
                                If dssel.Tables(0).Rows.Count > 0 Then

                                    Call FnAssignToDS(dssel, "DBrID", ds.Tables(0).Rows(0).Item("DBrID"))
                                    Call FnAssignToDS(dssel, "DCashierID", ds.Tables(0).Rows(0).Item("DCashierID"))
                                    Call FnAssignToDS(dssel, "DAcctID", ds.Tables(0).Rows(0).Item("DAcctID"))
                                    Call FnAssignToDS(dssel, "CyID", ds.Tables(0).Rows(0).Item("CyID"))

                                    dt = ds.Tables("TBLCONTROLDEF").Copy()
                                    dssel.Tables.Add(dt)
                                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                                    StrLclRet(0) = "-1"
                                Else
                                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "Validation", objStrManip.FNReadResource("V017", strLang, "MSG"), "")
                                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                                    StrLclRet(0) = "0"
                                End If
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "Validation", objStrManip.FNReadResource("V017", strLang, "MSG"), "")
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                                StrLclRet(0) = "0"
                            End If 'dssel.count >0
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "6" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objStrManip.FNReadResource("P009", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        ElseIf StrLclRet(0) <> "0" Then
                            ' Columns are copied by position into the request's first table, so
                            ' the queued XML must list the same columns in the same order. Column
                            ' 3 of the request, for example, takes column 3 of the queued row
                            ' whatever its name.
                            dss = objStrManip.FnXMLToDS(StrLclRet(1), "")
                            dsresult = objStrManip.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                            For i = 0 To ds.Tables(0).Columns.Count - 1
                                ds.Tables(0).Rows(0).Item(i) = dsresult.Tables(0).Rows(0).Item(i)
                            Next
                            If ds.Tables(0).Rows.Count > 0 Then
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            End If
                        Else
                            StrRet = objdal.FuncCSHSelCashMasDet(struniqueid, colparam, strLang)
                            dssel = objStrManip.FnXMLToDS(StrRet(1), "")

                            Call FnAssignToDS(dssel, "DBrID", ds.Tables(0).Rows(0).Item("DBrID"))
                            Call FnAssignToDS(dssel, "DCashierID", ds.Tables(0).Rows(0).Item("DCashierID"))
                            Call FnAssignToDS(dssel, "DAcctID", ds.Tables(0).Rows(0).Item("DAcctID"))
                            Call FnAssignToDS(dssel, "CyID", ds.Tables(0).Rows(0).Item("CyID"))

                            dt = ds.Tables("TBLCONTROLDEF").Copy()
                            dssel.Tables.Add(dt)

                            ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                            StrLclRet(0) = "-1"
                        End If 'fetchfromunauth
                        Return StrLclRet
                    End If 'chkapprove
                End If 'm keyvalidation
            ElseIf strmode = "V" Then 'verification Mode
                ' Verify mode shows the stored master for checking. Unlike M, it does not consult
                ' the approval queue.
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then 'key fieds are blank the exit from th page
                    strerrmsg = StrLclRet(1)
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    objxml.FuncGetXMLString(StrLclRet(1), colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                    StrRet = objdal.FuncCSHSelCashMasDet(struniqueid, colparam, strLang)
                    ' Only "-1" counts as a successful select. Otherwise StrRet(1) is passed back
                    ' as the message text with status "0".
                    If StrRet(0) = "-1" Then
                        dssel = objStrManip.FnXMLToDS(StrRet(1), "")
                        ' No table or no row in the reply is reported with P019 and status "0".
                        If dssel.Tables.Count = "0" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Validation", objStrManip.FNReadResource("P019", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        ElseIf dssel.Tables(0).Rows.Count = "0" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Validation", objStrManip.FNReadResource("P019", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        Else
                            Call FnAssignToDS(dssel, "DBrID", ds.Tables(0).Rows(0).Item("DBrID"))
                            Call FnAssignToDS(dssel, "DCashierID", ds.Tables(0).Rows(0).Item("DCashierID"))
                            Call FnAssignToDS(dssel, "DAcctID", ds.Tables(0).Rows(0).Item("DAcctID"))
                            Call FnAssignToDS(dssel, "CyID", ds.Tables(0).Rows(0).Item("CyID"))

                            dt = ds.Tables("TBLCONTROLDEF").Copy()
                            dssel.Tables.Add(dt)

                            ' V also adds a copy of TBLCONTROL, and OprBrId is stamped on that
                            ' copy in dssel. M instead stamps the request's own TBLCONTROL.
                            dt = New DataTable
                            dt = ds.Tables("TBLCONTROL").Copy()
                            dssel.Tables.Add(dt)

                            objWELNONO.FnReturnRecStatusEnt(struniqueid, strLang, strMnuID, strScrMnVal, colnEntVar, strmode, strBrID, "Y", "N")

                            dssel.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                            StrLclRet(0) = "-1"
                            Return StrLclRet
                        End If
                    Else
                        strerrmsg = StrRet(1)
                        ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                End If
            ElseIf strmode = "N" Then
                'N New-check for key vale duplication
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' N checks only the key. Validation receives the raw request XML, and when it
                ' passes the validation reply is returned unchanged in both slots.
                objbl.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, strxml)

                If StrLclRet(0) = "0" Then 'key fieds are blank the exit from th page
                    strerrmsg = StrLclRet(1)
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strmode = "G" Then 'G-Go Retrieving the value from Draft and bind it to the screen
                ' The draft reply's first cell holds the saved screen XML, which is parsed a
                ' second time below.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objStrManip.FnXMLToDS(StrLclRet(1), "")


                ' When no draft row exists, this branch falls through and the method returns
                ' Nothing.
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objStrManip.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' Draft columns are copied by position into the request, so the draft must
                    ' have the same column order as the current screen.
                    For i = 0 To ds.Tables(0).Columns.Count - 1
                        ds.Tables(0).Rows(0).Item(i) = dsdraft.Tables(0).Rows(0).Item(i)
                    Next
                    ' HDU_PK_ID is put back so a later GF save updates, or a GC save deletes, this
                    ' same draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strmode = "U" Then 'u-UnAuthorize

                ' The queued screen XML replaces the request entirely, and slot 0 keeps whatever
                ' status FnGETUnAuth returned.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objStrManip.FnXMLToDS(StrLclRet(1), "")

                dsnew = objStrManip.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                objWELNONO.FnReturnRecStatusEnt(struniqueid, strLang, strMnuID, strScrMnVal, colnEntVar, strmode, strBrID, "N", "N")

                dsnew.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)

                Return StrLclRet

            ElseIf strmode = "H" Then

                ' H selects the master by HDU_PK_ID alone and blanks the three display columns,
                ' because the D-prefixed names are added fresh to the selected data.
                dsobj = New DataSet
                colPKParam = New Collection
                colPKParam.Add(strPKID)
                StrRet = objdal.FuncCSHSelGetCashMasDet(struniqueid, colPKParam)
                dsobj = objStrManip.FnXMLToDS(StrRet(1), "")

                Call FnAssignToDS(dsobj, "DBrID", "")
                Call FnAssignToDS(dsobj, "DCashierID", "")
                Call FnAssignToDS(dsobj, "DAcctID", "")

                dt = ds.Tables("TBLCONTROLDEF").Copy()
                dsobj.Tables.Add(dt)

                dt = New DataTable
                dt = ds.Tables("TBLCONTROL").Copy()
                dsobj.Tables.Add(dt)

                objWELNONO.FnReturnRecStatusEnt(struniqueid, strLang, strMnuID, strScrMnVal, colnEntVar, strmode, strBrID, "N", "N")
                dsobj.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg)
                StrLclRet(0) = "-1"

                Return StrLclRet
            End If 'p mode


        Catch ex As Exception
            ' No transaction is opened in this method, so the Catch only rethrows while Finally
            ' closes the connection.
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
#End Region

#Region "Delete from DB"
    ''' <summary>
    ''' Deletes the master row for the parsed branch and cashier inside a transaction. No return
    ''' type is declared, so the status array is returned as Object.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strxml As String, ByVal blnAllowOverride As Boolean)
        Try

            Dim strAuthorizedYN, strDelRet(2), strRecordModStatus As String
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Call FnAsgnXMLToStrVar(strxml, colnEntVar, ds)
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted) ' set with db
            strtxnflag = "Y"
            objdal.ScrXmlSchema = _ScrXmlSchema
            ' The delete uses strBrID and strcashid, taken from CSH_tCashierEntity by
            ' FnAsgnXMLToStrVar.
            StrLclRet = objdal.FuncsCSHDelCashMasDet(struniqueid, strBrID, strcashid)

            If StrLclRet(0) = "-1" Then
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objStrManip.FNReadResource("P004", strLang, "MSG"), "")
                StrLclRet(1) = strerrmsg
            Else
                ' A failure appends the same P004 code as success, but under category ERROR, and
                ' the transaction rolls back.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "ERROR", objStrManip.FNReadResource("P004", strLang, "MSG"), "")
                StrLclRet(1) = strerrmsg
            End If

            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            ' The reply is built after the commit or rollback, so it reflects the final outcome.
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function
#End Region

#Region "ListItem"
    ''' <summary>
    ''' Returns a plain XML string of list items, not a status array. FuncInitComp runs before the
    ''' parse.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try
            ds = New Data.DataSet
            objWELNONO.FuncInitComp()


            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")

            ' The unique id is formed the same way as in FnAsgnXMLToStrVar, but no connection is
            ' opened or closed in this method.
            struniqueid = strMnuID & strCrtdBy & strDatetime

            ' The shared colparam field is passed as is, so its contents are whatever an earlier
            ' FnSetToDB or FnFetchFrmDB on this instance left there.
            ds = objWELNONO.FnRtnListItem(struniqueid, strpurpose, colparam, Nothing)

            Return objStrManip.FnDSToXML(ds)

        Catch ex As Exception
            Throw
        End Try


    End Function
#End Region

#Region "InitPage"
    ''' <summary>
    ''' Prepares an empty entry screen, filling in branch, branch name and currency from the session
    ''' variables. The local dsobj and StrLclRet shadow the fields of the same names.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim dsobj As New Data.DataSet
            Dim StrLclRet(2) As String
            dsobj.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dsobj, strerrmsg, _ScrXmlSchema)
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' The session branch evBrId is written into BrId before the name lookup, which reads
            ' it back from the first table.
            dsobj.Tables("CSH_tCashierEntity").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strconn = objconfig.GetCnStr

            struniqueid = strMnuID & strCrtdBy & strDatetime
            objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The lookup returns branch-name XML, or an empty string when there is none, in which
            ' case DBrId is left as parsed.
            StrLclRet(0) = objBLBusnVal.Fn_sSelBrName(struniqueid, dsobj.Tables(0).Rows(0).Item("BrId"))
            If (StrLclRet(0) <> "") Then
                ds1 = objStrManip.FnXMLToDS(StrLclRet(0), "")
                dsobj.Tables("CSH_tCashierEntity").Rows(0).Item("DBrId") = ds1.Tables(0).Rows(0).Item("BrName")
            End If

            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsobj.Tables("CSH_tCashierEntity").Rows(0).Item("CyID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "EVBRCYID")

            ' Status is "-1" whether or not a branch name was found.
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Echoes the parsed screen back with status "-1". ctrlname, Eventname and blnAllowOverride do
    ''' not affect the result.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean)
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            StrRet(0) = "-1"
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " Def Funct"

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. Each optional flag left unset is stored as
    ''' "". Without IsNewDataRow the last existing row is overwritten, so the table needs at least
    ''' one row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim nIndex As Integer
        Dim drw As DataRow
        Try

            ' With two rows nIndex is 1. When IsNewDataRow is set it becomes 2, which is not below
            ' the count of 2, so a row is appended at index 2.
            nIndex = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                nIndex = nIndex + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= nIndex Then
                    drw = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drw)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("CTLID") = CtlID
            ' An omitted Char defaults to Nothing, which is Chr(0), so an explicit Chr(0) is also
            ' treated as unset.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("CLEARCTL") = ""
            End If
            ' In Visual Basic an empty string compares equal to Nothing, so passing "" for
            ' FocusToCtlID also writes "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(nIndex).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills the request fields from the XML. It parses into the colnEntVar field whatever
    ''' collection is passed as Coln. TBLCONTROLDEF and CSH_tCashierEntity must each have a row 0,
    ''' or the reads below throw.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Try

            objxml.FuncGetXMLString(strXML, colnEntVar, DS, strerrmsg, ScrXmlSchema)
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The queue and draft key joins branch, cashier and currency with "|". For example,
            ' "001", "C01" and "INR" give "001|C01|INR".
            strScrMnVal = DS.Tables("CSH_tCashierEntity").Rows(0)("BrID") + "|" + DS.Tables("CSH_tCashierEntity").Rows(0)("CashierID") + "|" + DS.Tables("CSH_tCashierEntity").Rows(0)("CyID")
            strAcctID = DS.Tables("CSH_tCashierEntity").Rows(0)("AcctID")
            strBrID = DS.Tables("CSH_tCashierEntity").Rows(0)("BrID")
            strproductid = DS.Tables("CSH_tCashierEntity").Rows(0)("PrdID")

            strTblName = DS.Tables(0).TableName
            strCyID = DS.Tables("CSH_tCashierEntity").Rows(0)("CyID")
            DS.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            strcashid = DS.Tables("CSH_tCashierEntity").Rows(0)("CashierID")

            ' For example, menu "M10", user "U7" and datetime "1200" give "M10U71200", the key
            ' used for this call's connection.
            struniqueid = strMnuID & strCrtdBy & strDatetime

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets row 0 to ItmVal. The name
    ''' must be new, since DataColumnCollection.Add throws on a duplicate, and the table needs a row
    ''' 0.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try


            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try


    End Function

#End Region
End Class
End Namespace
#End Region
