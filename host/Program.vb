''' <summary>
''' Example host: does the host framework's part for one call. It creates the OM class named on the
''' command line, sets ScrXmlSchema and ScrXmlCaption when given, calls the named function with the
''' request XML read from a file, and prints the status and the XML that come back.
''' Usage: CashierHost OMClass Function request.xml [control event | purpose] [--schema F] [--caption F] [--override]
''' </summary>
Module Program
    ' The value after an option on the line, taking both out of the list; Nothing when it is not given.
    Private Function FnOption(ByVal lstArgs As List(Of String), ByVal strName As String) As String
        For intAt As Integer = 0 To lstArgs.Count - 1
            If lstArgs(intAt) = strName Then
                Dim strVal As String = lstArgs(intAt + 1)
                lstArgs.RemoveRange(intAt, 2)
                Return strVal
            End If
        Next
        Return Nothing
    End Function

    Function Main(ByVal args As String()) As Integer
        Dim lstArgs As New List(Of String)(args)
        Dim strSchema As String = FnOption(lstArgs, "--schema")
        Dim strCaption As String = FnOption(lstArgs, "--caption")
        Dim blnOverride As Boolean = lstArgs.Remove("--override")
        If lstArgs.Count < 3 Then
            Console.Error.WriteLine("usage: CashierHost OMClass Function request.xml [control event | purpose] [--schema F] [--caption F] [--override]")
            Return 2
        End If

        Dim objAsm = GetType(WELNONO.CASHIERS.OM.OM_CSHDenmView).Assembly
        Dim objType As Type = Nothing
        For Each objOne As Type In objAsm.GetTypes()
            If objOne.Name = lstArgs(0) OrElse objOne.FullName = lstArgs(0) Then
                objType = objOne
                Exit For
            End If
        Next
        If objType Is Nothing Then
            Console.Error.WriteLine("no OM class " & lstArgs(0))
            Return 2
        End If
        Dim objOM As Object = Activator.CreateInstance(objType)
        If strSchema IsNot Nothing Then CallByName(objOM, "ScrXmlSchema", CallType.Set, File.ReadAllText(strSchema))
        If strCaption IsNot Nothing Then CallByName(objOM, "ScrXmlCaption", CallType.Set, File.ReadAllText(strCaption))

        ' Arguments by the function's parameters: the XML ones get the request, Boolean or override ones the
        ' override flag, and the other strings (control and event, or purpose) come from the line.
        Dim objMethod = objType.GetMethod(lstArgs(1))
        Dim strXml As String = File.ReadAllText(lstArgs(2))
        Dim intNext As Integer = 3
        Dim lstCall As New List(Of Object)
        For Each objPrm In objMethod.GetParameters()
            If objPrm.ParameterType Is GetType(Boolean) Then
                lstCall.Add(blnOverride)
            ElseIf objPrm.Name.ToUpperInvariant().Contains("OVERRIDE") Then
                lstCall.Add(blnOverride.ToString())
            ElseIf objPrm.Name.ToUpperInvariant().Contains("XML") Then
                lstCall.Add(strXml)
            Else
                lstCall.Add(If(intNext < lstArgs.Count, lstArgs(intNext), ""))
                intNext += 1
            End If
        Next

        Dim objRes As Object = objMethod.Invoke(objOM, lstCall.ToArray())
        If TypeOf objRes Is String() Then
            Dim strRes() As String = DirectCast(objRes, String())
            Console.WriteLine("STATUS: " & strRes(0))
            Console.WriteLine(If(strRes.Length > 1, strRes(1), ""))
        Else
            Console.WriteLine(objRes)
        End If
        Return 0
    End Function
End Module
