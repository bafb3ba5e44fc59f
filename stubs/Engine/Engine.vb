' Stand-in for the host engine's contract (ElnetoInterfaceEngine, HookLibrary): the engine that
' loads this module into the mail client is a host program that is not part of this project.
' Only the types and members the project's code uses are declared here.
Imports Microsoft.Office.Interop

Namespace ElnetoInterfaceEngine

    Namespace EventSelectors
        Public Enum EventSelectorType
            MyTypeEmailArrived = 1
        End Enum
    End Namespace

    ' What the engine offers a module.
    Public Interface IEngineAPI
        ReadOnly Property olApp() As Outlook.Application
        Sub YSAddButtonExplorer(theModule As IModuleAPI, buttonId As Integer, faceId As Integer, tooltip As String, isToolbarButton As Boolean, explorer As Outlook.Explorer, tag As String, caption As String)
        Sub YSAddButtonInspector(theModule As IModuleAPI, buttonId As Integer, faceId As Integer, tooltip As String, isToolbarButton As Boolean, inspector As Outlook.Inspector, tag As String, caption As String)
        Function YSSendMessageToModule(moduleName As String, message As String) As String
        Function YSSubscribeToItemEvent(theModule As IModuleAPI, selector As EventSelectors.EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer
    End Interface

    ' What a module offers the engine.
    Public Interface IModuleAPI
        ReadOnly Property Key() As String
        ReadOnly Property RegistryName() As String
        ReadOnly Property FriendlyName() As String
        ReadOnly Property User() As String
        ReadOnly Property Version() As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ' What a module's settings page offers the engine (SetHost is reached late-bound).
    Public Interface IModulePropAPI
        ReadOnly Property Dirty() As Boolean
        WriteOnly Property Enabled() As Boolean
        Sub Apply()
        Sub LoadValues()
        Function SendPropMessage(ByRef theMessage As String, ByRef theData As String) As String
    End Interface

End Namespace

Namespace HookLibrary

    ' A key combination: a key and its modifiers.
    Public Class KeyStroke
        Public Property KeyCode As Keys = Keys.None
        Public Property Modifiers As Keys = Keys.None

        Public Function IsMatch(other As KeyStroke) As Boolean
            Return other IsNot Nothing AndAlso other.KeyCode = KeyCode AndAlso other.Modifiers = Modifiers
        End Function
    End Class

End Namespace
