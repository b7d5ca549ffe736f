Namespace Global.WELNONO.BRValidation
    ''' <summary>
    ''' Branch rules of an entry, read from the screen XML (CSH_tInstLdgrHdr, TBLCONTROL): the
    ''' account's branch must be a branch of the bank, and an other-branch (ABB) entry's another than
    ''' the operating branch. A broken rule may be overridden. Answers (0) "-1" or "0", (1) the messages.
    ''' </summary>
    Public Class ClsBRValidation
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strBrXML As String, ByVal strOperation As String, ByVal strUniqueID As String, ByVal strLang As String, ByVal AllowOverride As Boolean, ByVal strCaption As String, ByVal strRsv1 As String, ByVal strRsv2 As String, ByVal strRsv3 As String, ByVal strRsv4 As String) As String()
            Dim xmlDoc As New Xml.XmlDocument With {.XmlResolver = Nothing}
            xmlDoc.LoadXml(strBrXML)
            Dim strBrID As String = xmlDoc.SelectSingleNode("//CSH_tInstLdgrHdr/BrID").InnerText
            Dim strOprBrID As String = xmlDoc.SelectSingleNode("//TBLCONTROL/OprBrID").InnerText
            Dim blnBroken As Boolean = objTxn.FuncExecScalar(strUniqueID, "SELECT COUNT(*) FROM CSH_tBranch WHERE BrID = @p0", strBrID) = "0" OrElse (strMnuID.EndsWith("_ABB") AndAlso strBrID = strOprBrID)
            If Not blnBroken OrElse AllowOverride Then Return New String() {"-1", "", ""}
            Dim objMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim strMsg As String = ""
            objMsg.FuncAppendMessage(strMsg, "V002", "BRExceptions", objMsg.FnGetMsg("V002", strLang, "BrID", "CSH_tInstLdgrHdr", strCaption), "")
            Return New String() {"0", strMsg, ""}
        End Function
    End Class
End Namespace
