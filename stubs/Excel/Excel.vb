' Stand-in for Excel, a host program that cannot run here: CreateObject("Excel.Application")
' makes this class. It holds only what DDRecalcExcel calls and writes one line per call to
' standard output, so a run shows what Excel was asked to do.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class Application
	Public ReadOnly Property Workbooks As New Workbooks

	Public Sub CalculateFull()
		Console.WriteLine("Excel: CalculateFull")
	End Sub

	Public Sub CalculateFullRebuild()
		Console.WriteLine("Excel: CalculateFullRebuild")
	End Sub

	Public Sub Quit()
		Console.WriteLine("Excel: Quit")
	End Sub
End Class

Public Class Workbooks
	''' <summary>Fails for a file that is not there, as Excel does.</summary>
	Public Function Open(ByVal sFile As String) As Workbook
		If Not File.Exists(sFile) Then Throw New FileNotFoundException("Excel cannot find " & sFile, sFile)
		Console.WriteLine("Excel: Open " & sFile)
		Return New Workbook(sFile)
	End Function
End Class

Public Class Workbook
	Private ReadOnly m_sFile As String

	Friend Sub New(ByVal sFile As String)
		m_sFile = sFile
	End Sub

	Public Sub RefreshAll()
		Console.WriteLine("Excel: RefreshAll")
	End Sub

	''' <summary>Fails for a read-only file, as Excel does.</summary>
	Public Sub Save()
		If (File.GetAttributes(m_sFile) And FileAttributes.ReadOnly) <> 0 Then Throw New IOException(m_sFile & " is read-only.")
		Console.WriteLine("Excel: Save")
	End Sub

	Public Sub Close()
		Console.WriteLine("Excel: Close")
	End Sub
End Class
