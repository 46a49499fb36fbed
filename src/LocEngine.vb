' Holds one search engine's scraping settings and uses them to build query requests and read
' result pages. EncryptedFile2Engine reads an encrypted settings file, pulls each tag's text into
' a Hashtable, and passes that to the constructor, which copies it into fields. GetRequest encodes
' a query and puts it into the request template, and the Get and Is methods then apply the
' configured regexes to the returned HTML. GetUrlListByPosition and GetUrlMatchedListByPosition
' add every raw result to hd2s_Chart and number new results from its Count, so calling them page
' after page gives ranks that continue across pages.
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions

Public Class LocEngine

   ' VAR BEGIN -----------------------------------------------------------------
   Private s_Name As String
   Private s_Lang As String
   Private s_Url As String
   Private s_EncodingUrl As String
   Private s_EncodingPage As String
   ''' <summary>
   ''' Results per page; GetTotal uses it as the multiplier when b_TotalPageFlag is set.
   ''' </summary>
   Private i_UrlByPage As Integer
   ''' <summary>
   ''' When True, the number captured by RegexTotal counts pages, so GetTotal multiplies it by
   ''' i_UrlByPage: 12 pages at 10 per page gives 120.
   ''' </summary>
   Private b_TotalPageFlag As Boolean

   ''' <summary>
   ''' Request template; GetRequest replaces every ___QUERY___ marker in it with the encoded query.
   ''' </summary>
   Private s_Request As String
   ''' <summary>
   ''' GetTotal, GetUrlNext and the result-list methods read only capture group 1 of their patterns;
   ''' IsNoResult only checks whether RegexNoResult matches.
   ''' </summary>
   Private s_RegexTotal As String
   Private s_RegexNoResult As String
   Private s_RegexResult As String
   Private s_RegexUrlNext As String
   ''' <summary>
   ''' Maps each &lt;In&gt; text to its &lt;Out&gt; text from the Special block; GetRequest matches
   ''' keys literally, through Regex.Escape.
   ''' </summary>
   Private hs2s_CharSet As Hashtable
   ''' <summary>
   ''' Position to raw group-1 capture for every result seen by the two list methods; this class
   ''' only adds to it, so positions go on rising across calls.
   ''' </summary>
   Private hd2s_Chart As Hashtable
   ' VAR END -------------------------------------------------------------------
   Sub New()
   End Sub

   Sub New(ByRef ihs2s_Engine As Hashtable)
      s_Name = CStr(ihs2s_Engine("Name"))
      s_Lang = CStr(ihs2s_Engine("Lang"))
      s_Url = CStr(ihs2s_Engine("Url"))
      ' CInt parses the tag text as a number, so "10" becomes 10.
      i_UrlByPage = CInt(ihs2s_Engine("UrlByPage"))
      b_TotalPageFlag = False
      ' The stored value is text from the file, so the flag is set only when it compares
      ' numerically equal to 1; a missing or empty value counts as 0.
      If Val(ihs2s_Engine("TotalPageFlag")) = 1 Then
         b_TotalPageFlag = True
      End If
      s_EncodingPage = CStr(ihs2s_Engine("EncodingPage"))
      s_EncodingUrl = CStr(ihs2s_Engine("EncodingUrl"))

      s_Request = CStr(ihs2s_Engine("Request"))
      s_RegexTotal = CStr(ihs2s_Engine("RegexTotal"))
      s_RegexNoResult = CStr(ihs2s_Engine("RegexNoResult"))
      s_RegexResult = CStr(ihs2s_Engine("RegexResult"))
      s_RegexUrlNext = CStr(ihs2s_Engine("RegexUrlNext"))
      ' An engine file with no Special block has no special characters: an empty table.
      hs2s_CharSet = If(CType(ihs2s_Engine("CharSet"), Hashtable), New Hashtable())
      hd2s_Chart = New Hashtable()
   End Sub

   ''' <summary>
   ''' Even when the file can't be read or has no Engine block, this returns a LocEngine built from
   ''' whatever the table holds, never Nothing.
   ''' </summary>
   Public Shared Function EncryptedFile2Engine(ByVal iF_EngineConfig As String) As LocEngine
      Dim hs2s_Engine As New Hashtable()
      Dim s_EncryptedEngineConfig As String = ""
      Dim s_EngineConfig As String = ""
      If LocString.File2String(iF_EngineConfig, s_EncryptedEngineConfig) = True Then
         s_EngineConfig = OL_Crypt.DecryptData(s_EncryptedEngineConfig)

         ' The greedy (.+) with Singleline spans from the first <Engine> to the last </Engine>,
         ' across line breaks.
         Dim s_Engine As String = _
              Regex.Match(s_EngineConfig, "<Engine>(.+)</Engine>", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
         If s_Engine <> "" Then
            ' Without Singleline a value must sit on one line; a missing tag gives "" because a
            ' failed match's group value is empty, and only the first occurrence of a tag is used.
            hs2s_Engine.Add("Name", Regex.Match(s_Engine, "<Name>(.+?)</Name>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("Lang", Regex.Match(s_Engine, "<Lang>(.+?)</Lang>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("Url", Regex.Match(s_Engine, "<Url>(.+?)</Url>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("EncodingUrl", Regex.Match(s_Engine, "<EncodingUrl>(.+?)</EncodingUrl>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("EncodingPage", Regex.Match(s_Engine, "<EncodingPage>(.+?)</EncodingPage>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("UrlByPage", Regex.Match(s_Engine, "<UrlByPage>(.+?)</UrlByPage>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("TotalPageFlag", Regex.Match(s_Engine, "<TotalPageFlag>(.+?)</TotalPageFlag>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("Request", Regex.Match(s_Engine, "<Request>(.+?)</Request>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("RegexTotal", Regex.Match(s_Engine, "<RegexTotal>(.+?)</RegexTotal>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("RegexResult", Regex.Match(s_Engine, "<RegexResult>(.+?)</RegexResult>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("RegexNoResult", Regex.Match(s_Engine, "<RegexNoResult>(.+?)</RegexNoResult>", RegexOptions.IgnoreCase).Groups(1).Value)
            hs2s_Engine.Add("RegexUrlNext", Regex.Match(s_Engine, "<RegexUrlNext>(.+?)</RegexUrlNext>", RegexOptions.IgnoreCase).Groups(1).Value)
            ' The lazy match takes only the first Special block.
            Dim s_Special As String = _
                 Regex.Match(s_Engine, "<Special>(.+?)</Special>", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
            If s_Special <> "" Then
               Dim hs2s_CharSet As New Hashtable()
               Dim s_Char As Match
               ' Each Char needs an In followed by an Out; .*? skips any other text between them.
               Dim RegexChar As New Regex("<Char>.*?<In>(.+?)</In>.*?<Out>(.+?)</Out>.*?</Char>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
               s_Char = RegexChar.Match(s_Special)
               While s_Char.Success
                  ' Hashtable.Add throws ArgumentException if two Char entries share the same In
                  ' text.
                  hs2s_CharSet.Add(s_Char.Groups(1).Value, s_Char.Groups(2).Value)
                  s_Char = s_Char.NextMatch()
               End While
               hs2s_Engine.Add("CharSet", hs2s_CharSet)
            End If
         End If
      End If
      Return New LocEngine(hs2s_Engine)
   End Function

   Public Function GetName() As String
      Return s_Name
   End Function

   Public Function GetLang() As String
      Return s_Lang
   End Function

   Public Function GetUrl() As String
      Return s_Url
   End Function

   Public Function GetUrlByPage() As Integer
      Return i_UrlByPage
   End Function

   Public Function GetEncodingUrl() As String
      Return s_EncodingUrl
   End Function

   Public Function GetEncodingPage() As String
      Return s_EncodingPage
   End Function
   ''' <summary>
   ''' Encodes first, so CharSet keys are matched against the URL-encoded query and must be written
   ''' as they look after EncodeQuery.
   ''' </summary>
   Public Function GetRequest(ByVal is_Query As String) As String
      Dim s_Request As String = Me.s_Request
      is_Query = EncodeQuery(is_Query, Me.GetEncodingUrl)

      Dim s2s_Entry As DictionaryEntry = Nothing
      ' hs2s_CharSet is empty when the engine file has no Special block.
      For Each s2s_Entry In Me.hs2s_CharSet
         ' A replaced value is wrapped in < >, which UrlEncode never leaves in the text, so the
         ' [^<] and [^>] guards keep later patterns off text already replaced.
         is_Query = Regex.Replace(is_Query, "^" + Regex.Escape(CStr(s2s_Entry.Key)), "<" & s2s_Entry.Value & ">", RegexOptions.IgnoreCase)
         is_Query = Regex.Replace(is_Query, Regex.Escape(CStr(s2s_Entry.Key)) + "$", "<" & s2s_Entry.Value & ">", RegexOptions.IgnoreCase)
         ' The middle pattern consumes the character after the key, so adjacent keys are missed on
         ' one pass: with key K and value O, "aKKb" becomes "a<O>Kb"; the repeated line then
         ' matches ">Kb" and gives "a<O><O>b".
         is_Query = Regex.Replace(is_Query, "([^<])" + Regex.Escape(CStr(s2s_Entry.Key)) + "([^>])", "$1<" & s2s_Entry.Value & ">" & "$2", RegexOptions.IgnoreCase)
         is_Query = Regex.Replace(is_Query, "([^<])" + Regex.Escape(CStr(s2s_Entry.Key)) + "([^>])", "$1<" & s2s_Entry.Value & ">" & "$2", RegexOptions.IgnoreCase)
      Next

      ' Removes the temporary markers, including any < or > inside CharSet values.
      is_Query = Regex.Replace(is_Query, "<", "")
      is_Query = Regex.Replace(is_Query, ">", "")
      s_Request = Regex.Replace(s_Request, "___QUERY___", is_Query)

      Return s_Request
   End Function

   Public Function GetRegexTotal() As String
      Return s_RegexTotal
   End Function

   Public Function GetRegexNoResult() As String
      Return s_RegexNoResult
   End Function

   Public Function GetRegexResult() As String
      Return s_RegexResult
   End Function

   Public Function GetRegexUrlNext() As String
      Return s_RegexUrlNext
   End Function

   Public Function GetCharSet() As Hashtable
      Return hs2s_CharSet
   End Function

   Public Function GetChart() As Hashtable
      Return hd2s_Chart
   End Function

   ' http://fr.wikipedia.org/wiki/Adresse_réseau
   Public Shared Function EncodeQuery(ByVal is_Query As String, _
         ByVal is_Encoding As String) As String
      is_Query = HttpUtility.UrlEncode(is_Query, Encoding.GetEncoding(is_Encoding))
      ' seems that google does not encoded some symbols such as ! or _
      is_Query = Regex.Replace(is_Query, Regex.Escape("!"), "%21")
      is_Query = Regex.Replace(is_Query, Regex.Escape("'"), "%27")
      is_Query = Regex.Replace(is_Query, Regex.Escape("("), "%28")
      is_Query = Regex.Replace(is_Query, Regex.Escape(")"), "%29")
      is_Query = Regex.Replace(is_Query, Regex.Escape("*"), "%2A")
      is_Query = Regex.Replace(is_Query, Regex.Escape("-"), "%2D")
      is_Query = Regex.Replace(is_Query, Regex.Escape("."), "%2E")
      is_Query = Regex.Replace(is_Query, Regex.Escape("_"), "%5F")
      Return is_Query
   End Function

   ''' <summary>
   ''' Returns -1 when RegexTotal doesn't match or its capture has no digits; digits are kept and
   ''' everything else dropped, so "1,234,000" gives 1234000, and more than 19 digits make CLng
   ''' overflow.
   ''' </summary>
   Public Function GetTotal(ByRef is_Html As String) As Long
      Dim l_Total As Long = -1
      Dim RgxTotal As New Regex(s_RegexTotal, RegexOptions.IgnoreCase)
      Dim RgxMatch As Match = RgxTotal.Match(is_Html)
      If RgxMatch.Success Then
         Dim s_Total As String = RgxMatch.Groups(1).Value
         s_Total = Regex.Replace(s_Total, "\D", "")
         If s_Total.Length > 0 Then
            l_Total = CLng(s_Total)
         End If
      End If

      ' The sentinel is multiplied too, so with 10 per page a failed match returns -10.
      If b_TotalPageFlag = True Then
         l_Total *= i_UrlByPage
      End If
      Return l_Total
   End Function

   ''' <summary>
   ''' Case-insensitive; an empty RegexNoResult matches any page and so returns True.
   ''' </summary>
   Public Function IsNoResult(ByRef is_Html As String) As Boolean
      Dim RgxNoResult As New Regex(s_RegexNoResult, RegexOptions.IgnoreCase)
      Dim RgxMatch As Match = RgxNoResult.Match(is_Html)
      If RgxMatch.Success Then
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' Returns Nothing when RegexUrlNext doesn't match; unlike the other patterns it is
   ''' case-sensitive.
   ''' </summary>
   Public Function GetUrlNext(ByRef is_Html As String) As String
      Dim s_UrlNext As String = Nothing
      Dim RgxUrl As New Regex(s_RegexUrlNext, RegexOptions.None)
      Dim RgxMatch As Match = RgxUrl.Match(is_Html)
      If RgxMatch.Success Then
         s_UrlNext = RgxMatch.Groups(1).Value
         ' HtmlDecode turns entities such as &amp; in the captured link into plain characters.
         s_UrlNext = HttpUtility.HtmlDecode(s_UrlNext)
         s_UrlNext = LocHttp.RewriteUrl(s_UrlNext)
         ' A link starting with http or https followed by "://" or "%3A//" is kept whole; any
         ' other link is joined to s_Url.
         If Regex.IsMatch(s_UrlNext, "^https?(:|%3A)//", RegexOptions.IgnoreCase) = False Then
            Dim s_Sep As String = ""
            ' A "/" is inserted only when neither the base URL nor the link supplies one, and one
            ' is dropped when both do. For example, a base without a trailing slash and
            ' "search?p=2" give base + "/search?p=2".
            If Regex.IsMatch(s_UrlNext, "^/") = False And Regex.IsMatch(s_Url, "/$") = False Then
               s_Sep = "/"
            ElseIf Regex.IsMatch(s_UrlNext, "^/") And Regex.IsMatch(s_Url, "/$") Then
               s_UrlNext = s_UrlNext.Substring(1)
            End If
            s_UrlNext = s_Url + s_Sep + s_UrlNext
         End If
      End If
      Return s_UrlNext
   End Function

   ''' <summary>
   ''' Returns position to cleaned URL; the first new result is numbered Chart.Count + 1, so after a
   ''' 10-result page the next page starts at 11.
   ''' </summary>
   Public Function GetUrlListByPosition(ByRef is_Html As String) As Hashtable
      Dim is2s_UrlResult As New Hashtable()
      Dim RgxUrlList As New Regex(s_RegexResult, RegexOptions.IgnoreCase)
      Dim RgxUrl As Match = RgxUrlList.Match(is_Html)
      Dim i_Position As Integer = 1 + Me.hd2s_Chart.Count
      While RgxUrl.Success
         Me.hd2s_Chart.Add(i_Position, RgxUrl.Groups(1).Value)
         Dim s_Url As String = RgxUrl.Groups(1).Value

         Dim RgxUri As Match
         ' By default in the URL does not specified (without http) we add http
         ' 20060118
         RgxUri = Regex.Match(s_Url, "^https?(://|%3A%2F%2F)", RegexOptions.IgnoreCase)
         If RgxUri.Success = False Then
            s_Url = "http://" + s_Url
         End If
         s_Url = HttpUtility.UrlDecode(s_Url)
         s_Url = Regex.Replace(s_Url, " ", "%20", RegexOptions.IgnoreCase)  ' Science Docirect...
         ' Disgard all text before Url (http...), after Url (until blanck char, excapt " ". Each engine have there own response)
         s_Url = Regex.Replace(s_Url, "^.*(https?(://|%3A%2F%2F).*)$", "$1", RegexOptions.IgnoreCase)
         s_Url = HttpUtility.UrlDecode(s_Url)

         ' The second decode can bring back spaces, so they are escaped again.
         s_Url = Regex.Replace(s_Url, " ", "%20", RegexOptions.IgnoreCase)  ' Science Docirect...

         ' Sometime engine add some useless parameters to the URL string, remove them
         s_Url = Regex.Replace(s_Url, "^(https?://[^?&]+)\&.*$", "$1", RegexOptions.IgnoreCase)

         is2s_UrlResult.Add(i_Position, s_Url)
         i_Position += 1
         RgxUrl = RgxUrl.NextMatch()
      End While
      Return is2s_UrlResult
   End Function

   ' Note: url should not be encoded (HtmlDecode)
   Public Function GetUrlMatchedListByPosition(ByRef is_Html As String, ByRef hs2d_Domain As Hashtable) As Hashtable
      Dim is2s_UrlResult As New Hashtable()
      Dim RgxUrlList As New Regex(s_RegexResult, RegexOptions.IgnoreCase)
      Dim RgxUrl As Match = RgxUrlList.Match(is_Html)
      Dim i_Position As Integer = 1 + Me.hd2s_Chart.Count
      While RgxUrl.Success
         ' Every capture goes into the chart, matched or not.
         Me.hd2s_Chart.Add(i_Position, RgxUrl.Groups(1).Value)
         Dim domain As DictionaryEntry = Nothing
         For Each domain In hs2d_Domain
            If Regex.IsMatch(RgxUrl.Groups(1).Value, CStr(domain.Key), RegexOptions.IgnoreCase) = True Then
               Dim s_Url As String = RgxUrl.Groups(1).Value

               Dim RgxUri As Match
               ' By default in the URL does not specified (without http) we add http
               ' 20060118
               RgxUri = Regex.Match(s_Url, "^https?(://|%3A%2F%2F)", RegexOptions.IgnoreCase)
               If RgxUri.Success = False Then
                  s_Url = "http://" + s_Url
               End If

               s_Url = HttpUtility.UrlDecode(s_Url)
               s_Url = Regex.Replace(s_Url, " ", "%20")  ' Science Docirect...

               ' Disgard all text before Url (http...), after Url (until blanck char, excapt " ". Each engine have there own response)
               ' 20070627: normally url should be at the beginning
               ' 20070712: prefer sub url instead of refer
               s_Url = Regex.Replace(s_Url, "^.*(https?(://|%3A%2F%2F).*)$", "$1", RegexOptions.IgnoreCase)

               s_Url = HttpUtility.UrlDecode(s_Url)
               s_Url = Regex.Replace(s_Url, " ", "%20")  ' Science Docirect...

               ' Sometime engine add some useless parameters (&search..) to the URL string, remove them
               ' 20070712: but not _&user_...
               s_Url = Regex.Replace(s_Url, "^(https?://[^?&]+)\&.*$", "$1", RegexOptions.IgnoreCase)

               is2s_UrlResult.Add(i_Position, s_Url)
               ' Stops at the first matching domain so a position is added only once.
               Exit For
            End If
         Next
         ' Positions advance for unmatched captures too, so ranks keep gaps: if only the second of
         ' three results matches, the table holds just key 2.
         i_Position += 1
         RgxUrl = RgxUrl.NextMatch()
      End While
      Return is2s_UrlResult
   End Function

   ''' <summary>
   ''' Writes the settings and CharSet entries through OL_Log.Log, one line each.
   ''' </summary>
   Public Sub Log()
      OL_Log.Log("s_Name " + s_Name)
      OL_Log.Log("s_Lang " + s_Lang)
      OL_Log.Log("s_Url " + s_Url)
      OL_Log.Log("i_UrlByPage " + CStr(i_UrlByPage))
      OL_Log.Log("s_EncodingPage " + s_EncodingPage)
      OL_Log.Log("s_EncodingUrl " + s_EncodingUrl)
      OL_Log.Log("")

      OL_Log.Log("s_Request " + s_Request)
      OL_Log.Log("s_RegexTotal " + s_RegexTotal)
      OL_Log.Log("s_RegexResult " + s_RegexResult)
      OL_Log.Log("s_RegexUrlNext " + s_RegexUrlNext)
      OL_Log.Log("")

      Dim s2s_Entry As DictionaryEntry = Nothing
      For Each s2s_Entry In Me.hs2s_CharSet
         OL_Log.Log("hs2s_CharSet " & s2s_Entry.Key & " : " & s2s_Entry.Value)
      Next
   End Sub

   ''' <summary>
   ''' Writes the same settings to the console, each value in quotes.
   ''' </summary>
   Public Sub Print()
      Console.WriteLine("s_Name '{0}'", Me.s_Name)
      Console.WriteLine("s_Lang '{0}'", Me.s_Lang)
      Console.WriteLine("s_Url '{0}'", Me.s_Url)
      Console.WriteLine("i_UrlByPage '{0}'", Me.i_UrlByPage)
      Console.WriteLine("s_EncodingPage '{0}'", Me.s_EncodingPage)
      Console.WriteLine("s_EncodingUrl '{0}'", Me.s_EncodingUrl)
      Console.WriteLine()

      Console.WriteLine("s_Request '{0}'", Me.s_Request)
      Console.WriteLine("s_RegexTotal '{0}'", Me.s_RegexTotal)
      Console.WriteLine("s_RegexResult '{0}'", Me.s_RegexResult)
      Console.WriteLine("s_RegexUrlNext '{0}'", s_RegexUrlNext)
      Console.WriteLine()

      Dim s2s_Entry As DictionaryEntry = Nothing
      For Each s2s_Entry In Me.hs2s_CharSet
         Console.WriteLine("hs2s_CharSet '{0}' : '{1}'", s2s_Entry.Key, s2s_Entry.Value)
      Next
   End Sub

   ''' <summary>
   ''' Counts RegexResult matches on this page only, without touching hd2s_Chart.
   ''' </summary>
   Public Function GetUrlListSize(ByRef is_Html As String) As Integer
      Dim RgxUrlList As New Regex(Me.s_RegexResult, RegexOptions.IgnoreCase)
      Dim RgxUrl As Match = RgxUrlList.Match(is_Html)
      Dim i_Position As Integer = 0
      While RgxUrl.Success
         i_Position += 1
         RgxUrl = RgxUrl.NextMatch()
      End While
      Return i_Position
   End Function

   ''' <summary>
   ''' Returns the 1-based, page-local rank of the first capture that is_Url matches as a
   ''' case-insensitive regex, so a "." in it matches any character; 0 when none matches.
   ''' </summary>
   Public Function GetPosition(ByRef is_Html As String, ByVal is_Url As String) As Integer
      Dim RgxUrlList As New Regex(Me.s_RegexResult, RegexOptions.IgnoreCase)
      Dim RgxUrl As Match = RgxUrlList.Match(is_Html)
      Dim i_Position As Integer = 0
      While RgxUrl.Success
         i_Position += 1
         If Regex.IsMatch(RgxUrl.Groups(1).Value, is_Url, RegexOptions.IgnoreCase) Then
            Return i_Position
         End If
         RgxUrl = RgxUrl.NextMatch()
      End While
      Return 0
   End Function

End Class
