' Holds the application's process-wide settings, file paths, lookup tables and service objects as
' shared members, and loads them at startup. Init runs the loading steps in a fixed order and
' stops at the first one that fails: language texts, language name, the decrypted XML
' configuration with the server addresses, the TLD table, then the downloaded engine list. Each
' file-backed step reads a file through LocString, decrypts it with OL_Crypt and walks it with an
' XmlTextReader, storing element texts in shared fields or Hashtables. ArchiBuild creates the
' working directories and Control checks them and clamps the match position. Failures turn numeric
' codes into messages through GetString, which looks them up in hs2s_Lang, and MbError shows them
' in a message box.
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' Every member is Shared, and callers read the fields directly. A field therefore holds its
''' declared default until the Init step that sets it has run.
''' </summary>
Public Class [Global]

  '//////////////////////////////////////////////////////////////
  '/// GLOBAL DATA
  '//////////////////////////////////////////////////////////////

  Public Shared i_MaxMatchPosition As Integer
  ''' <summary>
  ''' s_UrlBase is the prefix of every URL helper below. It and the other s_Url fields stay Nothing
  ''' until XmlConfigObjectBuild reads them, and string concatenation treats Nothing as empty.
  ''' </summary>
  Public Shared s_UrlBase As String
  ''' <summary>
  ''' Path segment placed between s_UrlBase and a data file name. For example, the engine list URL
  ''' is s_UrlBase + s_UrlData + "engine.dat".
  ''' </summary>
  Public Shared s_UrlData As String
  Public Shared s_UrlAuditRequest As String
  Public Shared s_UrlAuditEnd As String
  Public Shared s_UrlAuditUpload As String
  Public Shared s_UrlAuditCancel As String
  Public Shared s_UrlIEAuthenticate As String
  Public Shared s_UrlIEFirstInstall As String
  ''' <summary>
  ''' Read from the configuration like the other addresses, but unlike them it is not logged, and no
  ''' helper in this class builds a URL from it.
  ''' </summary>
  Public Shared s_UrlRefererBomb As String
  Public Shared s_UrlKeyControl As String
  Public Shared s_UrlNewVersion As String
  Public Shared s_UrlHelp As String
  Public Shared s_UrlAbout As String

  ''' <summary>
  ''' Set from the Version element's text by implicit conversion to Long. It is also printed in
  ''' EngineListUpdate's error line.
  ''' </summary>
  Public Shared s_Version As Long
  ''' <summary>
  ''' Comes from the downloaded engine list's CurrentVersion element, whereas s_Version comes from
  ''' the local configuration file.
  ''' </summary>
  Public Shared s_CurrentVersion As Long


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL INTERFACE
  '//////////////////////////////////////////////////////////////

  Public Shared OL_IhmMain As IhmMain


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL LOCAL OBJECT
  '//////////////////////////////////////////////////////////////

  Public Shared OL_Key As LocKey


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL FILE SYSTEM CONFIG
  '//////////////////////////////////////////////////////////////

  Public Shared D_Conf As String = "conf"
  ''' <summary>
  ''' Directory names are relative, so every path built from them resolves against the process's
  ''' current directory.
  ''' </summary>
  Public Shared D_Data As String = "data"
  Public Shared D_Lang As String = "lang"
  Public Shared D_Log As String = "log"
  Public Shared D_Tmp As String = "tmp"

  ''' <summary>
  ''' Joined with a directory by the Get...File helpers; key.dat, seo.dat and tld.dat all sit under
  ''' D_Conf.
  ''' </summary>
  Public Shared F_Account As String = "key.dat"
  Public Shared F_Config As String = "seo.dat"
  Public Shared F_Tld As String = "tld.dat"


  '// Lang

  Public Shared F_Lang As String = "lang.conf"


  '// engine

  Public Shared F_EngineList As String = "engine.dat"
  ''' <summary>
  ''' Set to True by XmlEngineFileHashBuild when the engine list could not be parsed to the end.
  ''' This class never sets it back to False.
  ''' </summary>
  Public Shared b_EngineListBug As Boolean = False

  ''' <summary>
  ''' Used both in OL_Log's constructor and in GetLogFile, so both name the same file,
  ''' "log/messages.log".
  ''' </summary>
  Public Shared F_Log As String = "messages.log"
  Public Shared F_Audit As String = "AuditTodo.xml"
  Public Shared F_History As String = "History.xml"
  ''' <summary>
  ''' Unlike the other XML files, this one is placed under D_Tmp by GetAuditRequestFile.
  ''' </summary>
  Public Shared F_AuditRequest As String = "AuditRequest.xml"


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL BOMB
  '//////////////////////////////////////////////////////////////

  Public Shared i_Bomb As Integer = 0


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL TLD HASH
  '//////////////////////////////////////////////////////////////

  Public Shared hs2O_Tld As New Hashtable


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL COUNTRY2TLD HASH
  '//////////////////////////////////////////////////////////////

  Public Shared hs2s_Country2Tld As New Hashtable


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL LANG 
  '//////////////////////////////////////////////////////////////

  Public Shared s_Lang As String = "english"
  ''' <summary>
  ''' Maps "&lt;prefix&gt;.&lt;key&gt;" strings to display texts. LangHashBuild fills it and
  ''' GetString reads it, and every error path in this class takes its message from here.
  ''' </summary>
  Public Shared hs2s_Lang As New Hashtable


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL ENGINE HASH
  '//////////////////////////////////////////////////////////////

  Public Shared hs2O_Engine As New Hashtable


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL LOG
  '//////////////////////////////////////////////////////////////

  Public Shared OL_Log As New LocLog( D_Log + "/" + F_Log )


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL ERROR
  '//////////////////////////////////////////////////////////////

  Public Shared OL_Error As New LocError


  '//////////////////////////////////////////////////////////////
  '/// GLOBAL CLASS
  '//////////////////////////////////////////////////////////////

  Public Shared OL_ClassMain As New LocMain

  ''' <summary>
  ''' Shared field initializers run in declaration order, so OL_Log, OL_Audit and OL_History must
  ''' stay below the D_ and F_ fields their paths are built from.
  ''' </summary>
  Public Shared OL_Audit As New LocAudit( D_Conf + "/" + F_Audit )
  
  Public Shared OL_History As New LocHistory( D_Conf + "/" + F_History )

  ''' <summary>
  ''' Decrypts the contents of seo.dat, tld.dat, the language .dat file and engine.dat before each
  ''' is parsed.
  ''' </summary>
  Public Shared OL_Crypt As New LocCrypt

  ''' <summary>
  ''' Passed as the object argument to GetString and MbError throughout this class. Its ToString
  ''' result becomes the prefix of every language key looked up.
  ''' </summary>
  Public Shared OL_None As New LocNone

  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FILE SYSTEM CONF */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetConfigFile() As String

    ' Gives "conf/seo.dat" with the default names.
    Return ( D_Conf + "/" + F_Config )

  End Function 'GetConfigFile


  Public Shared Function GetAccountFile() As String

    ' Gives "conf/key.dat".
    Return ( D_Conf + "/" + F_Account )

  End Function 'GetAccount File


  Public Shared Function GetAuditFile() As String

    Return ( D_Conf + "/" + F_Audit )

  End Function 'GetAuditFile


  Public Shared Function GetHistoryFile() As String

    Return ( D_Conf + "/" + F_History )

  End Function 'GetHistoryFile


  Public Shared Function GetTldFile() As String

    ' Gives "conf/tld.dat", the file XmlTldHashBuild decrypts and parses.
    Return ( D_Conf + "/" + F_Tld )

  End Function 'GetTldFile


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FILE SYSTEM LANG */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetLangFile() As String

    ' Gives "lang/lang.conf". Its content names the language file that LangHashBuild opens.
    Return ( D_Lang + "/" + F_Lang )

  End Function 'GetLangFile


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FILE SYSTEM LOG */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetLogFile() As String

    Return ( D_Log + "/" + F_Log )

  End Function 'GetLogFile


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FILE SYSTEM TMP */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAuditRequestFile() As String

    ' Gives "tmp/AuditRequest.xml".
    Return ( D_Tmp + "/" + F_AuditRequest )

  End Function 'GetAuditRequestFile


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FILE SYSTEM DATA */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetEngineListFile() As String

    Return ( D_Data + "/" + F_EngineList )

  End Function 'GetEngineListFile


  ''' <summary>
  ''' The engine name is used exactly as given. For example, "fr.google" gives "data/fr.google.dat".
  ''' </summary>
  Public Shared Function GetEngineFile(ByVal is_EngineName As String) As String

    Return ( D_Data + "/" + is_EngineName + ".dat" )

  End Function 'GetEngineFile


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* EngineListUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetEngineListUrl() As String

    ' The three parts are joined with no separator added, so s_UrlBase and s_UrlData must carry
    ' their own slashes.
    Return ( s_UrlBase + s_UrlData + F_EngineList )

  End Function 'GetEngineListUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetEngineUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetEngineUrl(ByVal is_EngineName As String) As String

    ' The name is lowercased in the address but not in GetEngineFile. For the same name
    ' "FR.Google", the download is "fr.google.dat" while the stored file is "data/FR.Google.dat".
    Return ( s_UrlBase + s_UrlData + is_EngineName.ToLower + ".dat" )

  End Function 'GetEngineUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetAuditRequestUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAuditRequestUrl() As String

    ' This helper and the ones below join s_UrlBase directly with a path from the configuration.
    ' No slash is added, and the result is empty-prefixed if the configuration has not been read.
    Return ( s_UrlBase + s_UrlAuditRequest )

  End Function 'GetAuditRequestUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetAuditEndUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAuditEndUrl() As String

    Return ( s_UrlBase + s_UrlAuditEnd )

  End Function 'GetAuditEndUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetAuditUploadUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAuditUploadUrl() As String

    Return ( s_UrlBase + s_UrlAuditUpload )

  End Function 'GetAuditUploadUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetAuditCancelUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAuditCancelUrl() As String

    Return ( s_UrlBase + s_UrlAuditCancel )

  End Function 'GetAuditCancelUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetIEAuthenticateUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetIEAuthenticateUrl() As String

    Return ( s_UrlBase + s_UrlIEAuthenticate )

  End Function 'GetIEAuthenticateUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetIESubscriptionUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetIESubscriptionUrl() As String

    Return ( s_UrlBase + s_UrlIEFirstInstall )

  End Function 'GetIESubscriptionUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetKeyControlUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetKeyControlUrl() As String

    Return ( s_UrlBase + s_UrlKeyControl )

  End Function 'GetKeyControlUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetIENewVersionUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetIENewVersionUrl() As String

    Return ( s_UrlBase + s_UrlNewVersion )

  End Function 'GetIENewVersionUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetHelpUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetHelpUrl() As String

    Return ( s_UrlBase + s_UrlHelp )

  End Function 'GetHelpUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GetAboutUrl */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetAboutUrl() As String

    Return ( s_UrlBase + s_UrlAbout )

  End Function 'GetAboutUrl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GLOBAL INIT */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function Init() As Boolean

    ' Runs each step once in a fixed order; the result is True only when all of them succeed.
    OL_Log.Log( "initializing global config ... " )

    ' Clears the flag first, so a flag left by an earlier failed call does not survive a
    ' successful run.
    OL_Error.SetErrorFlag( False )
    
    ' The Do...Loop serves as a block that Exit Do can leave. Success returns from inside the
    ' loop, and every Exit Do falls through to the error lines after Loop.
    Do

      ' LangHashBuild runs first so that the texts GetString and MbError look up are in place for
      ' every later step.
      If LangHashBuild = False Then Exit Do

      ' CleanFS only writes two log lines and returns True.
      If CleanFS = False Then Exit Do 
      ' LangInit reads the same lang.conf that LangHashBuild has just read, and stores its content
      ' in s_Lang.
      If LangInit = False Then Exit Do
      ' The configuration must be read before EngineListControl, because the engine list URL is
      ' built from s_UrlBase and s_UrlData.
      If XmlConfigObjectBuild = False Then Exit Do
      ' The TLD table must exist before the engine list is read, since only engines whose TLD is
      ' in hs2O_Tld are kept.
      If XmlTldHashBuild = False Then Exit Do
      If EngineListControl = False Then Exit Do
  
      OL_Log.Log( " +++ initializing global config success" )
      Return( True )

    Loop 

    ' Reached only through an Exit Do. The step that failed has already logged, and usually shown,
    ' its own error.
    OL_Error.SetErrorFlag( True )
    OL_Log.Log( " +++ initializing global config error" )
    Return( False )

  End Function 'Init

  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* FS INIT */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function CleanFS() As Boolean

    OL_Log.Log( "cleaning FS ... " )

    OL_Log.Log( " +++ cleaning FS success" )
    Return( True )

  End Function 'CleanFS


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* LANG INIT */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function LangInit() As Boolean

    Dim is_LangFile As String

    OL_Log.Log( "initializing Language ... " )

    '// get lang from file

    is_LangFile = ""
    ' File2String returns False when the file cannot be read. The code 130100 then selects the
    ' message MbError shows, with the file path substituted.
    If LocString.File2String( GetLangFile(), is_LangFile ) = False Then
      OL_Error.SetErrorCode( 130100 )
      MbError( OL_None, "LangInit", GetLangFile(), OL_Error, OL_Log )
    Else
      OL_Log.Log( " ... get language file content" )

      ' The whole content, without trimming, becomes s_Lang.
      s_Lang = is_LangFile
      OL_Log.Log( " ... Language = '" + s_Lang + "'" )

      OL_Log.Log( " +++ initializing Language success" )
      Return( True )
    End If


    OL_Log.Log( " +++ initializing Language error" )
    Return( False )

  End Function 'LangInit


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* CONFIG BUILD */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function XmlConfigObjectBuild() As Boolean

    Dim xml As XmlTextReader

    Dim is_ConfigFile As String
    Dim is_Config As String

    OL_Log.Log( "initializing config object ... " )

    is_ConfigFile = ""
    is_Config = ""
    ' The file holds encrypted text; it is decrypted before any XML parsing.
    If LocString.File2String( GetConfigFile(), is_ConfigFile ) = False Then
      OL_Error.SetErrorCode( 130200 )
      MbError( OL_None, "XmlConfigObjectBuild", GetConfigFile(), OL_Error, OL_Log )
    Else
      OL_Log.Log( " ... get config file content" )

      is_Config = OL_Crypt.DecryptData( is_ConfigFile )
      OL_Log.Log( " ... decrypt config file content" )

      xml = Nothing
      Try

        ' With XmlNodeType.Element the string is parsed as an XML fragment, so several top-level
        ' elements are accepted without a single root.
        xml = New XmlTextReader( is_Config, XmlNodeType.Element, Nothing )
        ' For a matching element, xml.Read moves to the next node, normally its text, whose Value
        ' is then stored. An element with no text moves to its end tag instead, whose Value is
        ' empty. Unknown element names are skipped, and a repeated name overwrites the earlier
        ' value.
        While xml.Read

          If xml.NodeType = XmlNodeType.Element Then
            Select Case xml.Name
              Case "Version"
                xml.Read 
                ' Implicit conversion from text to Long: "3" gives 3. Empty or non-numeric text
                ' throws, which the Catch turns into error 130210, and fields assigned before that
                ' point keep their values.
                s_Version = xml.Value
                OL_Log.Log( " ... Version = " & s_Version )
              Case "MaxMatchPosition"
                xml.Read 
                ' Same conversion, into Integer. The 10 to 1000 range is applied later by Control,
                ' not here.
                i_MaxMatchPosition = xml.Value 
                OL_Log.Log( " ... MaxMatchPosition = " & i_MaxMatchPosition )
              Case "EngineListUrlBase"
                xml.Read 
                s_UrlBase = xml.Value
                OL_Log.Log( " ... EngineListUrlBase = " + s_UrlBase )
              Case "UrlData"
                xml.Read
                s_UrlData = xml.Value
                OL_Log.Log( " ... UrlData = " + s_UrlData )
              Case "UrlAuditRequest"
                xml.Read
                s_UrlAuditRequest = xml.Value
                OL_Log.Log( " ... UrlAuditRequest = " + s_UrlAuditRequest )
              Case "UrlAuditEnd"
                xml.Read
                s_UrlAuditEnd = xml.Value
                OL_Log.Log( " ... UrlAuditEnd = " + s_UrlAuditEnd )
              Case "UrlAuditUpload"
                xml.Read
                s_UrlAuditUpload = xml.Value
                OL_Log.Log( " ... UrlAuditUpload = " + s_UrlAuditUpload )
              Case "UrlAuditCancel"
                xml.Read
                s_UrlAuditCancel = xml.Value
                OL_Log.Log( " ... UrlAuditCancel = " + s_UrlAuditCancel ) 
              Case "UrlIEAuthenticate"
                xml.Read
                s_UrlIEAuthenticate = xml.Value
                OL_Log.Log( " ... UrlIEAuthenticate = " + s_UrlIEAuthenticate )
              Case "UrlIEFirstInstall"
                xml.Read
                s_UrlIEFirstInstall = xml.Value
                OL_Log.Log( " ... UrlIEFirstInstall = " + s_UrlIEFirstInstall )
              Case "UrlRefererBomb"
                xml.Read
                s_UrlRefererBomb = xml.Value
              Case "UrlKeyControl"
                xml.Read
                s_UrlKeyControl = xml.Value
                OL_Log.Log( " ... UrlKeyControl = " + s_UrlKeyControl )
              Case "UrlNewVersion"
                xml.Read
                s_UrlNewVersion = xml.Value
                OL_Log.Log( " ... UrlNewVersion = " + s_UrlNewVersion )
              Case "UrlHelp"
                xml.Read
                s_UrlHelp = xml.Value
                OL_Log.Log( " ... UrlHelp = " + s_UrlHelp )
              Case "UrlAbout"
                xml.Read
                s_UrlAbout = xml.Value
                OL_Log.Log( " ... UrlAbout = " + s_UrlAbout )
            End Select
          End If

        End While


      Catch ex As System.Exception
        ' Any exception while reading or converting ends the parse. The code is set before
        ' MbError, which reads it back from OL_Error.
        OL_Error.SetErrorCode( 130210 )
        MbError( OL_None, "XmlConfigObjectBuild", GetConfigFile(), OL_Error, OL_Log )
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        ' Leaving the Try with GoTo runs Finally first, so the reader is closed before the error
        ' return.
        GoTo Label_Error
      Finally

        If Not xml Is Nothing Then
          xml.Close()
        End If

      End Try

      OL_Log.Log( " +++ initializing config object success" )
      Return( True )
    End If

  ' Reached both from the Catch and when the file cannot be read, since that If branch falls
  ' through past End If.
  Label_Error:

    OL_Log.Log( " +++ initializing config object error" )
    Return( False )

  End Function 'XmlConfigObjectBuild


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* TLDHash Build */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function XmlTldHashBuild() As Boolean

    Dim xml As XmlTextReader

    Dim is_TldFile As String
    Dim is_Tld As String
    Dim i_ImageIndex As Integer
    Dim is_Ident As String
    Dim is_Name As String
    
    OL_Log.Log( "initializing tld hash ... " )

    is_TldFile = ""
    is_Tld = ""
    If LocString.File2String( GetTldFile(), is_TldFile ) = False Then
      OL_Error.SetErrorCode( 130300 )
      MbError( OL_None, "XmlTldHashBuild", GetTldFile(), OL_Error, OL_Log )
    Else
      OL_Log.Log( " ... get tld file content" )

      is_Tld = OL_Crypt.DecryptData( is_TldFile )
      OL_Log.Log( " ... decrypt tld file content" )

      xml = Nothing
      ' Name and Ident carry over between records, so a record lacking one of them reuses the
      ' previous record's value.
      is_Name = ""
      is_Ident = ""
      Try

        ' Parsed as a fragment, like the configuration.
        xml = New XmlTextReader( is_Tld, XmlNodeType.Element, Nothing )
        While xml.Read

          If xml.NodeType = XmlNodeType.Element Then
            Select Case xml.Name
              Case "Name"
                xml.Read 
                is_Name = xml.Value
              Case "Ident"
                xml.Read
                is_Ident = xml.Value
              ' A TLD entry is created only when ImageIndex is reached, from the last Name and
              ' Ident seen, so both must come before ImageIndex within each record.
              Case "ImageIndex"
                xml.Read
                ' Non-numeric text throws on conversion and jumps to the Catch with code 130310.
                ' Entries added before that point stay in hs2O_Tld.
                i_ImageIndex = xml.Value

                ' The table is not cleared here, so a repeated Name, in this file or from an
                ' earlier call, keeps its first entry. Engine lookups prepend ".", so Names are
                ' matched in the form ".fr".
                If hs2O_Tld.ContainsKey( is_Name ) = False Then
                  hs2O_Tld.Add( is_Name, New LocTldItem( is_Name, is_Ident, i_ImageIndex ) )
                End If
            End Select
          End If

        End While


      Catch ex As System.Exception
        OL_Error.SetErrorCode( 130310 )
        MbError( OL_None, "XmlTldHashBuild", GetTldFile(), OL_Error, OL_Log )
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        GoTo Label_Error
      Finally

        If Not xml Is Nothing Then
          xml.Close()
        End If

      End Try

      OL_Log.Log( " +++ initializing tld hash success" )
      Return( True )
    End If

  Label_Error:

    OL_Log.Log( " +++ initializing tld hash error" )
    Return( False )

  End Function 'XmlTldHashBuild


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* LangHash Build */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function LangHashBuild() As Boolean

    Dim xml As XmlTextReader

    Dim is_LangFile As String
    Dim is_Lang As String
    Dim is_LangSource As String
    Dim is_LangDecrypt As String
    Dim is_Key As String
    
    OL_Log.Log( "initializing lang hash ... " )

    '// get lang from file

    is_LangFile = ""
    ' This first read only obtains the language name; the texts come from the second file.
    If LocString.File2String( GetLangFile(), is_LangFile ) = False Then
      OL_Error.SetErrorCode( 140200 )
      MbError( OL_None, "LangHashBuild", GetLangFile(), OL_Error, OL_Log )
    Else
      ' The whole content of lang.conf becomes part of the file name, untrimmed. "english" gives
      ' "lang/english.dat", while a trailing line break would end up inside the name.
      is_Lang = D_Lang + "/" + is_LangFile + ".dat"

      '// get lang data from file

      is_LangSource = ""
      is_LangDecrypt = ""
      ' Reads, for example, "lang/english.dat". If either read fails, hs2s_Lang is left untouched
      ' with whatever it held before.
      If LocString.File2String( is_Lang, is_LangSource ) = False Then
        OL_Error.SetErrorCode( 140210 )
        MbError( OL_None, "LangHashBuild", is_Lang, OL_Error, OL_Log )
      Else
        OL_Log.Log( " ... get language file content" )

        is_LangDecrypt = OL_Crypt.DecryptData( is_LangSource )
        OL_Log.Log( " ... decrypt language file content" )

        '// build lang hash
        hs2s_Lang.Clear()

        xml = Nothing
        Try

          ' The hash was cleared just before parsing, so a parse failure leaves only the pairs
          ' read before it.
          is_Key = ""
          xml = New XmlTextReader( is_LangDecrypt, XmlNodeType.Element, Nothing )
          While xml.Read

            If xml.NodeType = XmlNodeType.Element Then

              ' A Key element sets is_Key, and the next Value element adds a pair under it. A
              ' Value before any Key is stored under "". A duplicate key, including a second Value
              ' after the same Key, throws from Hashtable.Add and ends the parse with 140220.
              If xml.Name = "Key" Then
                 xml.Read
                 is_Key = xml.Value
              End If

              If xml.Name = "Value" Then
                 xml.Read 
                 hs2s_Lang.Add( is_Key, xml.Value )
              End If
              
            End If

          End While


        Catch ex As System.Exception
          OL_Error.SetErrorCode( 140220 )
          ' No parameter is passed, so MbError does no ___PARAM___ substitution. Its texts come
          ' from the partly built hash.
          MbError( OL_None, "LangHashBuild", Nothing, OL_Error, OL_Log )
          OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
          GoTo Label_Error
        Finally

          If Not xml Is Nothing Then
            xml.Close()
          End If

        End Try

        OL_Log.Log( " +++ initializing lang hash success" )
        Return( True )
      End If
    End If

  Label_Error:

    OL_Log.Log( " +++ initializing lang hash error" )
    Return( False )

  End Function 'LangHashBuild


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* File System Check Archi */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function ArchiBuild() As Boolean
  
    Dim i_ErrorCode As Integer
    Dim is_ErrorMsg As String
    ' One exception variable is declared and reused as the Catch variable in every block below.
    Dim ex As Exception

    OL_Log.Log( "building file system archi ... " )

    ' Cleared at the start, so OL_Error only shows a failure from this call.
    OL_Error.SetErrorFlag( False )

    '// conf

    If Not IO.Directory.Exists(D_Conf) Then 

      Try
        IO.Directory.CreateDirectory(D_Conf)
      Catch ex
        i_ErrorCode = 140300
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        ' Each failure records its own code and jumps to the shared error block. Directories
        ' created before the failure remain in place.
        GoTo Label_Error
      End Try 

      OL_Log.Log( " ... create " + D_Conf + " config directory" )

    End If 

    '// Data

    If Not IO.Directory.Exists(D_Data) Then 

      Try
        IO.Directory.CreateDirectory(D_Data)
      Catch ex
        i_ErrorCode = 140310
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        GoTo Label_Error
      End Try 

      OL_Log.Log( " ... create " + D_Data + " data directory" )

    End If 

    '// Log
    
    If Not IO.Directory.Exists(D_Log) Then

      Try
        IO.Directory.CreateDirectory(D_Log)
      Catch ex
        i_ErrorCode = 140320
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        GoTo Label_Error
      End Try 

      IO.Directory.CreateDirectory(D_Log)
      OL_Log.Log( " ... create " + D_Log + " log directory" )

    End If

    If Not IO.File.Exists(GetLogFile()) Then
      Try
        ' File.Create returns an open stream. Closing it at once leaves an empty file that is not
        ' held open.
        IO.File.Create(GetLogFile()).Close()
      Catch ex
        i_ErrorCode = 140330
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        GoTo Label_Error
      End Try
      OL_Log.Log( " ... create " + GetLogFile() + " log file" )
    End If

    '// Tmp
    
    If Not IO.Directory.Exists(D_Tmp) Then

      Try
        IO.Directory.CreateDirectory(D_Tmp)
      Catch ex
        i_ErrorCode = 140340
        OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
        GoTo Label_Error
      End Try 

      OL_Log.Log( " ... create " + D_Tmp + " tmp directory" )

    End If

    OL_Log.Log( " +++ building file system archi success" )
    Return( True )

    '/////////////////////////////////////////////////////////////////////////////////////////
    '/* ERROR */ 
    '/////////////////////////////////////////////////////////////////////////////////////////

    Label_Error:

      ' The integer code is converted to text, so the key looked up is "<prefix>.140300" and so
      ' on. The text exists only once LangHashBuild has filled hs2s_Lang.
      is_ErrorMsg = GetString(OL_None, i_ErrorCode) 

      ' Records flag, code and message in OL_Error so the caller can inspect the failure.
      OL_Error.SetError( True, i_ErrorCode, is_ErrorMsg )
      OL_Log.Log( " ... *** ERROR *** " + is_ErrorMsg )
      OL_Log.Log( " +++ building file system archi error" )
      Return( False )

  End Function 'ArchiBuild


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* GLOBAL CONTROL */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function Control() As Boolean

    Dim i_ErrorCode As Integer
    Dim is_ErrorMsg As String

    OL_Error.SetErrorFlag( False )
    OL_Log.Log( "controling global config ... " )

    '// check config dir

    If Not IO.Directory.Exists( D_Conf ) Then
      ' The checks stop at the first missing item, so only that item's code is reported. Nothing
      ' is created here, unlike ArchiBuild.
      i_ErrorCode = 140400
      GoTo Label_Error
    End If
    OL_Log.Log( " ... '" + D_Conf + "' config dir exist" )

    '// check data dir

    If Not IO.Directory.Exists( D_Data ) Then
      i_ErrorCode = 140410
      GoTo Label_Error
    End If
    OL_Log.Log( " ... '" + D_Data + "' data dir exist" )

    '// check log dir

    If Not IO.Directory.Exists( D_Log ) Then
      i_ErrorCode = 140420
      GoTo Label_Error
    End If
    OL_Log.Log( " ... '" + D_Log + "' log dir exist" )

    '// check tmp dir

    If Not IO.Directory.Exists( D_Tmp ) Then
      i_ErrorCode = 140430
      GoTo Label_Error
    End If
    OL_Log.Log( " ... '" + D_Tmp + "' tmp dir exist" )

    '// check log file

    If Not IO.File.Exists( GetLogFile() ) Then 
      i_ErrorCode = 140440
      GoTo Label_Error
    End If
    OL_Log.Log( " ... '" + GetLogFile() + "' log file exist" )

    ' Clamps the configured value into 10 to 1000. For example, 0 (never set) becomes 10, 2000
    ' becomes 1000 and 50 stays 50. A value read after Control has run is not clamped.
    If i_MaxMatchPosition < 10 Then
      i_MaxMatchPosition = 10
    End If

    If i_MaxMatchPosition > 1000 Then
      i_MaxMatchPosition = 1000
    End If

    OL_Log.Log( " +++ controling global config success" )
    Return( True )


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* ERROR */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Label_Error:

    is_ErrorMsg = GetString(OL_None, i_ErrorCode) 

    OL_Error.SetError( True, i_ErrorCode, is_ErrorMsg )
    OL_Log.Log( " ... *** ERROR *** " + is_ErrorMsg )
    OL_Log.Log( " +++ controling global config error" )
    Return( False )

  End Function 'Control


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* EngineList Control */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function EngineListControl() As Boolean

    Dim i_ErrorCode As Integer
    Dim is_Error As String 

    OL_Error.SetErrorFlag( False )
    OL_Log.Log( "controling engine list ... " )

    ' The list is downloaded and written to disk before being read back. If the download fails,
    ' the step stops here without reading any older local copy.
    If EngineListUpdate = False Then GoTo Label_Error
    OL_Log.Log( " ... update engine list" )

    Dim is_EncryptedEngineList As String
    is_EncryptedEngineList = ""

    ' Reads back the file EngineListUpdate has just written, still encrypted.
    If LocString.File2String( GetEngineListFile(), is_EncryptedEngineList ) = False Then
      i_ErrorCode = 140500
      GoTo Label_Error
    End If

    Dim is_DecryptedEngineList As String
    is_DecryptedEngineList = OL_Crypt.DecryptData( is_EncryptedEngineList )

    ' XmlEngineFileHashBuild returns True in every case it completes; a parse problem shows up as
    ' b_EngineListBug instead.
    If XmlEngineFileHashBuild( is_DecryptedEngineList ) = False Then GoTo Label_Error

    OL_Log.Log( " +++ controling engine list success" )
    Return( True )

    '/////////////////////////////////////////////////////////////////////////////////////////
    '/* error */ 
    '/////////////////////////////////////////////////////////////////////////////////////////

    Label_Error:

      ' A failed download has set its own error; that one is kept.
      If i_ErrorCode = 0 Then i_ErrorCode = OL_Error.GetErrorCode()
      ' The code is turned into a message through hs2s_Lang, and the message is stored in
      ' OL_Error.
      is_Error = GetString(OL_None, i_ErrorCode) 

      OL_Error.SetError( True, i_ErrorCode, is_Error )

      OL_Log.Log( " ... *** ERROR *** " + is_Error )
      OL_Log.Log( " +++ controling engine list error" )
      Return( False )

  End Function 'EngineListControl


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* EngineFile Build */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function XmlEngineFileHashBuild(ByRef is_DecryptedEngineList As String) As Boolean

    Dim xml As XmlTextReader

    Dim is_EngineName As String
    Dim is_Tld As String
    Dim OL_EngineItem As LocEngineItem
    Dim i_ErrorCode As Integer

    OL_Log.Log( "initializing engine file hash ... " )

    ' Clearing the flag here does not affect the return value, which is True whenever the method
    ' completes.
    OL_Error.SetErrorFlag( False )

    ' Cleared first, so afterwards the table holds only entries from this list, even when parsing
    ' stops part way.
    hs2O_Engine.Clear()
    OL_Log.Log( " ... clear old engine list" )

    xml = Nothing
    Try

      xml = New XmlTextReader( is_DecryptedEngineList, XmlNodeType.Element, Nothing )
      ' The name and TLD carry over between records, so a record without a Name reuses the
      ' previous one.
      is_EngineName = ""
      is_Tld = ""

      While xml.Read

        If xml.NodeType = XmlNodeType.Element Then
          Select Case xml.Name
            Case "CurrentVersion"
              xml.Read 
              ' Converted to Long like Version in the configuration; non-numeric text throws and
              ' ends the parse.
              s_CurrentVersion = xml.Value
            Case "Bomb"
              xml.Read
              ' Reset to 0 first, so only an all-digit value replaces it: "12" gives 12, while
              ' "-1", "1.5" or "" give 0. A digit string too large for Integer throws on
              ' assignment and ends the parse.
              i_Bomb = 0

              If Regex.Match( xml.Value, "^(\d+)$" ).Success Then
                i_Bomb = xml.Value
              End If
            Case "Name"
              xml.Read
              ' "fr.google.dat" gives the engine "fr.google" and the TLD "fr", which is looked up
              ' as ".fr". A value the patterns do not match, such as "google", is left unchanged
              ' by both, so it is looked up as ".google".
              is_EngineName = Regex.Replace( xml.Value, "^([^.]+\..+?)\.dat$", "$1" )
              is_Tld =  Regex.Replace( xml.Value, "^([^.]+)\..+?\.dat$", "$1" )
            Case "Date"
              xml.Read

              ' An entry is created when Date is reached, from the last Name seen, so each Name
              ' must precede its Date. A repeated engine name keeps the first entry. An engine
              ' whose TLD has no entry in hs2O_Tld has no country and is left out; the rest of the
              ' list is still read.
              If hs2O_Engine.ContainsKey( is_EngineName ) = False And hs2O_Tld.ContainsKey( "." + is_Tld ) Then
                OL_EngineItem = New LocEngineItem( is_EngineName, is_Tld, xml.Value )
                hs2O_Engine.Add( is_EngineName, OL_EngineItem )

                ' The Hashtable returns Object, so GetIdent is called through late binding on the
                ' stored LocTldItem.
                OL_Log.Log( " ... add engine = " + is_EngineName + " from " & hs2O_Tld( "." + is_Tld ).GetIdent() & ", last update " & xml.Value )
              End If
          End Select
        End If

      End While


    Catch ex As System.Exception
      ' A parse failure does not fail the step. Entries read so far stay in hs2O_Engine,
      ' b_EngineListBug is set, and the function still returns True.
      i_ErrorCode = 130500
      OL_Log.Log( " ... *** WARNING *** Exception : " + ex.ToString() )
      ' Lets later code see that the engine table may be incomplete, even though this method
      ' reports success.
      b_EngineListBug = True
    Finally

      If Not xml Is Nothing Then
        xml.Close()
      End If

    End Try

    OL_Log.Log( " +++ initializing engine file hash success" )
    Return( True )

  End Function 'XmlEngineFileHashBuild


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* Update EngineList */
  '/////////////////////////////////////////////////////////////////////////////////////////

  Private Shared Function EngineListUpdate() As Boolean

    Dim i_ErrorCode As Integer
    Dim is_Error As String
    Dim is_Source As String

    OL_Log.Log( "updating engine list  ... " )

    OL_Error.SetErrorFlag( False )

    is_Source = ""
    ' GetEngineListUrl is called without parentheses; the page body is returned through is_Source.
    If LocHttp.HttpGetPage( GetEngineListUrl, is_Source ) = False Then
      i_ErrorCode = 130600
      GoTo Label_Error 
    End If
    OL_Log.Log( " ... http get updated and encrypted engine file list '" + GetEngineListUrl() + "'" )

    ' The content is written exactly as received, still encrypted, and overwrites the previous
    ' data/engine.dat.
    If LocString.String2File( is_Source, GetEngineListFile() ) = False Then
      i_ErrorCode = 130610
      GoTo Label_Error
    End If
    OL_Log.Log( " ... dump on hard disk updated and encrypted engine file list '" + GetEngineListFile() + "'" )

    OL_Log.Log( " +++ updating engine list success" )
    Return( True )

    '/////////////////////////////////////////////////////////////////////////////////////////
    '/* Error */
    '/////////////////////////////////////////////////////////////////////////////////////////

    Label_Error:

      is_Error = GetString(OL_None, i_ErrorCode) 

      OL_Error.SetError( True, i_ErrorCode, is_Error )

      ' The log line prefixes the message with s_Version and the code, for example "3-130600 :
      ' ...".
      OL_Log.Log( " ... *** ERROR *** " + CStr(s_Version) + "-" + CStr(i_ErrorCode) + " : " + is_Error )
      OL_Log.Log( " +++ updating engine list error" )
      Return( False )

  End Function 'EngineListUpdate


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/// GET GLOBAL ///
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Function GetString( ByVal iO_Object As Object, ByVal is_Key As String) As String
  
    ' Removes everything from the first comma followed by whitespace. For example, "A.B, C"
    ' becomes "A.B", and a plain type name without a comma stays as it is. iO_Object must not be
    ' Nothing, or ToString throws.
    Dim is_KeyParse As String = Regex.Replace( iO_Object.ToString(), ",\s+.*$" ,"" ) 

    is_KeyParse = is_KeyParse + "." + is_Key

    ' A missing key makes the Hashtable return Nothing, so an unknown key gives no text rather
    ' than an exception.
    Return( CStr(hs2s_Lang( is_KeyParse )) )

  End Function 'GetString


  '/////////////////////////////////////////////////////////////////////////////////////////
  '/* MB ERROR */ 
  '/////////////////////////////////////////////////////////////////////////////////////////

  Public Shared Sub MbError( ByVal iO_Object As Object, _
                             ByVal is_Function As String, _
                             ByVal is_Param As String, _
                             ByRef iOL_Error As LocError, _
                             ByRef iOL_Log As LocLog )

    Dim i_ErrorCode As Integer
    Dim is_ErrorTitle As String
    Dim is_ErrorMessage As String

    ' The code is read from iOL_Error, so each caller sets it with SetErrorCode before calling, as
    ' every caller in this class does.
    i_ErrorCode = iOL_Error.GetErrorCode()

    ' The title key is "<prefix>.MbError.<function>.Title", followed by a space and the code. For
    ' example, a LangInit failure looks up "...MbError.LangInit.Title" and shows it with 130100
    ' appended.
    is_ErrorTitle = GetString( iO_Object, "MbError." + is_Function + ".Title" ) + " " & i_ErrorCode
    is_ErrorMessage = GetString( iO_Object, i_ErrorCode ) 

    If is_ErrorMessage <> "" Then
      ' In a String comparison, Nothing counts as "", so an empty parameter also skips the
      ' substitution.
      If is_Param <> Nothing Then
        ' Every ___PARAM___ in the message is replaced, for example by "conf/seo.dat" for a
        ' configuration read failure.
        is_ErrorMessage = Regex.Replace( is_ErrorMessage, "___PARAM___", is_Param )
      End If
    End If

    iOL_Log.Log( " ... MessageBox <" + is_ErrorTitle + "> : " + is_ErrorMessage )

    ' The message box is modal, so a failing Init step waits for the user to press OK before it
    ' returns False.
    MessageBox.Show( is_ErrorMessage, is_ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error )
    
  End Sub 'MbError


End Class 'Global
