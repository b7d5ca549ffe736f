Imports TTDataAccess.FRW.TTDataAccess

Namespace BL
    ''' <summary>Rules of the vault closing screen.</summary>
    Public Class BL_VaultClose
        Private objTxn As New DAComCon

        ''' <summary>
        ''' Whether the branch's day can close: not while a cashier's cash counter ("TCSH" cash
        ''' details) of that day is still open. Answers the XML of a table "Table" whose one value is
        ''' "-1" (can close) or "0" (cannot).
        ''' </summary>
        Public Function FuncSelectDetails(ByVal strUniqueID As String, ByVal strBrID As String, ByVal strBrName As String, ByVal strBusnsDt As String) As String
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT CASE WHEN COUNT(*) = 0 THEN '-1' ELSE '0' END AS ""CanClose"" FROM CSH_tCshDetl WHERE BrID = @p0 AND BusnDt = @p1 AND RecType = 'TCSH' AND Status = 'O'", strBrID, strBusnsDt)
            ds.DataSetName = "NewDataSet"
            Return ds.GetXml()
        End Function
    End Class
End Namespace
