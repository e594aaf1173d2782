Imports System.Collections.ObjectModel

Public Class ScheduleStoreTests

    ''' <summary>
    ''' Saves one email with every field set plus a plain second one, reloads into a new list and
    ''' compares field by field, then removes the second by ID.
    ''' </summary>
    <Fact>
    Public Sub AnEmailWithEveryFieldSurvivesSaveAndLoadAndRemoveTakesItOut()
        Using state As New UserState
            Dim schedule As New CScheduledEmails
            ' The fresh test folder has no schedule file yet, so Load succeeds with an empty list.
            Assert.True(schedule.Load())
            ' The name here, and a file path below, hold <, > and &, which the saved XML must
            ' escape and then restore on Load.
            Dim email As CScheduledEmail = NewEmail("Sales <Q1> & <Q2>", "/templates/sales.oft", #3/1/2027 9:30:00 AM#, "Monthly|2027-03-01 09:30|1|", CStr(#2/1/2027 9:30:00 AM#))
            email.CancelledLastSend = True
            email.SendTheseFiles = New Collection(Of String) From {"/data/a&b.xls", "/data/c.pdf"}
            email.SendThisFolder = "/data/out"
            email.DisplayBeforeSending = True
            email.OnlySendIfFileExists = False
            email.DeleteFilesAfterSend = True
            email.SendUsingAccount = "sales@example.com"
            schedule.Add(email)
            schedule.Add(NewEmail("Second", "/templates/second.oft", #3/2/2027 8:00:00 AM#))
            Assert.True(schedule.Save())

            Dim loaded As New CScheduledEmails
            Assert.True(loaded.Load())
            Assert.Equal(2, loaded.Count)
            Dim copy As CScheduledEmail = loaded.Item(0)
            Assert.Equal(New Object() {email.Name, email.TemplateFilePath, email.FirstSendDate, email.LastSentDate, True, email.SeriesInfo, "/data/out", True, False, True, "sales@example.com"},
                         New Object() {copy.Name, copy.TemplateFilePath, copy.FirstSendDate, copy.LastSentDate, copy.CancelledLastSend, copy.SeriesInfo, copy.SendThisFolder, copy.DisplayBeforeSending, copy.OnlySendIfFileExists, copy.DeleteFilesAfterSend, copy.SendUsingAccount})
            Assert.Equal(New String() {"/data/a&b.xls", "/data/c.pdf"}, copy.SendTheseFiles)

            ' Saving keeps the IDs that Load gave, so the second entry's ID still finds it.
            Dim secondId As Integer = loaded.Item(1).ID
            loaded.Save()
            ' Remove looks the entry up by ID, not position, and returns True when it finds it;
            ' the following Save writes the removal, so a fresh Load no longer sees it.
            Assert.True(loaded.Remove(secondId))
            loaded.Save()
            Dim afterRemove As New CScheduledEmails
            afterRemove.Load()
            ' Emails copies the list through Count and Item, which should leave only the first
            ' email's name.
            Assert.Equal({email.Name}, Emails(afterRemove).Select(Function(e) e.Name))
        End Using
    End Sub

    ''' <summary>
    ''' The template path points into a folder that does not exist, while WriteTemplate puts t.oft
    ''' next to ScheduledEmails.xml; Load swaps in that path.
    ''' </summary>
    <Fact>
    Public Sub AMissingTemplateIsFoundBesideTheScheduleFile()
        Using state As New UserState
            Dim beside As String = state.WriteTemplate("t")
            Dim schedule As New CScheduledEmails
            schedule.Load()
            schedule.Add(NewEmail("Report", "/nowhere/t.oft", #3/1/2027 9:30:00 AM#))
            schedule.Save()

            Dim loaded As New CScheduledEmails
            loaded.Load()
            Assert.Equal(beside, loaded.Item(0).TemplateFilePath)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingFileLoadsAsAnEmptyList()
        Using state As New UserState
            Dim schedule As New CScheduledEmails
            Assert.True(schedule.Load())
            Assert.Equal(0, schedule.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AFlagThatIsNotTrueOrFalseFailsTheLoad()
        Using state As New UserState, answerer As New DialogAnswerer(DialogResult.OK)
            Dim schedule As New CScheduledEmails
            schedule.Load()
            schedule.Add(NewEmail("Report", "/templates/report.oft", #3/1/2027 9:30:00 AM#))
            schedule.Save()
            ' The saved default False is rewritten as Yes, a value that is neither True nor False.
            File.WriteAllText(state.ScheduleFile, File.ReadAllText(state.ScheduleFile).Replace("<DisplayBeforeSending>False<", "<DisplayBeforeSending>Yes<"))

            Assert.False(New CScheduledEmails().Load())
            ' Load reports False, and two modal dialogs opened and were answered with OK along the
            ' way.
            Assert.Equal(2, answerer.Answered.Count)
        End Using
    End Sub

End Class
