Imports Microsoft.Win32
Imports System.IO
Imports System.Text

''' <summary>
''' One merge from the command line; frmMain runs it on its first timer tick.
''' </summary>
Public Class DDMerge
	Private m_bMergeText As Boolean
	Private m_sTemplate As String
	Private m_sData As String
	Private m_sOutput As String
	Private m_fMain As frmMain
	Private Shared m_bEnableLogging As Boolean

	'Main: DDMerge.exe /text <template> <data> [<output>] or DDMerge.exe <message.msg> <data>
	<STAThread()> _
	Public Shared Sub Main(ByVal args() As String)
		Try
			AddTraceListener()
			' Written only if AddTraceListener enabled logging, so that call must come first.
			WriteTrace("====> " & System.Environment.CommandLine())

			MessageFilter.Register()
			' With too few arguments frmMain gets Nothing and exits on its first tick.
			Dim oDDMerge As DDMerge = Nothing
			If args.Length > 0 AndAlso String.Compare(args(0), "/text", True) = 0 Then
				If args.Length > 2 Then
					oDDMerge = New DDMerge(True, args(1), args(2), If(args.Length > 3, args(3), String.Empty))
				End If
			ElseIf args.Length > 1 Then
				oDDMerge = New DDMerge(False, args(0), args(1), String.Empty)
			End If
			Dim fMain As New frmMain(oDDMerge)
			If oDDMerge IsNot Nothing Then
				oDDMerge.m_fMain = fMain
			End If
			Application.Run(fMain)
			MessageFilter.Revoke()
		Catch ex As Exception
			WriteTrace(ex)
		End Try
	End Sub

	''' <summary>
	''' Both WriteTrace overloads do nothing unless the registry names a log file.
	''' </summary>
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
			' A missing key or an empty DDMergeLogfile value leaves logging off.
			oKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Dorneno\Settings")
			If Not oKey Is Nothing Then
				sTraceFile = CType(oKey.GetValue("DDMergeLogfile", String.Empty), String)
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

	Public Sub New(ByVal bMergeText As Boolean, ByVal sTemplate As String, ByVal sData As String, ByVal sOutput As String)
		m_bMergeText = bMergeText
		m_sTemplate = sTemplate
		m_sData = sData
		m_sOutput = sOutput
	End Sub

	Public ReadOnly Property MergeText() As Boolean
		Get
			Return m_bMergeText
		End Get
	End Property

	Public Shared Function GetResString(ByVal sID As String) As String
		Try
			' If the resources cannot be loaded, the ID itself is shown as status text.
			Dim re As New System.Resources.ResourceManager("Dorneno.DDMerge.DDMerge", System.Reflection.Assembly.GetExecutingAssembly)
			Return re.GetString(sID)
		Catch ex As Exception
			WriteTrace(ex)
			Return sID
		End Try
	End Function

	''' <summary>
	''' The encoding that the file's byte-order mark names; Encoding.Default without one.
	''' </summary>
	Public Shared Function GetFileEncoding(ByVal sFileName As String) As Encoding
		Dim aBOM(2) As Byte
		Using fs As New FileStream(sFileName, FileMode.Open, FileAccess.Read)
			fs.Read(aBOM, 0, aBOM.Length)
		End Using
		If aBOM(0) = &HFF AndAlso aBOM(1) = &HFE Then Return Encoding.Unicode
		If aBOM(0) = &HFE AndAlso aBOM(1) = &HFF Then Return Encoding.BigEndianUnicode
		If aBOM(0) = &HEF AndAlso aBOM(1) = &HBB AndAlso aBOM(2) = &HBF Then Return Encoding.UTF8
		Return Encoding.Default
	End Function

	''' <summary>
	''' Merges the data into the label template. Without an output file the template is printed
	''' on LPT1, when a printer is installed there.
	''' </summary>
	Public Sub TextMerge()
		If m_sOutput.Length = 0 AndAlso Not Global.Dorneno.DDMerge.TextMerge.CheckLPT1Printer() Then
			m_fMain.UpdateStatus("NO_LPT1_PRINTER")
			WriteTrace("No printer on LPT1: " & m_sTemplate & " is not printed")
			Return
		End If
		m_fMain.UpdateStatus("MERGING", 50)
		Global.Dorneno.DDMerge.TextMerge.OpenTemplateToMerge(m_sTemplate, m_sData, m_sOutput)
		m_fMain.UpdateStatus("DONE", 100)
	End Sub

	''' <summary>
	''' Merges the data into the e-mail template and waits until the message is sent.
	''' </summary>
	Public Sub WordMerge()
		Dim oMsgMerge As New MsgMerge(m_sTemplate, m_sData)
		AddHandler oMsgMerge.ShowProgress, AddressOf m_fMain.UpdateStatus
		oMsgMerge.Merge()
	End Sub

End Class
