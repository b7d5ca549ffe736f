' Stand-in for the sign-in service: a user's password is checked against the SHA-256 (hex) kept
' for the user in SAM_tUser; nothing else of a sign-in is done.
Namespace Global.WELNONO.SAM.OM
    Public Class OM_Login
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>(0) "-1" when the password is the user's, else "0" and (1) the message XML (V096).</summary>
        Public Function fnLoginUser(ByVal strUniqueID As String, ByVal strUserID As String, ByVal strPassword As String) As String()
            Dim strHash As String = String.Concat(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(strPassword)).Select(Function(b) b.ToString("x2")))
            If objTxn.FuncExecScalar(strUniqueID, "SELECT PwdHash FROM SAM_tUser WHERE UsrID = @p0", strUserID) = strHash Then Return New String() {"-1", "", ""}
            Dim strMsg As String = ""
            Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strMsg, "V096", "VALIDATION", New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("V096", "", "MSG"), "")
            Return New String() {"0", strMsg, ""}
        End Function
    End Class
End Namespace
