Imports System.Text.RegularExpressions

''' <summary>
''' Runs one engine's audit for one query and domain, on a worker thread. It builds an engine from
''' its config file, pages through the engine's result pages into a chart of position to URL, checks
''' that chart against the reported total, writes a report to F_Xml and uploads it. If any step
''' fails, it uploads a copy of its own log to the cancel URL instead. ThreadStop aborts a running
''' audit and uploads a short cancel report in place of the result.
''' </summary>
Public Class LocParser
    '
    '
    Private i_AuditId As Integer
    Private s_EngineName As String
    Private s_Query As String
    ''' <summary>
    ''' The target number of chart entries. ChartBuild stops paging once the chart holds at least
    ''' this many, and the outputs report positions up to it plus any entry matching the domain.
    ''' </summary>
    Private i_MaxMatchPosition As Integer
    Private s_Domain As String
    ''' <summary>
    ''' ChartBuild stores this, after RewriteUrl, in the chart under key -1, so it appears in every
    ''' report.
    ''' </summary>
    Private s_DefaultUrl As String
    '
    ' auditresult
    '
    Private s_ErrorType As String
    ''' <summary>
    ''' -1 means no result page has been read yet. ChartBuild sets it from the first page only, and
    ''' ChartIntegrityControl treats a remaining -1 as error 30400.
    ''' </summary>
    Private i_TotalResult As Long
    ''' <summary>
    ''' Keys are the positions returned by the engine and values are rewritten URLs, with key -1
    ''' reserved for the default URL. Hashtable enumeration order is unspecified, so reports are not
    ''' written in position order.
    ''' </summary>
    Private hd2s_Chart As Collections.Hashtable
    '
    '
    Private F_EngineConfig As String
    ''' <summary>
    ''' All three paths below are built in the constructor from the sanitized file name. F_Xml also
    ''' receives the text fallback report and the cancel report, since every output format writes to
    ''' this one path.
    ''' </summary>
    Private F_Xml As String
    Private F_Log As String
    Private F_LogError As String
    '
    Private b_FlagEngineBuild As Boolean
    '
    '
    '
    ' Object
    '
    Private OL_Engine As LocEngine
    ''' <summary>
    ''' This is the parser's own log in F_Log, separate from [Global].OL_Log. It is the file that
    ''' UploadLogAuditError copies and uploads, and that CleanFS removes.
    ''' </summary>
    Private OL_Log As LocLog
    ''' <summary>
    ''' Holds the error flag, code and message. Every step method below begins by clearing the flag
    ''' and sets it on failure, so the flag describes the most recent step called.
    ''' </summary>
    Private OL_Error As LocError
    '
    '
    Private O_TThread As System.Threading.Thread
    '
    '
    Public Sub New(ByVal is_EngineName As String, ByVal ihs2O_Engine As Collections.Hashtable)
        ' Reads the audit settings from OL_Audit once, derives file paths, and creates the log and
        ' error holders. No network work happens here; the worker thread does that.
        [Global].OL_Log.Log("building parser ... ")
        '
        ' get audit information
        ' global sub
        '
        i_AuditId = OL_Audit.GetAuditId
        s_EngineName = is_EngineName
        ' The two regex steps that follow keep only the text before the first comma and then trim
        ' the surrounding whitespace. For example, "  red shoes , blue" becomes "  red shoes " and
        ' then "red shoes". A query with no comma is only trimmed.
        s_Query = OL_Audit.GetQuery
        ' get '' multi-query keyword then replace
        ' strip optional '' " "
        '
        s_Query = Regex.Replace(s_Query, "^([^,]+).*", "$1")
        ' strip ''
        '
        s_Query = Regex.Replace(s_Query, "^\s*(.+?)\s*$", "$1")
        '
        i_MaxMatchPosition = OL_Audit.GetMaxMatchPosition
        s_Domain = OL_Audit.GetDomain
        s_DefaultUrl = OL_Audit.GetDefaultUrl
        '
        ' defaut value
        '
        i_TotalResult = -1
        hd2s_Chart = New Collections.Hashtable
        '
        '
        '
        Dim s_FileName As String
        ' The name joins audit id, engine, domain and query with "_:_". Each run of a character
        ' that is invalid in file names, and each run of whitespace, is then collapsed to one
        ' underscore. For example, 12, "X", "a.com" and "red shoes" give "12_:_X_:_a.com_:_red
        ' shoes" and then "12___X___a.com___red_shoes".
        s_FileName = i_AuditId & "_:_"
        s_FileName &= is_EngineName & "_:_"
        s_FileName &= s_Domain & "_:_"
        s_FileName &= s_Query
        ' filename invalid char '\/:*?"<>|'
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("\") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("/") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape(":") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("*") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("?") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("""") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("<") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape(">") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, Regex.Escape("|") & "+", "_")
        s_FileName = Regex.Replace(s_FileName, "\s+", "_")
        '
        F_EngineConfig = GetEngineFile(is_EngineName)
        F_Xml = D_Tmp & "/" & s_FileName & ".xml"
        F_Log = D_Log & "/" & s_FileName & ".log"
        F_LogError = D_Tmp & "/" & s_FileName & ".error"
        '
        '
        b_FlagEngineBuild = ihs2O_Engine.Item("EngineUpdate")
        '
        ' instance
        '
        OL_Log = New LocLog(F_Log)
        '
        OL_Error = New LocError
        '
        O_TThread = New System.Threading.Thread(AddressOf ThreadWork)
        [Global].OL_Log.Log(" +++ building parser success")
        '
    End Sub
    '
    ' _____________________________________________________________________________________________
    ' ACCESSEUR EN LECTURE
    Public Function GetAuditId() As Integer
        Return i_AuditId
    End Function
    Public Function GetEngineName() As String
        Return s_EngineName
    End Function
    Public Function GetQuery() As String
        Return s_Query
    End Function
    Public Function GetMaxMatchPosition() As Integer
        Return i_MaxMatchPosition
    End Function
    Public Function GetDomain() As String
        Return s_Domain
    End Function
    Public Function GetDefaultUrl() As String
        Return s_DefaultUrl
    End Function
    ''' <summary>
    ''' ThreadWork sets this to the name of the step that failed. UploadLogAuditError empties it
    ''' after putting it into the upload URL, so after an error upload this reads as an empty
    ''' string.
    ''' </summary>
    Public Function GetErrorType() As String
        Return s_ErrorType
    End Function
    ''' <summary>
    ''' Still -1 if no page was parsed, 0 when the engine reported no result.
    ''' </summary>
    Public Function GetTotalResult() As Long
        Return i_TotalResult
    End Function
    ''' <summary>
    ''' Returns the live table itself, so changes made by a caller show up in later output from this
    ''' parser.
    ''' </summary>
    Public Function GetChart() As System.Collections.Hashtable
        Return hd2s_Chart
    End Function
    Public Function GetEngineConfigFile() As String
        Return F_EngineConfig
    End Function
    Public Function GetXmlOutputFile() As String
        Return F_Xml
    End Function
    Public Function GetLogFile() As String
        Return F_Log
    End Function
    Public Function GetFlagEngineBuild() As Boolean
        Return b_FlagEngineBuild
    End Function
    ''' <summary>
    ''' Nothing until EngineBuild has run on the worker thread.
    ''' </summary>
    Public Function GetEngine() As LocEngine
        Return OL_Engine
    End Function
    ''' <summary>
    ''' ThreadStart replaces this reference with a new Thread on each start, so a reference taken
    ''' earlier may point to a finished thread.
    ''' </summary>
    Public Function GetThread() As System.Threading.Thread
        Return O_TThread
    End Function
    Public Function GetLog() As LocLog
        Return OL_Log
    End Function
    Public Function GetError() As LocError
        Return OL_Error
    End Function
    ''' <summary>
    ''' These three read OL_Error, so they reflect the last step method that ran, not necessarily
    ''' the first failure.
    ''' </summary>
    Public Function IsError() As Boolean
        Return OL_Error.GetErrorFlag
    End Function
    Public Function GetErrorCode() As Integer
        Return OL_Error.GetErrorCode
    End Function
    Public Function GetErrorMessage() As String
        Return OL_Error.GetErrorMessage
    End Function
    '
    Private Sub ThreadWork()
        '
        ' log audit information
        '
        OL_Log.Log("LocParser ThreadWork ... ")
        ' The steps below run in a fixed order, and each needs what the one before left behind:
        ' the engine for paging, the chart and total for the integrity check, and the written
        ' F_Xml for the upload. The first failure records its step name and jumps to the error
        ' path.
        OL_Log.Log(" ... Default Url " & s_DefaultUrl)
        OL_Log.Log(" ... Domain " & s_Domain)
        OL_Log.Log(" ... Query " & s_Query)
        OL_Log.Log(" ... Engine " & s_EngineName)
        OL_Log.Log(" ... Max Match Position " & i_MaxMatchPosition)
        '
        ' build engine
        '
        If Not EngineBuild() Then
            ' The step name is sent later as out_error_type by UploadLogAuditError.
            s_ErrorType = "EngineBuild"
            GoTo MESSAGE_ERROR
        End If
        '
        'build chart
        '
        If Not ChartBuild() Then
            s_ErrorType = "ChartBuild"
            GoTo MESSAGE_ERROR
        End If
        '
        ' spaming chart
        '
        If Not ChartIntegrityControl() Then
            s_ErrorType = "ChartIntegrityControl"
            GoTo MESSAGE_ERROR
        End If
        '
        '
        ' output xml audit result
        '
        If Not XmlAuditResultOutput() Then
            ' When XML writing throws, XmlAuditResultOutput falls back to a tab-separated text
            ' report at the same F_Xml path. The upload that follows sends whichever format was
            ' written.
            s_ErrorType = "XmlAuditResultOutput"
            GoTo MESSAGE_ERROR
        End If
        '
        ' upload xml audit results
        '
        If Not UploadXmlAuditResult(GetAuditUploadUrl, F_Xml) Then
            s_ErrorType = "UploadXmlAuditResult"
            GoTo MESSAGE_ERROR
        End If
        '
        '
        OL_Log.Log(" +++ LocParser ThreadWork success")
        Return
        '
