Imports Microsoft.Win32

' The programs share the registry, the trace listeners and the console: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Sets registry values for one test and removes them afterwards.</summary>
Public Class Settings
	Implements IDisposable
	Private ReadOnly m_aKeys As New List(Of String())

	Public Function SetValue(ByVal sKey As String, ByVal sName As String, ByVal sValue As String) As Settings
		Registry.SetValue("HKEY_LOCAL_MACHINE\" & sKey, sName, sValue)
		m_aKeys.Add({sKey, sName})
		Return Me
	End Function

	Public Function SetValue(ByVal sName As String, ByVal sValue As String) As Settings
		Return SetValue("SOFTWARE\Dorneno\Settings", sName, sValue)
	End Function

	''' <summary>Installs a printer on sPort, as Windows keeps it.</summary>
	Public Function AddPrinter(ByVal sPrinter As String, ByVal sPort As String) As Settings
		Return SetValue("SYSTEM\CurrentControlSet\Control\Print\Printers\" & sPrinter, "Port", sPort)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each aKey As String() In m_aKeys
			Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(aKey(0), True)
				If oKey IsNot Nothing Then oKey.DeleteValue(aKey(1), False)
			End Using
			If aKey(0).Contains("\Printers\") Then Registry.LocalMachine.DeleteSubKeyTree(aKey(0), False)
		Next
		Trace.Listeners.Clear()
	End Sub

	''' <summary>A new empty folder under the temp folder.</summary>
	Public Shared Function NewFolder() As String
		Dim sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
		Directory.CreateDirectory(sFolder)
		Return sFolder
	End Function

	''' <summary>Runs a program with the log file value sValue set; returns the day's log.</summary>
	Public Shared Function ReadLog(ByVal sValue As String, ByVal oProgram As Type, ByVal oRun As Action) As String
		Dim sLog As String = Path.Combine(NewFolder(), "trace.log")
		Using oSettings As New Settings
			oSettings.SetValue(sValue, sLog)
			oRun()
			SetShared(oProgram, "m_bEnableLogging", False)
		End Using
		Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(sLog), "trace-" & Date.Now.ToString("yyyyMMdd") & ".log"))
	End Function

	''' <summary>Sets a private shared field of a program's class, such as a cached setting.</summary>
	Public Shared Sub SetShared(ByVal oType As Type, ByVal sField As String, ByVal oValue As Object)
		oType.GetField(sField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, oValue)
	End Sub
End Class
