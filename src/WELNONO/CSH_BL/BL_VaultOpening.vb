Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.WELNONO.CSH_BL
    ''' <summary>Rules of the vault opening screen.</summary>
    Public Class BL_VaultOpening
        Private objDAL As New WELNONO.CSH_DAL.DAL_VaultOpening
        Private objXMLMsg As New clsXMLMessage
        Private objTDll As New StrManip
        Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Checks the day's vault status for the screen XML's operation. E (open): "0" with V054 when
        ''' a status is stored for the branch and date already, else "-1". V: "1" when the day's status
        ''' is stored. H: "1" when the history key HDU_PK_ID exists. V and H answer "-1" with V017 when
        ''' nothing is found.
        ''' </summary>
        Public Function FnchkStat(ByVal strUniqueID As String, ByVal strXml As String) As String()
            Dim Coln() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, Coln, ds, "", ScrXmlSchema)
            Dim strMode As String = objBnkSysGen.FnRtnEntColValue(Coln, "evOprtnTag")
            Dim strLang As String = objBnkSysGen.FnRtnEntColValue(Coln, "evUsrBrwLang")
            Dim strFound As String
            If strMode = "H" Then
                strFound = objDAL.FnCsh_sSelStatHis(strUniqueID, CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")))(0)
            Else
                ' The branch and date of the screen's row, else of the session.
                Dim drRow As DataRow = ds.Tables("CSH_tVaultDetls").Rows(0)
                Dim strBrID As String = If(IsDBNull(drRow("BrId")) OrElse drRow("BrId") = "", objBnkSysGen.FnRtnEntColValue(Coln, "evBrId"), drRow("BrId"))
                Dim strBusnsDt As String = If(IsDBNull(drRow("BusnsDt")) OrElse drRow("BusnsDt") = "", objBnkSysGen.FnRtnEntColValue(Coln, "evBusnsDt"), drRow("BusnsDt"))
                strFound = objDAL.FnCsh_sSelStatView(strUniqueID, strBrID, strBusnsDt)(0)
            End If
            If strMode = "E" Then
                If strFound = "1" Then Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V054", "VALIDATION", objTDll.FNReadResource("V054", strLang, "MSG"), ""), ""}
                Return New String() {"-1", "", ""}
            End If
            If strFound = "1" Then Return New String() {"1", "", ""}
            Return New String() {"-1", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), ""), ""}
        End Function
    End Class
End Namespace
