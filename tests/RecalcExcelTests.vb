Imports System.Linq
Imports Dorneno.DDRecalcExcel

''' <summary>
''' Runs DDRecalcExcel's Main against the Excel classes in stubs, each of which prints one line per
''' call. The tests then compare the captured console text with the calls Excel should receive.
''' Because the Console is redirected and the Settings registry values are shared, tests run one at
''' a time.
''' </summary>
Public Class RecalcExcelTests
	''' <summary>Runs DDRecalcExcel's Main and returns what the Excel stand-in was asked.</summary>
	Private Shared Function Recalc(ByVal ParamArray args() As String) As String
		Dim oOut As TextWriter = Console.Out
		Dim sw As New StringWriter
		' The Finally puts the real console back even when Main throws, so later output is not
		' lost in this writer.
		Console.SetOut(sw)
		Try
			RecalcExcel.Main(args)
		Finally
			Console.SetOut(oOut)
		End Try
		' Line ends are normalised so that the expectations can use vbLf on any platform.
		Return sw.ToString().Replace(vbCrLf, vbLf)
	End Function

	Private Shared Function NewWorkbook() As String
		Dim sFile As String = Path.Combine(Settings.NewFolder(), "book.xlsx")
		' The content does not matter: the stub's Open checks only that the file exists.
		File.WriteAllText(sFile, "workbook")
		Return sFile
	End Function

	<Fact>
	Public Sub Recalculates_the_workbook()
		Dim sFile As String = NewWorkbook()
		' The expected order is open, refresh, full calculation, save, close and quit.
		Assert.Equal("Excel: Open " & sFile & vbLf & "Excel: RefreshAll" & vbLf & "Excel: CalculateFull" & vbLf &
			"Excel: Save" & vbLf & "Excel: Close" & vbLf & "Excel: Quit" & vbLf, Recalc(sFile))
	End Sub

	<Fact>
	Public Sub CalculateFull_1_rebuilds_instead()
		Using oSettings As New Settings
			oSettings.SetValue("CalculateFull", "1")
			Dim sCalls As String = Recalc(NewWorkbook())
			Assert.Contains("Excel: CalculateFullRebuild", sCalls)
			' "Excel: CalculateFull" is a prefix of "Excel: CalculateFullRebuild", so only the
			' trailing vbLf makes this match the plain call alone.
			Assert.DoesNotContain("Excel: CalculateFull" & vbLf, sCalls)
		End Using
	End Sub

	<Fact>
	Public Sub A_failure_is_shown_and_Excel_still_quits()
		Dim sFile As String = NewWorkbook()
		' A read-only file makes the stub's Save throw an IOException. The expected calls
		' therefore stop at CalculateFull and then go straight to Quit, with no Save or Close.
		File.SetAttributes(sFile, FileAttributes.ReadOnly)
		Dim sShown As String = Nothing
		' Closes the error box, which otherwise waits for the user.
		Dim tmrClose As New Windows.Forms.Timer()
		tmrClose.Interval = 200
		AddHandler tmrClose.Tick, Sub()
									  ' ToArray takes a copy first, because closing a form changes
									  ' OpenForms while it is being enumerated.
									  For Each oForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray()
										  ' Any form other than frmProgress is taken to be the
										  ' error box, and its caption is recorded.
										  If Not TypeOf oForm Is frmProgress Then
											  sShown = oForm.Text
											  oForm.Close()
										  End If
									  Next
								  End Sub
		tmrClose.Start()
		Dim sCalls As String = Recalc(sFile)
		tmrClose.Dispose()
		Assert.Equal("DDRecalcExcel", sShown)
		Assert.EndsWith("Excel: CalculateFull" & vbLf & "Excel: Quit" & vbLf, sCalls)
	End Sub

	<Fact>
	Public Sub A_missing_file_or_no_argument_asks_nothing_of_Excel()
		' Both a missing workbook and an empty command line are expected to produce no Excel calls
		' at all.
		Assert.Equal("", Recalc(Path.Combine(Settings.NewFolder(), "missing.xlsx")))
		Assert.Equal("", Recalc())
	End Sub

	<Fact>
	Public Sub The_log_holds_the_command_line()
		Assert.Contains("====> " & Environment.CommandLine, Settings.ReadLog("DDRecalcExcelLogfile", GetType(RecalcExcel), Sub() Recalc(NewWorkbook())))
	End Sub

	<Fact>
	Public Sub The_listener_drops_repeats_writes_exceptions_and_indents()
		Dim sFolder As String = Settings.NewFolder()
		Dim oListener As New DornenoTraceListener(Path.Combine(sFolder, "trace.txt"))
		oListener.Write("first")
		oListener.Write("first")
		oListener.IndentLevel = 1
		oListener.WriteLine("one" & vbCrLf & "two")
		oListener.IndentLevel = 0
		Try
			Throw New InvalidOperationException("broken")
		Catch ex As Exception
			oListener.Write(CObj(ex))
		End Try
		' The listener is expected to write to a daily file beside the given name, with the date
		' inserted as trace-yyyyMMdd.txt.
		Dim aLines() As String = File.ReadAllLines(Path.Combine(sFolder, "trace-" & Date.Now.ToString("yyyyMMdd") & ".txt"))
		' The second, identical "first" is expected to be dropped, and fields are expected to be
		' separated by tabs.
		Assert.Single(aLines, Function(s) s.Contains(vbTab & "first" & vbTab))
		Assert.Contains(aLines, Function(s) s.Contains(vbTab & vbTab & "one"))
		' At IndentLevel 1 each line of a multi-line message, including the continuation line, is
		' expected to start with the indent tab.
		Assert.Contains(aLines, Function(s) s.StartsWith(vbTab & vbTab & "two"))
		Assert.Contains(aLines, Function(s) s.Contains(vbTab & "broken"))
		' The exception's stack trace is written indented and names the method that threw it.
		Assert.Contains(aLines, Function(s) s.StartsWith(vbTab) AndAlso s.Contains("The_listener_drops_repeats_writes_exceptions_and_indents"))
	End Sub
End Class
