' Builds and reads the XML messages this class passes around, using values kept in shared class
' fields. FnAsgnXMLToStrVar parses the incoming message into a DataSet and collection, sets the
' transaction source to manual, and copies environment and header values into those fields.
' FnRtnXMLForApprvl and FnReturnDenomString read those fields, so FnAsgnXMLToStrVar must run
' first. FnReturnDenomString merges amounts per currency into an ITEMDET table and stores its XML
' on dsCsh's TBLCONTROL row. SetTagValue and GetTagValue write or read the first element with a
' given tag in an XML string.
Imports System.Xml
Namespace OM
Partial Public Class OM_CSHInstLdgr_can

    ''' <summary>
    ''' Writes the merged table's attribute-format XML into CSHDenmDetl_DenomDet of dsCsh's first
    ''' TBLCONTROL row. If the input has no tables, that field is left untouched; if it has no rows,
    ''' the field is set to an empty string. DenAmt depends on strIsIDH, which FnAsgnXMLToStrVar
    ''' sets.
    ''' </summary>
    Private Function FnReturnDenomString(ByVal strxml As String)
        Try
            Dim CSHdentity As DataColumnCollection
            Dim dsTemp As New DataSet
            Dim CshDenomDet As New DataSet
            CshDenomDet.Tables.Add("Table")
            CSHdentity = CshDenomDet.Tables(0).Columns
            CshDenomDet.Tables(0).TableName = "ITEMDET"
            ' j is the index of the row just added, since rows are added only in the not-found
            ' branch below and j grows with each add.
            Dim j As Integer = 0
            CshDenomDet.DataSetName = "DenomDet"
            ' The first table of the input must have CyID, TxnAmount and Option columns.
            dsTemp = objTdll.FnXMLToDS(strxml, "")
            With CSHdentity
                .Add("CyID", Type.GetType("System.String"))
                .Add("Amount", Type.GetType("System.String"))
                .Add("DenAmt", Type.GetType("System.String"))
                .Add("TxnType", Type.GetType("System.String"))
            End With

            If dsTemp.Tables.Count = 0 Then
                Exit Function
            End If
            If dsTemp.Tables(0).Rows.Count = 0 Then
                dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = ""
                Exit Function
            End If

            ' The output table starts empty, so the first input row skips the search and always
            ' gets its own output row.
            blnStatus = False
            For inti = 0 To dsTemp.Tables(0).Rows.Count - 1
                If CshDenomDet.Tables(0).Rows.Count > 0 Then
                    blnStatus = False
                    ' Scans the rows built so far; blnStatus becomes True only on a CyID match,
                    ' which sends this input row to the merge branch instead of adding a row.
                    For intj = 0 To CshDenomDet.Tables(0).Rows.Count - 1
                        If dsTemp.Tables(0).Rows(inti).Item("CyID") = CshDenomDet.Tables(0).Rows(intj).Item("CyID") Then
                            dblTxnAmount = CDbl(dsTemp.Tables(0).Rows(inti).Item("TxnAmount")) + dblTxnAmount
                            blnStatus = True
                            Exit For
                        End If
                        dblTxnAmount = CDbl(dsTemp.Tables(0).Rows(inti).Item("TxnAmount"))
                    Next
                Else
                    dblTxnAmount = CDbl(dsTemp.Tables(0).Rows(inti).Item("TxnAmount"))
                End If
                If Not blnStatus Then
                    Dim CSHdentityROW As DataRow
                    CSHdentityROW = CshDenomDet.Tables(0).NewRow()
                    CshDenomDet.Tables(0).Rows.Add(CSHdentityROW)
                    With CshDenomDet.Tables(0).Rows(j)

                        .Item("CyID") = dsTemp.Tables(0).Rows(inti).Item("CyID")
                        .Item("Amount") = CDbl(dblTxnAmount)
                        If strIsIDH = "Y" Then
                            .Item("DenAmt") = 0
                        Else
                            .Item("DenAmt") = CDbl(dblTxnAmount)
                        End If
                        .Item("TxnType") = dsTemp.Tables(0).Rows(inti).Item("Option")
                    End With

                    j = j + 1
                Else
                    ' A repeated currency adds its TxnAmount to the existing row's Amount.
                    ' DenAmt and TxnType keep the first row's values. For input USD 100, USD 50
                    ' and EUR 20 the result is USD Amount 150 and EUR Amount 20, while USD DenAmt
                    ' stays 100 (0 when strIsIDH is "Y").
                    For intj = 0 To CshDenomDet.Tables(0).Rows.Count - 1
                        If dsTemp.Tables(0).Rows(inti).Item("CyID") = CshDenomDet.Tables(0).Rows(intj).Item("CyID") Then
                            CshDenomDet.Tables(0).Rows(intj).Item("Amount") = CDbl(CshDenomDet.Tables(0).Rows(intj).Item("Amount")) + CDbl(dsTemp.Tables(0).Rows(inti).Item("TxnAmount"))
                        End If

                    Next
                End If

            Next

            ' The stored XML has DenomDet as its root, with one ITEMDET entry per distinct CyID.
            dsCsh.Tables("TBLCONTROL").Rows(0).Item("CSHDenmDetl_DenomDet") = objTdll.FnXMLInAttrFrmt(CshDenomDet)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail table for approval and returns its XML. Most values come from
    ''' fields set by FnAsgnXMLToStrVar, so ScrID is the menu ID after any HM4 replacement there.
    ''' </summary>
    Private Function FnRtnXMLForApprvl(ByVal strOprID As String) As String
        Try
            dsApproval = New DataSet
            Dim EnclDtls(2) As String
            Dim EBApprovalDtlsts As DataColumnCollection
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                EBApprovalDtlsts = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With EBApprovalDtlsts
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

            Dim EBApprovalDtlsROW As DataRow
            EBApprovalDtlsROW = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(EBApprovalDtlsROW)
            ' This overrides the DETAIL name set above, so the returned XML's root is NewDataSet.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = strOprID
                ' SetlmntID and UIMapID are always sent empty, and TxnSrc is fixed to CASHIER.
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
    ''' All three parameters are ByRef. DS is replaced with a new DataSet and Coln is filled from
    ''' strXML, then strXML is rewritten after the TxnSrc change, so the caller gets the updated
    ''' message. It also reads dsCsh, which must already hold CSH_tInstLdgrHdr and TBLCONTROL rows.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)

            DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M" ' Only Manual User can finally authorise the transaction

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


            ' strScrKeyVal names the key columns, and strScrMnVal below holds their values in the
            ' same order, both joined with "|".
            strScrKeyVal = "BusnDt|CshrID"
            ' For HM4, a CVType of "A,B" makes A the menu ID and B the screen ID; a value with no
            ' comma leaves both unchanged. This runs before strUniqueID is built, so that ID uses
            ' the replaced menu.
            If strMnuId = "HM4" Then
                Dim arrGrpIDs(1) As String
                arrGrpIDs = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CVType").Split(",")
                If arrGrpIDs.Length > 1 Then
                    strMnuId = arrGrpIDs(0)
                    strScrID = arrGrpIDs(1)
                End If
            End If
            ' prepare to return the values by reading from the XML and storing them in variables
            strPKID = CType(DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)
            strScrMnVal = DS.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BusnDt") + "|" + DS.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")

            ' Operation "U" sends no business XML.
            If strOperation <> "U" Then
                strBsnsXML = dsCsh.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            Else
                strBsnsXML = ""
            End If

            ' The three parts are joined with no separator.
            strUniqueID = strUserID + strMnuId + strDateTime
            stroprID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("OprID")
            strInsGrp = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("InsGrpID")
            strCshrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("CshrID")
            strIsIDH = (dsCsh.Tables("TBLCONTROL").Rows(0).Item("ChkForIDH"))

            strPrdID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("PrdID")
            strAcctID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("AcctID")
            strBrID = dsCsh.Tables("CSH_tInstLdgrHdr").Rows(0).Item("BrID")
            ' strIsIDH is read from dsCsh, while this flag is read from the freshly parsed DS;
            ' only this one decides the M to N switch below.
            strIDHFetch = CType(DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH"), String)
            strIsHis = FnIsHisReq(Coln)
            If strIDHFetch = "Y" And strOperation = "M" Then
                strOperation = "N"
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function
    'Fetches the history checkbox for sending to approval
    Private Function FnIsHisReq(ByVal Coln() As Collection) As String
        Try
            Dim ScrAccessRights As String
            Dim arrScrAccessRights() As String
            ' Returns an empty string when no access rights are present.
            ScrAccessRights = objBnkSysGen.FnRtnEntColValue(Coln, "EVACCESSRIGHTS")
            If ScrAccessRights <> "" Then
                ' With fewer than 14 entries the index raises IndexOutOfRangeException, which is
                ' rethrown to the caller.
                arrScrAccessRights = ScrAccessRights.Split(CChar(","))
                'The history flag is the 14th access right

                Return arrScrAccessRights(13)
            End If
            Return ""
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Replaces the content of the first element named TagName and returns the whole document. For
    ''' example, "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;" with b and 2 gives
    ''' "&lt;a&gt;&lt;b&gt;2&lt;/b&gt;&lt;/a&gt;". The value is parsed as markup, so it may hold
    ''' child elements but must be well formed. A missing tag leaves xml as Nothing and throws
    ''' NullReferenceException.
    ''' </summary>
    Private Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String

        Dim XDoc As New System.Xml.XmlDocument
        ' With no resolver, external resources referenced by the document are not fetched while
        ' loading.
        XDoc.XmlResolver = Nothing

        XDoc.LoadXml(XMLStr)

        Dim xml As XmlElement = CType(XDoc.GetElementsByTagName(TagName).Item(0), XmlElement)

        xml.InnerXml = value

        Return XDoc.InnerXml

    End Function
    ''' <summary>
    ''' Returns the inner markup of the first matching element. An empty string comes back both when
    ''' the tag is absent and when the element is empty, so callers cannot tell these apart.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim xmlNode As XmlNodeList
        Dim XDoc As New System.Xml.XmlDocument
        XDoc.XmlResolver = Nothing
        XDoc.LoadXml(Str)
        xmlNode = XDoc.GetElementsByTagName(TagName)
        If xmlNode.Count > 0 Then
            Return xmlNode(0).InnerXml
        End If
        Return ""
    End Function

End Class
End Namespace
