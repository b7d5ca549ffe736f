' Stand-in for the maker's WELNONOFRW.FRW.CBS_Config: the connection string comes from a setting,
' the environment variable WELNONO_CNSTR, or else appSettings "CnStr" of the program's config file.
Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        Public ReadOnly Property GetCnStr() As String
            Get
                Dim strConn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
                If String.IsNullOrEmpty(strConn) Then strConn = Configuration.ConfigurationManager.AppSettings("CnStr")
                If String.IsNullOrEmpty(strConn) Then Throw New InvalidOperationException("Set WELNONO_CNSTR to the PostgreSQL connection string")
                Return strConn
            End Get
        End Property
    End Class
End Namespace
