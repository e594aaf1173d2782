Option Strict Off
Option Explicit On
Imports ElnetoTimers
Imports ElnetoShared.CYSUtil
Imports System.Collections.ObjectModel

Namespace RecurringEmailShared
''' <summary>
''' One scheduled email. SendEmail builds the message from the Outlook template and leaves the
''' actual Send to its own timer.
''' </summary>
Public Class CScheduledEmail

    Private m_uniqueId As Integer
    Private m_name As String
    Private m_templateFilePath As String
    ''' <summary>
    ''' Dates are kept as text. LastSentDate is written with CStr(Now) and read back with CDate, and
    ''' both use the current culture's format.
    ''' </summary>
    Private m_firstSendDate As String
    Private m_lastSentDate As String
    Private m_cancelledLastSend As Boolean
    ''' <summary>
    ''' With no SeriesInfo, nothing is sent again after the first send.
    ''' </summary>
    Private m_seriesInfo As String
    ''' <summary>
    ''' This may be Nothing. SendEmail and ToXML both treat Nothing as no files.
    ''' </summary>
    Private m_sendTheseFiles As Collection(Of String)
    Private m_sendThisFolder As String
    Private m_displayBeforeSending As Boolean
    Private m_onlySendIfFileExists As Boolean
    Private m_deleteFilesAfterSend As Boolean
    Private m_retryCount As Integer
    Private m_sendUsingAccount As String

    ''' <summary>
    ''' This holds the mail item only between SendEmail and the timer tick, which sets it back to
    ''' Nothing.
    ''' </summary>
    Private m_SendEmailItem As Object
    Private WithEvents m_SendEmailTimer As COutlookTimer
    ''' <summary>
    ''' SendEmail sets this to True and only the timer tick clears it.
    ''' </summary>
    Public m_WaitForSendEmail As Boolean
    ''' <summary>
    ''' The error the timer tick met while sending, or Nothing. SendEmail raises it once the tick is
    ''' done, so a failed send is not counted as sent.
    ''' </summary>
    Private m_SendEmailError As Exception

    Public Property ID() As Integer
        Get
            ' Reading ID while it is 0 takes a new number from the stored counter and advances it.
            ' A first-ever read gives 1 and stores 2. ToXML allocates the same way.
            If m_uniqueId = 0 Then
                'Try to get the next counter up
                m_uniqueId = GetSetting(YSUtil_GetAppTitle(), "RecurringEmail", "UniqueIdCounter", "1")
                'Write the incremented number back
                SaveSetting(YSUtil_GetAppTitle(), "RecurringEmail", "UniqueIdCounter", CStr(m_uniqueId + 1))
            End If
            Return m_uniqueId
        End Get
        Set(ByVal Value As Integer)
            m_uniqueId = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    Public Property TemplateFilePath() As String
        Get
            Return m_templateFilePath
        End Get
        Set(ByVal value As String)
            m_templateFilePath = value
        End Set
    End Property

    Public Property FirstSendDate() As String
        Get
            Return m_firstSendDate
        End Get
        Set(ByVal value As String)
            m_firstSendDate = value
        End Set
    End Property

    Public Property LastSentDate() As String
        Get
            Return m_lastSentDate
        End Get
        Set(ByVal value As String)
            m_lastSentDate = value
        End Set
    End Property

    Public Property CancelledLastSend() As Boolean
        Get
            Return m_cancelledLastSend
        End Get
        Set(ByVal value As Boolean)
            m_cancelledLastSend = value
        End Set
    End Property

    Public Property SeriesInfo() As String
        Get
            Return m_seriesInfo
        End Get
        Set(ByVal value As String)
            m_seriesInfo = value
        End Set
    End Property

    Public Property SendTheseFiles() As Collection(Of String)
        Get
            Return m_sendTheseFiles
        End Get
        Set(ByVal value As Collection(Of String))
            m_sendTheseFiles = value
        End Set
    End Property

    Public Property SendThisFolder() As String
        Get
            Return m_sendThisFolder
        End Get
        Set(ByVal value As String)
            m_sendThisFolder = value
        End Set
    End Property

    Public Property DisplayBeforeSending() As Boolean
        Get
            Return m_displayBeforeSending
        End Get
        Set(ByVal value As Boolean)
            m_displayBeforeSending = value
        End Set
    End Property

    Public Property OnlySendIfFileExists() As Boolean
        Get
            Return m_onlySendIfFileExists
        End Get
        Set(ByVal value As Boolean)
            m_onlySendIfFileExists = value
        End Set
    End Property

    Public Property DeleteFilesAfterSend() As Boolean
        Get
            Return m_deleteFilesAfterSend
        End Get
        Set(ByVal value As Boolean)
            m_deleteFilesAfterSend = value
        End Set
    End Property
    ''' <summary>
    ''' This is counted only by SendEmail's error handler for the "A dialog box is open." case.
    ''' </summary>
    Public ReadOnly Property Retries() As Integer
        Get
            Return m_retryCount
        End Get
    End Property
    Public Property SendUsingAccount() As String
        Get
            ' The getter trims, but SendEmail and ToXML use the stored value as it was set.
            Return Trim(m_sendUsingAccount)
        End Get
        Set(ByVal value As String)
            m_sendUsingAccount = value
        End Set
    End Property
    ''' <summary>
    ''' timerInterval is in minutes. Returns a date string or the literal "Series Ended", which
    ''' callers must check for before parsing.
    ''' </summary>
    Public Function GetNextOccurrenceDate(ByVal timerInterval As Integer) As String

        On Error GoTo ErrorHandler

        Dim result As String = "Series Ended"
        Dim lastSentDateDate As Date
        Dim nextDateString As String
        Dim nextDateDate As Date
        Dim todayDate As Date

        'If the email has been sent already, get the next occurrence date based on the last sent time
        If Not m_lastSentDate = "" Then
            lastSentDateDate = CDate(m_lastSentDate)

            WriteToLog("GetNextOccurrenceDate", "Original lastSentDate: " & lastSentDateDate)

            'The last sent date is recorded to the second that the email was sent, so the next
            'occurrence based on it could still lie in the past.  Adding the interval minutes to the
            'last sent date moves it forward before looking up the next occurrence.
            lastSentDateDate = lastSentDateDate.AddMinutes(timerInterval)

            'Now get the very next occurrence based on the above.
            If Not m_seriesInfo = "" Then
                nextDateString = RecurrenceGenerator.RecurrenceHelper.GetNextDateIfNotExpired(lastSentDateDate, m_seriesInfo)
                If nextDateString = "" Then
                    'If the next date is empty, the series has ended.
                    nextDateString = "Series Ended"
                End If
            Else
                'There is no seriesInfo so all we can do is assume that the series ended.
                nextDateString = "Series Ended"
            End If
        Else
            nextDateString = m_firstSendDate
            If nextDateString = "" Then
                nextDateString = "Series Ended"
            Else
                nextDateDate = CDate(nextDateString)

                'This email has never been sent, so the persisted 'm_firstSendDate' property holds the
                'DATE/TIME of the very next occurrence for this scheduled email.  If that date has
                'passed, get the next occurrence from the series instead.
                todayDate = DateAndTime.Now
                'Allow same minute resend
                todayDate = todayDate.AddTicks(-(todayDate.Ticks Mod TimeSpan.TicksPerMinute))
                If nextDateDate < todayDate Then
                    'Get the next date based on the original
                    nextDateString = RecurrenceGenerator.RecurrenceHelper.GetNextDateIfNotExpired(nextDateDate, m_seriesInfo)
                    If nextDateString = "" Then
                        'If the next date is empty, the series has ended.
                        nextDateString = "Series Ended"
                    End If

                End If
            End If
        End If
        Return nextDateString

