Public Class frmProgress

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Out-of-range percentages leave the bar unchanged but still update the label. Refresh
	''' repaints now because Excel calls block the UI thread.
	''' </summary>
	Public Sub SetStatus(ByVal sID As String, ByVal iPercentage As Integer)
		' instruct progress bar to display status for the given percentage

		If iPercentage >= pbProgress.Minimum And iPercentage <= pbProgress.Maximum Then
			pbProgress.Value = iPercentage
		End If
		lblStatus.Text = RecalcExcel.GetResString(sID)
		Me.Refresh()
	End Sub

End Class
