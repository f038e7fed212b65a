' Stand-in for ElnetoInterfaceEngine, the suite engine that loads modules inside Outlook: the
' interfaces between engine and module, and an engine that loads one module, passes it the
' explorer, inspectors and the item events of the folders it subscribes, keeps its toolbar buttons
' and hotkeys, and prints what the module sends to the engine queue.
Option Strict Off

Imports System.Reflection
Imports HookLibrary
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    ''' <summary>
    ''' Defines the calls between an engine and a module (IModuleAPI is what the engine calls,
    ''' IEngineAPI is what the module calls) and an Engine that drives a single module over one
    ''' Outlook.Application. LoadModule must run first: it loads the assembly, creates the module
    ''' from its ProgId, hands itself to YSStartup and forwards each new inspector, and every other
    ''' method calls into the module it stored. A folder subscription hooks that folder's ItemAdd,
    ''' records the folder path and keeps a matching remove action, so Shutdown can detach them all;
    ''' the number of subscriptions is capped by the constructor's limit, 32 by default. Buttons and
    ''' hotkeys are just kept in the public collections, PressKey forwards only registered
    ''' keystrokes, and a message for another module is printed with an empty reply.
    ''' </summary>
    Public Enum EventSelectorType
        OlEventSelectorFolderItemAdd = 1
        OlEventSelectorFolderItemSend = 2
    End Enum

    Public Enum YSMAPI_FUNCTION_ERROR
        YSMAPI_NOTENOUGHSUBSCRIPTIONLEFT = -1
    End Enum

    Public Enum GarsatraButtonTypes
        btShow = 1
    End Enum

    ''' <summary>What the engine calls on a module.</summary>
    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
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
        Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer
        Function YSItemEvent(ByRef eventSelector As EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ''' <summary>What a module calls on the engine.</summary>
    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Function YSSubscribeToItemEvent(ByVal caller As IModuleAPI, ByVal selector As EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer
        Function YSSubscribeToMultipleItemEvents(ByVal caller As IModuleAPI, ByVal selector As EventSelectorType, ByVal appName As String, ByVal section As String) As Integer
        Function YSAddButtonExplorer(ByVal caller As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal parameter As String) As Integer
        Function YSRemoveButtonExplorer(ByVal caller As IModuleAPI, ByVal caption As String) As Integer
        Function YSAddHotkey(ByVal caller As IModuleAPI, ByVal hotkey As KeyStroke) As Integer
        Function YSRemoveHotkey(ByVal caller As IModuleAPI, ByVal hotkey As KeyStroke) As Integer
        Function YSSendMessageToModule(ByVal target As String, ByVal message As String) As String
        Function YSGetFolder(ByVal folderEntryId As String, ByVal folderStoreId As String) As Outlook.MAPIFolder
    End Interface

    Public Class Engine
        Implements IEngineAPI

        Private ReadOnly m_subscriptionLimit As Integer
        Private ReadOnly m_unsubscribe As New List(Of Action)
        Private m_module As IModuleAPI

        ''' <summary>An engine for this Outlook, which takes item events for that many folders at most.</summary>
        Public Sub New(ByVal app As Outlook.Application, Optional ByVal subscriptionLimit As Integer = 32)
            olApp = app
            m_subscriptionLimit = subscriptionLimit
        End Sub

        Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
        ''' <summary>The folder paths whose new items go to the module.</summary>
        Public ReadOnly Property Subscriptions As New List(Of String)
        ''' <summary>The module's toolbar buttons, caption by id.</summary>
        Public ReadOnly Property Buttons As New Dictionary(Of Integer, String)
        Public ReadOnly Property Hotkeys As New List(Of KeyStroke)

        ''' <summary>Loads the module's file, makes the module from its ProgId and starts it.</summary>
        Public Function LoadModule(ByVal assemblyPath As String, ByVal progId As String) As IModuleAPI
            Assembly.LoadFrom(assemblyPath)
            m_module = CType(CreateObject(progId), IModuleAPI)
            Dim engine As Object = Me
            m_module.YSStartup(engine)
            AddHandler olApp.NewInspector, AddressOf PassInspector
            Console.WriteLine("Engine: started " & m_module.FriendlyName & " " & m_module.Version)
            Return m_module
        End Function

        Public Sub OpenExplorer()
            m_module.YSExplorerOpen(olApp.ActiveExplorer())
        End Sub

        Private Sub PassInspector(ByVal inspector As Outlook.Inspector)
            m_module.YSInspectorOpen(inspector)
        End Sub

        ''' <summary>A click on a toolbar button.</summary>
        Public Sub ClickButton(ByVal buttonId As Integer)
            Dim cancelDefault As Boolean = False
            m_module.YSButtonAction(buttonId, cancelDefault)
        End Sub

        ''' <summary>A keystroke; False when no module has it as its hotkey.</summary>
        Public Function PressKey(ByVal keystroke As KeyStroke) As Boolean
            If Not Hotkeys.Contains(keystroke) Then Return False
            m_module.YSHotkeyAction(keystroke)
            Return True
        End Function

        Public Function SendMessage(ByVal message As String) As String
            Return m_module.YSSendMessage(message)
        End Function

        ''' <summary>Stops the module; from then on it gets no events.</summary>
        Public Sub Shutdown()
            m_module.YSShutdown()
            RemoveHandler olApp.NewInspector, AddressOf PassInspector
            m_unsubscribe.ForEach(Sub(unsubscribe) unsubscribe())
            m_unsubscribe.Clear()
            Subscriptions.Clear()
            Console.WriteLine("Engine: shut down " & m_module.FriendlyName)
        End Sub

        Public Function YSSubscribeToItemEvent(ByVal caller As IModuleAPI, ByVal selector As EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer Implements IEngineAPI.YSSubscribeToItemEvent
            If Subscriptions.Count >= m_subscriptionLimit Then Return YSMAPI_FUNCTION_ERROR.YSMAPI_NOTENOUGHSUBSCRIPTIONLEFT
            Dim folder As Outlook.MAPIFolder = YSGetFolder(folderEntryId, folderStoreId)
            If folder Is Nothing Then
                Console.WriteLine("Engine: no folder " & folderEntryId & " to subscribe")
                Return 0
            End If
            If Subscriptions.Contains(folder.FolderPath) Then Return 1
            Dim handler As Outlook.Items.ItemAddEventHandler =
                Sub(item As Object)
                    Dim eventSelector As EventSelectorType = selector
                    Dim cancel As Boolean = False
                    Dim entryId As String = folderEntryId
                    Dim storeId As String = folderStoreId
                    caller.YSItemEvent(eventSelector, item, cancel, entryId, storeId)
                End Sub
            AddHandler folder.Items.ItemAdd, handler
            m_unsubscribe.Add(Sub() RemoveHandler folder.Items.ItemAdd, handler)
            Subscriptions.Add(folder.FolderPath)
            Console.WriteLine("Engine: new items of " & folder.FolderPath & " go to the module")
            Return 1
        End Function

        ''' <summary>Subscribes the folders stored as FolderCount, FolderEntryId(i) and FolderStoreId(i).</summary>
        Public Function YSSubscribeToMultipleItemEvents(ByVal caller As IModuleAPI, ByVal selector As EventSelectorType, ByVal appName As String, ByVal section As String) As Integer Implements IEngineAPI.YSSubscribeToMultipleItemEvents
            Dim count As Integer = CInt(GetSetting(appName, section, "FolderCount", "0"))
            If Subscriptions.Count + count > m_subscriptionLimit Then Return YSMAPI_FUNCTION_ERROR.YSMAPI_NOTENOUGHSUBSCRIPTIONLEFT
            Dim subscribed As Integer = 0
            For i As Integer = 0 To count - 1
                subscribed += YSSubscribeToItemEvent(caller, selector, GetSetting(appName, section, "FolderEntryId" & i, ""), GetSetting(appName, section, "FolderStoreId" & i, ""))
            Next
            Return subscribed
        End Function

        Public Function YSAddButtonExplorer(ByVal caller As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal parameter As String) As Integer Implements IEngineAPI.YSAddButtonExplorer
            Buttons(buttonId) = caption
            Console.WriteLine("Engine: toolbar button " & buttonId & " """ & caption & """")
            Return buttonId
        End Function

        Public Function YSRemoveButtonExplorer(ByVal caller As IModuleAPI, ByVal caption As String) As Integer Implements IEngineAPI.YSRemoveButtonExplorer
            For Each id As Integer In Buttons.Keys.ToList()
                If Buttons(id) = caption Then Buttons.Remove(id)
            Next
            Console.WriteLine("Engine: toolbar button """ & caption & """ removed")
            Return 0
        End Function

        Public Function YSAddHotkey(ByVal caller As IModuleAPI, ByVal hotkey As KeyStroke) As Integer Implements IEngineAPI.YSAddHotkey
            Hotkeys.Add(hotkey)
            Console.WriteLine("Engine: hotkey " & hotkey.ToString())
            Return 0
        End Function

        Public Function YSRemoveHotkey(ByVal caller As IModuleAPI, ByVal hotkey As KeyStroke) As Integer Implements IEngineAPI.YSRemoveHotkey
            Hotkeys.RemoveAll(Function(one) one.Equals(hotkey))
            Console.WriteLine("Engine: hotkey " & hotkey.ToString() & " removed")
            Return 0
        End Function

        Public Function YSSendMessageToModule(ByVal target As String, ByVal message As String) As String Implements IEngineAPI.YSSendMessageToModule
            Console.WriteLine(target & ": " & message)
            Return ""
        End Function

        ''' <summary>The folder with these ids, Nothing when there is none.</summary>
        Public Function YSGetFolder(ByVal folderEntryId As String, ByVal folderStoreId As String) As Outlook.MAPIFolder Implements IEngineAPI.YSGetFolder
            Try
                Return olApp.GetNamespace("MAPI").GetFolderFromID(folderEntryId, folderStoreId)
            Catch ex As Runtime.InteropServices.COMException
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
