' Loads the cashier instrument-ledger screen's XML into the dsCsh DataSet and the ColnEntVar
' entity values, then returns it re-serialized as XML. FnInitPage stamps header defaults (cashier,
' business date, branch, currency, denomination flag) when a page opens. FnCallFrmUIEvent routes
' control events to FnOnEvntRaise, then keeps the header and the nested XML blobs consistent. Each
' public method returns a string array: element 0 holds a status code and element 1 the XML.
' Database work goes through objTxn, using a connection keyed by strUniqueID that is opened just
' before the DAL call and closed in Finally.
Imports System.Globalization
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.Utilities.Primitives
Imports WELNONOFRW.FRW.Utilities
Imports WELNONOFRW.FRW.TTDataType

Namespace OM

    Partial Public Class OM_CSHInstLdgr
        ''' <summary>
        ''' Each helper below is created as soon as an instance is constructed, so every
        ''' OM_CSHInstLdgr carries its own set whether or not a given method uses it.
        ''' </summary>
        Private objDalTxn As New DAL_CSHInstLdgr
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Private objVchEntry As New WELNONO.FAS.clsDAL_VoucherEntry
        Private objBsnscmp As New clsBusnsOprtnComp
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private InstLdgr As New clsInstLdgrPosting

        Private ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
        Private objDenom As New WELNONOFRW.FRW.TTDenomination.clsDenomination
        Private objBLCom As New clsBLBusnValidation
        Private objDALCom As New clsDALBusnValidation
        Private objBrVald As New WELNONO.BRValidation.ClsBRValidation
        Private ObjChrgCal As New clsDmdChrgCalc
        ''' <summary>
        ''' Hindi (India) culture, with user overrides enabled by the True argument.
        ''' </summary>
        Private cul As New System.Globalization.CultureInfo("hi-IN", True)
        ''' <summary>
        ''' A bound of 2 gives three elements (indices 0 to 2); callers read index 0 as the status
        ''' and index 1 as the XML.
        ''' </summary>
        Private StrRtn(2) As String
        Private StrLclRet(2) As String
        Private DsOprDet As New DataSet
        Private strPenAmt(2) As String

        Public Function FnInitPage(ByVal strXmlMsg As String) As String()
            Try
                Dim RtnMsg(2) As String
                dsCsh = New DataSet
                ' Every later dsCsh access assumes the XML produced CSH_tInstLdgrHdr and
                ' TBLCONTROL, each with at least one row.
                FnAsgnXMLToStrVar(strXmlMsg, ColnEntVar, dsCsh)
                ' Each page load starts with an empty record status and a special value of "0".
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "0")
                ' Cash-open menus HM6 and HM7 run their own initialisation and skip the cashier
                ' stamp below.
                If strMnuId = "HM6" Or strMnuId = "HM7" Then
                    FnInitCashOpen()
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideIDHCHK")
                Else
                    ' Update mode keeps the CshrID already on the record; any other operation
                    ' assigns the current user.
                    If strOperation <> "U" Then
                        dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CshrID") = strUserID
                    End If
                End If

                strConn = objBConfg.GetCnStr
                ' The connection must exist before Fn_CSH_sISDenmReq, which reads it by
                ' strUniqueID.
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                strIsDenmReq = objDalTxn.Fn_CSH_sISDenmReq(strUniqueID, dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID"))
                dsCsh.Tables("TBLCONTROL").Rows(0)("IsDenmReq") = strIsDenmReq

                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BusnDt") = strBusnDt
                ' An evOprtnTag of "U" keeps the record's own branch. OprBrID is always copied to
                ' TBLCONTROL, and FnCallFrmUIEvent later compares it with BrID for the ABB menus.
                If objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "U" Then
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                End If
                dsCsh.Tables("TBLCONTROL").Rows(0)("OprBrID") = strOprBrID
                dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                ' The four HM4/HM5 menus, ABB or not, restrict CVType to "HM4,HS4" and build the
                ' TTNInsGrpID task group.
                If strMnuId = "HM5" Or strMnuId = "HM4" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("CVType") = "HM4,HS4"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                    FnTaskGroup(dsCsh, "TTNInsGrpID", ChrW(0), ChrW(0), ChrW(0), ChrW(0), ChrW(0), "TTNInsGrpID", False)
                End If
                RtnMsg(0) = "-1"
                RtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return RtnMsg
            Catch ex As Exception
                ' The bare Throw keeps the original stack trace, and Finally still closes the
                ' connection.
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String) As String()
            Try
                Dim RtnMsg(2) As String
                dsCsh = New DataSet
                dsDum = New DataSet
                Dim ds As New DataSet
                ' The XML is parsed twice: first with XMLSchema through clsXMLMessage, then by
                ' FnAsgnXMLToStrVar, which also fills the values the menu and operation checks
                ' read.
                objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsCsh, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXmlMsg, ColnEntVar, dsCsh)
                strLang = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                dsCsh.Tables("TBLCONTROL").Rows(0)("OprTag") = strOperation
                ' ABB menus reject an account in the operating branch itself. For example, with
                ' BrID "001" and OprBrID "001", V002 is appended and status "0" is returned before
                ' FnOnEvntRaise runs.
                If CtlID = "TXTAcctID" And EventName = "TextChanged" Then
                    If strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                        If dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID") = dsCsh.Tables("TBLCONTROL").Rows(0)("OprBrID") Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", "Same Branch ID does not allow for ABB", "")
                            RtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                            RtnMsg(0) = "0"
                            Return RtnMsg
                        End If
                    End If
                End If
                ' The account, branch and product are captured before the handler runs. The HM4
                ' modify block below writes this captured strAcctID, not whatever the handler
                ' leaves in the header.
                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then
                    strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID")
                    strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("BrID")
                    strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("PrdID")
                End If
                If strOperation = "N" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                End If
                strConn = objBConfg.GetCnStr
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                ' FnOnEvntRaise replaces the whole RtnMsg array. Its status stands unless the
                ' checks below override it, and its element 1 is overwritten at the end.
                RtnMsg = FnOnEvntRaise(CtlID, EventName)
                If strMnuId = "HM4" Or strMnuId = "HM5" Or strMnuId = "HM4_ABB" Or strMnuId = "HM5_ABB" Then

                    ' The handler may change OprTag, so for these menus it is reset to the
                    ' operation mode the request came with.
                    dsCsh.Tables("TBLCONTROL").Rows(0)("OprTag") = strOperation
                End If
                ' And binds tighter than Or, so both halves need CtlID "TXTAcctID". An empty
                ' AcctID or OprID then forces status "-1" over the handler's result.
                If (CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("AcctID") = "" Or (CtlID = "TXTAcctID" And dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0)("OprID") = "")) Then
                    RtnMsg(0) = "-1"
                End If
                ' In HM4 modify mode, the captured account ID is copied into each serialized
                ' detail blob in TBLCONTROL so that they match the header. Each blob is turned
                ' into a DataSet, row 0 is changed, and the result is serialized back.
                If (dsCsh.Tables("TBLCONTROL").Rows(0)("OprTag") = "M") And strMnuId = "HM4" Then
                    Dim dsBOXML, dsOprDetGrdXml, dsOprDetl, dsActApp As New DataSet
                    dsBOXML = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                    dsBOXML.Tables(0).Rows(0)("AcctID") = strAcctID
                    dsCsh.Tables("TBLCONTROL").Rows(0)("BOXML") = objTdll.FnDSToXML(dsBOXML)

                    dsOprDetGrdXml = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml"), "")
                    dsOprDetGrdXml.Tables("ITEMDET").Rows(0)("AcctID") = strAcctID
                    Dim dsinSideOprDetGrdXml As New DataSet

                    ' Nested XMLStr values are rewritten inside-out. The inner DataSet is updated
                    ' and serialized into the outer row before the outer row is serialized;
                    ' otherwise the outer string would keep the old account.
                    dsinSideOprDetGrdXml = objTdll.FnXMLToDS(dsOprDetGrdXml.Tables("ITEMDET").Rows(0)("XMLStr"), "")
                    dsinSideOprDetGrdXml.Tables(0).Rows(0)("AcctID") = strAcctID
                    dsOprDetGrdXml.Tables("ITEMDET").Rows(0)("XMLStr") = objTdll.FnDSToXML(dsinSideOprDetGrdXml)
                    dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDet_GrdXml") = objTdll.FnDSToXML(dsOprDetGrdXml)

                    dsOprDetl = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDetl"), "")
                    dsOprDetl.Tables(0).Rows(0)("AcctID") = strAcctID
                    Dim dsinSideOprDetl As New DataSet
                    dsinSideOprDetl = objTdll.FnXMLToDS(dsOprDetl.Tables("ITEMDET").Rows(0)("XMLStr"), "")
                    dsinSideOprDetl.Tables(0).Rows(0)("AcctID") = strAcctID
                    dsOprDetl.Tables("ITEMDET").Rows(0)("XMLStr") = objTdll.FnDSToXML(dsinSideOprDetl)
                    dsCsh.Tables("TBLCONTROL").Rows(0)("OprtnDetl") = objTdll.FnDSToXML(dsOprDetl)

                    dsActApp = objTdll.FnXMLToDS(dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp"), "")
                    dsActApp.Tables(0).Rows(0)("AcctID") = strAcctID
                    dsCsh.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(dsActApp)
                    ' Only the OprtnDetl DataSets are disposed here; the others go out of scope
                    ' when the method ends.
                    dsinSideOprDetl.Dispose()
                    dsOprDetl.Dispose()
                End If
                ' The XML is serialized last, so it carries every change above as well as any
                ' message the handler appended to StrErrMsg.
                RtnMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, StrErrMsg)
                Return RtnMsg
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The parameters take precedence over the same-named values that the other methods read.
        ''' The DAL result is kept in StrLclRet as well as returned, and the connection is closed in
        ''' Finally.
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

        ''' <summary>
        ''' Backs XMLSchema, which FnCallFrmUIEvent passes to FuncGetXMLString, so it must be set
        ''' before any UI event is routed.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

    End Class

End Namespace
