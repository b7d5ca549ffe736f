Imports WELNONO.CASHIERS
Imports System.Xml.Schema
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.DataSet
Imports System.String
Imports System.Collections.ArrayList
Imports WELNONO.CSH_BL
Imports WELNONO.CSH_DAL
Imports System.Object
Imports WELNONO.DAL_WELNONO

Imports System.Data.SqlClient
Imports WELNONO.DAL_RMSTransaction
Imports WELNONO.DAL_RMSCashier
Imports WELNONO.DAL_FRWIntegration

Namespace Global.WELNONO.CSH_OM
''' <summary>
''' Each public entry point first calls FnAssgnEvToStr, which fills the shared string fields (mode,
''' user, menu, branch, business date, connection key) from the request envelope. Later steps read
''' those fields rather than taking parameters, so the methods depend on that call having run first
''' on the same instance.
''' </summary>
Public Class OM_Vaultopening
    ''' <summary>
    ''' Empty error block passed to every FuncSetXMLString call; validation and database messages
    ''' are appended to it or replace it, and it travels back to the screen with the response.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Arrays declared with upper bound 2 hold three slots: slot 0 carries the status code and slot
    ''' 1 the XML payload or message.
    ''' </summary>
    Private strscreenxml, strLang, strconn, strunqid, StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    Private strmode, strCrtdBy, strCrtdDt, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName As String
    Private strMnuID, strbrid, strdatetime, strbusndt, strcshid As String
    ''' <summary>
    ''' Entity collections filled by FuncGetXMLString when a request is parsed, then handed back to
    ''' FuncSetXMLString to rebuild the response in the screen's format.
    ''' </summary>
    Private colnEntVar() As VB.Collection
    Private dsobj As New DataSet
    Private strTxnFlg As String
    Private objDenom As New WELNONOFRW.FRW.TTDenomination.clsDenomination
    'End of Member and Class Variable Declarations

    'Properties

    Private objdal As New WELNONO.CSH_DAL.DAL_VaultOpening
    Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New WELNONO.CSH_BL.BL_VaultOpening
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ds As New DataSet
    'End of Object Instantiations

#Region "Public Properties"

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

#End Region

    'Functions/Procedures

#Region "Page Specific Functions"


    ''' <summary>
    ''' Builds the opening view for the vault screen. It stamps the branch and business date from
    ''' the envelope onto the first vault row and asks for vault-mode ("V") denominations. It then
    ''' reads the day's status and copies it into the row only when the view call returns "1" with
    ''' at least one row. The result is always code "-1" plus the rebuilt screen XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim dsout As New DataSet
            Dim resarr(2), resarr2(2) As String
            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strxml, colnEntVar, ds)
            ds.Tables("CSH_tVaultDetls").Rows(0)("BrId") = strbrid
            ds.Tables("CSH_tVaultDetls").Rows(0)("BusnsDt") = strbusndt
            ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_GetDenMode") = "V"
            ' Runs before the connection on the next line is opened. FnGetDenomDet opens and
            ' closes its own connection under the same key.
            FnGetDenomDet(ds)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            resarr2 = objdal.FnCsh_sSelStatView(strunqid, strbrid, strbusndt)
            If resarr2(0) = "1" Then
                dsout = objStrManip.FnXMLToDS(resarr2(1), "")
                If dsout.Tables.Count <> 0 Then
                    If dsout.Tables(0).Rows.Count <> 0 Then
                        ds.Tables("CSH_tVaultDetls").Rows(0)("Status") = dsout.Tables(0).Rows(0)("Status")
                    End If
                End If
            End If

            ' "-1" is the success code this class hands back to the screen.
            resarr(0) = "-1"
            resarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return resarr
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on error, so the connection keyed by strunqid is released even
            ' when an exception is rethrown.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function


