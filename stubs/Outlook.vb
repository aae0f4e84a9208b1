' Stand-in for Outlook's object model, which only Outlook provides: the members that the module
' calls, and what the host needs to open a mail. Subject and body are real state.

Namespace Microsoft.Office.Interop.Outlook

  Public Enum OlBodyFormat
    olFormatUnspecified = 0
    olFormatPlain = 1
    olFormatHTML = 2
    olFormatRichText = 3
  End Enum

  Public Class Application

    ''' <summary>The compose window in front, or Nothing when none is open.</summary>
    Public OpenInspector As Inspector
    Public ReadOnly MainExplorer As New Explorer()

    Public Function ActiveInspector() As Inspector
      Return OpenInspector
    End Function

    Public Function ActiveExplorer() As Explorer
      Return MainExplorer
    End Function

  End Class

  Public Class Explorer

    ''' <summary>The mail being written inline in the reading pane, or Nothing.</summary>
    Public Property ActiveInlineResponse As MailItem

    Public ReadOnly Property ActiveInlineResponseWordEditor As Word.Document
      Get
        Return ActiveInlineResponse?.GetInspector.WordEditor
      End Get
    End Property

  End Class

  Public Class Inspector

    Public ReadOnly CurrentItem As MailItem
    Public ReadOnly WordEditor As Word.Document

    Public Sub New(ByVal item As MailItem, ByVal editor As Word.Document)
      CurrentItem = item
      WordEditor = editor
    End Sub

  End Class

  Public Class MailItem

    Public Subject As String = ""
    Public BodyFormat As OlBodyFormat = OlBodyFormat.olFormatHTML
    Public ReadOnly GetInspector As Inspector

    Public Sub New(Optional ByVal body As String = "")
      GetInspector = New Inspector(Me, New Word.Document(body))
    End Sub

    ''' <summary>Outlook saves the draft to its store; there is no store here.</summary>
    Public Sub Save()
    End Sub

  End Class

End Namespace
