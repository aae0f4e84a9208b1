' Stand-in for the engine's host program: it loads the module by its ProgId as the engine does,
' opens mails in the Outlook stand-in, and hands the module the keystrokes, clicks and settings
' that are typed on standard input, one command a line (see the README).

Imports Keys = System.Windows.Forms.Keys
Imports KeysConverter = System.Windows.Forms.KeysConverter
Imports ElnetoInterfaceEngine
Imports HookLibrary
Imports Microsoft.Office.Interop.Outlook

Module QuickTextHost

  Private ReadOnly m_outlook As New Application()
  Private ReadOnly m_engine As New CEngine(m_outlook)
  Private m_mail As MailItem

  Sub Main()
    Dim myModule As IModuleAPI = CreateObject("CQuickTextHotkeys_NET.CQuickTextHotkeys")
    myModule.YSStartup(m_engine)
    myModule.YSExplorerOpen(m_outlook.ActiveExplorer())
    Dim myLine As String = Console.ReadLine()
    While myLine IsNot Nothing AndAlso myLine.Trim() <> "quit"
      Try
        Run(myModule, myLine)
      Catch e As Exception
        Console.WriteLine("error: " & e.Message)
      End Try
      myLine = Console.ReadLine()
    End While
    myModule.YSShutdown()
  End Sub

  ''' <summary>A reply to an earlier mail, whose body quotes it under its header, the cursor at the top.</summary>
  Private Function Reply() As MailItem
    ' Outlook makes mail items through Application.CreateItem and builds the quoted reply itself,
    ' while this host creates one directly with its body already filled in.
    Dim myReply As New MailItem(vbCr & vbCr & "________________________________" & vbCr & "From: Alex Kim <alex@example.com>" & vbCr &
                                "Sent: Monday, December 14, 2026 9:30 AM" & vbCr & "To: Sam Lee <sam@example.com>" & vbCr &
                                "Subject: Budget" & vbCr & vbCr & "Can you send the figures?" & vbCr)
    myReply.Subject = "RE: Budget"
    Return myReply
  End Function

  Private Sub Run(ByVal myModule As IModuleAPI, ByVal line As String)
    Dim myWords As String() = line.Split(New Char() {" "c}, 2)
    Dim myRest As String = If(myWords.Length > 1, myWords(1), "")
    If m_mail Is Nothing AndAlso {"plain", "subject", "type", "show"}.Contains(myWords(0)) Then
      Console.WriteLine("open a mail first: new, reply or inline")
      Return
    End If
    Select Case myWords(0)
      Case "set"
        Dim myNameValue As String() = myRest.Split(New Char() {" "c}, 2)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle, myModule.RegistryName, myNameValue(0), If(myNameValue.Length > 1, myNameValue(1), ""))
      Case "send"
        Console.WriteLine("answer: " & myModule.YSSendMessage(myRest))
      Case "new", "reply"
        m_mail = If(myWords(0) = "new", New MailItem(), Reply())
        ' In Outlook, opening a compose window makes it the active inspector; here the host has to
        ' assign it by hand before it tells the module.
        m_outlook.OpenInspector = m_mail.GetInspector
        myModule.YSInspectorOpen(m_mail.GetInspector)
      Case "inline"
        m_mail = Reply()
        m_outlook.OpenInspector = Nothing
        m_outlook.MainExplorer.ActiveInlineResponse = m_mail
      Case "plain"
        m_mail.BodyFormat = OlBodyFormat.olFormatPlain
      Case "subject"
        m_mail.Subject &= myRest
      Case "type"
        m_mail.GetInspector.WordEditor.Application.Selection.Range.InsertAfter(myRest)
      Case "press"
        Dim myKeys As Keys = New KeysConverter().ConvertFromString(myRest)
        m_engine.Press(New KeyStroke() With {.KeyCode = myKeys And Keys.KeyCode, .Ctrl = (myKeys And Keys.Control) <> 0,
                                             .Alt = (myKeys And Keys.Alt) <> 0, .Shift = (myKeys And Keys.Shift) <> 0})
      Case "button"
        m_engine.ClickButton(CInt(myRest))
      Case "menu"
        m_engine.ClickMenu(CInt(myRest))
      Case "show"
        Console.WriteLine("subject: " & m_mail.Subject)
        Console.WriteLine("body:" & vbLf & m_mail.GetInspector.WordEditor.Content.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
      Case Else
        Console.WriteLine("commands: set NAME VALUE, send MESSAGE, new, reply, inline, plain, subject TEXT, type TEXT, press KEYS, button ID, menu ID, show, quit")
    End Select
  End Sub

End Module
