Namespace Global.WELNONO.DALAppropriation
    ''' <summary>Appropriation: what an account owes, as the dues an amount paid in is set against.</summary>
    Public Class clsDALAppropriation
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>
        ''' The account's dues (an Apprptn document of ApprRec rows) by option type and GL head, overdue
        ''' being what is due and pending what is still unpaid, earlier plus current. An account that
        ''' owes nothing gets one row of zeros under the operation's main head.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUniqueID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strOprtnType As String) As String
            Dim ds As DataSet = objTxn.FuncExecDataSet(strUniqueID,
                "SELECT BrID AS ""BrID"", PrdID AS ""PrdID"", AcctID AS ""AcctID"", OptnTypeID AS ""OptnTypeID"", GLHeadName AS ""GLHeadName"", MainHead AS ""MainHead"", PrevDueAmt + CurrDueAmt AS ""OverDueAmt"", PrevPendingAmt + CurrPendingAmt AS ""PendAmt"", PrevPendingAmt + CurrPendingAmt AS ""OSAmt"", 0 AS ""OptnAmt"", CurrDueAmt AS ""CurrDueAmt"", CurrPendingAmt AS ""CurrPendingAmt"", PrevDueAmt AS ""PrevDueAmt"", PrevPendingAmt AS ""PrevPendingAmt"" FROM SAM_tAcctDues WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 " &
                "UNION ALL SELECT @p0::text, @p1::text, @p2::text, '1', COALESCE((SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID = @p3 ORDER BY MainHead DESC, SlNo LIMIT 1), ''), 'Y', 0, 0, 0, 0, 0, 0, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM SAM_tAcctDues WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2)",
                strBrID, strPrdID, strAcctID, strOprID)
            ds.DataSetName = "Apprptn"
            ds.Tables(0).TableName = "ApprRec"
            Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLInAttrFrmt(ds)
        End Function
    End Class
End Namespace
