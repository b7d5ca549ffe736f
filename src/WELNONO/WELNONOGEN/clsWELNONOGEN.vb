Namespace Global.WELNONO.WELNONOGEN
    ''' <summary>
    ''' General helpers over the session collection: one Collection a session value, with the
    ''' items "NAME" and "VALUE". Names match whatever their case (evBrId, EVBRID, evBrID).
    ''' </summary>
    Public Class clsWELNONOGEN

        Private Function FnFindEntColItem(ByVal Coln() As Collection, ByVal strName As String) As Collection
            If Coln Is Nothing Then Return Nothing
            For Each objItem As Collection In Coln
                If String.Equals(CStr(objItem("NAME")), strName, StringComparison.OrdinalIgnoreCase) Then Return objItem
            Next
            Return Nothing
        End Function

        ''' <summary>The value of a session entry, or "" when the session has none of that name.</summary>
        Public Function FnRtnEntColValue(ByVal Coln() As Collection, ByVal strName As String) As String
            Dim objItem As Collection = FnFindEntColItem(Coln, strName)
            If objItem Is Nothing Then Return ""
            Return CStr(objItem("VALUE"))
        End Function

        ''' <summary>Sets a session entry, adding it when the session has none of that name.</summary>
        Public Function FnChngEntColValues(ByRef Coln() As Collection, ByVal strName As String, ByVal strValue As String) As Boolean
            Dim objItem As Collection = FnFindEntColItem(Coln, strName)
            If objItem Is Nothing Then
                objItem = New Collection
                objItem.Add(strName, "NAME")
                If Coln Is Nothing Then Coln = New Collection() {}
                ReDim Preserve Coln(Coln.Length)
                Coln(Coln.Length - 1) = objItem
            Else
                objItem.Remove("VALUE")
            End If
            objItem.Add(If(strValue, ""), "VALUE")
            Return True
        End Function
    End Class
End Namespace