' Only reached on error. The message box is shown and "Series Ended" is returned.
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, MsgBoxStyle.OkOnly, "RecurringEmail.CScheduledEmail.GetNextOccurrenceDate")
        Return result
    End Function

    Public Function SendEmail(ByVal olApp As Microsoft.Office.Interop.Outlook.Application) As Boolean
        On Error GoTo ErrorHandler

        Dim newItem As Microsoft.Office.Interop.Outlook.MailItem
        Dim nsMAPI As Microsoft.Office.Interop.Outlook.NameSpace
        Dim rcpts As Microsoft.Office.Interop.Outlook.Recipients
        Dim attachments As Microsoft.Office.Interop.Outlook.Attachments
        Dim attachment As Microsoft.Office.Interop.Outlook.Attachment
        Dim i As Integer
        Dim fileName As String

        Dim partOfErrorMsg As String
        Dim lastLineNumber As Integer

        Dim res As MsgBoxResult
        Dim cont As Boolean
        Dim addedAtLeastOneFile As Boolean
        Dim folderFileList As CFileList
        Dim filesAddedAsAttachments As Collection(Of String)
        Dim theAccounts As Microsoft.Office.Interop.Outlook.Accounts
        Dim oAccount As Microsoft.Office.Interop.Outlook.Account

        ' lastLineNumber only marks progress for the error message box, and some values are used
        ' at more than one point.
        lastLineNumber = 2

        ' The error handler falls through without setting a result, so any error returns False.
        ' Only a complete run reaches Return True.
        SendEmail = False

        newItem = olApp.CreateItemFromTemplate(m_templateFilePath)
        lastLineNumber = 4
        'This causes ALL recipients to RESOLVE now instead of being deferred (marked Send Later) as
        'Outlook does by default.
        rcpts = newItem.Recipients
        rcpts.ResolveAll()
        YSUtil_DestroyComObject(rcpts)
        rcpts = Nothing

        lastLineNumber = 6

        WriteToLog("SendEmail", "Preparing to send email to: '" & newItem.To & "'  Subject: " & newItem.Subject)
        lastLineNumber = 8

        'Attach any files
        filesAddedAsAttachments = New Collection(Of String)
        addedAtLeastOneFile = False
        If Not m_sendTheseFiles Is Nothing Then
            If m_sendTheseFiles.Count > 0 Then
                attachments = newItem.Attachments

                'Loop through all the files
                For i = 0 To m_sendTheseFiles.Count - 1
                    fileName = m_sendTheseFiles.Item(i)

                    ' Missing files are skipped without a log entry and are not added to the
                    ' delete list.
                    If My.Computer.FileSystem.FileExists(fileName) Then
                        attachment = attachments.Add(fileName)
                        WriteToLog("SendEmail", "Adding file attachment: " & fileName)
                        addedAtLeastOneFile = True
                        filesAddedAsAttachments.Add(fileName)
                        Call YSUtil_DestroyComObject(attachment)
                        attachment = Nothing
                    End If
                Next

                'Reset the object because we no longer need it
                attachments = Nothing
            End If
        End If

        lastLineNumber = 14

        If Not m_sendThisFolder = "" Then
            attachments = newItem.Attachments
            folderFileList = New CFileList
            folderFileList.FolderName = m_sendThisFolder
            'Loop through all the files
            For i = 0 To folderFileList.FileCount - 1
                WriteToLog("SendEmail", "Adding attachment from folder: " & folderFileList.FileName(i))
                ' Folder files are attached without an existence check, so a failed Add goes to
                ' the error handler. The path is FolderName and FileName joined exactly as
                ' CFileList returns them.
                attachment = attachments.Add(folderFileList.FolderName & folderFileList.FileName(i))
                addedAtLeastOneFile = True
                filesAddedAsAttachments.Add(folderFileList.FolderName & folderFileList.FileName(i))
                Call YSUtil_DestroyComObject(attachment)
                attachment = Nothing
            Next

            folderFileList = Nothing

            'Reset the object because we no longer need it
            attachments = Nothing
        End If

        cont = True
        ' A send is cancelled only when OnlySendIfFileExists is set and nothing was attached from
        ' either the file list or the folder.
        If m_onlySendIfFileExists Then
            If addedAtLeastOneFile Then
                cont = True
            Else
                cont = False
            End If
        End If

        lastLineNumber = 16

        'Set the account used to send, or if not included, send with the default
        If Not String.IsNullOrEmpty(m_sendUsingAccount) Then
            theAccounts = olApp.Session.Accounts
            For Each oAccount In theAccounts
                ' The match is an exact, case-sensitive string comparison. With no match the
                ' template's default account stays and nothing is logged.
                If oAccount.SmtpAddress = m_sendUsingAccount Then
                    newItem.SendUsingAccount = oAccount
                    WriteToLog("SendEmail", "SendFromAccount: " & m_sendUsingAccount)
                    Exit For
                End If
            Next
        End If

        lastLineNumber = 18
        If cont = True Then
            If m_displayBeforeSending = True Then

                lastLineNumber = 20
                ' YPTemporarilyDisabled is "True" only while Display runs and is reset before the
                ' prompt appears.
                SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", "True")
                lastLineNumber = 22
                newItem.Display()
                WriteToLog("SendEmail", "At user request, displaying email")
                Application.DoEvents()
                SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", "False")
                Application.DoEvents()
                lastLineNumber = 24

                Dim insp As Microsoft.Office.Interop.Outlook.Inspector = newItem.GetInspector

                res = MsgBox("The message (with any optional attachments) is being displayed." & vbCrLf & vbCrLf & _
                             "Would you like to send this message?", MsgBoxStyle.YesNo Or MsgBoxStyle.MsgBoxSetForeground, _
                             "Send?")
                lastLineNumber = 26
                If res = MsgBoxResult.Yes Then

                    YSUtil_DestroyComObject(insp)
                    'Wait for SecondTimer to trigger (this way we never Send Outlook commands from the First Timer)
                    m_SendEmailItem = newItem
                    m_WaitForSendEmail = True
                    Me.StartTimer()
                    lastLineNumber = 28
                    'Wait until the timer has sent the email
                    Do While m_WaitForSendEmail = True
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    Loop
                    If Not m_SendEmailError Is Nothing Then Throw m_SendEmailError
                    WriteToLog("ShowFirstMessage", "User shown first email and selected to begin campaign")
                Else
                    'Do NOT send this email.
                    'Close the inspector
                    WriteToLog("ShowFirstMessage", "User shown first email and selected to cancel")
                    insp.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    YSUtil_DestroyComObject(insp)
                    ' Nothing was sent, so none of the attached files is deleted below.
                    filesAddedAsAttachments.Clear()
                End If
                lastLineNumber = 30
                insp = Nothing
            Else

                'Convert the body of the HTML email
                lastLineNumber = 32
                ' The HTML body is refreshed only on the unattended path. The preview path sends
                ' whatever the inspector holds.
                If newItem.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatHTML Then
                    Call Me.UpdateHTMLBody(newItem)
                End If

                'Wait for SecondTimer to trigger (this way we never Send Outlook commands from the First Timer)
                lastLineNumber = 34
                m_SendEmailItem = newItem
                m_WaitForSendEmail = True
                Me.StartTimer()
                lastLineNumber = 36
                'Wait until the timer has sent the email
                Do While m_WaitForSendEmail = True
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                Loop
                If Not m_SendEmailError Is Nothing Then Throw m_SendEmailError
                lastLineNumber = 38
                WriteToLog("SendEmail", "Sent email")

                'One More time (and only once) call SendReceive
                lastLineNumber = 40
                ' This runs once per unattended send. The preview path never calls it.
                nsMAPI = olApp.GetNamespace("MAPI")
                nsMAPI.SendAndReceive(False)
                nsMAPI = Nothing
                WriteToLog("SendEmail", "Performing Send/Receive")
            End If


            ' This is also reached when the user declined the preview, so a declined preview still
            ' clears CancelledLastSend and moves LastSentDate to now.
            m_cancelledLastSend = False
            m_lastSentDate = CStr(Now)
        Else
            WriteToLog("SendEmail", "Notice: No files to send, cancelling Send")
            ' LastSentDate is left unchanged, so the next occurrence is still worked out from the
            ' previous send.
            m_cancelledLastSend = True
        End If

        'Now, if told to delete the files, delete them
        lastLineNumber = 36
        If m_deleteFilesAfterSend Then
            ' Only files that were actually attached are deleted. The list is empty when the send
            ' was cancelled for lack of files or the preview was declined.
            For i = 0 To filesAddedAsAttachments.Count - 1
                WriteToLog("RefreshTimer.SendEmail", "Deleting to recycle bin: " & filesAddedAsAttachments.Item(i))
                Call YSUtil_DeleteToRecycleBin(filesAddedAsAttachments.Item(i))
            Next
        End If

        lastLineNumber = 38
        ' A successful run resets the retry count that the error handler builds up.
        m_retryCount = 0

        Return True

