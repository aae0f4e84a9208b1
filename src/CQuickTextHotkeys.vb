' Adds stored quick text to mail items in a host mail engine, which calls the IModuleAPI members
' on startup, on explorer and inspector openings, and for hotkeys, menu clicks and button clicks.
' YSStartup keeps the engine reference and runs one-time settings migrations. YSExplorerOpen
' registers every numbered hotkey and then seeds preset settings through EnsureSettings.
' YSInspectorOpen adds the menu and buttons and rebuilds the ribbon button XML. Hotkey and button
' events both end in QuickTextInsert, which uses the shared m_lastTickCount to drop repeats. Every
' call that uses m_engine needs YSStartup to have run first.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

<ProgId("CQuickTextHotkeys_NET.CQuickTextHotkeys")> Public Class CQuickTextHotkeys
Implements ElnetoInterfaceEngine.IModuleAPI

  ''' <summary>
  ''' Identifier reported to the engine as Key and written to the AddInId setting on every startup.
  ''' </summary>
  Private Const m_addInId As Integer = 23
  ''' <summary>
  ''' Registry section for every per-user setting. It is also the application name of the settings
  ''' read by ImportOldValues, and the section name passed to the perform dialog.
  ''' </summary>
  Private Const m_section As String = "QuickTextHotkeys"
  Private Const m_friendlyName As String = "Quick Text Hotkeys"

  ''' <summary>
  ''' Bit flags of the old numeric HotKeyMods settings; ConvertOldValues removes them from largest
  ''' to smallest.
  ''' </summary>
  Private Const MOD_ALT As Integer = 1
  Private Const MOD_CONTROL As Integer = 2
  Private Const MOD_SHIFT As Integer = 4
  ''' <summary>
  ''' Virtual-key indexes into the 256-byte keyboard state m_keys, used to release held modifier
  ''' keys before SendKeys types.
  ''' </summary>
  Private Const VK_CONTROL As Integer = 17
  Private Const VK_SHIFT As Integer = 16
  Private Const VK_MENU As Integer = 18

  ''' <summary>
  ''' Settings for the dialog hotkey and the inspector button; EditHotKeyKeystroke holds text such
  ''' as Ctrl-Alt-F1, which ConvertToKeystroke parses.
  ''' </summary>
  Private Const m_prefEnableInspectorButton As String = "EnableInspectorButton"
  Private Const m_prefEnableEditHotkey As String = "EnableEditHotkey"
  Private Const m_prefEditHotkeyValue As String = "EditHotKeyValue"
  Private Const m_prefEditHotkeyMods As String = "EditHotKeyMods"
  Private Const m_prefEditHotkeyKeystroke As String = "EditHotKeyKeystroke"

  Private Const m_prefDateFormat As String = "DateFormat"
  Private Const m_prefTimeFormat As String = "TimeFormat"
  Private Const m_oldHotkeyMods As String = "OldMods"
  Private Const m_oldHotkeyValue As String = "OldValue"
  ''' <summary>
  ''' OldHotKeyKeystroke holds the dialog hotkey registered earlier, which the RefreshHotkey message
  ''' unregisters before registering the current one.
  ''' </summary>
  Private Const m_oldHotkeyKeystroke As String = "OldHotKeyKeystroke"

  ''' <summary>
  ''' Per-hotkey setting names: the hotkey number, 1 to HotkeyCount, is appended, so hotkey 2's
  ''' title is stored as Title2.
  ''' </summary>
  Private Const m_prefTitle As String = "Title"
  Private Const m_prefTextToInsert As String = "TextToInsert"
  Private Const m_prefTextToInsertIntoBody As String = "TextToInsertIntoBody"
  Private Const m_prefRTFToInsert As String = "RTFToInsert"
  ''' <summary>
  ''' PlacementWanted is matched by substring, so one value such as SubjectAfter AND Top Of Body
  ''' drives both a subject and a body insertion.
  ''' </summary>
  Private Const m_prefPlacementWanted As String = "PlacementWanted"
  Private Const m_prefFontFamily As String = "FontFamily"
  Private Const m_prefFontSize As String = "FontSize"
  Private Const m_prefFontStyle As String = "FontStyle"
  Private Const m_prefFontColor As String = "FontColor"

  Private Const m_prefToolbarButtonWanted As String = "ToolbarButtonWanted"

  ''' <summary>
  ''' HotKeyMods and HotKeyValue are the old numeric form that ConvertOldValues turns into
  ''' HotKeyKeystroke text; HotkeyCount bounds every numbered loop.
  ''' </summary>
  Private Const m_prefHotkeyMods As String = "HotKeyMods"
  Private Const m_prefHotkeyValue As String = "HotKeyValue"
  Private Const m_prefHotkeyKeystroke As String = "HotKeyKeystroke"
  Private Const m_prefHotkeyCount As String = "HotkeyCount"
  Private Const m_prefHotkeyAvailable As String = "HotkeyAvailable"


  Private Const m_prefDebug As String = "Debug"


  ''' <summary>
  ''' Message strings recognised by YSSendMessage; any other message is ignored and still answered
  ''' with noerror.
  ''' </summary>
  Private Const m_msgRefreshHotkey As String = "RefreshHotkey"
  Private Const m_msgRefreshInspectorButton As String = "RefreshInspectorButton"


  ''' <summary>
  ''' Tick count of the last accepted insertion, used by QuickTextInsert to drop a repeat that
  ''' arrives within one second; reset to 0 when an explorer opens.
  ''' </summary>
  Private m_lastTickCount As Integer

  ''' <summary>
  ''' Whole keyboard state as filled by GetKeyboardState, one byte per virtual-key code, hence 256
  ''' entries.
  ''' </summary>
  Private m_keys(0 To 255) As Byte

  ''' <summary>
  ''' Host engine set by YSStartup and cleared by YSShutdown; every registration, button, dialog and
  ''' log call goes through it.
  ''' </summary>
  Private m_engine As ElnetoInterfaceEngine.IEngineAPI

  Private Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Short

  ''' <summary>
  ''' Declared ByRef Byte, so passing m_keys(0) hands Windows the address of the first element and
  ''' lets it read or write the whole 256-byte array.
  ''' </summary>
  Private Declare Function GetKeyboardState Lib "user32" (ByRef pbKeyState As Byte) As Integer

  Private Declare Function SetKeyboardState Lib "user32" (ByRef lppbKeyState As Byte) As Integer


  Private Sub Class_Terminate_Renamed()
    m_engine = Nothing
  End Sub

  Private ReadOnly Property IModuleAPI_Key As String Implements ElnetoInterfaceEngine.IModuleAPI.Key
    Get
      Return m_addInId
    End Get
  End Property


  Private ReadOnly Property IModuleAPI_RegistryName As String Implements ElnetoInterfaceEngine.IModuleAPI.RegistryName
    Get
      Return m_section
    End Get
  End Property


  Private ReadOnly Property IModuleAPI_FriendlyName As String Implements ElnetoInterfaceEngine.IModuleAPI.FriendlyName
    Get
      Return m_friendlyName
    End Get
  End Property


  ''' <summary>
  ''' Licensed user name; EnsureSettings and QuickTextInsert compare it against fixed names to
  ''' choose presets and behaviour.
  ''' </summary>
  Private ReadOnly Property User As String Implements ElnetoInterfaceEngine.IModuleAPI.User
    Get
      Return ElnetoShared.CYSUtil.YSUtil_GetUserNameFromVolumeLicenses
    End Get
  End Property

  ''' <summary>
  ''' Assembly version text; EnsureSettings stores it as QTHVersion and reapplies presets when it
  ''' changes.
  ''' </summary>
  Private ReadOnly Property Version As String Implements ElnetoInterfaceEngine.IModuleAPI.Version
    Get
      Return My.Application.Info.Version.ToString
    End Get
  End Property

  ''' <summary>
  ''' Keeps only the first engine passed in, so a later call with another engine leaves the stored
  ''' reference unchanged. On error it shows a message and still returns the default 0.
  ''' </summary>
  Private Function IModuleAPI_YSStartup(ByRef Engine As Object) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSStartup
    On Error GoTo ErrorHandler

    If m_engine Is Nothing Then
      m_engine = Engine
    End If

    ' Rewritten on every startup, so the stored AddInId always tracks m_addInId.
    Call SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "AddInId", CStr(m_addInId))

    ' Each migration runs once, while its flag is unset, before YSExplorerOpen registers hotkeys.
    If GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FirstTimeRun", CStr(True)) Then ImportOldValues()
    ' If converts the setting text True or False to Boolean. Each migration writes its flag False
    ' before doing any work, so a migration that fails is not retried. Import runs before
    ' conversion, so hotkeys copied from the old location are converted during the same startup.
    If GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FirstTimeRun4", CStr(True)) Then ConvertOldValues()

    IModuleAPI_YSStartup = 0

    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.Startup")

    Call Err.Clear()

  End Function


  ''' <summary>
  ''' Parses text such as Ctrl-Alt-F1. Each Alt-, Ctrl- and Shift- prefix sets its flag and is
  ''' removed, and KeysConverter turns the remaining key name (F1) into KeyCode. Prefixes are found
  ''' anywhere and in any order. Because the parameter is ByRef, the caller's string holds only the
  ''' key name afterwards. A key name KeysConverter cannot read raises an error to the caller.
  ''' </summary>
  Private Function ConvertToKeystroke(ByRef mySavedKeystroke As String) As HookLibrary.KeyStroke


    'This is to allow us to not have to destory the settings saved in previous versions
    ' as we already have saved Ctrl-Alt-F1 as the setting.


    Dim myResult As New HookLibrary.KeyStroke()

    myResult.Alt = False
    myResult.Ctrl = False
    myResult.Shift = False

    If mySavedKeystroke.Contains("Alt-") = True Then

      myResult.Alt = True

      mySavedKeystroke = mySavedKeystroke.Replace("Alt-", "")

    End If


    If mySavedKeystroke.Contains("Ctrl-") = True Then

      myResult.Ctrl = True

      mySavedKeystroke = mySavedKeystroke.Replace("Ctrl-", "")

    End If

    If mySavedKeystroke.Contains("Shift-") = True Then

      myResult.Shift = True

      mySavedKeystroke = mySavedKeystroke.Replace("Shift-", "")

    End If


    Dim myKeyConverter As New System.Windows.Forms.KeysConverter()

    myResult.KeyCode = myKeyConverter.ConvertFromString(mySavedKeystroke)

    ConvertToKeystroke = myResult


  End Function

  ''' <summary>
  ''' Calls Cleanup on the Redemption MAPI utilities, logs the stop and drops the engine. After
  ''' this, WriteToLog and every engine call fail until YSStartup stores an engine again.
  ''' </summary>
  Private Function IModuleAPI_YSShutdown() As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSShutdown
    On Error GoTo ErrorHandler

    ' Created by ProgID through COM, so the Redemption library must be registered on the machine.
    Dim oUtils As Redemption.MAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
    Dim oLogging As ElnetoShared.CLog

    oUtils.Cleanup()
    oUtils = Nothing

    oLogging = New ElnetoShared.CLog
    Call oLogging.SaveMessage(m_section, "Shutdown", "QuickTextHotkeys is stopping", False)
    oLogging = Nothing

    m_engine = Nothing

    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.YSShutdown")

  End Function


  ''' <summary>
  ''' RefreshHotkey swaps the dialog hotkey: it unregisters the keystroke stored under
  ''' OldHotKeyKeystroke, then registers EditHotKeyKeystroke if the dialog hotkey is enabled; both
  ''' default to F5 when unset. RefreshInspectorButton only removes the inspector button, and
  ''' YSInspectorOpen adds it again for later inspectors when the setting is 1.
  ''' </summary>
  Private Function IModuleAPI_YSSendMessage(ByRef theMessage As String) As String Implements ElnetoInterfaceEngine.IModuleAPI.YSSendMessage
    On Error GoTo ErrorHandler


    IModuleAPI_YSSendMessage = "noerror"

    If theMessage = m_msgRefreshHotkey Then

      'This happens if the settings are updated

      Dim mySavedKeystroke As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_oldHotkeyKeystroke, "F5")

      Dim myKeystroke As HookLibrary.KeyStroke = ConvertToKeystroke(mySavedKeystroke)

      m_engine.YSRemoveHotkey(Me, myKeystroke)

      myKeystroke = Nothing

      ' The setting text 0 or 1 is converted to Integer, and any non-zero value counts as enabled
      ' in the If.
      Dim myEnableEditHotkey As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, "0")

      If myEnableEditHotkey Then

        mySavedKeystroke = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEditHotkeyKeystroke, "F5")

        myKeystroke = ConvertToKeystroke(mySavedKeystroke)

        m_engine.YSAddHotkey(Me, myKeystroke)

      End If
    ElseIf theMessage = m_msgRefreshInspectorButton Then

      m_engine.YSRemoveButtonInspector(Me, m_friendlyName)

    End If


    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.SendMessage")

  End Function

  ''' <summary>
  ''' Registers the dialog hotkey when EnableEditHotkey is non-zero; YSExplorerOpen calls it after
  ''' registering the numbered hotkeys.
  ''' </summary>
  Private Function AddUIHotkey() As Integer

    Dim myEnableEditHotkey As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, CStr(0))

    If myEnableEditHotkey Then

      Dim mySavedKeystroke As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEditHotkeyKeystroke, "0")

      Dim myKeystroke As HookLibrary.KeyStroke = ConvertToKeystroke(mySavedKeystroke)

      m_engine.YSAddHotkey(Me, myKeystroke)

    End If

  End Function
  ''' <summary>
  ''' Registers hotkeys 1 to HotkeyCount, then the dialog hotkey, then resets the debounce clock.
  ''' EnsureSettings runs last, so presets it writes during this opening are registered only at the
  ''' next explorer opening. With HotkeyCount 0 the loop body never runs.
  ''' </summary>
  Private Function IModuleAPI_YSExplorerOpen(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerOpen

    Dim mySavedKeystroke As String

    Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, "0")

    For i As Integer = 1 To myHotkeyCount

      mySavedKeystroke = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyKeystroke & i, CStr(System.Windows.Forms.Keys.F5))

      Dim myKeystroke As HookLibrary.KeyStroke = ConvertToKeystroke(mySavedKeystroke)

      m_engine.YSAddHotkey(Me, myKeystroke)

    Next


    AddUIHotkey()

    m_lastTickCount = 0


    EnsureSettings()

  End Function

  Private Function IModuleAPI_YSExplorerClose(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerClose


  End Function

  Private Function IModuleAPI_YSExplorerActivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerActivate


  End Function

  Private Function IModuleAPI_YSExplorerDeactivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerDeactivate


  End Function

  Private Function YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer

  End Function


  ''' <summary>
  ''' Adds the Actions menu and the main button when EnableInspectorButton is 1 (default 1). Then,
  ''' for each numbered hotkey whose ToolbarButtonWanted is True, it adds an inspector button with
  ''' id i and appends a ribbon button element. The collected XML is stored in the shared ribbon
  ''' setting on every inspector opening, replacing whatever EnsureSettings wrote.
  ''' </summary>
  Private Function IModuleAPI_YSInspectorOpen(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorOpen
    On Error GoTo ErrorHandler


    Dim myEnableInspectorButton As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableInspectorButton, "1")

    If myEnableInspectorButton = 1 Then

      m_engine.YSAddMenuInspector(Me, 1, 2810, "&Quick Text Hotkeys", "&Actions", inspector, "", "", "")
      m_engine.YSAddButtonInspector(Me, 1, 2810, m_friendlyName, False, inspector, "", "")

    End If


    'Iterate over every hotkey and create an entry for the tooltips...

    Dim xmlButtonsFrontTab As String = ""


    Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(0))

    Dim myUIEnabledFrontTab As Boolean = False

    For i As Integer = 1 To myHotkeyCount

      ' The ToolbarButtonWanted text True or False is converted to Boolean; the default False
      ' leaves the hotkey without a button.
      If GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefToolbarButtonWanted & i, "False") Then

        myUIEnabledFrontTab = True

        Dim myTitle As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTitle & i, "Quick Text")
        Dim myPlacementWanted As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefPlacementWanted & i, "Current Position")
        Dim myTextToInsert As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTextToInsert & i, "")

        Dim myDescription As String

        ' Only the exact value Subject gets the subject wording; combined values such as
        ' SubjectAfter AND Top Of Body get the body wording. Both show at most the first 50
        ' characters of the text.
        If (myPlacementWanted = "Subject") Then

          myDescription = "Insert into subject: " & Left(myTextToInsert, 50)

        Else

          myDescription = "Insert into body: " & Left(myTextToInsert, 50)

        End If

        ' <, > and & in the description are replaced by ~. The title and the description are escaped
        ' where they go into the ribbon XML.
        myDescription = Replace(myDescription, "<", "~")
        myDescription = Replace(myDescription, ">", "~")
        myDescription = Replace(myDescription, "&", "~")


        Dim xmlentry As String

        ' Each button id ends in its hotkey number, for example QuickTextHotkeys-3, which keeps
        ' ids distinct within the ribbon XML.
        xmlentry = "            <button" & vbNewLine &
                "              id=""QuickTextHotkeys-" & i & """" & vbNewLine &
                "              label=""" & System.Security.SecurityElement.Escape(myTitle) & """" & vbNewLine &
                "              supertip=""" & System.Security.SecurityElement.Escape(myDescription) & """" & vbNewLine &
                "              tag=""QuickTextHotkeys""" & vbNewLine &
                "              size=""large""" & vbNewLine &
                "              getImage=""ElnetoGroup_GetImage""" & vbNewLine &
                "              onAction=""ElnetoGroup_ButtonClick""" & vbNewLine &
                "             />" & vbNewLine


        xmlButtonsFrontTab = xmlButtonsFrontTab & xmlentry


        ' The inspector button gets id i, so YSButtonAction passes that number straight to
        ' QuickTextInsert.
        m_engine.YSAddButtonInspector(Me, i, 2810, myDescription, False, inspector, "", myTitle)

      End If

    Next


    ' An empty string is stored when no hotkey wants a button, so a button list from an earlier
    ' opening does not remain.
    If myUIEnabledFrontTab = True Then

      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab", xmlButtonsFrontTab)

    Else

      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab", "")

    End If


    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "QuickTextHotkeys.YSInspectorOpen")

  End Function

  Private Function IModuleAPI_YSInspectorClose(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorClose


  End Function

  Private Function IModuleAPI_YSInspectorActivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorActivate


  End Function

  Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorDeactivate


  End Function

  Private Function IModuleAPI_YSItemEvent(ByRef EventSelector As ElnetoInterfaceEngine.EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSItemEvent

  End Function

  ''' <summary>
  ''' The button id is the hotkey number assigned in YSInspectorOpen, so the click inserts that
  ''' hotkey's text with theHotkey left Nothing.
  ''' </summary>
  Private Function IModuleAPI_YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSButtonAction

    WriteToLog("YSbuttonAction", "Toolbar Button Id: " & CStr(buttonId))

    QuickTextInsert(buttonId)

  End Function

  ''' <summary>
  ''' Any menu click opens the engine's perform dialog for this section; the menu id is not checked.
  ''' </summary>
  Private Function IModuleAPI_YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSMenuAction

    m_engine.YSShowPerformDialog(m_section)

  End Function

  ''' <summary>
  ''' Matches the pressed keystroke first against the dialog hotkey, which wins and opens the
  ''' perform dialog. It then tries hotkeys 1 to HotkeyCount in order; the first match inserts its
  ''' text and later ones are not checked. A keystroke that matches nothing does nothing.
  ''' </summary>
  Private Function IModuleAPI_YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSHotkeyAction

    On Error GoTo ErrorHandler

    Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(0))

    WriteToLog("Hotkey", "KeyCount: " & CStr(myHotkeyCount))

    Dim myEnableEditHotkey As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, "0")

    If myEnableEditHotkey Then

      Dim mySavedKeystroke As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEditHotkeyKeystroke, "F5")

      Dim myKeystroke As HookLibrary.KeyStroke = ConvertToKeystroke(mySavedKeystroke)

      ' Because of the early exit, a numbered hotkey with the same keys as the dialog hotkey never
      ' inserts its text.
      If myKeystroke.IsMatch(theHotkey) Then

        m_engine.YSShowPerformDialog(m_section)

        Exit Function

      End If

      myKeystroke = Nothing

    End If

    For i As Integer = 1 To myHotkeyCount

      Dim mySavedKeystroke As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyKeystroke & i, "F5")

      Dim myKeystroke As HookLibrary.KeyStroke = ConvertToKeystroke(mySavedKeystroke)

      ' Logged after ConvertToKeystroke has stripped the modifier prefixes from this ByRef string,
      ' so only the key name appears.
      WriteToLog("Hotkey", "Keystroke " & i & ": " & mySavedKeystroke)

      If myKeystroke.IsMatch(theHotkey) Then

        WriteToLog("Hotkey", "Key codes match")

        QuickTextInsert(i, theHotkey)

        Exit For

      End If

    Next

    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "QuickTextHotkeys.Hotkey")

  End Function

  ''' <summary>
  ''' Inserts the text of hotkey index. It returns False when the call is dropped as a repeat or an
  ''' error reaches the handler, and True otherwise. Placement values are tested by substring, so
  ''' both the subject block and the body block can run for one call.
  ''' </summary>
  Private Function QuickTextInsert(index As Integer, Optional theHotkey As HookLibrary.KeyStroke = Nothing) As Boolean

    On Error GoTo ErrorHandler

    QuickTextInsert = False

    Dim mySuccess As Boolean
    Dim myOlBodyFormat As Microsoft.Office.Interop.Outlook.OlBodyFormat


    ' Masking off the sign bit keeps the tick count non-negative after TickCount wraps. Example:
    ' last accepted insertion at 5000 and this call at 5400 gives a gap of 400, under 1000, so the
    ' call is dropped; at 6200 the gap is 1200 and the call proceeds.
    Dim myTickCount As Integer = Environment.TickCount And &H7FFFFFFF

    If (Math.Abs(myTickCount - m_lastTickCount) < 1000) Then

      WriteToLog("QuickTextInsert", "Duplicate hotkeys detected, skipping..." & CStr(myTickCount) & " vs " & CStr(m_lastTickCount))

      Exit Function

    End If

    WriteToLog("QuickTextInsert", "Time since last keystroke: " & CStr(myTickCount - m_lastTickCount))

    ' Dropped calls leave the clock unchanged, so the one-second window is measured from the last
    ' accepted insertion.
    m_lastTickCount = myTickCount


    Dim myRTFToInsert As String
    Dim mytextToInsert As String
    Dim myDateFormat As String
    Dim myTimeFormat As String
    Dim myDateString As String
    Dim myTimeString As String

    myRTFToInsert = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefRTFToInsert & index, "")


    ' Stored text is XML-escaped. "&amp;" is undone last, so a stored "&amp;lt;" becomes "&lt;"
    ' rather than "<".
    mytextToInsert = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTextToInsert & index, "0")

    mytextToInsert = Replace(mytextToInsert, "&lt;", "<")
    mytextToInsert = Replace(mytextToInsert, "&gt;", ">")
    mytextToInsert = Replace(mytextToInsert, "&amp;", "&")

    ' With the defaults, MM/dd/yyyy gives two-digit month and day and a four-digit year, and h:mm
    ' tt gives a time such as 9:05 PM.
    myDateFormat = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDateFormat, "MM/dd/yyyy")
    myTimeFormat = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTimeFormat, "h:mm tt")

    myDateString = Format(Now, myDateFormat)
    myTimeString = Format(Now, myTimeFormat)

    ' vbTextCompare makes the placeholders case-insensitive, so <date> and <DATE> are replaced
    ' too.
    mytextToInsert = Replace(mytextToInsert, "<Date>", myDateString, , , vbTextCompare)
    mytextToInsert = Replace(mytextToInsert, "<Time>", myTimeString, , , vbTextCompare)

    myRTFToInsert = Replace(myRTFToInsert, "<Date>", myDateString, , , vbTextCompare)
    myRTFToInsert = Replace(myRTFToInsert, "<Time>", myTimeString, , , vbTextCompare)


    Dim myPlacementWanted As String

    myPlacementWanted = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefPlacementWanted & index, "Current Position")

    ' Subject path. On Error Resume Next lets a missing window or item fall through without a
    ' message, and with no open inspector window the explorer's inline reply is used instead. The
    ' item is saved before its subject is read.
    If myPlacementWanted.Contains("Subject") Then

      On Error Resume Next

      Dim mySubject As String

      Dim myOlApp As Outlook.Application = m_engine.olApp
      Dim newOlInspector As Outlook.Inspector = myOlApp.ActiveInspector()
      Dim newOlExplorer As Outlook.Explorer
      Dim myItem As Object

      If newOlInspector Is Nothing Then

        newOlExplorer = m_engine.olApp.ActiveExplorer()
        myItem = newOlExplorer.ActiveInlineResponse
        newOlInspector = myItem.GetInspector
      End If

      myItem = newOlInspector.CurrentItem

      Call myItem.Save()

      mySubject = myItem.Subject

      Dim myPosition As Integer

      ' The search is case-insensitive, and when the text is already in the subject nothing
      ' changes, so repeated presses do not stack it. SubjectAfter appends and any other Subject
      ' value prepends. Example: subject Plans with text [CUI] becomes Plans [CUI] for
      ' SubjectAfter.
      myPosition = InStr(mySubject, mytextToInsert, vbTextCompare)

      If myPosition = 0 Then

        If myPlacementWanted.Contains("SubjectAfter") Then


          myItem.Subject = mySubject & mytextToInsert

        Else

          myItem.Subject = mytextToInsert & mySubject

        End If

      End If


      myItem = Nothing

      newOlInspector = Nothing

      myOlApp = Nothing

      WriteToLog("Hotkey", "Inserted text into Subject: " & mytextToInsert)

    End If

    ' The body path runs for the four body placements, also when they are combined with a subject
    ' placement. In that combined case the body text comes from TextToInsertIntoBody instead of
    ' TextToInsert.
    If (myPlacementWanted.Contains("Current Position") Or myPlacementWanted.Contains("Top Of Body") Or myPlacementWanted.Contains("Bottom Of Body") Or myPlacementWanted.Contains("Insert Before Next Email Header")) Then


      If myPlacementWanted.Contains("Subject") Then

        mytextToInsert = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTextToInsertIntoBody & index, "")

      End If

      Dim myUseSendKeys As Boolean = False


      ' SendKeys treats + ^ % ~ ( ) [ ] { } as commands, so each of them is wrapped in braces to
      ' be typed literally.
      If myUseSendKeys Then

        mytextToInsert = Replace(mytextToInsert, "{", "{{}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "}", "{}}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "+", "{+}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "^", "{^}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "%", "{%}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "~", "{~}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "(", "{(}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, ")", "{)}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "[", "{[}", , , vbTextCompare)
        mytextToInsert = Replace(mytextToInsert, "]", "{]}", , , vbTextCompare)

        ' The hotkey's modifier keys may still be held while SendKeys types, and clearing their
        ' entries in the keyboard state stops them from combining with the sent characters. Only
        ' modifiers that are part of the hotkey and marked down are cleared.
        If theHotkey.Alt Or theHotkey.Shift Or theHotkey.Ctrl Then

          mySuccess = CBool(GetKeyboardState(m_keys(0)))

          If Not mySuccess Then

            Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: GetKeyboardState failed: " & Err.LastDllError, , "QuickTextHotkeys.Hotkey")

          Else

            If theHotkey.Ctrl Then

              If m_keys(VK_CONTROL) Then

                m_keys(VK_CONTROL) = 0

              End If

            End If


            If theHotkey.Shift Then

              If m_keys(VK_SHIFT) Then

                m_keys(VK_SHIFT) = 0

              End If

            End If


            If theHotkey.Alt Then

              If m_keys(VK_MENU) Then

                m_keys(VK_MENU) = 0

              End If

            End If

            ' The changed state is written back before SendKeys runs, so the text is typed without
            ' the held modifiers.
            mySuccess = CBool(SetKeyboardState(m_keys(0)))

            If Not mySuccess Then

              Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: SetKeyboardState failed: " & Err.LastDllError, , "QuickTextHotkeys.Hotkey")

            End If

          End If

        End If

        WriteToLog("Hotkey", "Inserting sendkeys text: " & mytextToInsert)

        System.Windows.Forms.SendKeys.Send(mytextToInsert)

      Else

        ' Rich text is the default format. FontFamily Clear, which is also the default setting,
        ' switches to unspecified, and a plain-text item overrides both with plain.
        myOlBodyFormat = Outlook.OlBodyFormat.olFormatRichText


        Dim myFontFamily As String

        myFontFamily = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefFontFamily & index, "Clear")

        If (myFontFamily = "Clear") Then

          WriteToLog("QuickTextInsert", "Clear font wanted")

          myOlBodyFormat = Outlook.OlBodyFormat.olFormatUnspecified

        End If

        Dim newOlItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        On Error Resume Next
        ' On Error Resume Next covers the lookup again. With no inspector window, the inline
        ' reply, its Word editor and its inspector are used instead. Any failure leaves
        ' newOlInspector Nothing, and the call then only logs.
        Dim newOlInspector As Outlook.Inspector = m_engine.olApp.ActiveInspector()
        Dim newOlExplorer As Outlook.Explorer
        Dim mywordEditor As Microsoft.Office.Interop.Word.Document

        If newOlInspector Is Nothing Then

          newOlExplorer = m_engine.olApp.ActiveExplorer()
          newOlItem = newOlExplorer.ActiveInlineResponse()
          mywordEditor = newOlExplorer.ActiveInlineResponseWordEditor
          newOlInspector = newOlItem.GetInspector

        Else

          mywordEditor = newOlInspector.WordEditor

        End If


        If Not newOlInspector Is Nothing Then


          If newOlInspector.CurrentItem.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then

            myOlBodyFormat = Outlook.OlBodyFormat.olFormatPlain

          End If


          ' The normal handler is restored only after an inspector was found, so errors in the
          ' helper calls reach the message box.
          Err.Clear()

          On Error GoTo ErrorHandler


          ' Each body placement maps to one CInspectorText call. Every call receives the plain
          ' text, the RTF text, the chosen format and the Word editor, and its result is only
          ' logged.
          Dim textHelper As New CInspectorText()

          If myPlacementWanted.Contains("Current Position") Then

            mySuccess = textHelper.InsertTextAtCurrentPosition(newOlInspector, mytextToInsert, myRTFToInsert, myOlBodyFormat, mywordEditor)


          ElseIf myPlacementWanted.Contains("Top Of Body") Then


            ' For one specific licensed user name, a break is inserted before the text at the
            ' start of the body.
            If Me.User = "Contoso7" Then

              Call textHelper.InsertBreak(newOlInspector, mywordEditor)

            End If

            mySuccess = textHelper.InsertTextAtStart(newOlInspector, mytextToInsert, myRTFToInsert, myOlBodyFormat, mywordEditor)


          ElseIf myPlacementWanted.Contains("Bottom Of Body") Then

            mySuccess = textHelper.InsertTextAtEnd(newOlInspector, mytextToInsert, myRTFToInsert, myOlBodyFormat, mywordEditor)


          ElseIf myPlacementWanted.Contains("Insert Before Next Email Header") Then

            mySuccess = textHelper.InsertTextBeforeNextEmailHeader(newOlInspector, mytextToInsert, myRTFToInsert, myOlBodyFormat, mywordEditor)


          End If


          textHelper = Nothing


        Else

          WriteToLog("Hotkey", " Inspector not found. QuickTextHotkeys.QuickTextInsert")

        End If

        newOlItem = Nothing

        newOlInspector = Nothing

      End If

      WriteToLog("Hotkey", "Inserted " & myOlBodyFormat.ToString() & " at " & myPlacementWanted & ": " & mySuccess.ToString())

    End If


    ' Also reached when neither a subject nor a body placement matched, so an unknown placement
    ' still returns True.
    QuickTextInsert = True

    Exit Function

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.QuickTextInsert")

  End Function

  ''' <summary>
  ''' Seeds settings on every explorer opening. For three specific licensed user names, a changed or
  ''' missing stored DLL version sets InitializeValuesWanted and clears the stored ribbon XML. When
  ''' InitializeValuesWanted is 1, which includes a setting never written, it is reset to 0 and that
  ''' user's preset is written. Other users get zero defaults only if HotkeyCount has never been
  ''' stored.
  ''' </summary>
  Private Sub EnsureSettings()

    On Error GoTo ErrorHandler


    Dim myUser As String

    myUser = Me.User


    If myUser = "Contoso7" Or myUser = "Fabrikam Transit Group" Or myUser = "Woodgrove Care Trust" Then

      Call WriteToLog("EnsureSettings", "API_User=" & myUser)

      Dim myStoredVersion As String

      Dim myDllVersion As String

      myStoredVersion = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "QTHVersion", "") ' Get the stored version

      myDllVersion = Me.Version ' Get the dll version

      ' Any difference reapplies the presets, so upgrading or downgrading the DLL overwrites
      ' settings the user edited.
      If myStoredVersion = "" Or myStoredVersion <> myDllVersion Then

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "QTHVersion", Me.Version)


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "InitializeValuesWanted", "1")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab", "")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTabPreamble", "")

      End If

    End If


    ' The default 1 means a first run for any user reaches the preset block once; writing 0 first
    ' stops it from repeating.
    Dim myInitializeValuesWanted As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "InitializeValuesWanted", CStr(1))

    If myInitializeValuesWanted = 1 Then

      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "InitializeValuesWanted", CStr(0))

      ' Preset of one hotkey, F5, that appends text to the subject, plus the ribbon preamble that
      ' places the group after a built-in group on the new-mail tab.
      If myUser = "Fabrikam Transit Group" Then

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "UIEnabled", "False")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyAvailable, CStr(0))
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDebug, "False")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, "0")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, "1")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontColor1", "Black")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontFamily1", "Clear")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontStyle1", "")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "HotKeyKeystroke1", "F5")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "PlacementWanted1", "SubjectAfter")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "RTFToInsert1", "")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsert1", " [Restricted]")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "Title1", "[Restricted]")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "ToolbarButtonWanted1", "True")


        ' Opening ribbon markup for the group; YSInspectorOpen later supplies the button elements
        ' stored under RibbonQuickTextHotkeysFrontTab.
        Dim xmlFrontTab = "      <tab idMso=""TabNewMailMessage"">" + vbNewLine +
              "        <group id=""ElnetoGroupFront"" label=""Quick Text Hotkeys""" + vbNewLine +
              "               insertAfterMso=""GroupZoom""" + vbNewLine +
              "               getVisible=""ElnetoGroup_GetVisible"">" + vbNewLine


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTabPreamble", xmlFrontTab)


      ElseIf myUser = "Contoso7" Then

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonVisible", "True")



        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableInspectorButton, "0")

        ' Three hotkeys, F5, F6 and F7, each adding a subject suffix and a body notice; the
        ' inspector button is turned off and the ribbon is shown.
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, "3")


        ' Use Title and Description for inspector description....

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "Title1", "ITAR")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsert1", " - ITAR DATA ENCLOSED")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsertIntoBody1", vbNewLine & vbNewLine & "WARNING: This document and/or its attachments contains technical data whose export is restricted by the Arms Export Control Act (22 U.S.C. § 2751 et seq.) and the International Traffic in Arms Regulation (22 C.F.R. §§ 120-130). U.S. State Department authorization is required prior to export of such technical data to any foreign person located in the U.S. or abroad. Violations of these requirements can result in criminal and civil penalties.")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "PlacementWanted1", "SubjectAfter AND Insert Before Next Email Header")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "ToolbarButtonWanted1", "True")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "HotKeyKeystroke1", "F5")


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "Title2", "EAR")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsert2", " - EAR DATA ENCLOSED")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsertIntoBody2", vbNewLine & vbNewLine & "WARNING: This document and/or its attachments contains technical data whose export is restricted by the Export Administration Regulations (15 C.F.R. §§ 730-774). U.S. Commerce Department authorization may be required prior to export of such technical data to any foreign person located in the U.S. or abroad. Violations of these requirements can result in criminal or civil penalties.")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "PlacementWanted2", "SubjectAfter AND Insert Before Next Email Header")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "ToolbarButtonWanted2", "True")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "HotKeyKeystroke2", "F6")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "Title3", "CUI")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsert3", " [CUI]")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsertIntoBody3", "CUI")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "PlacementWanted3", "SubjectAfter AND Top Of Body")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "ToolbarButtonWanted3", "True")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "HotKeyKeystroke3", "F7")


        Dim xmlFrontTab = "      <tab idMso=""TabNewMailMessage"">" + vbNewLine +
             "        <group id=""ElnetoGroupFront"" label=""Compliance Markings""" + vbNewLine +
             "               insertBeforeMso=""GroupClipboard""" + vbNewLine +
             "               getVisible=""ElnetoGroup_GetVisible"">" + vbNewLine


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTabPreamble", xmlFrontTab)


        ' Builds ribbon buttons for every preset hotkey from the values just written, without
        ' checking ToolbarButtonWanted; YSInspectorOpen rebuilds this list at the next inspector
        ' opening.
        Dim xmlButtonsFrontTab = String.Empty

        Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(0))

        For i As Integer = 1 To myHotkeyCount

          Dim myTitle As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTitle & i, "Quick Text")
          Dim myPlacementWanted As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefPlacementWanted & i, "Current Position")
          Dim myTextToInsert As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTextToInsert & i, "")

          Dim myDescription As String

          If (myPlacementWanted = "Subject") Then

            myDescription = "Insert into subject: " & Left(myTextToInsert, 50)

          Else

            myDescription = "Insert into body: " & Left(myTextToInsert, 50)

          End If

          myDescription = Replace(myDescription, "<", "~")
          myDescription = Replace(myDescription, ">", "~")
          myDescription = Replace(myDescription, "&", "~")

          Dim xmlentry As String

          xmlentry = "            <button" & vbNewLine &
                "              id=""QuickTextHotkeys-" & i & """" & vbNewLine &
                "              label=""" & myTitle & """" & vbNewLine &
                "              supertip=""" & myDescription & """" & vbNewLine &
                "              tag=""QuickTextHotkeys""" & vbNewLine &
                "              size=""large""" & vbNewLine &
                "              getImage=""ElnetoGroup_GetImage""" & vbNewLine &
                "              onAction=""ElnetoGroup_ButtonClick""" & vbNewLine &
                "             />" & vbNewLine

          xmlButtonsFrontTab = xmlButtonsFrontTab & xmlentry

        Next


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab", xmlButtonsFrontTab)


      ElseIf myUser = "Woodgrove Care Trust" Then

        ' Preset of one hotkey, Shift-F5, whose placement Subject contains no SubjectAfter, so its
        ' text goes before the existing subject.
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyAvailable, CStr(0))
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDebug, "False")


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, "0")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, "1")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontColor1", "Black")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontFamily1", "Clear")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FontStyle1", "")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "HotKeyKeystroke1", "Shift-F5")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "PlacementWanted1", "Subject")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "RTFToInsert1", "")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "TextToInsert1", "SEND SECURE")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "Title1", "Encrypt Email")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "ToolbarButtonWanted1", "True")


        Dim xmlFrontTab = "      <tab idMso=""TabNewMailMessage"">" + vbNewLine +
              "        <group id=""ElnetoGroupFront"" label=""Quick Text Hotkeys""" + vbNewLine +
              "               insertAfterMso=""GroupZoom""" + vbNewLine +
              "               getVisible=""ElnetoGroup_GetVisible"">" + vbNewLine


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTabPreamble", xmlFrontTab)

      Else

        ' -1 marks a HotkeyCount that was never written. Only then are zero defaults stored, so
        ' existing hotkeys are left untouched.
        Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(-1))

        If myHotkeyCount = -1 Then


          SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyAvailable, CStr(0))
          SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDebug, "False")


          SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEnableEditHotkey, "0")

          SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, "0")


        End If

      End If


    End If

    Exit Sub

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.EnsureSettings")

  End Sub

  ''' <summary>
  ''' Copies the hotkey count, numeric keys, modifiers, texts, titles and date and time formats from
  ''' the settings stored under the application name QuickTextHotkeys into the current application's
  ''' section. Nothing is copied when the old count is 0 or missing. No keystroke text is produced
  ''' here; ConvertOldValues does that next.
  ''' </summary>
  Private Sub ImportOldValues()

    On Error GoTo ErrorHandler

    SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FirstTimeRun", CStr(False))

    Dim myOldHotkeyCount As Integer = GetSetting(m_section, m_section, m_prefHotkeyCount, CStr(0))

    Dim myValue As Integer
    Dim myMods As Integer
    Dim myDateFormat As String
    Dim myTimeFormat As String
    Dim myTextToInsert As String

    Dim myTitle As String

    If myOldHotkeyCount > 0 Then

      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(myOldHotkeyCount))


      For i As Integer = 1 To myOldHotkeyCount

        ' Numeric values pass through Integer, so a non-numeric old value raises an error and
        ' stops the copy at that hotkey.
        myValue = GetSetting(m_section, m_section, m_prefHotkeyValue & i, "0")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyValue & i, CStr(myValue))

        myMods = GetSetting(m_section, m_section, m_prefHotkeyMods & i, "0")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyMods & i, CStr(myMods))

        myTextToInsert = GetSetting(m_section, m_section, m_prefTextToInsert & i, "")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTextToInsert & i, myTextToInsert)


        myTitle = GetSetting(m_section, m_section, m_prefTitle & i, "")

        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTitle & i, myTitle)


      Next

      myDateFormat = GetSetting(m_section, m_section, m_prefDateFormat, "MM/dd/yyyy")
      myTimeFormat = GetSetting(m_section, m_section, m_prefTimeFormat, "h:mm tt")

      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDateFormat, myDateFormat)
      SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefTimeFormat, myTimeFormat)

    End If

    Exit Sub

