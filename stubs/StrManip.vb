' Stand-in for the maker's WELNONOFRW.FRW.TTDeveloper.StrManip: DataSet and XML conversions, and
' the message texts read from Messages.txt, the data file that ships with the main code.
Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip

        ''' <summary>Parses XML into a DataSet, shaped by the schema when one is given; "" gives an empty DataSet.</summary>
        Public Function FnXMLToDS(ByVal strXml As String, ByVal strSchema As String) As DataSet
            Dim dsRes As New DataSet
            If Not String.IsNullOrEmpty(strSchema) Then dsRes.ReadXmlSchema(New StringReader(strSchema))
            If Not String.IsNullOrEmpty(strXml) AndAlso strXml.Trim() <> "" Then dsRes.ReadXml(New StringReader(strXml))
            Return dsRes
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return ds.GetXml()
        End Function

        ''' <summary>The rows as attributes, one row element a line, each line opened by a tab.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim sbXml As New Text.StringBuilder("<" & ds.DataSetName & ">")
            For Each dtTbl As DataTable In ds.Tables
                For Each drRow As DataRow In dtTbl.Rows
                    sbXml.Append(vbLf & vbTab & "<" & dtTbl.TableName)
                    For Each dcCol As DataColumn In dtTbl.Columns
                        If Not IsDBNull(drRow(dcCol)) Then
                            sbXml.Append(" " & dcCol.ColumnName & "=""" & Security.SecurityElement.Escape(Convert.ToString(drRow(dcCol), Globalization.CultureInfo.InvariantCulture)) & """")
                        End If
                    Next
                    sbXml.Append(" />")
                Next
            Next
            sbXml.Append(vbLf & "</" & ds.DataSetName & ">")
            Return sbXml.ToString()
        End Function

        Private Shared objTexts As Dictionary(Of String, String)

        ''' <summary>The text of a message id from Messages.txt (lines "ID=text"); an unknown id gives itself.</summary>
        Public Function FNReadResource(Optional ByVal strID As String = "", Optional ByVal strLang As String = "", Optional ByVal strKind As String = "MSG") As String
            If objTexts Is Nothing Then
                Dim dicTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim strFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Messages.txt")
                If Not File.Exists(strFile) Then strFile = Path.Combine(Path.GetDirectoryName(GetType(StrManip).Assembly.Location), "Messages.txt")
                For Each strLine As String In File.ReadAllLines(strFile)
                    Dim intEq As Integer = strLine.IndexOf("="c)
                    If intEq > 0 AndAlso Not strLine.StartsWith("#") Then dicTexts(strLine.Substring(0, intEq).Trim()) = strLine.Substring(intEq + 1).Trim()
                Next
                objTexts = dicTexts
            End If
            Dim strText As String = Nothing
            If strID IsNot Nothing AndAlso objTexts.TryGetValue(strID, strText) Then Return strText
            Return strID
        End Function
    End Class
End Namespace
