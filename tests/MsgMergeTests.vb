Imports System.Text
Imports Dorneno.DDMerge
Imports System.Linq
Imports MsgReader.Outlook

''' <summary>
''' Runs DDMerge end to end on an e-mail template. NewTemplate writes a .msg with MsgKit whose
''' subject, recipient and body hold placeholders such as &lt;Name&gt;. NewData writes a
''' tab-delimited header and one row. Merge passes both paths to DDMerge.Main, then reopens the
''' template with MsgReader, because the merged message is expected to be saved over it. Each test
''' then checks that saved message.
''' </summary>
Public Class MsgMergeTests
	''' <summary>An e-mail template, as the program that calls DDMerge saves it.</summary>
	Private Shared Function NewTemplate(ByVal sFolder As String, ByVal sHtml As String, Optional ByVal sText As String = Nothing) As String
		Dim sFile As String = Path.Combine(sFolder, "message.msg")
		Using oEmail As New MsgKit.Email(New MsgKit.Sender("office@example.com", "Office"), "Offer for <Name>", True)
			oEmail.Recipients.AddTo("<Email>", "<Email>")
			oEmail.BodyHtml = sHtml
			' When sText is left as Nothing, the message is HTML only. Passing Nothing for sHtml
			' instead gives a plain text message.
			oEmail.BodyText = sText
			oEmail.Save(sFile)
		End Using
		Return sFile
	End Function

	''' <summary>Tab-delimited merge data: a header and one row.</summary>
	Private Shared Function NewData(ByVal sFolder As String, ByVal oEncoding As Encoding, ByVal ParamArray aColumns() As String) As String
		Dim sFile As String = Path.Combine(sFolder, "data.txt")
		Dim aHeader As New List(Of String)
		Dim aRow As New List(Of String)
		' The arguments alternate between name and value. For example, ("Name","Ann","Email","x")
		' gives the header Name<tab>Email and the row Ann<tab>x. An odd count fails at i + 1.
		For i As Integer = 0 To aColumns.Length - 1 Step 2
			aHeader.Add(aColumns(i))
			aRow.Add(aColumns(i + 1))
		Next
		File.WriteAllText(sFile, String.Join(vbTab, aHeader) & vbCrLf & String.Join(vbTab, aRow) & vbCrLf, oEncoding)
		Return sFile
	End Function

	''' <summary>Runs DDMerge on the template and data; returns the message saved over the template.</summary>
	Private Shared Function Merge(ByVal sTemplate As String, ByVal sData As String) As Storage.Message
		' Main returns only after frmMain's Application.Run ends, so the merge and the timed send
		' are over by the time the template is reopened.
		DDMerge.Main({sTemplate, sData})
		Return New Storage.Message(sTemplate)
	End Function

	<Fact>
	Public Sub Merges_the_data_into_the_message_and_saves_it_when_sent()
		Dim sFolder As String = Settings.NewFolder()
		Dim sData As String = NewData(sFolder, Encoding.Default, "Name", "Ann", "Email", "ann@example.com")
		Using oMsg As Storage.Message = Merge(NewTemplate(sFolder, "<html><body><p>Dear &lt;Name&gt;,</p></body></html>"), sData)
			Assert.Equal("Offer for Ann", oMsg.Subject)
			Assert.Equal("ann@example.com", oMsg.Recipients.Single().Email)
			Assert.Contains("<p>Dear Ann,</p>", oMsg.BodyHtml)
			' The draft template carries no SentOn, so a value here shows the message was saved
			' after it was sent.
			Assert.True(oMsg.SentOn.HasValue)
		End Using
		' The data file is expected to be deleted once the merge is done.
		Assert.False(File.Exists(sData))
	End Sub

	<Fact>
	Public Sub Html_values_are_encoded_from_a_UTF16_data_file()
		Dim sFolder As String = Settings.NewFolder()
		' The values cover HTML special characters, a non-ASCII letter, a [url] tag, the %CR% and
		' %LF% markers, dollar signs, and a column the template never uses. The file is UTF-16, so
		' WriteAllText puts a byte-order mark at its start.
		Dim sData As String = NewData(sFolder, Encoding.Unicode, "Name", "Ann & <Bob> ""B"" Müller", "Link", "[url=http://example.com/?a=1&b=2]our site[/url]",
			"Lines", "one%CR%two%LF%three", "Price", "$1 $$", "Unused", "x")
		Using oMsg As Storage.Message = Merge(NewTemplate(sFolder, "<p>&lt;Name&gt;|&lt;Link&gt;|&lt;Lines&gt;|&lt;Price&gt;|&lt;Other&gt;</p>"), sData)
			' In the expected HTML, & < > " are entity-encoded and ü becomes &#252;. The [url] tag
			' becomes an anchor. %CR% becomes <br /> followed by CR, while %LF% becomes a bare LF.
			' "$1 $$" stays literal, and <Other>, which has no column, is left as it was.
			Assert.Contains("<p>Ann &amp; &lt;Bob&gt; &quot;B&quot; M&#252;ller|<a href='http://example.com/?a=1&b=2' target='_blank'>our site</a>|" &
				"one<br />" & vbCr & "two" & vbLf & "three|$1 $$|&lt;Other&gt;</p>", oMsg.BodyHtml)
		End Using
	End Sub

	<Fact>
	Public Sub A_plain_text_message_gets_plain_values()
		Dim sFolder As String = Settings.NewFolder()
		Dim sData As String = NewData(sFolder, Encoding.Default, "Name", "Ann & Bob", "Lines", "one%CR%two")
		' A template with no HTML body is plain text. There the values are expected as they stand:
		' & is not encoded and %CR% gives only CR.
		Using oMsg As Storage.Message = Merge(NewTemplate(sFolder, Nothing, "Dear <Name>: <Lines>"), sData)
			Assert.Equal("Offer for Ann & Bob", oMsg.Subject)
			Assert.StartsWith("Dear Ann & Bob: one" & vbCr & "two", oMsg.BodyText)
		End Using
	End Sub

	<Fact>
	Public Sub Shows_the_waiting_form_when_DDMergeShowMsgWarning_is_1()
		Dim sFolder As String = Settings.NewFolder()
		Dim sShown As String = Nothing
		' Main blocks until the merge ends, so this timer runs inside its message loop and records
		' the text of the WaitingForm's first control while the form is open.
		Dim tmrWatch As New Windows.Forms.Timer()
		tmrWatch.Interval = 100
		AddHandler tmrWatch.Tick, Sub()
									  For Each oForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms
										  If TypeOf oForm Is WaitingForm Then sShown = oForm.Controls(0).Text
									  Next
								  End Sub
		Using oSettings As New Settings
			oSettings.SetValue("DDMergeShowMsgWarning", "1")
			' The cached shared field is cleared before the run so that the registry value set
			' above is read. It is cleared again afterwards so the cached value does not reach
			' other tests.
			Settings.SetShared(GetType(MsgMerge), "m_bShowMsgWarning", Nothing)
			tmrWatch.Start()
			Merge(NewTemplate(sFolder, "<p>&lt;Name&gt;</p>"), NewData(sFolder, Encoding.Default, "Name", "Ann")).Dispose()
			tmrWatch.Dispose()
			Settings.SetShared(GetType(MsgMerge), "m_bShowMsgWarning", Nothing)
		End Using
		Assert.StartsWith("Please send the message", sShown)
		' The warning is expected to span more than one line.
		Assert.Contains(vbNewLine, sShown)
	End Sub
End Class
