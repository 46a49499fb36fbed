Imports System.Text.RegularExpressions

''' <summary>
''' Runs an audit on a background thread. ThreadStart switches the buttons to the run state and
''' starts ThreadWork. ThreadWork gets an audit id from the server, then runs one LocParser per
''' selected engine, waiting for each in turn. It then ends the audit, has every parser clean its
''' files, restores the buttons and opens the report. ThreadStop aborts that worker and asks the
''' parser then held in OL_Parser to stop, so OL_Parser is shared between the worker and the calling
''' thread. Each step records failures as a numbered code in OL_Error, with the message from
''' GetString, and logs through OL_Log.
''' </summary>
Public Class LocMain
    '
    ' Object
    '
    Private O_TThread As System.Threading.Thread
    ''' <summary>
    ''' Parser of the engine now running; ThreadStop reads it from another thread to send a cancel.
    ''' The worker clears it after the engine loop and after cleanup.
    ''' </summary>
    Private OL_Parser As LocParser
    ''' <summary>
    ''' Every parser created in the current run, kept so that CleanFS runs on each one after the
    ''' audit end.
    ''' </summary>
    Private aOL_Parser As New Collections.ArrayList
    '
    Private Sub ThreadWork()
        '
        OL_Log.Log("LocMain ThreadWork ... ")
        ' Cleared at the start of each run so that parsers of an earlier run are not cleaned
        ' again.
        aOL_Parser.Clear()
        '
        ' request the audit id
        '
        If Not AuditRequest() Then
            MbError(Me, "AuditRequest", Nothing, OL_Error, OL_Log)
            ' Without an audit id no engine runs and no audit end is sent; only the button reset
            ' and report step below run.
            GoTo IHM_RESET
        End If
        '
        ' one parser by selected engine, one after the other
        '
        Dim hde_Engine As DictionaryEntry
        ' The entry's Value is the engine's selection flag, so unselected engines are skipped.
        For Each hde_Engine In OL_Audit.GetEngineHash()
            If hde_Engine.Value Then
                '
                ' engine config file to download again if the engine list gives a newer date
                '
                Dim F_EngineConfig As String = GetEngineFile(hde_Engine.Key)
                ' The shared "EngineUpdate" entry tells the new parser to fetch the engine file
                ' again. It is True when the file is absent (the dates are then not compared) or
                ' when the engine list's last update is later than the file's write time.
                hs2O_Engine("EngineUpdate") = Not IO.File.Exists(F_EngineConfig) OrElse hs2O_Engine(hde_Engine.Key).GetLastUpdate() > IO.File.GetLastWriteTime(F_EngineConfig)
                '
                OL_Parser = New LocParser(hde_Engine.Key, hs2O_Engine)
                ' Added before the start attempt, so a parser that fails to start still gets
                ' CleanFS.
                aOL_Parser.Add(OL_Parser)
                ' A failed start is reported and the loop goes on with the next engine.
                If Not OL_Parser.ThreadStart() Then
                    MbError(OL_Parser, "ThreadStart", hde_Engine.Key, OL_Parser.GetError(), OL_Log)
                Else
                    ' Join makes engines run one after another; while it waits, OL_Parser points
                    ' at this parser for ThreadStop.
                    OL_Parser.GetThread().Join()
                End If
            End If
        Next
        ' Cleared so that a stop after the loop sends no cancel for a parser that has already
        ' finished.
        OL_Parser = Nothing
        '
        ' end of the audit
        '
        If Not AuditEnd() Then
            ' A failed end is reported, but parser cleanup and the button reset still run.
            MbError(Me, "AuditEnd", Nothing, OL_Error, OL_Log)
        End If
        '
        For Each OL_Parser In aOL_Parser
            ' OL_Parser is reused as the loop variable, which is why it is cleared again
            ' afterwards.
            OL_Parser.CleanFS()
        Next
        OL_Parser = Nothing
        '
IHM_RESET:
        '
        ' buttons as the stop button leaves them
        '
        OL_IhmMain.OBt_Audit_Enable()
        OL_IhmMain.OBt_Start_Enable()
        OL_IhmMain.OBt_Stop_Disable()
        OL_IhmMain.OBt_Close_Enable()
        OL_IhmMain.OBt_Key_Enable()
        '
        ' show the audit report
        '
        If Not OL_Error.GetErrorFlag() AndAlso Not OL_IhmMain.IeAuthenticate(OL_Audit.GetDomain()) Then
            MbError(OL_IhmMain, "IeAuthenticate", Nothing, OL_Error, OL_Log)
        End If
        OL_Log.Log(" +++ LocMain ThreadWork done")
    End Sub
    ''' <summary>
    ''' Writes the audit as XML, uploads it with the key's credentials in the query string, and
    ''' takes the audit id from the answer. On success it returns True with the id stored in
    ''' OL_Audit.
    ''' </summary>
    Private Function AuditRequest() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("requesting audit ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        ' output xml audit request
        '
        If Not OL_Audit.Audit2Xml(GetAuditRequestFile()) Then
            ' Each failing step sets its own code, so the logged code shows where the request
            ' stopped.
            i_ErrorCode = 20100
            GoTo MESSAGE_ERROR
        End If
        '
        ' upload it
        '
        Dim s_Url As String
        s_Url = GetAuditRequestUrl()
        ' Escaping keeps characters such as "&" or "=" in the credentials from splitting the
        ' query, e.g. "s&cret" is sent as "s%26cret".
        s_Url &= "?out_login=" & Uri.EscapeDataString(OL_Key.GetLogin)
        s_Url &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword)
        '
        Dim iab_Response As Byte()
        Try
            Dim _HttpPost As New Net.WebClient
            _HttpPost.Headers.Add("Content-Type", "text/xml")
            _HttpPost.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
            iab_Response = _HttpPost.UploadFile(s_Url, "POST", GetAuditRequestFile())
        Catch ex As Net.WebException
            ' A WebException (no connection, error status) becomes this code and its details go to
            ' the log.
            i_ErrorCode = 20110
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            GoTo MESSAGE_ERROR
        End Try
        '
        ' audit id given by the server
        '
        Dim MT_HttpOut As Match
        ' The answer is read as ASCII and searched anywhere for the marker, in any case, e.g.
        ' "<body>___AuditId=42___</body>" gives "42".
        MT_HttpOut = Regex.Match(System.Text.Encoding.ASCII.GetString(iab_Response), "___AuditId=(\d+)___", RegexOptions.IgnoreCase)
        If Not MT_HttpOut.Success Then
            i_ErrorCode = 20120
            GoTo MESSAGE_ERROR
        End If
        ' Group 1 holds only digits; AuditEnd later uses this same string in its URL and pattern.
        OL_Audit.SetAuditId(MT_HttpOut.Groups.Item(1).Value)
        '
        OL_Log.Log(" +++ requesting audit " & OL_Audit.GetAuditId() & " success")
        Return True
        '
