' Installs a COM message filter on the current thread so that calls to an out-of-process server
' that answers it is busy are retried instead of failing at once. Main registers it before the
' Excel work and revokes it afterwards. Incoming calls are always accepted, and pending messages
' get default processing.
Option Strict Off
Option Explicit On 


Friend Class MessageFilter
	Implements IOleMessageFilter
	
	Public Shared Sub Register()
		Dim newFilter As IOleMessageFilter
		Dim oldFilter As IOleMessageFilter
		
		newFilter = New MessageFilter
		oldFilter = Nothing
		CoRegisterMessageFilter(newFilter, oldFilter)
	End Sub
	
	Public Shared Sub Revoke()
		Dim oldFilter As IOleMessageFilter
		
		oldFilter = Nothing
		' Registering Nothing removes the filter; the filter replaced during Register is not
		' restored.
		CoRegisterMessageFilter(Nothing, oldFilter)
	End Sub
	
	Private Function IOleMessageFilter_HandleInComingCall(ByVal dwCallType As Integer, ByVal hTaskCaller As IntPtr, ByVal dwTickCount As Integer, ByVal lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
		'     Return 0 to process the incoming call; return nonzero to reject it
		IOleMessageFilter_HandleInComingCall = 0 ' SERVERCALL_ISHANDLED
	End Function
	
	Private Function IOleMessageFilter_MessagePending(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Integer, ByVal dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
		'     Return PENDINGMSG_WAITDEFPROCESS to cause the message to be processed
		IOleMessageFilter_MessagePending = 2 'PENDINGMSG_WAITDEFPROCESS
	End Function
	
	Private Function IOleMessageFilter_RetryRejectedCall(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Integer, ByVal dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
		'     SERVERCALL_RETRYLATER: retry the call after 99 milliseconds
		If dwRejectType = 2 Then
			IOleMessageFilter_RetryRejectedCall = 99
		Else
			' Any other rejection is cancelled by returning -1, which reaches the caller as a
			' failed call.
			IOleMessageFilter_RetryRejectedCall = -1
		End If
	End Function
	
	Private Declare Function CoRegisterMessageFilter Lib "Ole32.dll" (ByVal newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Integer
End Class
