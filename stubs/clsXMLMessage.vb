' Stand-in for the maker's WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage. One plain XML shape for a
' screen message:
'   <SCREEN>
'     <SESSION><evUsrId>U1</evUsrId>...</SESSION>        the session values (ev*)
'     <DATA><TBLCONTROL>...</TBLCONTROL>...</DATA>       the screen's tables, a row an element
'     <ERRMSG><MSG><MSGID/><MSGTYPE/><MSGTEXT/><MSGPARAM/></MSG>...</ERRMSG>
'   </SCREEN>
' The session values travel as an array of Collection, one a value, with the items "NAME" and
' "VALUE".
Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage

        Private Shared Function FnLoad(ByVal strXml As String) As XmlDocument
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(strXml)
            Return objDoc
        End Function

        ' Reads DATA into DS: shaped by the schema (XSD text or a file) when one is given, else by
        ' the XML itself. The message text inside ERRMSG goes to strErrMsg.
        Private Shared Sub FnReadData(ByVal objDoc As XmlDocument, ByRef DS As DataSet, ByRef strErrMsg As String, ByVal strSchema As String)
            DS = New DataSet
            If Not String.IsNullOrEmpty(strSchema) Then
                If strSchema.TrimStart().StartsWith("<") Then
                    DS.ReadXmlSchema(New StringReader(strSchema))
                Else
                    DS.ReadXmlSchema(strSchema)
                End If
            End If
            Dim objData As XmlNode = objDoc.DocumentElement.SelectSingleNode("DATA")
            If objData IsNot Nothing Then
                DS.DataSetName = "DATA"
                DS.ReadXml(New XmlNodeReader(objData))
            End If
            Dim objMsg As XmlNode = objDoc.DocumentElement.SelectSingleNode("ERRMSG")
            strErrMsg = If(objMsg Is Nothing, "", objMsg.InnerXml)
        End Sub

        ''' <summary>Splits the screen XML into the session collection, the DataSet and the messages.</summary>
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef Coln() As Collection, ByRef DS As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim objDoc As XmlDocument = FnLoad(strXml)
            Dim lstColn As New List(Of Collection)
            Dim objSes As XmlNode = objDoc.DocumentElement.SelectSingleNode("SESSION")
            If objSes IsNot Nothing Then
                For Each objNode As XmlNode In objSes.ChildNodes
                    If objNode.NodeType = XmlNodeType.Element Then
                        Dim objItem As New Collection
                        objItem.Add(objNode.Name, "NAME")
                        objItem.Add(objNode.InnerText, "VALUE")
                        lstColn.Add(objItem)
                    End If
                Next
            End If
            Coln = lstColn.ToArray()
            FnReadData(objDoc, DS, strErrMsg, strSchema)
            Return True
        End Function

        ''' <summary>As above, with the session values as the one row of dsSession's first table.</summary>
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef dsSession As DataSet, ByRef DS As DataSet, ByRef strErrMsg As String) As Boolean
            Dim objDoc As XmlDocument = FnLoad(strXml)
            dsSession = New DataSet
            Dim dtSes As DataTable = dsSession.Tables.Add("SESSION")
            Dim drSes As DataRow = dtSes.NewRow()
            Dim objSes As XmlNode = objDoc.DocumentElement.SelectSingleNode("SESSION")
            If objSes IsNot Nothing Then
                For Each objNode As XmlNode In objSes.ChildNodes
                    If objNode.NodeType = XmlNodeType.Element AndAlso Not dtSes.Columns.Contains(objNode.Name) Then
                        dtSes.Columns.Add(objNode.Name, GetType(String))
                        drSes(objNode.Name) = objNode.InnerText
                    End If
                Next
            End If
            dtSes.Rows.Add(drSes)
            FnReadData(objDoc, DS, strErrMsg, "")
            Return True
        End Function

        ''' <summary>Builds the screen XML back from the session collection, the DataSet and the messages.</summary>
        Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal DS As DataSet, ByVal strErrMsg As String) As String
            Dim objDoc As New XmlDocument
            Dim objRoot As XmlElement = objDoc.CreateElement("SCREEN")
            objDoc.AppendChild(objRoot)
            Dim objSes As XmlElement = objDoc.CreateElement("SESSION")
            objRoot.AppendChild(objSes)
            If Coln IsNot Nothing Then
                For Each objItem As Collection In Coln
                    Dim objEl As XmlElement = objDoc.CreateElement(CStr(objItem("NAME")))
                    objEl.InnerText = CStr(objItem("VALUE"))
                    objSes.AppendChild(objEl)
                Next
            End If
            Dim objData As XmlElement = objDoc.CreateElement("DATA")
            objRoot.AppendChild(objData)
            If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then
                Dim objDsDoc As XmlDocument = FnLoad(DS.GetXml())
                For Each objNode As XmlNode In objDsDoc.DocumentElement.ChildNodes
                    objData.AppendChild(objDoc.ImportNode(objNode, True))
                Next
            End If
            Dim objMsg As XmlElement = objDoc.CreateElement("ERRMSG")
            objRoot.AppendChild(objMsg)
            objMsg.InnerXml = FnMsgBody(strErrMsg)
            Return objDoc.OuterXml
        End Function

        ' Message text may come wrapped in its own <ERRMSG> element; the messages are what is inside.
        Private Shared Function FnMsgBody(ByVal strErrMsg As String) As String
            If strErrMsg Is Nothing Then Return ""
            If strErrMsg.TrimStart().StartsWith("<ERRMSG") Then Return FnLoad(strErrMsg).DocumentElement.InnerXml
            Return strErrMsg
        End Function

        ''' <summary>Adds one message to the message text and gives the new text back.</summary>
        Public Function FuncAppendMessage(ByRef strErrMsg As String, ByVal strMsgID As String, ByVal strMsgType As String, ByVal strMsgText As String, Optional ByVal strMsgParam As String = "") As String
            Dim objDoc As New XmlDocument
            Dim objMsg As XmlElement = objDoc.CreateElement("MSG")
            For Each objPair As String() In {New String() {"MSGID", strMsgID}, New String() {"MSGTYPE", strMsgType}, New String() {"MSGTEXT", strMsgText}, New String() {"MSGPARAM", strMsgParam}}
                Dim objEl As XmlElement = objDoc.CreateElement(objPair(0))
                objEl.InnerText = If(objPair(1), "")
                objMsg.AppendChild(objEl)
            Next
            strErrMsg = FnMsgBody(strErrMsg) & objMsg.OuterXml
            Return strErrMsg
        End Function

        ''' <summary>The message text of strMsgID with the caption of the control in place of {0}.</summary>
        Public Function FnGetMsg(ByVal strMsgID As String, ByVal strLang As String, ByVal strCtlID As String, ByVal strTable As String, ByVal strCaption As String) As String
            Dim strText As String = New TTDeveloper.StrManip().FNReadResource(strMsgID, strLang, "MSG")
            Return FnAssgnMsgParam(FnReadCaption(strCaption, strTable, strCtlID), strText)
        End Function

        ''' <summary>The inner XML of the first element named strTag, or "" when there is none.</summary>
        Public Shared Function GetTagValue(ByVal strXml As String, ByVal strTag As String) As String
            If strXml Is Nothing Then Return ""
            Dim intStart As Integer = strXml.IndexOf("<" & strTag & ">")
            If intStart < 0 Then Return ""
            intStart += strTag.Length + 2
            Dim intEnd As Integer = strXml.IndexOf("</" & strTag & ">", intStart)
            If intEnd < 0 Then Return ""
            Return strXml.Substring(intStart, intEnd - intStart)
        End Function

        ''' <summary>Puts the parameters, separated by "|", in place of {0}, {1}, ... in the message.</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParam As String, ByVal strMsg As String) As String
            Dim strParts() As String = If(strParam, "").Split("|"c)
            For intI As Integer = 0 To strParts.Length - 1
                strMsg = If(strMsg, "").Replace("{" & intI & "}", strParts(intI))
            Next
            Return strMsg
        End Function

        ''' <summary>The caption of a column from the caption XML (&lt;table&gt;&lt;column&gt;caption...), else the column's name.</summary>
        Public Shared Function FnReadCaption(ByVal strCaption As String, ByVal strTable As String, ByVal strColumn As String) As String
            If Not String.IsNullOrEmpty(strCaption) AndAlso Not String.IsNullOrEmpty(strColumn) Then
                Dim objDoc As New XmlDocument
                objDoc.LoadXml(strCaption)
                For Each objNode As XmlNode In objDoc.DocumentElement.ChildNodes
                    If String.Equals(objNode.Name, strTable, StringComparison.OrdinalIgnoreCase) Then
                        For Each objCol As XmlNode In objNode.ChildNodes
                            If String.Equals(objCol.Name, strColumn, StringComparison.OrdinalIgnoreCase) Then Return objCol.InnerText
                        Next
                    End If
                Next
            End If
            Return strColumn
        End Function
    End Class
End Namespace
