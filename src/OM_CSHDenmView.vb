' Serves a cashier denomination view screen. Each framework entry point takes an XML message and
' passes it through FnAsgnXMLToStrVar, which parses it into the entity collections and dsCsh and
' fills the shared context fields: user, menu, operation tag, branch, business date and cashier.
' strUniqueID, built in that step, names the database connection that is opened before the
' data-access calls and closed in Finally blocks. FnInitPage seeds the control table for first
' display. FnSetToDB with operation "E" runs FnGetDenomDetl, which chooses a cashier or vault path
' and writes denomination XML and per-currency totals back into the control table. Results go back
' as a three-slot array whose slot 0 is "-1" and slot 1 is the re-serialized XML.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.CASHIERS.DAL
Imports WELNONOFRW.FRW.TTDenomination

Namespace OM
Public Class OM_CSHDenmView

#Region "Variable and Object Declartation"

#Region "Object Declartation"
    'Configuration Reading object
    Private objBConfg As New CBS_Config
    'Transaction Connection Class, Used to execute the data command
    Private objTxn As New DAComCon
    'To avoid piece of code specially for this layer to convert string to XML/ Handle string 
    Private objTDll As New StrManip
    'General Business Logic made for tesing entities and some frequently used functions
    Private objBnkSysGen As New clsWELNONOGEN
    'To Handle activities like read data from screen pass data to screen.
    Private objXMLMsg As New clsXMLMessage
    'Data Access Layer Object Defined for this form to get and put the data
    Private objDALTxn As New DAL_CSHDenmView
    'Denomination Object Declaration
    Private objDenom As New clsDenomination


#End Region

#Region "Module Level Properties"
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Taken from the CashierID of the first CSH_tCashierEntity row on every parse, and used in the
    ''' vault-account and cash-group lookups.
    ''' </summary>
    Private strCshrID As String
#End Region

#Region "Module Level Local Variables"

    Private XMLSchema As String
    Private _ScrXmlCaption As String
    Private strUserID As String
    Private strLogDt As String
    Private strMnuID As String
    Private strScrID As String
    Private strLang As String
    Private strScrKeyVal As String
    Private strOperation As String
    Private strBrID As String
    Private strBusnDt As String
    Private strErrMsg As String
    ''' <summary>
    ''' User ID, menu ID and log date joined together; it is the connection name passed to every
    ''' data-access call.
    ''' </summary>
    Private strUniqueID As String
    Private strAcctID As String
    Private strDateTime As String

    Private strConn As String
    ''' <summary>
    ''' Entity collections filled by the XML parser; the ev* context values are read from them and
    ''' written back into them before the XML is rebuilt.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Screen data for the current call; FnAsgnXMLToStrVar replaces it through its ByRef argument
    ''' each time it runs.
    ''' </summary>
    Private dsCsh As New DataSet
    ''' <summary>
    ''' Holds the value from Fn_CSH_sISDenmReq that FnInitPage copies into TBLCONTROL.IsDenmReq.
    ''' </summary>
    Private strIsDenmReq As String
#End Region

