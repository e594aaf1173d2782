Imports ElnetoInterfaceEngine
Imports EngineHost
Imports EngineHost.HostProgram
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The module as the engine host loads it: created by its ProgId, started with the host's engine and
''' opened on a window standing for Outlook's, whose closing shuts it down. Its first check of the
''' schedule comes one minute after it opens.
''' </summary>
Public Class HostTests

    ''' <summary>
    ''' Brings the module up the way HostProgram does, but around a window the test owns and a
    ''' console captured in Log, so the printed identity lines and the engine's mirrored log lines
    ''' can be asserted; disposing closes the window, which shuts the module down, and puts the
    ''' console back.
    ''' </summary>
    Private Class HostRun
        Implements IDisposable

        Public ReadOnly Window As New Form
        Public ReadOnly Engine As Engine
        Public ReadOnly AddIn As IModuleAPI
        Public ReadOnly Log As New StringWriter
        Public ReadOnly Outbox As String
        Private m_console As TextWriter = Console.Out

        Public Sub New(ByVal state As UserState)
            ' Redirected before anything starts, so StartModule's identity lines and every
            ' WriteToLog line land in Log.
            Console.SetOut(Log)
            Outbox = Path.Combine(state.Folder, "outbox")
            ' One account, so each message's From line carries an address even though no sending
            ' account is set.
            Engine = New Engine(New Outlook.Application(Outbox, "me@example.com"), Window)
            ' Shown modeless, so the window counts as an open form but not as a modal one, and
            ' Outlook's refusal to work while a dialog is open is not set off by it.
            Window.Show()
            AddIn = StartModule(Engine)
            OpenExplorer(AddIn, Window)
        End Sub

        Public Function SentSubjects() As IEnumerable(Of String)
            ' The third line of each message file is its Subject line, since From and To are
            ' written first; subjects are sorted, so assertions list them alphabetically.
            Return Directory.GetFiles(Outbox).Select(Function(message) File.ReadAllLines(message)(2).Substring("Subject: ".Length)).OrderBy(Function(subject) subject)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing raises FormClosed, whose handler from OpenExplorer closes the explorer and
            ' shuts the module down; a window a test already closed is disposed, so it is not
            ' closed twice.
            If Not Window.IsDisposed Then Window.Close()
            Console.SetOut(m_console)
        End Sub

    End Class

    Private Shared Sub Schedule(ByVal ParamArray emails() As CScheduledEmail)
        ' Loads what is already saved and appends to it, so the emails end up saved in the order
        ' given.
        Dim result As New CScheduledEmails
        result.Load()
        For Each email As CScheduledEmail In emails
            result.Add(email)
        Next
        result.Save()
    End Sub

    Private Shared Function Saved() As List(Of CScheduledEmail)
        Dim result As New CScheduledEmails
        ' The saved list must load; the tests read its entries by position, in the order Schedule
        ' added them.
        Assert.True(result.Load())
        Return Emails(result)
    End Function

    <Fact>
    Public Sub TheHostStartsTheModuleByItsProgIdAndShutsItDownWhenOutlookCloses()
        Using state As New UserState, run As New HostRun(state)
            ' Console.WriteLine ends lines with the platform newline, so carriage returns are
            ' dropped before matching the printed block.
            Assert.Contains("FriendlyName: Schedule Recurring Email" & vbLf & "Version: 1.0.0.0" & vbLf & "Key: 25" & vbLf & "RegistryName: RecurringEmail" & vbLf & "User: " & vbLf, run.Log.ToString().Replace(vbCrLf, vbLf))
            ' Starting records the module's key under the AddInId setting.
            Assert.Equal("25", GetSetting(YSUtil_GetAppTitle(), m_section, "AddInId"))
            ' A second start with another engine must leave the first engine in place.
            run.AddIn.YSStartup(New Engine(Nothing, Nothing))
            Assert.Same(run.Engine, m_engine)
            Assert.Equal("noerror", run.AddIn.YSSendMessage("hello"))
            ' Opening the explorer adds exactly one button to the window, through the engine's
            ' YSAddButtonExplorer.
            Assert.Equal({"Schedule Emails"}, run.Window.Controls.OfType(Of Button).Select(Function(button) button.Text))

            ' Runs the FormClosed handler; the shutdown writes its line through WriteToLog, in the
            ' form RegistryName.function: message, and clears the engine.
            run.Window.Close()
            Assert.Contains("RecurringEmail.Shutdown: RecurringEmail is stopping", run.Log.ToString())
            Assert.Null(m_engine)
        End Using
    End Sub

    <Fact>
    Public Sub TheFirstCheckSendsDueAndLateEmailsAsAnsweredAndLeavesEndedSeriesAlone()
        Using state As New UserState
            ' The check comes a minute after the start, in the next minute.
            PumpUntil(Function() Now.Second < 50, 11)
            ' With the seconds under 50, this minute stays the start's minute while the dates are
            ' built; at 10:15:20, thisMinute is about 10:15:00, the check minute 10:16, due 10:17
            ' and yesterday 10:15 the day before.
            Dim thisMinute As Date = Now.AddSeconds(-Now.Second)
            Dim checkMinute As Date = thisMinute.AddMinutes(1)
            Dim due As Date = thisMinute.AddMinutes(2)
            Dim yesterday As Date = thisMinute.AddDays(-1)
            ' An open-ended daily series (empty end) that began yesterday, so yesterday's
            ' occurrence is already past.
            Dim daily As String = "Daily|" & SeriesDate(yesterday) & "|1|"
            ' Ends yesterday and was last sent then, so nothing is left in it to send.
            Dim ended As String = "Daily|" & SeriesDate(yesterday.AddDays(-2)) & "|1|" & SeriesDate(yesterday)
            Dim onlyIfFiles As CScheduledEmail = NewEmail("Only if files exist", state.WriteTemplate("Only if files exist"), due)
            onlyIfFiles.OnlySendIfFileExists = True
            ' The only file to attach is missing, so with OnlySendIfFileExists this email must not
            ' go out.
            onlyIfFiles.SendTheseFiles = New System.Collections.ObjectModel.Collection(Of String) From {Path.Combine(state.Folder, "missing.txt")}
            Dim noFirstDate As CScheduledEmail = NewEmail("No first send date", state.WriteTemplate("No first send date"), yesterday, daily, CStr(yesterday))
            noFirstDate.FirstSendDate = ""
            ' Saved in this order, from 0 (On time) to 9 (No first send date); the assertions
            ' below read the saved emails by these positions.
            Schedule(NewEmail("On time", state.WriteTemplate("On time"), checkMinute, "Daily|" & SeriesDate(checkMinute) & "|1|"),
                     NewEmail("Due", state.WriteTemplate("Due"), due, "Weekly|" & SeriesDate(due) & "|1|"),
                     onlyIfFiles,
                     NewEmail("Late answered No", state.WriteTemplate("Late answered No"), yesterday, daily),
                     NewEmail("Late answered Yes", state.WriteTemplate("Late answered Yes"), yesterday, daily),
                     NewEmail("Late sent unasked", state.WriteTemplate("Late sent unasked"), yesterday, daily),
                     NewEmail("Random", state.WriteTemplate("Random"), due, "Random|" & SeriesDate(due) & "|" & SeriesDate(due.AddDays(1))),
                     NewEmail("Ended", state.WriteTemplate("Ended"), yesterday.AddDays(-2), ended, CStr(yesterday)),
                     NewEmail("Late without template", Path.Combine(state.Folder, "missing.oft"), yesterday, daily),
                     noFirstDate)
            ' The first late email's prompt is answered No; the second's Yes, with "do not prompt
            ' anymore" ticked, so the others go out unasked. Error boxes are answered OK. The last
            ' email, with no first send date, ends the pass in an error: what it did is saved.
            Dim prompts As Integer = 0
            Dim boxes As New List(Of String)
            ' Created before the host run, so it is in place when the first check's dialogs
            ' appear.
            Using answerer As New DialogAnswerer(
                    Sub(dialog)
                        Dim prompt As frmYesNoPrompt = TryCast(dialog, frmYesNoPrompt)
                        ' Any other dialog is an error box: its title is recorded and OK closes
                        ' it.
                        If prompt Is Nothing Then
                            boxes.Add(dialog.Text)
                            dialog.DialogResult = DialogResult.OK
                            Return
                        End If
                        prompts += 1
                        ' Only the second prompt ticks the box, so the saved DoNotPrompt and
                        ' Always settings come from that answer.
                        prompt.chkApplyChangeToAllFutureEmail.Checked = (prompts = 2)
                        If prompts = 1 Then prompt.cmdNo.PerformClick() Else prompt.cmdYes.PerformClick()
                    End Sub), run As New HostRun(state)
                ' The second error box is the one that ends the pass, so by then the whole pass
                ' has run.
                PumpUntil(Function() boxes.Count = 2, 90)

                Assert.Equal(2, prompts)
                ' In pass order: a box from SendEmail, then the one that ends the tick.
                Assert.Equal({"RecurringEmail.SendEmail", "RecurringEmail.Timer.Tick"}, boxes)
                ' Late answered No, the file-dependent email, the ended series, the one without a
                ' template and the one with no first send date stay out of the outbox.
                Assert.Equal({"Due", "Late answered Yes", "Late sent unasked", "On time", "Random"}, run.SentSubjects())
                Dim emails As List(Of CScheduledEmail) = Saved()
                ' The file-dependent email and the one without a template get no last sent date,
                ' while Late answered No is dated although it was declined.
                Assert.Equal({True, True, False, True, True, True, True, True, False, True}, emails.Select(Function(email) Not String.IsNullOrEmpty(email.LastSentDate)))
                ' Only the declined late email and the one whose file is missing are marked
                ' cancelled.
                Assert.Equal({False, False, True, True, False, False, False, False, False, False}, emails.Select(Function(email) email.CancelledLastSend))
                ' Sending the Random email takes its sent date out of the series, leaving the next
                ' day's.
                Assert.Equal("Random|" & SeriesDate(due.AddDays(1)), emails(6).SeriesInfo)
                ' The ended series is left untouched: same last sent date and same series text.
                Assert.Equal(New String() {CStr(yesterday), ended}, {emails(7).LastSentDate, emails(7).SeriesInfo})
                Assert.Equal({"True", "Always"}, {GetSetting(YSUtil_GetAppTitle(), m_section, "DoNotPrompt"), GetSetting(YSUtil_GetAppTitle(), m_section, "LateEmailSendOptions")})
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WithTheTimerDisabledTheCheckSendsNothing()
        Using state As New UserState
            ' Set before the run, so the first check already finds the timer disabled.
            SaveSetting(YSUtil_GetAppTitle(), m_section, "TimerEnabled", "False")
            ' Due at the same offset as the email sent in the test above, so only the disabled
            ' timer keeps it from going out.
            Schedule(NewEmail("Due", state.WriteTemplate("Due"), Now.AddSeconds(-Now.Second).AddMinutes(2)))
            Using run As New HostRun(state)
                PumpUntil(Function() run.Log.ToString().Contains("Timer is not enabled"), 90)

                Assert.Contains("RecurringEmail.Timer.Tick: Timer is not enabled", run.Log.ToString())
                Assert.Empty(run.SentSubjects())
                ' The email is not marked as sent either.
                Assert.True(String.IsNullOrEmpty(Saved()(0).LastSentDate))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ASendRefusedByAnOpenDialogIsRetriedOnceTheDialogIsClosedAndSentOnce()
        Using state As New UserState
            ' A short retry wait keeps the retry within the pumping below.
            SaveSetting(YSUtil_GetAppTitle(), m_section, "RetryWaitTime", "2000")
            Schedule(NewEmail("Due", state.WriteTemplate("Due"), Now.AddSeconds(-Now.Second).AddMinutes(2)))
            Using run As New HostRun(state)
                ' A dialog a person left open in Outlook, closed once the module's check has come.
                Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
                ' Ticks while the box below pumps messages; NextOccurrence in the log shows the
                ' module's check has run, so the box is closed only after the check has met it.
                AddHandler closer.Tick, Sub()
                                            If Not run.Log.ToString().Contains("NextOccurrence") Then Return
                                            closer.Stop()
                                            ' Exactly one modal form must be open at this point:
                                            ' the box below.
                                            Application.OpenForms.Cast(Of Form).Single(Function(dialog) dialog.Modal).DialogResult = DialogResult.OK
                                        End Sub
                closer.Start()
                ' Blocks until the closer answers it; meanwhile the check's send is refused
                ' because a dialog is open.
                MsgBox("Send/Receive is set up to run every 5 minutes.", MsgBoxStyle.OkOnly, "Outlook")
                ' The refused send has not been retried while the box was open.
                Assert.Empty(run.SentSubjects())

                ' Pumps for the whole time with no early stop, so a second send would show up as a
                ' duplicate below.
                PumpUntil(Function() False, 9)
                ' Exactly one message: the retry sent it once.
                Assert.Equal({"Due"}, run.SentSubjects())
                Assert.NotEqual("", Saved()(0).LastSentDate)
                ' A refused send is not recorded as a cancelled one.
                Assert.False(Saved()(0).CancelledLastSend)
            End Using
        End Using
    End Sub

End Class
