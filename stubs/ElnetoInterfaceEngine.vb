' Stand-in for the add-in engine that loads this module into Outlook. The engine itself is not
' rebuilt: CEngine keeps the hotkeys, menus and buttons that a module registers, hands keystrokes
' and clicks back to that module, and prints what it does.

Imports HookLibrary
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

  Namespace EventSelectors
    Public Enum EventSelectorType
      ItemSend
    End Enum
  End Namespace

  ''' <summary>The contract that each module implements and the engine calls.</summary>
  Public Interface IModuleAPI
    ReadOnly Property Key As String
    ReadOnly Property RegistryName As String
    ReadOnly Property FriendlyName As String
    ReadOnly Property User As String
    ReadOnly Property Version As String
    Function YSStartup(ByRef Engine As Object) As Integer
    Function YSShutdown() As Integer
    Function YSSendMessage(ByRef theMessage As String) As String
    Function YSExplorerOpen(ByVal explorer As Explorer) As Integer
    Function YSExplorerClose(ByVal explorer As Explorer) As Integer
    Function YSExplorerActivate(ByVal explorer As Explorer) As Integer
    Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer
    Function YSInspectorOpen(ByVal inspector As Inspector) As Integer
    Function YSInspectorClose(ByVal inspector As Inspector) As Integer
    Function YSInspectorActivate(ByVal inspector As Inspector) As Integer
    Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer
    Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
    Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
    Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer
  End Interface

  ''' <summary>What the engine offers a module, handed in at YSStartup.</summary>
  Public Interface IEngineAPI
    ReadOnly Property olApp As Application
    Sub YSAddHotkey(ByVal theModule As IModuleAPI, ByVal keystroke As KeyStroke)
    Sub YSRemoveHotkey(ByVal theModule As IModuleAPI, ByVal keystroke As KeyStroke)
    Sub YSAddMenuInspector(ByVal theModule As IModuleAPI, ByVal menuId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal parentCaption As String, ByVal inspector As Inspector, ByVal tag As String, ByVal parameter As String, ByVal label As String)
    Sub YSAddButtonInspector(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal inspector As Inspector, ByVal tag As String, ByVal label As String)
    Sub YSRemoveButtonInspector(ByVal theModule As IModuleAPI, ByVal caption As String)
    Sub YSShowPerformDialog(ByVal section As String)
    Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal message As String)
  End Interface

  Public Class CEngine
    Implements IEngineAPI

    Public ReadOnly Hotkeys As New List(Of (Owner As IModuleAPI, Keystroke As KeyStroke))
    Public ReadOnly Buttons As New List(Of (Owner As IModuleAPI, Id As Integer, Caption As String))
    Public ReadOnly Menus As New List(Of (Owner As IModuleAPI, Id As Integer, Caption As String))
    Private ReadOnly m_olApp As Application

    Public Sub New(ByVal outlook As Application)
      m_olApp = outlook
    End Sub

    Public ReadOnly Property olApp As Application Implements IEngineAPI.olApp
      Get
        Return m_olApp
      End Get
    End Property

    Public Sub YSAddHotkey(ByVal theModule As IModuleAPI, ByVal keystroke As KeyStroke) Implements IEngineAPI.YSAddHotkey
      Hotkeys.Add((theModule, keystroke))
      Console.WriteLine("hotkey added: " & keystroke.ToString())
    End Sub

    Public Sub YSRemoveHotkey(ByVal theModule As IModuleAPI, ByVal keystroke As KeyStroke) Implements IEngineAPI.YSRemoveHotkey
      If Hotkeys.RemoveAll(Function(h) h.Owner Is theModule AndAlso h.Keystroke.IsMatch(keystroke)) > 0 Then
        Console.WriteLine("hotkey removed: " & keystroke.ToString())
      End If
    End Sub

    Public Sub YSAddMenuInspector(ByVal theModule As IModuleAPI, ByVal menuId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal parentCaption As String, ByVal inspector As Inspector, ByVal tag As String, ByVal parameter As String, ByVal label As String) Implements IEngineAPI.YSAddMenuInspector
      Menus.Add((theModule, menuId, caption))
      Console.WriteLine("menu added: " & menuId & " " & caption)
    End Sub

    Public Sub YSAddButtonInspector(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal inspector As Inspector, ByVal tag As String, ByVal label As String) Implements IEngineAPI.YSAddButtonInspector
      Buttons.Add((theModule, buttonId, caption))
      Console.WriteLine("button added: " & buttonId & " " & caption)
    End Sub

    Public Sub YSRemoveButtonInspector(ByVal theModule As IModuleAPI, ByVal caption As String) Implements IEngineAPI.YSRemoveButtonInspector
      If Buttons.RemoveAll(Function(b) b.Owner Is theModule AndAlso b.Caption = caption) > 0 Then
        Console.WriteLine("button removed: " & caption)
      End If
    End Sub

    Public Sub YSShowPerformDialog(ByVal section As String) Implements IEngineAPI.YSShowPerformDialog
      Console.WriteLine("settings dialog asked for: " & section)
    End Sub

    Public Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal message As String) Implements IEngineAPI.WriteToLog
      Console.Error.WriteLine(theModule.RegistryName & " " & functionName & ": " & message)
    End Sub

    ''' <summary>A keystroke goes to the module whose registered hotkey matches it.</summary>
    Public Sub Press(ByVal keystroke As KeyStroke)
      For Each hotkey In Hotkeys
        If hotkey.Keystroke.IsMatch(keystroke) Then
          hotkey.Owner.YSHotkeyAction(keystroke)
          Return
        End If
      Next
      Console.WriteLine("no hotkey matches " & keystroke.ToString())
    End Sub

    Public Sub ClickButton(ByVal buttonId As Integer)
      Dim button = Buttons.Find(Function(b) b.Id = buttonId)
      If button.Owner Is Nothing Then
        Console.WriteLine("no button has the id " & buttonId)
      Else
        button.Owner.YSButtonAction(buttonId, False)
      End If
    End Sub

    Public Sub ClickMenu(ByVal menuId As Integer)
      Dim menu = Menus.Find(Function(m) m.Id = menuId)
      If menu.Owner Is Nothing Then
        Console.WriteLine("no menu has the id " & menuId)
      Else
        menu.Owner.YSMenuAction(menuId, False)
      End If
    End Sub

  End Class

End Namespace
