' Command-line tool that opens one Excel workbook through COM automation, refreshes its external
' data, fully recalculates it and saves it, with a progress form on screen. Main first enables
' file logging if a registry value names a log file, then registers the message filter so busy
' replies from Excel are retried, then runs the whole job from the RecalcExcel constructor.
' Failures during the Excel work are traced and shown in a message box.
Imports Microsoft.Win32

Public Class RecalcExcel
	Private m_sExcelfile As String
	''' <summary>
	''' Set only when the registry names a log file; until then every WriteTrace call does nothing.
	''' </summary>
	Private Shared m_bEnableLogging As Boolean

	'Main: recalculates the Excel file passed as the first command line argument
	<STAThread()> _
	Public Shared Sub Main(ByVal args() As String)
		Try
			AddTraceListener()
			WriteTrace("====> " & System.Environment.CommandLine())

			MessageFilter.Register()
			If args.Length > 0 Then
                ' The constructor does all the work and the instance is not used afterwards; only
                ' the first argument is read.
                Dim oExcelEngine As New RecalcExcel(args(0))
            End If
			MessageFilter.Revoke()
		Catch ex As Exception
			WriteTrace(ex)
		End Try
	End Sub

	Public Shared Sub WriteTrace(ByVal ex As Exception)
		If m_bEnableLogging Then
			Trace.Write(ex)
		End If
	End Sub

	Public Shared Sub WriteTrace(ByVal sMsg As String)
		If m_bEnableLogging Then
			Trace.WriteLine(sMsg)
		End If
	End Sub

	Public Shared Sub AddTraceListener()
		Try
			Dim sTraceFile As String = String.Empty
			Dim oKey As RegistryKey
			oKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Dorneno\Settings")
			If Not oKey Is Nothing Then
				' A missing or empty value leaves logging off.
				sTraceFile = CType(oKey.GetValue("DDRecalcExcelLogfile", String.Empty), String)
				oKey.Close()
				If sTraceFile.Length > 0 Then
					m_bEnableLogging = True
				End If
			End If
			If m_bEnableLogging Then
				Dim oTracelistener As DornenoTraceListener = New DornenoTraceListener(sTraceFile)
				System.Diagnostics.Trace.Listeners.Add(oTracelistener)
			End If
		Catch ex As Exception
			WriteTrace(ex)
		End Try
	End Sub

	Public Sub New(ByVal sExcelfile As String)
		' constructor
		m_sExcelfile = sExcelfile

		' show progress dialog
		If System.IO.File.Exists(sExcelfile) Then
			' A path that does not exist is ignored with no message.
			Dim fProgress As New frmProgress
			fProgress.Show()
			fProgress.TopMost = True

			fProgress.Refresh()

			' recalculate links
			RecalcLinks(fProgress)

			fProgress.Close()
		End If
	End Sub

	Public Shared Function GetResString(ByVal sID As String) As String
		Try
			' If the lookup throws, the ID itself is returned, so a status label shows the raw key
			' such as OPENING.
			Dim re As New System.Resources.ResourceManager("Dorneno.DDRecalcExcel.DDRecalcExcel", System.Reflection.Assembly.GetExecutingAssembly)
			Return re.GetString(sID)
		Catch ex As Exception
			WriteTrace(ex)
			Return sID
		End Try
	End Function

	Public Sub RecalcLinks(ByVal fProgress As frmProgress)
		Dim oExcel As Object = Nothing
		' Kept so the caller's culture can be restored on both the success and the failure path.
		Dim oCultureInfo As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
		Dim oRunningWorkbook As Object

		Try
			fProgress.SetStatus("DEFAULT", 10)

			' set regional settings to default to recalc without prompt
			System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

			' Late-bound, so the members called on oExcel and the workbook are resolved at run
			' time.
			oExcel = CreateObject("Excel.Application")
			If oExcel Is Nothing Then Throw New Exception("Could not create Excel.Application object")

			' open excel file
			fProgress.SetStatus("OPENING", 30)
			oRunningWorkbook = oExcel.Workbooks.Open(m_sExcelfile)
			If oRunningWorkbook Is Nothing Then Throw New Exception("Could not open excel file " & m_sExcelfile)

			' recalc links
			fProgress.SetStatus("RECALC", 60)
			' Refreshes external data before recalculating, so the formulas work on the refreshed
			' values.
			oRunningWorkbook.RefreshAll()

			' performs a full recalculation
            If FullRebuild() Then
                ' Chosen only when the CalculateFull registry value is exactly "1"; otherwise a
                ' plain full calculation runs.
                oExcel.CalculateFullRebuild()
            Else
                oExcel.CalculateFull()
            End If

			' save excel file
			fProgress.SetStatus("SAVING", 90)
			oRunningWorkbook.Save()
			oRunningWorkbook.Close()
			oRunningWorkbook = Nothing

			' done...!
			fProgress.SetStatus("DONE", 100)

			' get rid of excel 
			oExcel.Quit()
			oExcel = Nothing
			System.Threading.Thread.CurrentThread.CurrentCulture = oCultureInfo
		Catch ex As Exception
			WriteTrace(ex)
			Dim sMsg As String
			sMsg = GetResString("FAILED")
			sMsg = sMsg & Environment.NewLine & "Exception: " & ex.Message
            ' The hint to check the log is added only when a log file is configured.
            If m_bEnableLogging Then
                sMsg = sMsg & Environment.NewLine & GetResString("REFERTOLOG")
            End If
			MessageBox.Show(sMsg, "DDRecalcExcel", MessageBoxButtons.OK, MessageBoxIcon.Error)
			' Any error during this cleanup is ignored, including oExcel being Nothing when Excel
			' could not be started.
			Try
				' get rid of excel 
				oExcel.Quit()
				oExcel = Nothing
				System.Threading.Thread.CurrentThread.CurrentCulture = oCultureInfo
			Catch
			End Try
		End Try
	End Sub

	Private Function FullRebuild() As Boolean
		Dim bFull As Boolean = False
		Try
			Dim sCalculateFull As String = String.Empty
			Dim oKey As RegistryKey
			oKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Dorneno\Settings")
			If Not oKey Is Nothing Then
				sCalculateFull = CType(oKey.GetValue("CalculateFull", String.Empty), String)
                oKey.Close()
                ' For example "1" gives True, while "0", "true" or a missing value give False.
                bFull = sCalculateFull.Length > 0 AndAlso String.Compare("1", sCalculateFull) = 0
            End If
		Catch
		End Try
        Return bFull
	End Function

End Class
