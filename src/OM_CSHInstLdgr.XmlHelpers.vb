' These helpers unpack a request XML into class fields, build an approval header XML, roll
' denomination rows up per currency, and read or replace single XML tags. FnRtnXMLForApprvl and
' FnReturnDenomString read fields such as strMnuId, strOprBrID, strInsGrp and strIsIDH that
' FnAsgnXMLToStrVar assigns, so those fields are current only after that call. All of them share
' dsCsh, objTdll, objXMLMsg and objBnkSysGen with the rest of the class. Every Catch rethrows the
' original exception unchanged.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONOFRW.FRW
Imports WELNONO
Imports WELNONOFRW

Namespace OM
    Partial Public Class OM_CSHInstLdgr
#Region "Functions For Misce Screens"
        ''' <summary>
        ''' Folds the source rows into one ITEMDET row per CyID and stores the attribute-format XML
        ''' in TBLCONTROL's CSHDenmDetl_DenomDet. If the source table has no rows, that field
        ''' becomes an empty string. If the source has no tables at all, the field is left as it
        ''' was.
        ''' </summary>
        Private Function FnReturnDenomString(ByVal strxml As String)
            Dim dsDenomGen As DataSet
            Dim dsXml As DataSet
            Dim dcColn As DataColumnCollection
            Dim dtNewRow As DataRow
            Dim dtRow As DataRow
            Dim ctr As Integer
            Try
                dsDenomGen = New DataSet
                dsXml = New DataSet

                dsXml.Tables.Add("Table")
                dcColn = dsXml.Tables(0).Columns
                ' The table and dataset names set here become the names the serialized output
                ' carries. dcColn was taken before the rename and still points at this same
                ' table's columns.
                dsXml.Tables(0).TableName = "ITEMDET"
                ctr = 0
                blnStatus = False

                dsXml.DataSetName = "DenomDet"

                dsDenomGen = objTdll.FnXMLToDS(strxml, "")


                With dcColn
                    .Add("CyID", Type.GetType("System.String"))
                    .Add("Amount", Type.GetType("System.String"))
                    .Add("DenAmt", Type.GetType("System.String"))
                    .Add("TxnType", Type.GetType("System.String"))
                End With

                If dsDenomGen.Tables.Count <> 0 Then
                    If dsDenomGen.Tables(0).Rows.Count <> 0 Then
                        For inti = 0 To dsDenomGen.Tables(0).Rows.Count - 1
                            ' The inner scan sets blnStatus True on the first row that already
                            ' holds this CyID. Otherwise, dblTxnAmount is reset to the current
                            ' source row's TxnAmount.
                            If dsXml.Tables(0).Rows.Count > 0 Then
                                blnStatus = False
                                For intj = 0 To dsXml.Tables(0).Rows.Count - 1
                                    If dsDenomGen.Tables(0).Rows(inti).Item("CyID") = dsXml.Tables(0).Rows(intj).Item("CyID") Then
                                        dblTxnAmount = CDbl((dsDenomGen.Tables(0).Rows(inti).Item("TxnAmount"))) + dblTxnAmount
                                        blnStatus = True
                                        Exit For
                                    Else
                                        dblTxnAmount = CDbl((dsDenomGen.Tables(0).Rows(inti).Item("TxnAmount")))
                                    End If
                                Next
                            Else
                                dblTxnAmount = CDbl((dsDenomGen.Tables(0).Rows(inti).Item("TxnAmount")))
                            End If
                            ' blnStatus, dblTxnAmount, inti and intj are class fields; blnStatus
                            ' starts False on each call.
                            If blnStatus = False Then
                                dtNewRow = dsXml.Tables(0).NewRow
                                dsXml.Tables(0).Rows.Add(dtNewRow)
                                ' ctr counts the rows appended so far. Rows are added only in this
                                ' branch, so Rows(ctr) is the row just added.
                                dtRow = dsXml.Tables(0).Rows(ctr)
                                With dtRow
                                    .Item("CyID") = dsDenomGen.Tables(0).Rows(inti).Item("CyID")
                                    .Item("Amount") = dblTxnAmount

                                    ' With the IDH flag "Y", DenAmt is 0. Otherwise it equals
                                    ' Amount. When rows merge, only Amount grows, so DenAmt keeps
                                    ' the first row's value for that currency.
                                    If strIsIDH = "Y" Then
                                        .Item("DenAmt") = 0
                                    Else
                                        .Item("DenAmt") = dblTxnAmount
                                    End If

                                    ' TxnType comes from the Option of the first source row seen
                                    ' for this currency. Later rows with the same CyID do not
                                    ' change it.
                                    .Item("TxnType") = dsDenomGen.Tables(0).Rows(inti).Item("Option")
                                End With
                                ctr = ctr + 1
                            Else
                                For intj = 0 To dsXml.Tables(0).Rows.Count - 1
                                    If dsDenomGen.Tables(0).Rows(inti).Item("CyID") = dsXml.Tables(0).Rows(intj).Item("CyID") Then
                                        ' Merging adds the source row's TxnAmount, as a new row
                                        ' takes it. For example, USD 100 and then USD 30 give one
                                        ' USD row of 130.
                                        dsXml.Tables(0).Rows(intj).Item("Amount") = CDbl((dsXml.Tables(0).Rows(intj).Item("Amount"))) + CDbl(dsDenomGen.Tables(0).Rows(inti).Item("TxnAmount"))
                                    End If
                                Next
                            End If
                        Next
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = objTdll.FnXMLInAttrFrmt(dsXml)
                    Else
                        dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = ""
                    End If
                End If
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Builds a one-row HeaderDetail table from the class fields and returns it as XML through
        ''' objTdll. TxnSrc is always "CASHIER", and SetlmntID and UIMapID are always empty.
        ''' dsApproval is a class field, so the dataset stays reachable after the call.
        ''' </summary>
        Private Function FnRtnXMLForApprvl(ByVal strOprID As String) As String

            Dim dcColn As DataColumnCollection
            Dim dtNewRow As DataRow
            Try
                dsApproval = New DataSet
                Dim ArrHdr(2) As String

                With dsApproval
                    .DataSetName = "DETAIL"
                    .Tables.Add("Table")
                    dcColn = .Tables(0).Columns
                    .Tables(0).TableName = "HeaderDetail"
                End With

                With dcColn
                    .Add("ScrID", Type.GetType("System.String"))
                    .Add("OprtnID", Type.GetType("System.String"))
                    .Add("SetlmntID", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("UIMapID", Type.GetType("System.String"))
                    .Add("InsGrpID", Type.GetType("System.String"))
                    .Add("BusnDt", Type.GetType("System.String"))
                    .Add("TxnSrc", Type.GetType("System.String"))
                    .Add("CrtdDt", Type.GetType("System.String"))
                    .Add("CrtdBy", Type.GetType("System.String"))
                End With

                dtNewRow = dsApproval.Tables(0).NewRow
                dsApproval.Tables(0).Rows.Add(dtNewRow)

                ' This replaces the "DETAIL" name given above, so the dataset is serialized under
                ' "NewDataSet".
                dsApproval.DataSetName = "NewDataSet"

                With dsApproval.Tables(0).Rows(0)
                    .Item("ScrID") = strMnuId
                    .Item("OprtnID") = strOprID
                    .Item("SetlmntID") = ""
                    .Item("BrID") = strOprBrID
                    .Item("UIMapID") = ""
                    .Item("InsGrpID") = strInsGrp
                    .Item("BusnDt") = strBusnDt
                    .Item("TxnSrc") = "CASHIER"
                    .Item("CrtdDt") = strLogDt
                    .Item("CrtdBy") = strUserID
                End With
                Return objTdll.FnDSToXML(dsApproval)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses strXML into Coln and DS, forces TBLCONTROL's TxnSrc to "M", and writes the
        ''' re-serialized XML back into the ByRef strXML, so the caller sees the changed text. It
        ''' then copies event values from Coln and header values into class fields. Most header
        ''' values come from the class's dsCsh, not from the freshly parsed DS.
        ''' </summary>
        Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim ArrHdr() As String
                DS = New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
                DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M"
                strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
                With objBnkSysGen
                    strOprBrID = .FnRtnEntColValue(Coln, "EVBRID")
                    strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                    strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                    strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                    strScrID = .FnRtnEntColValue(Coln, "evScrId")
                    strLogDt = .FnRtnEntColValue(Coln, "evLogDt")
                    strCyID = .FnRtnEntColValue(Coln, "EVBRCYID")
                    strBusnDt = .FnRtnEntColValue(Coln, "EVBUSNSDT")
                    strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
                    strDateTime = .FnRtnEntColValue(Coln, "evDateTime")
                End With
                ' strScrKeyVal names the key columns, and strScrMnVal below holds their values in
                ' the same order. For example, BusnDt "D1" and CshrID "C7" give "D1|C7".
                strScrKeyVal = "BusnDt|CshrID"
                ' For menu HM4, CVType is split on commas. With "M1,S2", strMnuId becomes "M1" and
                ' strScrID becomes "S2". A value with no comma leaves both unchanged.
                If strMnuId = "HM4" Then
                    ReDim ArrHdr(1)
                    ArrHdr = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CVType").Split(",")
                    If ArrHdr.Length > 1 Then
                        strMnuId = ArrHdr(0)
                        strScrID = ArrHdr(1)
                    End If
                End If
                ' The primary key id, the key values and the IDH fetch flag come from the parsed
                ' DS. The other header values below come from dsCsh.
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = DS.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BusnDt") + "|" + DS.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                ' BOXML is taken only when the operation tag is not "U". For "U", strBsnsXML is
                ' empty.
                If strOperation <> "U" Then
                    strBsnsXML = dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                Else
                    strBsnsXML = ""
                End If
                ' This uses strMnuId after the HM4 override, so the unique id reflects the
                ' substituted menu.
                strUniqueID = strUserID + strMnuId + strDateTime
                stroprID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID")
                strInsGrp = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
                strIsIDH = dsCsh.Tables("TBLCONTROL").Rows(0).Item("ChkForIDH")
                strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID")
                strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")
                strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID")
                strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
                strIsHis = FnIsHisReq(Coln)
                ' This rewrite happens after strUniqueID is built. The id therefore keeps the
                ' original operation context, and only strOperation changes from "M" to "N".
                If strIDHFetch = "Y" And strOperation = "M" Then
                    strOperation = "N"
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Returns the fourteenth comma-separated entry (index 13) of the access-rights value, or
        ''' an empty string when that value is empty. A non-empty list with fewer than fourteen
        ''' entries raises IndexOutOfRangeException, which is rethrown.
        ''' </summary>
        Private Function FnIsHisReq(ByVal Coln() As Collection) As String
            Dim strAccessRight As String
            Dim strArrAccessRight() As String
            Try
                strAccessRight = objBnkSysGen.FnRtnEntColValue(Coln, "EVACCESSRIGHTS")
                If strAccessRight <> "" Then
                    strArrAccessRight = strAccessRight.Split(","c)
                    Return strArrAccessRight(13)
                Else
                    Return ""
                End If

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Replaces the inner XML of the first element named TagName and returns the whole
        ''' document's XML. value is parsed as markup, so it must be a well-formed fragment. If no
        ''' element matches, Item(0) is Nothing and the assignment throws. Clearing XmlResolver
        ''' stops external resources from being resolved during the load.
        ''' </summary>
        Private Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
            Dim xmlDoc As New XmlDocument
            Dim xmlEleRoot As XmlElement
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(XMLStr)
            xmlEleRoot = xmlDoc.GetElementsByTagName(TagName).Item(0)
            xmlEleRoot.InnerXml = value
            Return xmlDoc.InnerXml
        End Function

        ''' <summary>
        ''' Returns the inner XML of the first element named TagName, or an empty string when none
        ''' matches. Because this is inner XML, child markup is included and entities stay escaped,
        ''' so "a&amp;b" comes back as "a&amp;amp;b".
        ''' </summary>
        Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            Dim xmlDoc As New XmlDocument
            Dim xmlNodeLst As XmlNodeList
            Dim AccNo As String
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(Str)
            xmlNodeLst = xmlDoc.GetElementsByTagName(TagName)
            If xmlNodeLst.Count > 0 Then
                AccNo = xmlNodeLst(0).InnerXml
                Return AccNo
            End If
            Return ""
        End Function
#End Region


    End Class
End Namespace
