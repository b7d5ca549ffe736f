Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper

Namespace DAL
    ''' <summary>
    ''' Data access for vault closing. The denomination lookups are the denomination view's; the
    ''' day's vault status is the one vault opening stores in CSH_tVaultDetls.
    ''' </summary>
    Public Class DAL_VaultClose
        Inherits DAL_CSHDenmView
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objTDll As New StrManip
        Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objVaultOpening As New WELNONO.CSH_DAL.DAL_VaultOpening

        Public Property ScrXmlSchema As String

        ''' <summary>The vault's instrument group of the day: the cash details row of the vault (cashier "000"), "0" when none.</summary>
        Public Function Fn_CSH_sSelVaultInsGrpID(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strCshrID As String, ByVal strBusnsDt As String) As String
            Return Fn_CSH_sSelCSHInsGrpID(strUniqueID, strBrID, strCshrID, strBusnsDt, "")
        End Function

        ''' <summary>(0) "-1" when the vault is open for the day, "0" when it is not.</summary>
        Public Function FuncChkVaultstatus(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strBusnsDt As String) As String()
            Dim strStatus As String = objTxn.FuncExecScalar(strUniqueID, "SELECT Status FROM CSH_tVaultDetls WHERE BrID = @p0 AND BusnsDt = @p1", strBrID, strBusnsDt)
            Return New String() {If(strStatus = "O", "-1", "0"), "", ""}
        End Function

        ''' <summary>Closes the day's vault ("C"), modified by the request's user, and keeps the history: (0) "-1", or "0" with V017 when the vault is not open.</summary>
        Public Function FuncVaultUpdate(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strBusnsDt As String, ByVal strXml As String, ByVal strLang As String, ByVal strMode As String, ByVal strMnuID As String) As String()
            Dim Coln() As Collection = Nothing
            objXMLMsg.FuncGetXMLString(strXml, Coln, Nothing, "", ScrXmlSchema)
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE CSH_tVaultDetls SET Status = 'C', LstModBy = @p2, LstModDt = @p3 WHERE BrID = @p0 AND BusnsDt = @p1 AND Status = 'O'",
                strBrID, strBusnsDt, objBnkSysGen.FnRtnEntColValue(Coln, "evUsrId"), objBnkSysGen.FnRtnEntColValue(Coln, "evLogDt"))
            If intRows = 0 Then Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), ""), ""}
            objVaultOpening.FnInsHistory(strUniqueID, strBrID, strBusnsDt)
            Return New String() {"-1", "", ""}
        End Function
    End Class
End Namespace
