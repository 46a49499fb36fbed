' Stand-in for the program's web server and for the search engines it queries, on localhost only.
' It serves the encrypted engine list and engine settings kept in stub/, answers the key control
' (a licence server: it always refuses, __Key=0__), gives audit ids and stores in stub/store/ what
' the program posts, and answers the engines' search pages from the small corpus stub/corpus.txt.
' Start: mono SeoServer.exe [port]   (18931 by default, the port that conf/seo.dat names)
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Module SeoServer

  Private D_Stub As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stub")
  Private D_Store As String = Path.Combine(D_Stub, "store")
  Private O_Lock As New Object
  Private i_UrlByPage As Integer = 10

  Sub Main(ByVal args() As String)
    Dim s_Port As String = If(args.Length > 0, args(0), "18931")
    Directory.CreateDirectory(D_Store)
    Dim O_Listener As New HttpListener
    O_Listener.Prefixes.Add("http://localhost:" & s_Port & "/")
    O_Listener.Start()
    Console.WriteLine("SeoServer listening on http://localhost:" & s_Port & "/, storing in " & D_Store)
    Do
      Threading.ThreadPool.QueueUserWorkItem(AddressOf Answer, O_Listener.GetContext())
    Loop
  End Sub

  Private Sub Answer(ByVal iO_Context As Object)
    Dim O_Context As HttpListenerContext = iO_Context
    Dim O_Request As HttpListenerRequest = O_Context.Request
    Dim s_Path As String = O_Request.Url.AbsolutePath
    Dim s_Id As String = O_Request.QueryString("out_audit_id")
    Dim s_Name As String = "audit-" & s_Id & "-" & Regex.Replace(O_Request.QueryString("out_engine") & "", "[^\w.-]", "_")
    Dim s_Page As String = Nothing
    Try
      If s_Path.StartsWith("/data/") Then
        Dim F_Data As String = Path.Combine(D_Stub, Path.GetFileName(s_Path))
        If File.Exists(F_Data) Then s_Page = File.ReadAllText(F_Data)
      ElseIf s_Path = "/key/control" Then
        s_Page = "<html><body>__Key=0__</body></html>"
      ElseIf s_Path = "/audit/request" Then
        SyncLock O_Lock
          s_Id = (Directory.GetFiles(D_Store, "audit-*.request.xml").Length + 1).ToString()
          Store("audit-" & s_Id & ".request.xml", O_Request)
        End SyncLock
      ElseIf s_Path = "/audit/upload" Then
        Store(s_Name & ".xml", O_Request)
      ElseIf s_Path = "/audit/cancel" And O_Request.QueryString("out_error_code") Is Nothing Then
        Store(s_Name & ".cancel.xml", O_Request)
      ElseIf s_Path = "/audit/cancel" Then
        Store(s_Name & ".error-" & Regex.Replace(O_Request.QueryString("out_error_code"), "\D", "") & ".log", O_Request)
      ElseIf s_Path = "/audit/end" And Regex.IsMatch(s_Id & "", "^\d+$") Then
        File.WriteAllText(Path.Combine(D_Store, "audit-" & s_Id & ".end"), DateTime.Now.ToString("s"))
      ElseIf s_Path.StartsWith("/seek/") Or s_Path.EndsWith("/find") Then
        s_Page = SearchPage(s_Path, O_Request.QueryString)
      End If
      If s_Path.StartsWith("/audit/") And Regex.IsMatch(s_Id & "", "^\d+$") Then
        s_Page = "<html><body>___AuditId=" & s_Id & "___</body></html>"
      End If
    Catch ex As Exception
      Console.WriteLine(s_Path & " : " & ex.Message)
      s_Page = Nothing
    End Try
    If s_Page Is Nothing Then
      O_Context.Response.StatusCode = 404
      s_Page = "<html><body>Not found</body></html>"
    End If
    Try
      Dim ab_Page As Byte() = Encoding.UTF8.GetBytes(s_Page)
      O_Context.Response.ContentType = "text/html; charset=utf-8"
      O_Context.Response.OutputStream.Write(ab_Page, 0, ab_Page.Length)
      O_Context.Response.Close()
    Catch ex As Exception
      ' the program went away before the answer (a stopped run)
    End Try
  End Sub

  ' Keeps the file of a multipart upload (the first part), or the whole body of any other post.
  Private Sub Store(ByVal is_Name As String, ByVal iO_Request As HttpListenerRequest)
    Dim O_Latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
    Dim s_Body As String
    Using O_Reader As New StreamReader(iO_Request.InputStream, O_Latin1)
      s_Body = O_Reader.ReadToEnd()
    End Using
    Dim O_Boundary As Match = Regex.Match(iO_Request.ContentType & "", "boundary=(.+)$")
    If O_Boundary.Success Then
      Dim O_Part As Match = Regex.Match(s_Body, "\r\n\r\n(.*?)\r\n--" & Regex.Escape(O_Boundary.Groups(1).Value), RegexOptions.Singleline)
      If O_Part.Success Then s_Body = O_Part.Groups(1).Value
    End If
    File.WriteAllBytes(Path.Combine(D_Store, is_Name), O_Latin1.GetBytes(s_Body))
  End Sub

  ' The corpus lines ("address<TAB>title") whose title holds every word of the query, in order.
  Private Function Search(ByVal is_Query As String) As List(Of String())
    Dim as_Word As String() = is_Query.ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    Dim lOas_Result As New List(Of String())
    For Each s_Line As String In File.ReadAllLines(Path.Combine(D_Stub, "corpus.txt"))
      Dim as_Page As String() = s_Line.Split(ControlChars.Tab)
      If as_Page.Length = 2 AndAlso as_Word.Length > 0 AndAlso Array.TrueForAll(as_Word, Function(s_Word) Array.IndexOf(as_Page(1).ToLower().Split(" "c), s_Word) >= 0) Then
        lOas_Result.Add(as_Page)
      End If
    Next
    Return lOas_Result
  End Function

  ' Two page layouts: "/seek/..." counts results and links the next page by its absolute path
  ' (?start=N); ".../find" counts pages, links results through a redirect and the next page by a
  ' relative address (?page=N).
  Private Function SearchPage(ByVal is_Path As String, ByVal iO_Query As Specialized.NameValueCollection) As String
    ' an engine's answer takes a moment, as a remote one would
    Threading.Thread.Sleep(200)
    Dim s_Query As String = iO_Query("q") & ""
    Dim lOas_Result As List(Of String()) = Search(s_Query)
    Dim b_Seek As Boolean = is_Path.StartsWith("/seek/")
    Dim i_Pages As Integer = (lOas_Result.Count + i_UrlByPage - 1) \ i_UrlByPage
    Dim i_Start As Integer
    If b_Seek Then
      i_Start = CInt(Val(iO_Query("start")))
    Else
      i_Start = (Math.Max(CInt(Val(iO_Query("page"))), 1) - 1) * i_UrlByPage
    End If
    Dim O_Html As New StringBuilder("<html><body>")
    If lOas_Result.Count = 0 Then
      O_Html.Append(If(b_Seek, "<p>No results for <b>", "<p>Nothing found for <b>") & HttpUtility.HtmlEncode(s_Query) & "</b></p>")
    ElseIf b_Seek Then
      O_Html.Append("<p class=""total"">About " & lOas_Result.Count.ToString("N0", System.Globalization.CultureInfo.InvariantCulture) & " results</p><ol>")
    Else
      O_Html.Append("<p>Page " & (i_Start \ i_UrlByPage + 1) & " of " & i_Pages & "</p>")
    End If
    For i_Position As Integer = i_Start To Math.Min(i_Start + i_UrlByPage, lOas_Result.Count) - 1
      Dim as_Page As String() = lOas_Result(i_Position)
      If b_Seek Then
        O_Html.Append("<li><a class=""r"" href=""" & as_Page(0) & """>" & HttpUtility.HtmlEncode(as_Page(1)) & "</a></li>")
      Else
        O_Html.Append("<h3><a href=""/url?u=" & Uri.EscapeDataString(as_Page(0)) & "&amp;sig=" & (i_Position + 1) & """>" & HttpUtility.HtmlEncode(as_Page(1)) & "</a></h3>")
      End If
    Next
    If i_Start + i_UrlByPage < lOas_Result.Count Then
      If b_Seek Then
        O_Html.Append("</ol><a class=""next"" href=""" & is_Path & "?q=" & Uri.EscapeDataString(s_Query) & "&amp;start=" & (i_Start + i_UrlByPage) & """>Next</a>")
      Else
        O_Html.Append("<a href=""find?q=" & Uri.EscapeDataString(s_Query) & "&amp;page=" & (i_Start \ i_UrlByPage + 2) & """>Next page</a>")
      End If
    End If
    Return O_Html.Append("</body></html>").ToString()
  End Function

End Module