ErrorHandler:
        partOfErrorMsg = Err().Description
        WriteToLog("SendEmail", "Error sending email.  Reason: " & partOfErrorMsg)

        ' Only errors whose description starts with this text are retried. The count goes 0, 1, 2,
        ' 3 across consecutive failures, and the fourth failure shows the message box and resets
        ' the count to 0.
        If Left(partOfErrorMsg, Len("A dialog box is open.")) = "A dialog box is open." Then
            'This generally indicates we were too slow to get the email to send.
            If m_retryCount >= 3 Then
                WriteToLog("SendEmail", "An error occurred attempting to send email.  Reason: " & partOfErrorMsg)
                YSUtil_MsgBox("An error occurred attempting to send email.  Reason: " & partOfErrorMsg, _
                    MsgBoxStyle.OkOnly, "Schedule Recurring Email Error")
                Err.Clear()
                m_retryCount = 0
            Else
                WriteToLog("SendEmail", "An error occurred attempting to send email.  Retrying in five minutes.")
                m_retryCount = m_retryCount + 1
            End If
        Else
            YSUtil_MsgBox("Error occurred while sending notification email: " & partOfErrorMsg & "; LastLineNumber: " & CStr(lastLineNumber), MsgBoxStyle.OkOnly, "RecurringEmail.SendEmail")
            Err.Clear()
        End If
    End Function

    Private Sub UpdateHTMLBody(ByVal olMailitem As Object)
        Dim objInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim strSave As String
        'This forces the message (body format) to html in Word mode.
        'This causes the autosignature to be set and all the formatting to be correct.
        WriteToLog("SendEmail", "Email Body = HTML")
        Try
            ' If no inspector can be obtained, the email is still sent with its unrefreshed body.
            objInspector = olMailitem.GetInspector
        Catch ex As Exception
            YSUtil_MsgBox("Error SendInspector: " & ex.Message, MsgBoxStyle.OkOnly, "RecurringEmail.UpdateHTMLBody")
            Exit Sub
        End Try
        Try

            ' Reading the HTML body through the inspector and writing it back unchanged is the
            ' step that forces the Word-mode formatting and autosignature described above.
            strSave = objInspector.CurrentItem.HtmlBody
            objInspector.CurrentItem.HtmlBody = strSave
            objInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            YSUtil_DestroyComObject(objInspector)
        Catch ex As Exception
            YSUtil_MsgBox("Error Update HTML: " & ex.Message, MsgBoxStyle.OkOnly, "RecurringEmail.UpdateHTMLBody")
            YSUtil_DestroyComObject(objInspector)
            objInspector = Nothing
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' RetryCount and the pending send state are not written, so they start at their defaults after
    ''' a reload.
    ''' </summary>
    Public Function ToXML() As String

        'Returns the current object in XML text

        On Error GoTo ErrorHandler

        Dim result As String
        Dim ctr As Integer

        'We can not save this object until it has an ID to save to.  If this object
        'does not already have an ID, get one now
        If m_uniqueId = 0 Then
            'Try to get the next counter up
            m_uniqueId = GetSetting(YSUtil_GetAppTitle(), "RecurringEmail", "UniqueIdCounter", "1")
            'Write the incremented number back
            SaveSetting(YSUtil_GetAppTitle(), "RecurringEmail", "UniqueIdCounter", CStr(m_uniqueId + 1))
        End If

        result = "<ScheduledEmail>" & vbCrLf

        result = result & vbTab & "<UniqueId>" & m_uniqueId & "</UniqueId>" & vbCrLf
        result = result & vbTab & "<Name>" & XMLEncode(m_name) & "</Name>" & vbCrLf
        result = result & vbTab & "<TemplateFilePath>" & XMLEncode(m_templateFilePath) & "</TemplateFilePath>" & vbCrLf
        result = result & vbTab & "<FirstSendDate>" & XMLEncode(m_firstSendDate) & "</FirstSendDate>" & vbCrLf
        result = result & vbTab & "<LastSentDate>" & XMLEncode(m_lastSentDate) & "</LastSentDate>" & vbCrLf
        ' Booleans become "True" or "False" through string concatenation.
        result = result & vbTab & "<CancelledLastSend>" & m_cancelledLastSend & "</CancelledLastSend>" & vbCrLf
        result = result & vbTab & "<SeriesInfo>" & XMLEncode(m_seriesInfo) & "</SeriesInfo>" & vbCrLf

        result = result & vbTab & "<SendTheseFiles>" & vbCrLf
        If Not m_sendTheseFiles Is Nothing Then
            For ctr = 0 To m_sendTheseFiles.Count - 1
                ' Each file gets a numbered tag, FilePath0, FilePath1 and so on, so a reader
                ' cannot expect one fixed element name.
                result = result & vbTab & vbTab & "<FilePath" & ctr & ">" & XMLEncode(m_sendTheseFiles.Item(ctr)) & "</FilePath" & ctr & ">" & vbCrLf
            Next
        End If
        result = result & vbTab & "</SendTheseFiles>" & vbCrLf
        result = result & vbTab & "<SendThisFolder>" & XMLEncode(m_sendThisFolder) & "</SendThisFolder>" & vbCrLf
        result = result & vbTab & "<DisplayBeforeSending>" & m_displayBeforeSending & "</DisplayBeforeSending>" & vbCrLf
        result = result & vbTab & "<OnlySendIfFileExists>" & m_onlySendIfFileExists & "</OnlySendIfFileExists>" & vbCrLf
        result = result & vbTab & "<DeleteFilesAfterSend>" & m_deleteFilesAfterSend & "</DeleteFilesAfterSend>" & vbCrLf
        result = result & vbTab & "<SendUsingAccount>" & XMLEncode(m_sendUsingAccount) & "</SendUsingAccount>" & vbCrLf

        result = result & "</ScheduledEmail>" & vbCrLf

        Return result

