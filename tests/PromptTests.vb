''' <summary>
''' Checks frmYesNoPrompt once per button: a DialogAnswerer sets the checkbox and clicks the named
''' button when the dialog shows modally, then the test compares Response, ApplyToAll and the two
''' late-email settings the form saved.
''' </summary>
Public Class PromptTests

    <Theory>
    <InlineData("cmdYes", 1, False, False, "Always")>
    <InlineData("cmdYesToAll", 1, True, True, "Always")>
    <InlineData("cmdNo", 2, False, True, "Never")>
    <InlineData("cmdNoToAll", 2, True, False, "Never")>
    Public Sub EachButtonGivesItsAnswerAndSavesTheLateEmailSettings(ByVal button As String, ByVal response As Integer, ByVal applyToAll As Boolean, ByVal doNotPrompt As Boolean, ByVal sendOption As String)
        Using state As New UserState, answerer As New DialogAnswerer(
                Sub(dialog)
                    ' The checkbox is set before the click so the saved DoNotPrompt follows it;
                    ' settings come back as text, so the expected value is CStr of the flag.
                    CType(dialog, frmYesNoPrompt).chkApplyChangeToAllFutureEmail.Checked = doNotPrompt
                    CType(dialog.Controls(button), Button).PerformClick()
                End Sub)
            Dim prompt As New frmYesNoPrompt
            prompt.ShowDialog()

            Assert.Equal(New Object() {response, applyToAll, CStr(doNotPrompt), sendOption},
                         New Object() {prompt.Response, prompt.ApplyToAll, GetSetting(YSUtil_GetAppTitle(), m_section, "DoNotPrompt"), GetSetting(YSUtil_GetAppTitle(), m_section, "LateEmailSendOptions")})
        End Using
    End Sub

End Class
