Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Diagnostics
''' <summary>
''' Holds the last error as a flag, a code and a message; a new instance starts as false, 0 and
''' Nothing.
''' </summary>
Public Class LocError

  Private b_ErrorFlag As Boolean = False
  Private d_ErrorCode As Integer = 0
  Private s_ErrorMessage As String = Nothing

  Public Sub New()
  End Sub

  Public Function GetErrorFlag() As Boolean
    Return b_ErrorFlag
  End Function

  Public Function GetErrorCode() As Integer
    Return d_ErrorCode
  End Function

  Public Function GetErrorMessage() As String
    Return s_ErrorMessage
  End Function

  ''' <summary>
  ''' Sets all three values through the single setters, so setting them one by one gives the same
  ''' state.
  ''' </summary>
  Public Sub SetError(ByVal ib_ErrorFlag As Boolean, ByVal id_ErrorCode As Integer, ByVal is_ErrorMessage As String)
    SetErrorFlag(ib_ErrorFlag)
    SetErrorCode(id_ErrorCode)
    SetErrorMessage(is_ErrorMessage)
  End Sub

  Public Sub SetErrorFlag(ByVal ib_ErrorFlag As Boolean)
    b_ErrorFlag = ib_ErrorFlag
  End Sub

  Public Sub SetErrorCode(ByVal id_ErrorCode As Integer)
    d_ErrorCode = id_ErrorCode
  End Sub

  Public Sub SetErrorMessage(ByVal is_ErrorMessage As String)
    s_ErrorMessage = is_ErrorMessage
  End Sub
