' Stand-in for the maker's WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized: the maker-checker rules.
' FRW_tScrApprv says which menus need a second person's authorization.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>Whether the menu needs authorization: (0) "0" no, "1" yes.</summary>
        Public Function FnChkApprv(ByVal strUniqueID As String, ByVal strMnuID As String) As String()
            Dim strReq As String = objTxn.FuncExecScalar(strUniqueID, "SELECT ApprvReq FROM FRW_tScrApprv WHERE MnuID = @p0", strMnuID)
            Return New String() {If(strReq = "Y", "1", "0"), "", ""}
        End Function
    End Class
End Namespace
