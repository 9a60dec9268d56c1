' Stand-in for Outlook, a host program that cannot run here, and for its interop types, which
' no registry serves. CreateObject("Outlook.Application") makes ApplicationClass. It holds only
' what DDMerge calls: .msg files are read with MsgReader and written with MsgKit, and a
' displayed message is sent a moment later, as a user pressing Send would: a sent copy goes
' into Sent Items and the message's inspector closes.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports MsgReader.Outlook

''' <summary>
''' A session (NameSpaceClass) holds the open inspectors and the only folder, Sent Items.
''' OpenSharedItem reads a .msg into a MailItemClass whose property setters raise PropertyChange.
''' Display adds the item's inspector and starts a one-second timer. On the tick a copy of the item
''' goes into Sent Items, which raises ItemAdd, and the inspector is removed, so Inspectors.Count
''' falls back.
''' </summary>
Public Interface Items
	Event ItemAdd(ByVal Item As Object)
End Interface

Public Interface MailItem
	Property Subject As String
	Property [To] As String
	Sub SaveAs(ByVal Path As String, ByVal Type As Object)
	Event PropertyChange(ByVal Name As String)
End Interface

<ProgId("Outlook.Application")>
Public Class ApplicationClass
	Public ReadOnly Property Session As New NameSpaceClass

	Public ReadOnly Property Inspectors As Inspectors
		Get
			Return Session.Inspectors
		End Get
	End Property

	''' <summary>
	''' Type is ignored and the one session is returned, unlike Outlook, which accepts only "MAPI".
	''' </summary>
	Public Function GetNamespace(ByVal Type As String) As NameSpaceClass
		Return Session
	End Function
End Class

Public Class NameSpaceClass
	Friend ReadOnly Inspectors As New Inspectors
	Friend ReadOnly SentMail As New MAPIFolder
	Public ReadOnly Folders As New List(Of MAPIFolder) From {SentMail}

	''' <summary>
	''' All four arguments are ignored and nothing happens, unlike Outlook, which logs on to a mail
	''' profile.
	''' </summary>
	Public Sub Logon(ByVal Profile As Object, ByVal Password As Object, ByVal ShowDialog As Object, ByVal NewSession As Object)
	End Sub

	''' <summary>Sent Items (5) is the only folder this stand-in keeps.</summary>
	Public Function GetDefaultFolder(ByVal FolderType As Integer) As MAPIFolder
		If FolderType <> 5 Then Throw New ArgumentException("Only Sent Items (5) is kept here.")
		Return SentMail
	End Function

	Public Function OpenSharedItem(ByVal Path As String) As MailItemClass
		Return New MailItemClass(Me, Path)
	End Function
End Class

Public Class Inspector
End Class

''' <summary>The open inspectors, numbered from 1 as in Outlook.</summary>
Public Class Inspectors
	Friend ReadOnly List As New List(Of Inspector)

	Public ReadOnly Property Count As Integer
		Get
			Return List.Count
		End Get
	End Property

	Public Function Item(ByVal Index As Integer) As Inspector
		Return List(Index - 1)
	End Function
End Class

Public Class MAPIFolder
	Public ReadOnly Property Items As New ItemsClass
End Class

Public Class ItemsClass
	Implements Items
	Private ReadOnly m_aItems As New List(Of MailItemClass)

	Public Event ItemAdd(ByVal Item As Object) Implements Items.ItemAdd

	Public Function GetFirst() As Object
		Return If(m_aItems.Count > 0, m_aItems(0), Nothing)
	End Function

	Public Function GetLast() As Object
		Return If(m_aItems.Count > 0, m_aItems(m_aItems.Count - 1), Nothing)
	End Function

	Friend Sub Add(ByVal oItem As MailItemClass)
		m_aItems.Add(oItem)
		RaiseEvent ItemAdd(oItem)
	End Sub
End Class

