''' <summary>Test helpers: the database of WELNONO_CNSTR, screen requests and the answers' XML.</summary>
Public Module Screen
    ''' <summary>Empties every table, then runs the given SQL.</summary>
    Public Sub Seed(ByVal ParamArray strSql() As String)
        Using objCon As New Npgsql.NpgsqlConnection(Environment.GetEnvironmentVariable("WELNONO_CNSTR"))
            objCon.Open()
            Dim lstSql As New List(Of String) From {"DO $$ DECLARE t text; BEGIN FOR t IN SELECT tablename FROM pg_tables WHERE schemaname = 'public' LOOP EXECUTE 'TRUNCATE ' || t || ' RESTART IDENTITY'; END LOOP; END $$"}
            lstSql.AddRange(strSql)
            For Each strOne As String In lstSql
                Using objCmd As New Npgsql.NpgsqlCommand(strOne, objCon)
                    objCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function Scalar(ByVal strSql As String) As String
        Using objCon As New Npgsql.NpgsqlConnection(Environment.GetEnvironmentVariable("WELNONO_CNSTR"))
            objCon.Open()
            Using objCmd As New Npgsql.NpgsqlCommand(strSql, objCon)
                Return Convert.ToString(objCmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>A screen request: session values of user U1 at branch B1 on 2026-12-15, the tag, menu and tables.</summary>
    Public Function Req(ByVal strTag As String, ByVal strMenu As String, ByVal strData As String, Optional ByVal strMoreSession As String = "") As String
        Return "<SCREEN><SESSION><evUsrId>U1</evUsrId><evOprtnTag>" & strTag & "</evOprtnTag><evMnuId>" & strMenu &
            "</evMnuId><evScrId>S1</evScrId><evLogDt>2026-12-15</evLogDt><evDateTime>20261215101500</evDateTime>" &
            "<EVBUSNSDT>2026-12-15</EVBUSNSDT><evBusnsDt>2026-12-15</evBusnsDt><evUsrBrwLang>en-US</evUsrBrwLang><evBrID>B1</evBrID><EVRECSTATUS>X</EVRECSTATUS>" &
            strMoreSession & "</SESSION><DATA>" & strData & "</DATA><ERRMSG /></SCREEN>"
    End Function

    Public Function Doc(ByVal strXml As String) As XmlDocument
        Dim objDoc As New XmlDocument
        objDoc.LoadXml(strXml)
        Return objDoc
    End Function

    ''' <summary>The text at an XPath of the answer, Nothing when the node is missing.</summary>
    Public Function Value(ByVal strXml As String, ByVal strPath As String) As String
        Dim objNode As XmlNode = Doc(strXml).SelectSingleNode(strPath)
        Return If(objNode Is Nothing, Nothing, objNode.InnerText)
    End Function

    ''' <summary>The message ids of the answer, in order.</summary>
    Public Function MsgIds(ByVal strXml As String) As String
        Return String.Join(",", Doc(strXml).SelectNodes("/SCREEN/ERRMSG/MSG/MSGID").Cast(Of XmlNode)().Select(Function(n) n.InnerText))
    End Function

    ''' <summary>The totals of the answer's denominations, "CyID Amount" a currency.</summary>
    Public Function DenomTotal(ByVal strXml As String) As String
        Dim strDet As String = Value(strXml, "//TBLCONTROL/CSHDenmDetl_DenomDet")
        Return String.Join(",", Doc(strDet).SelectNodes("//ITEMDET").Cast(Of XmlNode)().Select(Function(n) n.Attributes("CyID").Value & " " & n.Attributes("Amount").Value))
    End Function
End Module
