' Test helpers: the run folder (the test output folder, where the build put conf/, lang/, img/, log/
' and data/), the server stand-in started from it, and the closing of dialogs and message boxes.
Imports System.IO
Imports System.Reflection

Public Module RunFolder

  Private O_Server As Diagnostics.Process
  Public ls_BoxTitle As New List(Of String)

  ' Called first by every test class: nothing of the program is touched before the working folder
  ' is the run folder and the stand-in answers.
  Public Sub Prepare()
    If O_Server Is Nothing Then
      Environment.CurrentDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
      For Each D_Old As String In {"stub/store", "tmp", "log"}
        If Directory.Exists(D_Old) Then Directory.Delete(D_Old, True)
      Next
      Directory.CreateDirectory("log")
      O_Server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", "SeoServer.exe") With {.UseShellExecute = False})
      AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() O_Server.Kill()
      Dim s_Page As String = ""
      For i As Integer = 1 To 100
        If LocHttp.HttpGetPage("http://localhost:18931/data/engine.dat", s_Page) Then Exit For
        Threading.Thread.Sleep(100)
      Next
    End If
    For Each F_Conf As String In {GetAccountFile(), GetAuditFile(), GetHistoryFile()}
      File.Delete(F_Conf)
    Next
    For Each O_Form As Form In Application.OpenForms.Cast(Of Form).ToList()
      O_Form.Dispose()
    Next
    OL_Key = Nothing
    OL_Audit = New LocAudit()
    OL_History = New LocHistory()
    ls_BoxTitle.Clear()
    lO_Pending.Clear()
    If O_Timer Is Nothing Then
      O_Timer = New Timer With {.Interval = 50}
      AddHandler O_Timer.Tick, Sub() Answer()
      O_Timer.Start()
    End If
  End Sub

  ' A control or field of a form, found by its name whatever its access.
  Public Function Ctl(ByVal iO_Object As Object, ByVal is_Name As String) As Object
    Dim O_Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Dim O_Property As PropertyInfo = iO_Object.GetType().GetProperty(is_Name, O_Flags)
    If O_Property IsNot Nothing Then Return O_Property.GetValue(iO_Object)
    Return iO_Object.GetType().GetField(is_Name, O_Flags).GetValue(iO_Object)
  End Function

  Public Sub Click(ByVal iO_Form As Form, ByVal is_Button As String)
    CType(Ctl(iO_Form, is_Button), Button).PerformClick()
  End Sub

  ' The main window's buttons, left to right.
  Public ReadOnly as_Button As String() = {"Key", "Audit", "Start", "Stop", "Lang", "Help", "About", "Close"}

  ' Checks that exactly the buttons named (Key, Audit, ...) are on.
  Public Sub AssertButtons(ByVal iO_Main As IhmMain, ByVal is_On As String)
    For Each s_Button As String In as_Button
      Assert.True(is_On.Split(" "c).Contains(s_Button) = Ctl(iO_Main, "OPB_" & s_Button).Enabled, s_Button)
    Next
  End Sub

  ' The main window as the program opens it.
  Public Function NewMain() As IhmMain
    Dim O_Main As New IhmMain()
    O_Main.Show()
    Application.DoEvents()
    Return O_Main
  End Function

  ' The address the embedded browser was last sent to, and its post data.
  Public Function Browser(ByVal iO_Main As IhmMain) As AxSHDocVw.AxWebBrowser
    Return Ctl(iO_Main, "O_IEWebBrowser")
  End Function

  ' Answers the modal forms from a timer on this thread, which ticks while a modal form or WaitFor
  ' pumps the messages: a message box is closed and its title kept in ls_BoxTitle, and the next
  ' dialog of the type each OnDialog names gets its action.
  Private O_Timer As Timer
  Private lO_Pending As New List(Of KeyValuePair(Of Type, Action(Of Form)))

  Private Sub Answer()
    For Each O_Form As Form In Application.OpenForms.Cast(Of Form).ToList()
      ' Mono's finalizer of an undisposed form that had an owner (a message box over a dialog)
      ' lays out the owner, whose fonts may be finalized already, and the process dies.
      GC.SuppressFinalize(O_Form)
      If O_Form.Modal AndAlso O_Form.Visible AndAlso O_Form.GetType().Name = "MessageBoxForm" Then
        ls_BoxTitle.Add(O_Form.Text)
        O_Form.Close()
      ElseIf O_Form.Modal AndAlso O_Form.Visible AndAlso lO_Pending.Count > 0 AndAlso lO_Pending(0).Key.IsInstanceOfType(O_Form) Then
        ' posted, not run in the tick, so that the timer ticks again for what the action opens
        O_Form.BeginInvoke(lO_Pending(0).Value, O_Form)
        lO_Pending.RemoveAt(0)
      End If
    Next
  End Sub

  Public Sub OnDialog(Of T As Form)(ByVal iO_Action As Action(Of T))
    lO_Pending.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(O_Form) iO_Action(O_Form)))
  End Sub

  ' Pumps the window messages until the condition holds or the seconds run out.
  Public Function WaitFor(ByVal iO_Condition As Func(Of Boolean), Optional ByVal ii_Seconds As Integer = 60) As Boolean
    Dim O_End As DateTime = DateTime.Now.AddSeconds(ii_Seconds)
    While Not iO_Condition() And DateTime.Now < O_End
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    End While
    Return iO_Condition()
  End Function

End Module