#End Region
#Region "Common Form Function"
    ''' <summary>
    ''' Writes one control instruction (enable, visible, read-only, row hide, clear, focus target)
    ''' into the TBLOMTASK table of dsTask and returns nothing. Without IsNewDataRow it overwrites
    ''' the last existing row, so the table must then hold at least one row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
        Try
            Dim intRowCtr As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim objDR As DataRow

            ' Moving the index one past the last row makes the Count check always true, so a row
            ' is appended. Example: 3 rows gives index 2, then 3; 3 <= 3 adds a row, and index 3
            ' now exists.
            If IsNewDataRow = True Then
                intRowCtr = intRowCtr + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCtr Then
                    objDR = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(objDR)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("CTLID") = CtlID
            ' An omitted Char parameter equals ChrW(0), the value Nothing converts to, so an
            ' explicit ChrW(0) is also stored as an empty string rather than a flag.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("CLEARCTL") = ""
            End If
            ' VB string equality treats Nothing and "" as equal, so either one clears FOCUSTOCTRL.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCtr)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "Framework related Function"
    ''' <summary>
    ''' Parses the message, clears EVRECSTATUS for operation "N" and returns "-1" with the rebuilt
    ''' XML. The other listed operation codes change nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRtnVal(2) As String
            dsCsh = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCsh, strErrMsg, XMLSchema)
            ' FnAsgnXMLToStrVar parses again into a new DataSet and also sets strOperation, which
            ' the Select below depends on.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)

            Select Case strOperation

                Case "N"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)
                Case "V", "U", "M", "H", "G"

            End Select
            strRtnVal(0) = "-1"

            ' The XML is built after the Select, so for "N" it carries the cleared status.
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)

            Return strRtnVal

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only operation "E" produces a result; any other tag returns the array with all slots
    ''' Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRtnVal(2) As String

            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCsh)

            Select Case strOperation
                Case "E"
                    strRtnVal = FnGetDenomDetl()
            End Select

            Return strRtnVal

        Catch
            Throw
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try

        Catch
            Throw
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String

        Try

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares the first display. It reads the denomination-required flag from the database, then
    ''' stamps the business date, view mode "V" and branch into the parsed data before serializing
    ''' it.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRtnVal(2) As String
            dsCsh = New DataSet

            FnAsgnXMLToStrVar(strXmlMsg, ColnEntVar, dsCsh)

            strConn = objBConfg.GetCnStr
            ' The connection is keyed by strUniqueID, so FnAsgnXMLToStrVar must run first; the
            ' Finally block closes it even when a step throws.
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            strIsDenmReq = objDALTxn.Fn_CSH_sISDenmReq(strUniqueID, "1")

            ' TBLCONTROL and CSH_tCashierEntity must each already contain row 0, because these
            ' assignments index it directly.
            dsCsh.Tables("TBLCONTROL").Rows(0)("IsDenmReq") = strIsDenmReq

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsCsh.Tables("TBLCONTROL").Rows(0)("BusnDt") = strBusnDt
            dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_GetDenMode") = "V"
            dsCsh.Tables("CSH_tCashierEntity").Rows(0)("BrID") = strBrID
            strRtnVal(0) = "-1"

            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)

            Return strRtnVal

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        Try

        Catch
            Throw
        End Try

    End Function