MESSAGE_ERROR:
        ' Shared exit for every failure: the message is looked up by code, stored in OL_Error and
        ' logged with s_Version as prefix.
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ requesting audit error")
        Return False
    End Function
    ''' <summary>
    ''' Sends a GET with the credentials and the audit id, and succeeds only if the answer echoes
    ''' the same id marker.
    ''' </summary>
    Private Function AuditEnd() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("ending audit " & OL_Audit.GetAuditId() & " ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Dim s_Url As String
        s_Url = GetAuditEndUrl()
        s_Url &= "?out_login=" & Uri.EscapeDataString(OL_Key.GetLogin)
        s_Url &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword)
        ' The id holds only digits from AuditRequest's match, so it is appended without escaping.
        s_Url &= "&out_audit_id=" & OL_Audit.GetAuditId()
        '
        Dim s_HtmlContent As String = ""
        If Not LocHttp.HttpGetPage(s_Url, s_HtmlContent) Then
            i_ErrorCode = 20200
            GoTo MESSAGE_ERROR
        End If
        '
        If Regex.Match(s_HtmlContent, "___AuditId=" & OL_Audit.GetAuditId() & "___", RegexOptions.IgnoreCase).Success = False Then
            i_ErrorCode = 20210
            GoTo MESSAGE_ERROR
        End If
        '
        OL_Log.Log(" +++ ending audit success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ ending audit error")
        Return False
    End Function
    ''' <summary>
    ''' Starts a worker only when none exists or the last one has finished. A call during a run
    ''' starts nothing and still returns True.
    ''' </summary>
    Public Function ThreadStart() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("starting main thread process ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Try
            ' Buttons are switched before the thread starts, so during a run only Stop is offered.
            If O_TThread Is Nothing OrElse O_TThread.IsAlive() = False Then
                '
                ' buttons for a run
                '
                OL_IhmMain.OBt_Stop_Enable()
                OL_IhmMain.OBt_Audit_Disable()
                OL_IhmMain.OBt_Start_Disable()
                OL_IhmMain.OBt_Key_Disable()
                OL_IhmMain.OBt_Close_Disable()
                '
                O_TThread = New System.Threading.Thread(AddressOf ThreadWork)
                O_TThread.Start()
            End If
        Catch ex As Exception
            i_ErrorCode = 20300
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            GoTo MESSAGE_ERROR
        End Try
        '
        OL_Log.Log(" +++ starting main thread process success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ starting main thread process error")
        Return False
    End Function
    ''' <summary>
    ''' Aborts the worker, waits for it, then asks the running parser to write its cancel report. It
    ''' returns True when no worker is alive.
    ''' </summary>
    Public Function ThreadStop() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("aborting main thread process ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        If Not O_TThread Is Nothing AndAlso O_TThread.IsAlive Then
            ' The abort ends ThreadWork where it is, so its button reset and report step do not
            ' run. Join waits until the worker has unwound, so OL_Parser no longer changes while
            ' it is read below.
            O_TThread.Abort()
            O_TThread.Join()
            OL_Log.Log(" ... ---> main thread abort <--- ")
            '
            ' the running parser writes and uploads its cancel report
            '
            If Not OL_Parser Is Nothing AndAlso Not OL_Parser.ThreadStop() Then
                i_ErrorCode = 20400
                GoTo MESSAGE_ERROR
            End If
        End If
        '
        OL_Log.Log(" +++ aborting main thread process success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ aborting main thread process error")
        Return False
    End Function
    '
End Class
