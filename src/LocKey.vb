Imports System
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Resources
Imports System.Security
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

''' <summary>
''' Holds a login and password with their MD5 hex digests. A key can be loaded from an encrypted XML
''' account file, checked against the remote control URL, and saved back in the same encrypted XML
''' form.
''' </summary>
Public Class LocKey
  Private s_Login As String
  Private s_Password As String
  Private s_MD5Login As String
  Private s_MD5Password As String
  ''' <summary>
  ''' Starts True and changes only in Control, so IsOk reports True for a key that was never
  ''' controlled.
  ''' </summary>
  Private b_FlagOk As Boolean = True

  Public Sub New(is_Login As String, is_Password As String)
    [Global].OL_Log.Log("building key ... ")
    s_Login = is_Login
    s_Password = is_Password
    ' The digests are computed only in this constructor; the file constructor leaves them Nothing.
    s_MD5Login = MD5(is_Login)
    s_MD5Password = MD5(is_Password)
    [Global].OL_Log.Log(" +++ building key success")
  End Sub
  Public Sub New(iF_EncryptedXml As String)
    Dim i_ErrorCode As Integer
    Dim OX_XmlReader As XmlTextReader
    Dim s_Extract As String
    Dim s_Extract2 As String
    Dim s_XmlElement As String
    Dim s_ErrorMsg As String
    Dim OEx_Exception As Exception

    ' Clears the global error flag, so after this constructor it reflects only this load.
    [Global].OL_Error.SetErrorFlag(False)
    [Global].OL_Log.Log("building key from '" & iF_EncryptedXml & "' encrypted file ... ")

    ' Extraction du fichier XML chiffrer
    [Global].OL_Log.Log(" ... extract encrypted XML file content from '" & iF_EncryptedXml & "'")
    s_Extract = ""
    s_Extract2 = ""
    ' A file that cannot be read gives code 10100, and decryption is skipped.
    If (Not LocString.File2String(iF_EncryptedXml, s_Extract)) Then
      i_ErrorCode = 10100
    Else
      ' Decrypt puis Parsing du fichier XML
      [Global].OL_Log.Log(" ... decrypt XML file content")
      s_Extract2 = [Global].OL_Crypt.DecryptData(s_Extract)
      [Global].OL_Log.Log(" ... read XML file content")
      OX_XmlReader = Nothing
      Try
        OX_XmlReader = New XmlTextReader(s_Extract2, XmlNodeType.Element, Nothing)
        ' With no resolver, no external resources are fetched while reading.
        OX_XmlReader.XmlResolver = Nothing
        While OX_XmlReader.Read()
          ' Il y a un élèment XML
          If (OX_XmlReader.NodeType = XmlNodeType.Element) Then
            s_XmlElement = OX_XmlReader.Name
            If (s_XmlElement = "Login") Then
              ' Recuperation du login
              OX_XmlReader.Read()
              s_Login = OX_XmlReader.Value
              [Global].OL_Log.Log(" ... Login = XXXXX")
            ElseIf (s_XmlElement = "Password") Then
              ' Recuperation du password
              OX_XmlReader.Read()
              s_Password = OX_XmlReader.Value
              [Global].OL_Log.Log(" ... Password = XXXXX")
            End If
          End If
        End While
      Catch OEx_Exception
        ' Any parse exception gives 10110. Fields read before the exception keep their values.
        i_ErrorCode = 10110
        [Global].OL_Log.Log(" ... *** WARNING *** Exception : " & OEx_Exception.ToString())
      Finally
        ' Liberation du XmlReader
        If (OX_XmlReader IsNot Nothing) Then
          [Global].OL_Log.Log(" ... close XML file content")
          OX_XmlReader.Close()
        End If
      End Try
      ' i_ErrorCode is assigned only in the Catch here, so it is still 0 unless parsing failed.
      If (i_ErrorCode = 0) Then
        [Global].OL_Log.Log(" +++ building key from '" & iF_EncryptedXml & "' encrypted file success")
        Return
      End If
    End If

    ' This is the shared failure tail. The message is looked up by code, the global error is set,
    ' and both are logged.
    s_ErrorMsg = [Global].GetString(Me, i_ErrorCode)
    [Global].OL_Error.SetError(True, i_ErrorCode, s_ErrorMsg)
    [Global].OL_Log.Log(" ... *** ERROR *** " & [Global].s_Version & "-" & i_ErrorCode & " : " & s_ErrorMsg)
    [Global].OL_Log.Log(" +++ building key from '" & iF_EncryptedXml & "' encrypted file error")
  End Sub

  Public Function GetLogin() As String
    Return s_Login
  End Function
  Public Function GetPassword() As String
    Return s_Password
  End Function
  Public Function GetMD5Login() As String
    Return s_MD5Login
  End Function
  Public Function GetMD5Password() As String
    Return s_MD5Password
  End Function
  Public Function IsOk() As Boolean
    Return b_FlagOk
  End Function
  Private Function MD5(is_Input As String) As String
    Dim aby_Hash() As Byte
    Dim i_Cpt As Integer
    Dim s_Offset As String
    Dim s_Res As String

    [Global].OL_Log.Log("computing 'XXXXX' MD5 ...")
    s_Res = ""
    Dim OMd5_Hash As New MD5CryptoServiceProvider
    ' ASCII encoding maps every non-ASCII character to "?", so inputs that differ only in such
    ' characters get the same digest.
    aby_Hash = OMd5_Hash.ComputeHash(System.Text.Encoding.ASCII.GetBytes(is_Input))

    For i_Cpt = 0 To aby_Hash.Length - 1
      ' Hex gives uppercase digits with no leading zero, so byte 10 gives "A". ToLower and the
      ' padding below turn it into "0a". Each byte adds two characters, giving 32 characters in
      ' all.
      s_Offset = String.Format("{0:g2}", Hex(aby_Hash(i_Cpt))).ToLower()
      If (s_Offset.Length < 2) Then
        s_Offset = "0" + s_Offset
      End If
      s_Res = s_Res + s_Offset
    Next i_Cpt
    [Global].OL_Log.Log(" +++ computing 'XXXXX' MD5 done")
    Return s_Res
  End Function
  ''' <summary>
  ''' The checks run in order, and the first failure sets the code: empty login 40100, empty
  ''' password 40110, HTTP failure 40140, no marker in the page 40160, marker value other than 1
  ''' 40150.
  ''' </summary>
  Public Function Control() As Boolean
    Dim s_ErrorMsg As String
    Dim i_ErrorCode As Integer
    Dim s_Control As String
    Dim s_Request As String
    Dim s_Match As Match
    Dim OR_Key_Ok As Regex

    [Global].OL_Error.SetErrorFlag(False)
    [Global].OL_Log.Log("controling key config ... ")

    ' In VB, Nothing compares equal to "", so a login missing from a loaded file also gives 40100.
    If (GetLogin() = "") Then
      i_ErrorCode = 40100
    Else
      [Global].OL_Log.Log(" ... " & GetLogin() & " login item correct")
      If (GetPassword() = "") Then
        i_ErrorCode = 40110
      Else
        [Global].OL_Log.Log(" ... XXXXX password item correct")

        ' --------------------------------------------------------
        ' Control de la clef auprès du serveur de contrôle d'accès
        ' --------------------------------------------------------
        [Global].OL_Log.Log(" ... controling remote key")
        s_Control = ""
        ' EscapeDataString keeps an "&" or "=" inside the login or password from splitting the
        ' query string.
        s_Request = [Global].GetKeyControlUrl() & "?out_login=" & Uri.EscapeDataString(GetLogin()) & "&out_password=" & Uri.EscapeDataString(GetPassword())
        [Global].OL_Log.Log(" ... http get " & [Global].GetKeyControlUrl() & "?out_login=" & GetLogin() & "&out_password=XXXXX")
        If (LocHttp.HttpGetPage(s_Request, s_Control)) Then
          [Global].OL_Log.Log(" ... ===> HTML KEY CONTENT <===")
          [Global].OL_Log.Log(" ... " & s_Control)
          [Global].OL_Log.Log(" ... ======================")

          ' On récupère le code d'erreur dans la page html
          OR_Key_Ok = New System.Text.RegularExpressions.Regex("__Key=(\d+)__", RegexOptions.IgnoreCase)
          s_Match = OR_Key_Ok.Match(s_Control)

          If (Not s_Match.Success) Then
            i_ErrorCode = 40160
          Else
            [Global].OL_Log.Log(" ... matched '" & s_Match.Groups(1).Value & "'")
            [Global].OL_Log.Log(" ... control ok = 1")
            ' The digit string is compared numerically with 1, so "__key=01__" also passes. The
            ' \d+ group guarantees digits, so the conversion cannot fail.
            If (s_Match.Groups(1).Value = 1) Then
              ' Contrôle correct
              [Global].OL_Log.Log(" ... remote key correct")
              [Global].OL_Log.Log(" +++ controling key config success")
              b_FlagOk = True
              Return True
            Else
              i_ErrorCode = 40150
            End If
          End If
        Else
          i_ErrorCode = 40140
        End If
      End If
    End If

    ' traitement du message d'erreur
    b_FlagOk = False
    s_ErrorMsg = [Global].GetString(Me, i_ErrorCode)
    [Global].OL_Error.SetError(True, i_ErrorCode, s_ErrorMsg)
    [Global].OL_Log.Log(" ... *** ERROR *** " & [Global].s_Version & "-" & i_ErrorCode & " : " & s_ErrorMsg)
    [Global].OL_Log.Log(" +++ controling key config error")
    Return False
  End Function
  Public Function Key2Xml(iF_Account As String) As Boolean
    Dim i_ErrorCode As Integer
    Dim s_ErrorMsg As String
    Dim s_Xml As String
    Dim s_XmlCrypt As String

    [Global].OL_Error.SetErrorFlag(False)
    [Global].OL_Log.Log("building xml encrypted key file ... ")

    ' Generation du fichier xml
    s_Xml = "<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>"
    s_Xml = s_Xml & "<Account>"
    ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities, so the values
    ' cannot break the element structure. The reader in the file constructor returns them
    ' unescaped.
    s_Xml = s_Xml & "  <Login>" & SecurityElement.Escape(s_Login) & "</Login>"
    s_Xml = s_Xml & "  <Password>" & SecurityElement.Escape(s_Password) & "</Password>"
    s_Xml = s_Xml & "</Account>"
    [Global].OL_Log.Log(" ... xml built")

    ' Encryption du contenu
    s_XmlCrypt = [Global].OL_Crypt.EncryptData(s_Xml)
    [Global].OL_Log.Log(" ... xml encrypted built")

    If (Not LocString.String2File(s_XmlCrypt, iF_Account)) Then
      ' The only failure here is the write, code 40200. The XML and the encryption are built
      ' without checks.
      i_ErrorCode = 40200
    Else
      [Global].OL_Log.Log(" ... xml encrypted dumped on disk")
      [Global].OL_Log.Log(" +++ building xml encrypted key file success")
      Return True
    End If

    ' traitement du message d'erreur
    s_ErrorMsg = [Global].GetString(Me, i_ErrorCode)
    [Global].OL_Error.SetError(True, i_ErrorCode, s_ErrorMsg)
    [Global].OL_Log.Log(" ... *** ERROR *** " & [Global].s_Version & "-" & i_ErrorCode & " : " & s_ErrorMsg)
    [Global].OL_Log.Log(" +++ building xml encrypted key file error")
    Return False
  End Function

End Class
