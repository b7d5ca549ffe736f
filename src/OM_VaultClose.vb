' Drives a vault-close screen whose entry points parse the request XML into the shared ds dataset
' and the ColnEntVar entity collection, then read session values from them. FnInitPage opens a
' connection keyed by struniqueid and stores the denomination-required flag, branch and business
' date. It then calls FnGetDenomDet, which puts vault denomination XML into TBLCONTROL. FnSetToDB
' does database work only in mode "E": it runs a select check, a vault status check and a vault
' update inside one ReadCommitted transaction, then commits or rolls back. FnInitPage, FnSetToDB
' and FnCallFrmUIEvent reply with an array holding "-1" and the rebuilt screen XML, and
' ScrXmlSchema must be set before any parse.
Imports VB = Microsoft.VisualBasic
Imports TL = WELNONOFRW
Imports WELNONO.WELNONOGEN
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports TTDataAccess.FRW.TTDataAccess
Imports TL.FRW.TTUnAuthorized
Imports WELNONO.fas
Imports WELNONO.DAL_WELNONO
Namespace OM
Public Class OM_VaultClose



#Region "Variable Declaration"
    Dim objDenom As New TL.FRW.TTDenomination.clsDenomination
    Dim objBbkConfig As New TL.FRW.CBS_Config.CBS_Config
    Dim objBConfg As New TL.FRW.CBS_Config.CBS_Config
    Dim ObjBL As New CASHIERS.BL.BL_VaultClose
    Dim objuna As New TL.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdrft As New TL.FRW.TTDraft.DAL_Draft
    Dim objDAL As New DAL.DAL_VaultClose
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New TL.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim strscreenxml As String
    Dim objXMLMsg As New TL.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New TL.FRW.TTDeveloper.StrManip
    Dim Dsparam As New DataSet
    Dim dssupd As New DataSet
    Dim ds1 As New DataSet
    Dim objtll As New TL.FRW.TTDeveloper.StrManip
    Dim objttdev As New TL.FRW.TTDeveloper.StrManip

    Dim objtxn As New DAComCon
    Dim dsby As DataSet = New DataSet
    Dim objxml As New TL.FRW.TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' Session values that FnAsgnXMLToStrVar copies out of ColnEntVar; FnGetDenomDet reads
    ''' stroprBrID and strBusnsDt from here.
    ''' </summary>
    Dim strDateTime, stroprBrID, strOperation, strScrID, strLogDt, strCyID, strUserID, strMsgID As String
    Dim passval As String
    Dim mode As String
    Dim Returnval As String
    Dim strFetch As String
    Dim str, strerrmsg As String

    Private _ScrXmlSchema As String
    Dim XMLSchema As String
    Private _ScrXmlCaption As String
    Dim strconn As String

    Dim StrRet(2), strScreen As String
    Dim StrLclRet(2), StrLRet(2) As String

    Dim strCrtdBy, strMnuid As String
    Dim objdraft As New TL.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Set to "Y" once FnSetToDB has begun a transaction; its Catch rolls back only when this holds
    ''' "Y".
    ''' </summary>
    Dim strtxnflg As String
    ''' <summary>
    ''' struniqueid is the key passed to every objtxn call, so opening, transaction, commit or
    ''' rollback, and close must all see the same value.
    ''' </summary>
    Dim strCrtdDt, strBusnsDt, struniqueid, strScrMnVal, strmode As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strtxnflag As String
    Dim strScrChangXML As String
    Dim strPKID As String
    Dim strlang As String
    Dim strBrId, strBrName As String
    Dim DsSel As New DataSet
    Dim dssnew, dss1 As New DataSet
    ''' <summary>
    ''' Filled through ByRef by each parse and then read with FnRtnEntColValue; it keeps its
    ''' contents between calls on the same instance.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dsreturn, dsret As DataSet
    Dim dsdraft, dss, dsnew As DataSet
    ''' <summary>
    ''' Working dataset shared by all methods; FnAsgnXMLToStrVar replaces it with a new instance,
    ''' while the other parses fill the existing one.
    ''' </summary>
    Dim ds As New DataSet
    Dim strIsDenmReq, stroprID As String

#End Region

    ''' <summary>
    ''' Returns "-1" and the screen XML; the Finally closes the struniqueid connection even when an
    ''' exception is rethrown.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String) As String()


        Try
            Dim ArrStrInit(2) As String
            ds.DataSetName = "DETAIL"

            ' Rewrites strXml and ds through ByRef and sets stroprBrID and strBusnsDt, which
            ' FnGetDenomDet needs, so it has to run first.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, ds)

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(struniqueid, strconn)

            ' The flag is written to row 0 of TBLCONTROL, so the parse must have produced that
            ' table with at least one row.
            strIsDenmReq = objDAL.Fn_CSH_sISDenmReq(struniqueid, "1")
            ds.Tables("TBLCONTROL").Rows(0)("IsDenmReq") = strIsDenmReq


            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strBrName = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrName")


            ds.Tables("CSH_tCashierDetls").Rows(0)("BrID") = strBrId
            ds.Tables("CSH_tCashierDetls").Rows(0)("BusnsDt") = strBusnsDt
            ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_GetDenMode") = "V"


            ' Must come before FuncSetXMLString below so that the denomination fields it writes
            ' into TBLCONTROL are serialized; it opens and closes its own connection under the
            ' same key.
            Call FnGetDenomDet()

            ArrStrInit(0) = "-1"
            ArrStrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)


            Return ArrStrInit
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function

    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try


            ' Parses into the existing ds using the ScrXmlSchema getter, which returns XMLSchema.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)


            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strBrName = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrName")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' With evUsrId "U1", evScrId "VC" and evDateTime "0930", the key is "U1VC0930", and
            ' the connection and transaction below are both opened under it.
            struniqueid = strCrtdBy & strScreen & strDateTime

            passval = objTDll.FnDSToXML(ds)


            If mode = "E" Then

                strconn = objBConfg.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)

                ' From here on, "Y" tells the Catch to roll back before rethrowing.
                strtxnflg = "Y"

                objDAL.ScrXmlSchema = _ScrXmlSchema
                ' The BL result is XML, and the first cell of row 0 in table "Table" picks the
                ' path: "0" returns the V053 validation message, and "-1" goes on to the status
                ' check and the update.
                StrLclRet(0) = ObjBL.FuncSelectDetails(struniqueid, strBrId, strBrName, strBusnsDt)

                dsreturn = objTDll.FnXMLToDS(StrLclRet(0), "")


                If dsreturn.Tables("Table").Rows(0)(0) = "0" Then
                    ' The V053 text is read for en-US, while the other messages use the browser
                    ' language in strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V053", "VALIDATION", objTDll.FNReadResource("V053", "en-US", "MSG"), "")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet

                ElseIf dsreturn.Tables("Table").Rows(0)(0) = "-1" Then


                    ' Replaces the whole StrLclRet array; "0" in element 0 sends the P018 message
                    ' and skips the update.
                    StrLclRet = objDAL.FuncChkVaultstatus(struniqueid, strBrId, strBusnsDt)

                    If StrLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P018", "PROCESS", objTDll.FNReadResource("P018", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else


                        ' Receives the raw request XML rather than the parsed ds; "-1" adds the
                        ' P017 message, and any other result has its element 1 used as the message
                        ' text.
                        StrLclRet = objDAL.FuncVaultUpdate(struniqueid, strBrId, strBusnsDt, strXml, strlang, mode, strMnuid)

                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P017", "PROCESS", objTDll.FNReadResource("P017", strlang, "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else

                            strerrmsg = StrLclRet(1)


                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If

                    ' Commits when the status or update call left "-1", otherwise rolls back; both
                    ' branches set element 0 to "-1", so callers can tell the outcomes apart only
                    ' by the messages in element 1.
                    If StrLclRet(0) = "-1" Then

                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCloseConnection(struniqueid)

                    Else

                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCloseConnection(struniqueid)

                    End If
                    Return StrLclRet

                End If
            End If

        Catch
            ' Rolls back only if a transaction was begun, then rethrows; the Finally still runs
            ' FuncCloseConnection afterwards.
            If strtxnflg = "Y" Then

                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If

            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    Public Function FnFetchFrmDB(ByVal strXml As String) As String()

        Try

            'Intsialise Collection array
            Dim clcn As New Collection
            Dim strmode As String
            Dim StgTbl As New DataTable

            FnAsgnXMLToStrVar(strXml, ColnEntVar, ds)

            ' strXml is now the re-serialized XML that FnAsgnXMLToStrVar wrote back through ByRef,
            ' and it is parsed a second time into the fresh ds with _ScrXmlSchema.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Same key rule as FnSetToDB: user, screen and date-time concatenated.
            struniqueid = strCrtdBy & strScreen & strDateTime

            ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_GetDenMode") = "V"

        Catch
            Throw
        End Try

    End Function


    Function FnDeleteFrmDB(ByVal strXml As String) As String()

    End Function

    Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function

    ''' <summary>
    ''' IsParent in row 0 of the first table picks the evTASKNAME value; the reply reuses the StrRet
    ''' field, so this call overwrites any array it returned earlier.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    ''' <summary>
    ''' Needs table 0 with a row 0; Columns.Add throws if a column named ItmName already exists, and
    ''' a Nothing ItmVal fails on ToString.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim exp As Exception
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch exp
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' DS is replaced by a new DataSet and strXML by the XML rebuilt from it, both through ByRef;
    ''' the reads below use the ColnEntVar field, which is the array both shown callers pass in as
    ''' Coln.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim exp As Exception
        Try
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, strerrmsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, strerrmsg)

            With objWELNONOGEN
                stroprBrID = .FnRtnEntColValue(ColnEntVar, "EVBRID")
                strUserID = .FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOperation = .FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuid = .FnRtnEntColValue(ColnEntVar, "evMnuId")
                strScrID = .FnRtnEntColValue(ColnEntVar, "evScrId")
                strLogDt = .FnRtnEntColValue(ColnEntVar, "evLogDt")
                strCyID = .FnRtnEntColValue(ColnEntVar, "EVBRCYID")
                strBusnsDt = .FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
                strlang = .FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            End With

        Catch exp
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Relies on the struniqueid, stroprBrID and strBusnsDt left by earlier calls and writes into
    ''' row 0 of TBLCONTROL; it returns "-1" unless the sum query yields another element 0, which is
    ''' then returned.
    ''' </summary>
    Private Function FnGetDenomDet() As String
        Dim strvalue As String()
        Dim strInsGrpID As String
        Dim strDenmDetl As String
        Dim strGenVaultAc As String = "0"

        Try
            ReDim strvalue(2)

            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(struniqueid, strconn)


            strInsGrpID = objDAL.Fn_CSH_sSelVaultInsGrpID(struniqueid, stroprBrID, "000", strBusnsDt)

            strvalue(0) = objDAL.Fn_CSH_sSelGenVaultAC(struniqueid, "VLT")
            If strvalue(0) <> "0" Then
                strGenVaultAc = strvalue(0)
            End If


            ' A DAL result of "0" means none. Group "12" with account "0" gives "12,0", and group
            ' "0" with account "A7" gives "A7". When both are "0" the list stays "0" and DenomXml
            ' is cleared.
            If strInsGrpID <> "0" Then
                strInsGrpID = strInsGrpID & "," & strGenVaultAc
            Else
                strInsGrpID = strGenVaultAc
            End If

            ' The combined list is only tested against "0"; the queries below are passed
            ' strGenVaultAc alone.
            If strInsGrpID <> "0" Then

                strvalue = objDAL.Fn_CSH_sSelVaultDenmDetls(struniqueid, "VLT", strGenVaultAc, stroprBrID, strBusnsDt)

                If strvalue(0) = "-1" Then

                    ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = strvalue(1)

                    ' Runs only after the detail query succeeded; if the sum result is not "-1",
                    ' DenomDet is left unset.
                    strvalue = objDAL.Fn_CSH_sSelVaultDenomSum(struniqueid, "VLT", strGenVaultAc, stroprBrID, strBusnsDt)

                    If strvalue(0) = "-1" Then

                        Dim DsDenmDetls1 As DataSet
                        Dim DsDenmDetls As New DataSet
                        Dim nRowCnt As Integer


                        DsDenmDetls.Tables.Add("Table")


                        With DsDenmDetls.Tables(0).Columns
                            DsDenmDetls.Tables(0).TableName = "ITEMDET"
                            nRowCnt = 0
                            DsDenmDetls.DataSetName = "DenomDet"

                            .Add("CyID", Type.GetType("System.String"))
                            .Add("Amount", Type.GetType("System.String"))
                            .Add("DenAmt", Type.GetType("System.String"))
                        End With

                        DsDenmDetls1 = objTDll.FnXMLToDS(strvalue(1), "")

                        Dim drv As DataRow
                        ' One empty row exists before the loop, so row nRowCnt is always present:
                        ' the first source row fills it, and each later one adds a row first. With
                        ' no source rows the table keeps one blank row.
                        drv = DsDenmDetls.Tables(0).NewRow
                        DsDenmDetls.Tables(0).Rows.Add(drv)

                        If DsDenmDetls1.Tables.Count <> 0 Then
                            If DsDenmDetls1.Tables(0).Rows.Count <> 0 Then

                                For RCtr As Integer = 0 To DsDenmDetls1.Tables(0).Rows.Count - 1

                                    If nRowCnt > 0 Then DsDenmDetls.Tables(0).Rows.Add(DsDenmDetls.Tables(0).NewRow)
                                    With DsDenmDetls.Tables(0).Rows(nRowCnt)
                                        .Item("CyID") = DsDenmDetls1.Tables(0).Rows(RCtr)("CyID")
                                        ' Amount and DenAmt both take the source Total; for
                                        ' example, source rows (C1, 500) and (C2, 20) give ITEMDET
                                        ' rows C1/500/500 and C2/20/20.
                                        .Item("Amount") = DsDenmDetls1.Tables(0).Rows(RCtr)("Total")
                                        .Item("DenAmt") = DsDenmDetls1.Tables(0).Rows(RCtr)("Total")
                                    End With
                                    nRowCnt = nRowCnt + 1
                                Next
                            End If
                        End If

                        ' Stored in attribute format as dataset DenomDet with the single table
                        ' ITEMDET.
                        ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = objTDll.FnXMLInAttrFrmt(DsDenmDetls)
                    End If
                    strvalue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    ' The detail query failed, so the DenomXml field is cleared and "-1" is still
                    ' returned.
                    strvalue(0) = "-1"
                    ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                End If
            Else
                strvalue(0) = "-1"
                ds.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
            End If
            Return strvalue(0)
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#Region "XMLSchema Property"

    ''' <summary>
    ''' Sets XMLSchema, read by FnAsgnXMLToStrVar and by the parse in FnSetToDB, and _ScrXmlSchema,
    ''' which the DAL and the other parses read.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
            _ScrXmlSchema = Value
        End Set
    End Property
#End Region

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    

End Class
End Namespace
