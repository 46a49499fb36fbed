Partial Public Class IhmDbUpdate
	Inherits System.Windows.Forms.Form

	Private WithEvents OPb_Image As PictureBox
	Private WithEvents OBt_Ok As Button
	Private WithEvents OLb_OldVersionVal As Label
	Private WithEvents OLb_NewVersionVal As Label
	Private WithEvents OLb_Message As Label
	Private WithEvents OLb_Seperator As Label
	Private OC_Components As System.ComponentModel.Container

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (OC_Components Is Nothing) Then
				OC_Components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

#Region "Windows Form Designer generated code"

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.OPb_Image = New System.Windows.Forms.PictureBox
		Me.OLb_Message = New System.Windows.Forms.Label
		Me.OLb_OldVersionVal = New System.Windows.Forms.Label
		Me.OLb_Seperator = New System.Windows.Forms.Label
		Me.OLb_NewVersionVal = New System.Windows.Forms.Label
		Me.OBt_Ok = New System.Windows.Forms.Button
		CType(Me.OPb_Image, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'OPb_Image
		'
		Me.OPb_Image.Name = "OPb_Image"
		Me.OPb_Image.Location = New System.Drawing.Point(0, 10)
		Me.OPb_Image.Size = New System.Drawing.Size(500, 80)
		Me.OPb_Image.BackColor = System.Drawing.SystemColors.Desktop
		Me.OPb_Image.Margin = New System.Windows.Forms.Padding(0)
		'
		'OLb_Message
		'
		Me.OLb_Message.Name = "OLb_Message"
		Me.OLb_Message.Location = New System.Drawing.Point(40, 100)
		Me.OLb_Message.Size = New System.Drawing.Size(115, 14)
		Me.OLb_Message.AutoSize = True
		Me.OLb_Message.BackColor = System.Drawing.SystemColors.Window
		Me.OLb_Message.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OLb_Message.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.OLb_Message.Text = Me.s_Message
		'
		'OLb_OldVersionVal
		'
		Me.OLb_OldVersionVal.AutoSize = True
		Me.OLb_OldVersionVal.Location = New System.Drawing.Point(185, 160)
		Me.OLb_OldVersionVal.Name = "OLb_OldVersionVal"
		Me.OLb_OldVersionVal.Size = New System.Drawing.Size(31, 14)
		Me.OLb_OldVersionVal.TabIndex = 4
		Me.OLb_OldVersionVal.Text = CStr(s_Version)
		'
		'OLb_Seperator
		'
		Me.OLb_Seperator.AutoSize = True
		Me.OLb_Seperator.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OLb_Seperator.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.OLb_Seperator.Location = New System.Drawing.Point(255, 160)
		Me.OLb_Seperator.Name = "OLb_Seperator"
		Me.OLb_Seperator.Size = New System.Drawing.Size(30, 16)
		Me.OLb_Seperator.TabIndex = 7
		Me.OLb_Seperator.Text = "=>"
		Me.OLb_Seperator.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'OLb_NewVersionVal
		'
		Me.OLb_NewVersionVal.AutoSize = True
		Me.OLb_NewVersionVal.Location = New System.Drawing.Point(325, 160)
		Me.OLb_NewVersionVal.Name = "OLb_NewVersionVal"
		Me.OLb_NewVersionVal.Size = New System.Drawing.Size(28, 14)
		Me.OLb_NewVersionVal.TabIndex = 5
		Me.OLb_NewVersionVal.Text = CStr(s_CurrentVersion)
		'
		'OBt_Ok
		'
		Me.OBt_Ok.Location = New System.Drawing.Point(210, 190)
		Me.OBt_Ok.Name = "OBt_Ok"
		Me.OBt_Ok.Size = New System.Drawing.Size(80, 25)
		Me.OBt_Ok.TabIndex = 1
		Me.OBt_Ok.Text = "Ok"
		Me.OBt_Ok.UseVisualStyleBackColor = True
		'
		'DbUpdate
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(492, 223)
		Me.Controls.Add(Me.OPb_Image)
		Me.Controls.Add(Me.OLb_Message)
		Me.Controls.Add(Me.OLb_OldVersionVal)
		Me.Controls.Add(Me.OLb_Seperator)
		Me.Controls.Add(Me.OLb_NewVersionVal)
		Me.Controls.Add(Me.OBt_Ok)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Name = "DbUpdate"
		Me.Text = "Mise à jour"
		CType(Me.OPb_Image, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

#End Region

End Class
