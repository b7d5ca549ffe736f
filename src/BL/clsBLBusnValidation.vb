Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Business validations shared by the screens.</summary>
Public Class clsBLBusnValidation
    Private objTxn As New DAComCon

    ''' <summary>The branch's name as the XML of a table with BrName, "" when the branch is unknown.</summary>
    Public Function Fn_sSelBrName(ByVal strUniqueID As String, ByVal strBrID As String) As String
        Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID, "SELECT BrName AS ""BrName"" FROM CSH_tBranch WHERE BrID = @p0", strBrID)
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        Return ds.GetXml()
    End Function
End Class
