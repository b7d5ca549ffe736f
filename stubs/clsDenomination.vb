' Stand-in for the maker's WELNONOFRW.FRW.TTDenomination.clsDenomination: stores and reads the
' denomination rows (CyID, Denom, RecdCnt, RecdAmt, IssdCnt, IssdAmt) of the table CSH_tDenomDetl,
' under a type ("CSH" a cashier's instrument group, "VLT" the vault account), branch and date.
' Answers are String arrays: (0) "-1" done, "0" nothing found; (1) the XML.
Namespace WELNONOFRW.FRW.TTDenomination
    Public Class clsDenomination
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Private Function FnInsRows(ByVal strUniqueID As String, ByVal strDenomXml As String, ByVal strRefID As String, ByVal strType As String, ByVal strUserID As String, ByVal strLogDt As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Dim dsDen As DataSet = New TTDeveloper.StrManip().FnXMLToDS(strDenomXml, "")
            Dim intRows As Integer = 0
            If dsDen.Tables.Count > 0 Then
                For Each drRow As DataRow In dsDen.Tables(0).Rows
                    objTxn.FuncExecNonQuery(strUniqueID, "INSERT INTO CSH_tDenomDetl (DenomType, RefID, BrID, BusnDt, CyID, Denom, RecdCnt, RecdAmt, IssdCnt, IssdAmt, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                        strType, strRefID, strBrID, strBusnDt, FnCol(drRow, "CyID"), FnCol(drRow, "Denom"), If(FnCol(drRow, "RecdCnt"), "0"), If(FnCol(drRow, "RecdAmt"), "0"), If(FnCol(drRow, "IssdCnt"), "0"), If(FnCol(drRow, "IssdAmt"), "0"), strUserID, strLogDt)
                    intRows += 1
                Next
            End If
            Return New String() {"-1", CStr(intRows), ""}
        End Function

        Private Shared Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) OrElse CStr(drRow(strCol)) = "" Then Return Nothing
            Return drRow(strCol)
        End Function

        ''' <summary>Stores the denominations of an instrument group in place of those stored for it before.</summary>
        Public Function FnInsDenomDet(ByVal strUniqueID As String, ByVal strDenomXml As String, ByVal strInsGrp As String, ByVal strType As String, ByVal strUserID As String, ByVal strLogDt As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            objTxn.FuncExecNonQuery(strUniqueID, "DELETE FROM CSH_tDenomDetl WHERE DenomType = @p0 AND RefID = @p1 AND BrID = @p2 AND BusnDt = CSH_fDt(@p3)", strType, strInsGrp, strBrID, strBusnDt)
            Return FnInsRows(strUniqueID, strDenomXml, strInsGrp, strType, strUserID, strLogDt, strBrID, strBusnDt)
        End Function

        ''' <summary>Stores the denominations moved in or out of the vault account.</summary>
        Public Function FnInsVaultDenomDet(ByVal strUniqueID As String, ByVal strDenomXml As String, ByVal strAcctID As String, ByVal strType As String, ByVal strUserID As String, ByVal strLogDt As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Return FnInsRows(strUniqueID, strDenomXml, strAcctID, strType, strUserID, strLogDt, strBrID, strBusnDt)
        End Function

        ''' <summary>The stored denominations of one reference (a cash counter's with its posted entries'), a row a denomination.</summary>
        Public Function FnGetDenomXml(ByVal strUniqueID As String, ByVal strType As String, ByVal strRefID As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Dim dsDen As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT CyID AS ""CyID"", Denom AS ""Denom"", SUM(RecdCnt) AS ""RecdCnt"", SUM(RecdAmt) AS ""RecdAmt"", SUM(IssdCnt) AS ""IssdCnt"", SUM(IssdAmt) AS ""IssdAmt"" FROM CSH_tDenomDetl WHERE DenomType = @p0 AND RefID IN (SELECT CSH_fCounterGrps(@p1, @p2, @p3)) AND BrID = @p2 AND BusnDt = CSH_fDt(@p3) GROUP BY CyID, Denom ORDER BY CyID, Denom DESC",
                strType, strRefID, strBrID, strBusnDt)
            If dsDen.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            dsDen.DataSetName = "NewDataSet"
            dsDen.Tables(0).TableName = "ITEMDET"
            Return New String() {"-1", New TTDeveloper.StrManip().FnDSToXML(dsDen), ""}
        End Function
    End Class
End Namespace