#End Region
#Region "FnCallFrmUIEvent"
    ''' <summary>
    ''' Parses the screen XML and serialises it straight back without changes, so any control or
    ''' event reaches the screen as an echo. Neither the control name nor the event name is read.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw

        End Try
    End Function
#End Region
#Region "Fetch Functions"
    ''' <summary>
    ''' Handles two fetch modes taken from evOprtnTag. "H" loads a history record by its primary
    ''' key, and "V" refreshes the current day's status and denominations. Any other mode leaves the
    ''' Select without a Return, so the function returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()

        Try
            Dim dsout As New DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    ' In history mode a "-1" from FnchkStat is treated as a failure. Its slot 1
                    ' becomes the error block, and the response goes back with code "1".
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrRet = objdal.FnCsh_sSelStatHis(strunqid, strPKID)
                    ' Any code other than "-1" from the history call counts as a found record. A
                    ' stored "O" is then shown to the user as "Open".
                    If StrRet(0) <> "-1" Then
                        dsout = objStrManip.FnXMLToDS(StrRet(1), "")
                        If dsout.Tables(0).Rows(0)("Status") = "O" Then
                            dsout.Tables(0).Rows(0)("Status") = "Open"
                        End If
                        ' The dataset and table are renamed so that FuncSetXMLString maps the
                        ' history row onto the screen's vault detail entity.
                        dsout.DataSetName = "DETAIL"
                        dsout.Tables(0).TableName = "CSH_tVaultDetls"
                        StrLclRet(0) = "-1"
                        objWELNONO.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, strbrid, "N", "N")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsout, StrErrMsg)
                    Else
                        StrLclRet(0) = "1"
                        ' When no history is found, the localised V017 text is appended as a
                        ' validation message and code "1" is returned.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objStrManip.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsout, StrErrMsg)
                        Return StrLclRet
                    End If
                    Return StrLclRet
                Case "V"
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    ' View mode proceeds only when FnchkStat returns exactly "1". Any other code
                    ' is reported back as an error with code "1".
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrRet = objdal.FnCsh_sSelStatView(strunqid, strbrid, strbusndt)
                    If StrRet(0) = "1" Then
                        dsout = objStrManip.FnXMLToDS(StrRet(1), "")
                        ' Unlike history mode, the "Open" label is written into the request
                        ' dataset, so the response keeps the screen's own data with the status
                        ' replaced.
                        If dsout.Tables(0).Rows(0)("Status") = "O" Then
                            dsobj.Tables("CSH_tVaultDetls").Rows(0)("Status") = "Open"
                        End If
                    End If
                    dsobj.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_GetDenMode") = "V"
                    FnGetDenomDet(dsobj)
                    StrLclRet(0) = "-1"
                    objWELNONO.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
#End Region

    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()

    End Function
#Region "Set Functions"

    ''' <summary>
    ''' Saves a vault opening, and only in mode "E". The status check, approval flags, insert or
    ''' update, and commit or rollback all run in one ReadCommitted transaction. AllowOverride
    ''' forces the check result to "-1", so an override always reaches the update path.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsvault As New DataSet
            Dim dsCheck As New DataSet
            Dim StrRet2(2), StrRet1(2) As String
            Dim loop_i As Integer
            Dim strKey As String

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode

                Case "E"
                    Dim strDBXMl As String
                    Dim StrRet3(2) As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' This flag tells the Catch block that a transaction is open and must be
                    ' rolled back.
                    strTxnFlg = "Y"
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    If AllowOverride = True Then
                        StrLclRet(0) = "-1"
                    End If
                    ' A "0" from FnchkStat blocks the save. Every other code, including the forced
                    ' "-1", continues to the approval lookup.
                    If StrLclRet(0) <> "0" Then
                        StrRet3 = objuna.FnChkApprv(strunqid, strMnuID)
                        ' When FnChkApprv returns "0", the record is approved automatically with
                        ' approver "Auto". Otherwise it is left pending and sent to edit. Empty
                        ' values add the column but leave its cells null.
                        If StrRet3(0) = "0" Then
                            FnAssignToDS(dsobj, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(dsobj, "LSTAPPRVDDT", strCrtdDt)
                            FnAssignToDS(dsobj, "APPROVE", "Y")
                            FnAssignToDS(dsobj, "REJECT", "N")
                            FnAssignToDS(dsobj, "SENDTOEDIT", "N")
                        Else
                            FnAssignToDS(dsobj, "LSTAPPRVDBY", "")
                            FnAssignToDS(dsobj, "LSTAPPRVDDT", "")
                            FnAssignToDS(dsobj, "APPROVE", "N")
                            FnAssignToDS(dsobj, "REJECT", "")
                            FnAssignToDS(dsobj, "SENDTOEDIT", "Y")
                        End If
                        FnAssignToDS(dsobj, "CRTDBY", strUsrID)
                        FnAssignToDS(dsobj, "CRTDDT", strCrtdDt)
                        ' The status is set to "O" (open) and the denomination XML is cleared
                        ' before serialisation, so the large denomination block is not written
                        ' with the row.
                        dsobj.Tables("CSH_tVaultDetls").Rows(0)("Status") = "O"
                        dsobj.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                        strDBXMl = objStrManip.FnDSToXML(dsobj)
                        ' An override updates the existing row and records the modifier. A normal
                        ' save inserts using the full screen XML instead of strDBXMl.
                        If AllowOverride = True Then
                            FnAssignToDS(dsobj, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsobj, "LSTMODDT", strCrtdDt)
                            strDBXMl = objStrManip.FnDSToXML(dsobj)
                            StrLclRet = objdal.Fn_CSH_tVaultDetls_UPD(strunqid, strMnuID, strDBXMl, AllowOverride)
                            StrErrMsg = StrLclRet(1)
                        Else
                            StrLclRet = objdal.FNCSH_sStatus_INS(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), AllowOverride)
                            StrErrMsg = StrLclRet(1)

                        End If
                        ' The DAL result decides the outcome: "-1" commits and any other code
                        ' rolls back. That code is returned to the caller unchanged.
                        If StrLclRet(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strunqid)
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        ' A blocked save returns code "0" with the check's message.
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
            End Select

        Catch ex As Exception
            ' A rollback is attempted only when a transaction was begun, so exceptions raised
            ' before BeginTransaction skip it.
            If strTxnFlg = "Y" Then
                objDATxn.FuncRollbackTransaction(strunqid)
                objDATxn.FuncCloseConnection(strunqid)
            End If

            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Loads vault denominations for the current branch and business date into the TBLCONTROL row
    ''' of dsDen. It first looks up the general vault account. A result of "0" means no account, so
    ''' nothing is loaded and "0" is returned. Once an account exists, the function returns "-1"
    ''' whether the later calls succeed or not.
    ''' </summary>
    Private Function FnGetDenomDet(ByVal dsDen As DataSet) As String
        Try
            Dim strcash As String, strcashrid As String = "0"
            Dim strres(2) As String
            Dim coll As DataColumnCollection
            Dim dr As DataRow

            ' The connection string is refreshed here because this method may run before the
            ' caller has opened its own connection.
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strres(0) = objdal.Fn_CSH_sSelGenVaultAC(strunqid, "VLT")
            If strres(0) <> "0" Then
                strcash = strres(0)
                strcashrid = strcash
            End If
            If strcashrid <> "0" Then
                strres = objdal.Fn_CSH_sSelVaultDenmDetls(strunqid, "VLT", strcash, strbrid, strbusndt)
                If strres(0) = "-1" Then
                    ' The denomination detail XML is stored first. If the sum query then fails,
                    ' the detail XML is cleared again so the screen never shows details without
                    ' totals.
                    dsDen.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = strres(1)
                    '**************************calculation part******************************
                    strres = objdal.Fn_CSH_sSelVaultDenomSum(strunqid, "VLT", strcash, strbrid, strbusndt)
                    If strres(0) = "-1" Then
                        Dim cash As Integer
                        Dim dsDensum As DataSet
                        Dim ds1 As New DataSet
                        ds1.Tables.Add("Table")
                        coll = ds1.Tables(0).Columns
                        ds1.Tables(0).TableName = "ITEMDET"
                        cash = 0
                        ds1.DataSetName = "DenomDet"
                        With coll
                            .Add("CyID", System.Type.GetType("System.String"))
                            .Add("Amount", System.Type.GetType("System.String"))
                            .Add("DenAmt", System.Type.GetType("System.String"))
                        End With
                        dsDensum = objStrManip.FnXMLToDS(strres(1), "")
                        ' One row is added before the loop, and further rows are added only from
                        ' the second iteration on. For example, two currency totals give rows 0
                        ' and 1. If the sum returns no rows, ITEMDET still holds one empty row.
                        dr = ds1.Tables(0).NewRow
                        ds1.Tables(0).Rows.Add(dr)
                        For i As Integer = 0 To dsDensum.Tables(0).Rows.Count - 1
                            If cash > 0 Then ds1.Tables(0).Rows.Add(ds1.Tables(0).NewRow)
                            With ds1.Tables(0).Rows(cash)
                                .Item("CyID") = dsDensum.Tables(0).Rows(i)("CyID")
                                ' Amount and DenAmt are both set from the same Total column.
                                .Item("Amount") = dsDensum.Tables(0).Rows(i)("Total")
                                .Item("DenAmt") = dsDensum.Tables(0).Rows(i)("Total")
                            End With
                            cash = cash + 1
                        Next
                        ' The totals are stored as attribute-style XML in the DenomDet control
                        ' field for the screen's denomination grid.
                        dsDen.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = objStrManip.FnXMLInAttrFrmt(ds1)
                        strres(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        strres(0) = "-1"
                        dsDen.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                    End If
                Else
                    strres(0) = "-1"
                    dsDen.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                End If
            End If

            Return strres(0)
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

#End Region
#Region "Assign Values Functions"

    ''' <summary>
    ''' Replaces the caller's dataset with a fresh one, which works because DS is passed ByRef. It
    ''' parses the request twice: first against the screen schema into the entity collections and
    ''' DS, then into a separate envelope dataset. The envelope's ev* fields populate the shared
    ''' state that every other method reads.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As VB.Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim appdsUIXML As New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, appdsUIXML, DS, StrErrMsg)
        strScrID = appdsUIXML.Tables(0).Rows(0)("evScrId")
        strUsrID = appdsUIXML.Tables(0).Rows(0)("evUsrId")
        strmode = appdsUIXML.Tables(0).Rows(0)("evOprtnTag")
        strMnuID = appdsUIXML.Tables(0).Rows(0)("evMnuId")
        strCrtdDt = appdsUIXML.Tables(0).Rows(0)("evLogDt")
        strLang = appdsUIXML.Tables(0).Rows(0)("evUsrBrwLang")
        strdatetime = appdsUIXML.Tables(0).Rows(0)("evDateTime")
        strTblName = DS.Tables(0).TableName
        ' The connection key joins user, menu and timestamp. For example, "U1", "M5" and "T" give
        ' "U1M5T", so each request gets its own entry in the connection manager.
        strunqid = strUsrID & strMnuID & strdatetime
        strconn = objconfig.GetCnStr
        strbrid = appdsUIXML.Tables(0).Rows(0)("evBrId")
        strbusndt = appdsUIXML.Tables(0).Rows(0)("evBusnsDt")
        ' The record-status key is the branch and business date separated by a pipe. Branch "001"
        ' and date "B" give "001|B".
        strScrMVal = strbrid & "|" & strbusndt
        strscreenxml = objStrManip.FnDSToXML(DS)
        ' A TBLCONTROLDEF table with an HDU_PK_ID value is required. Without one, this line throws
        ' and the whole request fails.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
    End Function
    ''' <summary>
    ''' Adds a string column to the first table only and fills it in every row. An empty value
    ''' leaves the cells null. Adding the same name twice to one dataset makes Columns.Add throw a
    ''' duplicate-name exception.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For loop_ctr As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(loop_ctr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


    'End of Functions/Procedures
End Class
End Namespace
