' Stand-in for the maker's WELNONOFRW.FRW.TTDraft.DAL_Draft: drafts of screens in FRW_tDraft, the
' screen XML under menu, key and branch, given back by HDU_PK_ID. Answers: (0) "-1" done, "0" not.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>Nothing to prepare: drafts run on the request's connection.</summary>
        Public Sub FnInitComp()
        End Sub

        Public Function FnInsertDraft(ByVal strUniqueID As String, ByVal strMnuID As String, ByVal strScrKey As String, ByVal strBrID As String, ByVal strRecStat As String, ByVal strXml As String, ByVal strUserID As String, ByVal strDate As String) As String()
            Dim strID As String = objTxn.FuncExecScalar(strUniqueID, "INSERT INTO FRW_tDraft (MnuID, ScrKey, BrID, DraftXml, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5) RETURNING HDU_PK_ID", strMnuID, strScrKey, strBrID, strXml, strUserID, strDate)
            Return New String() {"-1", strID, ""}
        End Function

        Public Function FnUpdateDraft(ByVal strUniqueID As String, ByVal strPKID As String, ByVal strScrKey As String, ByVal strXml As String, ByVal strUserID As String, ByVal strDate As String) As String()
            If Not IsNumeric(strPKID) Then Return New String() {"0", "", ""}
            Dim intRows As Integer = objTxn.FuncExecNonQuery(strUniqueID, "UPDATE FRW_tDraft SET ScrKey = @p1, DraftXml = @p2, CrtdBy = @p3, CrtdDt = @p4 WHERE HDU_PK_ID = CAST(@p0 AS integer)", strPKID, strScrKey, strXml, strUserID, strDate)
            Return New String() {If(intRows = 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>(1) the XML, with its schema, of a table whose first column holds the draft's screen XML; no row when there is none.</summary>
        Public Function FnGetDraft(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT DraftXml AS ""DraftXml"", MnuID AS ""MnuID"", ScrKey AS ""ScrKey"" FROM FRW_tDraft WHERE HDU_PK_ID::text = @p0", strPKID)
            Dim swXml As New StringWriter
            ds.WriteXml(swXml, XmlWriteMode.WriteSchema)
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "0", "-1"), swXml.ToString(), ""}
        End Function

        ''' <summary>"-1" once the delete has run, also when an earlier call of the same request removed the draft.</summary>
        Public Function FnDeleteDraft(ByVal strUniqueID As String, ByVal strPKID As String) As String()
            objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM FRW_tDraft WHERE HDU_PK_ID::text = @p0", strPKID)
            Return New String() {"-1", "", ""}
        End Function
    End Class
End Namespace
