' Asks whether a late recurring email should be sent, offering Yes, Yes to All, No and No to All.
' On load it applies the theme, centers itself, loads the RecurringEmail language strings, brings
' itself to the front and restores the saved do-not-prompt checkbox from per-user application
' settings. Each button saves the checkbox state and an Always or Never send option, records the
' answer and the apply-to-all flag, then closes the form. The caller can read Response and
' ApplyToAll after it closes.
Option Strict Off
Option Explicit On

Imports ElnetoShared

Friend Class frmYesNoPrompt
    Inherits System.Windows.Forms.Form

    Private m_filePath As String

    ''' <summary>
    ''' Set to ResponseYes or ResponseNo by a button; if the form closes any other way it keeps
    ''' Integer's default of 0.
    ''' </summary>
    Private m_response As Integer

    Private m_applyToAll As Boolean

    Private m_langStrings As Dictionary(Of String, String)

    Private m_LateEmailSendOptions As RecurringEmailShared.GlobalShared.LateEmailSendOptions

    ''' <summary>
    ''' Holds the saved DoNotPrompt value read in Load and is used only to seed the checkbox.
    ''' </summary>
    Private m_DoNotPrompt As Boolean


    ''' <summary>
    ''' Win32 call used in Load to pull this window in front of other applications.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Integer

    Public Property LangStrings() As Dictionary(Of String, String)
        Get
            Return m_langStrings
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_langStrings = value
        End Set
    End Property

    Public ReadOnly Property ResponseNo() As Integer
        Get
            Return RecurringEmailShared.GlobalShared.m_responseNo
        End Get
    End Property

    Public ReadOnly Property ResponseYes() As Integer
        Get
            Return RecurringEmailShared.GlobalShared.m_responseYes
        End Get
    End Property

    Public ReadOnly Property Response() As Integer
        Get
            Return m_response
        End Get
    End Property

    Public ReadOnly Property ApplyToAll() As Boolean
        Get
            Return m_applyToAll
        End Get
    End Property

    Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
        ' Settings are saved before the response is recorded, so every button persists the
        ' checkbox. Yes and No differ only in the send option and the response value.
        SaveApplyChangeToAllFutureEmail(RecurringEmailShared.GlobalShared.LateEmailSendOptions.Never)
        m_response = ResponseNo
        m_applyToAll = False
        Me.Close()
    End Sub

    Private Sub cmdYes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYes.Click
        SaveApplyChangeToAllFutureEmail(RecurringEmailShared.GlobalShared.LateEmailSendOptions.Always)
        m_response = ResponseYes
        m_applyToAll = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Differs from No only in setting ApplyToAll to True.
    ''' </summary>
    Private Sub cmdNoToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNoToAll.Click
        SaveApplyChangeToAllFutureEmail(RecurringEmailShared.GlobalShared.LateEmailSendOptions.Never)
        m_response = ResponseNo
        m_applyToAll = True
        Me.Close()
    End Sub

    Private Sub cmdYesToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYesToAll.Click
        SaveApplyChangeToAllFutureEmail(RecurringEmailShared.GlobalShared.LateEmailSendOptions.Always)
        m_response = ResponseYes
        m_applyToAll = True
        Me.Close()
    End Sub

    Private Sub frmYesNoPrompt_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim strValue As String

        CYSUtil.YSUtil_SetTheme(Me)

        'Center the form onto the screen
        CYSUtil.YSUtil_CenterForm(Me)

        'Load the descriptions of this confirmation form.
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "RecurringEmail")

        SetForegroundWindow(Me.Handle.ToInt32)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' A missing key yields "False". Any stored text must convert with CBool, and
        ' SaveApplyChangeToAllFutureEmail writes the Boolean in a form CBool reads back.
        m_DoNotPrompt = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "RecurringEmail", "DoNotPrompt", "False"))
        chkApplyChangeToAllFutureEmail.Checked = m_DoNotPrompt

        ' Only the exact text "Never" selects Never. A missing key or any other text, such as
        ' "never" under the default binary comparison, falls back to Always.
        strValue = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "RecurringEmail", "LateEmailSendOptions", "Always")
        If strValue = "Never" Then
            m_LateEmailSendOptions = RecurringEmailShared.GlobalShared.LateEmailSendOptions.Never
        Else
            m_LateEmailSendOptions = RecurringEmailShared.GlobalShared.LateEmailSendOptions.Always
        End If
    End Sub

    Private Sub SetControlsWithLocalStrings()
        Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 75)
        Me.lblWindowMessage.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 173)
        Me.cmdYes.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 174)
        Me.cmdYesToAll.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 175)
        Me.cmdNo.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 176)
        Me.cmdNoToAll.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 177)

        Me.chkApplyChangeToAllFutureEmail.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 181)
    End Sub

    ''' <summary>
    ''' Both values go to the RecurringEmail section under the application title. The enum's
    ''' ToString gives "Never" or "Always", which are the texts Load compares against.
    ''' </summary>
    Private Sub SaveApplyChangeToAllFutureEmail(ByVal lateEmailOptions As RecurringEmailShared.GlobalShared.LateEmailSendOptions)
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "RecurringEmail", "DoNotPrompt", chkApplyChangeToAllFutureEmail.Checked)
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "RecurringEmail", "LateEmailSendOptions", lateEmailOptions.ToString())
    End Sub
End Class
