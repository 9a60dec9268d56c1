' Writes trace output to a dated log file derived from one base path, tagging each entry with a
' timestamp, category and calling method. Each public Write/WriteLine overload captures a
' StackFrame into m_StackFrame only if none is held yet, so the first overload entered decides
' which caller is reported as calls funnel down to WriteLog. WriteLog formats the entry, appends
' it in windows-1252 with a few retries, then clears m_StackFrame for the next call. A message
' identical to the previous one is dropped.
Imports System.IO
Imports System.Text

Public Class DornenoTraceListener
	Inherits TraceListener

	''' <summary>
	''' Frames above the capturing overload that are skipped to reach the method reported as the
	''' caller.
	''' </summary>
	Private Const TRACE_DEPTH As Integer = 3

	''' <summary>
	''' Holds the file name part of the constructor's path; WriteLog inserts a date before its
	''' extension.
	''' </summary>
	Public TraceFileBaseName As String = ""
	Public TraceFilePath As String = ""
	Public WriteConsoleOut As Boolean = False
	Public LogExceptions As Boolean = True
	Public LogExceptionStackTrace As Boolean = True

	''' <summary>
	''' Shared, so duplicate suppression compares against the last message written by any instance
	''' of this listener.
	''' </summary>
	Private Shared m_sLastMessage As String = ""
	''' <summary>
	''' Caller frame for the entry in progress; Nothing means the next overload to run will capture
	''' a new one.
	''' </summary>
	Private m_StackFrame As StackFrame = Nothing

	'write to file
	Public Sub New(ByVal sPath As String)
		
		' For example logs\trace.log gives base name trace.log and directory logs.
		TraceFileBaseName = System.IO.Path.GetFileName(sPath)
		TraceFilePath = System.IO.Path.GetDirectoryName(sPath)

		' A failure to create the directory is swallowed; WriteLog's retries then give up without
		' raising.
		If Not Directory.Exists(TraceFilePath) Then
			Try
				Directory.CreateDirectory(TraceFilePath)

			Catch
			End Try
		End If
	End Sub


	Public Overloads Overrides Property Name() As String
		Get
			Return MyBase.Name
		End Get
		Set(ByVal value As String)
			MyBase.Name = value
		End Set
	End Property

	''' <summary>
	''' Fail, Flush and Close do nothing, because each entry is written and its file closed inside
	''' WriteLog.
	''' </summary>
	Public Overloads Overrides Sub Fail(ByVal message As String)
	End Sub

	Public Overloads Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
	End Sub


	Public Overloads Overrides Sub Flush()
	End Sub

	Public Overloads Overrides Sub Write(ByVal o As Object)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Write(o, "")
	End Sub

	Public Overloads Overrides Sub Write(ByVal o As Object, ByVal category As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If

		' Exceptions are turned into text and re-enter this overload as a string; when
		' LogExceptions is off the captured frame is dropped so it is not reused by the next
		' entry.
		If TypeOf o Is Exception Then
			If LogExceptions Then
				Dim ex As Exception = CType(o, Exception)
				If LogExceptionStackTrace Then
					Write(ex.Message & vbCrLf & ex.StackTrace, category)
				Else
					Write(ex.Message, category)
				End If
			Else
				m_StackFrame = Nothing
			End If
		Else
            Write(o.ToString, category)
		End If

	End Sub

	Public Overloads Overrides Sub Write(ByVal message As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		WriteLog(message, "")
	End Sub

	Public Overloads Overrides Sub Write(ByVal message As String, ByVal category As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		WriteLog(message, category)
	End Sub

	Private Sub WriteLog(ByVal message As String, ByVal category As String)
		' A repeat of the previous message is skipped, but the frame is still cleared.
		If String.Compare(m_sLastMessage, message) = 0 Then
			m_StackFrame = Nothing
			Return
		End If
		m_sLastMessage = message

		Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("windows-1252")

        ' One file per day: a base name of trace.log becomes trace-yyyyMMdd.log for the current
        ' day.
        Dim sFilename As String = Path.GetFileNameWithoutExtension(TraceFileBaseName) & "-" & DateTime.Now.ToString("yyyyMMdd") & System.IO.Path.GetExtension(TraceFileBaseName)
		Dim i As Integer
		Dim sWriteline As String

		Dim buffer As StringWriter = New StringWriter
		' The first line gets IndentLevel tabs and each continuation line one more; with
		' IndentLevel 2 a two-line message gets 2 tabs, then 3.
		message = message.Replace(vbCrLf, vbCrLf & vbTab)
        For i = 0 To IndentLevel - 1
            message = vbTab + message
            message = message.Replace(vbCrLf, vbCrLf + vbTab)
        Next
		' Entry layout is timestamp, message, category and caller as Namespace.Type.Method,
		' tab-separated and ending in CRLF.
		sWriteline = DateTime.Now.ToString("yyyyMMddHHmmss")
		sWriteline = sWriteline & vbTab & message & vbTab & category & vbTab
		buffer.Write(sWriteline)
        If WriteConsoleOut Then
			Console.Write(sWriteline)
		End If

		Try
            ' If the caller cannot be resolved, for example when no frame was captured, the caller
            ' column stays empty.
            sWriteline = m_StackFrame.GetMethod().DeclaringType.Namespace & "." & m_StackFrame.GetMethod().DeclaringType.Name & "." & m_StackFrame.GetMethod().Name & vbTab & vbTab
		Catch
			sWriteline = ""
		End Try

		buffer.Write(sWriteline & vbCrLf)
		If WriteConsoleOut Then
			Console.Write(sWriteline & vbCrLf)
		End If

		' Cleared before the file write so the next top-level call captures a fresh caller.
		m_StackFrame = Nothing

		Dim aBytes As Byte() = enc.GetBytes(buffer.ToString())
		Dim nFailures As Integer = 0
		' Up to six attempts, 10 ms apart; after the sixth failure the entry is discarded.
		While True
			Try
				' FileShare.Write lets other writers append to the same file while it is open
				' here.
				Using fout As FileStream = New FileStream(Path.Combine(TraceFilePath, sFilename), FileMode.Append, FileAccess.Write, FileShare.Write)
					fout.Write(aBytes, 0, aBytes.Length)
				End Using
				Exit While
			Catch
				nFailures = nFailures + 1
			End Try
			If nFailures > 5 Then
				Exit While
			End If
			System.Threading.Thread.Sleep(10)
		End While

		buffer.Close()

	End Sub


	''' <summary>
	''' WriteLine only forwards to Write; every entry already ends in CRLF, so both produce the same
	''' output.
	''' </summary>
	Public Overloads Overrides Sub WriteLine(ByVal o As Object)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Write(o)
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal o As Object, ByVal category As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Write(o, category)
	End Sub


	Public Overloads Overrides Sub Close()
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal message As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Write(message)
	End Sub

	Public Overloads Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
		IF m_StackFrame Is Nothing then	' Preserve official StackFrame
			m_StackFrame = New StackFrame(TRACE_DEPTH, True)
		End If
		Write(message, category)
	End Sub

End Class
