Imports System.Windows.Forms
Imports ElnetoInterfaceEngine
Imports HookLibrary
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' The tests share one settings store, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the module as the engine does: created by its ProgId and started with the engine
''' stand-in, on settings cleared before each test. What the engine stand-in prints is kept in Output.
''' </summary>
Public Class ModuleTests

  ''' <summary>
  ''' Settings are read from this section under the engine's title. The migration test also uses it
  ''' as the application name of the older store.
  ''' </summary>
  Private Const Section As String = "QuickTextHotkeys"
  Private ReadOnly m_outlook As New Outlook.Application()
  ''' <summary>
  ''' The engine shares m_outlook, so the inspector or inline response that Compose and Inline set
  ''' up is the one reachable through the engine's olApp.
  ''' </summary>
  Private ReadOnly m_engine As New CEngine(m_outlook)
  Private ReadOnly m_module As IModuleAPI
  ''' <summary>
  ''' Both standard output and standard error are sent here. Engine prints, message boxes, log lines
  ''' and the MAPI cleanup line can then be checked with Contains.
  ''' </summary>
  Private ReadOnly m_output As New IO.StringWriter()
  ''' <summary>
  ''' Number of the last snippet that Snippet wrote. Numbering starts at 1, and a test may move it
  ''' ahead to leave gaps.
  ''' </summary>
  Private m_count As Integer

  Public Sub New()
    ' Clears the store under the engine title and the older store named after the section.
    ' DeleteSetting throws when a section does not exist, so the empty Catch lets a test start
    ' from either state.
    For Each app In {ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), Section}
      Try
        DeleteSetting(app)
      Catch
      End Try
    Next
    ' A store that the first start has already migrated, but for the migration test.
    Setting("FirstTimeRun", "False")
    Setting("FirstTimeRun4", "False")
    ' Redirected before the module is created, so anything it prints while starting is captured as
    ' well.
    Console.SetOut(m_output)
    Console.SetError(m_output)
    ' Each test gets a fresh instance, created through its COM ProgId as the host creates it, so
    ' the class must be registered.
    m_module = CreateObject("CQuickTextHotkeys_NET.CQuickTextHotkeys")
  End Sub

  Private Sub Setting(name As String, value As String)
    SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), Section, name, value)
  End Sub

  ''' <summary>
  ''' Gives Nothing when the key is missing, so a test can tell an unwritten setting from an empty
  ''' one.
  ''' </summary>
  Private Function Setting(name As String) As String
    Return GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), Section, name, Nothing)
  End Function

  ''' <summary>
  ''' Each call writes the next numbered snippet and raises HotkeyCount to match. For example, the
  ''' third call writes HotKeyKeystroke3 through ToolbarButtonWanted3 and sets HotkeyCount to 3.
  ''' </summary>
  Private Sub Snippet(keystroke As String, text As String, placement As String, Optional button As String = "False")
    m_count += 1
    ' The Integer is converted to its string form implicitly.
    Setting("HotkeyCount", m_count)
    Setting("HotKeyKeystroke" & m_count, keystroke)
    Setting("TextToInsert" & m_count, text)
    Setting("PlacementWanted" & m_count, placement)
    Setting("ToolbarButtonWanted" & m_count, button)
  End Sub

  ''' <summary>
  ''' Same order as the host. The registration tests show hotkeys reach the engine on explorer open,
  ''' not on startup.
  ''' </summary>
  Private Sub Start()
    m_module.YSStartup(m_engine)
    m_module.YSExplorerOpen(m_outlook.ActiveExplorer())
  End Sub

  ''' <summary>
  ''' OpenInspector is set before YSInspectorOpen so that ActiveInspector returns this mail while
  ''' the module handles the open. The subject "Plan" is what the subject tests build on.
  ''' </summary>
  Private Function Compose(Optional body As String = "") As Outlook.MailItem
    Dim mail As New Outlook.MailItem(body) With {.Subject = "Plan"}
    m_outlook.OpenInspector = mail.GetInspector
    m_module.YSInspectorOpen(mail.GetInspector)
    Return mail
  End Function

  ''' <summary>
  ''' With OpenInspector cleared, ActiveInspector returns Nothing. The mail is then reachable only
  ''' as the explorer's inline response, and YSInspectorOpen is not called.
  ''' </summary>
  Private Function Inline(body As String) As Outlook.MailItem
    Dim mail As New Outlook.MailItem(body) With {.Subject = "RE: Plan"}
    m_outlook.OpenInspector = Nothing
    m_outlook.MainExplorer.ActiveInlineResponse = mail
    Return mail
  End Function

  Private Sub Press(keys As Keys)
    ' A second insert within one second is dropped as a repeat, so each press waits that long.
    Threading.Thread.Sleep(1100)
    m_engine.Press(New KeyStroke With {.KeyCode = keys And Keys.KeyCode, .Ctrl = (keys And Keys.Control) <> 0,
                                       .Alt = (keys And Keys.Alt) <> 0, .Shift = (keys And Keys.Shift) <> 0})
  End Sub

  Private Shared Function Body(mail As Outlook.MailItem) As String
    Return mail.GetInspector.WordEditor.Content.Text
  End Function

  ''' <summary>
  ''' Registered hotkeys in registration order, written the way KeyStroke.ToString writes them, such
  ''' as "Ctrl-Shift-F6".
  ''' </summary>
  Private Function Hotkeys() As String()
    Return m_engine.Hotkeys.Select(Function(h) h.Keystroke.ToString()).ToArray()
  End Function

  <Fact>
  Public Sub Startup_KeepsTheFirstEngineAndAnswersItsNames()
    m_module.YSStartup(m_engine)
    ' A second startup with another engine. The hotkey registered later still lands in m_engine,
    ' which shows the first engine is kept.
    m_module.YSStartup(New CEngine(m_outlook))
    Assert.Equal("23", Setting("AddInId"))
    Assert.Equal({"23", "QuickTextHotkeys", "Quick Text Hotkeys", ""}, {m_module.Key, m_module.RegistryName, m_module.FriendlyName, m_module.User})
    Assert.NotEmpty(m_module.Version)
    ' Written after startup yet still registered, because explorer open reads the snippets again.
    Snippet("F6", "x", "Subject")
    m_module.YSExplorerOpen(m_outlook.ActiveExplorer())
    Assert.Equal({"F6"}, Hotkeys())
  End Sub

  <Fact>
  Public Sub Startup_MovesOldHotkeysOnceAndExplorerOpenRegistersThem()
    ' Removes the FirstTimeRun flags that the constructor wrote, so this start runs the migration
    ' from the older store.
    DeleteSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle())
    SaveSetting(Section, Section, "HotkeyCount", "2")
    ' The assertion after Start expects mods 6 to come out as Ctrl-Shift and mods 1 as Alt, and
    ' the old text of snippet 2 to be carried over.
    SaveSetting(Section, Section, "HotKeyValue1", CInt(Keys.F7))
    SaveSetting(Section, Section, "HotKeyMods1", "6")
    SaveSetting(Section, Section, "HotKeyValue2", CInt(Keys.A))
    SaveSetting(Section, Section, "HotKeyMods2", "1")
    SaveSetting(Section, Section, "TextToInsert2", "old text")
    Start()
    Assert.Equal({"Ctrl-Shift-F7", "Alt-A"}, Hotkeys())
    Assert.Equal("old text", Setting("TextToInsert2"))
    Setting("HotKeyKeystroke1", "F9")
    ' A second instance starts against the migrated store. F9 surviving shows the migration ran
    ' only once.
    Dim nextStart As IModuleAPI = CreateObject("CQuickTextHotkeys_NET.CQuickTextHotkeys")
    nextStart.YSStartup(m_engine)
    Assert.Equal("F9", Setting("HotKeyKeystroke1"))
  End Sub

  <Fact>
  Public Sub ExplorerOpen_WritesDefaultsOnTheFirstStartAndReadsThemOnTheNext()
    Start()
    ' On the first start the default count of 0 is written. The second explorer open reads it back
    ' and registers nothing.
    Assert.Equal("0", Setting("HotkeyCount"))
    m_module.YSExplorerOpen(m_outlook.ActiveExplorer())
    Assert.Empty(Hotkeys())
  End Sub

  <Fact>
  Public Sub ExplorerOpen_RegistersEachSnippetAndTheEditHotkey()
    Snippet("Ctrl-Shift-F6", "a", "Subject")
    ' Snippet 2 is counted but has no settings of its own. The expectation shows it registered as
    ' F5, followed by the edit hotkey after all snippets.
    m_count = 2
    Setting("HotkeyCount", "2")
    Setting("EnableEditHotkey", "1")
    Setting("EditHotKeyKeystroke", "Ctrl-Alt-E")
    Start()
    Assert.Equal({"Ctrl-Shift-F6", "F5", "Ctrl-Alt-E"}, Hotkeys())
  End Sub

  <Fact>
  Public Sub InspectorOpen_AddsTheMenuAndAButtonForEachWantedSnippet()
    ' The 64-character text checks the caption: "<", ">" and "&" each become "~", and the text is
    ' cut to 50 characters ("~b~~" plus 46 x). Snippet 2 wants no button, so ids 1 and 3 remain,
    ' beside the module's own button, which also has id 1.
    Snippet("F6", "<b>&" & New String("x"c, 60), "Subject", "True")
    Snippet("F7", "body text", "Top Of Body", "False")
    Snippet("F8", "more", "Current Position", "True")
    Setting("Title3", "Q&A <3>")
    Start()
    Compose()
    Assert.Equal({"&Quick Text Hotkeys"}, m_engine.Menus.Select(Function(m) m.Caption))
    Assert.Equal({(1, "Quick Text Hotkeys"), (1, "Insert into subject: ~b~~" & New String("x"c, 46)), (3, "Insert into body: more")},
                 m_engine.Buttons.Select(Function(b) (b.Id, b.Caption)))
    ' The saved ribbon markup holds sibling elements with no root, so it is wrapped in a group to
    ' be parsed. The label "Q&A <3>" reads back intact, so it was escaped when written. Without a
    ' title the label is "Quick Text".
    Dim ribbon = Xml.Linq.XElement.Parse("<group>" & GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab") & "</group>")
    Assert.Equal({("QuickTextHotkeys-1", "Quick Text", "Insert into subject: ~b~~" & New String("x"c, 46)), ("QuickTextHotkeys-3", "Q&A <3>", "Insert into body: more")},
                 ribbon.Elements().Select(Function(b) (b.@id, b.@label, b.@supertip)))
  End Sub

  <Fact>
  Public Sub InspectorOpen_WithNothingWantedAddsNoButtonAndClearsTheRibbon()
    Snippet("F6", "a", "Subject", "False")
    ' With the inspector button turned off and no snippet wanting a button, the menu and module
    ' button go away and the old ribbon markup is overwritten with an empty string.
    Setting("EnableInspectorButton", "0")
    SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab", "<old/>")
    Start()
    Compose()
    Assert.Empty(m_engine.Menus)
    Assert.Empty(m_engine.Buttons)
    Assert.Equal("", GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "ElnetoSoftware", "RibbonQuickTextHotkeysFrontTab"))
  End Sub

  <Fact>
  Public Sub InspectorOpen_ToolbarButtonWantedNeitherTrueNorFalseEndsInTheErrorBox()
    Snippet("F6", "a", "Subject", "yes")
    Start()
    Compose()
    Assert.Contains("message box [QuickTextHotkeys.YSInspectorOpen]", m_output.ToString())
  End Sub

  <Fact>
  Public Sub Hotkey_InsertsTheFirstMatchingSnippetAndIgnoresOtherKeys()
    Snippet("Ctrl-F6", "one", "Current Position")
    Snippet("Ctrl-F6", "two", "Current Position")
    Start()
    Dim mail = Compose()
    ' Called directly, bypassing the engine's matching. F9 matches no snippet, so nothing is
    ' inserted.
    m_module.YSHotkeyAction(New KeyStroke With {.KeyCode = Keys.F9})
    Assert.Equal("", Body(mail))
    Press(Keys.Control Or Keys.F6)
    ' Both snippets share Ctrl-F6. Only the first one's text goes in.
    Assert.Equal("one", Body(mail))
  End Sub

  <Fact>
  Public Sub Hotkey_TheEditHotkeyOpensTheSettingsDialogInstead()
    Snippet("F6", "one", "Current Position")
    Setting("EnableEditHotkey", "1")
    ' The edit hotkey is given the same key as snippet 1, and it takes precedence over inserting
    ' the snippet.
    Setting("EditHotKeyKeystroke", "F6")
    Start()
    Dim mail = Compose()
    Press(Keys.F6)
    Assert.Contains("settings dialog asked for: QuickTextHotkeys", m_output.ToString())
    Assert.Equal("", Body(mail))
  End Sub

  <Fact>
  Public Sub ButtonAndMenuClicks_InsertTheSnippetOrAskForTheSettingsDialog()
    Snippet("F6", "one", "Current Position", "True")
    Snippet("F7", "two", "Current Position", "True")
    Start()
    Dim mail = Compose()
    ' Button ids are snippet numbers, so button 2 inserts snippet 2's text. Menu 1 asks for the
    ' settings dialog.
    m_engine.ClickButton(2)
    Assert.Equal("two", Body(mail))
    m_engine.ClickMenu(1)
    Assert.Contains("settings dialog asked for: QuickTextHotkeys", m_output.ToString())
  End Sub

  <Fact>
  Public Sub SendMessage_RefreshesTheEditHotkeyAndTheInspectorButton()
    Setting("HotkeyCount", "0")
    Setting("EnableEditHotkey", "1")
    Setting("EditHotKeyKeystroke", "Ctrl-Alt-E")
    Start()
    Compose()
    ' OldHotKeyKeystroke names the keystroke to drop, so the refresh leaves only the new one
    ' registered.
    Setting("OldHotKeyKeystroke", "Ctrl-Alt-E")
    Setting("EditHotKeyKeystroke", "Ctrl-Alt-Q")
    Assert.Equal("noerror", m_module.YSSendMessage("RefreshHotkey"))
    Assert.Equal({"Ctrl-Alt-Q"}, Hotkeys())
    Assert.Equal("noerror", m_module.YSSendMessage("RefreshInspectorButton"))
    Assert.Empty(m_engine.Buttons)
  End Sub

  <Fact>
  Public Sub Subject_AppendsOrPrependsOnceIgnoringCase()
    Snippet("F6", " [CUI]", "SubjectAfter")
    Snippet("F7", "SECURE: ", "Subject")
    Snippet("F8", "plan", "SubjectAfter")
    Start()
    Dim mail = Compose()
    ' Traced from "Plan": F6 gives "Plan [CUI]" and F7 prepends to give "SECURE: Plan [CUI]". F6
    ' again finds " [CUI]" already there, and F8's "plan" matches "Plan" ignoring case, so both
    ' leave the subject unchanged.
    Press(Keys.F6)
    Press(Keys.F7)
    Press(Keys.F6)
    Press(Keys.F8)
    Assert.Equal("SECURE: Plan [CUI]", mail.Subject)
  End Sub

  <Fact>
  Public Sub Subject_UndoesEscapesAndFillsInDateAndTimeOnAnInlineReply()
    ' The entities are unescaped to "<&>". The date and time tags, matched in either case, are
    ' filled with the formats set below.
    Snippet("F6", " &lt;&amp;&gt; <date> <TIME>", "SubjectAfter")
    Setting("DateFormat", "yyyy-MM-dd")
    Setting("TimeFormat", "HH")
    Start()
    Dim mail = Inline("")
    Press(Keys.F6)
    Assert.Equal("RE: Plan <&> " & Format(Now, "yyyy-MM-dd") & " " & Format(Now, "HH"), mail.Subject)
  End Sub

  <Fact>
  Public Sub Insert_ASecondCallWithinOneSecondIsDropped()
    Snippet("F6", "x", "Current Position", "True")
    Start()
    Dim mail = Compose()
    ' Two clicks with no pause between them. The second falls inside the one-second window and is
    ' dropped.
    m_engine.ClickButton(1)
    m_engine.ClickButton(1)
    Assert.Equal("x", Body(mail))
  End Sub

  <Fact>
  Public Sub Shutdown_CleansUpLogsAndReleasesTheEngine()
    Start()
    m_module.YSShutdown()
    Assert.Contains("MAPI cleanup", m_output.ToString())
    Assert.Contains("QuickTextHotkeys Shutdown: QuickTextHotkeys is stopping", m_output.ToString())
    Dim nextEngine As New CEngine(m_outlook)
    ' After shutdown the module accepts a new startup, and the refresh registers its hotkey with
    ' the new engine.
    m_module.YSStartup(nextEngine)
    Setting("EnableEditHotkey", "1")
    Setting("EditHotKeyKeystroke", "F6")
    m_module.YSSendMessage("RefreshHotkey")
    Assert.Single(nextEngine.Hotkeys)
  End Sub

  <Fact>
  Public Sub Body_CurrentPositionTopAndBottom()
    Snippet("F6", "[here]", "Current Position")
    Snippet("F7", "[top]", "Top Of Body")
    Snippet("F8", "[end]", "Bottom Of Body")
    Start()
    Dim mail = Compose("quoted")
    ' The cursor starts at 0. Typing there gives "Hi, quoted" with the cursor at 4, so F6 makes
    ' "Hi, [here]quoted". F7 then goes in at 0, and F8 at the end.
    mail.GetInspector.WordEditor.Application.Selection.Range.InsertAfter("Hi, ")
    Press(Keys.F6)
    Press(Keys.F7)
    Press(Keys.F8)
    Assert.Equal("[top]Hi, [here]quoted[end]", Body(mail))
  End Sub

  <Fact>
  Public Sub Body_BeforeNextEmailHeaderOnAnInlineReplyOrAtTheBottomOfANewMail()
    Snippet("F6", "[note]", "Insert Before Next Email Header")
    Start()
    ' "From:" in "Re: From: me" does not start a line, so the header found is "From: Ann". A
    ' paragraph break is put in there, and the note goes before that break.
    Dim reply = Inline("Thanks" & vbCr & "Re: From: me" & vbCr & "From: Ann" & vbCr & "Old")
    Press(Keys.F6)
    Assert.Equal("Thanks" & vbCr & "Re: From: me" & vbCr & "[note]" & vbCr & "From: Ann" & vbCr & "Old", Body(reply))
    Dim mail = Compose("Hello")
    Press(Keys.F6)
    Assert.Equal("Hello[note]", Body(mail))
  End Sub

  <Fact>
  Public Sub Body_SubjectAndBodyPlacementPutsEachItsOwnText()
    ' The combined placement sends the snippet text to the subject and TextToInsertIntoBody to the
    ' body.
    Snippet("F6", " [ITAR]", "SubjectAfter AND Top Of Body")
    Setting("TextToInsertIntoBody1", "ITAR DATA")
    Start()
    Dim mail = Compose("text")
    Press(Keys.F6)
    Assert.Equal("Plan [ITAR]", mail.Subject)
    Assert.Equal("ITAR DATAtext", Body(mail))
  End Sub

  <Fact>
  Public Sub Body_RichTextGoesInUnlessTheFontIsClearOrTheMailIsPlain()
    Snippet("F6", "plain", "Bottom Of Body")
    Setting("FontFamily1", "Arial")
    Setting("RTFToInsert1", "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\b rich\b0}")
    Start()
    Dim mail = Compose()
    Press(Keys.F6)
    mail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain
    Press(Keys.F6)
    Setting("FontFamily1", "Clear")
    Dim cleared = Compose()
    Press(Keys.F6)
    ' The HTML mail takes the RTF's text, and once the mail is plain it takes the plain text. With
    ' the font "Clear", the plain text goes in.
    Assert.Equal({"richplain", "plain"}, {Body(mail), Body(cleared)})
  End Sub

End Class
