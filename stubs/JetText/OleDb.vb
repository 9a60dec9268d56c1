' Stand-in for the Jet text driver (OleDb with Microsoft.Jet.OLEDB.4.0 and 'Text'), which Mono
' does not have. DDMerge compiles this file into its own namespace, so MsgMerge's OleDb names
' bind to these classes before its Imports. It reads what the driver reads: the Data Source
' folder, the table file named in the SELECT, that file's section of schema.ini in the folder
' (Format, CharacterSet); the first line names the columns (HDR=Yes).
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class OleDbConnection
	Friend ReadOnly Folder As String

	Public Sub New(ByVal sConnection As String)
		Dim oBuilder As New DbConnectionStringBuilder()
		oBuilder.ConnectionString = sConnection
		Folder = CStr(oBuilder("Data Source"))
	End Sub

	Public Sub Open()
		If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException(Folder & " is not a valid path.")
	End Sub

	Public Sub Close()
	End Sub
End Class

Public Class OleDbCommand
	Friend ReadOnly CommandText As String
	Friend ReadOnly Connection As OleDbConnection

	Public Sub New(ByVal sCommandText As String, ByVal oConnection As OleDbConnection)
		CommandText = sCommandText
		Connection = oConnection
	End Sub
End Class

Public Class OleDbDataAdapter
	Public SelectCommand As OleDbCommand

	''' <summary>Fills a table named sTable with the rows of the file; returns the row count.</summary>
	Public Function Fill(ByVal oDataSet As DataSet, ByVal sTable As String) As Integer
		Dim sFile As String = Regex.Match(SelectCommand.CommandText, "FROM\s+\[([^\]]+)\]", RegexOptions.IgnoreCase).Groups(1).Value
		Dim sFolder As String = SelectCommand.Connection.Folder
		' Without schema.ini the driver reads comma-separated ANSI text.
		Dim sDelimiter As String = ","
		Dim oEncoding As Encoding = Encoding.Default
		Dim sSchema As String = Path.Combine(sFolder, "schema.ini")
		If File.Exists(sSchema) Then
			Dim bSection As Boolean = False
			For Each sLine As String In File.ReadAllLines(sSchema, Encoding.Default)
				sLine = sLine.Trim()
				If sLine.StartsWith("[") Then
					bSection = String.Compare(sLine, "[" & sFile & "]", True) = 0
				ElseIf bSection AndAlso sLine.Contains("=") Then
					Dim sKey As String = sLine.Substring(0, sLine.IndexOf("=")).Trim().ToUpper()
					Dim sValue As String = sLine.Substring(sLine.IndexOf("=") + 1).Trim()
					If sKey = "FORMAT" AndAlso String.Compare(sValue, "TabDelimited", True) = 0 Then
						sDelimiter = vbTab
					ElseIf sKey = "CHARACTERSET" AndAlso String.Compare(sValue, "UNICODE", True) = 0 Then
						oEncoding = Encoding.Unicode
					End If
				End If
			Next
		End If

		Dim oTable As New DataTable(sTable)
		For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, sFile), oEncoding)
			If sLine.Length = 0 Then Continue For
			Dim aFields() As String = sLine.Split(New String() {sDelimiter}, StringSplitOptions.None)
			If oTable.Columns.Count = 0 Then
				For Each sColumn As String In aFields
					oTable.Columns.Add(sColumn, GetType(String))
				Next
				Continue For
			End If
			Dim oRow As DataRow = oTable.NewRow()
			For i As Integer = 0 To Math.Min(aFields.Length, oTable.Columns.Count) - 1
				oRow(i) = aFields(i)
			Next
			oTable.Rows.Add(oRow)
		Next
		oDataSet.Tables.Add(oTable)
		Return oTable.Rows.Count
	End Function
End Class
