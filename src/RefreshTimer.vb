Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Threading
Imports System.Timers
Imports ElnetoInterfaceEngine
Imports ElnetoRegistration
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.CFileList
Imports ElnetoShared.CExtendedMAPIProperties
Imports RecurringEmail.RecurringEmailShared
Imports ElnetoShared.CFileManager
Imports ElnetoShared.CLog
Imports ElnetoShared.CKeywords
Imports ElnetoShared.CScheduleAlarmsCache

''' <summary>
''' Schedules and sends the emails described by calendar entries. Only one timer is live at a time.
''' Each tick stops it, and only SetApplicationTimer starts it again, either for the next entry's
''' start time or five minutes on, for a retry or after an error.
''' </summary>
Module RefreshTimer

    Private m_engine As IEngineAPI
    Private m_olApp As Outlook.Application
    Private WithEvents m_timer As System.Timers.Timer
    Private m_debug As Boolean
    Public m_templateBeingEdited As Boolean
    Private m_retryCount As Integer
    Private m_retryEmail As Object
    Private m_retryDisplayIt As Boolean
    Private m_retryFileNameList As Collection
    Private m_retryAttachmentFolderName As String
    Private m_applyToAll As Boolean
    Private m_applyToAllResponse As Integer

    ''' <summary>
    ''' The send code uses m_olApp and m_engine, so this must run before the timer is started.
    ''' </summary>
    Public Sub ApplicationSet(ByRef engine As IEngineAPI)

        m_engine = engine
        m_olApp = engine.olApp()

        RecurringEmailShared_startup(m_olApp)
        
        m_debug = GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "Debug", "False")

        'Make sure Outlook is running or launch it in the background if necessary
        Dim x = m_olApp.Name()

        'initialize class variables
        m_retryCount = 0

    End Sub
    
    Public Sub ApplicationClear()

        Dim SSMAPIUtils
        
        'clear any module or class variables
        RecurringEmailShared_clear
        m_retryEmail = Nothing
        
        ' Dispose of the class.
        SSMAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
        SSMAPIUtils.Cleanup
        SSMAPIUtils = Nothing

        m_olApp = Nothing

    End Sub

    ''' <summary>
    ''' refreshFrequency is in milliseconds and must be above zero, as System.Timers.Timer requires.
    ''' Each call disposes the previous timer and replaces it with a new one, and WithEvents moves
    ''' the Elapsed handler to it. Always returns True.
    ''' </summary>
    Public Function SetApplicationTimer(ByRef refreshFrequency As Integer) As Boolean
        
        Dim success As Boolean
        success = False
        
        Call WriteToLog("RefreshTimer.StartTimer", "Timer starting...")
        
        'set up timer
        If Not m_timer Is Nothing Then m_timer.Dispose()
        m_timer = New System.Timers.Timer()

        'set the refresh frequency
        m_timer.Interval = refreshFrequency

        m_timer.Start()


        success = True
        SetApplicationTimer = success

    End Function

    Public Function KillApplicationTimer() As Boolean
        Dim success As Boolean
        success = False
                
        If Not m_timer Is Nothing Then
            m_timer.Stop()
            Call WriteToLog("RefreshTimer.KillTimer", "Timer stopped")
        End If

        success = True
        KillApplicationTimer = success
    End Function

    ''' <summary>
    ''' No SynchronizingObject is set, so Elapsed is raised on a thread-pool thread rather than the
    ''' UI thread.
    ''' </summary>
    Private Sub m_timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_timer.Elapsed
        
        'when timer goes off, search for and send just one appointment
        Call TimerOccurred
        
    End Sub

    Public Sub TimerOccurred()

        On Error GoTo TimerOccurred_Error

        Call WriteToLog("RefreshTimer.TimerOccurred", "Timer alarm went off")
        ' Stopping first keeps the timer from firing again while dialogs or sends are still in
        ' progress. If nothing below restarts it, no further checks happen.
        KillApplicationTimer()

        ' When this setting is True the run is skipped and the timer stays stopped.
        If Not CBool(GetSetting(YSUtil_GetAppTitle, "ElnetoSoftware", "RecurringEmail", "False")) Then
            If m_retryCount = 0 Then
                ProcessNextAppointment()
            Else
                'retry the email that could not be sent earlier
                Call WriteToLog("RefreshTimer.TimerOccurred", "Retrying deferred email")
                ' The retry passes False for files-exist and delete-after-send, whatever the first
                ' attempt used. SendEmail sets m_retryCount back to 0 on success, after the last
                ' retry or on an error that is not retried. Only then is the schedule processed;
                ' otherwise the five-minute retry timer stays in place.
                SendEmail(m_retryEmail, m_retryDisplayIt, m_retryFileNameList, m_retryAttachmentFolderName, False, False)
                If m_retryCount = 0 Then
                    ProcessNextAppointment()
                End If
            End If
        End If

        Exit Sub

TimerOccurred_Error:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.TimerOccurred")
        Exit Sub

    End Sub
    
    Public Sub RefreshSettings()

        On Error GoTo RefreshSettings_Error

        Call WriteToLog("RefreshTimer.RefreshSettings", "Refreshing timer intervals")
        
        m_debug = GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "Debug", "False")
       
        'refresh timer
        Call WriteToLog("RefreshTimer.RefreshSettings", "Refreshing timer intervals")
        KillApplicationTimer
        
        ProcessNextAppointment

        Exit Sub

RefreshSettings_Error:

        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.RefreshSettings")
        Exit Sub

    End Sub
        
    Public Sub ClearCache()
    
        RecurringEmailShared_clearCache

    End Sub

    ''' <summary>
    ''' Sends every entry that is due, asks about late ones, then sets the timer for the next entry.
    ''' An entry that started more than 10 minutes ago is late and needs a yes. One starting within
    ''' the next 10 minutes is sent without asking, and a later one ends the loop. Example at 9:00:
    ''' an 8:45 entry is late, 9:08 is sent, and 9:15 sets the next alarm.
    ''' </summary>
    Private Sub ProcessNextAppointment()

        On Error GoTo ProcessNextAppointment_Error

        Dim nextAppt

        Dim displayMsg As String
        Dim moreToProcess As Boolean
        Dim pastCutoffDate As Date
        Dim futureCutoffDate As Date
        Dim elapsedMinutes As Integer
        Dim success As Boolean
        Dim Response As Integer
        Dim dlgResponse As frmYesNoPrompt
        Dim retries As Integer

        Dim errorloc As Integer
        errorloc = 2

        Cursor.Current = Windows.Forms.Cursors.WaitCursor
      
        errorloc = 4
        nextAppt = GetNextAppointment

        'process any email that needs to be sent
        'change to loop past errors

        errorloc = 6

        If nextAppt Is Nothing = False Then

            'loop through all emails that need to be sent now
            moreToProcess = True
            ' Reset per run, so an apply-to-all answer only covers late entries found in this run.
            m_applyToAll = False
            ' Each pass either appends a Sent or Cancelled status to the entry and saves it, or
            ' ends the loop. Otherwise the entry would be unchanged for the next
            ' GetNextAppointment call.
            While moreToProcess
                'mark that we've processed this appointment and make
                '  sure it is eliminated on subsequent retries
                pastCutoffDate = DateAdd(DateInterval.Minute, -10, Now)
                futureCutoffDate = DateAdd(DateInterval.Minute, 10, Now)

                errorloc = 8
                Call WriteToLog("RefreshTimer.ProcessSchedule", "Processing email with Subject: " & nextAppt.Subject)
                Call WriteToLog("RefreshTimer.ProcessSchedule", "Past Cutoff Date: " & pastCutoffDate)
                Call WriteToLog("RefreshTimer.ProcessSchedule", "Future Cutoff Date: " & futureCutoffDate)
                Call WriteToLog("RefreshTimer.ProcessSchedule", "Start Date: " & nextAppt.Start())

                errorloc = 10
                If nextAppt.Start() < pastCutoffDate Then

                    errorloc = 12
                    ' Subjects over 50 characters are cut to 50 and followed by "..." to keep the
                    ' prompt short.
                    If Len(nextAppt.Subject()) > 50 Then
                        displayMsg = "Send Date: " & nextAppt.Start() & vbCrLf _
                            & "Subject: " & Left(nextAppt.Subject(), 50) & "..." & vbCrLf _
                            & vbCrLf _
                            & "Note: The send time for this email has passed.  Do you still want to send it?"
                    Else
                        displayMsg = "Send Date: " & nextAppt.Start() & vbCrLf _
                            & "Subject: " & nextAppt.Subject() & vbCrLf _
                            & vbCrLf _
                            & "Note: The send time for this email has passed.  Do you still want to send it?"
                    End If

                    errorloc = 14
                    If m_applyToAll Then
                        Response = m_applyToAllResponse
                    Else
                        'ask the user if they still want to send it
                        Cursor.Current = Windows.Forms.Cursors.Default
                        dlgResponse = New frmYesNoPrompt
                        dlgResponse.lblWindowMessage.Text = displayMsg
                        dlgResponse.ShowDialog()
                        Response = dlgResponse.Response
                        m_applyToAll = dlgResponse.ApplyToAll
                        If m_applyToAll Then
                            m_applyToAllResponse = Response
                        End If
                        dlgResponse = Nothing
                        Cursor.Current = Windows.Forms.Cursors.WaitCursor
                    End If

                    ' Only a response of 1 sends; any other value cancels.
                    If Response = 1 Then
                        'they said yes...send anyway
                        Call WriteToLog("RefreshTimer.ProcessSchedule", "Email is late...sending anyway")

                        ' Only an email that went out, or that was just left to the retry, is
                        ' marked sent. One that failed is marked cancelled.
                        retries = m_retryCount
                        If SendEmailFromAppointment(nextAppt.Body) Or (retries = 0 And m_retryCount = 1) Then
                            nextAppt.Body = nextAppt.Body & vbCrLf & "Status: Sent"
                        Else
                            nextAppt.Body = nextAppt.Body & vbCrLf & "Status: Cancelled"
                        End If
                        nextAppt.Save()

                    Else

                        'they said no...don't send it this time around
                        Call WriteToLog("RefreshTimer.ProcessSchedule", "Email is late...cancelling sending at user request")

                        errorloc = 15
                        nextAppt.Body = nextAppt.Body & vbCrLf & "Status: Cancelled"

                        ' A failed save on cancel is ignored so the remaining entries are still
                        ' processed. In that case the status line is not stored.
                        On Error Resume Next
                        nextAppt.Save()
                        Err.Clear()
                        On Error GoTo ProcessNextAppointment_Error

                    End If
                
                    'release memory
                    nextAppt = Nothing

                    'get another appointment that needs to be sent now
                    errorloc = 16
                    nextAppt = GetNextAppointment
                    errorloc = 18
                Else

                    'if this appointment is within about 10 minutes of current time, send it
                    If nextAppt.Start() < futureCutoffDate Then
                        Call WriteToLog("RefreshTimer.ProcessSchedule", "Preparing to send email with Subject: " & nextAppt.Subject())

                        errorloc = 20
                        retries = m_retryCount
                        success = SendEmailFromAppointment(nextAppt.Body)
                        
                        errorloc = 22
                        ' As above, a failed email is marked cancelled, not sent.
                        If success Or (retries = 0 And m_retryCount = 1) Then
                            nextAppt.Body = nextAppt.Body & vbCrLf & "Status: Sent"
                        Else
                            nextAppt.Body = nextAppt.Body & vbCrLf & "Status: Cancelled"
                        End If

                        errorloc = 24
                        nextAppt.Save()

                        errorloc = 26
                        nextAppt = Nothing

                        'get another appointment that needs to be sent now
                        errorloc = 28
                        nextAppt = GetNextAppointment
                        errorloc = 30

                    Else

                        moreToProcess = False

                    End If

                End If

                errorloc = 32
                If nextAppt Is Nothing Then
                    moreToProcess = False
                End If

                ' Lets the UI handle pending messages between sends.
                Application.DoEvents()

                errorloc = 34
            End While

            'get another appointment to send the email
            errorloc = 36
            ' While a retry is pending, the five-minute timer set by SendEmail must not be
            ' replaced by the next entry's alarm.
            If m_retryCount = 0 Then
                If Not nextAppt Is Nothing Then
                    'get the amount of time to the next appointment and set
                    '  the refresh timer value
                    Call WriteToLog("RefreshTimer.ProcessSchedule", "Setting next alarm for " & nextAppt.Start())
                    ' The loop only ends with an entry starting at least 10 minutes ahead, so this
                    ' value is positive.
                    elapsedMinutes = DateDiff(DateInterval.Minute, Now, CDate(nextAppt.Start()))

                    ' only wait so long...need to refresh or program may be in process for days
                    If elapsedMinutes > 35000 Then
                        elapsedMinutes = 35000
                    End If

                    'set the new timer
                    elapsedMinutes = elapsedMinutes * 60 * 1000
                    success = SetApplicationTimer(elapsedMinutes)
                
                Else
                    ' No timer is set here, so checks stop until RefreshSettings or another caller
                    ' processes the schedule again.
                    Call WriteToLog("RefreshTimer.ProcessSchedule", "There were no emails to process at this time (no next appointment found)")
                End If

            End If

        Else
            ' Here too no timer is set.
            Call WriteToLog("RefreshTimer.ProcessSchedule", "There were no emails to process at this time")
        End If

        'release memory
        errorloc = 38
        nextAppt = Nothing
        RecurringEmailShared_clearCache
        RecurringEmailShared_clear
        'keep the email that is waiting to be retried
        If m_retryCount = 0 Then
            m_retryEmail = Nothing
        End If

        Cursor.Current = Windows.Forms.Cursors.Default

        Exit Sub

ProcessNextAppointment_Error:

        Cursor.Current = Windows.Forms.Cursors.Default
        YSUtil_MsgBox("Error occurred.  Last Line Number: " & CStr(errorloc) & ";  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.ProcessNextAppointment")
        ' The tick stopped the timer, so the schedule is checked again in five minutes.
        SetApplicationTimer(5 * 60 * 1000)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Reads the entry body as phrases via CKeywords. Phrase 1 must hold "email: " and the template
    ''' path. Any number of consecutive "send file: " phrases follow from phrase 2. After them come
    ''' the optional "send folder: ", "display email: ", "files exist: " and "delete after send: ",
    ''' each checked once at the current position in that order. A flag out of that order is not
    ''' seen, and only the prefix counts, not the text after it.
    ''' </summary>
    Public Function SendEmailFromAppointment(ByRef olApptBody As String) As Boolean

        SendEmailFromAppointment = False

        On Error GoTo SendEmail_Error

        'get appointment body and create click script if necessary
        Dim tempKeywords As CKeywords
        Dim firstPhrase As String
        Dim nextPhrase As String
        Dim startPos As Integer
        Dim templateName As String
        Dim fileList As Collection
        Dim folderName As String
        Dim displayIt As Boolean
        Dim fileExistsOnly As Boolean
        Dim deleteAfterSend As Boolean
        Dim errorloc As Integer
        Dim safeEmail
        Dim fileNo As Integer
        Dim newEmail As Outlook.MailItem

        errorloc = 2
        tempKeywords = New CKeywords
        tempKeywords.KeywordList = olApptBody

        'find path of email template
        firstPhrase = tempKeywords.PhraseItem(1)
        startPos = InStr(1, firstPhrase, "email: ")

        ' Returns False with no send when the first phrase names no template.
        If startPos = 0 Then
            MsgBox("There is no template email defined.", vbOKOnly, "Schedule Recurring Email")
            Exit Function
        End If

        errorloc = 4
        startPos = startPos + Len("email: ")
        ' Takes everything after the prefix to the end of the phrase. For "email: C:\t.oft",
        ' startPos becomes 8 and the path is "C:\t.oft".
        templateName = Mid(firstPhrase, startPos, Len(firstPhrase) - startPos + 1)
        
        If Dir(templateName) = "" Then

            ' Show an error message and look for the email template in the app data folder
            errorloc = 6
            YSUtil_MsgBox("Error occurred.  No email template can be found at " & templateName, vbOKOnly, "RecurringEmail.SendEmailFromAppointment")

            ' Falls back to the same file name in the app data folder, and that path is used from
            ' here on. The kept part starts with the backslash: in "C:\x\t.oft" the last "\" is at
            ' 5, so Right takes 6 characters, "\t.oft".
            startPos = InStrRev(templateName, "\")
            If startPos Then
                templateName = YSUtil_GetAppDataFolder(False) & Right(templateName, Len(templateName) - startPos + 1)
            Else
                templateName = YSUtil_GetAppDataFolder(False) & templateName
            End If

            errorloc = 8
            YSUtil_MsgBox("Looking at " & templateName, vbOKOnly, "RecurringEmail.SendEmailFromAppointment")

            'send error message and exit
            If Dir(templateName) = "" Then
                YSUtil_MsgBox("Error occurred.  No email template can be found at " & templateName & vbCrLf & _
                    "Please edit this template to create it.", vbOKOnly, "RecurringEmail.SendEmailFromAppointment")
                MsgBox("Error occurred.  No email template can be found at " & templateName & vbCrLf & "Please edit this template to create it.", vbOKOnly, "Schedule Recurring Email")
                Exit Function
            End If

        End If

        'create mail item
        errorloc = 10
        newEmail = m_olApp.CreateItemFromTemplate(templateName)
        safeEmail = newEmail

        errorloc = 12
        Call WriteToLog("RefreshTimer.PrepareEmail", "Template Path: " & templateName)

        'check for any files to be attached
        errorloc = 14
        ' Example: the phrases "email: C:\t.oft", "send file: a.txt", "send file: b.txt", "display
        ' email: yes" leave fileNo at 4 after the files. No folder matches there, so display is
        ' read at 4 and fileNo becomes 5.
        fileNo = 2
        nextPhrase = tempKeywords.PhraseItem(fileNo)
        startPos = InStr(1, nextPhrase, "send file: ")
        fileList = New Collection
        If startPos Then

            While startPos
                startPos = startPos + Len("send file: ")
                fileList.Add(Mid(nextPhrase, startPos, Len(nextPhrase) - startPos + 1))
                Call WriteToLog("RefreshTimer.PrepareEmail", "File Path: " & fileList.Item(fileList.Count()))
                fileNo = fileNo + 1
                nextPhrase = tempKeywords.PhraseItem(fileNo)
                startPos = InStr(1, nextPhrase, "send file: ")

            End While

        End If
        
        errorloc = 16
        folderName = ""
        nextPhrase = tempKeywords.PhraseItem(fileNo)
        startPos = InStr(1, nextPhrase, "send folder: ")
        If startPos Then
            fileNo = fileNo + 1
            startPos = startPos + Len("send folder: ")
            folderName = Mid(nextPhrase, startPos, Len(nextPhrase) - startPos + 1)
        End If
        
        Call WriteToLog("RefreshTimer.PrepareEmail", "Folder Path: " & folderName)

        'check for whether the email should be displayed to the user before sending
        errorloc = 18
        displayIt = False
        nextPhrase = tempKeywords.PhraseItem(fileNo)
        startPos = InStr(1, nextPhrase, "display email: ")
        If startPos Then
            fileNo = fileNo + 1
            displayIt = True
        End If
        
        Call WriteToLog("RefreshTimer.PrepareEmail", "Display Wanted: " & displayIt.ToString)

        'check to see if the files to be sent need to exist before sending
        errorloc = 18
        fileExistsOnly = False
        nextPhrase = tempKeywords.PhraseItem(fileNo)
        startPos = InStr(1, nextPhrase, "files exist: ")
        If startPos Then
            fileNo = fileNo + 1
            fileExistsOnly = True
        End If

        Call WriteToLog("RefreshTimer.PrepareEmail", "Only Send If Files Exist: " & fileExistsOnly.ToString)

        'check to see if files should be deleted after sending
        errorloc = 18
        deleteAfterSend = False
        nextPhrase = tempKeywords.PhraseItem(fileNo)
        startPos = InStr(1, nextPhrase, "delete after send: ")
        If startPos Then
            fileNo = fileNo + 1
            deleteAfterSend = True
        End If

        Call WriteToLog("RefreshTimer.PrepareEmail", "Delete Files After Send: " & deleteAfterSend.ToString)

        'clear memory
        'send email
        errorloc = 20
        SendEmailFromAppointment = SendEmail(safeEmail, displayIt, fileList, folderName, fileExistsOnly, deleteAfterSend)

        safeEmail = Nothing
        newEmail = Nothing
        tempKeywords = Nothing

        Exit Function

SendEmail_Error:

        YSUtil_MsgBox("Error occurred at line " & CStr(errorloc) & " while sending email.  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.SendEmailFromAppointment")
        Exit Function

    End Function

    ''' <summary>
    ''' Returns True whenever the end is reached without error, including when sending was skipped
    ''' for missing files or the email was only displayed. On an "A dialog box is open." error it
    ''' arms a five-minute retry. Other errors show a message, and every error path returns False.
    ''' </summary>
    Public Function SendEmail(ByRef safeEmail As Object, Optional ByVal DisplayIt As Boolean = False, Optional ByRef FileNameList As Collection = Nothing, Optional ByRef AttachmentFolderName As String = "", Optional ByVal OnlySendIfFilesExist As Boolean = False, Optional ByVal DeleteFilesAfterSend As Boolean = False) As Boolean

        Dim item
        Dim errorloc As Integer
        Dim fileList As CFileList
        Dim fileName As String
        Dim includeAttachment As Boolean
        Dim fileIndex As Integer
        Dim realfileList As Collection
        Dim SSMAPIUtils
        Dim anEmail
        Dim anAttachments

        SendEmail = False

        On Error GoTo SendEmail_Error

        'resolve email recipient
        errorloc = 2
        item = safeEmail
        errorloc = 4
        item.Recipients.ResolveAll()
        errorloc = 6
        Call WriteToLog("RefreshTimer.SendEmail", "Preparing to send email to: '" & item.To & "'  Subject: " & item.Subject)

        'add the attachments if there are any
        errorloc = 8
        errorloc = 10
        realfileList = New Collection
        includeAttachment = False
        If FileNameList Is Nothing = False Then
            If FileNameList.Count > 0 Then
                anEmail = item.Attachments
                For fileIndex = 1 To FileNameList.Count()
                    fileName = FileNameList.Item(fileIndex)
                    ' Listed files that do not exist are skipped without a message. Only files
                    ' actually attached go into realfileList.
                    If My.Computer.FileSystem.FileExists(fileName) Then
                        anEmail.Add(fileName)
                        Call WriteToLog("RefreshTimer.SendEmail", "Adding file attachment: " & fileName)
                        includeAttachment = True
                        realfileList.Add(fileName)
                    End If
                Next
            End If
        End If
        errorloc = 14
        If AttachmentFolderName = "" = False Then

            anEmail = item.Attachments
            fileList = New CFileList
            fileList.FolderName() = AttachmentFolderName

            For fileIndex = 1 To fileList.FileCount()
                Call WriteToLog("RefreshTimer.SendEmail", "Adding attachment: " & fileList.FileName(fileIndex))
                ' Each folder file is attached by value, with its own file name as the display
                ' name.
                anEmail.Add(fileList.FolderName() & fileList.FileName(fileIndex), Outlook.OlAttachmentType.olByValue, System.Reflection.Missing.Value, fileList.FileName(fileIndex))
                includeAttachment = True
                realfileList.Add(fileList.FolderName() & fileList.FileName(fileIndex))
            Next
            fileList = Nothing
        End If

        'send email if there's an attachment and no problems, or if attachment isn't critical
        errorloc = 16
        ' Same as Not OnlySendIfFilesExist Or includeAttachment. With the flag set, at least one
        ' listed or folder file must have been attached.
        If Not OnlySendIfFilesExist Or (OnlySendIfFilesExist And includeAttachment) Then

            If DisplayIt Then
                'show the email to the user for chosing yes or no
                errorloc = 162

                item.Display()

            Else
                'send the email
                Call WriteToLog("RefreshTimer.SendEmail", "Sending email.  To: '" & item.To & "'  Subject: " & item.Subject)
                errorloc = 164
                item.Send()
                errorloc = 18

                Dim olMAPI As CExtendedMAPIProperties
                Dim connected As Boolean
                olMAPI = New CExtendedMAPIProperties
                connected = olMAPI.IsOutlookConnectedToExchange(m_olApp)
                olMAPI = Nothing

                'we are no longer allowing to check email - we are pressing the S/R button
                errorloc = 36

                ' Send/Receive is pressed only when Outlook is not connected to Exchange.
                If connected = False Then
                    m_engine.YSPressSendReceiveButton()
                    Call WriteToLog("RefreshTimer.SendEmail", "Pressing Send/Receive button")
                Else
                    Call WriteToLog("RefreshTimer.SendEmail", "Exchange server present...exiting")
                End If

            End If
            
        Else
            'failed to get files to send...exiting
            Call WriteToLog("RefreshTimer.SendEmail", "Warning: No files to send, cancelling Send")
        End If

        ' Runs whenever the flag is set, also when the email was only displayed or not sent.
        ' realfileList holds only attached files, so nothing is deleted when none was attached.
        If DeleteFilesAfterSend Then
            'yes this is inefficient to remove from the list made from the list
            '    but it's not much code and the list is always going to be small
            '    and it's not worth changing the global method to get file lists
            '    until we know that this is even going to be a used option.

            Dim x As Integer
            For x = 1 To realfileList.Count()
                Call WriteToLog("RefreshTimer.SendEmail", "Deleting to recycle bin: " & realfileList.Item(x))
                YSUtil_DeleteToRecycleBin(realfileList.Item(x))
            Next

        End If

        'clear memory
        errorloc = 24
        ' The retry's success clears it so the next tick processes the schedule normally. Another
        ' email's success leaves a pending retry and its timer in place.
        If safeEmail Is m_retryEmail Then
            m_retryCount = 0
            m_retryEmail = Nothing
            m_retryDisplayIt = Nothing
            m_retryFileNameList = Nothing
            m_retryAttachmentFolderName = ""
        End If
        anEmail = Nothing
        SSMAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
        SSMAPIUtils.Cleanup
        SSMAPIUtils = Nothing
        anAttachments = Nothing
        item = Nothing
        SendEmail = True

        Exit Function

SendEmail_Error:

        'set flags, alarms, etc so this runs again on the next go - should be default behavior

        'log error
        Dim errDesc As String
        errDesc = Err.Description
        Call WriteToLog("RefreshTimer.SendEmail", "Error sending email.  Reason: " & errDesc)

        'send error message...but
        '  need to do some testing and logic here.  if message
        '  is a couple of types, set a timer to try to send
        '  again in 5 minutes		dialog box is open
        If Left(errDesc, Len("A dialog box is open.")) = "A dialog box is open." Then

            If m_retryCount >= 3 Then

                'problem sending.  popup error message
                Call WriteToLog("RefreshTimer.SendEmail", "An error occurred attempting to send email.  Reason: " & errDesc)
                YSUtil_MsgBox("An error occurred attempting to send email.  Reason: " & errDesc, vbOKOnly, "Schedule Recurring Email Error")
                Err.Clear()
                m_retryCount = 0
                m_retryEmail = Nothing
                m_retryDisplayIt = Nothing
                m_retryFileNameList = Nothing
                m_retryAttachmentFolderName = ""

            Else

                'didn't display...try again in 5 minutes
                Call WriteToLog("RefreshTimer.SendEmail", "An error occurred attempting to send email.  Retrying in five minutes.")
                SetApplicationTimer(5 * 60 * 1000)
                m_retryCount = m_retryCount + 1
                ' Parameters are stored only on the first failure, so later retries keep the
                ' original item and lists. Files the item already holds (the list from errorloc
                ' 14 on, the folder from 16 on) are not stored, so the retry adds them only once.
                If m_retryCount = 1 Then
                    'save parameters
                    m_retryEmail = Nothing
                    m_retryEmail = safeEmail
                    m_retryDisplayIt = DisplayIt
                    m_retryFileNameList = IIf(errorloc < 14, FileNameList, Nothing)
                    m_retryAttachmentFolderName = IIf(errorloc < 16, AttachmentFolderName, "")
                End If

            End If
        Else
            ' Other errors are not retried, and the caller gets False. A retry that fails this
            ' way is given up, so the schedule is processed again.
            YSUtil_MsgBox("Error sending notification email: " & errDesc & "; LastLineNumber: " & CStr(errorloc), vbOKOnly, "RecurringEmail.SendEmail")
            Err.Clear()
            If safeEmail Is m_retryEmail Then m_retryCount = 0
        End If

        Exit Function

    End Function

    Private Sub WriteToLog(ByRef title As String, ByRef msg As String)

        Dim log As CLog

        ' Save a log message
        log = New CLog
        log.SaveMessage("RecurringEmail", title, msg, False)
        log = Nothing

    End Sub

End Module