' On error the message is shown and the function returns Nothing.
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, MsgBoxStyle.OkOnly, "RecurringEmail.CScheduledEmail.ToXML")
    End Function


    Private Sub SendEmailTimer_TimerTick() Handles m_SendEmailTimer.TimerTick

        Try

            Dim theBody As String
            Dim theHtmlBody As String

            ' Stopping first makes each StartTimer call produce only one send.
            m_SendEmailTimer.StopTimer()
            m_SendEmailError = Nothing

            Try
                'TEMP FOR DIAGNOSTICS ONLY
                theBody = m_SendEmailItem.Body
                theHtmlBody = m_SendEmailItem.HtmlBody
            Catch ex As Exception
                YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxStyle.OkOnly, "RecurringEmail.SendEmailTimer")
            End Try

            m_SendEmailItem.Send()
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            m_WaitForSendEmail = False
            m_SendEmailItem = Nothing
        Catch ex As Exception
            m_SendEmailItem = Nothing
            m_SendEmailError = ex
            m_WaitForSendEmail = False
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxStyle.OkOnly, "RecurringEmail.SendEmailTimer")
        End Try
    End Sub

    Public Function StartTimer() As Boolean

        On Error GoTo ErrorHandler

        ' The timer is created once and reused for every later send.
        If m_SendEmailTimer Is Nothing Then
            m_SendEmailTimer = New COutlookTimer
            m_SendEmailTimer.CallerSection = "RecurringEmail"
            m_SendEmailTimer.CallerFriendlyName = "Schedule Recurring Email"
        End If

        m_SendEmailTimer.Interval = 100

        m_SendEmailTimer.StartTimer()

        Return True


ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, MsgBoxStyle.OkOnly, "RecurringEmail.StartTimer")
        Return False
    End Function
End Class
End Namespace