MESSAGE_ERROR:
        '
        ' upload log file 
        '
        If Not UploadLogAuditError(GetAuditCancelUrl, F_Log) Then
            ' Reached only when the log upload itself fails after its retries. MbError then
            ' receives the parser, the failed step name, and the current error and log holders.
            MbError(Me, "UploadLogAuditError", s_EngineName, OL_Error, OL_Log)
        End If
        '
        OL_Log.Log(" +++ LocParser ThreadWork error")
    End Sub
    ''' <summary>
    ''' The config file is downloaded again when it is absent, when the caller passed EngineUpdate
    ''' as True, or when b_EngineListBug is set. Otherwise the local copy is reused. Either way the
    ''' file is then decrypted into OL_Engine.
    ''' </summary>
    Private Function EngineBuild() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        ' get engine config file if necessary
        '
        OL_Log.Log("building engine ... ")
        '
        If (System.IO.File.Exists(F_EngineConfig) = False Or b_FlagEngineBuild = True Or b_EngineListBug = True) Then
            If Not HttpUpdateEngine() Then
                i_ErrorCode = 30200
                GoTo MESSAGE_ERROR
            End If
            OL_Log.Log(" ... update engine config file by http")
        Else
            OL_Log.Log(" ... local engine config file already updated")
        End If
        '
        ' engine
        '
        OL_Engine = LocEngine.EncryptedFile2Engine(F_EngineConfig)
        ' The EncryptedFile2Engine call above is not inside a Try, so a failure there is not
        ' turned into an error code by this method.
        OL_Log.Log(" ... extract encrypted data from '" & F_EngineConfig & "' engine config file")
        '
        OL_Log.Log(" +++ building engine success")
        Return True
        '
MESSAGE_ERROR:
        ' Shared error tail. The code set before the jump is turned into a message by GetString,
        ' recorded in OL_Error and logged.
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_ErrorMessage)
        OL_Log.Log(" +++ building engine error")
        Return False
    End Function
    ''' <summary>
    ''' Pages through result pages starting from the engine's request URL for the query. It adds
    ''' every position and URL found to hd2s_Chart, reads the total from the first page, and finally
    ''' adds the default URL under key -1.
    ''' </summary>
    Private Function ChartBuild() As Boolean
        '
        '
        OL_Error.SetErrorFlag(False)
        '
        OL_Log.Log("building chart ... ")
        '
        '
        Dim s_HtmlContent As String
        ' Remembers the page just fetched, so that a next-page link pointing back to the same URL
        ' ends the loop instead of repeating forever.
        Dim s_UrlPrevious As String
        Dim i_Page As Integer
        ' Starts at 0, the VB default, and is refreshed from the chart size after each page.
        Dim i_ChartCount As Integer
        Dim b_DomainMatch As Boolean
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        s_HtmlContent = ""
        b_DomainMatch = False
        s_UrlPrevious = ""
        Dim s_Url As String
        ' The query goes through the same comma cut as in the constructor. Since s_Query has no
        ' comma left after that, the text passed here is s_Query unchanged.
        s_Url = OL_Engine.GetRequest(Regex.Replace(s_Query, "^([^,]+).*", "$1"))
        ' Paging stops on an empty next URL, a repeated URL, or once the chart holds at least
        ' i_MaxMatchPosition entries. The count is checked only between pages, so with 10 URLs per
        ' page and a maximum of 25 the loop ends with 30 entries.
        Do While s_Url <> "" And s_Url <> s_UrlPrevious And i_ChartCount < i_MaxMatchPosition
            '
            i_Page += 1
            s_UrlPrevious = s_Url
            '
            If Not HttpGetChart(s_Url, s_HtmlContent) Then
                ' HttpGetChart has already recorded its own timeout or protocol code in OL_Error
                ' before this tail records 30300.
                i_ErrorCode = 30300
                GoTo MESSAGE_ERROR
            End If
            '
            OL_Log.Log(" ... http get chart page " & i_Page)
            '
            '
            ' total result
            ' only on first page !!!
            '
            If i_TotalResult = -1 Then
                '
                ' test no result
                '
                If OL_Engine.IsNoResult(s_HtmlContent) Then
                    ' Only the first parsed page enters this block. Once the total is 0 or a
                    ' count, later pages skip it.
                    i_TotalResult = 0
                Else
                    i_TotalResult = OL_Engine.GetTotal(s_HtmlContent)
                End If
                '
                OL_Log.Log(" ... total result '" & i_TotalResult & "'")
                '
            End If
            '
            Dim hds_ChartBloc As System.Collections.Hashtable
            ' An empty table is not an error: paging just stops, and the chart keeps what earlier
            ' pages gave.
            hds_ChartBloc = OL_Engine.GetUrlListByPosition(s_HtmlContent)
            If hds_ChartBloc.Count = 0 Then
                OL_Log.Log(" ... no url in current page")
                Exit Do
            End If
            '
            ' chart value
            '
            Dim hde_DictionaryEntry As DictionaryEntry
            For Each hde_DictionaryEntry In hds_ChartBloc
                '
                Dim s_UrlFixed As String
                ' Hashtable.Add throws if a position key is already present, for example when two
                ' pages return the same position. This method does not catch that.
                s_UrlFixed = LocHttp.RewriteUrl(hde_DictionaryEntry.Value)
                '
                hd2s_Chart.Add(hde_DictionaryEntry.Key, s_UrlFixed)
                OL_Log.Log(" ... chart add '" & hde_DictionaryEntry.Key & "' : '" & s_UrlFixed & "'")
                '
                ' target domain match
                '
                Dim s_Escape As String
                ' The domain is escaped so its dots match literally. The test is a substring
                ' search anywhere in the URL, so "shop.com" also matches "myshop.com/a".
                s_Escape = Regex.Escape(s_Domain)
                If Regex.Match(hd2s_Chart.Item(hde_DictionaryEntry.Key), s_Escape).Success Then
                    OL_Log.Log(" ... '" & s_Domain & "' domain matched in chart !!!")
                    b_DomainMatch = True
                End If
                '
            Next
            '
            ' number of item in chart
            '
            i_ChartCount = hd2s_Chart.Count
            '
            ' next result page
            '
            s_Url = OL_Engine.GetUrlNext(s_HtmlContent)
            OL_Log.Log(" ... next url '" & s_Url & "'")
            '
        Loop
        '
        '
        ' add default url in chart
        '
        hd2s_Chart.Add(-1, LocHttp.RewriteUrl(s_DefaultUrl))
        ' Logs the default URL as read from OL_Audit, before RewriteUrl, so it may differ from the
        ' value stored.
        OL_Log.Log(" ... add in chart default url '" & OL_Audit.GetDefaultUrl & "'")
        '
        '
        OL_Log.Log(" +++ building chart success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_ErrorMessage)
        OL_Log.Log(" +++ building chart error")
        Return False
    End Function
    ''' <summary>
    ''' Compares the chart size, without the default entry at -1, against the total and the
    ''' requested maximum. A trace: max 30, 30 URLs, total 5000 passes every check. Max 30, 20 URLs,
    ''' total 1000 fails with 30420.
    ''' </summary>
    Private Function ChartIntegrityControl() As Boolean
        '
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("controling chart integrity ...")
        '
        ' 
        '
        Dim i_CountUrl As Integer
        ' Subtracting the -1 entry makes i_CountUrl the number of URLs collected from result
        ' pages.
        i_CountUrl = hd2s_Chart.Count
        If hd2s_Chart.ContainsKey(-1) Then
            i_CountUrl -= 1
        End If

        '
        '
        ' - ERROR CONTROL : null total result
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        ' No page was parsed, so nothing can be checked. Code 30400 reaches the error tail by
        ' falling through the If blocks, not through a GoTo.
        If i_TotalResult = -1 Then
            '
            i_ErrorCode = 30400
            '
        Else
            '
            OL_Log.Log(" ... control null total result")
            '
            ' no bomb case
            '
            If i_MaxMatchPosition <= 50 Then
                '
                ' - ERROR CONTROL : total result less than last position
                '
                If i_TotalResult < i_CountUrl Then
                    ' With a maximum of 50 or less, a total smaller than the URLs collected is an
                    ' error. For example, total 8 with 10 URLs gives 30410. Above 50 this check is
                    ' skipped.
                    i_ErrorCode = 30410
                    GoTo MESSAGE_ERROR
                End If
                '
                OL_Log.Log(" ... control total result less than last position")
                '
            End If
            '
            ' 
            ' - ERROR CONTROL : last position not under theorical maximum
            '
            If i_MaxMatchPosition > i_CountUrl And i_TotalResult >= i_MaxMatchPosition Then
                ' The engine claims at least i_MaxMatchPosition results but fewer URLs were
                ' gathered. For example, max 30, 20 URLs and total 1000 give 30420. A total of 25
                ' would not trigger this check.
                i_ErrorCode = 30420
            Else
                '
                OL_Log.Log(" ... control last position under theorical maximum")
                '
                '
                ' - ERROR CONTROL : last position is 0 but total is greater than 0
                '
                If i_CountUrl = 0 And i_TotalResult > 0 Then
                    ' An empty chart with a positive total also fails. Zero URLs with total 0, the
                    ' no-result case, passes.
                    i_ErrorCode = 30430
                Else
                    '
                    OL_Log.Log(" ... control null last position and total over 0")
                    '
                    OL_Log.Log(" +++ controling chart integrity success")
                    Return True
                    '
                End If
            End If
        End If
        '
MESSAGE_ERROR:
        ' The 30400, 30420 and 30430 branches arrive here by falling out of the If chain, while
        ' 30410 jumps.
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_ErrorMessage)
        OL_Log.Log(" +++ controling chart integrity error")
        Return False

        '
    End Function
    ''' <summary>
    ''' Text fallback for XmlAuditResultOutput, written to the same F_Xml path. It writes
    ''' tab-separated header lines, then one "position, tab, URL" line per chart entry kept by the
    ''' same filter as the XML report.
    ''' </summary>
    Private Function TxtAuditResultOutput() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("building txt result output file ... ")
        '
        ' file content
        '
        Dim s_Content As String
        s_Content = ""
        s_Content &= vbCrLf
        s_Content &= "AuditId" & vbTab & i_AuditId & vbCrLf
        s_Content &= "Query" & vbTab & s_Query & vbCrLf
        s_Content &= "Engine" & vbTab & s_EngineName & vbCrLf
        s_Content &= "Domain" & vbTab & s_Domain & vbCrLf
        s_Content &= "DefaultUrl" & vbTab & s_DefaultUrl & vbCrLf
        s_Content &= "MaxMatchPosition" & vbTab & i_MaxMatchPosition & vbCrLf
        s_Content &= "TotalResult" & vbTab & i_TotalResult & vbCrLf
        '
        ' chart
        '
        Dim hde_DictionaryEntry As DictionaryEntry
        For Each hde_DictionaryEntry In hd2s_Chart
            ' An entry is kept if its position is at most the maximum, or if its URL contains the
            ' domain. With max 10, a domain URL at position 14 is kept but another URL at 14 is
            ' dropped. Key -1 always passes.
            If (hde_DictionaryEntry.Key <= i_MaxMatchPosition) Or Regex.Match(hde_DictionaryEntry.Value, Regex.Escape(s_Domain)).Success Then
                s_Content &= hde_DictionaryEntry.Key & vbTab
                If Regex.Match(hde_DictionaryEntry.Value, "https?://").Success Then
                    s_Content &= hde_DictionaryEntry.Value & vbCrLf
                Else
                    s_Content &= "http://" & hde_DictionaryEntry.Value & vbCrLf
                End If
            End If
        Next
        '
        ' file output
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        ' Failure here leaves OL_Error set to 30600 and returns False to XmlAuditResultOutput,
        ' which passes that result on.
        If Not LocString.String2File(s_Content, F_Xml) Then
            i_ErrorCode = 30600
            GoTo MESSAGE_ERROR
        Else
            OL_Log.Log(" +++ building txt result output file success")
            Return True
        End If
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ building txt result output file error")
        Return False
        '
    End Function
    ''' <summary>
    ''' The StreamWriter is opened before the Try, so a failure to open F_Xml is not handled by this
    ''' method. Exceptions thrown while writing switch to TxtAuditResultOutput, which rewrites the
    ''' file as text.
    ''' </summary>
    Private Function XmlAuditResultOutput() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("building xml result output file ... ")
        '
        Dim i_ErrorCode As Integer
        Dim sw As New IO.StreamWriter(F_Xml)
        Dim xws As System.Xml.XmlWriter = Nothing
        '
        Try
            '
            ' use Xml method write
            '
            Dim xws_configuration As New System.Xml.XmlWriterSettings
            xws_configuration.Indent = True
            xws_configuration.Encoding = System.Text.Encoding.UTF8
            xws = Xml.XmlWriter.Create(sw, xws_configuration)
            ' False writes standalone="no" into the XML declaration.
            xws.WriteStartDocument(False)
            ' XmlWriter rejects comment text containing "--" or ending in "-". A domain or query
            ' like that therefore lands in the Catch and produces the text report.
            xws.WriteComment("All parsing results for '" & s_Domain & "' domain on '" & s_Query & "' query on '" & OL_Engine.GetName() & "'")
            xws.WriteStartElement("Report")
            xws.WriteElementString("AuditId", i_AuditId)
            xws.WriteElementString("Query", s_Query)
            xws.WriteElementString("Engine", s_EngineName)
            xws.WriteElementString("Domain", s_Domain)
            xws.WriteElementString("DefaultUrl", s_DefaultUrl)
            xws.WriteElementString("MaxMatchPosition", i_MaxMatchPosition)
            ' TotalResult is the first child of Chart, followed by one Item per kept entry.
            xws.WriteStartElement("Chart", Nothing)
            xws.WriteElementString("TotalResult", i_TotalResult)
            '
            ' chart
            '
            Dim hde_DictionaryEntry As DictionaryEntry
            For Each hde_DictionaryEntry In hd2s_Chart
                If (hde_DictionaryEntry.Key <= i_MaxMatchPosition) Or Regex.Match(hde_DictionaryEntry.Value, Regex.Escape(s_Domain)).Success Then
                    '
                    xws.WriteStartElement("Item", Nothing)
                    xws.WriteElementString("Position", hde_DictionaryEntry.Key)
                    If Regex.Match(hde_DictionaryEntry.Value, "https?://").Success Then
                        xws.WriteElementString("Url", hde_DictionaryEntry.Value)
                    Else
                        xws.WriteElementString("Url", "http://" & hde_DictionaryEntry.Value)
                    End If
                    xws.WriteEndElement()
                    '
                End If
            Next
            ' Closes Chart. The WriteEndElement after it closes Report.
            xws.WriteEndElement()
            '
            xws.WriteEndElement()
            xws.Flush()
            xws.Close()
            '
        Catch ex As Exception
            '
            i_ErrorCode = 30600
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            xws.Close()
            sw.Close()
            ' The fallback's result becomes this method's result, so a successful text report
            ' still counts as a successful output step.
            Return TxtAuditResultOutput()
            '
        Finally
            '
            xws.Close()
            sw.Close()
            '
        End Try
        OL_Log.Log(" +++ building xml result output file success")
        Return True
    End Function
    ''' <summary>
    ''' Overwrites F_Xml with a small Error document carrying the audit id, query, engine and the
    ''' fixed message "User Abort". It is used only by ThreadStop after the worker has been stopped.
    ''' </summary>
    Private Function XmlAuditAbortOutput() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("building xml cancel output file ... ")
        '
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        Dim sw As New IO.StreamWriter(F_Xml)
        Dim xws As System.Xml.XmlWriter = Nothing
        '
        Try
            '
            ' use Xml method write
            '
            Dim xws_configuration As New System.Xml.XmlWriterSettings
            xws_configuration.Indent = True
            xws_configuration.Encoding = System.Text.Encoding.UTF8
            xws = Xml.XmlWriter.Create(sw, xws_configuration)
            xws.WriteStartDocument(False)
            ' OL_Engine.GetName needs EngineBuild to have run. If the thread was aborted before
            ' that, the exception lands in the Catch and gives 30700.
            xws.WriteComment("Cancel for '" & s_Domain & "' domain on '" & s_Query & "' query on '" & OL_Engine.GetName() & "'")
            xws.WriteStartElement("Error")
            xws.WriteElementString("AuditId", i_AuditId)
            xws.WriteElementString("Query", s_Query)
            xws.WriteElementString("Engine", s_EngineName)
            xws.WriteElementString("Message", "User Abort")
            xws.WriteEndElement()
            xws.Flush()
            xws.Close()
            '
        Catch ex As Exception
            '
            i_ErrorCode = 30700
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            GoTo MESSAGE_ERROR
            '
        Finally
            '
            xws.Close()
            sw.Close()
            '
        End Try
        OL_Log.Log(" +++ building xml cancel output file success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ building xml cancel output file error")
        Return False
    End Function
    ''' <summary>
    ''' Appends the credentials, engine and audit id as query parameters, then posts the file up to
    ''' three times. A WebException gives 30800 and a response that fails HttpControl gives 30810.
    ''' The code of the last failed attempt is the one recorded.
    ''' </summary>
    Private Function UploadXmlAuditResult(ByVal is_Url As String, ByVal iF_Content As String) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        '
        Const _UPLOAD_ERROR_MAX_ATTEMPT As Integer = 3
        '
        OL_Log.Log("uploading xml audit results " & is_Url & " ... ")
        '
        is_Url &= "?out_login=" & Uri.EscapeDataString(OL_Key.GetLogin)
        is_Url &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword)
        is_Url &= "&out_engine=" & GetEngineName()
        is_Url &= "&out_audit_id=" & GetAuditId()
        '
        Dim s_UrlLog As String
        ' Keeps the password out of the log. For example, "...&out_password=abc&out_engine=X" is
        ' logged as "...&out_password=***&out_engine=X".
        s_UrlLog = Regex.Replace(is_Url, "out_password=[^&]*", "out_password=***")
        '
        Dim i_UploadErrorAttempt As Integer
        i_UploadErrorAttempt = 0
        '
        Dim iab_Response As Byte()
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Do
            ' Attempts 1 and 2 retry after a failure. A failure on attempt 3 jumps to the error
            ' tail.
            i_UploadErrorAttempt += 1
            OL_Log.Log(" ... try (" & i_UploadErrorAttempt & ") to upload '" & iF_Content & "'  xml audit results to '" & s_UrlLog & "' ... ")
            '
            '
            Try
                '
                Dim _HttpPost As New Net.WebClient
                _HttpPost.Headers.Add("Content-Type", "text/xml")
                _HttpPost.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                ' Only WebException is caught below. Any other exception from WebClient ends this
                ' method without an error code.
                iab_Response = _HttpPost.UploadFile(is_Url, "POST", iF_Content)
                '
            Catch ex As Net.WebException
                '
                i_ErrorCode = 30800
                OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
                GoTo ATTEMPT_FAILED
                '
            End Try
            '
            ' parsing response for error control.
            '
            If Not HttpControl(iab_Response, i_AuditId) Then
                i_ErrorCode = 30810
            Else
                '
                OL_Log.Log(" +++ uploading xml audit results " & s_UrlLog & " success")
                Return True
                '
            End If
            '
