Imports Dorneno.DDMerge

''' <summary>
''' Tests the label merge. NewTemplate writes a binary TEXTMERGE template and NewData writes the
''' data file, whose first line holds the field names. The tests then run the merge either through
''' DDMerge.Main with /text or through TextMerge directly, and compare the output lines against rows
''' built by Row. Other tests cover the expression functions, the byte-order-mark check, the LPT1
''' printer lookup and the empty command line.
''' </summary>
Public Class TextMergeTests
	''' <summary>Writes a TEXTMERGE template with FilePut, as TextMerge reads it with FileGet.</summary>
	Private Shared Function NewTemplate(ByVal sFolder As String, ByVal sMergeString As String, Optional ByVal sOpenWith As String = "") As String
		' FilePut writes the structure field by field, so this layout must match what TextMerge
		' reads back with FileGet.
		Dim tt As New TextMerge.TEMPLATE_TYPE
		tt.ID = "TEXTMERGE"
		tt.VersionMajor = 1
		tt.MergeString = sMergeString
		tt.LabelSetUp.LabelsAcross = 2
		tt.LabelSetUp.LabelsDown = 2
		tt.LabelSetUp.LabelWidth = 12
		tt.LabelSetUp.LabelHeight = "1"
		tt.LabelSetUp.LeftMargin = 1
		tt.LabelSetUp.RightMargin = 1
		tt.LabelSetUp.TopMargin = 1
		tt.LabelSetUp.BottomMargin = 1
		tt.PageSetUp.LeftMargin = 2
		tt.PageSetUp.TopMargin = 1
		tt.PageSetUp.BottomMargin = 2
		tt.OpenWith = sOpenWith
		tt.Header = New String() {""}
		Dim sFile As String = Path.Combine(sFolder, "labels.tpl")
		Dim iFile As Integer = FreeFile()
		FileOpen(iFile, sFile, OpenMode.Binary, OpenAccess.Write)
		FilePut(iFile, tt)
		FileClose(iFile)
		Return sFile
	End Function

	Private Shared Function NewData(ByVal sFolder As String, ByVal ParamArray aLines() As String) As String
		Dim sFile As String = Path.Combine(sFolder, "labels.txt")
		File.WriteAllLines(sFile, aLines)
		Return sFile
	End Function

	''' <summary>A row of two labels, each 12 wide with margins of 1, on a page margin of 2.</summary>
	Private Shared Function Row(ByVal sLeft As String, ByVal sRight As String) As String
		' Each row is the page margin of 2, then for each label a left margin of 1, the text
		' padded to 12 and a right margin of 1. For example, Row("Ann","Bob") is 30 characters
		' long.
		Return "  " & " " & sLeft.PadRight(12) & " " & " " & sRight.PadRight(12) & " "
	End Function

	<Fact>
	Public Sub Merges_the_data_into_labels()
		Dim sFolder As String = Settings.NewFolder()
		Dim sOutput As String = Path.Combine(sFolder, "out.txt")
		' The header "Name City" is followed by three records on labels two across. In the
		' expected output, Ann and Bob share a row and Cy sits alone with an empty right label.
		' UPPER(«City») turns Delft into DELFT.
		DDMerge.Main({"/text", NewTemplate(sFolder, "«Name»" & vbCrLf & "UPPER(«City»)"), NewData(sFolder, "Name City", "Ann Delft", "Bob Gouda", "Cy Ede"), sOutput})
		Assert.Equal({"", "", Row("Ann", "Bob"), Row("DELFT", "GOUDA"), "", "", Row("Cy", ""), Row("EDE", ""), "", "", ""}, File.ReadAllLines(sOutput))
	End Sub

	<Fact>
	Public Sub Evaluate_applies_the_functions_and_escapes()
		Assert.Equal("ANN", TextMerge.Evaluate("UPPER(ann)"))
		Assert.Equal("ann", TextMerge.Evaluate("LOWER(ANN)"))
		Assert.Equal("De", TextMerge.Evaluate("LEFT(Delft,2)"))
		Assert.Equal("ft", TextMerge.Evaluate("RIGHT(Delft,2)"))
		' Given Delft, SUBSTR(x,2,4) gives elf, which means the positions are counted from 1 and
		' the end position is inclusive. With no end, as in SUBSTR(Delft,3), the rest of the
		' string from position 3 is returned, giving lft.
		Assert.Equal("elf", TextMerge.Evaluate("SUBSTR(Delft,2,4)"))
		Assert.Equal("lft", TextMerge.Evaluate("SUBSTR(Delft,3)"))
		Assert.Equal("ab   |", TextMerge.Evaluate("PADR(ab,5)|"))
		' Functions can be nested, and text outside them stays as it is.
		Assert.Equal("To DE in NL", TextMerge.Evaluate("To UPPER(LEFT(delft,2)) in UPPER(nl)"))
		' A backslash keeps a comma or bracket from acting as an argument separator or the end of
		' a call. Decrypt then turns the escaped characters back into plain ones.
		Assert.Equal("A,B)", TextMerge.Decrypt(TextMerge.Evaluate("UPPER(a\,b\))")))
		Assert.Equal("Tel (home)", TextMerge.Decrypt(TextMerge.Evaluate("Tel \(home\)")))
	End Sub

	<Fact>
	Public Sub Data_brackets_are_not_functions_and_missing_fields_are_blank()
		Dim sFolder As String = Settings.NewFolder()
		Dim sOutput As String = Path.Combine(sFolder, "out.txt")
		Dim sTemplate As String = NewTemplate(sFolder, "UPPER(«Name»)" & vbCrLf & "«Zip»|")
		Assert.True(TextMerge.OpenTemplateToMerge(sTemplate, NewData(sFolder, "Name", "f(x),y"), sOutput))
		' The value f(x),y is upper-cased, but its own brackets and comma are not read as a
		' function call.
		Assert.Equal(Row("F(X),Y", ""), File.ReadAllLines(sOutput)(2))
		' The Zip field is not in the data, so it merges as blank and only the literal | is left.
		Assert.Equal(Row("|", ""), File.ReadAllLines(sOutput)(3))
	End Sub

	<Fact>
	Public Sub No_labels_without_a_template_or_data()
		Dim sFolder As String = Settings.NewFolder()
		Dim sOutput As String = Path.Combine(sFolder, "out.txt")
		Dim sNotTemplate As String = NewData(sFolder, "Name", "Ann")
		' A plain text file used as the template, or a data file that is missing, is expected to
		' make the merge return False and write no output.
		Assert.False(TextMerge.OpenTemplateToMerge(sNotTemplate, sNotTemplate, sOutput))
		Assert.False(TextMerge.OpenTemplateToMerge(NewTemplate(sFolder, "«Name»"), Path.Combine(sFolder, "missing.txt"), sOutput))
		Assert.False(File.Exists(sOutput))
	End Sub

	<Fact>
	Public Sub Finds_a_printer_on_LPT1_only()
		Using oSettings As New Settings
			' A printer on another port does not count. Only a port value of "LPT1:" is expected
			' to satisfy the check.
			oSettings.AddPrinter("Usb printer", "USB001")
			Assert.False(TextMerge.CheckLPT1Printer())
			oSettings.AddPrinter("Label printer", "LPT1:")
			Assert.True(TextMerge.CheckLPT1Printer())
		End Using
	End Sub

	<Fact>
	Public Sub Prints_the_template_on_LPT1_when_a_printer_is_there()
		Dim sFolder As String = Settings.NewFolder()
		Dim sCurrent As String = Environment.CurrentDirectory
		' The template is printed to a file named LPT1 in the current folder, so the folder is
		' switched here and restored in Finally.
		Environment.CurrentDirectory = sFolder
		Try
			' The OpenWith program gets "LPT1", the file the template is printed to.
			Dim sTemplate As String = NewTemplate(sFolder, "echo printed >> printed.txt", "/bin/sh")
			Dim sData As String = NewData(sFolder, "Name", "Ann")
			' With no printer on LPT1, DDMerge stops before merging, so no LPT1 file appears.
			DDMerge.Main({"/text", sTemplate, sData})
			Assert.False(File.Exists("LPT1"))
			Using oSettings As New Settings
				oSettings.AddPrinter("Label printer", "LPT1:")
				DDMerge.Main({"/text", sTemplate, sData})
			End Using
			' The shell runs as a separate process, so the test waits for its output for up to 50
			' × 100 ms, which is 5 seconds.
			For i As Integer = 1 To 50
				If File.Exists("printed.txt") Then Exit For
				Threading.Thread.Sleep(100)
			Next
			Assert.Contains("echo printed", File.ReadAllText("LPT1"))
			Assert.True(File.Exists("printed.txt"))
		Finally
			Environment.CurrentDirectory = sCurrent
		End Try
	End Sub

	<Fact>
	Public Sub GetFileEncoding_reads_the_byte_order_mark()
		Dim sFile As String = Path.Combine(Settings.NewFolder(), "data.txt")
		' WriteAllText writes each of these encodings' byte-order marks, which GetFileEncoding
		' then recognises.
		For Each oEncoding As Text.Encoding In {Text.Encoding.Unicode, Text.Encoding.BigEndianUnicode, Text.Encoding.UTF8}
			File.WriteAllText(sFile, "Name", oEncoding)
			Assert.Equal(oEncoding, DDMerge.GetFileEncoding(sFile))
		Next
		' UTF-8 without a byte-order mark has nothing for GetFileEncoding to recognise, so it
		' falls back to Encoding.Default.
		File.WriteAllText(sFile, "Name", New Text.UTF8Encoding(False))
		Assert.Equal(Text.Encoding.Default, DDMerge.GetFileEncoding(sFile))
	End Sub

	<Fact>
	Public Sub Exits_on_the_first_tick_with_nothing_to_merge()
		' With no arguments, or with /text and a template but no data, Main creates no DDMerge.
		' frmMain then exits on its first tick, so the test passes simply when Main returns.
		DDMerge.Main(New String() {})
		DDMerge.Main({"/text", "labels.tpl"})
	End Sub

	<Fact>
	Public Sub The_log_holds_the_command_line()
		Assert.Contains("====> " & Environment.CommandLine, Settings.ReadLog("DDMergeLogfile", GetType(DDMerge), Sub() DDMerge.Main(New String() {})))
	End Sub
End Class
