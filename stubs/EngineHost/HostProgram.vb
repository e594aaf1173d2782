' The stand-in engine host's program: EngineHost.exe OUTBOX [ACCOUNT ...] loads RecurringEmail into
' a stand-in Outlook whose sent messages go into OUTBOX, from the first ACCOUNT by default.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Module HostProgram

    Public Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Usage: EngineHost.exe OUTBOX [ACCOUNT ...]")
            Environment.Exit(2)
        End If
        Dim window As New Form With {.Text = "Outlook", .Width = 400, .Height = 200}
        Dim engine As New Engine(New Outlook.Application(args(0), args.Skip(1).ToArray()), window)
        OpenExplorer(StartModule(engine), window)
        Application.Run(window)
    End Sub

    ''' <summary>
    ''' Creates the module by its ProgId, starts it with the engine and prints who it is.
    ''' </summary>
    Public Function StartModule(ByVal engine As Engine) As IModuleAPI
        Dim theModule As IModuleAPI = CreateObject("CRecurringEmail_NET.CRecurringEmail")
        theModule.YSStartup(engine)
        Console.WriteLine("FriendlyName: " & theModule.FriendlyName)
        Console.WriteLine("Version: " & theModule.Version)
        Console.WriteLine("Key: " & theModule.Key)
        Console.WriteLine("RegistryName: " & theModule.RegistryName)
        Console.WriteLine("User: " & theModule.User)
        Return theModule
    End Function

    ''' <summary>
    ''' Opens an explorer on the window for the module; closing the window closes the explorer and
    ''' shuts the module down.
    ''' </summary>
    Public Sub OpenExplorer(ByVal theModule As IModuleAPI, ByVal window As Form)
        Dim explorer As New Outlook.Explorer
        theModule.YSExplorerOpen(explorer)
        AddHandler window.FormClosed, Sub()
                                          theModule.YSExplorerClose(explorer)
                                          theModule.YSShutdown()
                                      End Sub
    End Sub

End Module
