' Dialog that keeps the message given at construction, opens centred on its parent and closes on
' Ok.
Partial Public Class IhmDbUpdate

	Private s_Message As String							' message that is to be displayed

	Public Sub New(ByVal is_Message As String)
		s_Message = is_Message
		InitializeComponent()
		' CenterParent applies when the form is shown modally, as with ShowDialog.
		Me.StartPosition = FormStartPosition.CenterParent
	End Sub

	Private Sub OBt_Ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Ok.Click
		Close()
	End Sub
End Class
