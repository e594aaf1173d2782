Imports System.Threading

' The settings, the schedule file and the windows are shared by the whole process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives a test a temporary folder, the schedule file in it, default settings and a trash of its
''' own, and puts the user's settings, log file and data folder back as they were when disposed.
''' </summary>
Public Class UserState
    Implements IDisposable

    Private Shared ReadOnly Sections() As String = {m_section, YSUtil_GetAppTitle()}
    Private m_settings As New List(Of String(,))
    Private m_dataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), YSUtil_GetAppTitle())
    Private m_dataFolderExisted As Boolean = Directory.Exists(m_dataFolder)
    Private m_logFile As String = Path.Combine(m_dataFolder, "Log.txt")
    Private m_log() As Byte
    Private m_dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "RecurringEmailTest" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        For Each section As String In Sections
            m_settings.Add(GetAllSettings(YSUtil_GetAppTitle(), section))
            If m_settings.Last() IsNot Nothing Then DeleteSetting(YSUtil_GetAppTitle(), section)
        Next
        If File.Exists(m_logFile) Then m_log = File.ReadAllBytes(m_logFile)
        Directory.CreateDirectory(Folder)
        SaveSetting(YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", ScheduleFile)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "share"))
    End Sub

    Public ReadOnly Property ScheduleFile() As String
        Get
            Return Path.Combine(Folder, "ScheduledEmails.xml")
        End Get
    End Property

    ''' <summary>
    ''' Writes a file into the test's folder and gives its path.
    ''' </summary>
    Public Function WriteFile(ByVal name As String, ByVal text As String) As String
        Dim fullName As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(fullName))
        File.WriteAllText(fullName, text)
        Return fullName
    End Function

    ''' <summary>
    ''' Writes a plain template to bob@example.com with the given subject and gives its path.
    ''' </summary>
    Public Function WriteTemplate(ByVal subject As String) As String
        Return WriteFile(subject & ".oft", "To: bob@example.com" & vbLf & "Subject: " & subject & vbLf & vbLf & "Hello")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For i As Integer = 0 To Sections.Length - 1
            If GetAllSettings(YSUtil_GetAppTitle(), Sections(i)) IsNot Nothing Then DeleteSetting(YSUtil_GetAppTitle(), Sections(i))
            If m_settings(i) Is Nothing Then Continue For
            For j As Integer = 0 To m_settings(i).GetUpperBound(0)
                SaveSetting(YSUtil_GetAppTitle(), Sections(i), m_settings(i)(j, 0), m_settings(i)(j, 1))
            Next
        Next
        If m_log IsNot Nothing Then File.WriteAllBytes(m_logFile, m_log) Else File.Delete(m_logFile)
        If Not m_dataFolderExisted AndAlso Directory.Exists(m_dataFolder) Then Directory.Delete(m_dataFolder, True)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", m_dataHome)
        Directory.Delete(Folder, True)
    End Sub

End Class

''' <summary>
''' Answers each modal dialog that opens, as a person would, with the given answer.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private WithEvents m_timer As New System.Windows.Forms.Timer With {.Interval = 200}
    Private m_answer As Action(Of Form)
    Public ReadOnly Answered As New List(Of Form)

    Public Sub New(ByVal answer As Action(Of Form))
        m_answer = answer
        m_timer.Start()
    End Sub

    ''' <summary>
    ''' Answers a message box with the given button.
    ''' </summary>
    Public Sub New(ByVal result As DialogResult)
        Me.New(Sub(dialog) dialog.DialogResult = result)
    End Sub

    Private Sub m_timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If dialog.Modal AndAlso dialog.Visible AndAlso Not Answered.Contains(dialog) Then
                Answered.Add(dialog)
                m_answer(dialog)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub

End Class

Public Module TestSupport

    ''' <summary>
    ''' Runs the thread's message loop, as Outlook's UI thread would, until done or the time is up.
    ''' </summary>
    Public Sub PumpUntil(ByVal done As Func(Of Boolean), ByVal seconds As Integer)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Public Function NewEmail(ByVal name As String, ByVal templatePath As String, ByVal firstSendDate As Date, Optional ByVal seriesInfo As String = "", Optional ByVal lastSentDate As String = "") As CScheduledEmail
        Dim email As New CScheduledEmail
        email.Name = name
        email.TemplateFilePath = templatePath
        email.FirstSendDate = CStr(firstSendDate)
        email.LastSentDate = lastSentDate
        email.SeriesInfo = seriesInfo
        email.SendThisFolder = ""
        email.SendUsingAccount = ""
        Return email
    End Function

    ''' <summary>
    ''' A series date as the series text writes it.
    ''' </summary>
    Public Function SeriesDate(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm")
    End Function

    Public Function Emails(ByVal schedule As CScheduledEmails) As List(Of CScheduledEmail)
        Dim result As New List(Of CScheduledEmail)
        For i As Integer = 0 To schedule.Count - 1
            result.Add(schedule.Item(i))
        Next
        Return result
    End Function

End Module
