' Stand-in for the ElnetoInterfaceEngine's engine, the Outlook add-in that loads the modules: what
' it offers a module through IEngineAPI, and no more.
Imports ElnetoShared
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Engine
    Implements IEngineAPI

    Private m_olApp As Outlook.Application
    Private m_window As Form

    ''' <summary>
    ''' window stands for Outlook's main window: the buttons that modules add go onto it.
    ''' </summary>
    Public Sub New(ByVal theOlApp As Outlook.Application, ByVal window As Form)
        m_olApp = theOlApp
        m_window = window
    End Sub

    Public ReadOnly Property olApp() As Outlook.Application Implements IEngineAPI.olApp
        Get
            Return m_olApp
        End Get
    End Property

    Public Function YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal toolTip As String) As Integer Implements IEngineAPI.YSAddButtonExplorer
        Dim button As New Button With {.Text = caption, .AutoSize = True, .Dock = DockStyle.Top}
        AddHandler button.Click, Sub()
                                     Dim cancelDefault As Boolean = False
                                     theModule.YSButtonAction(buttonId, cancelDefault)
                                 End Sub
        m_window.Controls.Add(button)
        Return 0
    End Function

    Public Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal msg As String) Implements IEngineAPI.WriteToLog
        Dim log As New CLog
        log.SaveMessage(theModule.RegistryName, functionName, msg, False)
        Console.WriteLine(theModule.RegistryName & "." & functionName & ": " & msg)
    End Sub

End Class
