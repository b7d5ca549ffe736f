''' <summary>Business operations component; the cashier screens create it and call none of its members.</summary>
Public Class clsBusnsOprtnComp
End Class
