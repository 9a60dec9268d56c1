Imports Microsoft.Win32

''' <summary>
''' An installed printer, as Windows keeps it for each local printer under
''' HKLM\SYSTEM\CurrentControlSet\Control\Print\Printers.
''' </summary>
Public Class Win32_Printer
	Public PortName As String

	''' <summary>One Win32_Printer per installed printer; none when the key is missing.</summary>
	Public Shared Function GetList() As ArrayList
		Dim aPrinters As New ArrayList
		Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers")
			If oKey IsNot Nothing Then
				For Each sPrinter As String In oKey.GetSubKeyNames()
					Using oPrinterKey As RegistryKey = oKey.OpenSubKey(sPrinter)
						Dim oPrinter As New Win32_Printer
						oPrinter.PortName = CType(oPrinterKey.GetValue("Port", String.Empty), String)
						aPrinters.Add(oPrinter)
					End Using
				Next
			End If
		End Using
		Return aPrinters
	End Function
End Class
