Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONO.DAL_WELNONO
    ''' <summary>Shared screen services of the module: record status and list items.</summary>
    Public Class clsWELNONO
        Private objTxn As New DAComCon
        Private objBnkSysGen As New WELNONOGEN.clsWELNONOGEN

        ''' <summary>
        ''' Puts the record status the screen shows into the session: EVRECSTATUS "U" while an entry
        ''' of the menu and key waits in the authorization queue, else "A"; evApprove and evReject
        ''' say whether those actions are offered.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUniqueID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrKey As String, ByRef Coln() As Collection, ByVal strMode As String, ByVal strBrID As String, ByVal strApprove As String, ByVal strReject As String) As String()
            ' Callers may have closed the request's connection already; the caller's Finally closes this one.
            objTxn.FuncCreateConnection(strUniqueID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Dim strPending As String = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrKey = @p1", strMnuID, strScrKey)
            Dim strStatus As String = If(strPending = "0", "A", "U")
            objBnkSysGen.FnChngEntColValues(Coln, "EVRECSTATUS", strStatus)
            objBnkSysGen.FnChngEntColValues(Coln, "evApprove", strApprove)
            objBnkSysGen.FnChngEntColValues(Coln, "evReject", strReject)
            Return New String() {"-1", strStatus, ""}
        End Function
    End Class
End Namespace
