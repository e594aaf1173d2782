Imports System.Collections.ObjectModel
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class ScheduledEmailTests

    ''' <summary>
    ''' GetNextOccurrenceDate returns the next due date as CStr text, or "Series Ended"; each case
    ''' below builds its series text with SeriesDate.
    ''' </summary>
    <Fact>
    Public Sub NextOccurrenceComesFromTheFirstDateTheLastSendAndTheSeries()
        Using state As New UserState
            ' Never sent and three days ahead, the first date itself is the answer.
            Dim ahead As Date = Today.AddDays(3).AddHours(9)
            Assert.Equal(CStr(ahead), NewEmail("Ahead", "", ahead, "Daily|" & SeriesDate(ahead) & "|1|").GetNextOccurrenceDate(5))
            ' A never-sent email set for the current minute is still due in that minute.
            PumpUntil(Function() Now.Second < 55, 6)
            ' Cuts the seconds off, so 10:42:17 becomes 10:42:00.
            Dim thisMinute As Date = Now.AddSeconds(-Now.Second)
            Assert.Equal(CStr(thisMinute), NewEmail("This minute", "", thisMinute, "Daily|" & SeriesDate(thisMinute) & "|1|").GetNextOccurrenceDate(5))

            Dim start As Date = Today.AddDays(-10).AddHours(9)
            ' Every two days from ten days ago at 9:00, last sent on day 4: the answer is day 6,
            ' still four days in the past, so it follows the last send rather than jumping to
            ' today.
            Dim daily As CScheduledEmail = NewEmail("Daily", "", start, "Daily|" & SeriesDate(start) & "|2|", CStr(start.AddDays(4)))
            Assert.Equal(CStr(start.AddDays(6)), daily.GetNextOccurrenceDate(5))

            ' Random lists its dates outright: start, start+1 and start+7; a last send 20 seconds
            ' after start+1 counts as that date, so start+7 comes next.
            Dim random As CScheduledEmail = NewEmail("Random", "", start, "Random|" & SeriesDate(start) & "|" & SeriesDate(start.AddDays(1)) & "|" & SeriesDate(start.AddDays(7)), CStr(start.AddDays(1).AddSeconds(20)))
            Assert.Equal(CStr(start.AddDays(7)), random.GetNextOccurrenceDate(5))

            ' The series ends at start+2 and that date was already sent, leaving nothing.
            Dim ended As CScheduledEmail = NewEmail("Ended", "", start, "Daily|" & SeriesDate(start) & "|1|" & SeriesDate(start.AddDays(2)), CStr(start.AddDays(2)))
            Assert.Equal("Series Ended", ended.GetNextOccurrenceDate(5))
        End Using
    End Sub

    <Fact>
    Public Sub SendingAttachesTheListedFilesAndTheFolderFromTheChosenAccount()
        Using state As New UserState
            Dim olApp As New Outlook.Application(Path.Combine(state.Folder, "outbox"), "me@example.com", "sales@example.com")
            Dim email As CScheduledEmail = NewEmail("Report", state.WriteFile("report.oft", "To: bob@example.com" & vbLf & "Subject: Report" & vbLf & "Format: HTML" & vbLf & vbLf & "<p>Hello</p>"), Now)
            ' missing.txt sits between two real files and is left out, while a.txt and b.txt keep
            ' their list order.
            email.SendTheseFiles = New Collection(Of String) From {state.WriteFile("a.txt", "a"), Path.Combine(state.Folder, "missing.txt"), state.WriteFile("b.txt", "b")}
            state.WriteFile(Path.Combine("folder", "c.txt"), "c")
            email.SendThisFolder = Path.Combine(state.Folder, "folder")
            email.SendUsingAccount = "sales@example.com"

            Assert.True(email.SendEmail(olApp))

            ' The From line comes from SendUsingAccount, the template's Format header does not
            ' appear, and the folder's file follows the listed ones; line endings become LF before
            ' comparing.
            Assert.Equal("From: sales@example.com" & vbLf & "To: bob@example.com" & vbLf & "Subject: Report" & vbLf &
                         "Attachment: " & Path.Combine(state.Folder, "a.txt") & vbLf & "Attachment: " & Path.Combine(state.Folder, "b.txt") & vbLf &
                         "Attachment: " & Path.Combine(state.Folder, "folder", "c.txt") & vbLf & vbLf & "<p>Hello</p>",
                         File.ReadAllText(Path.Combine(state.Folder, "outbox", "Message1.txt")).Replace(vbCrLf, vbLf))
            Assert.False(email.CancelledLastSend)
            Assert.NotEqual("", email.LastSentDate)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyIfFileExistsWithNoFileCancelsAndDeleteAfterSendTakesOnlySentFilesAway()
        Using state As New UserState
            Dim olApp As New Outlook.Application(Path.Combine(state.Folder, "outbox"), "me@example.com")
            Dim email As CScheduledEmail = NewEmail("Report", state.WriteTemplate("Report"), Now)
            email.SendTheseFiles = New Collection(Of String) From {Path.Combine(state.Folder, "missing.txt")}
            email.OnlySendIfFileExists = True

            ' With OnlySendIfFileExists and no file present, SendEmail still returns True but
            ' records a cancelled send with no LastSentDate and writes no message.
            Assert.True(email.SendEmail(olApp))
            Assert.True(email.CancelledLastSend)
            Assert.Equal("", email.LastSentDate)
            Assert.False(Directory.Exists(Path.Combine(state.Folder, "outbox")) AndAlso Directory.GetFiles(Path.Combine(state.Folder, "outbox")).Any())

            Dim attached As String = state.WriteFile("a.txt", "a")
            ' missing.txt stays in the list; one existing file is enough for the send to go ahead.
            email.SendTheseFiles.Add(attached)
            email.DeleteFilesAfterSend = True
            Assert.True(email.SendEmail(olApp))
            Assert.False(email.CancelledLastSend)
            Assert.True(File.Exists(Path.Combine(state.Folder, "outbox", "Message1.txt")))
            Assert.False(File.Exists(attached))
            ' The deleted file lands in the trash under XDG_DATA_HOME, which UserState points at
            ' the test folder's share directory.
            Assert.True(File.Exists(Path.Combine(state.Folder, "share", "Trash", "files", "a.txt")))

            ' A send that Outlook refuses is no send, and its files stay.
            Directory.Delete(Path.Combine(state.Folder, "outbox"), True)
            Dim kept As String = state.WriteFile("b.txt", "b")
            email.SendTheseFiles.Add(kept)
            Using answerer As New DialogAnswerer(DialogResult.OK)
                Assert.False(email.SendEmail(olApp))
            End Using
            Assert.True(File.Exists(kept))
        End Using
    End Sub

    <Fact>
    Public Sub AfterARetryHasSentOneEmailTheRetryTakesTheNextWithoutAWarning()
        ' Reuses one CRetryEmail for two emails; the Answered list staying empty shows that
        ' neither send raised a warning.
        Using state As New UserState, answerer As New DialogAnswerer(DialogResult.OK)
            SaveSetting(YSUtil_GetAppTitle(), m_section, "RetryWaitTime", "1000")
            Dim outbox As String = Path.Combine(state.Folder, "outbox")
            Dim retry As New CRetryEmail With {.olApp = New Outlook.Application(outbox, "me@example.com")}
            For Each name As String In {"First", "Second"}
                retry.ScheduledEmail = NewEmail(name, state.WriteTemplate(name), Now)
                Assert.True(retry.SetTimer())
                ' Pumps messages so the retry timer can fire, until a message with this email's
                ' subject lands in the outbox or ten seconds pass.
                PumpUntil(Function() Directory.Exists(outbox) AndAlso Directory.GetFiles(outbox).Any(Function(message) File.ReadAllText(message).Contains("Subject: " & name)), 10)
            Next

            Assert.Empty(answerer.Answered)
            Assert.Equal(2, Directory.GetFiles(outbox).Length)
        End Using
    End Sub

    ''' <summary>
    ''' The DisplayBeforeSending prompt titled "Send?" is the only dialog; SendEmail returns True
    ''' either way, but only a Yes writes the message and deletes the attached file.
    ''' </summary>
    <Theory>
    <InlineData(DialogResult.Yes, True)>
    <InlineData(DialogResult.No, False)>
    Public Sub DisplayBeforeSendingSendsAndDeletesTheFilesOnlyWhenTheUserSaysYes(ByVal answer As DialogResult, ByVal sent As Boolean)
        Using state As New UserState, answerer As New DialogAnswerer(answer)
            Dim olApp As New Outlook.Application(Path.Combine(state.Folder, "outbox"), "me@example.com")
            Dim email As CScheduledEmail = NewEmail("Report", state.WriteTemplate("Report"), Now)
            email.DisplayBeforeSending = True
            Dim attached As String = state.WriteFile("a.txt", "a")
            email.SendTheseFiles = New Collection(Of String) From {attached}
            email.DeleteFilesAfterSend = True

            Assert.True(email.SendEmail(olApp))

            Assert.Equal({"Send?"}, answerer.Answered.Select(Function(dialog) dialog.Text))
            Assert.Equal(sent, File.Exists(Path.Combine(state.Folder, "outbox", "Message1.txt")))
            Assert.Equal(sent, Not File.Exists(attached))
        End Using
    End Sub

End Class
