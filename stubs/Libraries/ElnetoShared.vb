' Stand-in for the engine's shared library ElnetoShared, which can't be had here: only the members
' that RecurringEmail calls, written from its callers.
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace ElnetoShared

    Public Module CYSUtil

        ''' <summary>
        ''' The engine's one fixed title. It is the app name of every setting.
        ''' </summary>
        Public Function YSUtil_GetAppTitle() As String
            Return "ElnetoInterfaceEngine"
        End Function

        ''' <summary>
        ''' The data folder of the engine's title, created if missing, ending in a path separator:
        ''' the user's own, or the one shared by all users.
        ''' </summary>
        Public Function YSUtil_GetAppDataFolder(ByVal allUsers As Boolean) As String
            Dim root As Environment.SpecialFolder = If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)
            Dim folder As String = Path.Combine(Environment.GetFolderPath(root), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        Public Function YSUtil_MsgBox(ByVal prompt As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As MsgBoxResult
            Dim log As New CLog
            log.SaveMessage(YSUtil_GetAppTitle(), title, prompt, False)
            Return MsgBox(prompt, buttons, title)
        End Function

        ''' <summary>
        ''' No volume licence can be had here, so no licensed user is ever found.
        ''' </summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        Public Sub YSUtil_DestroyComObject(ByVal comObject As Object)
            If comObject IsNot Nothing AndAlso Marshal.IsComObject(comObject) Then Marshal.ReleaseComObject(comObject)
        End Sub

        ''' <summary>
        ''' Moves the file into the desktop's trash (the freedesktop.org trash of the user), with the
        ''' info file that lets it be restored.
        ''' </summary>
        Public Sub YSUtil_DeleteToRecycleBin(ByVal fileName As String)
            Dim dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
            If String.IsNullOrEmpty(dataHome) Then dataHome = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".local", "share")
            Dim trash As String = Path.Combine(dataHome, "Trash")
            Directory.CreateDirectory(Path.Combine(trash, "files"))
            Directory.CreateDirectory(Path.Combine(trash, "info"))
            Dim trashName As String = Path.GetFileName(fileName)
            Dim number As Integer = 1
            Do While File.Exists(Path.Combine(trash, "files", trashName)) OrElse File.Exists(Path.Combine(trash, "info", trashName & ".trashinfo"))
                number += 1
                trashName = Path.GetFileNameWithoutExtension(fileName) & "." & number & Path.GetExtension(fileName)
            Loop
            File.WriteAllText(Path.Combine(trash, "info", trashName & ".trashinfo"), "[Trash Info]" & vbLf & "Path=" & Uri.EscapeUriString(Path.GetFullPath(fileName)) & vbLf & "DeletionDate=" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
            File.Move(fileName, Path.Combine(trash, "files", trashName))
        End Sub

        ''' <summary>
        ''' The engine's themes don't ship: the form keeps the colours its designer gave it.
        ''' </summary>
        Public Sub YSUtil_SetTheme(ByVal theForm As Form)
        End Sub

        Public Sub YSUtil_CenterForm(ByVal theForm As Form)
            Dim area As Rectangle = Screen.FromControl(theForm).WorkingArea
            theForm.Location = New Point(area.Left + (area.Width - theForm.Width) \ 2, area.Top + (area.Height - theForm.Height) \ 2)
        End Sub

        ''' <summary>
        ''' No language files ship, so every section has no strings.
        ''' </summary>
        Public Sub YSUtil_LoadLanguageStrings(ByRef langStrings As Dictionary(Of String, String), ByVal section As String)
            langStrings = New Dictionary(Of String, String)
        End Sub

        Public Function YSUtil_GetHelpForControl(ByVal langStrings As Dictionary(Of String, String), ByVal controlId As Integer) As String
            Dim text As String = Nothing
            If langStrings IsNot Nothing AndAlso langStrings.TryGetValue(CStr(controlId), text) Then Return text
            Return ""
        End Function

    End Module

    ''' <summary>
    ''' Appends one dated line a message to the log file in the engine's data folder.
    ''' </summary>
    Public Class CLog

        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal msg As String, ByVal isError As Boolean)
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & section & vbTab & functionName & vbTab & If(isError, "ERROR: ", "") & msg
            File.AppendAllText(YSUtil_GetAppDataFolder(False) & "Log.txt", line & Environment.NewLine)
        End Sub

    End Class

    ''' <summary>
    ''' The files of one folder, by name.
    ''' </summary>
    Public Class CFileList

        Private m_folderName As String
        Private m_fileNames As New List(Of String)

        Public Property FolderName() As String
            Get
                Return m_folderName
            End Get
            Set(ByVal value As String)
                m_folderName = value.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                m_fileNames.Clear()
                For Each fullName As String In Directory.GetFiles(m_folderName)
                    m_fileNames.Add(Path.GetFileName(fullName))
                Next
                m_fileNames.Sort(StringComparer.Ordinal)
            End Set
        End Property

        Public ReadOnly Property FileCount() As Integer
            Get
                Return m_fileNames.Count
            End Get
        End Property

        Public ReadOnly Property FileName(ByVal index As Integer) As String
            Get
                Return m_fileNames(index)
            End Get
        End Property

    End Class

End Namespace
