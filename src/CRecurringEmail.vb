' Schedules and sends recurring Outlook emails as a module loaded by a host engine. The host
' passes its engine to YSStartup, then calls YSExplorerOpen, which adds a toolbar button and
' starts a timer. Each tick reloads the scheduled emails and builds a time window from the current
' whole minute plus the configured interval. Items due inside the window are sent, and overdue
' items go to Ask, which prompts the user or applies saved settings. Used random-series dates are
' removed, failed sends with retries go to a shared retry helper, and the list is saved only when
' something changed.
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports ElnetoShared.CYSUtil
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports RecurringEmail.RecurringEmailShared
Imports ElnetoTimers
Imports RecurrenceGenerator

''' <summary>
''' The ProgId is the COM name under which this class is registered and can be created by string.
''' </summary>
<ProgId("CRecurringEmail_NET.CRecurringEmail")> _
Public Class CRecurringEmail
    Implements IModuleAPI

    ' Elements section
    Private Const m_addInId = 25
    ''' <summary>
    ''' Passed to YSAddButtonExplorer as the button's id when an explorer opens.
    ''' </summary>
    Private Const m_explorerButtonId = 1
    Private Const m_buttonName As String = "Schedule Emails"

    ''' <summary>
    ''' Declared WithEvents so that m_timer_Tick handles its TimerTick. YSExplorerOpen replaces it
    ''' each time an explorer opens.
    ''' </summary>
    Private WithEvents m_timer As COutlookTimer
    ''' <summary>
    ''' Created in YSExplorerOpen and bound to the engine's Outlook application. A single instance
    ''' receives every failed send that still has retries, so each new failure reassigns its
    ''' ScheduledEmail.
    ''' </summary>
    Private m_retryEmail As CRetryEmail
    ''' <summary>
    ''' Set from the prompt's ApplyToAll choice and cleared at the start of each tick pass. While it
    ''' is True, Ask reuses m_applyToAllResponse for later late emails in the same pass without
    ''' showing the dialog.
    ''' </summary>
    Private m_applyToAll As Boolean
    Private m_applyToAllResponse As Integer
    ''' <summary>
    ''' Reentrancy guard for Ask. While it is True, Ask does nothing and returns False. It is
    ''' cleared on every exit from Ask and again in YSExplorerOpen.
    ''' </summary>
    Private m_currentlyAsking As Boolean

    ''' <summary>
    ''' Stops the timer and drops the timer, retry helper and engine references, as YSShutdown does
    ''' but without logging.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        If Not m_timer Is Nothing Then m_timer.StopTimer()
        m_timer = Nothing
        m_retryEmail = Nothing
        m_engine = Nothing
    End Sub

    ''' <summary>
    ''' Returns the add-in id constant as text.
    ''' </summary>
    Private ReadOnly Property Key() As String Implements IModuleAPI.Key
        Get
            Return CStr(m_addInId)
        End Get
    End Property

    Private ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            Return "RecurringEmail"
        End Get
    End Property

    Private ReadOnly Property FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            Return "Schedule Recurring Email"
        End Get
    End Property

    Private ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            Return YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Private ReadOnly Property Version() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Only the first engine is kept, and later calls do not replace it. The add-in id is written
    ''' under this module's section through SaveSetting, which stores it in the per-user VB program
    ''' settings registry area. On error a message is shown and the function returns 0.
    ''' </summary>
    Private Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo ErrorHandler

        If m_engine Is Nothing Then m_engine = Engine
        SaveSetting(YSUtil_GetAppTitle, "RecurringEmail", "AddInId", CStr(m_addInId))

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.Startup")
        Err.Clear()
    End Function

    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        ' End of engine, release all shared resources to avoid memory leaks or runtime image locks 
        If Not (m_timer Is Nothing) Then
            m_timer.StopTimer()
            m_timer = Nothing
        End If
        If Not m_engine Is Nothing Then
            ' The log line is written before m_engine is cleared, because WriteToLog does nothing
            ' once the engine is Nothing.
            WriteToLog("Shutdown", "RecurringEmail is stopping")
            m_engine = Nothing
        End If
    End Function

    ''' <summary>
    ''' Ignores the message and returns "noerror".
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo ErrorHandler
        ' User sent us a message, act on it or not.
        YSSendMessage = "noerror"
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmail.SendMessage")
    End Function

    Private Function YSExplorerOpen(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo ErrorHandler

        ' The button is added and the timer started when an explorer opens. The first tick fires
        ' one minute later. The timer of an explorer opened before is stopped first.
        m_engine.YSAddButtonExplorer(Me, m_explorerButtonId, 896, m_buttonName, False, explorer, "", "")
        If Not m_timer Is Nothing Then m_timer.StopTimer()
        m_timer = New COutlookTimer()
        m_timer.CallerSection = "RecurringEmail"
        m_timer.CallerFriendlyName = "Schedule Recurring Email"
        ' This first period is fixed. Each tick then replaces it with the TimerInterval setting
        ' before the timer restarts.
        m_timer.Interval = m_oneMinuteInMilliseconds

        m_timer.StartTimer()

        m_currentlyAsking = False
        ' A new retry helper is created for each explorer open and given the engine's Outlook
        ' application for its own sends.
        m_retryEmail = New CRetryEmail
        m_retryEmail.olApp = m_engine.olApp

        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmail.YSExplorerOpen")
    End Function

    ''' <summary>
    ''' This and the other empty event handlers below do nothing and return 0.
    ''' </summary>
    Private Function YSExplorerClose(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose

    End Function

    Private Function YSExplorerActivate(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

    End Function

    Private Function YSExplorerDeactivate(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

    End Function

    Private Function YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer

    End Function

    Private Function YSInspectorOpen(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen

    End Function

    Private Function YSInspectorClose(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose

    End Function

    Private Function YSInspectorActivate(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

    End Function

    Private Function IModuleAPI_YSExplorerMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer

    End Function

    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction

    End Function

    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction

    End Function

    Private Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction

    End Function

    Private Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent

    End Function

    Private Sub m_timer_Tick() Handles m_timer.TimerTick
        ' The timer is stopped before anything else, so no tick fires while this pass runs, even
        ' during a modal prompt in Ask. The disabled branch, the normal end and ErrorHandler all
        ' restart it.
        m_timer.StopTimer()
        On Error GoTo ErrorHandler
        Dim Count As Integer
        Dim olApp As Outlook.Application
        Dim needToSave As Boolean
        Dim scheduledEmails As CScheduledEmails
        Dim scheduledEmail As CScheduledEmail
        Dim success As Boolean

        ' A missing setting defaults to enabled. A value CBool cannot parse raises an error and
        ' goes to ErrorHandler, which restarts the timer.
        If Not CBool(GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "TimerEnabled", "True")) Then
            WriteToLog("Timer.Tick", "Timer is not enabled")
        Else
            olApp = m_engine.olApp

            needToSave = False

            Dim interval As Integer
            ' TimerInterval is in minutes and sets both the next tick period and the window width,
            ' so consecutive windows meet end to end. A non-numeric value raises an error and goes
            ' to ErrorHandler.
            interval = CInt(GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "TimerInterval", CStr(m_timerIntervalDefault)))
            m_timer.Interval = interval * m_oneMinuteInMilliseconds

            WriteToLog("Timer.Tick", "Timer.Tick occurred")


            scheduledEmails = New CScheduledEmails
            ' Load returns False when the XML file cannot be opened. Nothing is then sent, and the
            ' timer still restarts below.
            success = scheduledEmails.Load

            If Not success Then
                YSUtil_MsgBox("Error occurred.  Unable to open the scheduled emails XML file.", vbOK, "RecurringEmail.Timer.Tick")
            Else
                Dim TrailingTimeWindow, LeadingTimeWindow As Date

                TrailingTimeWindow = Now()
                ' The window starts at the whole minute of now, e.g. 10:07:42.315 gives 10:07:00.
                TrailingTimeWindow = TrailingTimeWindow.AddTicks(-(TrailingTimeWindow.Ticks Mod TimeSpan.TicksPerMinute))

                ' The window is [Trailing, Leading). For example, with an interval of 5 at
                ' 10:07:42, it runs from 10:07:00 up to but not including 10:12:00.
                LeadingTimeWindow = TrailingTimeWindow.AddMinutes(interval)

                WriteToLog("Timer.Tick", "TrailingTimeWindow: " & TrailingTimeWindow)
                WriteToLog("Timer.Tick", "LeadingTimeWindow: " & LeadingTimeWindow)
                Dim strNextOccurrence As String
                Dim datNextOccurrence As Date

                ' Clearing these per pass means an apply-to-all answer covers only the late emails
                ' of this tick.
                m_applyToAllResponse = 0
                m_applyToAll = False

                For Count = 0 To scheduledEmails.Count - 1
                    scheduledEmail = scheduledEmails.Item(Count)

                    WriteToLog("Timer.Tick", "Checking " & scheduledEmail.Name)
                    WriteToLog("Timer.Tick", "Id: " & CStr(scheduledEmail.ID))
                    WriteToLog("Timer.Tick", "FirstSendDate: " & scheduledEmail.FirstSendDate)
                    WriteToLog("Timer.Tick", "LastSentDate: " & scheduledEmail.LastSentDate)
                    WriteToLog("Timer.Tick", "Series: " & scheduledEmail.SeriesInfo)
                    WriteToLog("Timer.Tick", "TimerInterval: " & CStr(interval))

                    ' Returns either a date string or the literal "Series Ended". Any other string
                    ' that CDate cannot parse raises an error, and ErrorHandler then saves what
                    ' this pass already changed.
                    strNextOccurrence = scheduledEmail.GetNextOccurrenceDate(interval)
                    WriteToLog("Timer.Tick", "NextOccurrence: " & strNextOccurrence)

                    If strNextOccurrence <> "Series Ended" Then datNextOccurrence = CDate(strNextOccurrence)

                    If strNextOccurrence = "Series Ended" Then
                    Else
                        ' A series whose first send date is beyond the window is skipped. The jump
                        ' to NextEmail still clears the per-item variables.
                        If CDate(scheduledEmail.FirstSendDate) > LeadingTimeWindow Then
                            GoTo NextEmail
                        End If

                        ' An item counts as late when its next occurrence is before the window
                        ' start, or when its first send date has passed and it was never sent.
                        ' With the window 10:07–10:12, a next occurrence of 09:30 goes to Ask. A
                        ' first send date of 09:00 with an empty LastSentDate also goes to Ask,
                        ' even if the next occurrence is 10:09. Ask returns True after a send or a
                        ' cancel, so the list is saved.
                        If (datNextOccurrence < TrailingTimeWindow) Or ((CDate(scheduledEmail.FirstSendDate) < TrailingTimeWindow) And (scheduledEmail.LastSentDate = "")) Then
                            If Ask(scheduledEmail, datNextOccurrence) Then needToSave = True
                        ElseIf (datNextOccurrence >= TrailingTimeWindow) And (datNextOccurrence < LeadingTimeWindow) Then
                            Dim oldSeriesInfo As String

                            success = scheduledEmail.SendEmail(olApp)

                            If success Then
                                needToSave = True

                                oldSeriesInfo = scheduledEmail.SeriesInfo

                                ' For a random series, the sent date is removed from the list of
                                ' dates. Dates are compared by their ToString text, so every entry
                                ' with the same text as the sent date is dropped. The series is
                                ' rebuilt from the rest, or cleared when none remain.
                                If RecurrenceHelper.GetFriendlySeriesInfo(oldSeriesInfo).RecurrenceType = RecurrenceType.Random Then
                                    ' Remove date from random list
                                    Dim seriesValues As RecurrenceValues
                                    Dim cnt As Integer
                                    Dim remainingDates As New List(Of String)
                                    Dim listDate As Date

                                    seriesValues = RecurrenceHelper.GetRecurrenceValues(oldSeriesInfo)

                                    For cnt = 1 To seriesValues.Values.Count
                                        listDate = seriesValues.Values(cnt - 1)

                                        If datNextOccurrence.ToString() <> listDate.ToString() Then remainingDates.Add(listDate.ToString())
                                    Next

                                    If remainingDates.Count <> 0 Then
                                        ' The first remaining date becomes the start date of the
                                        ' rebuilt random series.
                                        Dim randomSettings As New RandomRecurrenceSettings(CDate(remainingDates(0)))
                                        scheduledEmail.SeriesInfo = randomSettings.GetValues(remainingDates.ToArray()).GetSeriesInfo()
                                    Else
                                        scheduledEmail.SeriesInfo = ""
                                    End If
                                End If

                                WriteToLog("Timer.Tick", "ScheduledEmail.LastSentDate: " & scheduledEmail.LastSentDate)
                            Else
                                ' A failed send is handed to the retry helper only when the item
                                ' still allows retries. Otherwise it is left as it is, and the
                                ' list is saved only if another item changed.
                                If scheduledEmail.Retries > 0 Then
                                    m_retryEmail.ScheduledEmail = scheduledEmail
                                    m_retryEmail.SetTimer()
                                End If
                            End If
                        End If
                    End If
NextEmail:
                    ' Resetting to Nothing sets the date to Date.MinValue, so a "Series Ended"
                    ' item cannot reuse the previous item's date.
                    datNextOccurrence = Nothing
                    scheduledEmail = Nothing
                Next Count

                ' Saves only after at least one send, or after a late item was sent or cancelled.
                If needToSave Then
                    scheduledEmails.Save()
                End If
            End If
        End If

        scheduledEmail = Nothing
        scheduledEmails = Nothing

        olApp = Nothing
        m_timer.StartTimer()
        Exit Sub
ErrorHandler:
        ' After the message, progress is saved and the timer is restarted, so one bad item or
        ' setting does not stop later ticks.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmail.Timer.Tick")
        ' What this pass already sent or answered is saved, so it is not sent again.
        If needToSave Then scheduledEmails.Save()
        m_timer.StartTimer()
    End Sub

    ''' <summary>
    ''' Returns True when the item changed and must be saved, which happens after a successful send
    ''' or a cancel. It returns False when another Ask is running, when the send fails or when an
    ''' error occurs. The date passed in is the computed next occurrence, and it is also the date
    ''' removed from a random series.
    ''' </summary>
    Private Function Ask(scheduledEmail As CScheduledEmail, theShouldSendDate As Date) As Boolean
        On Error GoTo ErrorHandler

        Ask = False
        Dim msg As String
        Dim response As Integer
        Dim pfrm As frmYesNoPrompt
        Dim olApp As Outlook.Application
        Dim theSendDate As Date

        ' DoNotPrompt defaults to False. For LateEmailSendOptions, any value other than "Never",
        ' including a missing setting, counts as Always.
        Dim sendImmediately As Boolean = CBool(GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "DoNotPrompt", "False"))
        Dim doWhat As LateEmailSendOptions = IIf(GetSetting(YSUtil_GetAppTitle, "RecurringEmail", "LateEmailSendOptions", "Always") = "Never", LateEmailSendOptions.Never, LateEmailSendOptions.Always)

        WriteToLog("Ask", "Currently asking: " & CStr(m_currentlyAsking))
        WriteToLog("LateEmailSendSettings", "DoNotPrompt = " & Convert.ToString(sendImmediately) & " LateEmailSendOptions = " & Convert.ToString(CInt(doWhat)))

        If Not m_currentlyAsking Then
            m_currentlyAsking = True

            theSendDate = theShouldSendDate

            ' Subjects longer than 50 characters are cut to their first 50 characters plus "..."
            ' in the prompt.
            If Len(scheduledEmail.Name) > 50 Then
                msg = "Scheduled Send Date: " + theSendDate.ToString() + vbCrLf + "Subject: " & scheduledEmail.Name.Substring(0, 50) & "..." & vbCrLf & vbCrLf & "Note: The send time for this email has passed.  Do you still want to send it?"
            Else
                msg = "Scheduled Send Date: " + theSendDate.ToString() + vbCrLf + "Subject: " & scheduledEmail.Name & vbCrLf & vbCrLf & "Note: The send time for this email has passed.  Do you still want to send it?"
            End If

            ' An earlier apply-to-all answer from this pass is reused, and no dialog is shown.
            If m_applyToAll Then
                response = m_applyToAllResponse
            Else
                ' With DoNotPrompt set, the saved option answers instead of the user: Always sends,
                ' Never cancels.
                If sendImmediately Then
                    If doWhat = LateEmailSendOptions.Always Then
                        response = m_responseYes
                    Else
                        response = m_responseNo
                    End If
                Else
                    ' The default cursor is shown while the dialog is open, and the wait cursor
                    ' returns after it closes.
                    Cursor.Current = Cursors.Default

                    pfrm = New frmYesNoPrompt
                    pfrm.lblWindowMessage.Text = msg
                    pfrm.ShowDialog()
                    response = pfrm.Response
                    WriteToLog("Ask", "Email is late...")
                    WriteToLog("Ask", msg)
                    WriteToLog("Ask", "user selected " & CStr(response) & " (Yes send it=1)")
                    ' ApplyToAll is read from the form after the dialog closes, and the answer is
                    ' stored for the rest of this pass.
                    m_applyToAll = pfrm.ApplyToAll

                    If m_applyToAll Then
                        m_applyToAllResponse = response
                        WriteToLog("Ask", "and apply the selection to all late emails for this period")
                    End If

                    pfrm.Dispose()
                    pfrm = Nothing

                    Cursor.Current = Cursors.WaitCursor
                End If
            End If

            ' Only a Yes sends. Any other answer is handled as a cancel.
            If response = m_responseYes Then
                WriteToLog("Ask", "Email is late...user selected to send anyway")
                olApp = m_engine.olApp
                Dim oldSeriesInfo As String

                ' A successful late send has the same random-series bookkeeping as an on-time send
                ' in the tick.
                If scheduledEmail.SendEmail(olApp) Then
                    Ask = True

                    oldSeriesInfo = scheduledEmail.SeriesInfo

                    If RecurrenceHelper.GetFriendlySeriesInfo(oldSeriesInfo).RecurrenceType = RecurrenceType.Random Then
                        ' Remove date from random list
                        Dim seriesValues As RecurrenceValues
                        Dim cnt As Integer
                        Dim remainingDates As New List(Of String)
                        Dim listDate As Date

                        seriesValues = RecurrenceHelper.GetRecurrenceValues(oldSeriesInfo)

                        For cnt = 1 To seriesValues.Values.Count
                            listDate = seriesValues.Values(cnt - 1)

                            If theShouldSendDate.ToString() <> listDate.ToString() Then remainingDates.Add(listDate.ToString())
                        Next

                        If remainingDates.Count <> 0 Then
                            Dim randomSettings As New RandomRecurrenceSettings(CDate(remainingDates(0)))
                            scheduledEmail.SeriesInfo = randomSettings.GetValues(remainingDates.ToArray()).GetSeriesInfo()
                        Else
                            scheduledEmail.SeriesInfo = ""
                        End If
                    End If
                Else
                    ' A failed late send goes to the shared retry helper when retries remain, and
                    ' Ask returns False, so this item alone does not trigger a save.
                    If scheduledEmail.Retries > 0 Then
                        m_retryEmail.ScheduledEmail = scheduledEmail
                        m_retryEmail.SetTimer()
                    End If
                End If
                olApp = Nothing
            Else
                WriteToLog("Timer.Tick", "Email is late...cancelling sending at user request")
                ' A cancel stamps LastSentDate with the current time. The tick's late test also
                ' requires an empty LastSentDate for its first-send condition, so that condition
                ' no longer applies to this item.
                scheduledEmail.CancelledLastSend = True
                scheduledEmail.LastSentDate = Now()
                Ask = True
            End If
        End If

        ' The guard is cleared on the normal path here, and in the handler below on error.
        m_currentlyAsking = False
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmail.Ask")
        m_currentlyAsking = False
    End Function

    ''' <summary>
    ''' Does nothing when no engine is set, before YSStartup or after YSShutdown.
    ''' </summary>
    Private Sub WriteToLog(functionName As String, msg As String)
        If Not m_engine Is Nothing Then
            m_engine.WriteToLog(Me, functionName, msg)
        End If
    End Sub
End Class
