' Stand-in for the Jet text driver (OleDb with Microsoft.Jet.OLEDB.4.0 and 'Text'), which Mono
' does not have. DDMerge compiles this file into its own namespace, so MsgMerge's OleDb names
' bind to these classes before its Imports. It reads what the driver reads: the Data Source
' folder, the table file named in the SELECT, that file's section of schema.ini in the folder
' (Format, CharacterSet) and HDR (the first line names the columns).
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class OleDbConnection
	Friend ReadOnly Folder As String
	Friend ReadOnly HasHeader As Boolean

	Public Sub New(ByVal sConnection As String)
		Dim oBuilder As New DbConnectionStringBuilder()
		oBuilder.ConnectionString = sConnection
		Folder = CStr(oBuilder("Data Source"))
		HasHeader = Not Regex.IsMatch(CStr(oBuilder("Extended Properties")), "HDR\s*=\s*No", RegexOptions.IgnoreCase)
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
					If sKey = "FORMAT" Then
						Dim oMatch As Match = Regex.Match(sValue, "^Delimited\((.)\)$", RegexOptions.IgnoreCase)
						If String.Compare(sValue, "TabDelimited", True) = 0 Then
							sDelimiter = vbTab
						ElseIf oMatch.Success Then
							sDelimiter = oMatch.Groups(1).Value
						End If
					ElseIf sKey = "CHARACTERSET" AndAlso String.Compare(sValue, "UNICODE", True) = 0 Then
						oEncoding = Encoding.Unicode
					ElseIf sKey = "CHARACTERSET" AndAlso IsNumeric(sValue) Then
						oEncoding = Encoding.GetEncoding(CInt(sValue))
					End If
				End If
			Next
		End If

		Dim oTable As New DataTable(sTable)
		Dim bFirst As Boolean = True
		For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, sFile), oEncoding)
			If sLine.Length = 0 Then Continue For
			Dim aFields() As String = sLine.Split(New String() {sDelimiter}, StringSplitOptions.None)
			For i As Integer = 0 To aFields.Length - 1
				' A value in double quotes loses them, and a doubled quote inside stands for one.
				If aFields(i).Length > 1 AndAlso aFields(i).StartsWith("""") AndAlso aFields(i).EndsWith("""") Then
					aFields(i) = aFields(i).Substring(1, aFields(i).Length - 2).Replace("""""", """")
				End If
			Next
			If bFirst Then
				' Columns with no name in the header are called F1, F2 and so on, by position.
				For i As Integer = 0 To aFields.Length - 1
					oTable.Columns.Add(If(SelectCommand.Connection.HasHeader AndAlso aFields(i).Length > 0, aFields(i), "F" & (i + 1)), GetType(String))
				Next
				bFirst = False
				If SelectCommand.Connection.HasHeader Then Continue For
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
