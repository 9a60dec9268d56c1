''' <summary>
''' Holds one mail item's data: creation time, current and original subject and recipient,
''' last-modified time and a sent-mail count. Its properties only wrap private fields without
''' checks, so they act like the public fields.
''' </summary>
Friend Class MailItemProperties
	Public CreationTime As Date

	Private m_sSubject As String
	Public Property Subject() As String
		Get
			Return m_sSubject
		End Get
		Set(ByVal Value As String)
			m_sSubject = Value
		End Set
	End Property

	Public OriginalSubject As String
	Public SendTo As String
	Public OriginalTo As String

	Private m_dtLastModifiedDateTime As DateTime
	Public Property LastModifiedDateTime() As DateTime
		Get
			Return m_dtLastModifiedDateTime
		End Get
		Set(ByVal Value As DateTime)
			m_dtLastModifiedDateTime = Value
		End Set
	End Property

	Private m_iSentMailCount As Integer
	Public Property SentMailCount() As Integer
		Get
			Return m_iSentMailCount
		End Get
		Set(ByVal Value As Integer)
			m_iSentMailCount = Value
		End Set
	End Property

End Class
