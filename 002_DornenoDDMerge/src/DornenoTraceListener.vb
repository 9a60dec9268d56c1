' Appends each trace message to a file named after the constructor path, one file per day,
' optionally echoing it to the console. Each line is tab-separated: timestamp, indented message,
' category and calling method. Every Write and WriteLine overload first captures the caller's
' stack frame if none is pending, then funnels into WriteLog, which clears that frame so the next
' call captures its own. The last message text is Shared by all instances, so a repeat of it from
' any instance is dropped. Fail, Flush and Close do nothing.
Imports System
Imports System.Diagnostics
Imports System.Reflection
Imports System.IO

Public Class DornenoTraceListener
	Inherits TraceListener

	'the name of the trace files that will be created for every day
	Public TraceFileBaseName As String = ""
	Public TraceFilePath As String = ""
	Public WriteConsoleOut As Boolean = False

	''' <summary>
	''' Set by whichever overload is entered first, so nested overload calls reuse the frame of the
	''' outermost entry; WriteLog and the disabled-exception path reset it to Nothing.
	''' </summary>
	Private m_StackFrame As StackFrame = Nothing

	Private Const TRACE_DEPTH As Integer = 3

	Public LogExceptions As Boolean = True
	Public LogExceptionStackTrace As Boolean = True

	Private Shared m_sLastMessage As String = ""

	Public Overrides Property Name() As String
		Get
			Return MyBase.Name
		End Get
		Set(ByVal Value As String)
			MyBase.Name = Value
		End Set
	End Property

	Public Sub New(ByVal sPath As String)
		' A path such as C:\logs\trace.log gives base name trace.log and folder C:\logs, so daily
		' files become trace-yyyyMMdd.log there.
		TraceFileBaseName = Path.GetFileName(sPath)

		TraceFilePath = Path.GetDirectoryName(sPath)
		If Not Directory.Exists(TraceFilePath) Then
			' A failure to create the folder is ignored; later file writes then fail and use up
			' their retries.
			Try
				Directory.CreateDirectory(TraceFilePath)
			Catch ex As Exception
			End Try
		End If
	End Sub

	Public Overrides Sub Fail(ByVal message As String)
	End Sub

	Public Overloads Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
	End Sub

	Public Overrides Sub Flush()
	End Sub

	Public Overloads Overrides Sub Write(ByVal o As [Object])
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If

		Write(o, "")
	End Sub

	Public Overloads Overrides Sub Write(ByVal o As [Object], ByVal category As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If

		If TypeOf o Is Exception Then
			If LogExceptions Then
				Dim e As Exception = DirectCast(o, Exception)
				If LogExceptionStackTrace Then
					Write(e.Message & ControlChars.NewLine & e.StackTrace, category)
				Else
					Write(e.Message, category)
				End If
			Else
				' With exception logging off nothing is written, and the frame is cleared so the
				' next message captures its own caller.
				m_StackFrame = Nothing
			End If
		Else
			Write(o.ToString(), category)
		End If
	End Sub

	Public Overloads Overrides Sub Write(ByVal message As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If

		WriteLog(message, "")
	End Sub

	Public Overloads Overrides Sub Write(ByVal message As String, ByVal category As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If

		WriteLog(message, category)
	End Sub

	Private Sub WriteLog(ByVal message As String, ByVal category As String)
		'message, category, methodnaam
		If String.Compare(m_sLastMessage, message) = 0 Then
			m_StackFrame = Nothing
			Exit Sub
		End If

		m_sLastMessage = message

		Dim sWriteFile As String = Path.GetFileNameWithoutExtension(TraceFileBaseName) _
			& "-" & System.DateTime.Now.ToString("yyyyMMdd") & Path.GetExtension(TraceFileBaseName)

		'in StringWriter current thread culture info is used!!!
		Dim writer As New StringWriter

		'tabs...
		message = message.Replace(ControlChars.NewLine, ControlChars.NewLine & ControlChars.Tab)
		' Each level adds a tab before the text and after every CrLf, on top of the one
		' continuation tab above; with IndentLevel 2, "a" CrLf "b" becomes two tabs, "a", CrLf,
		' three tabs, "b".
		For i As Integer = 0 To Me.IndentLevel - 1
			message = ControlChars.Tab & message
			message = message.Replace(ControlChars.NewLine, ControlChars.NewLine & ControlChars.Tab)
		Next

		Dim msgLine As String = System.DateTime.Now.ToString("yyyyMMddHHmmss") _
			& ControlChars.Tab & message & ControlChars.Tab & category & ControlChars.Tab

		writer.Write(msgLine)
		If WriteConsoleOut Then
			Console.Write(msgLine)
		End If

		' If the frame has no method or declaring type, the exception is swallowed and the method
		' column stays empty.
		Try
			msgLine = m_StackFrame.GetMethod.DeclaringType.Namespace & "." _
														& m_StackFrame.GetMethod.DeclaringType.Name & "." _
														& m_StackFrame.GetMethod.Name & ControlChars.Tab & ControlChars.Tab
		Catch exGetMethod As Exception
			msgLine = ""
		End Try

		writer.Write(msgLine & ControlChars.NewLine)
		If WriteConsoleOut Then
			Console.Write(msgLine & ControlChars.NewLine)
		End If

		m_StackFrame = Nothing

		Dim aBytes() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(writer.ToString())
		Dim nIter As Integer = 0
		' Up to six open attempts with 10 ms pauses between them; if all fail, the line is dropped
		' without error.
		While (True)
			Try
				Using fsAppend As New FileStream(Path.Combine(TraceFilePath, sWriteFile), FileMode.Append, FileAccess.Write, FileShare.Write)
					fsAppend.Write(aBytes, 0, aBytes.Length)
				End Using
			Catch
				nIter += 1
				If (nIter > 5) Then
					Exit While
				End If
				System.Threading.Thread.Sleep(10)
				Continue While
			End Try
			Exit While
		End While

		writer.Close()

	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal o As [Object])
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Me.Write(o)
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal o As [Object], ByVal category As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Me.Write(o, category)
	End Sub

	Public Overrides Sub Close()
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal message As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Me.Write(message)
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
		If (m_StackFrame Is Nothing) Then
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Me.Write(message, category)
	End Sub
End Class
