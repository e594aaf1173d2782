' Retries sending one scheduled email on a timer until it is sent or its retry count is used up,
' then records the result in the stored email list. The caller sets olApp and ScheduledEmail, then
' calls SetTimer, which reads the wait time and starts the timer. Each tick tries SendEmail
' through the Outlook application. On success, or when giving up, the tick stops the timer, writes
' the email's LastSentDate and CancelledLastSend into the stored list, and clears the held email.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop
Imports ElnetoTimers
Imports ElnetoInterfaceEngine
Imports ElnetoShared

Namespace RecurringEmailShared

Public Class CRetryEmail
    ''' <summary>
    ''' Used only when the RecurringEmail section has no RetryWaitTime setting; the value is the
    ''' timer interval in milliseconds.
    ''' </summary>
    Private Const m_retryWaitTimeDefault As Integer = 120000   'Two minutes for now
    Private m_olApp As Outlook.Application                     'Outlook application object
    Private m_scheduledEmail As CScheduledEmail
    Private WithEvents m_retryTimer As COutlookTimer

    Public Function SetTimer() As Boolean

        On Error GoTo ErrorHandler

        Dim retVal As Boolean = False
        Dim retryWaitTime As Integer

        ' CInt raises an error if the stored setting is not numeric, which jumps to the handler
        ' before any timer is created, so SetTimer returns False.
        retryWaitTime = CInt(GetSetting(YSUtil_GetAppTitle(), "RecurringEmail", _
                                        "RetryWaitTime", CStr(m_retryWaitTimeDefault)))
        m_retryTimer = New COutlookTimer
        m_retryTimer.CallerSection = "RecurringEmail"
        m_retryTimer.CallerFriendlyName = "Schedule Recurring Email"
        m_retryTimer.Interval = retryWaitTime
        ' The timer starts before the email and application are checked, so a False result can
        ' still leave a running timer.
        m_retryTimer.StartTimer()

        ' SetTimer returns True only when both the email and the Outlook application have been
        ' set.
        If m_scheduledEmail Is Nothing Then
            retVal = False
        Else
            retVal = True
        End If

        If m_olApp Is Nothing Then
            Return False
        End If

        Return retVal

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, _
                      "RecurringEmail.SetTimer")
        Return retVal

    End Function

    Private Sub m_retryTimer_Tick() Handles m_retryTimer.TimerTick

        On Error GoTo ErrorHandler
        If Not m_scheduledEmail.SendEmail(olApp) Then
            ' unable to send email, therefore, requeue for next send attempt
            If m_scheduledEmail.Retries > 0 Then
                WriteToLog("RetryTimer.Tick", "Try " & m_scheduledEmail.Retries & _
                                " failed to send, queueing again")
            Else
                WriteToLog("RetryTimer.Tick", "Try " & m_scheduledEmail.Retries & _
                                " failed to send, giving up")
                m_retryTimer.StopTimer()
                ' Marks the abandoned send so the saved record shows it was cancelled.
                m_scheduledEmail.CancelledLastSend = True
                SaveScheduledEmails(m_scheduledEmail)
                ' Clearing the field lets ScheduledEmail be assigned again without the overwrite
                ' warning.
                m_scheduledEmail = Nothing
            End If
        Else
            m_retryTimer.StopTimer()
            SaveScheduledEmails(m_scheduledEmail)
            m_scheduledEmail = Nothing
        End If

        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, _
                      "RecurringEmail.RetryTimer.Tick")
    End Sub

    Private Sub SaveScheduledEmails(ByVal scheduledEmailToSave As CScheduledEmail)

        On Error GoTo ErrorHandler

        Dim scheduledItem As CScheduledEmail
        Dim scheduledEmailsObject As CScheduledEmails
        Dim i As Integer

        ' The whole list is reloaded from storage so that only LastSentDate and CancelledLastSend
        ' change, on every item whose ID matches; if no ID matches, the list is saved unchanged.
        scheduledEmailsObject = New CScheduledEmails
        scheduledEmailsObject.Load()

        For i = 0 To scheduledEmailsObject.Count - 1
            scheduledItem = scheduledEmailsObject.Item(i)
            If scheduledItem.ID = scheduledEmailToSave.ID Then
                scheduledItem.LastSentDate = scheduledEmailToSave.LastSentDate
                scheduledItem.CancelledLastSend = scheduledEmailToSave.CancelledLastSend
            End If
            scheduledItem = Nothing
        Next i
        ' write scheduled emails
        scheduledEmailsObject.Save()
        scheduledEmailsObject = Nothing

        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, _
                    "RecurringEmail.CRetryTime.SaveScheduledEmails")

    End Sub

    Public Property olApp() As Outlook.Application
        Get
            olApp = m_olApp
        End Get
        Set(value As Outlook.Application)
            m_olApp = value
        End Set
    End Property

    Public WriteOnly Property ScheduledEmail() As CScheduledEmail
        Set(scheduledEmailValue As CScheduledEmail)
            ' A warning is shown, but the new email still replaces the old one, whose pending
            ' retries are then never saved.
            If Not m_scheduledEmail Is Nothing Then
                YSUtil_MsgBox("Error occurred: Overwriting a previously scheduled email " & _
                                m_scheduledEmail.Name & " with a new one: " & scheduledEmailValue.Name, _
                                vbOK, "RecurringEmail.SetScheduledEmail")
            End If
            m_scheduledEmail = scheduledEmailValue
        End Set
    End Property

End Class

End Namespace
