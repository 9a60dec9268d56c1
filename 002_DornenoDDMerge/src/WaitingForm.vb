Imports System.Drawing

Public Class WaitingForm
	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Placed 10 px from the left and bottom of the primary working area. A given rect pulls it up
	''' to that rect's bottom and right to its left edge. The caller must close the returned form.
	''' </summary>
	Public Shared Function ShowWhileWaiting(ByVal rect As Nullable(Of Rectangle)) As WaitingForm
		Dim d As New WaitingForm
		Dim r As Rectangle = Windows.Forms.Screen.PrimaryScreen.WorkingArea
		Dim h As Integer = d.SetText()
		Dim pt As New Point(r.Left + 10, r.Bottom - h - 10)
		' Beetje hacky: met de return parameter is er geen nette mogelijkheid om bij te sturen omdat rechthoek
		' nu al door aanroeper wordt vastgelegd
		If rect.HasValue Then
			If rect.Value.Bottom < pt.Y Then
				pt.Y = rect.Value.Bottom
			End If
			If rect.Value.Left > pt.X Then
				pt.X = rect.Value.Left
			End If
		End If
		d.Location = pt
		d.Show()

		Return d
	End Function

	Private Function SetText() As Integer
		Me.Text = DDMerge.GetResString("WAITING_TITLE")
		' The resource stores line breaks as literal "\r\n".
		Me.txt.Text = DDMerge.GetResString("OUTLOOK_SEND").Replace("\r\n", vbNewLine)
		Me.txt.Update()
		System.Windows.Forms.Application.DoEvents()
		' The last character's line index plus one gives the line count. Above 2 lines, the height
		' grows by 22 px per line, for example 4 lines gives 88 px.
		Dim l As Integer = Me.txt.GetLineFromCharIndex(Me.txt.Text.Length - 1) + 1
		If (l > 2) Then
			Me.SuspendLayout()
			Me.ClientSize = New Size(675, 22 * l)
			Me.ResumeLayout(True)
		End If
		Return Me.ClientSize.Height
	End Function
End Class
