' Keeps a history of audits keyed by their default URL and moves it to and from an XML file. The
' file constructor gathers each Item or DefaultUrl block and, when the block closes, builds a
' LocAudit through its value constructor. A DefaultUrl tag naming the current global audit's URL
' starts from that audit's query, depth and engines, so [Global].OL_Audit must be set beforehand.
' History2Xml writes the table back in the item layout the constructor reads.
Imports System
Imports System.Collections
Imports System.Text
Imports System.IO
Imports System.Xml

Public Class LocHistory
    Private hs2O_DefaultUrl As New Hashtable()

    Sub New()
    End Sub

    Sub New( ByVal iF_Xml As String )
        [Global].OL_Log.Log( " +++ initializing default url history from '" & _
                           iF_Xml & "' XML file" )

        ' A missing file leaves the table empty and the error flag untouched.
        If Not File.Exists( iF_Xml ) Then Exit Sub

        [Global].OL_Error.SetErrorFlag( False )

        ' Read outside the Try, so [Global].OL_Audit must already exist; these values seed a
        ' DefaultUrl block that matches the current audit's URL.
        Dim s_LastUsedDefaultUrl  As String = [Global].OL_Audit.GetDefaultUrl() 
        Dim s_LastUsedQuery       As String = [Global].OL_Audit.GetQuery()    
        Dim i_LastUsedMaxMatchPos As Integer = [Global].OL_Audit.GetMaxMatchPosition()
        Dim hs2b_LastUsedEngine   As Hashtable = [Global].OL_Audit.GetEngineHash()


        Dim i_ErrorId             As Integer
        Dim s_Url                 As String = ""
        Dim s_Query               As String = ""
        ' These accumulate the block being read; 50 is the depth used when a block has no
        ' MaxMatchPosition tag.
        Dim i_MaxMatchPosition    As Integer = 50
        Dim hs2b_Engine           As New Hashtable()
        Dim XR_Xml                As XmlTextReader = Nothing

        Try
            XR_Xml = New XmlTextReader( iF_Xml )

            While XR_Xml.Read()
                ' A closing Item or DefaultUrl tag ends a block, which is stored only with a URL
                ' not yet in the table and a depth from 20 to 1000. The value constructor still
                ' snaps the depth to its six allowed values, so 30 passes here but becomes the
                ' global default.
                If XR_Xml.NodeType = XmlNodeType.EndElement AndAlso _
                   ( XR_Xml.Name = "Item" Or XR_Xml.Name = "DefaultUrl" ) Then
                    If s_Url <> "" And Not hs2O_DefaultUrl.ContainsKey( s_Url ) _
                    And i_MaxMatchPosition >= 20 And _
                    i_MaxMatchPosition <= 1000 Then
                        hs2O_DefaultUrl.Add( s_Url, _
                                             New LocAudit( s_Query, _
                                                           s_Url, _
                                                           i_MaxMatchPosition, _
                                                           hs2b_Engine ) )

                        [Global].OL_Log.Log( " ... add < " & s_Url & _
                                           " :: " & s_Query & " > in" & _
                                           " audit history" )
                    End If

                    s_Url              = ""
                    s_Query            = ""
                    i_MaxMatchPosition = 50
                    ' Clearing leaves the stored audit intact because the value constructor copies
                    ' the keys into its own table.
                    hs2b_Engine.Clear()
                End If

                If XR_Xml.NodeType = XmlNodeType.Element Then
                    Select Case XR_Xml.Name
                       Case "DefaultUrl"
                            XR_Xml.Read()

                            ' A URL already in the table leaves s_Url unchanged, normally "" after
                            ' the last reset, so that block is skipped at its end tag.
                            If Not hs2O_DefaultUrl.ContainsKey( _
                                       XR_Xml.Value ) Then
                                s_Url = XR_Xml.Value
                            End If

                            If s_Url <> "" Then
                                If s_Url = s_LastUsedDefaultUrl Then
                                     s_Query            = s_LastUsedQuery
                                     i_MaxMatchPosition = i_LastUsedMaxMatchPos
                                     ' A copy is taken so that the Clear at the block's end does
                                     ' not empty the current audit's own engine table; tags after
                                     ' DefaultUrl in the same block still override these values.
                                     hs2b_Engine        = New Hashtable( hs2b_LastUsedEngine )
                                End If
                            End If
                        ' Unlike DefaultUrl, a Url tag neither checks for duplicates nor pulls in
                        ' the current audit's settings.
                        Case "Url"
                            XR_Xml.Read()
                            s_Url = XR_Xml.Value
                        Case "Keywords"
                            XR_Xml.Read()
                            s_Query = XR_Xml.Value
                        Case "MaxMatchPosition"
                            XR_Xml.Read()
                            ' Non-numeric text makes CInt throw, which ends the whole load through
                            ' the catch; blocks already stored stay in the table.
                            i_MaxMatchPosition = CInt( XR_Xml.Value )
                        Case "Engine"
                            XR_Xml.Read()
                            If Not hs2b_Engine.ContainsKey( XR_Xml.Value.ToLower() ) Then
                                hs2b_Engine.Add( XR_Xml.Value.ToLower(), True )
                            End If
                    End Select
                End If
            End While

        Catch E_Xcp As Exception
            i_ErrorId = 10200
            [Global].OL_Log.Log( " ... *** WARNING *** Exception : " & _
                               E_Xcp.ToString() )
            If XR_Xml IsNot Nothing Then XR_Xml.Close()
            GoTo Lb_Error
        End Try

        If XR_Xml IsNot Nothing Then XR_Xml.Close()

        [Global].OL_Log.Log( " +++ initializing default url history from '" & _
                           iF_Xml & "' XML file success" )
        Exit Sub

    Lb_Error:
        Dim s_ErrorStr As String = [Global].GetString( Me, i_ErrorId )
        [Global].OL_Error.SetError( True, i_ErrorId, s_ErrorStr )

        [Global].OL_Log.Log( " ... *** ERROR *** " & [Global].s_Version & "-" & _
                           i_ErrorId & " : " & s_ErrorStr )

        [Global].OL_Log.Log( " +++ initializing default url history from '" & _
                           iF_Xml & "' XML file error" )
    End Sub

    Public Function GetHistoryHash() As Hashtable
        Return hs2O_DefaultUrl
    End Function

    Public Function History2Xml( _
           ByVal iF_History As String ) As Boolean
        [Global].OL_Log.Log( "updating xml history file ... " )

        [Global].OL_Error.SetErrorFlag( False )

        Dim i_ErrorId As Integer
        Dim XW_Xml    As XmlTextWriter

        Try
            XW_Xml = New XmlTextWriter( iF_History, Encoding.UTF8 )
            XW_Xml.Formatting = Formatting.Indented
            XW_Xml.WriteStartDocument( False )

            XW_Xml.WriteStartElement( "History" )

            Dim DE_Audit As New DictionaryEntry()
            ' Iterates the table of the global [Global].OL_History instance, which is this
            ' object's own table only when called on that instance.
            For Each DE_Audit in [Global].OL_History.hs2O_DefaultUrl
                XW_Xml.WriteStartElement( "Item" )
                XW_Xml.WriteElementString( "Keywords", _
                                            DE_Audit.Value.GetQuery() )
                ' The domain is derived from the key, and the constructor above ignores this tag
                ' when reading.
                XW_Xml.WriteElementString( "Domain", _
                                            LocHttp.ExtractDomainName( _
                                                DE_Audit.Key ) )
                XW_Xml.WriteElementString( "Url", _
                                            DE_Audit.Value.GetDefaultUrl() )
                XW_Xml.WriteElementString( "MaxMatchPosition", _
                                            CStr ( _
                                                DE_Audit.Value.GetMaxMatchPosition() ) )

                XW_Xml.WriteStartElement( "EngineList" )

                Dim DE_Engine As New DictionaryEntry()
                ' Every engine key is written whatever its selected flag, unlike Audit2Xml; on
                ' reload each comes back lowercased and selected.
                For Each DE_Engine in DE_Audit.Value.GetEngineHash()
                    XW_Xml.WriteElementString( "Engine", DE_Engine.Key )
                Next DE_Engine

                XW_Xml.WriteEndElement() ' EngineList
                XW_Xml.WriteEndElement() ' Item

            Next DE_Audit

            XW_Xml.WriteEndElement() ' History

            XW_Xml.Flush()
            XW_Xml.Close()

        Catch E_Xcp As Exception
            i_ErrorId = 40200
            [Global].OL_Log.Log( " ... *** WARNING *** Exception : " & _
                               E_Xcp.ToString() )
            GoTo Lb_Error
        End Try

        [Global].OL_Log.Log( " +++ updating xml history file success" )
        Return True

    Lb_Error:
        Dim s_ErrorStr As String = [Global].GetString( Me, i_ErrorId )
        [Global].OL_Error.SetError( True, i_ErrorId, s_ErrorStr )

        [Global].OL_Log.Log( " ... *** ERROR *** " & [Global].s_Version & "-" & _
                           i_ErrorId & " : " & s_ErrorStr )

        [Global].OL_Log.Log( " +++ updating xml history file error" )

        Return False
    End Function
End Class
