' Stand-in for Word's editor, as Outlook hands it out for the body of a mail: the body's text and
' the cursor, with the members that the module calls. Text put in at or before the cursor moves it
' on, as in an editor.

Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Word

  Public Class Document

    Friend Text As String
    Friend Cursor As Integer
    Public ReadOnly Application As Application

    Public Sub New(ByVal text As String)
      Me.Text = text
      Application = New Application(Me)
    End Sub

    Public ReadOnly Property Content As Range
      Get
        Return Range(0, Text.Length)
      End Get
    End Property

    Public Function Range(ByVal Start As Integer, ByVal [End] As Integer) As Range
      Return New Range(Me, Start, [End])
    End Function

    Friend Sub Insert(ByVal position As Integer, ByVal value As String)
      Text = Text.Insert(position, value)
      If Cursor >= position Then Cursor += value.Length
    End Sub

  End Class

  Public Class Application

    Public ReadOnly Selection As Selection

    Friend Sub New(ByVal document As Document)
      Selection = New Selection(document)
    End Sub

  End Class

  Public Class Selection

    Private ReadOnly m_document As Document

    Friend Sub New(ByVal document As Document)
      m_document = document
    End Sub

    Public ReadOnly Property Range As Range
      Get
        Return m_document.Range(m_document.Cursor, m_document.Cursor)
      End Get
    End Property

  End Class

  Public Class Range

    Private ReadOnly m_document As Document
    Private ReadOnly m_start As Integer
    Private ReadOnly m_end As Integer

    Friend Sub New(ByVal document As Document, ByVal start As Integer, ByVal [end] As Integer)
      m_document = document
      m_start = start
      m_end = [end]
    End Sub

    Public ReadOnly Property [End] As Integer
      Get
        Return m_end
      End Get
    End Property

    Public ReadOnly Property Text As String
      Get
        Return m_document.Text.Substring(m_start, m_end - m_start)
      End Get
    End Property

    Public Sub InsertAfter(ByVal value As String)
      m_document.Insert(m_end, value)
    End Sub

    Public Sub InsertParagraphBefore()
      m_document.Insert(m_start, vbCr)
    End Sub

    ''' <summary>
    ''' Word imports the file as formatted text. This stand-in puts in the RTF's text alone: control
    ''' words, groups that hold no text (the font and colour tables, "\*" groups) and braces are left out.
    ''' </summary>
    Public Sub InsertFile(ByVal FileName As String)
      Dim myText As New System.Text.StringBuilder()
      Dim myDepth As Integer = 0
      Dim mySkippedDepth As Integer = 0
      Dim myGroupStarts As Boolean = False
      For Each myToken As Match In Regex.Matches(IO.File.ReadAllText(FileName), "\\[a-zA-Z]+-?\d* ?|\\.|[{}]|[^\\{}\r\n]+")
        Dim t As String = myToken.Value
        If t = "{" Then
          myDepth += 1
        ElseIf t = "}" Then
          If myDepth = mySkippedDepth Then mySkippedDepth = 0
          myDepth -= 1
        ElseIf mySkippedDepth = 0 Then
          If myGroupStarts AndAlso Regex.IsMatch(t, "^\\(\*|fonttbl|colortbl|stylesheet|info)") Then
            mySkippedDepth = myDepth
          ElseIf Not t.StartsWith("\") Then
            myText.Append(t)
          ElseIf t.Length = 2 AndAlso "\{}".Contains(t(1)) Then
            myText.Append(t(1))
          End If
        End If
        myGroupStarts = (t = "{")
      Next
      m_document.Insert(m_start, myText.ToString())
    End Sub

  End Class

End Namespace
