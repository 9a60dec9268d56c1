' Implements the COM IOleMessageFilter so that COM calls rejected by a busy server are retried
' rather than failing at once. Register installs a new filter for the calling thread and Revoke
' removes it, so calls made between the two get this handling. The filter returned as previous is
' discarded by both, so it is not restored.
Imports System.Runtime.InteropServices

<ComImport(), Guid("00000016-0000-0000-C000-000000000046"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Interface IOleMessageFilter
	<PreserveSig()> _
	Function HandleInComingCall( _
		ByVal dwCallType As Int32, _
		ByVal hTaskCaller As IntPtr, _
		ByVal dwTickCount As Int32, _
		ByVal lpInterfaceInfo As IntPtr) _
		As Int32

	<PreserveSig()> _
	Function RetryRejectedCall( _
		ByVal hTaskCallee As IntPtr, _
		ByVal dwTickCount As Int32, _
		ByVal dwRejectType As Int32) _
		As Int32

	<PreserveSig()> _
	Function MessagePending( _
		ByVal hTaskCallee As IntPtr, _
		ByVal dwTickCount As Int32, _
		ByVal dwPendingType As Int32) _
		As Int32
End Interface

Class MessageFilter
	Implements IOleMessageFilter

	Private Declare Function CoRegisterMessageFilter Lib "Ole32.dll" _
	   (ByVal newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Int32

	Public Shared Sub Register()
		Dim newFilter As IOleMessageFilter = New MessageFilter()
		Dim oldFilter As IOleMessageFilter = Nothing
		CoRegisterMessageFilter(newFilter, oldFilter)
	End Sub

	Public Shared Sub Revoke()
		Dim oldFilter As IOleMessageFilter = Nothing
		CoRegisterMessageFilter(Nothing, oldFilter)
	End Sub

	Private Function HandleInComingCall(ByVal dwCallType As Integer, ByVal hTaskCaller As IntPtr, ByVal dwTickCount As Integer, ByVal lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
		'Return zero to indicate, that the incoming call is to be processed
		Return 0
	End Function

	Private Function RetryRejectedCall(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Integer, ByVal dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
		' Reject type 2 means the server asked to retry later; a return from 0 to 99 tells COM to
		' retry immediately, while -1 cancels the call.
		If (dwRejectType = 2) Then
			Return 99
		Else
			Return -1
		End If
	End Function

	Private Function MessagePending(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Integer, ByVal dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
		' 2 asks COM to keep waiting and let pending messages get default processing.
		Return 2
	End Function
End Class