#End Region
#Region "Custom Function"

    ''' <summary>
    ''' Both strXML and DS are ByRef, so the caller receives a fresh DataSet and the XML as
    ''' re-serialized by the message helper. Every entry point and FnGetDenomDetl rely on the fields
    ''' set here.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
        Try
            DS = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, strErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, strErrMsg)

            With objBnkSysGen
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuID = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evLogDt")
                strDateTime = .FnRtnEntColValue(Coln, "evDateTime")
                strBusnDt = .FnRtnEntColValue(Coln, "EVBUSNSDT")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
                strBrID = .FnRtnEntColValue(Coln, "evBrID")
            End With

            ' Example: user "U1", menu "M2" and log date "D3" give "U1M2D3".
            strUniqueID = strUserID & strMnuID & strLogDt

            strScrKeyVal = "BrID|BusnDt|CashierID"
            ' CStr throws if the cashier row is absent or CashierID is DBNull, which stops parsing
            ' for the whole call.
            strCshrID = CStr(DS.Tables("CSH_tCashierEntity").Rows(0)("CashierID"))
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Requires a prior FnAsgnXMLToStrVar call on the same instance. It opens its own connection,
    ''' takes the cashier path when AcctID differs from the vault GL account and the vault path when
    ''' they match, and fills CSHDenmDetl_DenomXml and CSHDenmDetl_DenomDet in TBLCONTROL.
    ''' </summary>
    Private Function FnGetDenomDetl() As String()
        Try
            Dim strRtnVal(2) As String
            Dim strcshinggrp, strVaultAcctGLID As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            strAcctID = CStr(dsCsh.Tables("TBLCONTROL").Rows(0)("AcctID"))

            ' An empty AcctID is resolved from branch and cashier; a "0" reply means none was
            ' found, and AcctID stays empty.
            If strAcctID = "" Then
                strRtnVal(0) = objDALTxn.Fn_CSH_sSelVaultAcctID(strUniqueID, strBrID, strCshrID)
                If strRtnVal(0) <> "0" Then
                    strAcctID = strRtnVal(0)
                    dsCsh.Tables("TBLCONTROL").Rows(0)("AcctID") = strAcctID
                End If
            End If

            strRtnVal(0) = Me.objDALTxn.Fn_CSH_sSelGenVaultAC(strUniqueID, "VLT")
            If strRtnVal(0) <> "0" Then
                strVaultAcctGLID = strRtnVal(0)
            End If

            ' Only the cashier path needs a cash group ID. On the vault path the vault GL ID is
            ' carried into slot 0 so that the check below passes.
            If strAcctID <> strVaultAcctGLID Then
                strRtnVal(0) = Me.objDALTxn.Fn_CSH_sSelCSHInsGrpID(strUniqueID, strBrID, strCshrID, strBusnDt, "")
            Else
                strRtnVal(0) = strVaultAcctGLID
            End If

            ' A group of "0", Nothing or "" skips all denomination work; the method then returns
            ' "-1" with the XML unchanged.
            If strRtnVal(0) <> "0" And strRtnVal(0) <> Nothing Then
                strcshinggrp = strRtnVal(0)

                If strcshinggrp <> "0" And strAcctID <> strVaultAcctGLID Then
                    ' On "-1", slot 1 holds the denomination XML. Any other status becomes "-1"
                    ' with empty XML, so the screen still renders.
                    strRtnVal = Me.objDALTxn.Fn_CSH_sSelCSHDenmDetls(strUniqueID, "CSH", strcshinggrp, strBrID, strBusnDt)

                    If strRtnVal(0) = "-1" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = strRtnVal(1)
                        strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)
                    Else
                        strRtnVal(0) = "-1"
                        dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                    End If
                ElseIf strcshinggrp <> "0" And strAcctID = strVaultAcctGLID Then
                    strRtnVal = Me.objDALTxn.Fn_CSH_sSelVaultDenmDetls(strUniqueID, "VLT", strVaultAcctGLID, strBrID, strBusnDt)
                    If strRtnVal(0) = "-1" Then
                        dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = strRtnVal(1)
                    Else
                        strRtnVal(0) = "-1"
                        dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                    End If
                Else
                    strRtnVal(0) = "-1"
                    dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomXml") = ""
                End If

                ' Totals per currency come from the same path choice as the details above.
                If strAcctID <> strVaultAcctGLID Then
                    strRtnVal = Me.objDALTxn.Fn_CSH_sSelCSHDenomSum(strUniqueID, "CSH", strcshinggrp, strBrID, strBusnDt)
                Else
                    strRtnVal = Me.objDALTxn.Fn_CSH_sSelVaultDenomSum(strUniqueID, "VLT", strVaultAcctGLID, strBrID, strBusnDt)
                End If

                ' When the sum call does not return "-1", its own array is returned as is.
                If strRtnVal(0) = "-1" Then
                    Dim dsTemp As DataSet
                    Dim dsTable As New DataSet
                    Dim dcTablCols As DataColumnCollection
                    Dim drTableTemp As DataRow
                    Dim intI As Integer
                    Dim intTempI As Integer

                    ' Builds a DenomDet dataset with one ITEMDET table (CyID, Amount, DenAmt) to
                    ' hold the totals in attribute format.
                    dsTable.Tables.Add("Table")
                    dcTablCols = dsTable.Tables(0).Columns
                    dsTable.Tables(0).TableName = "ITEMDET"
                    intTempI = 0
                    dsTable.DataSetName = "DenomDet"
                    With dcTablCols
                        .Add("CyID", System.Type.GetType("System.String"))
                        .Add("Amount", System.Type.GetType("System.String"))
                        .Add("DenAmt", System.Type.GetType("System.String"))
                    End With

                    dsTemp = objTDll.FnXMLToDS(strRtnVal(1), "")
                    ' A row is added before the loop so the first iteration fills it, and later
                    ' iterations add one row each. Example: two currency rows fill row 0, then add
                    ' and fill row 1.
                    drTableTemp = dsTable.Tables(0).NewRow()
                    dsTable.Tables(0).Rows.Add(drTableTemp)
                    If dsTemp.Tables.Count <> 0 Then
                        If dsTable.Tables(0).Rows.Count <> 0 Then
                            For intI = 0 To dsTemp.Tables(0).Rows.Count - 1
                                Dim drWRow As DataRow
                                If intTempI > 0 Then dsTable.Tables(0).Rows.Add(dsTable.Tables(0).NewRow())
                                drWRow = dsTable.Tables(0).Rows(intTempI)
                                drWRow("CyID") = dsTemp.Tables(0).Rows(intI)("CyID")
                                ' Amount and DenAmt both take the Total column of the sum result.
                                drWRow("Amount") = dsTemp.Tables(0).Rows(intI)("Total")
                                drWRow("DenAmt") = dsTemp.Tables(0).Rows(intI)("Total")
                                intTempI = intTempI + 1
                            Next
                            dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = objTDll.FnXMLInAttrFrmt(dsTable)

                        Else
                            dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = ""
                        End If
                    Else
                        dsCsh.Tables("TBLCONTROL").Rows(0)("CSHDenmDetl_DenomDet") = ""
                    End If
                    strRtnVal(0) = "-1"
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)
                End If
            Else
                strRtnVal(0) = "-1"
                strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCsh, strErrMsg)
            End If

            Return strRtnVal

        Catch
            Throw
        Finally
            'Closing the Connection 
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Public Properties"


    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' This schema is passed to every XML parse this class performs, so it must be set before any
    ''' entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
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

#End Region

End Class
End Namespace