Public Class MailItemClass
	Implements MailItem
	Private ReadOnly m_oSession As NameSpaceClass
	Private ReadOnly m_oInspector As New Inspector
	Private WithEvents m_tmrSend As Timer
	Private m_sSenderEmail As String
	Private m_sSenderName As String
	Private m_sSubject As String
	Private m_sTo As String
	Private m_sCC As String
	Private m_sBCC As String
	Private m_sBody As String
	Private m_sHTMLBody As String

	Public Event PropertyChange(ByVal Name As String) Implements MailItem.PropertyChange

	Public Property LastModificationTime As Date = Date.Now
	''' <summary>Date.MinValue until the message is sent.</summary>
	Public Property SentOn As Date

	Friend Sub New(ByVal oSession As NameSpaceClass, ByVal sPath As String)
		m_oSession = oSession
		Using oMsg As New Storage.Message(sPath, System.IO.FileAccess.Read)
			m_sSenderEmail = If(oMsg.Sender Is Nothing, String.Empty, oMsg.Sender.Email)
			m_sSenderName = If(oMsg.Sender Is Nothing, String.Empty, oMsg.Sender.DisplayName)
			m_sSubject = oMsg.Subject
			m_sTo = GetRecipients(oMsg, RecipientType.To)
			m_sCC = GetRecipients(oMsg, RecipientType.Cc)
			m_sBCC = GetRecipients(oMsg, RecipientType.Bcc)
			m_sBody = oMsg.BodyText
			m_sHTMLBody = oMsg.BodyHtml
		End Using
	End Sub

	''' <summary>Display names, or addresses where there is none, separated by "; ".</summary>
	Private Shared Function GetRecipients(ByVal oMsg As Storage.Message, ByVal eType As RecipientType) As String
		Dim aNames As New List(Of String)
		For Each oRecipient As Storage.Recipient In oMsg.Recipients
			If oRecipient.Type = eType Then aNames.Add(If(String.IsNullOrEmpty(oRecipient.DisplayName), oRecipient.Email, oRecipient.DisplayName))
		Next
		Return String.Join("; ", aNames)
	End Function

	Private Sub SetProperty(ByRef sField As String, ByVal sValue As String, ByVal sName As String)
		sField = sValue
		LastModificationTime = Date.Now
		RaiseEvent PropertyChange(sName)
	End Sub

	Public Property Subject As String Implements MailItem.Subject
		Get
			Return m_sSubject
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sSubject, Value, "Subject")
		End Set
	End Property

	Public Property [To] As String Implements MailItem.To
		Get
			Return m_sTo
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sTo, Value, "To")
		End Set
	End Property

	Public Property CC As String
		Get
			Return m_sCC
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sCC, Value, "CC")
		End Set
	End Property

	Public Property BCC As String
		Get
			Return m_sBCC
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sBCC, Value, "BCC")
		End Set
	End Property

	Public Property Body As String
		Get
			Return m_sBody
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sBody, Value, "Body")
		End Set
	End Property

	''' <summary>A plain text message has no HTML body to read.</summary>
	Public Property HTMLBody As String
		Get
			If m_sHTMLBody Is Nothing Then Throw New COMException("The message has no HTML body.")
			Return m_sHTMLBody
		End Get
		Set(ByVal Value As String)
			SetProperty(m_sHTMLBody, Value, "HTMLBody")
		End Set
	End Property

	Public Function GetInspector() As Inspector
		Return m_oInspector
	End Function

	''' <summary>Opens the inspector; the timer then sends the message as the user would.</summary>
	Public Sub Display()
		If Not m_oSession.Inspectors.List.Contains(m_oInspector) Then m_oSession.Inspectors.List.Add(m_oInspector)
		m_tmrSend = New Timer()
		m_tmrSend.Interval = 1000
		m_tmrSend.Start()
	End Sub

	Private Sub m_tmrSend_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_tmrSend.Tick
		m_tmrSend.Stop()
		Console.WriteLine("Outlook: Send """ & m_sSubject & """ to " & m_sTo)
		SentOn = Date.Now
		' The sent copy shares this message's fields.
		Dim oSent As MailItemClass = DirectCast(MemberwiseClone(), MailItemClass)
		oSent.LastModificationTime = SentOn
		m_oSession.SentMail.Items.Add(oSent)
		m_oSession.Inspectors.List.Remove(m_oInspector)
	End Sub

	''' <summary>Writes the message as a .msg file, whatever the Type.</summary>
	Public Sub SaveAs(ByVal Path As String, ByVal Type As Object) Implements MailItem.SaveAs
		Using oEmail As New MsgKit.Email(New MsgKit.Sender(m_sSenderEmail, m_sSenderName), m_sSubject, SentOn = Date.MinValue)
			For Each sName As String In Split(m_sTo, ";")
				If sName.Trim().Length > 0 Then oEmail.Recipients.AddTo(sName.Trim(), sName.Trim())
			Next
			For Each sName As String In Split(m_sCC, ";")
				If sName.Trim().Length > 0 Then oEmail.Recipients.AddCc(sName.Trim(), sName.Trim())
			Next
			For Each sName As String In Split(m_sBCC, ";")
				If sName.Trim().Length > 0 Then oEmail.Recipients.AddBcc(sName.Trim(), sName.Trim())
			Next
			oEmail.BodyText = m_sBody
			oEmail.BodyHtml = m_sHTMLBody
			If SentOn <> Date.MinValue Then oEmail.SentOn = SentOn.ToUniversalTime()
			oEmail.Save(Path)
		End Using
	End Sub
End Class
