Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.BL_CASHIERS
    ''' <summary>Rules of the cashier master screen. Answers: (0) "-1" passed, (1) the screen XML; "0" refused, (1) the messages.</summary>
    Public Class BL_CashierEntity
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objTDll As New StrManip
        Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Reads the column's caption for CSH_tCashierEntity from ScrXmlCaption and sets it into
        ''' the message text of strMsgID in the user's language, so the refusal names the field on
        ''' screen.
        ''' </summary>
        Private Function FnRefuse(ByVal strMsgID As String, ByVal strLang As String, ByVal strColumn As String) As String()
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "CSH_tCashierEntity", strColumn), objTDll.FNReadResource(strMsgID, strLang, "MSG"))
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strText, ""), ""}
        End Function

        ''' <summary>
        ''' The key (BrID, CashierID) may not be blank (V002); a new cashier (N, NC, GC) may not exist
        ''' yet (V055), any other operation needs it stored (V017).
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strUniqueID As String, ByVal strXml As String) As String()
            Dim Coln() As Collection = Nothing
            Dim ds As DataSet = Nothing
            ' The parse uses ScrXmlSchema, so the table and columns read below depend on that
            ' property being set first.
            objXMLMsg.FuncGetXMLString(strXml, Coln, ds, "", ScrXmlSchema)
            Dim strLang As String = objBnkSysGen.FnRtnEntColValue(Coln, "evUsrBrwLang")
            ' Only the first row of the cashier table is checked.
            Dim dr As DataRow = ds.Tables("CSH_tCashierEntity").Rows(0)
            For Each strCol As String In {"BrID", "CashierID"}
                ' A value of only spaces counts as blank; BrID is checked before CashierID, so
                ' only the first blank column is reported.
                If IsDBNull(dr(strCol)) OrElse CStr(dr(strCol)).Trim() = "" Then Return FnRefuse("V002", strLang, strCol)
            Next
            ' The count comes back as text, so any result other than "0" means the key is stored.
            Dim blnExists As Boolean = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tCashierEntity WHERE BrID = @p0 AND CashierID = @p1", dr("BrID"), dr("CashierID")) <> "0"
            Dim strMode As String = objBnkSysGen.FnRtnEntColValue(Coln, "evOprtnTag")
            ' A new-cashier mode ("N", "NC" or "GC") with the key already stored is refused with
            ' V055.
            If blnExists AndAlso (strMode = "N" OrElse strMode = "NC" OrElse strMode = "GC") Then Return FnRefuse("V055", strLang, "CashierID")
            ' Any other mode, including an empty one, with no stored row is refused with V017; for
            ' example, mode "M" for a missing cashier gives V017.
            If Not blnExists AndAlso Not (strMode = "N" OrElse strMode = "NC" OrElse strMode = "GC") Then Return FnRefuse("V017", strLang, "CashierID")
            ' On passing, the request XML is answered back unchanged.
            Return New String() {"-1", strXml, ""}
        End Function

        ''' <summary>The cashier's cash account may not be blank (V002).</summary>
        Public Function FnAccvald(ByVal strUniqueID As String, ByVal strXml As String) As String()
            Dim Coln() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, Coln, ds, "", ScrXmlSchema)
            ' Only the first row's AcctID is checked.
            Dim objAcct As Object = ds.Tables("CSH_tCashierEntity").Rows(0)("AcctID")
            If IsDBNull(objAcct) OrElse CStr(objAcct).Trim() = "" Then Return FnRefuse("V002", objBnkSysGen.FnRtnEntColValue(Coln, "evUsrBrwLang"), "AcctID")
            Return New String() {"-1", strXml, ""}
        End Function
    End Class
End Namespace
