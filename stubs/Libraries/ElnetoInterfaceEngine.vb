' Stand-in for the engine's interface library ElnetoInterfaceEngine, which can't be had here: the
' interfaces between the engine and its modules, as RecurringEmail implements and calls them. The
' class that implements IEngineAPI is the host's (stubs/EngineHost).
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    ''' <summary>
    ''' What the engine calls on each module it loads.
    ''' </summary>
    Public Interface IModuleAPI
        ReadOnly Property Key() As String
        ReadOnly Property RegistryName() As String
        ReadOnly Property FriendlyName() As String
        ReadOnly Property User() As String
        ReadOnly Property Version() As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ''' <summary>
    ''' What a module calls on the engine that loaded it.
    ''' </summary>
    Public Interface IEngineAPI
        ReadOnly Property olApp() As Outlook.Application
        Function YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal toolTip As String) As Integer
        Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal msg As String)
    End Interface

    Namespace HookLibrary
        ''' <summary>
        ''' A hotkey; only IModuleAPI's signature uses it.
        ''' </summary>
        Public Class KeyStroke
        End Class
    End Namespace

    Namespace EventSelectors
        ''' <summary>
        ''' The kind of item event; only IModuleAPI's signature uses it.
        ''' </summary>
        Public Enum EventSelectorType
            None = 0
        End Enum
    End Namespace

End Namespace
