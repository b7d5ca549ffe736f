''' <summary>Demand charges: the amount a product charge comes to over a period.</summary>
Public Class clsDmdChrgCalc
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    ''' <summary>
    ''' One row of ChrgAmt and the charge's OptnTypeID: Amt for every CalcDays days of the period
    ''' (a year 365 days, a month 30), rounded to two places; Amt itself when CalcDays is 0.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal strUniqueID As String, ByVal strPrdID As String, ByVal strPrdChrgID As String, ByVal dblAmt As Double, ByVal intYrs As Integer, ByVal intMnths As Integer, ByVal intDays As Integer, ByVal intCalcDays As Integer) As DataSet
        Dim dblChrg As Double = dblAmt
        If intCalcDays > 0 Then dblChrg = Math.Round(dblAmt * (intYrs * 365 + intMnths * 30 + intDays) / intCalcDays, 2)
        Dim ds As New DataSet("NewDataSet")
        Dim dt As DataTable = ds.Tables.Add("Table")
        dt.Columns.Add("ChrgAmt", GetType(Double))
        dt.Columns.Add("OptnTypeID")
        dt.Rows.Add(dblChrg, objTxn.FuncExecScalar(strUniqueID, "SELECT OptnTypeID FROM SAM_tPrdChrg WHERE PrdChrgID = @p0 AND PrdID = @p1", strPrdChrgID, strPrdID))
        Return ds
    End Function
End Class