ATTEMPT_FAILED:
            '
            If i_UploadErrorAttempt >= _UPLOAD_ERROR_MAX_ATTEMPT Then
                GoTo MESSAGE_ERROR
            Else
                OL_Log.Log(" ... try again ...")
            End If
            ': RETRY
        Loop
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ uploading xml audit results " & s_UrlLog & " error")
        Return False
    End Function
    ''' <summary>
    ''' Same flow as UploadXmlAuditResult, but it sends the cancel report with out_is_error=1 and
    ''' uses codes 30900 and 30910.
    ''' </summary>
    Private Function UploadXmlAuditAbort(ByVal is_Url As String, ByVal iF_Content As String) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        '
        Const _UPLOAD_ERROR_MAX_ATTEMPT As Integer = 3
        '
        OL_Log.Log("uploading xml audit abort " & is_Url & " ... ")
        '
        is_Url &= "?out_login=" & Uri.EscapeDataString(OL_Key.GetLogin)
        is_Url &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword)
        is_Url &= "&out_engine=" & GetEngineName()
        is_Url &= "&out_audit_id=" & GetAuditId() & "&out_is_error=" & 1
        '
        Dim s_UrlLog As String
        s_UrlLog = Regex.Replace(is_Url, "out_password=[^&]*", "out_password=***")
        '
        Dim i_UploadErrorAttempt As Integer
        i_UploadErrorAttempt = 0
        '
        Dim iab_Response As Byte()
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Do
            i_UploadErrorAttempt += 1
            OL_Log.Log(" ... try (" & i_UploadErrorAttempt & ") to upload '" & iF_Content & "' xml audit cancel to '" & s_UrlLog & "' ... ")
            '
            '
            Try
                '
                Dim _HttpPost As New Net.WebClient
                _HttpPost.Headers.Add("Content-Type", "text/xml")
                _HttpPost.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                iab_Response = _HttpPost.UploadFile(is_Url, "POST", iF_Content)
                '
            Catch ex As Net.WebException
                '
                i_ErrorCode = 30900
                OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
                GoTo ATTEMPT_FAILED
                '
            End Try
            '
            ' parsing response for error control.
            '
            If Not HttpControl(iab_Response, i_AuditId) Then
                i_ErrorCode = 30910
            Else
                '
                OL_Log.Log(" +++ uploading xml audit abort " & s_UrlLog & " success")
                Return True
                '
            End If
            '
