' Holds one audit configuration: a search query, a default URL with its domain, a maximum match
' position and a table of engine names flagged as selected. An instance comes from one of three
' constructors. The blank one lists every known engine as unselected, the value one normalizes
' what it is given, and the XML one fills the fields from a file. Control then validates the
' stored values, records the outcome in the flag IsOk returns, and reports the first failure
' through [Global].OL_Error. Audit2Xml writes the same tag names the XML constructor reads, so a
' saved audit can be loaded back.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml

Public Class LocAudit
    ''' <summary>
    ''' No constructor sets this, so it stays 0 until SetAuditId is called.
    ''' </summary>
    Private i_AuditId As Integer
    Private s_Query As String = ""
    Private s_DefaultUrl As String = ""
    Private s_Domain As String
    ''' <summary>
    ''' Starts at the program-wide default from [Global], which every constructor falls back to when
    ''' it has no usable value.
    ''' </summary>
    Private i_MaxMatchPosition As Integer = [Global].i_MaxMatchPosition

    ''' <summary>
    ''' Maps an engine name to a Boolean, True meaning selected; Control and Audit2Xml act only on
    ''' entries whose value is True.
    ''' </summary>
    Private hs2b_Engine As New HashTable()

    ''' <summary>
    ''' Holds the text before the first dot of one engine name, e.g. "a.fr" gives "a"; it stays
    ''' Nothing when no engine was added, as in the blank constructor.
    ''' </summary>
    Private s_EngineTld As String
    ''' <summary>
    ''' Starts True and only Control changes it, so an audit that was never controlled reports OK.
    ''' </summary>
    Private b_FlagOk As Boolean = True

    ''' <summary>
    ''' Lists every engine in [Global].hs2O_Engine as unselected, so the engine table holds a key
    ''' for each one.
    ''' </summary>
    Sub New()
        [Global].OL_Log.Log( "initializing null audit ... " )

        s_Query = ""
        s_DefaultUrl = ""
        i_MaxMatchPosition = [Global].i_MaxMatchPosition

        Dim DE_Entry As DictionaryEntry = New DictionaryEntry()

        For Each DE_Entry In [Global].hs2O_Engine
            If Not hs2b_Engine.ContainsKey( DE_Entry.Key ) Then
                hs2b_Engine.Add( DE_Entry.Key, False )
            End If
        Next DE_Entry

        [Global].OL_Log.Log( " +++ initializing null audit done" )
    End Sub

    Sub New( ByVal is_Query        As String,
             ByVal is_DefaultUrl   As String,
             ByVal ii_MaxMatchPosition As Integer,
             ByVal ihs2b_Engine    As Hashtable )
        [Global].OL_Log.Log( "initializing audit ... " )

        s_Query = ""
        If is_Query IsNot Nothing Then
            s_Query = is_Query
        End If

        ' Trims both ends, collapses each whitespace run to one space, then cuts to 200
        ' characters, e.g. "  seo   audit " becomes "seo audit"; an empty or Nothing query stays
        ' "".
        If s_Query.Length > 0 Then
            s_Query = Regex.Replace( s_Query, "^\s+", "" )
            s_Query = Regex.Replace( s_Query, "\s+$", "" )
            s_Query = Regex.Replace( s_Query, "\s+", " " )

            ' don't want too much keywords because it's a nonsense
            If s_Query.Length > 200 Then
                s_Query = s_Query.Substring( 0, 200)
            End If
        End If
        [Global].OL_Log.Log( " ... Query : " & s_Query )

        s_DefaultUrl = ""
        If is_DefaultUrl IsNot Nothing Then
            s_DefaultUrl = is_DefaultUrl
        End If

        If Not Regex.Match( s_DefaultUrl, "^https?://" ).Success Then
            s_DefaultUrl = "http://" & s_DefaultUrl
        End If
        [Global].OL_Log.Log( " ... Default Url : " & s_DefaultUrl )

        ' The domain is derived from the normalized URL here and derived again in Control.
        s_Domain = LocHttp.ExtractDomainName( s_DefaultUrl )
        [Global].OL_Log.Log( " ... Domain : " & s_Domain )

        i_MaxMatchPosition = ii_MaxMatchPosition
        ' Only the six listed depths are kept; any other value, e.g. 30, is replaced by the global
        ' default.
        If Not ( i_MaxMatchPosition = 20  Or _
                 i_MaxMatchPosition = 50  Or _
                 i_MaxMatchPosition = 100 Or _
                 i_MaxMatchPosition = 200 Or _
                 i_MaxMatchPosition = 500 Or _
                 i_MaxMatchPosition = 1000 ) Then
            i_MaxMatchPosition = [Global].i_MaxMatchPosition
        End If
        [Global].OL_Log.Log( " ... MaxMatchPosition : " & CStr( i_MaxMatchPosition ) )

        Dim DE_Entry As DictionaryEntry = New DictionaryEntry()

        ' Every key of the caller's table is added as selected, whatever value it had there, and
        ' names keep their case. hs2b_Engine is still empty here, so the source's unique keys
        ' cannot collide in Add.
        For Each DE_Entry In ihs2b_Engine
            hs2b_Engine.Add( DE_Entry.Key, True )
            [Global].OL_Log.Log( " ... Engine : " & DE_Entry.Key )
        Next DE_Entry

        ' Exit For stops after one entry, so the prefix comes from whichever key the Hashtable
        ' enumerates first, which need not be the first added; with no engines s_EngineTld stays
        ' Nothing.
        For Each DE_Entry In hs2b_Engine
            s_EngineTld = Regex.Replace( DE_Entry.Key, "^([^.]+).*", "$1" )
            [Global].OL_Log.Log( " ... Engine Tld : " & s_EngineTld )
            Exit For
        Next DE_Entry

        [Global].OL_Log.Log( " +++ initializing audit done")
    End Sub

    ''' <summary>
    ''' Tags are matched by name at any depth, and both names of each pair are accepted. When the
    ''' file is missing, the method returns before resetting the error flag; query and address stay
    ''' "" and domain Nothing.
    ''' </summary>
    Sub New( ByVal iF_Xml As String )
        [Global].OL_Log.Log( "initializing audit from '" & iF_Xml & _
                           "' XML file ... " )

        If Not File.Exists( iF_Xml ) Then Exit Sub

        ' Cleared only once the file is known to exist, so any error recorded below belongs to
        ' this load.
        [Global].OL_Error.SetErrorFlag( False )

        Dim i_ErrorId As Integer
        Dim XR_Xml    As XmlTextReader = Nothing

        Try
            XR_Xml = New XmlTextReader( iF_Xml )

            ' Each recognised start tag is followed by one extra Read onto the next node, so every
            ' value must be the element's direct text; the outer loop then resumes after that
            ' node.
            While XR_Xml.Read()
                If XR_Xml.NodeType = XmlNodeType.Element Then
                    Select Case XR_Xml.Name
                        Case "Keywords", "Query"
                            XR_Xml.Read()
                            s_Query = XR_Xml.Value

                            s_Query = Regex.Replace( s_Query, "^\s+", "" )
                            s_Query = Regex.Replace( s_Query, "\s+$", "" )
                            s_Query = Regex.Replace( s_Query, "\s+", " " )

                            If s_Query.Length > 200 Then
                                s_Query = s_Query.Substring( 0, 200)
                            End If

                            [Global].OL_Log.Log( " ... Keywords = '" & _
                                               s_Query & "'" )

                        Case "Url", "DefaultUrl"
                            XR_Xml.Read()
                            s_DefaultUrl = XR_Xml.Value
                            [Global].OL_Log.Log( " ... Url = '" & _
                                               s_DefaultUrl & "'" )
                        Case "Domain"
                            XR_Xml.Read()
                            s_Domain = XR_Xml.Value
                            [Global].OL_Log.Log( " ... Domain = '" & _
                                               s_Domain & "'" )
                        ' Any all-digit text is accepted here, e.g. "30", and only Control rejects
                        ' depths outside the six allowed ones; other text falls back to the global
                        ' default, and digits too large for an Integer make CInt throw into the
                        ' catch.
                        Case "MaxMatchPosition"
                            XR_Xml.Read()
                            i_MaxMatchPosition = [Global].i_MaxMatchPosition
                            If Regex.Match( XR_Xml.Value, "^\d+$" ).Success Then
                                i_MaxMatchPosition = CInt( XR_Xml.Value )
                            End If
                            [Global].OL_Log.Log( " ... MaxMatchPosition = '" & _
                                               CStr( i_MaxMatchPosition ) & "'" )
                        Case "Engine"
                            XR_Xml.Read()
                            ' Names are lowercased and duplicates ignored. As in the constructor
                            ' above, the first engine's prefix gives s_EngineTld.
                            If Not hs2b_Engine.ContainsKey( _
                                   XR_Xml.Value.ToLower() ) Then
                                hs2b_Engine.Add( XR_Xml.Value.ToLower(), _
                                                 True )
                            End If
                            If s_EngineTld Is Nothing Then
                                s_EngineTld = Regex.Replace( XR_Xml.Value.ToLower(), "^([^.]+).*", "$1" )
                            End If
                            [Global].OL_Log.Log( " ... Engine = '" & _
                                               XR_Xml.Value.ToLower() & "'" )
                    End Select
                End If
            End While

        Catch E_Xcp As Exception
            ' Fields read before the failure stay set; the reader is closed here because the jump
            ' skips the close after the Try.
            i_ErrorId = 10200
            [Global].OL_Log.Log( " ... *** WARNING *** Exception : " & _
                               E_Xcp.ToString() )
            If XR_Xml IsNot Nothing Then XR_Xml.Close()
            GoTo Lb_Error
        End Try

        If XR_Xml IsNot Nothing Then XR_Xml.Close()

        [Global].OL_Log.Log( " +++ initializing audit from '" & iF_Xml & _
                           "' XML file success" )
        Exit Sub

    ' The code is turned into message text by [Global].GetString and recorded in the global error
    ' state, which is the only way a caller of this constructor learns of the failure.
    Lb_Error:
        Dim s_ErrorStr As String = [Global].GetString( Me, i_ErrorId )
        [Global].OL_Error.SetError( True, i_ErrorId, s_ErrorStr )

        [Global].OL_Log.Log( " ... *** ERROR *** " & [Global].s_Version & "-" & _
                           i_ErrorId & " : " & s_ErrorStr )

        [Global].OL_Log.Log( " +++ initializing audit from '" & iF_Xml & _
                           "' XML file error" )
    End Sub

    Public Function GetAuditId() As Integer
        Return i_AuditId
    End Function

    Public Function SetAuditId( ByVal ii_AuditId As Integer ) As Integer
        i_AuditId = ii_AuditId
        Return i_AuditId
    End Function

    Public Function GetQuery() As String
        Return s_Query
    End Function

    ''' <summary>
    ''' Stores the value as given, without the trimming and 200-character cap the constructors
    ''' apply; Control still rejects a blank query.
    ''' </summary>
    Public Function SetQuery( ByVal is_Query As String ) As String
        s_Query = is_Query
        Return s_Query
    End Function

    Public Function GetDefaultUrl() As String
        Return s_DefaultUrl
    End Function

    ''' <summary>
    ''' Nothing for a blank audit, and for an XML audit without a Domain tag, until Control sets it.
    ''' </summary>
    Public Function GetDomain() As String
        Return s_Domain
    End Function

    Public Function GetMaxMatchPosition() As Integer
        Return i_MaxMatchPosition
    End Function

    ''' <summary>
    ''' Returns the live table rather than a copy, so the caller's changes alter this audit.
    ''' </summary>
    Public Function GetEngineHash() As Hashtable
        Return hs2b_Engine
    End Function

    Public Function GetEngineTld() As String
        Return s_EngineTld
    End Function

    Public Function IsOk() As Boolean
        Return b_FlagOk
    End Function

    ''' <summary>
    ''' Checks in a fixed order (query, URL, domain, depth, engines) and stops at the first failure,
    ''' whose code tells which check failed; the domain is recomputed from the URL on the way,
    ''' replacing any loaded value.
    ''' </summary>
    Public Function Control() As Boolean
        [Global].OL_Log.Log( "controling audit config ... " )

        [Global].OL_Error.SetErrorFlag( False )

        Dim i_ErrorId As Integer

        ' Fails on an empty or whitespace-only query.
        If Regex.Match( s_Query, "^\s*$" ).Success Then
            i_ErrorId = 40100
            GoTo Lb_Error
        End If
        [Global].OL_Log.Log( " ... '" & s_Query & _
                           "' query item correct" )

        If Regex.Match( s_DefaultUrl, "^(https?://)?\s*$" ).Success Then
            i_ErrorId = 40110
            GoTo Lb_Error
        End If
        [Global].OL_Log.Log( " ... '" & s_DefaultUrl & _
                           "' default url item correct" )

        s_Domain = LocHttp.ExtractDomainName( s_DefaultUrl )
        If s_Domain = "" Then
            i_ErrorId = 40120
            GoTo Lb_Error
        End If
        [Global].OL_Log.Log( " ... '" & s_Domain & _
                           "' domain item correct" )

        If Not ( i_MaxMatchPosition = 20 ) And _
           Not ( i_MaxMatchPosition = 50 ) And _
           Not ( i_MaxMatchPosition = 100 ) And _
           Not ( i_MaxMatchPosition = 200 ) And _
           Not ( i_MaxMatchPosition = 500 ) And _
           Not ( i_MaxMatchPosition = 1000 ) Then
            i_ErrorId = 40150
            GoTo Lb_Error
        End If
        [Global].OL_Log.Log( " ... '" & i_MaxMatchPosition & _
                           "' max match position item correct" )

        Dim hs2b_Tld       As New Hashtable()
        Dim i_SelectedItem As Integer = 0
        Dim s_Tld          As String
        Dim DE_Entry       As DictionaryEntry = new DictionaryEntry()

        ' Counts the selected engines and collects the text before each one's first dot, using a
        ' dotless name whole. The second distinct prefix fails at once, so "a.fr" with "a.com"
        ' passes while "a.fr" with "b.com" gives 40130.
        For Each DE_Entry In GetEngineHash()
            If DE_Entry.Value Then
                i_SelectedItem += 1
                s_Tld = Regex.Replace( DE_Entry.Key, "^(.+?)\..*$", "$1" )
                If Not hs2b_Tld.ContainsKey( s_Tld ) Then
                    hs2b_Tld.Add( s_Tld, True )
                    If hs2b_Tld.Count > 1 Then
                        i_ErrorId = 40130
                        GoTo Lb_Error
                    End If
                End If
            End If
        Next DE_Entry

        ' Reached only when all selected engines share one prefix; none selected gives 40140, as
        ' for a blank audit whose engines are all False.
        If i_SelectedItem = 0 Then
            i_ErrorId = 40140
            GoTo Lb_Error
        End If
        [Global].OL_Log.Log( " ... engine item correct" )

        [Global].OL_Log.Log( " +++ controling audit config success" )
        b_FlagOk = True
        Return True

    ' Each failure path clears the flag IsOk returns before reporting the error.
    Lb_Error:
        b_FlagOk = False
        Dim s_ErrorStr As String = [Global].GetString( Me, i_ErrorId )
        [Global].OL_Error.SetError( True, i_ErrorId, s_ErrorStr )

        [Global].OL_Log.Log( " ... *** ERROR *** " & [Global].s_Version & "-" & _
                           i_ErrorId & " : " & s_ErrorStr )

        [Global].OL_Log.Log( " +++ controling audit config error" )

        Return False
    End Function

    ''' <summary>
    ''' Overwrites iF_Audit with the current fields. Only selected engines are written, lowercased,
    ''' so on reload they all come back selected and unselected ones are absent.
    ''' </summary>
    Public Function Audit2Xml( _
           ByVal iF_Audit As String ) As Boolean
        [Global].OL_Log.Log( "updating xml audit file ... " )

        [Global].OL_Error.SetErrorFlag( False )

        Dim i_ErrorId As Integer
        Dim XW_Xml    As XmlTextWriter

        Try
            XW_Xml = New XmlTextWriter( iF_Audit, Encoding.UTF8 )
            XW_Xml.Formatting = Formatting.Indented

            ' Writes the XML declaration with standalone="no".
            XW_Xml.WriteStartDocument( False )

            XW_Xml.WriteStartElement( "Audit" )
            XW_Xml.WriteElementString( "Keywords", s_Query )
            XW_Xml.WriteElementString( "Domain", s_Domain )
            XW_Xml.WriteElementString( "Url", s_DefaultUrl )
            XW_Xml.WriteElementString( "MaxMatchPosition", _
                                        CStr( i_MaxMatchPosition ) )

            XW_Xml.WriteStartElement( "EngineList" )
            
            Dim DE_Entry As New DictionaryEntry()

            For Each DE_Entry in hs2b_Engine
                If DE_Entry.Value Then
                    XW_Xml.WriteElementString( "Engine", _
                                               DE_Entry.Key.ToLower() )
                End If
            Next DE_Entry

            XW_Xml.WriteEndElement() ' EngineList
            XW_Xml.WriteEndElement() ' Audit

            XW_Xml.Flush()
            XW_Xml.Close()

        Catch E_Xcp As Exception
            ' Any write failure is reported as code 40200, the same code History2Xml uses.
            i_ErrorId = 40200
            [Global].OL_Log.Log( " ... *** WARNING *** Exception : " & _
                               E_Xcp.ToString() )
            GoTo Lb_Error
        End Try

        [Global].OL_Log.Log( " +++ updating xml audit file success" )
        Return True

    Lb_Error:
        Dim s_ErrorStr As String = [Global].GetString( Me, i_ErrorId )
        [Global].OL_Error.SetError( True, i_ErrorId, s_ErrorStr )

        [Global].OL_Log.Log( " ... *** ERROR *** " & [Global].s_Version & "-" & _
                           i_ErrorId & " : " & s_ErrorStr )

        [Global].OL_Log.Log( " +++ updating xml audit file error" )

        Return False
    End Function
End Class
