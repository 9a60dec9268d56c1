Partial Class frmMain
		Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
				If disposing AndAlso components IsNot Nothing Then
						components.Dispose()
				End If
				MyBase.Dispose(disposing)
		End Sub
		Friend WithEvents lblStatus As System.Windows.Forms.Label
		Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
		Friend WithEvents pbDornenoBol As System.Windows.Forms.PictureBox
		Friend WithEvents tmrTimer As System.Windows.Forms.Timer
		Friend WithEvents pnlBorder As System.Windows.Forms.Panel
		Friend WithEvents LabelProgPercentge As System.Windows.Forms.Label

	'Required by the Windows Form Designer
		Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
				Me.components = New System.ComponentModel.Container()
				Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
				Me.lblStatus = New System.Windows.Forms.Label()
				Me.pbProgress = New System.Windows.Forms.ProgressBar()
				Me.pbDornenoBol = New System.Windows.Forms.PictureBox()
				Me.tmrTimer = New System.Windows.Forms.Timer(Me.components)
				Me.pnlBorder = New System.Windows.Forms.Panel()
				Me.LabelProgPercentge = New System.Windows.Forms.Label()
				Me.pnlBorder.SuspendLayout
				Me.SuspendLayout
				'
				'lblStatus
				'
				Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
									Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
				Me.lblStatus.BackColor = System.Drawing.Color.Transparent
				Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
				Me.lblStatus.Location = New System.Drawing.Point(64, 8)
				Me.lblStatus.Name = "lblStatus"
				Me.lblStatus.Size = New System.Drawing.Size(371, 16)
				Me.lblStatus.TabIndex = 6
				Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.BottomLeft
				'
				'pbProgress
				'
				Me.pbProgress.Location = New System.Drawing.Point(64, 32)
				Me.pbProgress.Name = "pbProgress"
				Me.pbProgress.Size = New System.Drawing.Size(325, 8)
				Me.pbProgress.TabIndex = 5
				'
				'pbDornenoBol
				'
				Me.pbDornenoBol.BackColor = System.Drawing.Color.Transparent
				Me.pbDornenoBol.Image = CType(resources.GetObject("pbDornenoBol.Image"),System.Drawing.Image)
				Me.pbDornenoBol.Location = New System.Drawing.Point(16, 24)
				Me.pbDornenoBol.Name = "pbDornenoBol"
				Me.pbDornenoBol.Size = New System.Drawing.Size(33, 20)
				Me.pbDornenoBol.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
				Me.pbDornenoBol.TabIndex = 7
				Me.pbDornenoBol.TabStop = false
				'
				'tmrTimer
				'
				Me.tmrTimer.Enabled = true
				Me.tmrTimer.Interval = 500
				'
				'pnlBorder
				'
				Me.pnlBorder.BackColor = System.Drawing.Color.Transparent
				Me.pnlBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
				Me.pnlBorder.Controls.Add(Me.LabelProgPercentge)
				Me.pnlBorder.Controls.Add(Me.pbProgress)
				Me.pnlBorder.Controls.Add(Me.lblStatus)
				Me.pnlBorder.Controls.Add(Me.pbDornenoBol)
				Me.pnlBorder.Dock = System.Windows.Forms.DockStyle.Fill
				Me.pnlBorder.Location = New System.Drawing.Point(0, 0)
				Me.pnlBorder.Name = "pnlBorder"
				Me.pnlBorder.Size = New System.Drawing.Size(455, 61)
				Me.pnlBorder.TabIndex = 8
				'
				'LabelProgPercentge
				'
				Me.LabelProgPercentge.Font = New System.Drawing.Font("Tahoma", 9!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
				Me.LabelProgPercentge.ForeColor = System.Drawing.Color.FromArgb(CType(CType(52,Byte),Integer), CType(CType(183,Byte),Integer), CType(CType(219,Byte),Integer))
				Me.LabelProgPercentge.Location = New System.Drawing.Point(400, 24)
				Me.LabelProgPercentge.Name = "LabelProgPercentge"
				Me.LabelProgPercentge.Size = New System.Drawing.Size(40, 24)
				Me.LabelProgPercentge.TabIndex = 8
				Me.LabelProgPercentge.Text = "0"
				Me.LabelProgPercentge.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
				'
				'frmMain
				'
				Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
				Me.BackColor = System.Drawing.Color.White
				Me.ClientSize = New System.Drawing.Size(455, 61)
				Me.Controls.Add(Me.pnlBorder)
				Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
				Me.MaximizeBox = false
				Me.MinimizeBox = false
				Me.Name = "frmMain"
				Me.ShowInTaskbar = false
				Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
				Me.Text = "DDMerge .NET"
				Me.pnlBorder.ResumeLayout(false)
				Me.ResumeLayout(false)

		End Sub

End Class
