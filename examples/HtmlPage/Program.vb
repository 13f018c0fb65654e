''' <summary>
''' The page server's part for one request, and no more: signs in through the program's Session,
''' fills a template of the program's Html folder (HtmlFile) with the request's form fields and
''' prints the page. Arguments: user, password, page and query (by default anna, anna1,
''' /CALLS.HTM and ?Note=From+the+example), on the sample data of stubs/.
''' </summary>
Module Program

  Function Main(ByVal args() As String) As Integer
    Dim a() As String = {"anna", "anna1", "/CALLS.HTM", "?Note=From+the+example"}
    Array.Copy(args, a, Math.Min(args.Length, a.Length))
    Dim oSession As New UCClient.Session
    If Not oSession.Connect("127.0.0.1", a(0), a(1), "SIMPLE", IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "SampleData.xml")) Then
      Console.Error.WriteLine("sign-in failed")
      Return 1
    End If
    ' The request as a page server hands it on: its host, its index and the posted form.
    Dim xForm As New UCClient.dbPacket("Form")
    xForm.Value("Host") = "127.0.0.1:8080"
    xForm.Value("HttpIndex") = "1"
    xForm.Value("PostForm") = ""
    Dim oPage As New FenviLor.HtmlFile(oSession, a(2), a(3), xForm)
    oPage.Process()
    Console.WriteLine(oPage.GetText())
    Return 0
  End Function

End Module
