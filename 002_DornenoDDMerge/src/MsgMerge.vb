Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.Office.Interop

Partial Public Class MsgMerge

#Region " DataMembers "

    Private m_sTemplate As String
    Private m_sOutput As String
    Private m_sData As String
    Private WithEvents m_SentItems As Outlook.Items
    Private WithEvents m_MailItem As Outlook.MailItem
    Private m_aSendAndSave As New List(Of MailItemProperties)
    Private m_bSaved As Boolean
    Private m_oMailItemProperties As New MailItemProperties

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_VISIBLE As Integer = &H10000000

    Private Shared m_bShowMsgWarning As Boolean? = Nothing
    Private Shared ReadOnly m_oShowMsgWarningLock As New Object()

#End Region

#Region " Events "

    ''' <summary>
    ''' sResID names a progress step such as "MERGING". iValue is a percentage from 0 to 100.
    ''' </summary>
    Public Event ShowProgress(sResID As String, iValue As Integer)

#End Region

#Region " Win32 API "

    <DllImport("user32.dll", EntryPoint:="FindWindowEx", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindWindowEx(parentHandle As IntPtr, childAfter As IntPtr, lclassName As String, windowTitle As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong", SetLastError:=True)>
    Public Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowText", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowText(hwnd As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, cch As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect", SetLastError:=True)>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="FindWindow", SetLastError:=True)>
    Private Shared Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
    End Function

#End Region

#Region " Properties "

    Public Shared ReadOnly Property ShowMsgWarning As Boolean
        Get
            ' Double-checked under the lock, so the registry is read at most once per process.
            ' Later changes to the value are not seen.
            If m_bShowMsgWarning.HasValue Then
                Return m_bShowMsgWarning.Value
            Else
                SyncLock m_oShowMsgWarningLock
                    If m_bShowMsgWarning.HasValue Then
                        Return m_bShowMsgWarning.Value
                    End If

                    Dim bShow As Boolean = False
                    Try
                        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Dorneno\Settings", False)
                            If oKey IsNot Nothing Then
                                Dim oValue As Object = oKey.GetValue("DDMergeShowMsgWarning", Nothing)
                                ' Only a value reading "1" after trimming turns the warning
                                ' on. A missing key, any other value or any error gives False.
                                If oValue IsNot Nothing AndAlso oValue.ToString().Trim() = "1" Then
                                    bShow = True
                                End If
                            End If
                        End Using
                    Catch ex As Exception
                        bShow = False
                    End Try

                    m_bShowMsgWarning = bShow
                    Return bShow
                End SyncLock
            End If
        End Get
    End Property

#End Region

    'aantal parameters meegeven met email template en csv file
#Region " Class Constructors "
    Public Sub New(sTemplate As String, sMessageData As String)
        Try
            Trace.WriteLine("New(" & sTemplate & "," & sMessageData & ")")
            'create temp dir and copy template (so data in general folder not affected)
            m_sTemplate = Path.ChangeExtension(Path.GetTempFileName, Path.GetExtension(sTemplate))
            ' The merge works on temp copies. The template copy keeps its extension, and the
            ' data file gets its own temp file.
            m_sData = Path.GetTempFileName
            ' The caller's template path is where the merged or sent message is saved, so that
            ' message replaces the template file.
            m_sOutput = sTemplate
            File.Copy(sTemplate, m_sTemplate, True)
            Trace.WriteLine("Template [" & sTemplate & "] copied to [" & m_sTemplate & "]")
            'copying data file
            File.Copy(sMessageData, m_sData, True)
            'Delete temp msg file possibly pending (DCS-10707)
            File.Delete(sMessageData)
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub


#End Region

    'want to merge changed names as well...
#Region " Class Methods "
    ' --------------------------------------------------------------------------------------------------


    Public Sub Merge()
        Try
            RaiseEvent ShowProgress("OPEN_OUTLOOK", 0)
            Dim oOutlook As Object
            oOutlook = CreateObject("Outlook.Application")
            If (Not oOutlook Is Nothing) Then
                ' Request Mergefile-dataset
                ' En voer de merge uit voor alle ontvangers
                ParseEmail(oOutlook)
            End If

        Catch oException As Exception
            Trace.Write(oException)
        End Try
    End Sub

    ' --------------------------------------------------------------------------------------------------


    Private Sub ParseEmail(ByRef oOutlook As Object)
        Try
            Trace.Write("ParseEmail(" & m_sData & "," & m_sTemplate & ")")

            'Parse CSV file into DataTable
            RaiseEvent ShowProgress("PARSE_MAILDATA", 25)
            Dim oMergeTable As DataTable = ParseMergeFile(m_sData)

            ' The merge needs at least one data row. Otherwise the template is neither opened
            ' nor shown.
            If (oMergeTable IsNot Nothing) AndAlso (oMergeTable.Rows.Count > 0) Then

                'prime MAPI before opening inspector
                TryMAPI(oOutlook)

                'Create Email
                RaiseEvent ShowProgress("CREATE_MAIL", 50)
                Trace.Write("ParseEmail: OpenSharedItem [" & m_sTemplate & "]")

                'Create Email item and open inspector window
                Dim oMailItem As Object = oOutlook.Session.OpenSharedItem(m_sTemplate)
                ' The inspector is created, and the message loop briefly run, before the body
                ' is read or written.
                TouchInspector(oMailItem)

                'merge into new item

                RaiseEvent ShowProgress("MERGING", 75)
                Dim sHtml As String = Nothing
                Dim sPlainText As String = Nothing

                ' Probeer respectievelijk de HTML en Ascii-versie van de body te parsen.
                ' Deze moeten hetzelfde aantal parameters bevatten (maar kunnen op verschillende volgorde staan)
                'TryGetHtmlBody heeft ByRef html in plaats maken van m_sHtmlBody om proble bij
                'multithreading te voorkomen.
                Dim bMergeHtml As Boolean = TryGetHtmlBody(oMailItem, sHtml)

                ' Plain text is read only when reading HTMLBody threw. When the HTML read
                ' works, only the HTML body is merged.
                If Not bMergeHtml Then sPlainText = TryGetPlainTextBody(oMailItem)

                ' Voer de merge uit op de HTML or plain text body
                Try
                    If bMergeHtml AndAlso (sHtml IsNot Nothing) Then
                        Dim sParsedhtml As Object = ParseMessagePart(sHtml, oMergeTable, True)
                        oMailItem.HTMLBody = sParsedhtml
                        Trace.WriteLine("ParseEmail: HTMLBody merged OK.")

                    ElseIf (sPlainText IsNot Nothing) Then
                        Dim sParsedPlainText As Object = ParseMessagePart(sPlainText, oMergeTable)
                        oMailItem.Body = sParsedPlainText
                        Trace.WriteLine("ParseEmail: Body merged OK.")
                    Else
                        'No Html or plain text body found....
                        Trace.WriteLine("ParseEmail: No body content found to merge.")
                    End If
                Catch ex As Exception
                    Trace.WriteLine("ParseEmail [MERGE BODY]: " & ex.ToString)
                    ' The exception goes on to the outer handler. That skips the subject and
                    ' recipient merge, and the message is never shown.
                    Throw
                End Try

                'merging subject, To etc
                oMailItem.Subject = ParseMessagePart(oMailItem.Subject, oMergeTable)
                oMailItem.To = ParseMessagePart(oMailItem.To, oMergeTable)
                oMailItem.CC = ParseMessagePart(oMailItem.CC, oMergeTable)
                oMailItem.BCC = ParseMessagePart(oMailItem.BCC, oMergeTable)

                RaiseEvent ShowProgress("DONE", 100)
                oMailItem.Display()

                'do some wait to allow user to change and send email
                WaitForSending(oMailItem, oOutlook)
            End If
        Catch oException As Exception
            Trace.Write(oException)
        End Try
    End Sub

    ''' <summary>
    ''' Reads body of Outlook mail item as plain text.
    ''' </summary>
    ''' <param name="oMailItem"></param>
    ''' <returns>A string containing the body of the Outlook mail item.</returns>
    Private Shared Function TryGetPlainTextBody(oMailItem As Object) As String
        ' The result starts as an empty string, not Nothing. After a failed read the caller
        ' therefore still takes the plain-text branch and writes an empty body.
        Dim sBody As String = String.Empty
        Try
            sBody = oMailItem.Body
            Trace.WriteLine("TryGetPlainTextBody: Body read OK.")
        Catch ex As Exception
            Trace.WriteLine("TryGetPlainTextBody: " & ex.ToString)
        End Try
        Return sBody
    End Function

    ''' <summary>
    ''' Read HTML body of Outlook mail item.
    ''' </summary>
    ''' <param name="oMailItem"></param>
    ''' <returns>True when the HTML body of the Outlook mail item could be read.</returns>
    Private Shared Function TryGetHtmlBody(oMailItem As Object, ByRef html As String) As Boolean
        Try
            'Niet opslaan in member variable voorkom dat multithreaded praktijken en 
            'later de prints van de 1e run mengen voor de 2de!
            html = oMailItem.HTMLBody
            Trace.WriteLine("TryGetHtmlBody: OK")
            Return True
        Catch ex As Exception
            Trace.WriteLine("TryGetHtmlBody: " & ex.ToString)
            Return False
        End Try
    End Function

#Region "Helper Methods"

    ''' <summary>
    ''' Helper methode. Source https://stackoverflow.com/posts/25810720/revisions
    ''' </summary>
    ''' <param name="oMailItem"></param>
    Private Shared Sub TouchInspector(oMailItem As Object)
        Try
            Dim inspector = oMailItem.GetInspector
            Application.DoEvents()
            Thread.Sleep(50)
        Catch ex As Exception
            Trace.Write("ParseEmail: GetInspector non-fatal: " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handig:
    ''' https://support.microsoft.com/en-us/help/290526/-trusted-zone-buttons-are-out-of-service-due-to-an-incompatibility-wi
    ''' 2.5 Try a MAPI call
    ''' The program should try to obtain the Namespace (and the Session) without OOM security blocking.
    ''' Call a MAPI function through the Namespace (or Session) to trick Outlook in thinking that you are trying to access information that is low-risk, such as MAPI folders or Outlook user's profile. Avoid using the Items collection within MAPIFolder objects (for example, ..Items.Add("IPM.Note").Send), as this method triggers the message box if you have over 25 items in the Items collection.
    ''' </summary>
    ''' <param name="oOutlook"></param>
    Private Shared Sub TryMAPI(oOutlook As Object)
        ' Any failure here is logged and ignored, and the merge goes on.
        Try
            'https://support.microsoft.com/en-us/kb/290526
            Trace.Write("TryMAPI: Priming MAPI session ...")

            Dim ns As Object
            ns = oOutlook.GetNamespace("MAPI")
            ' An empty profile and password, with ShowDialog and NewSession set to False,
            ' attach to the current session without prompting.
            ns.Logon("", "", False, False)

            ' Reading the folder count forces a real MAPI call. Its result is only logged.
            Trace.Write("TryMAPI: ns.Folders.Count = " + ns.Folders.Count.ToString)
        Catch ex As Exception
            Trace.Write("TryMAPI: MAPI prime failed (non-fatal): " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Waits while the displayed message is open and not yet saved, and saves the sent message over
    ''' the template path (m_sOutput).
    ''' </summary>
    Private Sub WaitForSending(ByRef oMailItem As Object, ByRef oOutlook As Object)
        Dim oWaitingForm As WaitingForm = Nothing
        Try
            m_oMailItemProperties.Subject = oMailItem.Subject
            m_oMailItemProperties.OriginalSubject = m_oMailItemProperties.Subject
            m_oMailItemProperties.SendTo = oMailItem.To
            m_oMailItemProperties.OriginalTo = m_oMailItemProperties.SendTo
            m_oMailItemProperties.LastModifiedDateTime = oMailItem.LastModificationTime

            'watch the message and the Sent Items folder (5)
            Dim oSentFolder As Object = oOutlook.GetNamespace("MAPI").GetDefaultFolder(5)
            m_MailItem = oMailItem
            m_SentItems = oSentFolder.Items

            If ShowMsgWarning Then
                oWaitingForm = WaitingForm.ShowWhileWaiting(GetOutlookMailWindowPosition(oMailItem))
            End If

            Dim oInspectors As Object = oOutlook.Inspectors
            Dim oInspector As Object = oMailItem.GetInspector
            While IsInspector(oInspectors, oInspector) AndAlso Not m_bSaved
                Application.DoEvents()
                Thread.Sleep(100)
            End While

            If Not m_bSaved Then
                Dim oSentItem As Object = GetSentMailItem(oSentFolder, m_oMailItemProperties.LastModifiedDateTime, m_oMailItemProperties.Subject)
                If oSentItem IsNot Nothing Then
                    Trace.WriteLine("Sent mail item found, saving to " + m_sOutput)
                    oSentItem.SaveAs(m_sOutput, 3)
                    m_bSaved = True
                End If
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        If oWaitingForm IsNot Nothing Then
            oWaitingForm.Close()
        End If
        m_MailItem = Nothing
        m_SentItems = Nothing
    End Sub

    Private Function IsInspector(ByRef oInspectors As Object, ByRef oInspector As Object) As Boolean
        Try
            ' Outlook collections are 1-based, hence 1 To Count.
            For i As Integer = 1 To oInspectors.Count
                If (oInspectors.Item(i) Is oInspector) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        Return False
    End Function

    'changing of SAME FORM (eg follow up) MESSES UP EVENT from INSPECTORS!
    'when typing a full name of a distriution list, an inspector is opened, but the window is explicitly closed!
    Private Shared Function GetInspectorWnd(ByRef oInspector As Object) As IntPtr
        Dim hwndInsp As IntPtr = IntPtr.Zero
        Dim hwndSibling As IntPtr
        Dim sInsp As String
        Dim sClass As String

        'Get inspector window
        Dim sCaption As String = CType(oInspector.Caption, String)
        ' EditorType 4 is the Word editor, and before Outlook 12 its window class is
        ' "OpusApp". Val reads the leading number, so "11.0.8169" gives 11.
        If (oInspector.EditorType = 4) And (Val(oInspector.Application.Version) < 12) Then
            sClass = "OpusApp"
        Else
            sClass = "rctrl_renwnd32"
        End If
        ' Each search continues after the last window found. It walks the top-level windows of
        ' that class until one's text starts with the caption, compared case-insensitively.
        ' IntPtr.Zero is returned when none matches.
        Do
            hwndSibling = FindWindowEx(IntPtr.Zero, hwndInsp, sClass & Chr(0), oInspector.Caption)
            If (hwndSibling.ToInt32 <> 0) Then
                hwndInsp = hwndSibling
                sInsp = Space(255)
                Call GetWindowText(hwndInsp, sInsp, Len(sInsp))
                If (InStr(1, sInsp, sCaption, CompareMethod.Text) = 1) Then
                    Return hwndInsp
                End If
            End If
        Loop While (hwndSibling.ToInt32 <> 0)
        Return IntPtr.Zero
    End Function

    Private Function IsWindowVisible(hwnd As IntPtr) As Boolean
        Try
            ' Only the WS_VISIBLE bit of the window style is tested. Any failure counts as not
            ' visible.
            Return (GetWindowLong(hwnd, GWL_STYLE).ToInt32 And WS_VISIBLE) = WS_VISIBLE
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub m_MailItem_PropertyChange(Name As String) Handles m_MailItem.PropertyChange
        'Monitor changed recipients in order to create an event when the mail is sent'
        'after changed properties
        Select Case Name
            Case "ConversationTopic"
                m_oMailItemProperties.Subject = m_MailItem.Subject
                ' The original value is moved forward, so each later change is compared with
                ' the previous one, not with the merged start value.
                If (m_oMailItemProperties.Subject <> m_oMailItemProperties.OriginalSubject) Then
                    Trace.WriteLine("Detected changed subject: " + m_oMailItemProperties.Subject)
                    m_oMailItemProperties.OriginalSubject = m_oMailItemProperties.Subject
                End If
            Case "To"
                m_oMailItemProperties.SendTo = m_MailItem.To
                If (m_oMailItemProperties.SendTo <> m_oMailItemProperties.OriginalTo) Then
                    Trace.WriteLine("Detected changed adressee: " + m_oMailItemProperties.SendTo)
                    m_oMailItemProperties.OriginalTo = m_oMailItemProperties.SendTo
                End If
        End Select

        'Try to save updated mailitem properties to file to monitor
        'if mail was sent with updated subject or recipient
        m_MailItem.SaveAs(m_sOutput, 3)
    End Sub

    Private Sub m_SentItems_ItemAdd(oMailItem As Object) Handles m_SentItems.ItemAdd
        Try
            Trace.WriteLine("Detected new mail in sent items")
            Dim dtTime As DateTime = Nothing
            Try
                dtTime = GetSentTime(oMailItem)
            Catch
            End Try
            'compare time to minute only
            If (dtTime >= m_oMailItemProperties.LastModifiedDateTime) AndAlso
                (String.Compare(m_oMailItemProperties.Subject, oMailItem.Subject, True) = 0) Then
                Trace.WriteLine("Mail item found, saving to " + m_sOutput)
                ' This overwrites the template path given to the constructor with the sent
                ' message.
                oMailItem.SaveAs(m_sOutput, 3)
                m_bSaved = True
            Else
                Dim sb As New StringBuilder()
                sb.AppendLine("Subject or date are different.")
                sb.AppendLine("Mail subject    : " + (oMailItem.Subject))
                sb.AppendLine("Expected subject: " + m_oMailItemProperties.Subject)
                sb.AppendLine("Mail date       : " + dtTime.ToString())
                sb.AppendLine("Expected date   : " + m_oMailItemProperties.LastModifiedDateTime.ToString())
                Trace.WriteLine(sb.ToString())
            End If
            Try
                ' Every item passed to this handler is released here, matched or not.
                Marshal.ReleaseComObject(oMailItem)
            Catch ex As Exception
                Trace.Write(ex)
            End Try
            oMailItem = Nothing
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub

    Private Function GetSentMailItem(ByRef oFolder As Object, dtLastModifiedDate As DateTime, sSubject As String) As Object
        'find sent mail item
        Dim sItemSubject As String
        Dim dtTime As DateTime
        Dim oItem As Object = Nothing
        ' There are at most two passes, each checking the first and then the last item of the
        ' folder, with 1.5 seconds between them. Nothing is returned after the second miss. A
        ' Nothing subject matches any subject.
        For i As Integer = 0 To 1
            dtTime = DateTime.MinValue
            Try
                oItem = oFolder.Items.GetFirst
                dtTime = GetSentTime(oItem)
                sItemSubject = oItem.Subject
            Catch

            End Try
            If (dtTime >= dtLastModifiedDate) AndAlso ((sSubject Is Nothing) OrElse (sItemSubject = sSubject)) Then
                Exit For
            Else
                'mail item should be latest item, but when not yet found try for 1 time and 1.5 secs extra sleep... may cause lockup prob!?)   
                Try
                    oItem = oFolder.Items.GetLast
                    dtTime = GetSentTime(oItem)
                    sItemSubject = oItem.Subject
                    If (dtTime < dtLastModifiedDate) OrElse ((sSubject IsNot Nothing) AndAlso (sItemSubject <> sSubject)) Then
                        Trace.WriteLine("Message could not be found")
                        oItem = Nothing
                        If (i = 1) Then Return Nothing
                    Else
                        Trace.WriteLine("Found [" + sItemSubject + "] sent " + dtTime.ToString())
                        Exit For
                    End If
                Catch
                    Trace.WriteLine("Found item is not a mail item")
                End Try
                Thread.Sleep(1500)
            End If
        Next
        Return oItem
    End Function

    Private Function GetSentTime(ByRef oMailItem As Object) As DateTime
        GetSentTime = DateTime.MinValue
        Try
            If (oMailItem IsNot Nothing) Then
                ' LastModificationTime is kept when SentOn cannot be converted. If both fail,
                ' DateTime.MinValue is returned.
                GetSentTime = oMailItem.LastModificationTime
                GetSentTime = CDate(oMailItem.SentOn)
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Merges the data into a plain text message part.
    ''' </summary>
    Private Function ParseMessagePart(sInputText As String, ByRef dtMergeData As DataTable) As String
        Return ParseMessagePart(sInputText, dtMergeData, False)
    End Function

    ''' <summary>
    ''' Merges the data into a plain text or HTML message part.
    ''' </summary>
    Private Function ParseMessagePart(sInputText As String, ByRef dtMergeData As DataTable, bIsHtml As Boolean) As String
        Dim iCounter As Integer
        Dim sMergeName As String
        Dim sTargetText As String

        Dim spaceChar As String = Convert.ToChar(160)

        Try
            If (sInputText IsNot Nothing) AndAlso (sInputText.Length > 0) Then
                ' Every column is tried against the text. A column without a matching
                ' placeholder leaves the text unchanged.
                For iCounter = 0 To dtMergeData.Columns.Count - 1
                    sTargetText = String.Empty

                    Try
                        'save the sTargetText value as it is
                        sTargetText = dtMergeData.Rows(0)(iCounter)

                        If bIsHtml Then
                            'avoid problems with HTML encoding (for HTML-mail)
                            sTargetText = HtmlEncode(sTargetText)

                            'Also add <br> for HTML return char
                            sTargetText = sTargetText.Replace("%CR%", "<br />" + vbCr)
                        Else
                            sTargetText = sTargetText.Replace("%CR%", vbCr)
                        End If

                        sTargetText = sTargetText.Replace("%LF%", vbLf)

                        'no-breakable-space vervangen door gewone space
                        'Word --> "full" char code
                        'Outlook --> "decimal" char code
                        sTargetText = sTargetText.Replace(spaceChar, " ")
                    Catch
                        'ignore errors; sTargetText will remain an empty string effectively erasing the bookmark
                    End Try

                    sMergeName = "<" & dtMergeData.Columns(iCounter).ColumnName & ">"
                    If bIsHtml = True Then
                        ' An HTML body holds the angle brackets of the placeholder as
                        ' entities, so "<Name>" has to be searched for as "&lt;Name&gt;"
                        ' there.
                        sMergeName = HtmlEncode(sMergeName)
                    End If

                    ' In the replacement string "$" starts a substitution such as "$1", so
                    ' every "$" in the value is doubled to insert it literally: a value "$5"
                    ' becomes "$$5" and lands in the text as "$5". Escaping the placeholder
                    ' stops characters in column names from acting as regex syntax.
                    sInputText = Regex.Replace(sInputText, Regex.Escape(sMergeName), sTargetText.Replace("$", "$$"))
                Next
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try

        Return sInputText
    End Function

    'in plaats van MailMerge
    Private Function ParseMergeFile(sFileName As String) As DataTable
        Dim sFolder As String = Path.GetDirectoryName(sFileName)
        Dim sFile As String = Path.GetFileName(sFileName)
        Dim sSchema As String = Path.Combine(sFolder, "schema.ini")

        ' Nothing is returned on any failure, and the caller then merges nothing.
        ParseMergeFile = Nothing
        Try
            ' schema.ini is written next to the copied data file in the temp folder, so it
            ' describes only that file. Any schema.ini already there is overwritten.
            Dim oSW As StreamWriter = New StreamWriter(sSchema)
            oSW.WriteLine("[" & sFile & "]")
            oSW.WriteLine("Format=TabDelimited")
            ' Without this line, a UTF-16 data file would be read with the default character
            ' set.
            If (DDMerge.GetFileEncoding(sFileName).Equals(Encoding.Unicode)) Then oSW.WriteLine("CharacterSet=UNICODE")
            oSW.Flush()
            oSW.Close()

            ' The Jet text driver treats the folder as the database and the file as a table.
            ' It reads schema.ini from that folder, using the section named after the file.
            ' HDR=Yes makes the first line supply the column names, and those names become the
            ' placeholders.
            Dim sConnection = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties='Text;HDR=Yes;FMT=Delimited;'", sFolder)
            Dim sQuery = String.Format("SELECT * FROM [{0}]", sFile)

            ' Create DataSet and Connection
            Dim oDataSet As DataSet = New DataSet()
            Dim oConnection As OleDbConnection = New OleDbConnection(sConnection)
            Dim oAdapter As OleDbDataAdapter = New OleDbDataAdapter()

            ' Retrieve records from table.
            Try
                oConnection.Open()
                oAdapter.SelectCommand = New OleDbCommand(sQuery, oConnection)
                oAdapter.Fill(oDataSet, "Tab")
            Finally
                oConnection.Close()
                File.Delete(sSchema)
            End Try

            If (oDataSet.Tables.Count > 0) Then
                Return (oDataSet.Tables(0))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try

    End Function

    ' --------------------------------------------------------------------------------------------------

    Private Function HtmlEncode(sText As String) As String

        'Preserve original message
        Dim sMessageText As String = sText

        'Create copy of message text
        sText = sText.Replace("&", "&amp;")
        ' "&" was escaped just before this, so the entities added here are not escaped a
        ' second time.
        sText = sText.Replace("<", "&lt;")
        sText = sText.Replace(">", "&gt;")
        sText = sText.Replace("""", "&quot;")
        ' Each CRLF in the value becomes a non-breaking space plus a break tag, so line
        ' endings show as line breaks in HTML.
        sText = sText.Replace(vbCrLf, "&nbsp;<br>")

        HtmlEncode = ""
        For i As Integer = 0 To sText.Length - 1
            Dim iCharacterCode As Integer = Convert.ToInt32(sText.Chars(i))
            'Filter on character codes
            If (iCharacterCode > 127) AndAlso (iCharacterCode <> 160) Then
                HtmlEncode = HtmlEncode & "&#" & Convert.ToInt32(sText.Chars(i)).ToString & ";"
            Else
                HtmlEncode &= sText(i).ToString
            End If
        Next

        'Handle hyperlink codes
        Dim iUrlStart As Integer = Nothing
        Dim iOriginalUrlStart As Integer = Nothing
        Dim iUrlEnd As Integer
        Dim iUrlContentStart As Integer
        Dim sUrl As String
        Dim iOriginalUrlContentStart As Integer
        Dim iOriginalUrlEnd As Integer

        Try
            'Initialisation
            iUrlStart = HtmlEncode.IndexOf("[url=", iUrlStart)
            iOriginalUrlStart = sMessageText.IndexOf("[url=", iOriginalUrlStart)

            Do While (iUrlStart >= 0) And (iOriginalUrlStart >= 0)

                'Get whole url tag
                iUrlEnd = HtmlEncode.IndexOf("[/url]", iUrlStart)
                iOriginalUrlEnd = sMessageText.IndexOf("[/url]", iOriginalUrlStart)

                'Check if system start tag found succesfull
                If (iUrlEnd > iUrlStart) And (iOriginalUrlEnd > iOriginalUrlStart) Then

                    'Seek the first occurring tag start
                    iUrlContentStart = HtmlEncode.IndexOf("]", iUrlStart)
                    iOriginalUrlContentStart = sMessageText.IndexOf("]", iOriginalUrlStart)

                    'Get url from original message
                    sUrl = "<a href='" & sMessageText.Substring(iOriginalUrlStart + 5, iOriginalUrlContentStart - iOriginalUrlStart - 5) & "' target='_blank'>"

                    'Create new message
                    HtmlEncode = HtmlEncode.Substring(0, iUrlStart) & sUrl & HtmlEncode.Substring(iUrlContentStart + 1, iUrlEnd - iUrlContentStart - 1) & "</a>" & HtmlEncode.Substring(iUrlEnd + 6)
                    ' The handled tag is cut from the original, so later searches there do not
                    ' find it again; the next search there starts where it stood.
                    sMessageText = sMessageText.Substring(0, iOriginalUrlStart) & sMessageText.Substring(iOriginalUrlEnd + 6)
                    iOriginalUrlStart -= 1

                End If

                iUrlStart = HtmlEncode.IndexOf("[url=", iUrlStart + 1)
                iOriginalUrlStart = sMessageText.IndexOf("[url=", iOriginalUrlStart + 1)

            Loop

        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Private Shared Function GetOutlookMailWindowPosition(mailItem As Object) As Rectangle?
        Try
            ' Check for the mail item to be displayed
            If mailItem Is Nothing OrElse mailItem.GetInspector Is Nothing Then
                Return Nothing
            End If

            ' Obtain the window title which must be used (normally the Outlook mail window)
            Dim windowTitle As String = mailItem.GetInspector.Caption

            ' Handle en positie van het venster te verkrijgen
            Dim hwnd = FindWindow(Nothing, windowTitle)
            If hwnd = IntPtr.Zero Then
                Return Nothing
            End If

            ' Ophalen van windows-rectangle geometry
            Dim windowRect As RECT
            If GetWindowRect(hwnd, windowRect) Then
                ' RECT holds edges, while Rectangle needs a size. For example, Left 100 and
                ' Right 900 give a width of 800.
                Return New Rectangle(windowRect.Left, windowRect.Top, windowRect.Right - windowRect.Left, windowRect.Bottom - windowRect.Top)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region ' Helper Methods

#End Region ' Class Methods

End Class
