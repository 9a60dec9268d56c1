Partial Class WaitingForm
	Inherits System.Windows.Forms.Form

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WaitingForm))
		Me.txt = New System.Windows.Forms.TextBox
		Me.SuspendLayout()
		'
		'txt
		'
		Me.txt.BackColor = System.Drawing.SystemColors.Control
		Me.txt.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.txt.Dock = System.Windows.Forms.DockStyle.Fill
		Me.txt.Location = New System.Drawing.Point(0, 0)
		Me.txt.Margin = New System.Windows.Forms.Padding(10)
		Me.txt.Multiline = True
		Me.txt.Name = "txt"
		Me.txt.ReadOnly = True
		Me.txt.Size = New System.Drawing.Size(675, 44)
		Me.txt.TabIndex = 0
		Me.txt.TabStop = False
		Me.txt.Text = "Please send the email and ensure it is sent before continuing your work in JOIN." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Go to the Send/Receive menu and click [Send All] to ensure the email is sent immedia" & _
        "tely."
		Me.txt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'WaitingForm
		'
		Me.ClientSize = New System.Drawing.Size(675, 44)
		Me.ControlBox = False
		Me.Controls.Add(Me.txt)
		Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "WaitingForm"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Text = "Waiting ..."
		Me.TopMost = True
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents txt As System.Windows.Forms.TextBox
End Class
