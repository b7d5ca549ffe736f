' Stand-in for the sign-in service: a user's password is checked against the SHA-256 (hex) kept
' for the user in SAM_tUser; nothing else of a sign-in is done.
Namespace WELNONO.SAM.OM
    Public Class OM_Login
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>(0) "-1" when the password is the user's, else "0" and (1) the message XML (V096).</summary>
        Public Function fnLoginUser(ByVal strUniqueID As String, ByVal strUserID As String, ByVal strPassword As String) As String()
            Dim strHash As String = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(strPassword))).Replace("-", "").ToLowerInvariant()
            If objTxn.FuncExecScalar(strUniqueID, "SELECT PwdHash FROM SAM_tUser WHERE UsrID = @p0", strUserID) = strHash Then Return New String() {"-1", "", ""}
            Dim strMsg As String = ""
            objXMLMsg.FuncAppendMessage(strMsg, "V096", "VALIDATION", objTdll.FNReadResource("V096", "", "MSG"), "")
            Return New String() {"0", strMsg, ""}
        End Function
    End Class
End Namespace