End Class
''' <summary>
''' Appends timestamped lines to one log file; the other classes here write through the shared
''' [Global].OL_Log instance.
''' </summary>
Public Class LocLog

  Private F_Log As String
  Private O_SWLog As StreamWriter

  Public Sub New(ByVal iF_Log As String)

    ' Single-instance guard: if another process has the same name, the current process is killed
    ' before any log file is opened.
    If Not (IsAlone()) Then
      Try
        System.Diagnostics.Process.GetCurrentProcess.Kill()
      Catch ex As Exception
      End Try
    End If

    F_Log = iF_Log

    ' An existing file is opened for appending and a missing one is created, so earlier entries
    ' are kept.
    If (File.Exists(iF_Log)) Then
      O_SWLog = New StreamWriter(New FileStream(iF_Log, FileMode.Append, FileAccess.Write))
    Else
      O_SWLog = New StreamWriter(New FileStream(iF_Log, FileMode.OpenOrCreate, FileAccess.ReadWrite))
    End If
  End Sub

  Public Function GetLogFile() As String
    Return F_Log
  End Function

  ''' <summary>
  ''' Returns False as soon as any other process (one with a different Id) has the same ProcessName
  ''' as this one, and True otherwise.
  ''' </summary>
  Private Function IsAlone() As Boolean
    Dim O_CPThis As Process = System.Diagnostics.Process.GetCurrentProcess
    Dim io_PCList() As Process = System.Diagnostics.Process.GetProcesses
    Dim O_PCProcess As Process

    For Each O_PCProcess In io_PCList
      If (O_CPThis.Id <> O_PCProcess.Id) Then
        If (O_CPThis.ProcessName = O_PCProcess.ProcessName) Then
          Return False
        End If
      End If
    Next

    Return True
  End Function

  Public Sub Log(ByRef s_Message As String)
    ' Seeking to the end before each write keeps every entry appended after the existing content.
    O_SWLog.BaseStream.Seek(0, SeekOrigin.End)
    ' Each line reads as the long date, the long time, " : " and then the message.
    O_SWLog.WriteLine("{0} {1} : {2}", DateTime.Now.ToLongDateString, DateTime.Now.ToLongTimeString, s_Message)
    ' Flushing after each line puts every entry in the file right away, rather than only when
    ' Close runs.
    O_SWLog.Flush()
  End Sub

  Public Sub Close()
    O_SWLog.Flush()
    O_SWLog.Close()
  End Sub

  ''' <summary>
  ''' Closes the writer before deleting the file; a failed delete is silently ignored.
  ''' </summary>
  Public Sub Remove()
    Close()
    Try
      File.Delete(F_Log)
    Catch ex As Exception
    End Try

    Return
  End Sub

End Class
Public Class LocString

  ''' <summary>
  ''' Writes the string to the file, replacing any content, and returns False after logging on a bad
  ''' name or an I/O exception.
  ''' </summary>
  Public Shared Function String2File(ByRef is_Content As String, ByVal iF_FileName As String) As Boolean

    ' In VB, comparing a string with Nothing is also true for "", so an empty name is rejected
    ' too.
    If (iF_FileName = Nothing) Then
      [Global].OL_Log.Log("String2File in params error : iF_FileName = '" & iF_FileName & "'")
      Return False
    End If

    Try
      Dim O_FIInfo As New FileInfo(iF_FileName)
      Dim O_STWTemp As StreamWriter = O_FIInfo.CreateText()
      O_STWTemp.Write(is_Content)
      O_STWTemp.Close()
    Catch ex As Exception
      [Global].OL_Log.Log("String2File exception : " & ex.ToString())
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Reads the whole file line by line into is_Content and returns True; a name that is Nothing or
  ''' "", or a file that does not exist, gives False before anything is read.
  ''' </summary>
  Public Shared Function File2String(ByVal iF_File As String, ByRef is_Content As String) As Boolean
    Dim i_File As Integer
    Dim s_HtmlLn As String

    If (iF_File = Nothing) Or (Not (System.IO.File.Exists(iF_File))) Then
      [Global].OL_Log.Log(" ... File2String in params error : iF_File = '" & iF_File & "' or doesn't exist")
      Return False
    End If

    ' is_Content is reset before reading, so after an exception it may hold only the lines read so
    ' far.
    is_Content = Nothing

    Try
      i_File = FreeFile()
      s_HtmlLn = ""

      FileOpen(i_File, iF_File, OpenMode.Input, OpenAccess.Read, OpenShare.Default)

      Do
        s_HtmlLn = LineInput(i_File)
        is_Content &= s_HtmlLn
        ' Lines are rejoined with CRLF, but no separator follows the last line: a file holding
        ' "a", CRLF, "b", CRLF yields "a", CRLF, "b".
        If Not (EOF(i_File)) Then : is_Content &= vbCrLf : End If
      Loop While Not EOF(i_File)

      FileClose(i_File)
    Catch ex As Exception
      [Global].OL_Log.Log("File2String exception : " & ex.ToString())
      FileClose(i_File)
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Reads the reader to its end in chunks of up to 256 chars, stopping when Read returns 0, and
  ''' returns the joined text ("" for an empty stream).
  ''' </summary>
  Public Shared Function StreamReader2String(ByRef iO_StreamReader As StreamReader) As String
    Dim i_CharRead As Integer
    Dim abc_Buffer() As Char
    Dim is_HtmlContent As String

    is_HtmlContent = ""

    ReDim abc_Buffer(256)
    i_CharRead = iO_StreamReader.Read(abc_Buffer, 0, 256)

    While i_CharRead > 0
      is_HtmlContent &= New String(abc_Buffer, 0, i_CharRead)
      i_CharRead = iO_StreamReader.Read(abc_Buffer, 0, 256)
    End While

    Return is_HtmlContent
  End Function

End Class
Public Class LocHttp

  ''' <summary>
  ''' Fetches the URL with a GET and puts the decoded body into is_HtmlContent; on a logged
  ''' WebException it returns False and leaves is_HtmlContent unchanged.
  ''' </summary>
  Public Shared Function HttpGetPage(ByVal is_Url As String, ByRef is_HtmlContent As String) As Boolean
    Dim O_HWResponse As System.Net.HttpWebResponse
    Dim O_HWRQuery As System.Net.HttpWebRequest
    Dim O_StreamHtml As System.IO.Stream
    Dim O_TWebException As System.Net.WebException
    Dim i_HttpStatusCode As Integer
    Dim s_HttpStatusDesc As String
    Dim O_SRHtml As StreamReader

    Try
      O_HWRQuery = System.Net.WebRequest.Create(is_Url)
      ' The timeout is in milliseconds, so a request waits at most 30 seconds.
      O_HWRQuery.Timeout = 30000

      O_HWResponse = O_HWRQuery.GetResponse()
      O_StreamHtml = O_HWResponse.GetResponseStream()
      O_SRHtml = New StreamReader(O_StreamHtml)

      is_HtmlContent = LocString.StreamReader2String(O_SRHtml)

      O_SRHtml.Close()
      O_HWResponse.Close()
    Catch ex As System.Net.WebException When (ex.Status = WebExceptionStatus.Timeout)
      ' A timeout is logged without a status code, because no response exists.
      [Global].OL_Log.Log(" ... http timeout expired")
      Return False
    Catch ex As System.Net.WebException When (ex.Status = WebExceptionStatus.ProtocolError)
      ' Protocol errors such as 404 carry a response, whose status is logged and which is closed
      ' here.
      i_HttpStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
      s_HttpStatusDesc = CType(ex.Response, HttpWebResponse).StatusDescription
      ex.Response.Close()
      [Global].OL_Log.Log(" ... http protocol error '" & i_HttpStatusCode & "' '" & s_HttpStatusDesc & "'")
      Return False
    Catch O_TWebException
      ' Any other WebException ends here; exceptions of other types are not caught and reach the
      ' caller.
      [Global].OL_Log.Log(" ... unknow error WebException '" & O_TWebException.Message & "'")
      Return False
    Finally
      ' The response is closed on every path, a failed read included.
      If O_HWResponse IsNot Nothing Then O_HWResponse.Close()
    End Try

    Return True
  End Function

  Public Shared Function RewriteUrl(ByVal is_Url As String) As String
    If (is_Url = "") Then : Return is_Url : End If

    ' The patterns are case-sensitive, so a lower-case escape such as "%2f" is left as it is.
    is_Url = Regex.Replace(is_Url, "%22", """")
    is_Url = Regex.Replace(is_Url, "%23", "#")
    is_Url = Regex.Replace(is_Url, "%24", "$")
    is_Url = Regex.Replace(is_Url, "%26", "&")
    is_Url = Regex.Replace(is_Url, "%2B", "+")
    is_Url = Regex.Replace(is_Url, "%2E", ".")
    is_Url = Regex.Replace(is_Url, "%2F", "/")
    is_Url = Regex.Replace(is_Url, "%3A", ":")
    is_Url = Regex.Replace(is_Url, "%3B", ";")
    is_Url = Regex.Replace(is_Url, "%3C", "<")
    is_Url = Regex.Replace(is_Url, "%3D", "=")
    is_Url = Regex.Replace(is_Url, "%3E", ">")
    is_Url = Regex.Replace(is_Url, "%3F", "?")
    is_Url = Regex.Replace(is_Url, "%40", "@")
    is_Url = Regex.Replace(is_Url, "%5B", "[")
    is_Url = Regex.Replace(is_Url, "%5C", "\")
    is_Url = Regex.Replace(is_Url, "%5D", "]")
    is_Url = Regex.Replace(is_Url, "%5E", "^")
    is_Url = Regex.Replace(is_Url, "%60", "`")
    is_Url = Regex.Replace(is_Url, "%7B", "{")
    is_Url = Regex.Replace(is_Url, "%7C", "|")
    is_Url = Regex.Replace(is_Url, "%7D", "}")
    is_Url = Regex.Replace(is_Url, "%E2%88%BC", "~")

    is_Url = Regex.Replace(is_Url, "%21", "!")
    is_Url = Regex.Replace(is_Url, "%27", "'")
    is_Url = Regex.Replace(is_Url, "%28", "(")
    is_Url = Regex.Replace(is_Url, "%29", ")")
    is_Url = Regex.Replace(is_Url, "%2A", "*")
    is_Url = Regex.Replace(is_Url, "%2C", ",")
    is_Url = Regex.Replace(is_Url, "%2D", "-")
    is_Url = Regex.Replace(is_Url, "%5F", "_")
    ' "%" is decoded last, so an encoded "%" followed by hex digits is not decoded again.
    is_Url = Regex.Replace(is_Url, "%25", "%")

    ' Only a single "/" at the very end is removed; "a.com//" becomes "a.com/".
    is_Url = Regex.Replace(is_Url, "/$", "")

    Return is_Url
  End Function

  ''' <summary>
  ''' Reduces a URL to its registrable domain using [Global].hs2O_Tld, and returns "" when the
  ''' pattern fails or a suffix is not a key there.
  ''' </summary>
  Public Shared Function ExtractDomainName(ByVal is_Url As String) As String
    Dim is_UrlDomain As String
    Dim O_MTCUrl As Match
    Dim O_RGXUrl As Regex

    If (is_Url = "") Then : Return is_Url : End If

    is_UrlDomain = ""

    ' Capture groups are 1 for the name label, 2 for the first suffix and 3 for an optional second
    ' suffix; earlier labels, the scheme, the port and the path are matched but not captured.
    O_RGXUrl = New Regex("(?:https?://)?(?:\w[-\w.]*?\w\.)?(\w[-\w]*\w)(\.[a-z]{2,4})(\.[a-z]{2,4})?(?::\d+)?(?:/.*)?$")
    O_MTCUrl = O_RGXUrl.Match(is_Url)

    If (O_MTCUrl.Success) Then
      If (O_MTCUrl.Groups.Item(3).Value <> "") Then
        If (Not ([Global].hs2O_Tld.ContainsKey(O_MTCUrl.Groups.Item(3).Value))) Then
          Return is_UrlDomain
        End If

        is_UrlDomain = O_MTCUrl.Groups.Item(2).Value & O_MTCUrl.Groups.Item(3).Value

        ' If ".co" is also a key, the name is prepended: "example" & ".co.uk" gives
        ' "example.co.uk"; otherwise the leading dot of ".co.uk" is stripped, giving "co.uk".
        If ([Global].hs2O_Tld.ContainsKey(O_MTCUrl.Groups.Item(2).Value)) Then
          is_UrlDomain = O_MTCUrl.Groups.Item(1).Value & is_UrlDomain
        End If

        is_UrlDomain = Regex.Replace(is_UrlDomain, "^\.", "")
        Return is_UrlDomain
      Else
        ' One suffix, e.g. "example.com" gives 1="example", 2=".com", and the result is
        ' "example.com" when ".com" is a key.
        If (Not ([Global].hs2O_Tld.ContainsKey(O_MTCUrl.Groups.Item(2).Value))) Then
          Return is_UrlDomain
        End If

        is_UrlDomain = O_MTCUrl.Groups.Item(1).Value & O_MTCUrl.Groups.Item(2).Value
        is_UrlDomain = Regex.Replace(is_UrlDomain, "^\.", "")
      End If
    End If

    Return is_UrlDomain
  End Function

End Class
''' <summary>
''' Encrypts and decrypts strings with Triple DES, using the key and IV set in the constructor, so
''' only instances that share them can read each other's output.
''' </summary>
Public Class LocCrypt

  Private O_SATDES As SymmetricAlgorithm

  Public Sub New()
    O_SATDES = New TripleDESCryptoServiceProvider()

    O_SATDES.GenerateKey()
    O_SATDES.GenerateIV()
    O_SATDES.Key = System.Convert.FromBase64String("PLACEHOLDERKEYPLACEHOLDERKEYPLAC")
    O_SATDES.IV = System.Convert.FromBase64String("PLACEHOLDIU=")
  End Sub

  ''' <summary>
  ''' The text is turned into UTF-8 bytes, encrypted and returned as Base64; FlushFinalBlock writes
  ''' the padded last block before the memory stream is read.
  ''' </summary>
  Public Function EncryptData(ByVal is_DecryptedData As String) As String
    Dim O_IcTEncryptor As ICryptoTransform = O_SATDES.CreateEncryptor(O_SATDES.Key, O_SATDES.IV)
    Dim abc_DecryptedData() As Byte = System.Text.Encoding.UTF8.GetBytes(is_DecryptedData)
    Dim O_CSStream As CryptoStream
    Dim O_MSStream As New System.IO.MemoryStream()

    O_CSStream = New CryptoStream(O_MSStream, O_IcTEncryptor, CryptoStreamMode.Write)
    O_CSStream.Write(abc_DecryptedData, 0, abc_DecryptedData.Length)
    O_CSStream.FlushFinalBlock()
    O_CSStream.Close()

    Return System.Convert.ToBase64String(O_MSStream.ToArray())
  End Function

  ''' <summary>
  ''' Undoes EncryptData: Base64 to bytes, decrypt, then UTF-8 to text; invalid Base64 or padding
  ''' throws to the caller.
  ''' </summary>
  Public Function DecryptData(ByVal is_EncryptedData As String) As String
    Dim O_IcTDecryptor As ICryptoTransform = O_SATDES.CreateDecryptor(O_SATDES.Key, O_SATDES.IV)
    Dim abc_EncryptedData() As Byte = System.Convert.FromBase64String(is_EncryptedData)
    Dim O_CSStream As CryptoStream
    Dim O_MSStream As New System.IO.MemoryStream()

    O_CSStream = New CryptoStream(O_MSStream, O_IcTDecryptor, CryptoStreamMode.Write)
    O_CSStream.Write(abc_EncryptedData, 0, abc_EncryptedData.Length)
    O_CSStream.FlushFinalBlock()
    O_CSStream.Close()

    Return System.Text.Encoding.UTF8.GetString(O_MSStream.ToArray())
  End Function

End Class
