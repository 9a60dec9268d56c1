''' <summary>
''' Progress form that runs a single merge from its timer. The DDMerge passed to the constructor is
''' stored; the parameterless constructor leaves it Nothing, so a tick only exits. On a tick it
''' shows DEFAULT at 10%, runs TextMerge or WordMerge according to MergeText, then stops the timer
''' and exits the application. m_bInsideTimer is never reset, so the body runs only once, and after
''' an exception, which is only traced, later ticks do nothing. UpdateStatus shows the resource
''' text, or the ID when empty, and moves the bar only for in-range values.
''' </summary>
Public Class frmMain

	Private m_bInsideTimer As Boolean = False
	Private m_DDMerge As DDMerge

	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		UpdateStatus("INIT", 0)
		TopMost = True
	End Sub

	Public Sub New(ByVal clsDDMerge As DDMerge)
		If clsDDMerge IsNot Nothing Then
			m_DDMerge = clsDDMerge
		End If

		InitializeComponent()
	End Sub

	Private Sub tmrTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick
		If Not m_bInsideTimer Then
			Try
				m_bInsideTimer = True
				UpdateStatus("DEFAULT", 10)
				Application.DoEvents()

				If m_DDMerge IsNot Nothing Then
					If m_DDMerge.MergeText Then
						m_DDMerge.TextMerge()
					Else
						m_DDMerge.WordMerge()
					End If
				End If

				tmrTimer.Enabled = False
				Application.Exit()


			Catch ex As Exception
				DDMerge.WriteTrace(ex)
			End Try
		End If
	End Sub

	Public Sub UpdateStatus(ByVal sResID As String, ByVal iValue As Integer)
		Try
			Dim sStatus As String = DDMerge.GetResString(sResID)
			' A resource that is missing or empty shows its ID.
			If sStatus Is Nothing OrElse sStatus.Length = 0 Then
				sStatus = sResID
			End If
			lblStatus.Text = sStatus
			lblStatus.Refresh()
		Catch ex As Exception
			DDMerge.WriteTrace(ex)
		End Try

		Try
			If (iValue >= pbProgress.Minimum And iValue <= pbProgress.Maximum) Then
				pbProgress.Value = iValue
			End If
			Me.LabelProgPercentge.Text = iValue.ToString() & "%"

			pbProgress.Refresh()

		Catch ex As Exception
			DDMerge.WriteTrace(ex)
		End Try

	End Sub

	Public Sub UpdateStatus(ByVal sResID As String)
		Try
			Dim sStatus As String = DDMerge.GetResString(sResID)
			If sStatus Is Nothing OrElse sStatus.Length = 0 Then
				sStatus = sResID
			End If
			lblStatus.Text = sStatus
			lblStatus.Refresh()
		Catch ex As Exception
			DDMerge.WriteTrace(ex)
		End Try

	End Sub

End Class
