Namespace Global.WELNONO.FAS
    ''' <summary>Voucher entry of the accounts module; the cashier screens create it and call none of its members.</summary>
    Public Class clsDAL_VoucherEntry
    End Class
End Namespace