ErrorHandler:

    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.ImportOldValues")

  End Sub

  ''' <summary>
  ''' Turns each numeric HotKeyValue and HotKeyMods pair into a KeyStroke and stores its ToString
  ''' text under HotKeyKeystroke, the setting that registration and matching read.
  ''' </summary>
  Private Sub ConvertOldValues()
    On Error GoTo ErrorHandler


    SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, "FirstTimeRun4", CStr(False))

    Dim myHotkeyCount As Integer = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyCount, CStr(0))

    Dim myValue As Integer
    Dim myMods As Integer

    If myHotkeyCount > 0 Then


      For i As Integer = 1 To myHotkeyCount

        myValue = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyValue & i, CStr(0))

        myMods = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyMods & i, CStr(0))

        Dim myKeystroke As HookLibrary.KeyStroke = New HookLibrary.KeyStroke

        myKeystroke.KeyCode = myValue


        ' Flags are removed from largest to smallest, so each comparison sees only the lower bits.
        ' Example: mods 6 sets Shift (6 - 4 = 2), then Ctrl (2 - 2 = 0), and Alt stays off; mods 5
        ' gives Shift and Alt.
        If myMods >= MOD_SHIFT Then

          myKeystroke.Shift = True

          myMods = myMods - MOD_SHIFT

        End If

        If myMods >= MOD_CONTROL Then

          myKeystroke.Ctrl = True

          myMods = myMods - MOD_CONTROL

        End If


        If myMods >= MOD_ALT Then

          myKeystroke.Alt = True

          myMods = myMods - MOD_ALT

        End If


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, m_section, m_prefHotkeyKeystroke & i, myKeystroke.ToString)

      Next

    End If

    Exit Sub

ErrorHandler:
    Call ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "QuickTextHotkeys.ImportOldValues")

  End Sub
  ''' <summary>
  ''' Routes log lines through the engine, so it needs m_engine set by YSStartup and fails after
  ''' YSShutdown clears it.
  ''' </summary>
  Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)

    m_engine.WriteToLog(Me, functionName, msg)

  End Sub
End Class