ATTEMPT_FAILED:
            '
            If i_UploadErrorAttempt >= _UPLOAD_ERROR_MAX_ATTEMPT Then
                GoTo MESSAGE_ERROR
            Else
                OL_Log.Log(" ... try again ...")
            End If
            ': RETRY
        Loop
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ uploading xml audit abort " & s_UrlLog & " error")
        Return False
    End Function
    ''' <summary>
    ''' Copies F_Log to the .error path in D_Tmp, then posts that copy up to three times with the
    ''' error code and failed step name added to the URL. Log lines written after the copy are not
    ''' in the uploaded file.
    ''' </summary>
    Private Function UploadLogAuditError(ByVal is_Url As String, ByVal iF_Content As String) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        '
        Const _UPLOAD_ERROR_MAX_ATTEMPT As Integer = 3
        '
        OL_Log.Log("uploading xml audit error " & is_Url & " ... ")

        '
        ' local file copy in tmp anyway
        '
        Dim iab_Response As Byte()
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        Dim s_UrlLog As String
        Dim iF_LogCopy As String
        ' For example, D_Log/12___X.log becomes D_Log/12___X.error and then D_Tmp/12___X.error,
        ' which equals F_LogError.
        iF_LogCopy = Regex.Replace(iF_Content, "log$", "error")
        iF_LogCopy = Regex.Replace(iF_LogCopy, "^" & Regex.Escape(D_Log), D_Tmp)
        s_UrlLog = is_Url
        '
        Try
            ' File.Copy without overwrite throws if the copy already exists, for instance from an
            ' earlier failed run that CleanFS did not remove. That gives 31000, and nothing is
            ' uploaded.
            System.IO.File.Copy(iF_Content, iF_LogCopy)
            OL_Log.Log(" ... local copy '" & iF_Content & "' to '" & iF_LogCopy & "'")
        Catch ex As Exception
            '
            i_ErrorCode = 31000
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            GoTo MESSAGE_ERROR
            '
        End Try
        '
        is_Url &= "?out_login=" & Uri.EscapeDataString(OL_Key.GetLogin)
        is_Url &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword)
        is_Url &= "&out_engine=" & GetEngineName()
        is_Url &= "&out_audit_id=" & GetAuditId() & "&out_is_error=" & 1
        ' OL_Error is read before this method records any error of its own, so it carries the
        ' state left by the step that failed.
        is_Url &= "&out_error_code=" & OL_Error.GetErrorCode()
        is_Url &= "&out_error_type=" & Me.s_ErrorType
        ' Cleared once it is in the URL, so a later error path starts without the old step name.
        Me.s_ErrorType = ""
        '
        s_UrlLog = Regex.Replace(is_Url, "out_password=[^&]*", "out_password=***")
        '
        Dim i_UploadErrorAttempt As Integer
        i_UploadErrorAttempt = 0
        '
        '
        Do
            '
            i_UploadErrorAttempt += 1
            OL_Log.Log(" ... try (" & i_UploadErrorAttempt & ") to upload '" & iF_LogCopy & "'  xml audit error to '" & s_UrlLog & "' ... ")
            '
            '
            Try
                '
                Dim _HttpPost As New Net.WebClient
                _HttpPost.Headers.Add("Content-Type", "text/xml")
                _HttpPost.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                ' The snapshot copy is uploaded rather than the live log, which keeps receiving
                ' lines while the upload runs.
                iab_Response = _HttpPost.UploadFile(is_Url, "POST", iF_LogCopy)
                '
            Catch ex As Net.WebException
                '
                i_ErrorCode = 31010
                OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
                GoTo ATTEMPT_FAILED
                '
            End Try
            '
            OL_Log.Log(" ... upload done")
            ' parsing response for error control.
            '
            If Not HttpControl(iab_Response, i_AuditId) Then
                '
                ' response error
                i_ErrorCode = 31020
                '
            Else
                '
                '
                ' delete local log copy file
                '
                Try
                    '
                    OL_Log.Log(" ... delete local log file copy '" & iF_LogCopy & "'")
                    '
                Catch ex As Exception
                    '
                    OL_Log.Log(" ... unable to perform local log file copy '" & iF_LogCopy & "' delete")
                    OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString())
                    '
                End Try
                '
                OL_Log.Log(" +++ uploading xml audit error " & iF_LogCopy & " success")
                Return True
                '
            End If
            '
ATTEMPT_FAILED:
            '
            If i_UploadErrorAttempt >= _UPLOAD_ERROR_MAX_ATTEMPT Then
                GoTo MESSAGE_ERROR
            Else
                OL_Log.Log(" ... try again ...")
            End If
            '
            ': RETRY
        Loop
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ uploading xml audit error " & s_UrlLog & " error")
        Return False

    End Function
    '
    Private Function HttpUpdateEngine() As Boolean
        '
        OL_Error.SetErrorFlag(False)
        ' Downloads the encrypted config from GetEngineUrl for this engine and writes the text as
        ' received over F_EngineConfig. EngineBuild then decrypts it.
        OL_Log.Log("updating engine by http ...")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        ' download 
        '
        '
        Dim s_EngineUrl As String
        s_EngineUrl = GetEngineUrl(s_EngineName)
        '
        Dim s_HtmlContent As String
        s_HtmlContent = ""
        '
        OL_Log.Log(" ... http get updated and encrypted engine config file '" & s_EngineUrl & "' ...")
        If Not HttpGetEngine(s_EngineUrl, s_HtmlContent) Then
            i_ErrorCode = 31100
            GoTo MESSAGE_ERROR
        End If
        '
        ' inject content on hard disk
        '
        OL_Log.Log(" ... dump on hard disk updated and encrypted engine file list '" & GetEngineListFile() & "' ...")
        ' A failure to write gives 31110. The earlier download step may have left its own code in
        ' OL_Error before that.
        If Not LocString.String2File(s_HtmlContent, F_EngineConfig) Then
            '
            ' result output error
            '
            i_ErrorCode = 31110
            '
            GoTo MESSAGE_ERROR
        End If
        '
        '
        OL_Log.Log(" +++ updating engine by http success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ updating engine by http error")
        Return False
    End Function
    ''' <summary>
    ''' Makes a single attempt with a 30 second timeout and reads the body as UTF-8 into the ByRef
    ''' argument. The catches are tried in order: a timeout gives 31200, an HTTP status error gives
    ''' 31210 with the status logged, and any other WebException gives 31220.
    ''' </summary>
    Private Function HttpGetEngine(ByVal is_Url As String, ByRef is_HtmlContent As String) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("downloading engine data by http get '" & is_Url & "' ...")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Try
            '
            Dim objHttpRequest As System.Net.HttpWebRequest
            objHttpRequest = Net.HttpWebRequest.Create(is_Url)
            objHttpRequest.Timeout = 30000
            Dim objHttpResponse As Net.HttpWebResponse
            objHttpResponse = objHttpRequest.GetResponse
            Dim sm_ResponseData As System.IO.Stream
            sm_ResponseData = objHttpResponse.GetResponseStream
            Dim cr_Reader As System.IO.StreamReader
            cr_Reader = New IO.StreamReader(sm_ResponseData, System.Text.Encoding.UTF8)
            is_HtmlContent = LocString.StreamReader2String(cr_Reader)
            cr_Reader.Close()
            objHttpResponse.Close()
            '
        Catch ex As System.Net.WebException When ex.Status = Net.WebExceptionStatus.Timeout
            i_ErrorCode = 31200
            GoTo MESSAGE_ERROR
        Catch ex As System.Net.WebException When ex.Status = Net.WebExceptionStatus.ProtocolError
            Dim i_HttpProtocolErrorCode As Integer
            Dim s_HttpProtocolErrorDescription As String
            ' For ProtocolError, ex.Response carries the server's response. Its status is read,
            ' and the response is closed before the jump.
            i_HttpProtocolErrorCode = CType(ex.Response, Net.HttpWebResponse).StatusCode
            s_HttpProtocolErrorDescription = CType(ex.Response, Net.HttpWebResponse).StatusDescription
            ex.Response.Close()
            OL_Log.Log(" ... *** WARNING *** http get '" & is_Url & "' protocol error '" & i_HttpProtocolErrorCode & "' '" & s_HttpProtocolErrorDescription & "'")
            i_ErrorCode = 31210
            GoTo MESSAGE_ERROR
        Catch ex As System.Net.WebException
            OL_Log.Log(" ... *** WARNING *** Exception : '" & ex.Message & "'")
            i_ErrorCode = 31220
            GoTo MESSAGE_ERROR
        End Try
        '
        OL_Log.Log(" +++ downloading engine data by http get '" & is_Url & "' success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ downloading engine data by http get '" & is_Url & "' error")
        Return False
    End Function
    ''' <summary>
    ''' Fetches one result page with up to three attempts and a 10 second timeout. It decodes with
    ''' the engine's code page and returns the page text through the ByRef argument. On failure that
    ''' argument keeps the text of the previous page.
    ''' </summary>
    Private Function HttpGetChart(ByVal is_Url As String, ByRef is_HtmlContent As String) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("chart querying by http get '" & is_Url & "' ...")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        Dim i_Attempt As Integer
        i_Attempt = 0
        '
        Do
            '
            i_Attempt += 1
            OL_Log.Log(" ... try (" & i_Attempt & ") " & is_Url & "' ... ")
            '
            '
            Try
                '
                Dim objHttpRequest As System.Net.HttpWebRequest
                objHttpRequest = Net.HttpWebRequest.Create(is_Url)
                objHttpRequest.Timeout = 10000
                Dim objHttpResponse As Net.HttpWebResponse
                objHttpResponse = objHttpRequest.GetResponse
                Dim sm_ResponseData As System.IO.Stream
                sm_ResponseData = objHttpResponse.GetResponseStream
                Dim cr_Reader As System.IO.StreamReader
                ' The engine supplies the encoding, because result pages are not assumed to be
                ' UTF-8.
                cr_Reader = New IO.StreamReader(sm_ResponseData, System.Text.Encoding.GetEncoding(OL_Engine.GetEncodingPage))
                is_HtmlContent = LocString.StreamReader2String(cr_Reader)
                cr_Reader.Close()
                objHttpResponse.Close()
                '
            Catch ex As System.Net.WebException When ex.Status = Net.WebExceptionStatus.Timeout
                i_ErrorCode = 31300
                GoTo ATTEMPT_FAILED
            Catch ex As System.Net.WebException When ex.Status = Net.WebExceptionStatus.ProtocolError
                '
                Dim i_HttpProtocolErrorCode As Integer
                Dim s_HttpProtocolErrorDescription As String
                i_HttpProtocolErrorCode = CType(ex.Response, Net.HttpWebResponse).StatusCode
                s_HttpProtocolErrorDescription = CType(ex.Response, Net.HttpWebResponse).StatusDescription
                ex.Response.Close()
                OL_Log.Log(" ... http protocol error '" & i_HttpProtocolErrorCode & "' '" & s_HttpProtocolErrorDescription & "'")
                i_ErrorCode = 31310
                GoTo ATTEMPT_FAILED
                '
            Catch ex As Net.WebException
                '
                OL_Log.Log(" ... *** WARNING *** Exception ; '" & ex.Message & "'")
                i_ErrorCode = 31320
                GoTo ATTEMPT_FAILED
                '
            End Try
            '
            OL_Log.Log(" +++ chart querying by http get '" & is_Url & "' success")
            Return True
            '
ATTEMPT_FAILED:
            '
            If i_Attempt >= 3 Then
                GoTo MESSAGE_ERROR
            Else
                OL_Log.Log(" ... try again ...")
            End If
            ': RETRY
        Loop
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ chart querying by http get '" & is_Url & "' error")
        Return False
    End Function
    ''' <summary>
    ''' Checks a server reply after an upload. The reply is decoded as ASCII, and the first
    ''' "___AuditId=&lt;digits&gt;___" marker, matched without regard to case, must carry this
    ''' audit's id. A missing marker gives 31600 and a different id gives 31610.
    ''' </summary>
    Private Function HttpControl(ByRef iab_Response As Byte(), ByVal i_AuditId As Integer) As Boolean
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("controling http upload status ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Dim s_HtmlContent As String
        s_HtmlContent = System.Text.Encoding.ASCII.GetString(iab_Response, 0, iab_Response.Length)
        OL_Log.Log(" ... ===> HTML CONTENT <===")
        OL_Log.Log(" ... " & s_HtmlContent)
        OL_Log.Log(" ... ======================")
        '
        Dim MT_HttpOut As Match
        MT_HttpOut = Regex.Match(s_HtmlContent, "___AuditId=(\d+)___", RegexOptions.IgnoreCase)
        '
        If Not MT_HttpOut.Success Then
            i_ErrorCode = 31600
            GoTo MESSAGE_ERROR
        ElseIf MT_HttpOut.Groups.Item(1).Value <> i_AuditId Then
            OL_Log.Log(" ... matched '" & MT_HttpOut.Groups.Item(1).Value & "'")
            OL_Log.Log(" ... AuditId '" & i_AuditId & "'")
            i_ErrorCode = 31610
            GoTo MESSAGE_ERROR
        Else
            '
            OL_Log.Log(" +++ controling http upload status success")
            Return True
            '
        End If
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ controling http upload status error")
        Return False
        '
    End Function
    ''' <summary>
    ''' Starts a new worker only when the current thread is not alive. While a run is in progress
    ''' this returns True without starting anything. A new Thread is built each time because a
    ''' finished Thread cannot be started again.
    ''' </summary>
    Public Function ThreadStart() As Boolean
        '
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("starting engine thread process ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        Try
            ' The Thread made in the constructor is never started itself. It only lets the first
            ' IsAlive check here return False.
            If O_TThread.IsAlive() = False Then
                O_TThread = New System.Threading.Thread(AddressOf ThreadWork)
                '
                O_TThread.Start()
                '
            End If
        Catch ex As Exception
            i_ErrorCode = 40100
            OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString)
            GoTo MESSAGE_ERROR
        End Try
        '
        OL_Log.Log(" +++ starting engine thread process success")
        Return True
        '
MESSAGE_ERROR:
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" ... *** ERROR *** " & s_Version & "-" & i_ErrorCode & " : " & s_ErrorMessage)
        OL_Log.Log(" +++ starting engine thread process error")
        Return False
        '
    End Function
    ''' <summary>
    ''' If the worker is alive, this aborts it and waits for it to end. It then writes the cancel
    ''' report and uploads it to the cancel URL. If no worker is alive, it returns True and sends
    ''' nothing.
    ''' </summary>
    Public Function ThreadStop() As Boolean
        '
        '
        OL_Error.SetErrorFlag(False)
        OL_Log.Log("aborting engine thread process ... ")
        '
        Dim i_ErrorCode As Integer
        Dim s_ErrorMessage As String
        '
        If O_TThread.IsAlive = True Then
            O_TThread.Abort()
            ' Join makes sure the worker has stopped before F_Xml is rewritten, so the two cannot
            ' write that file at the same time.
            O_TThread.Join()
            OL_Log.Log(" ... ---> '" & Me.s_EngineName & "' thread abort <--- ")
            '
            ' output canceled xml audit result
            '
            If Not XmlAuditAbortOutput() Then
                MbError(Me, "XmlAuditAbortOutput", s_EngineName, OL_Error, OL_Log)
                GoTo MESSAGE_ERROR
            End If
            '
            ' upload xml canceled audit results
            '
            If Not UploadXmlAuditAbort(GetAuditCancelUrl, F_Xml) Then
                MbError(Me, "UploadXmlAuditAbort", s_EngineName, OL_Error, OL_Log)
                GoTo MESSAGE_ERROR
            End If
            '
        End If

        '
        OL_Log.Log(" +++ aborting engine thread process success")
        Return True
        '
MESSAGE_ERROR:
        ' The failed output or upload has set its own error; that one is kept.
        If i_ErrorCode = 0 Then i_ErrorCode = OL_Error.GetErrorCode()
        s_ErrorMessage = GetString(Me, i_ErrorCode)
        OL_Error.SetError(True, i_ErrorCode, s_ErrorMessage)
        OL_Log.Log(" +++ aborting engine thread process error")
        Return False
        '
    End Function
    ''' <summary>
    ''' Deletes the .error log copy if present. If the parser log exists, it also deletes the report
    ''' file and removes the log through OL_Log.Remove. Messages go to the global log because the
    ''' parser's own log is being removed.
    ''' </summary>
    Public Sub CleanFS()
        '
        [Global].OL_Log.Log("cleaning  " & Me.s_EngineName & " FS... ")
        If (System.IO.File.Exists(F_LogError)) Then
            Try
                System.IO.File.Delete(F_LogError)
                [Global].OL_Log.Log(" ... delete '" & F_LogError & "' log error file")
            Catch ex As Exception
                [Global].OL_Log.Log(" ... WARNING exception : " & ex.Message)
            End Try
        End If
        '
        If (System.IO.File.Exists(F_Log)) Then
            '
            ' log file destroy .
            Try
                ' File.Delete does not throw for a missing file, so this only fails on access
                ' problems, which are logged and skipped.
                System.IO.File.Delete(F_Xml)
                [Global].OL_Log.Log(" ... delete '" & F_Xml & "' local xml audit result file")
            Catch ex As Exception
                [Global].OL_Log.Log(" ... WARNING exception : " & ex.Message)
            End Try
            '
            [Global].OL_Log.Log(" ... delete LocParser log file '" & F_Log & "'")
            ' This runs after F_Xml is deleted, and only when F_Log exists, so an absent log also
            ' leaves F_Xml in place.
            OL_Log.Remove()
            '
        End If
        [Global].OL_Log.Log(" +++ cleaning  " & Me.s_EngineName & " FS done")
    End Sub
    '
End Class
